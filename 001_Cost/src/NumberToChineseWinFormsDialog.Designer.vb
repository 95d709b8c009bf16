Partial Class NumberToChineseWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private lblSourceValue As System.Windows.Forms.Label
    Private txtConverted As System.Windows.Forms.TextBox
    Private btnConvert As System.Windows.Forms.Button
    Private btnInsert As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "小写转大写", New Size(420, 210), New Size(380, 200), Nothing, True, True)
        Me.MinimizeBox = True

        Dim infoPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 388, 140, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(infoPanel, "金额大写")
        lblRangeDisplay = New Label With {.Location = New Point(16, 34), .Size = New Size(356, 22), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        lblSourceValue = New Label With {.Location = New Point(16, 58), .Size = New Size(356, 22), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        txtConverted = New TextBox With {.Location = New Point(16, 86), .Size = New Size(356, 44), .Multiline = True, .ReadOnly = True}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtConverted)
        infoPanel.Controls.Add(lblRangeDisplay)
        infoPanel.Controls.Add(lblSourceValue)
        infoPanel.Controls.Add(txtConverted)
        Me.Controls.Add(infoPanel)

        btnConvert = WinFormsDialogHelper.CreateFeatureButton("转换", False)
        btnConvert.Location = New Point(220, 166)
        AddHandler btnConvert.Click, AddressOf BtnConvert_Click
        btnInsert = WinFormsDialogHelper.CreateFeatureButton("插入到选区", True)
        btnInsert.Location = New Point(300, 166)
        AddHandler btnInsert.Click, AddressOf BtnInsert_Click
        Me.Controls.Add(btnConvert)
        Me.Controls.Add(btnInsert)
        Me.AcceptButton = btnConvert
    End Sub
End Class
