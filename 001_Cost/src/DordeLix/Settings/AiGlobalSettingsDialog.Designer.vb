Namespace DordeLix.Settings
    Partial Class AiGlobalSettingsDialog
        Inherits Form

        Private txtApiKey As TextBox
        Private nudTopK As NumericUpDown
        Private nudLexicalPoolSize As NumericUpDown
        Private nudLexicalWeight As NumericUpDown
        Private btnSave As Button
        Private btnVectorize As Button
        Private btnClose As Button
        Private lblStatus As Label

        Private Sub InitializeComponent()
            Dim root As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .Padding = New Padding(18, 16, 18, 16),
                .BackColor = Color.White
            }
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            txtApiKey = New TextBox() With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True}
            nudTopK = New NumericUpDown() With {.Minimum = 1, .Maximum = 100, .Dock = DockStyle.Left, .Width = 110}
            nudLexicalPoolSize = New NumericUpDown() With {.Minimum = 1, .Maximum = 500, .Dock = DockStyle.Left, .Width = 110}
            nudLexicalWeight = New NumericUpDown() With {.Minimum = 0D, .Maximum = 1D, .DecimalPlaces = 2, .Increment = 0.05D, .Dock = DockStyle.Left, .Width = 110}
            lblStatus = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(70, 70, 70), .BackColor = Color.Transparent}

            AddRow(root, "API Key", txtApiKey)
            AddRow(root, "返回条数 TopK", nudTopK)
            AddRow(root, "字面候选池", nudLexicalPoolSize)
            AddRow(root, "字面权重", nudLexicalWeight)
            AddRow(root, "状态", lblStatus)

            btnSave = WinFormsDialogHelper.CreateFeatureButton("保存", True)
            btnVectorize = WinFormsDialogHelper.CreateFeatureButton("向量化知识库", False)
            btnClose = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
            btnSave.Size = New Size(92, 28)
            btnVectorize.Size = New Size(120, 28)
            btnClose.Size = New Size(92, 28)
            Dim footer As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .BackColor = Color.White}
            footer.Controls.Add(btnClose)
            footer.Controls.Add(btnSave)
            footer.Controls.Add(btnVectorize)
            Dim footerRow = root.RowCount
            root.RowCount += 1
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            root.Controls.Add(footer, 0, footerRow)
            root.SetColumnSpan(footer, 2)

            Controls.Add(root)
        End Sub

        Private Shared Sub AddRow(root As TableLayoutPanel, labelText As String, control As Control)
            Dim row = root.RowCount
            root.RowCount += 1
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, If(TypeOf control Is Label, 60, 34)))
            root.Controls.Add(New Label() With {.Text = labelText, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.Transparent}, 0, row)
            root.Controls.Add(control, 1, row)
        End Sub
    End Class
End Namespace
