' Opens the inquiry-sheet organizer dialog for the active Excel workbook and keeps at most one
' instance open through a shared field. Execute either brings the existing dialog forward or
' creates a new one bound to the application and workbook. A FormClosed handler clears the field,
' which lets a later call create a fresh dialog.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Namespace 工作表工具.资料整理
    Public NotInheritable Class InquiryDocumentOrganizerModule

        ''' <summary>
        ''' Set only by Execute and reset to Nothing when the dialog closes.
        ''' </summary>
        Private Shared _currentDialog As InquiryDocumentOrganizerWinFormsDialog

        Private Sub New()
        End Sub

        Public Shared Sub Execute()
            Try
                ' A second call while the dialog is open reuses it rather than opening a
                ' duplicate.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app As Excel.Application = Globals.ThisAddIn.Application
                Dim wb As Excel.Workbook = app.ActiveWorkbook
                ' With no workbook open, only an information message is shown and no dialog is
                ' created.
                If wb Is Nothing Then
                    MessageBox.Show("请先打开需要整理的询价单工作簿。",
                                    "询价单整理",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Information)
                    Return
                End If

                _currentDialog = New InquiryDocumentOrganizerWinFormsDialog(app, wb)
                AddHandler _currentDialog.FormClosed, Sub() _currentDialog = Nothing

                ' Show returns immediately, so Execute does not wait for the user to finish with
                ' the dialog.
                _currentDialog.Show()

            Catch ex As Exception
                ' Any exception during startup is reported as a warning instead of propagating to
                ' the caller.
                MessageBox.Show("询价单整理启动失败：" & ex.Message,
                                "询价单整理",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            End Try
        End Sub

    End Class
End Namespace
