' Opens a single modeless converter dialog and wires its buttons to NumberToChineseUseCase. The
' dialog is kept in a shared field: Execute reactivates it while it is open, and FormClosed clears
' the field so the next call builds a new one. The Convert handler fills the dialog from the
' current selection, and the Insert handler writes the dialog's text back. All failures are shown
' through ShowOwnedMessage, which parents the message box to the dialog while the dialog is still
' alive.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.小写转大写
Public Class NumberToChineseModule

    ''' <summary>
    ''' Shared across calls; Nothing or a disposed form means no dialog is open.
    ''' </summary>
    Private Shared _currentDialog As NumberToChineseWinFormsDialog

    Public Shared Sub Execute()
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim excelApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

            _currentDialog = New NumberToChineseWinFormsDialog()
            _currentDialog.SetExcelApp(excelApp)

            AddHandler _currentDialog.OnConvert, Sub(sender, e)
                                                     ' The text is cleared first so that a failed
                                                     ' conversion cannot leave earlier text behind for
                                                     ' Insert to write.
                                                     _currentDialog.SetConvertedText("")

                                                     Dim result = NumberToChineseUseCase.ConvertCurrentSelection(excelApp)
                                                     ' A Nothing result is reported as a failure rather
                                                     ' than dereferenced.
                                                     If result Is Nothing Then
                                                         ShowOwnedMessage("转换失败，请重试。", "错误", NumberToChineseMessageKind.Error)
                                                         Return
                                                     End If

                                                     If result.IsSuccess Then
                                                         _currentDialog.SetConvertedText(result.ConvertedText)
                                                     Else
                                                         ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                                                     End If
                                                 End Sub

            AddHandler _currentDialog.OnInsert, Sub(sender, e)
                                                    ' Only failures are reported; a successful insert
                                                    ' and a Nothing result both stay silent.
                                                    Dim result = NumberToChineseUseCase.InsertConvertedText(excelApp, _currentDialog.ConvertedText)
                                                    If result IsNot Nothing AndAlso Not result.IsSuccess Then
                                                        ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                                                    End If
                                                End Sub

            ' Clearing the field marks the dialog as closed, so the next Execute creates a fresh
            ' one.
            AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing
            _currentDialog.Show()

        Catch ex As Exception
            ShowOwnedMessage("操作失败：" & ex.Message, "错误", NumberToChineseMessageKind.Error)
        End Try
    End Sub

    Private Shared Sub ShowOwnedMessage(ByVal text As String,
                                        ByVal caption As String,
                                        ByVal kind As NumberToChineseMessageKind)
        ' Owner lookup is wrapped so that a dialog being torn down cannot stop the message from
        ' showing. Activating the dialog first brings the box up in front of it.
        Dim owner As System.Windows.Forms.IWin32Window = Nothing
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                owner = _currentDialog
                Try
                    _currentDialog.Activate()
                Catch
                End Try
            End If
        Catch
        End Try

        Dim mbIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None
        ' Any kind not listed here keeps MessageBoxIcon.None.
        Select Case kind
            Case NumberToChineseMessageKind.Information
                mbIcon = System.Windows.Forms.MessageBoxIcon.Information
            Case NumberToChineseMessageKind.Warning
                mbIcon = System.Windows.Forms.MessageBoxIcon.Warning
            Case NumberToChineseMessageKind.Error
                mbIcon = System.Windows.Forms.MessageBoxIcon.Error
        End Select

        If owner IsNot Nothing Then
            System.Windows.Forms.MessageBox.Show(owner, text, caption, System.Windows.Forms.MessageBoxButtons.OK, mbIcon)
        Else
            ' Used when there is no live dialog to own the box.
            WinFormsDialogHelper.ShowTopMostMessage(text, caption, System.Windows.Forms.MessageBoxButtons.OK, mbIcon)
        End If
    End Sub

End Class
End Namespace
