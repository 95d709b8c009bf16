Namespace 帮助中心.检查更新

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class CheckUpdateDialog
        Inherits System.Windows.Forms.Form

        Private rootLayout As System.Windows.Forms.TableLayoutPanel
        Private lblCurrentVersion As System.Windows.Forms.Label
        Private lblAvailableVersion As System.Windows.Forms.Label
        Private lblMessage As System.Windows.Forms.Label
        Private txtReleaseNotes As System.Windows.Forms.TextBox
        Private footerPanel As System.Windows.Forms.FlowLayoutPanel
        Private btnUpdate As System.Windows.Forms.Button
        Private btnCheck As System.Windows.Forms.Button
        Private btnOpenPortal As System.Windows.Forms.Button
        Private btnClose As System.Windows.Forms.Button

        Private Sub InitializeComponent()
            rootLayout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(16, 14, 16, 10), .BackColor = Color.White}
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

            lblCurrentVersion = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
            lblAvailableVersion = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
            lblMessage = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
            txtReleaseNotes = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White}

            btnUpdate = WinFormsDialogHelper.CreateFeatureButton("立即更新", True)
            btnCheck = WinFormsDialogHelper.CreateFeatureButton("重新检查", False)
            btnOpenPortal = WinFormsDialogHelper.CreateFeatureButton("打开下载中心", False)
            btnClose = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
            footerPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}
            footerPanel.Controls.Add(btnClose)
            footerPanel.Controls.Add(btnUpdate)
            footerPanel.Controls.Add(btnCheck)
            footerPanel.Controls.Add(btnOpenPortal)

            rootLayout.Controls.Add(lblCurrentVersion, 0, 0)
            rootLayout.Controls.Add(lblAvailableVersion, 0, 1)
            rootLayout.Controls.Add(lblMessage, 0, 2)
            rootLayout.Controls.Add(txtReleaseNotes, 0, 3)
            rootLayout.Controls.Add(footerPanel, 0, 4)

            AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
            AddHandler btnCheck.Click, AddressOf btnCheck_Click
            AddHandler btnOpenPortal.Click, AddressOf btnOpenPortal_Click
            AddHandler btnClose.Click, AddressOf btnClose_Click

            Me.Controls.Add(rootLayout)
            Me.CancelButton = btnClose
            Me.ActiveControl = btnClose
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.ShowInTaskbar = False
        End Sub

    End Class

End Namespace
