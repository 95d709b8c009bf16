' Opens the random-quote dialog as a single modeless window over Excel. Execute reuses an open
' dialog or creates one, hands it the Excel application, and clears the shared reference on close.
' Any failure is reported in an error box.
Imports Cost.零星工具箱.批量处理.[Shared]

Namespace 零星工具箱.随机数报价
Public Class RandomQuoteModule
    ''' <summary>
    ''' Shared across calls so that a repeated Execute reaches the same window. Nothing or a
    ''' disposed form means none is open.
    ''' </summary>
    Private Shared _currentDialog As RandomQuoteWinFormsDialog

    Public Shared Sub Execute()
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Exit Sub
            End If

            Dim excelApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            _currentDialog = New RandomQuoteWinFormsDialog()
            _currentDialog.SetExcelApp(excelApp)
            ' Resetting the field on close lets the next Execute create a fresh dialog.
            AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing

            ' When no Excel owner window is found, the dialog falls back to an unowned Show.
            Dim owner As IWin32Window = WinFormsDialogHelper.GetExcelOwnerWindow()
            If owner IsNot Nothing Then
                _currentDialog.Show(owner)
            Else
                _currentDialog.Show()
            End If
        Catch ex As Exception
            Dim owner As IWin32Window = WinFormsDialogHelper.GetExcelOwnerWindow()
            If owner IsNot Nothing Then
                MessageBox.Show(owner, "随机数报价打开失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("随机数报价打开失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
End Class
End Namespace
