' Holds the selection address the form shows, starting as a placeholder.
Namespace 零星工具箱.清单排序
Public Class BillSortFormState
    Public Property CurrentSelectionAddress As String = "(无)"
End Class
End Namespace
