Partial Class AutoSequenceSortWinFormsDialog
    Inherits System.Windows.Forms.Form

    Private lblRangeDisplay As System.Windows.Forms.Label
    Private cmbSequenceColumn As System.Windows.Forms.ComboBox
    Private cmbProjectNameColumn As System.Windows.Forms.ComboBox
    Private cmbProjectFeatureColumn As System.Windows.Forms.ComboBox
    Private btnOK As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "序号自动排序", New Size(420, 240), New Size(380, 230), Nothing, True, True)
        Me.MinimizeBox = True

        Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 388, 140, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(inputPanel, "列设置")
        cmbSequenceColumn = AddComboRow(inputPanel, "序号列：", 38)
        cmbProjectNameColumn = AddComboRow(inputPanel, "项目名称列：", 70)
        cmbProjectFeatureColumn = AddComboRow(inputPanel, "项目特征列：", 102)
        Me.Controls.Add(inputPanel)

        lblRangeDisplay = New Label With {.Location = New Point(16, 158), .Size = New Size(388, 24), .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft}
        Me.Controls.Add(lblRangeDisplay)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("开始排序", True)
        btnOK.Location = New Point(316, 196)
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        Me.Controls.Add(btnOK)
        Me.AcceptButton = btnOK
    End Sub

    Private Shared Function AddComboRow(parent As Control, labelText As String, top As Integer) As ComboBox
        parent.Controls.Add(New Label With {.Text = labelText, .Location = New Point(16, top), .Size = New Size(100, 24), .TextAlign = ContentAlignment.MiddleLeft})
        Dim combo As New ComboBox With {.Location = New Point(116, top), .Size = New Size(250, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(combo)
        parent.Controls.Add(combo)
        Return combo
    End Function
End Class
