Namespace 工作表工具.清单数据清洗
    Partial Class BillDataCleanWinFormsDialog
        Inherits System.Windows.Forms.Form

        Private txtStartRow As System.Windows.Forms.TextBox
        Private cmbCodeColumn As System.Windows.Forms.ComboBox
        Private cmbSectionColumn As System.Windows.Forms.ComboBox
        Private cmbUnitColumn As System.Windows.Forms.ComboBox
        Private btnOK As System.Windows.Forms.Button
        Private btnCancel As System.Windows.Forms.Button

        Private Sub InitializeComponent()
            WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "清单数据清洗", New Size(460, 250), New Size(420, 240), Nothing, True, True)

            Dim inputPanel = WinFormsDialogHelper.CreateFeatureSectionPanel(16, 12, 428, 168, Color.FromArgb(33, 115, 70))
            WinFormsDialogHelper.AddSectionTitle(inputPanel, "清洗设置（删除空行、重复表头行和合计/小计行）")
            txtStartRow = New TextBox With {.Text = "2", .Location = New Point(186, 38), .Size = New Size(80, 24)}
            WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtStartRow)
            AddRow(inputPanel, "起始行：", 38, txtStartRow)
            cmbCodeColumn = AddComboRow(inputPanel, "项目编码列 / 序号列：", 70)
            cmbSectionColumn = AddComboRow(inputPanel, "分部工程列：", 102)
            cmbUnitColumn = AddComboRow(inputPanel, "单位/区域/范围工程列：", 134)
            Me.Controls.Add(inputPanel)

            btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
            btnCancel.Location = New Point(264, 206)
            btnCancel.DialogResult = DialogResult.Cancel
            btnOK = WinFormsDialogHelper.CreateFeatureButton("确定", True)
            btnOK.Location = New Point(354, 206)
            AddHandler btnOK.Click, AddressOf BtnOK_Click
            Me.Controls.Add(btnCancel)
            Me.Controls.Add(btnOK)
            Me.AcceptButton = btnOK
            Me.CancelButton = btnCancel
        End Sub

        Private Shared Sub AddRow(parent As Control, labelText As String, top As Integer, input As Control)
            parent.Controls.Add(New Label With {.Text = labelText, .Location = New Point(16, top), .Size = New Size(170, 24), .TextAlign = ContentAlignment.MiddleLeft})
            parent.Controls.Add(input)
        End Sub

        Private Shared Function AddComboRow(parent As Control, labelText As String, top As Integer) As ComboBox
            Dim combo As New ComboBox With {.Location = New Point(186, top), .Size = New Size(220, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
            WinFormsDialogHelper.ApplyFeatureComboBoxStyle(combo)
            AddRow(parent, labelText, top, combo)
            Return combo
        End Function
    End Class
End Namespace
