' Collects the settings for one-click quantity extraction on a single worksheet: the quantity
' column, optional unit-project and section/area columns, the first data row, and the grouping
' (pivot) columns. Every column list is built from the plan's Headers. Each entry carries a
' 1-based index relative to plan.FirstColumn, and its display text uses the absolute sheet column
' letter. ConfirmOptions checks the selections and only then replaces ResultOptions and closes
' with OK. Cancel returns an options object marked Cancelled, and the back button sets
' BackRequested with a Retry result so the caller can reopen the previous step.
Imports WinForms = System.Windows.Forms

Friend Class OneClickQuantitySheetDialog
    Inherits Form

    ''' <summary>
    ''' May be Nothing; every use below checks for that, and the dialog then shows empty column
    ''' lists.
    ''' </summary>
    Private ReadOnly _plan As 工作表工具.一键提量.OneClickQuantitySheetPlan
    Private ReadOnly _pivotList As CheckedListBox
    Private ReadOnly _quantityCombo As ComboBox
    Private ReadOnly _categoryCombo As ComboBox
    Private ReadOnly _areaCombo As ComboBox
    Private ReadOnly _startRowBox As NumericUpDown

    ''' <summary>
    ''' Starts as a default options object, so callers never read Nothing even if the form is closed
    ''' without any button.
    ''' </summary>
    Friend Property ResultOptions As 工作表工具.一键提量.OneClickQuantitySheetOptions
    Friend Property BackRequested As Boolean

    Friend Sub New(ByVal plan As 工作表工具.一键提量.OneClickQuantitySheetPlan)
        _plan = plan
        ResultOptions = New 工作表工具.一键提量.OneClickQuantitySheetOptions()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "配置提量字段 - " & plan?.WorksheetName, New Size(760, 620), New Size(620, 520), Nothing, True, True)
        MinimizeBox = True

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(16, 14, 16, 14),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        Controls.Add(root)

        root.Controls.Add(CreateLabel("请选择用于合并分组的列、工程量列和数据起始行。"), 0, 0)

        Dim quantityPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .BackColor = Color.White, .Margin = New Padding(0)}
        quantityPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        quantityPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        quantityPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        quantityPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        root.Controls.Add(quantityPanel, 0, 1)

        _quantityCombo = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        _categoryCombo = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(_quantityCombo)
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(_categoryCombo)
        FillColumnCombo(_quantityCombo, False)
        ' The quantity combo gets no "不使用" entry because a quantity column is mandatory; the other
        ' two combos start on "不使用".
        FillColumnCombo(_categoryCombo, True)
        ' Must run after FillColumnCombo, which has already selected the first column; this
        ' overrides that with the first header containing "工程量", if there is one.
        SelectLikelyQuantityColumn()
        quantityPanel.Controls.Add(CreateLabel("工程量列"), 0, 0)
        quantityPanel.Controls.Add(_quantityCombo, 1, 0)
        quantityPanel.Controls.Add(CreateLabel("单位工程列"), 2, 0)
        quantityPanel.Controls.Add(_categoryCombo, 3, 0)

        Dim optionPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .BackColor = Color.White, .Margin = New Padding(0)}
        optionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        optionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        optionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        optionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        _areaCombo = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(_areaCombo)
        FillColumnCombo(_areaCombo, True)
        optionPanel.Controls.Add(CreateLabel("标段/区域列"), 0, 0)
        optionPanel.Controls.Add(_areaCombo, 1, 0)
        optionPanel.Controls.Add(CreateLabel("数据起始行"), 2, 0)
        ' Row 1 is excluded, so data starts at row 2 or later; the maximum is the plan's LastRow
        ' but never below 2, which keeps Minimum <= Maximum even for a one-row sheet.
        _startRowBox = New NumericUpDown() With {
            .Minimum = 2,
            .Maximum = Math.Max(2, If(plan Is Nothing, 2, plan.LastRow)),
            .Value = 2,
            .Dock = DockStyle.Left,
            .Width = 90,
            .Font = New Font("Microsoft YaHei UI", 9)
        }
        optionPanel.Controls.Add(_startRowBox, 3, 0)
        root.Controls.Add(optionPanel, 0, 2)

        _pivotList = New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(33, 33, 33)
        }
        ' Pre-checks as grouping columns any header containing 项目, 名称, 编码 or 特征; a Nothing header
        ' is treated as empty text, so it is never pre-checked.
        If _plan IsNot Nothing Then
            For i As Integer = 0 To _plan.Headers.Count - 1
                Dim display As String = BuildColumnDisplay(_plan.FirstColumn + i, _plan.Headers(i))
                Dim itemIndex As Integer = _pivotList.Items.Add(New ColumnItem(i + 1, display), False)
                Dim header As String = If(_plan.Headers(i), "")
                If header.Contains("项目") OrElse header.Contains("名称") OrElse header.Contains("编码") OrElse header.Contains("特征") Then
                    _pivotList.SetItemChecked(itemIndex, True)
                End If
            Next
        End If
        root.Controls.Add(_pivotList, 0, 3)

        ' RightToLeft flow puts the first button added (OK) at the far right, with Cancel and Back
        ' to its left.
        Dim footer As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .BackColor = Color.White, .Padding = Padding.Empty}
        Dim ok As Button = CreateFooterButton("确定", True)
        Dim cancel As Button = CreateFooterButton("取消", False)
        Dim back As Button = CreateFooterButton("返回上一步", False)
        AddHandler ok.Click, AddressOf ConfirmOptions
        ' Setting DialogResult on a modal form closes it, so no explicit Close is needed here.
        AddHandler cancel.Click, Sub()
                                     ResultOptions = New 工作表工具.一键提量.OneClickQuantitySheetOptions() With {.Cancelled = True}
                                     DialogResult = WinForms.DialogResult.Cancel
                                 End Sub
        ' Retry together with BackRequested lets the caller tell "go back" apart from a plain
        ' cancel.
        AddHandler back.Click, Sub()
                                   BackRequested = True
                                   DialogResult = WinForms.DialogResult.Retry
                                   Close()
                               End Sub
        footer.Controls.Add(ok)
        footer.Controls.Add(cancel)
        footer.Controls.Add(back)
        root.Controls.Add(footer, 0, 4)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Shared Function CreateLabel(ByVal text As String, Optional ByVal width As Integer = 0) As Label
        Return New Label() With {
            .Text = text,
            .Dock = If(width > 0, DockStyle.None, DockStyle.Fill),
            .Width = If(width > 0, width, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
    End Function

    Private Shared Function CreateFooterButton(ByVal text As String, ByVal isPrimary As Boolean) As Button
        Dim button = WinFormsDialogHelper.CreateFeatureButton(text, isPrimary)
        button.Size = New Size(88, 28)
        button.Margin = New Padding(8, 5, 0, 0)
        Return button
    End Function

    ''' <summary>
    ''' Item indices are 1-based offsets into plan.Headers, not sheet column numbers; -1 marks the
    ''' "不使用" choice, which ConfirmOptions treats as no column.
    ''' </summary>
    Private Sub FillColumnCombo(ByVal combo As ComboBox, ByVal includeNone As Boolean)
        combo.Items.Clear()
        If includeNone Then combo.Items.Add(New ColumnItem(-1, "不使用"))
        If _plan IsNot Nothing Then
            For i As Integer = 0 To _plan.Headers.Count - 1
                combo.Items.Add(New ColumnItem(i + 1, BuildColumnDisplay(_plan.FirstColumn + i, _plan.Headers(i))))
            Next
            If combo.Items.Count > 0 Then combo.SelectedIndex = 0
        End If
    End Sub

    Private Sub SelectLikelyQuantityColumn()
        For i As Integer = 0 To _quantityCombo.Items.Count - 1
            Dim column As ColumnItem = TryCast(_quantityCombo.Items(i), ColumnItem)
            ' Index is 1-based, so Headers is read at Index - 1; the range check skips the -1
            ' "不使用" item.
            If column IsNot Nothing AndAlso _plan IsNot Nothing AndAlso column.Index > 0 AndAlso column.Index <= _plan.Headers.Count Then
                If (If(_plan.Headers(column.Index - 1), "")).Contains("工程量") Then
                    _quantityCombo.SelectedIndex = i
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' For example, FirstColumn 3 with header "  数量 " gives "C列-数量"; a blank or Nothing header is
    ''' shown as "(空字段)".
    ''' </summary>
    Private Shared Function BuildColumnDisplay(ByVal absoluteColumnIndex As Integer, ByVal header As String) As String
        Dim text As String = If(header, "").Trim()
        If text.Length = 0 Then text = "(空字段)"
        Return GetColumnLetter(absoluteColumnIndex) & "列-" & text
    End Function

    ''' <summary>
    ''' Bijective base-26 conversion, with no zero digit. Example: 28 becomes 27, 27 Mod 26 = 1
    ''' gives "B", and 27 \ 26 = 1; then 1 becomes 0, which gives "A", for "AB". Inputs of 0 or less
    ''' return an empty string.
    ''' </summary>
    Private Shared Function GetColumnLetter(ByVal columnIndex As Integer) As String
        Dim result As String = ""
        Dim value As Integer = columnIndex
        Do While value > 0
            value -= 1
            result = ChrW(65 + (value Mod 26)) & result
            value \= 26
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Any failed check returns early and leaves ResultOptions and the form unchanged, so the user
    ''' can correct the selection.
    ''' </summary>
    Private Sub ConfirmOptions(ByVal sender As Object, ByVal e As EventArgs)
        Dim quantity As ColumnItem = TryCast(_quantityCombo.SelectedItem, ColumnItem)
        If quantity Is Nothing OrElse quantity.Index <= 0 Then
            MessageBox.Show(Me, "请选择工程量列。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim options As New 工作表工具.一键提量.OneClickQuantitySheetOptions()
        options.QuantityColumnIndex = quantity.Index
        options.StartRowIndex = CInt(_startRowBox.Value)
        Dim category As ColumnItem = TryCast(_categoryCombo.SelectedItem, ColumnItem)
        ' An unselected combo and the "不使用" item both end up as a non-positive index, and the
        ' later checks treat any value <= 0 as unused.
        options.CategoryColumnIndex = If(category Is Nothing, -1, category.Index)
        Dim area As ColumnItem = TryCast(_areaCombo.SelectedItem, ColumnItem)
        options.AreaColumnIndex = If(area Is Nothing, -1, area.Index)
        ' An area column is accepted only together with a unit-project column.
        If options.AreaColumnIndex > 0 AndAlso options.CategoryColumnIndex <= 0 Then
            MessageBox.Show(Me, "选择标段/区域列时，请同时选择单位工程列。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If options.CategoryColumnIndex > 0 AndAlso options.CategoryColumnIndex = options.QuantityColumnIndex Then
            MessageBox.Show(Me, "单位工程列不能与工程量列相同。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If options.AreaColumnIndex > 0 AndAlso options.AreaColumnIndex = options.QuantityColumnIndex Then
            MessageBox.Show(Me, "标段/区域列不能与工程量列相同。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If options.AreaColumnIndex > 0 AndAlso options.AreaColumnIndex = options.CategoryColumnIndex Then
            MessageBox.Show(Me, "标段/区域列不能与单位工程列相同。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Columns already used as quantity, category or area are silently dropped from the
        ' grouping list, so checking only those columns fails the next check.
        For Each item As ColumnItem In _pivotList.CheckedItems
            If item.Index > 0 AndAlso item.Index <> options.QuantityColumnIndex AndAlso item.Index <> options.CategoryColumnIndex AndAlso item.Index <> options.AreaColumnIndex Then
                options.PivotColumnIndices.Add(item.Index)
            End If
        Next
        If options.PivotColumnIndices.Count = 0 Then
            MessageBox.Show(Me, "请至少选择一个合并分组列。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ResultOptions = options
        DialogResult = WinForms.DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' List and combo entry pairing a 1-based header index with its label; ToString supplies the
    ''' text the controls display.
    ''' </summary>
    Private NotInheritable Class ColumnItem
        Friend ReadOnly Property Index As Integer
        Friend ReadOnly Property DisplayText As String

        Friend Sub New(ByVal index As Integer, ByVal displayText As String)
            Me.Index = index
            Me.DisplayText = displayText
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class
End Class
