' Selection snapshot whose defaults mean no Range was selected.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.编码加0
Public Class CodeAddZeroSelectionInfo
    Public Property HasSelection As Boolean = False
    Public Property SelectionAddress As String = "(无)"
End Class
End Namespace
