' Holds the values a row-insertion form shows and edits. The defaults describe a state with no
' selection yet, an interval of 5 and an insert count of 1.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Class AlternateRowInsertFormState
        Public Property CurrentSelectionAddress As String = "(无)"
        Public Property SelectionSummaryText As String = "请先在 Excel 中框选需要处理的区域。"
        Public Property HasSelection As Boolean = False
        Public Property IsContinuousSelection As Boolean = True
        Public Property SelectedRowCount As Long = 0
        Public Property IntervalRowCount As Integer = 5
        Public Property InsertRowCount As Integer = 1
    End Class
End Namespace
