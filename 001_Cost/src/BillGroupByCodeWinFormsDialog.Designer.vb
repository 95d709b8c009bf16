Partial Class BillGroupByCodeWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblSheet As System.Windows.Forms.Label
    Private cmbCodeColumn As System.Windows.Forms.ComboBox
    Private txtStartRow As System.Windows.Forms.TextBox
    Private chkRunDataClean As System.Windows.Forms.CheckBox
    Private chkMultiLevel As System.Windows.Forms.CheckBox
    Private chkEnableSum As System.Windows.Forms.CheckBox
    Private cmbSumColumn As System.Windows.Forms.ComboBox
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "按编码创建分级", New Size(440, 280), New Size(400, 270), Nothing, True, True)
        Me.MinimizeBox = True

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 408, 184, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "分级设置")
        inputPanel.Controls.Add(New Label With {.Text = "编码列：", .Location = New Point(16, 38), .Size = New Size(90, 24), .TextAlign = ContentAlignment.MiddleLeft})
        cmbCodeColumn = New ComboBox With {.Location = New Point(106, 38), .Size = New Size(280, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        inputPanel.Controls.Add(New Label With {.Text = "起始行：", .Location = New Point(16, 70), .Size = New Size(90, 24), .TextAlign = ContentAlignment.MiddleLeft})
        txtStartRow = New TextBox With {.Location = New Point(106, 70), .Size = New Size(80, 24)}
        chkRunDataClean = WinFormsDialogHelper.CreateCheckBox("先执行清单数据清洗", 16, 102, True)
        chkMultiLevel = WinFormsDialogHelper.CreateCheckBox("多级分级", 216, 102, True)
        chkEnableSum = WinFormsDialogHelper.CreateCheckBox("父级行求和，求和列：", 16, 138, False)
        cmbSumColumn = New ComboBox With {.Location = New Point(186, 136), .Size = New Size(200, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        chkRunDataClean.Size = New Size(190, 22)
        chkEnableSum.Size = New Size(170, 22)
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmbCodeColumn)
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmbSumColumn)
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtStartRow)
        inputPanel.Controls.AddRange(New Control() {cmbCodeColumn, txtStartRow, chkRunDataClean, chkMultiLevel, chkEnableSum, cmbSumColumn})
        Me.Controls.Add(inputPanel)

        lblSheet = New Label With {.Location = New Point(16, 202), .Size = New Size(408, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblSheet)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("开始分级", True)
        btnOK.Location = New Point(336, 240)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub
End Class
