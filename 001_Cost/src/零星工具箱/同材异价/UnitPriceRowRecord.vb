' Carries one scanned entry: sheet, address, row and column, key and price text, a NormalizedPrice
' string, and the Excel Range of the price cell itself.
Namespace 零星工具箱.同材异价

    Friend Class UnitPriceRowRecord
        Public Property WorksheetName As String
        Public Property Address As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property KeyText As String
        Public Property PriceText As String
        Public Property NormalizedPrice As String
        Public Property PriceCell As Microsoft.Office.Interop.Excel.Range
    End Class

End Namespace
