' Four message severities, None to Error, for LockList results.
Namespace 零星工具箱.锁定清单
    Public Enum LockListMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
