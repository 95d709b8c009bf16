' Opens the price-sync window for the Excel add-in, keeping at most one instance alive through a
' shared field. The FormClosed handler clears that field so the next Execute can open a fresh
' window.
Imports System
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.价格同步
Public Class PriceSyncModule
    ''' <summary>
    ''' 保存当前打开的价格同步窗体实例
    ''' </summary>
    Private Shared _currentDialog As PriceSyncWinFormsDialog

    ''' <summary>
    ''' 价格同步功能入口
    ''' </summary>
    ''' <remarks>
    ''' 当窗口已打开时，再次点击按钮会将已有窗口激活到前台，
    ''' 而不是重复创建新窗口，确保用户只能操作一个价格同步窗口。
    ''' </remarks>
    Public Shared Sub Execute()
        Try
            ' 若已有实例且未被释放，则将其激活，避免重复打开
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

            ' 创建新的窗口实例
            _currentDialog = New PriceSyncWinFormsDialog()
            ' The Excel application reference is handed over before Show, so the form has it from
            ' the moment it appears.
            _currentDialog.SetExcelApp(app)

            ' 窗体关闭时清理引用，以便下次可重新打开
            AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing

            ' Show is modeless, so Execute returns immediately and Excel stays usable while the
            ' window is open.
            _currentDialog.Show()

        Catch ex As Exception
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
End Namespace
