Namespace 工作表工具.跨工作簿交互
    ''' <summary>
    ''' 多列模式下的一条列映射（列字母，如 "A"）
    ''' </summary>
    Public Class ColumnMappingRow
        ''' <summary>
        ''' Plain data for the cross-workbook tool, loaded and saved by
        ''' WorksheetInteractionSettingsStore. A mapping row starts enabled, with empty column
        ''' letters.
        ''' </summary>
        Public Property Enabled As Boolean = True
        Public Property SourceColumn As String = ""
        Public Property TargetColumn As String = ""
    End Class

    ''' <summary>
    ''' 跨工作簿交互的持久化设置
    ''' </summary>
    Public Class WorksheetInteractionSettings
        ''' <summary>
        ''' Kept untrimmed on load, so spaces around the connector survive.
        ''' </summary>
        Public Property StringConnector As String = "+"
        Public Property MoveTargetCellDownAfterWrite As Boolean = False
        Public Property Mode As WorksheetInteractionMode = WorksheetInteractionMode.Cell
        Public Property ColumnMappings As New List(Of ColumnMappingRow)
    End Class
End Namespace
