' Four message severities, None to Error, for CodeAddZero results.
Namespace 零星工具箱.编码加0
    Public Enum CodeAddZeroMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
