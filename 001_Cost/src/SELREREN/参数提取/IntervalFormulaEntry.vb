' Data-only record; nothing here checks that MinExclusive is below MaxInclusive or that Price is
' set.
Namespace SELREREN.参数提取

    Public Class IntervalFormulaEntry
        Public Property Name As String
        Public Property Metric As IntervalMetric
        Public Property MinExclusive As Double
        Public Property MaxInclusive As Double
        Public Property Price As Double
    End Class

End Namespace
