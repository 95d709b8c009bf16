' Edits an AiMatchSettings object in a two-column form, with labels on the left and inputs on the
' right. Each AddText, AddNumber, AddDecimal or AddCheck call appends one 34-pixel row at the
' table's current RowCount, so the call order in the constructor sets the row order, and the
' footer row is appended last. OK copies every input back into the same settings object, saves it
' through AiMatchSettingsStore and closes with OK. Cancel closes without touching the object.
' Because edits are made in place, any caller holding the same reference sees them after OK.
Imports System.Windows.Forms

Namespace 知识库.AI成本测算
Public Class AiCostEstimateSettingsDialog
    Inherits Form

    ''' <summary>
    ''' The object being edited; the constructor assigns it and SaveAndClose writes into it, so
    ''' after OK it holds the new values.
    ''' </summary>
    Public Property Settings As AiMatchSettings

    Private ReadOnly txtApiKey As TextBox
    Private ReadOnly txtChatModel As TextBox
    Private ReadOnly txtEmbedModel As TextBox
    Private ReadOnly nudHeaderRow As NumericUpDown
    Private ReadOnly txtNameCol As TextBox
    Private ReadOnly txtFeatureCol As TextBox
    Private ReadOnly txtUnitCol As TextBox
    Private ReadOnly txtQtyCol As TextBox
    Private ReadOnly nudTopK As NumericUpDown
    Private ReadOnly nudThreshold As NumericUpDown
    Private ReadOnly chkSemantic As CheckBox
    Private ReadOnly chkUnit As CheckBox

    Public Sub New(settings As AiMatchSettings)
        ' Substitutes a default object for Nothing so the reads below and SaveAndClose always have
        ' an instance to work on.
        settings = If(settings, New AiMatchSettings())
        Me.Settings = settings

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "AI 成本测算设置", New Drawing.Size(760, 560), New Drawing.Size(620, 480), Nothing, True, True)

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(18, 16, 18, 16),
            .BackColor = Drawing.Color.White
        }
        ' The label column is a fixed 150 pixels and the input column takes all remaining width.
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Controls.Add(root)

        ' Passing True masks the key with the system password character.
        txtApiKey = AddText(root, "API Key", settings.ApiKey, True)
        txtChatModel = AddText(root, "对话模型", settings.ChatModel)
        txtEmbedModel = AddText(root, "向量模型", settings.EmbeddingModel)
        ' The header row is limited to 1–1000; a stored value outside that range is clamped on
        ' display (0 shows as 1) and would be saved clamped on OK.
        nudHeaderRow = AddNumber(root, "表头行", settings.HeaderRowIndex, 1, 1000)
        txtNameCol = AddText(root, "名称列", settings.NameColumnLetter)
        txtFeatureCol = AddText(root, "特征列", settings.FeatureColumnLetter)
        txtUnitCol = AddText(root, "单位列", settings.UnitColumnLetter)
        txtQtyCol = AddText(root, "数量列", settings.QuantityColumnLetter)
        nudTopK = AddNumber(root, "TopK", settings.TopK, 1, 100)
        ' NumericUpDown works in Decimal, so the Double threshold is converted here and converted
        ' back in SaveAndClose.
        nudThreshold = AddDecimal(root, "置信阈值", CDec(settings.ConfidenceThreshold), 0D, 1D)
        chkSemantic = AddCheck(root, "启用语义检索", settings.UseSemanticRetrieval)
        chkUnit = AddCheck(root, "强制单位匹配", settings.EnforceUnitMatch)

        Dim footer As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .BackColor = Drawing.Color.White,
            .Padding = Padding.Empty
        }
        Dim btnOk = CreateFooterButton("确定", True)
        Dim btnCancel = CreateFooterButton("取消", False)
        btnOk.Margin = New Padding(8, 5, 0, 0)
        btnCancel.Margin = New Padding(8, 5, 0, 0)
        AddHandler btnOk.Click, AddressOf SaveAndClose
        ' Setting DialogResult closes the modal dialog; Settings is left untouched.
        AddHandler btnCancel.Click, Sub() DialogResult = DialogResult.Cancel
        footer.Controls.Add(btnOk)
        footer.Controls.Add(btnCancel)

        ' The footer takes the next free row after all field rows and spans both columns.
        Dim footerRow = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        root.Controls.Add(footer, 0, footerRow)
        root.SetColumnSpan(footer, 2)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Appends a label-and-textbox row; a Nothing value shows as empty text.
    ''' </summary>
    Private Shared Function AddText(root As TableLayoutPanel, labelText As String, value As String, Optional password As Boolean = False) As TextBox
        Dim row = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.Controls.Add(CreateLabel(labelText), 0, row)
        Dim textBox As New TextBox() With {
            .Text = If(value, ""),
            .Dock = DockStyle.Fill,
            .UseSystemPasswordChar = password
        }
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(textBox)
        root.Controls.Add(textBox, 1, row)
        Return textBox
    End Function

    ''' <summary>
    ''' The value is clamped into [min, max] before assignment because NumericUpDown rejects a Value
    ''' outside Minimum..Maximum; for example, 250 with max 100 shows 100.
    ''' </summary>
    Private Shared Function AddNumber(root As TableLayoutPanel, labelText As String, value As Integer, min As Integer, max As Integer) As NumericUpDown
        Dim row = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.Controls.Add(CreateLabel(labelText), 0, row)
        Dim number As New NumericUpDown() With {
            .Minimum = min,
            .Maximum = max,
            .Value = Math.Max(min, Math.Min(max, value)),
            .Dock = DockStyle.Left,
            .Width = 110,
            .Font = New Drawing.Font("Microsoft YaHei UI", 9.0F)
        }
        root.Controls.Add(number, 1, row)
        Return number
    End Function

    Private Shared Function AddDecimal(root As TableLayoutPanel, labelText As String, value As Decimal, min As Decimal, max As Decimal) As NumericUpDown
        ' Reuses AddNumber with a throwaway 0–1 range to get the row and label, then replaces the
        ' range and sets the real value last so it falls within the new limits.
        Dim number = AddNumber(root, labelText, 1, 0, 1)
        ' With two decimals and a 0.05 step, a threshold of 0.7 shows as 0.70 and the arrows move
        ' it to 0.75 or 0.65.
        number.DecimalPlaces = 2
        number.Increment = 0.05D
        number.Minimum = min
        number.Maximum = max
        number.Value = Math.Max(min, Math.Min(max, value))
        Return number
    End Function

    ''' <summary>
    ''' Appends a label-and-checkbox row with a transparent background so it blends into the form.
    ''' </summary>
    Private Shared Function AddCheck(root As TableLayoutPanel, labelText As String, checkedValue As Boolean) As CheckBox
        Dim row = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.Controls.Add(CreateLabel(labelText), 0, row)
        Dim checkBox As New CheckBox() With {
            .Checked = checkedValue,
            .Dock = DockStyle.Left,
            .BackColor = Drawing.Color.Transparent,
            .Font = New Drawing.Font("Microsoft YaHei UI", 9.0F)
        }
        root.Controls.Add(checkBox, 1, row)
        Return checkBox
    End Function

    Private Shared Function CreateLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .ForeColor = Drawing.Color.FromArgb(70, 70, 70),
            .Font = New Drawing.Font("Microsoft YaHei UI", 9.0F),
            .BackColor = Drawing.Color.Transparent
        }
    End Function

    Private Shared Function CreateFooterButton(text As String, isPrimary As Boolean) As Button
        Dim button = WinFormsDialogHelper.CreateFeatureButton(text, isPrimary)
        button.Size = New Drawing.Size(92, 28)
        Return button
    End Function

    ''' <summary>
    ''' Text inputs are trimmed, so a column letter typed as " C " is stored as "C".
    ''' </summary>
    Private Sub SaveAndClose(sender As Object, e As EventArgs)
        Settings.ApiKey = txtApiKey.Text.Trim()
        Settings.ChatModel = txtChatModel.Text.Trim()
        Settings.EmbeddingModel = txtEmbedModel.Text.Trim()
        Settings.HeaderRowIndex = CInt(nudHeaderRow.Value)
        Settings.NameColumnLetter = txtNameCol.Text.Trim()
        Settings.FeatureColumnLetter = txtFeatureCol.Text.Trim()
        Settings.UnitColumnLetter = txtUnitCol.Text.Trim()
        Settings.QuantityColumnLetter = txtQtyCol.Text.Trim()
        Settings.TopK = CInt(nudTopK.Value)
        Settings.ConfidenceThreshold = CDbl(nudThreshold.Value)
        Settings.UseSemanticRetrieval = chkSemantic.Checked
        Settings.EnforceUnitMatch = chkUnit.Checked

        ' Saving happens before the dialog reports OK; the in-memory object has already been
        ' updated by the assignments above.
        AiMatchSettingsStore.Save(Settings)
        DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
