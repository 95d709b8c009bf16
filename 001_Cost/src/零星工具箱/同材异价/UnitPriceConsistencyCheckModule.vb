' Opens the unit-price consistency check window as a single modeless dialog per session. The
' shared field holds the open dialog so that a second call brings it forward rather than creating
' another. The FormClosed handler clears that field, so the next call builds a fresh dialog. Any
' exception during setup is shown in an error message box.
Imports System.Windows.Forms

Namespace 零星工具箱.同材异价

    Public Class UnitPriceConsistencyCheckModule

        Private Shared _currentDialog As UnitPriceConsistencyCheckWinFormsDialog

        Public Shared Sub Execute()
            Try
                ' A dialog that is still open only gets activated. A disposed one counts as
                ' closed, so a new one is created.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim excelApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

                _currentDialog = New UnitPriceConsistencyCheckWinFormsDialog()
                _currentDialog.SetExcelApp(excelApp)
                ' Clearing the field on close is what lets Execute create a new dialog later;
                ' without it the IsDisposed check would be the only guard.
                AddHandler _currentDialog.FormClosed,
                    Sub(sender As Object, e As FormClosedEventArgs)
                        _currentDialog = Nothing
                    End Sub
                ' Show rather than ShowDialog keeps the call modeless, so Excel stays usable while
                ' the dialog is open.
                _currentDialog.Show()

            Catch ex As Exception
                MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

    End Class

End Namespace
