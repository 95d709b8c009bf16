' Holds one reported cell in an inconsistency result: its position on the sheet, its key and price
' text, a GroupPriceSet string and a sequence Index.
Namespace 零星工具箱.同材异价

    Public Class UnitPriceInconsistencyRow
        Public Property Index As Integer
        Public Property WorksheetName As String
        Public Property Address As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property KeyText As String
        Public Property PriceText As String
        Public Property GroupPriceSet As String
    End Class

End Namespace
