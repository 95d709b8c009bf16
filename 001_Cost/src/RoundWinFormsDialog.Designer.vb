Partial Class RoundWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private txtDigits As System.Windows.Forms.TextBox
    Private chkFormulaMode As System.Windows.Forms.CheckBox
    Private btnOK As System.Windows.Forms.Button
    Private btnCancelRound As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "一键 Round", New Size(400, 200), New Size(360, 190), Nothing, True, True)
        Me.MinimizeBox = True

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 368, 104, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "Round 设置")
        inputPanel.Controls.Add(New Label With {.Text = "保留小数位数：", .Location = New Point(16, 38), .Size = New Size(110, 24), .TextAlign = ContentAlignment.MiddleLeft})
        txtDigits = New TextBox With {.Location = New Point(126, 38), .Size = New Size(80, 24)}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtDigits)
        inputPanel.Controls.Add(txtDigits)
        chkFormulaMode = WinFormsDialogHelper.CreateCheckBox("公式模式（写入 =ROUND(原值,位数)）", 16, 70, False)
        chkFormulaMode.Size = New Size(330, 22)
        inputPanel.Controls.Add(chkFormulaMode)
        Me.Controls.Add(inputPanel)

        lblRangeDisplay = New Label With {.Location = New Point(16, 122), .Size = New Size(368, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblRangeDisplay)

        btnCancelRound = WinFormsDialogHelper.CreateFeatureButton("取消 Round", False)
        btnCancelRound.Location = New Point(184, 158)
        AddHandler btnCancelRound.Click, AddressOf BtnCancelRound_Click
        btnOK = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOK.Location = New Point(296, 158)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnCancelRound)
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub
End Class
