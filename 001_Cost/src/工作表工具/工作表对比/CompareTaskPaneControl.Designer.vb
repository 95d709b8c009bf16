Namespace 工作表工具.工作表对比
    Partial Public Class CompareTaskPaneControl
        Inherits System.Windows.Forms.UserControl

        ''' <summary>
        ''' 清理资源
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                If disposing AndAlso _panel IsNot Nothing Then
                    _panel.Dispose()
                    _panel = Nothing
                End If
            Catch
            End Try
            MyBase.Dispose(disposing)
        End Sub

        Private _panel As CompareResultWinFormsPanel

        ''' <summary>
        ''' 创建控件内部控件（TaskPane 用）
        ''' </summary>
        Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'CompareTaskPaneControl - TaskPane 对比结果控件
            '
            Me.Name = "CompareTaskPaneControl"
            Me.Size = New System.Drawing.Size(360, 600)
            Me.BackColor = System.Drawing.Color.White
            ' ========== 初始化内部面板并添加到控件中 ==========
            _panel = New CompareResultWinFormsPanel()
            _panel.Dock = System.Windows.Forms.DockStyle.Fill
            Me.Controls.Add(_panel)

            Me.ResumeLayout(False)
        End Sub
    End Class
End Namespace
