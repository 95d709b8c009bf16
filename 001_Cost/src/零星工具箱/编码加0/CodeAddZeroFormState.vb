' Holds the selection address the dialog shows, which stays "(无)" until set.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.编码加0
Public Class CodeAddZeroFormState
    Public Property CurrentSelectionAddress As String = "(无)"
End Class
End Namespace
