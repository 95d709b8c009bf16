''' <summary>
''' Row index defaults to 2. Column indexes default to 0 until assigned.
''' </summary>
Friend Class RandomQuoteImportSelection
    Public Property StartRowIndex As Integer = 2
    Public Property NameColumnIndex As Integer
    Public Property UnitColumnIndex As Integer
    Public Property QuantityColumnIndex As Integer
    Public Property UnitPriceColumnIndex As Integer
End Class
