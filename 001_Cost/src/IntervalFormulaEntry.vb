''' <summary>
''' One price band: Price applies when the Metric value lies in (MinExclusive, MaxInclusive].
''' </summary>
Public Class IntervalFormulaEntry
    Public Property Name As String
    Public Property Metric As IntervalMetric
    Public Property MinExclusive As Double
    Public Property MaxInclusive As Double
    Public Property Price As Double
End Class
