' Records a cell's sheet and position with its original color index and OLE color; both are
' nullable, so "not recorded" stays distinct from a real color.
Namespace 零星工具箱.同材异价

    Friend Class UnitPriceMarkedCellInfo
        Public Property WorksheetName As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property OriginalColorIndex As Integer?
        Public Property OriginalColorOle As Integer?
    End Class

End Namespace
