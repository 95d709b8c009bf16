<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LicenseActivationDialog
    Inherits System.Windows.Forms.Form

    Private rootLayout As System.Windows.Forms.TableLayoutPanel
    Private lblMachineCodeCaption As System.Windows.Forms.Label
    Private txtMachineCode As System.Windows.Forms.TextBox
    Private btnCopyMachineCode As System.Windows.Forms.Button
    Private lblStatusCaption As System.Windows.Forms.Label
    Private lblStatus As System.Windows.Forms.Label
    Private lblActivationCodeCaption As System.Windows.Forms.Label
    Private txtActivationCode As System.Windows.Forms.TextBox
    Private lblLicenseeCaption As System.Windows.Forms.Label
    Private txtLicensee As System.Windows.Forms.TextBox
    Private lblContactCaption As System.Windows.Forms.Label
    Private txtContact As System.Windows.Forms.TextBox
    Private lblNoteCaption As System.Windows.Forms.Label
    Private txtNote As System.Windows.Forms.TextBox
    Private lblMessage As System.Windows.Forms.Label
    Private footerPanel As System.Windows.Forms.FlowLayoutPanel
    Private btnActivate As System.Windows.Forms.Button
    Private btnSubmitRequest As System.Windows.Forms.Button
    Private btnClose As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        rootLayout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 8, .Padding = New Padding(16, 14, 16, 10), .BackColor = Color.White}
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        rootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80.0F))
        For rowIndex As Integer = 0 To 5
            rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        Next
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

        lblMachineCodeCaption = CreateCaption("本机机器码：")
        txtMachineCode = New TextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White}
        btnCopyMachineCode = WinFormsDialogHelper.CreateSystemButton("复制", 70, 28)
        lblStatusCaption = CreateCaption("授权状态：")
        lblStatus = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
        lblActivationCodeCaption = CreateCaption("激活码：")
        txtActivationCode = New TextBox() With {.Dock = DockStyle.Fill}
        lblLicenseeCaption = CreateCaption("使用单位/姓名：")
        txtLicensee = New TextBox() With {.Dock = DockStyle.Fill}
        lblContactCaption = CreateCaption("联系方式：")
        txtContact = New TextBox() With {.Dock = DockStyle.Fill}
        lblNoteCaption = CreateCaption("申请备注：")
        txtNote = New TextBox() With {.Dock = DockStyle.Fill}
        lblMessage = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft, .ForeColor = Color.FromArgb(33, 115, 70), .Padding = New Padding(0, 6, 0, 0)}

        btnActivate = WinFormsDialogHelper.CreateFeatureButton("激活", True)
        btnSubmitRequest = WinFormsDialogHelper.CreateFeatureButton("提交激活申请", False)
        btnClose = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
        footerPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}
        footerPanel.Controls.Add(btnClose)
        footerPanel.Controls.Add(btnActivate)
        footerPanel.Controls.Add(btnSubmitRequest)

        rootLayout.Controls.Add(lblMachineCodeCaption, 0, 0)
        rootLayout.Controls.Add(txtMachineCode, 1, 0)
        rootLayout.Controls.Add(btnCopyMachineCode, 2, 0)
        rootLayout.Controls.Add(lblStatusCaption, 0, 1)
        rootLayout.Controls.Add(lblStatus, 1, 1)
        rootLayout.SetColumnSpan(lblStatus, 2)
        rootLayout.Controls.Add(lblActivationCodeCaption, 0, 2)
        rootLayout.Controls.Add(txtActivationCode, 1, 2)
        rootLayout.SetColumnSpan(txtActivationCode, 2)
        rootLayout.Controls.Add(lblLicenseeCaption, 0, 3)
        rootLayout.Controls.Add(txtLicensee, 1, 3)
        rootLayout.SetColumnSpan(txtLicensee, 2)
        rootLayout.Controls.Add(lblContactCaption, 0, 4)
        rootLayout.Controls.Add(txtContact, 1, 4)
        rootLayout.SetColumnSpan(txtContact, 2)
        rootLayout.Controls.Add(lblNoteCaption, 0, 5)
        rootLayout.Controls.Add(txtNote, 1, 5)
        rootLayout.SetColumnSpan(txtNote, 2)
        rootLayout.Controls.Add(lblMessage, 0, 6)
        rootLayout.SetColumnSpan(lblMessage, 3)
        rootLayout.Controls.Add(footerPanel, 0, 7)
        rootLayout.SetColumnSpan(footerPanel, 3)

        AddHandler btnCopyMachineCode.Click, AddressOf btnCopyMachineCode_Click
        AddHandler btnActivate.Click, AddressOf btnActivate_Click
        AddHandler btnSubmitRequest.Click, AddressOf btnSubmitRequest_Click
        AddHandler btnClose.Click, AddressOf btnClose_Click

        Me.Controls.Add(rootLayout)
        Me.AcceptButton = btnActivate
        Me.ActiveControl = txtActivationCode
        Me.CancelButton = btnClose
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
    End Sub

    Private Shared Function CreateCaption(text As String) As Label
        Return New Label() With {.Text = text, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(50, 50, 50)}
    End Function

End Class
