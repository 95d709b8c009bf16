' Plain data holder with no behavior; its properties carry no defaults and no validation.
Namespace SELREREN.参数提取

    Public Class ExtractRule
        Public Property D1 As Integer
        Public Property S1 As Char
        Public Property D2 As Integer
        Public Property HasSecondSymbol As Boolean
        Public Property S2 As Char
        Public Property D3 As Integer
    End Class

End Namespace
