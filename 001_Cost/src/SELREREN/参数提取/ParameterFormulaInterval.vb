' One price interval used by interval formulas: a metric matches when it is greater than
' MinExclusive and at most MaxInclusive, and Price becomes the result. Clone copies every field
' and turns a null Remark into an empty string.
Namespace SELREREN.参数提取

    Public Class ParameterFormulaInterval
        Public Property MinExclusive As Double
        Public Property MaxInclusive As Double
        Public Property Price As Double
        Public Property Remark As String = ""

        Public Function Clone() As ParameterFormulaInterval
            Return New ParameterFormulaInterval() With {
                .MinExclusive = MinExclusive,
                .MaxInclusive = MaxInclusive,
                .Price = Price,
                .Remark = If(Remark, "")
            }
        End Function
    End Class

End Namespace
