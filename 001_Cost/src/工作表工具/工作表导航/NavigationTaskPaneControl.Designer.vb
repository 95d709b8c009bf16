Namespace 工作表工具.工作表导航
    Partial Class NavigationTaskPaneControl
        Inherits System.Windows.Forms.UserControl

        Private _panel As NavigationWinFormsPanel

        Private Sub InitializeComponent()
            Me.SuspendLayout()

            Me.Name = "NavigationTaskPaneControl"
            Me.Size = New System.Drawing.Size(280, 600)
            Me.BackColor = System.Drawing.Color.White

            _panel = New NavigationWinFormsPanel()
            _panel.Dock = System.Windows.Forms.DockStyle.Fill
            Me.Controls.Add(_panel)

            Me.ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' 释放子控件和 Excel 引用，避免任务窗格重建时泄漏。
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                If disposing AndAlso _panel IsNot Nothing Then
                    _panel.Cleanup()
                    _panel.Dispose()
                    _panel = Nothing
                End If
            Catch
            End Try

            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
