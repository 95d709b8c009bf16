Partial Class BeautifyRowHeightWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private txtIncrement As System.Windows.Forms.TextBox
    Private txtStartRow As System.Windows.Forms.TextBox
    Private chkHandleOverflow As System.Windows.Forms.CheckBox
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "增加行高", New Size(400, 230), New Size(360, 220), Nothing, True, True)
        Me.MinimizeBox = True

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 368, 136, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "行高设置")
        txtIncrement = AddTextRow(inputPanel, "增加行高（磅）：", 38)
        txtStartRow = AddTextRow(inputPanel, "起始行：", 70)
        chkHandleOverflow = WinFormsDialogHelper.CreateCheckBox("处理超出打印范围的内容（拆分到续行）", 16, 102, True)
        chkHandleOverflow.Size = New Size(336, 22)
        inputPanel.Controls.Add(chkHandleOverflow)
        Me.Controls.Add(inputPanel)

        lblRangeDisplay = New Label With {.Location = New Point(16, 154), .Size = New Size(368, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblRangeDisplay)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("开始增加行高", True)
        btnOK.Location = New Point(270, 190)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub

    Private Shared Function AddTextRow(parent As Control, labelText As String, top As Integer) As TextBox
        parent.Controls.Add(New Label With {.Text = labelText, .Location = New Point(16, top), .Size = New Size(120, 24), .TextAlign = ContentAlignment.MiddleLeft})
        Dim textBox As New TextBox With {.Location = New Point(136, top), .Size = New Size(90, 24)}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(textBox)
        parent.Controls.Add(textBox)
        Return textBox
    End Function
End Class
