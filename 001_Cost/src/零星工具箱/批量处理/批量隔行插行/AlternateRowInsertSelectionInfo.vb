' Snapshot of an Excel selection for row insertion. It records whether a selection exists and is
' contiguous, along with its address, sheet, row bounds and row count. The defaults describe the
' absence of any selection.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Class AlternateRowInsertSelectionInfo
        Public Property HasSelection As Boolean = False
        Public Property IsContinuousSelection As Boolean = True
        Public Property SelectionAddress As String = "(无)"
        Public Property WorksheetName As String = ""
        Public Property StartRowIndex As Long = 0
        Public Property EndRowIndex As Long = 0
        Public Property SelectedRowCount As Long = 0
    End Class
End Namespace
