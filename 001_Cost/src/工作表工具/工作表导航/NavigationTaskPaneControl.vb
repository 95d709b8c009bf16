' Hosts the sheet navigation panel inside an Excel task pane and forwards calls to it.
' LoadNavigation passes the Excel application to the panel, and RefreshSheets asks it to reload
' its sheet list. Both calls do nothing when the panel is absent.
Imports System.Windows.Forms

Namespace 工作表工具.工作表导航
    ''' <summary>
    ''' Task Pane 的 WinForms 宿主控件，只负责承载 WinForms 面板。
    ''' </summary>
    Public Class NavigationTaskPaneControl

        Public Sub New()
            InitializeComponent()

            ' Runs after InitializeComponent, so it works on the controls that have already been
            ' created.
            WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        End Sub

        ''' <summary>
        ''' 将当前 Excel 应用交给底层面板，后续所有数据读取都通过它访问工作簿。
        ''' </summary>
        Public Sub LoadNavigation(excelApp As Microsoft.Office.Interop.Excel.Application)
            Try
                If _panel IsNot Nothing Then
                    _panel.SetExcelApp(excelApp)
                End If
            Catch ex As Exception
                ' The error is shown here rather than rethrown. Because of this, Execute keeps the
                ' pane it has already registered even when loading fails.
                MessageBox.Show(
                    "加载工作表导航失败：" & ex.Message,
                    "错误",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' 面板重新显示时刷新列表，兼容 Office 原生关闭按钮的隐藏路径。
        ''' </summary>
        Public Sub RefreshSheets()
            If _panel IsNot Nothing Then
                _panel.RefreshSheetList()
            End If
        End Sub
    End Class
End Namespace
