' Four message severities, None to Error; Error is bracketed because it is a keyword.
Namespace 零星工具箱.一键round
    Public Enum RoundExecutionMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
