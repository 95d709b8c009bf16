' Holds the values a form shows and edits: the selection address, summary text, selection flags
' and counts, with 5 and 1 as the starting interval and insert counts.
Option Strict On
Option Explicit On

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertFormState

    Public Property CurrentSelectionAddress As String = "(无)"
    Public Property SelectionSummaryText As String = "请先在 Excel 中框选需要处理的区域。"
    Public Property HasSelection As Boolean = False
    Public Property IsContinuousSelection As Boolean = True
    Public Property SelectedColumnCount As Long = 0
    Public Property IntervalColumnCount As Integer = 5
    Public Property InsertColumnCount As Integer = 1

End Class
End Namespace
