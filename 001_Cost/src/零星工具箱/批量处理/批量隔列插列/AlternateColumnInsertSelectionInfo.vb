' Snapshot of one Excel selection whose defaults describe "no selection". The start and end
' columns stay 0 unless a single-area range was read.
Option Strict On
Option Explicit On

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertSelectionInfo

    Public Property HasSelection As Boolean = False
    Public Property IsContinuousSelection As Boolean = True
    Public Property SelectionAddress As String = "(无)"
    Public Property WorksheetName As String = ""
    Public Property StartColumnIndex As Long = 0
    Public Property EndColumnIndex As Long = 0
    Public Property SelectedColumnCount As Long = 0

End Class
End Namespace
