' Four message severities, None to Error, for NumberToChinese results.
Namespace 零星工具箱.小写转大写
    Public Enum NumberToChineseMessageKind
        None
        Information
        Warning
        [Error]
    End Enum
End Namespace
