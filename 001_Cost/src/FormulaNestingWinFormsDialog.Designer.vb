Partial Class FormulaNestingWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private txtTemplate As System.Windows.Forms.TextBox
    Private rdoAddNesting As System.Windows.Forms.RadioButton
    Private rdoRemoveNesting As System.Windows.Forms.RadioButton
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "公式嵌套", New Size(440, 240), New Size(400, 230), Nothing, True, True)
        Me.MinimizeBox = True

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 408, 146, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "嵌套模板")
        txtTemplate = New TextBox With {.Location = New Point(16, 38), .Size = New Size(376, 24)}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtTemplate)
        inputPanel.Controls.Add(txtTemplate)
        inputPanel.Controls.Add(New Label With {.Text = "用【单元格原值】代表原公式，例如 ROUND(单元格原值,2)。", .Location = New Point(16, 68), .Size = New Size(376, 20), .ForeColor = Color.FromArgb(96, 96, 96)})
        rdoAddNesting = WinFormsDialogHelper.CreateRadioButton("添加嵌套", 16, 100, True)
        rdoAddNesting.Size = New Size(120, 22)
        rdoRemoveNesting = WinFormsDialogHelper.CreateRadioButton("取消嵌套", 150, 100, False)
        rdoRemoveNesting.Size = New Size(120, 22)
        inputPanel.Controls.Add(rdoAddNesting)
        inputPanel.Controls.Add(rdoRemoveNesting)
        Me.Controls.Add(inputPanel)

        lblRangeDisplay = New Label With {.Location = New Point(16, 164), .Size = New Size(408, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblRangeDisplay)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOK.Location = New Point(336, 200)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub
End Class
