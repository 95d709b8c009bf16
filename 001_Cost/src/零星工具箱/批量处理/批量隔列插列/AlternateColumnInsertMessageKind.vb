' Four message severities, None to Error, for alternate column insertion.
Namespace 零星工具箱.批量处理.批量隔列插列
    Public Enum AlternateColumnInsertMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
