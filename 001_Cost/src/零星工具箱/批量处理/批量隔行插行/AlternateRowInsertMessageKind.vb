' Four message severities, None to Error, for alternate row insertion.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Enum AlternateRowInsertMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
