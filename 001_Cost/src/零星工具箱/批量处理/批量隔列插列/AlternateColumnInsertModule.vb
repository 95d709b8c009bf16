' Opens the column-insert dialog as one modeless instance bound to the add-in's Excel application.
' A call reactivates the dialog while it is open, and the dialog is forgotten once closed.
Option Strict On
Option Explicit On

Imports System
Imports System.Windows.Forms

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertModule

    Private Shared _currentDialog As AlternateColumnInsertWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' A second call while the dialog is still open only brings that window forward.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            _currentDialog = New AlternateColumnInsertWinFormsDialog()
            _currentDialog.SetExcelApp(app)
            ' Clearing the field on close lets the next Execute build a fresh dialog instead of
            ' touching a disposed one.
            AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                   _currentDialog = Nothing
                                               End Sub
            _currentDialog.Show()
        Catch ex As Exception
            MessageBox.Show("批量隔列插列失败：" & ex.Message,
                            "错误",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

End Class

End Namespace
