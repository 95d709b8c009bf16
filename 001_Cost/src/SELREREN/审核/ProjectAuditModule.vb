' Opens the project-audit dialog without blocking Excel, following the same single-instance
' pattern as the parameter-extract module. A shared field holds the open dialog, and Execute
' activates it instead of creating another. The field is cleared when the dialog closes.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.审核
Public Class ProjectAuditModule
    Private Shared _currentDialog As ProjectAuditWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' A dialog that is still referenced but already disposed is not reused.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim excelApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            _currentDialog = New ProjectAuditWinFormsDialog()
            _currentDialog.SetExcelApp(excelApp)
            ' Once the dialog closes, the next Execute builds a new one.
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                                      _currentDialog = Nothing
                                                  End Sub
            _currentDialog.Show()
        Catch ex As Exception
            ' An error during setup is shown in a message box rather than passed back to the
            ' caller.
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


End Class
End Namespace
