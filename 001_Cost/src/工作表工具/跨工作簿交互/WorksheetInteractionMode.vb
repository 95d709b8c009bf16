' Defines three worksheet interaction modes: Cell, MultiColumn and Selection.
Namespace 工作表工具.跨工作簿交互
    Public Enum WorksheetInteractionMode
        Cell
        MultiColumn
        Selection
    End Enum
End Namespace
