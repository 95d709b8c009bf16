''' <summary>
''' Minimum integer-digit counts and separators; S2 and D3 apply only with HasSecondSymbol.
''' </summary>
Public Class ExtractRule
    Public Property D1 As Integer
    Public Property S1 As Char
    Public Property D2 As Integer
    Public Property HasSecondSymbol As Boolean
    Public Property S2 As Char
    Public Property D3 As Integer
End Class
