' Opens the column-mode batch deletion dialog as a single modeless window. A repeat call
' reactivates the open dialog instead of creating another, and the FormClosed handler clears the
' shared field so that the next call builds a fresh dialog. Any failure is shown to the user in an
' error message box.
Imports Cost.零星工具箱.批量处理.[Shared]
Imports System.Windows.Forms

Namespace 零星工具箱.批量处理.批量删除空列
    Public Class BatchDeleteEmptyColumnsModule

        Private Shared _currentDialog As BatchDeleteEmptyWinFormsDialog

        Public Shared Sub Execute()
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app = Globals.ThisAddIn.Application
                _currentDialog = New BatchDeleteEmptyWinFormsDialog(BatchDeleteEmptyMode.Columns)
                _currentDialog.SetExcelApp(app)
                AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing
                _currentDialog.Show()
            Catch ex As Exception
                MessageBox.Show("批量删除空列失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Class
End Namespace
