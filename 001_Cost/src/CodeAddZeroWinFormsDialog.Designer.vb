Partial Class CodeAddZeroWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "编码加0", New Size(380, 150), New Size(340, 140), Nothing, True, True)
        Me.MinimizeBox = True

        Dim infoPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 348, 80, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(infoPanel, "编码加0")
        lblRangeDisplay = New Label With {.Location = New Point(16, 34), .Size = New Size(316, 22), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        infoPanel.Controls.Add(lblRangeDisplay)
        infoPanel.Controls.Add(New Label With {.Text = "非空且不以 0 或字母开头的编码前补 0，并设为文本格式。", .Location = New Point(16, 56), .Size = New Size(316, 20), .ForeColor = Color.FromArgb(96, 96, 96)})
        Me.Controls.Add(infoPanel)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOK.Location = New Point(276, 106)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub
End Class
