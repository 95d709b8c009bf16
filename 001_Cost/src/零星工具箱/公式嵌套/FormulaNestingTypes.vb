' Pairs the add or remove nesting operation with four message severities.
Namespace 零星工具箱.公式嵌套
    Public Enum FormulaNestingOperation
        AddNesting
        RemoveNesting
    End Enum

    Public Enum FormulaNestingMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
