Imports System.Windows.Forms
Imports Cost.工作表工具.工作表拆分

Namespace 工作表工具.工作表拆分
''' <summary>
''' 工作表拆分模块 - 主工具入口
''' </summary>
Public Class WorksheetSplitModule

    ''' <summary>
    ''' 当前WinForms对话框实例引用
    ''' </summary>
    Private Shared _currentDialog As WorksheetSplitWinFormsDialog

    ''' <summary>
    ''' 启动工作表拆分（WinForms版本）
    ''' </summary>
    Public Shared Sub Execute()
        Try
            ' Only one dialog is kept open: a live instance is brought to the front instead of
            ' opening another.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

            _currentDialog = New WorksheetSplitWinFormsDialog()
            _currentDialog.SetExcelApp(app)
            ' Clearing the reference on close lets the next Execute create a fresh dialog.
            AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                       _currentDialog = Nothing
                                                   End Sub
            ' Show is modeless, so Execute returns while the dialog stays open.
            _currentDialog.Show()
        Catch ex As Exception
            ' Startup errors are reported to the user rather than passed on to the caller.
            MessageBox.Show("工作表拆分启动失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
End Namespace
