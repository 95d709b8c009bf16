''' <summary>
''' Holds one sheet's main total and its named quote totals, keyed case-insensitively, with a flag
''' that marks a summary row.
''' </summary>
Friend Class RandomQuoteTotalRow
    Public Property SheetName As String
    Public Property MainTotal As Decimal
    Public Property QuoteTotals As Dictionary(Of String, Decimal)
    Public Property IsSummary As Boolean

    Public Sub New()
        QuoteTotals = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
    End Sub
End Class
