Namespace DordeLix
    Partial Class KnowledgeAiTaskPaneControl
        Inherits UserControl

        Private cmbModel As ComboBox
        Private txtQuestion As TextBox
        Private chkUseSelection As CheckBox
        Private btnAsk As Button
        Private lblStatus As Label
        Private txtAnswer As TextBox
        Private txtThinking As TextBox
        Private lstRefs As ListBox
        Private btnWriteText As Button
        Private btnWriteTable As Button

        Private Sub InitializeComponent()
            Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(8), .BackColor = Color.White}
            cmbModel = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            txtQuestion = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
            chkUseSelection = New CheckBox() With {.Text = "附带 Excel 当前选区", .Dock = DockStyle.Fill, .Checked = True}
            btnAsk = WinFormsDialogHelper.CreateFeatureButton("提问", True)
            btnAsk.Dock = DockStyle.Fill
            lblStatus = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(90, 90, 90)}
            txtAnswer = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White}
            txtThinking = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .ForeColor = Color.FromArgb(110, 110, 110), .BackColor = Color.White}
            lstRefs = New ListBox() With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}
            btnWriteText = WinFormsDialogHelper.CreateFeatureButton("写回文本", False)
            btnWriteTable = WinFormsDialogHelper.CreateFeatureButton("写回表格", False)
            btnWriteText.Size = New Size(96, 28)
            btnWriteTable.Size = New Size(96, 28)
            Dim writeButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
            writeButtons.Controls.Add(btnWriteText)
            writeButtons.Controls.Add(btnWriteTable)

            AddRow(root, New Label() With {.Text = "模型", .Dock = DockStyle.Fill}, SizeType.Absolute, 20)
            AddRow(root, cmbModel, SizeType.Absolute, 30)
            AddRow(root, New Label() With {.Text = "问题", .Dock = DockStyle.Fill}, SizeType.Absolute, 20)
            AddRow(root, txtQuestion, SizeType.Absolute, 70)
            AddRow(root, chkUseSelection, SizeType.Absolute, 26)
            AddRow(root, btnAsk, SizeType.Absolute, 34)
            AddRow(root, lblStatus, SizeType.Absolute, 22)
            AddRow(root, txtAnswer, SizeType.Percent, 50)
            AddRow(root, New Label() With {.Text = "思考摘要", .Dock = DockStyle.Fill}, SizeType.Absolute, 20)
            AddRow(root, txtThinking, SizeType.Percent, 20)
            AddRow(root, New Label() With {.Text = "参考资料", .Dock = DockStyle.Fill}, SizeType.Absolute, 20)
            AddRow(root, lstRefs, SizeType.Percent, 30)
            AddRow(root, writeButtons, SizeType.Absolute, 40)
            Controls.Add(root)
        End Sub

        Private Shared Sub AddRow(root As TableLayoutPanel, control As Control, sizeType As SizeType, size As Single)
            Dim row = root.RowCount
            root.RowCount += 1
            root.RowStyles.Add(New RowStyle(sizeType, size))
            root.Controls.Add(control, 0, row)
        End Sub
    End Class
End Namespace
