' Shows one modeless grouping dialog over the running Excel application, and each time it
' confirms, runs the grouping use case inside the add-in execution guard.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.按编码创建分级

Public Class BillGroupByCodeModule
    ''' <summary>
    ''' Shared across calls so a second Execute brings the open dialog forward; cleared when the
    ''' form closes.
    ''' </summary>
    Private Shared _currentDialog As BillGroupByCodeWinFormsDialog

    Public Shared Sub Execute()
        Try
            Dim activeApp As Microsoft.Office.Interop.Excel.Application

            ' 如果对话框已经打开，则激活它
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            activeApp = Globals.ThisAddIn.Application

            ' 创建新的 WinForms 对话框
            _currentDialog = New BillGroupByCodeWinFormsDialog()
            
            ' 绑定 Excel 应用程序
            _currentDialog.SetExcelApp(activeApp)
            
            ' 绑定确认事件
            AddHandler _currentDialog.OnConfirm, Sub(sender, options)
                ' 使用 AddInExecutionGuard 来运行操作
                AddInExecutionGuard.Run("按编码创建分级", Sub()
                    ' Reads _currentDialog when confirm fires, which is still the raising dialog
                    ' because the field is cleared only on close.
                    BillGroupByCodeUseCase.Execute(activeApp, options, _currentDialog)
                End Sub)
            End Sub

            ' 对话框关闭时清空引用
            AddHandler _currentDialog.FormClosed, Sub(sender, e)
                _currentDialog = Nothing
            End Sub

            _currentDialog.Show()
        Catch ex As Exception
            ' Catches setup failures only; a confirmed run happens later, inside the event
            ' handler.
            MessageBox.Show("按编码创建分级失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

End Namespace
