' Declares four message severities and a three-way SymbolUnifyMode: None, ToEnglish, ToChinese.
Namespace 零星工具箱.统一格式
    Public Enum UnifyFormatMessageKind
        None
        Information
        Warning
        [Error]
    End Enum

    Public Enum SymbolUnifyMode
        None
        ToEnglish
        ToChinese
    End Enum
End Namespace
