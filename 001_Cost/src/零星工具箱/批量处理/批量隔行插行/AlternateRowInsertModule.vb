' Opens at most one modeless row-insertion dialog at a time. The shared field remembers the open
' dialog, so a repeated Execute brings that dialog to the front instead of opening another. The
' FormClosed handler clears the field, so the next call creates a new dialog. Failures while
' opening are shown in a message box rather than thrown to the caller.
Namespace 零星工具箱.批量处理.批量隔行插行
    ''' <summary>
    ''' 批量隔行插行模块入口
    ''' </summary>
    Public Class AlternateRowInsertModule

        ''' <summary>
        ''' WinForms 对话框实例，用于保持非模态状态
        ''' </summary>
        Private Shared _currentDialog As AlternateRowInsertWinFormsDialog

        ''' <summary>
        ''' 执行批量隔行插行功能
        ''' </summary>
        Public Shared Sub Execute()
            Try
                ' 检查是否已有对话框在运行
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

                ' 创建并显示对话框（非模态，支持 Excel 直接操作）
                _currentDialog = New AlternateRowInsertWinFormsDialog()
                ' The Excel application is passed to the dialog before it is shown, so the dialog
                ' has it from its first display.
                _currentDialog.SetExcelApp(app)

                ' 绑定 FormClosed 事件以便在关闭后不再访问
                AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                           _currentDialog = Nothing
                                                       End Sub

                ' 使用 Show() 而不是 ShowDialog() 以保持非模态状态
                _currentDialog.Show()
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show("批量隔行插行失败：" & ex.Message, "错误", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try
        End Sub

    End Class
End Namespace
