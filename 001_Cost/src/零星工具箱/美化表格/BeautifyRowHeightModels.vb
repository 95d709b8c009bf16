' Holds the row-height tool's settings in two forms: raw form text with display defaults, and
' parsed typed options (increment 20, start row 3, overflow handling on) that Clone copies field
' by field.
Namespace 零星工具箱.美化表格
Public Class BeautifyRowHeightFormState
    Public Property CurrentSelectionAddress As String = "(无)"
    Public Property IncrementText As String = "20"
    Public Property StartRowText As String = "3"
    Public Property HandleOverflow As Boolean = True
End Class

Public Class BeautifyRowHeightOptions
    Public Property IncrementValue As Double = 20.0
    Public Property StartRow As Integer = 3
    Public Property HandleOverflow As Boolean = True

    Public Function Clone() As BeautifyRowHeightOptions
        Return New BeautifyRowHeightOptions() With {
            .IncrementValue = Me.IncrementValue,
            .StartRow = Me.StartRow,
            .HandleOverflow = Me.HandleOverflow
        }
    End Function
End Class
End Namespace
