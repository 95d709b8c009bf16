' Reads text from the cells selected in Excel, splits each value into up to three parameters with
' a rule, prices each row with a formula chosen from a library, and writes prices or
' specifications back to a column the user picks. Excel selection changes update a status label.
' The extract button fills the BindingList shown in the grid, and edits, pastes and fill-downs in
' the grid re-run the formula for every row. Both writebacks capture undo targets first, then
' write with screen updating, events and automatic calculation paused. The grid, rule and formula
' choices are saved on closing and reloaded in the constructor.
Imports System.ComponentModel
Imports Cost.SELREREN.参数提取
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The dialog keeps one Excel application reference and one list of rows, and every button handler
''' and grid event works on that shared state. _isBusy is set while extraction or a writeback runs;
''' during that time the selection handler and the clear button ignore input.
''' </summary>
Public Class ParameterExtractWinFormsDialog

    ''' <summary>
    ''' Set only through SetExcelApp, so the selection event handler moves with it; while it is
    ''' Nothing, the buttons that need Excel show a message and stop.
    ''' </summary>
    Private _excelApp As Excel.Application

    ''' <summary>
    ''' Each handler that sets this flag resets it in its Finally block, so an early Return or an
    ''' exception does not leave it set.
    ''' </summary>
    Private _isBusy As Boolean = False

    ''' <summary>
    ''' Environment.TickCount at the last AddInExecutionGuard.Pulse call, which lets ShowProgress
    ''' pulse at most once every 200 ms.
    ''' </summary>
    Private _lastDoEventsTick As Integer = 0

    Private ReadOnly lblRangeDisplay As Label = New Label()
    Private ReadOnly txtRule As TextBox = New TextBox()
    ''' <summary>
    ''' The three combos are created by a shared helper as drop-down lists, so the user can only
    ''' pick listed items and never types a name.
    ''' </summary>
    Private ReadOnly cmbFormula As ComboBox = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
    ''' <summary>
    ''' Lists the enabled material formulas (category 主材) and is shown only while the category combo
    ''' is at index 0.
    ''' </summary>
    Private ReadOnly cmbMaterialFormulaName As ComboBox = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
    ''' <summary>
    ''' Lists the enabled labor formulas (category 劳务); it starts hidden and is shown only while the
    ''' category combo is at index 1.
    ''' </summary>
    Private ReadOnly cmbIntervalFormulaName As ComboBox = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
    Private ReadOnly btnExtract As Button
    Private ReadOnly btnPriceWriteback As Button
    Private ReadOnly btnSpecificationWriteback As Button
    Private ReadOnly btnSettings As Button
    Private ReadOnly btnFormulaLibrary As Button
    Private ReadOnly btnClearMemory As Button

    Private ReadOnly parameterGrid As DataGridView = New DataGridView()
    ''' <summary>
    ''' Bound as the grid's DataSource, so rows added or cleared here appear in the grid; its order
    ''' is the grid's row order, and price writeback falls back to that order for offsets.
    ''' </summary>
    Private ReadOnly _rows As BindingList(Of ParameterExtractRow)

    ''' <summary>
    ''' Definitions are reloaded from ParameterFormulaStore by category; the combos hold only names,
    ''' and GetSelectedFormulaDefinition maps the selected name back to an entry in these lists.
    ''' </summary>
    Private _materialFormulaDefinitions As List(Of ParameterFormulaDefinition) = New List(Of ParameterFormulaDefinition)()
    Private _laborFormulaDefinitions As List(Of ParameterFormulaDefinition) = New List(Of ParameterFormulaDefinition)()
    ''' <summary>
    ''' Set to the parsed rule after a successful extraction and reset by the clear button.
    ''' </summary>
    Private _currentRule As ExtractRule

    ''' <summary>
    ''' While True, CellValueChanged skips recalculation, so bulk changes (fill down, paste,
    ''' restore, clear) can write many cells and then recalculate once.
    ''' </summary>
    Private _suppressRowRecalc As Boolean = False
    ''' <summary>
    ''' Created on demand by ShowProgress and closed and dropped by HideProgress.
    ''' </summary>
    Private _progressDialog As ParameterExtractProgressDialog
    ''' <summary>
    ''' Compared with the number of non-blank cells to extract, and above it the user must confirm:
    ''' 20000 cells proceed silently, 20001 prompt.
    ''' </summary>
    Private Const LargeExtractWarningThreshold As Double = 20000

    Public Sub New()
        ' _rows and the buttons are created before InitializeUI because it sizes the buttons,
        ' wires their handlers and binds the grid to _rows.
        _rows = New BindingList(Of ParameterExtractRow)()
        btnExtract = WinFormsDialogHelper.CreateFeatureButton("开始提取", True)
        btnPriceWriteback = WinFormsDialogHelper.CreateFeatureButton("价格回填", True)
        btnSpecificationWriteback = WinFormsDialogHelper.CreateFeatureButton("规格回填", False)
        btnSettings = WinFormsDialogHelper.CreateFeatureButton("设置", False)
        btnFormulaLibrary = WinFormsDialogHelper.CreateFeatureButton("公式库", False)
        btnClearMemory = WinFormsDialogHelper.CreateFeatureButton("清理记忆", False)

        ' Memory is restored after the UI exists because it writes into the rule box, the combos
        ' and the rows; transparent text backgrounds are applied last so they reach every control
        ' added above.
        InitializeUI()
        RestoreMemory()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' The selection label follows Excel through SheetSelectionChange; the handler moves with the
    ''' application instance.
    ''' </summary>
    Public Sub SetExcelApp(excelApp As Excel.Application)
        ' Unhooking from the previous instance first means setting the same application twice does
        ' not attach two handlers, and passing Nothing simply detaches.
        If _excelApp IsNot Nothing Then
            RemoveHandler _excelApp.SheetSelectionChange, AddressOf Excel_SheetSelectionChange
        End If
        _excelApp = excelApp
        If _excelApp IsNot Nothing Then
            AddHandler _excelApp.SheetSelectionChange, AddressOf Excel_SheetSelectionChange
        End If
        ' Refreshing at once makes the label show the new instance's selection, or none, without
        ' waiting for a selection change.
        UpdateRangeDisplay()
    End Sub

    ''' <summary>
    ''' Closing remembers the grid for the next opening and lets go of the Excel event.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Memory is saved before detaching, while the grid still holds its rows; detaching stops
        ' Excel from raising events into a closed form.
        SaveMemory()
        SetExcelApp(Nothing)
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub Excel_SheetSelectionChange(Sh As Object, Target As Excel.Range)
        ' Selection events that arrive while an operation runs are dropped; the label catches up
        ' on the next selection change or when the form is activated again.
        If _isBusy Then Return

        ' The event may arrive on a thread other than the form's; BeginInvoke queues the update on
        ' the UI thread without making Excel's event call wait for it.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub()
                               UpdateRangeDisplay()
                           End Sub)
        Else
            UpdateRangeDisplay()
        End If
    End Sub
    ''' <summary>
    ''' Falls back to "(无)" when there is no Excel instance, when the selection is not a range (for
    ''' example a shape), or when reading it throws.
    ''' </summary>
    Private Sub UpdateRangeDisplay()
        If lblRangeDisplay Is Nothing Then Return
        If _excelApp Is Nothing Then
            lblRangeDisplay.Text = "当前选区: (无)"
            Return
        End If

        Try
            Dim targetRange As Excel.Range = TryCast(_excelApp.Selection, Excel.Range)

            If targetRange IsNot Nothing Then
                ' Address(False, False) gives a relative address without dollar signs, for example
                ' B2:D10 rather than $B$2:$D$10.
                lblRangeDisplay.Text = "当前选区: " & targetRange.Address(False, False)
            Else
                lblRangeDisplay.Text = "当前选区: (无)"
            End If
        Catch ex As Exception
            lblRangeDisplay.Text = "当前选区: (无)"
        End Try
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "参数提取与价格回填", New Size(1040, 700), New Size(780, 520), Nothing, True, True)
        Me.MinimizeBox = True

        ' Four rows: a fixed 38-pixel selection banner, the rule line and the action line sized to
        ' their content, and the grid taking all remaining height.
        Dim mainLayout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 4}
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Controls.Add(mainLayout)

        Dim selectionPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(248, 248, 248), .Margin = New Padding(0, 0, 0, 6)}
        WinFormsDialogHelper.AddFeatureBorder(selectionPanel, Color.FromArgb(33, 115, 70))
        lblRangeDisplay.Text = "当前选区: (无)"
        lblRangeDisplay.Dock = DockStyle.Fill
        lblRangeDisplay.BackColor = Color.Transparent
        lblRangeDisplay.ForeColor = Color.FromArgb(33, 115, 70)
        lblRangeDisplay.Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
        lblRangeDisplay.Padding = New Padding(10, 0, 10, 0)
        lblRangeDisplay.TextAlign = ContentAlignment.MiddleLeft
        selectionPanel.Controls.Add(lblRangeDisplay)
        mainLayout.Controls.Add(selectionPanel, 0, 0)

        Dim ruleLine = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0), .AutoSize = True}
        Dim lblRule = New Label() With {.Text = "规则:", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0), .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)}
        ' The default rule. The same literal is used by the clear button, by RestoreMemory when
        ' the stored rule is blank, and by SaveMemory to decide that an empty session is not
        ' saved.
        txtRule.Text = "2*1*1"
        Dim txtRulePanel = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtRule, 180, 28)
        txtRulePanel.Margin = New Padding(0, 2, 12, 0)
        btnExtract.Size = New Size(90, 28)
        btnExtract.Margin = New Padding(0, 2, 0, 0)
        AddHandler btnExtract.Click, AddressOf BtnExtract_Click
        ruleLine.Controls.AddRange(New Control() {lblRule, txtRulePanel, btnExtract})
        mainLayout.Controls.Add(ruleLine, 0, 1)

        Dim actionLine = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .Margin = New Padding(0, 8, 0, 0), .AutoSize = True, .WrapContents = True}
        Dim comboHeight = 28
        Dim formulaCategoryWidth = 156
        Dim formulaNameWidth = 260
        cmbFormula.Size = New Size(formulaCategoryWidth, comboHeight)
        cmbFormula.Margin = New Padding(0, 1, 10, 0)
        ConfigureInlineComboBox(cmbFormula)
        cmbFormula.DropDownWidth = formulaCategoryWidth
        ' Index 0 is material formula pricing and index 1 is labor formula pricing.
        ' GetSelectedFormulaDefinition, UpdateCalculatedValues and the saved FormulaCategoryIndex
        ' all depend on that index, so the item order must not change.
        cmbFormula.Items.AddRange(New Object() {"主材公式价格", "劳务公式价格"})
        ' This runs before the handler is attached, so it does not raise
        ' CmbFormula_SelectedIndexChanged.
        cmbFormula.SelectedIndex = 0
        AddHandler cmbFormula.SelectedIndexChanged, AddressOf CmbFormula_SelectedIndexChanged

        cmbMaterialFormulaName.Size = New Size(formulaNameWidth, comboHeight)
        cmbMaterialFormulaName.Margin = New Padding(0, 1, 14, 0)
        cmbMaterialFormulaName.DropDownWidth = Math.Max(formulaNameWidth, 280)
        ConfigureInlineComboBox(cmbMaterialFormulaName)
        ' A different formula can change which optional columns apply and every row's result, so
        ' both are refreshed.
        AddHandler cmbMaterialFormulaName.SelectedIndexChanged, Sub(s, ev)
                                                                    UpdateActiveParameterColumns()
                                                                    UpdateCalculatedValues()
                                                                End Sub

        cmbIntervalFormulaName.Size = New Size(formulaNameWidth, comboHeight)
        cmbIntervalFormulaName.Margin = New Padding(0, 1, 14, 0)
        cmbIntervalFormulaName.Visible = False
        cmbIntervalFormulaName.DropDownWidth = Math.Max(formulaNameWidth, 280)
        ConfigureInlineComboBox(cmbIntervalFormulaName)
        AddHandler cmbIntervalFormulaName.SelectedIndexChanged, Sub(s, ev)
                                                                    UpdateActiveParameterColumns()
                                                                    UpdateCalculatedValues()
                                                                End Sub
        ' Filled before the grid columns exist. The selection handlers do fire, but
        ' UpdateActiveParameterColumns returns early on a grid with no columns and
        ' UpdateCalculatedValues returns early on an empty list, so the effective refresh comes
        ' later in RestoreMemory.
        ReloadFormulaNameCombos()

        btnPriceWriteback.Size = New Size(95, comboHeight)
        btnPriceWriteback.Margin = New Padding(0, 1, 8, 0)
        AddHandler btnPriceWriteback.Click, AddressOf BtnPriceWriteback_Click

        btnSpecificationWriteback.Size = New Size(95, comboHeight)
        btnSpecificationWriteback.Margin = New Padding(0, 1, 8, 0)
        AddHandler btnSpecificationWriteback.Click, AddressOf BtnSpecificationWriteback_Click

        btnSettings.Size = New Size(70, comboHeight)

        btnSettings.Margin = New Padding(0, 1, 8, 0)

        AddHandler btnSettings.Click, AddressOf BtnSettings_Click

        btnFormulaLibrary.Size = New Size(78, comboHeight)
        btnFormulaLibrary.Margin = New Padding(0, 1, 0, 0)
        AddHandler btnFormulaLibrary.Click, AddressOf BtnFormulaLibrary_Click

        btnClearMemory.Size = New Size(88, comboHeight)
        btnClearMemory.Margin = New Padding(8, 1, 0, 0)

        AddHandler btnClearMemory.Click, AddressOf BtnClearMemory_Click

        ' Only one of the two formula-name combos is visible at a time, so the buttons after them
        ' shift when the category changes.
        actionLine.Controls.AddRange(New Control() {cmbFormula, cmbMaterialFormulaName, cmbIntervalFormulaName, btnPriceWriteback, btnSpecificationWriteback, btnSettings, btnFormulaLibrary, btnClearMemory})
        mainLayout.Controls.Add(actionLine, 0, 2)

        parameterGrid.Dock = DockStyle.Fill
        parameterGrid.Margin = New Padding(0, 10, 0, 0)
        ' Only the columns defined below are shown, each bound to a ParameterExtractRow property
        ' through DataPropertyName. The Name values are looked up by string elsewhere (P1, P2, P3,
        ' CopperPrice, ProcessFee), so renaming a column breaks those lookups.
        parameterGrid.AutoGenerateColumns = False
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(parameterGrid)
        ' Column order matters for paste, because pasted tab-separated values go to consecutive
        ' column indexes from the current cell. Index, Address, SourceText, ResultText and Error
        ' are read-only; P1 to P3, Brand, CopperPrice and ProcessFee are editable.
        parameterGrid.Columns.AddRange(New DataGridViewColumn() {New DataGridViewTextBoxColumn() With {.Name = "Index", .HeaderText = "序号", .DataPropertyName = "Index", .Width = 50, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "Address", .HeaderText = "单元格", .DataPropertyName = "Address", .Width = 80, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "SourceText", .HeaderText = "原值", .DataPropertyName = "SourceText", .Width = 130, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "P1", .HeaderText = "参数1", .DataPropertyName = "P1", .Width = 70, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "P2", .HeaderText = "参数2", .DataPropertyName = "P2", .Width = 70, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "P3", .HeaderText = "参数3", .DataPropertyName = "P3", .Width = 70, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "Brand", .HeaderText = "品牌", .DataPropertyName = "Brand", .Width = 90, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "CopperPrice", .HeaderText = "铜价", .DataPropertyName = "CopperPrice", .Width = 90, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "ProcessFee", .HeaderText = "加工费", .DataPropertyName = "ProcessFee", .Width = 90, .SortMode = DataGridViewColumnSortMode.NotSortable}, New DataGridViewTextBoxColumn() With {.Name = "ResultText", .HeaderText = "计算结果", .DataPropertyName = "ResultText", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 220, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable, .DefaultCellStyle = New DataGridViewCellStyle() With {.WrapMode = DataGridViewTriState.False}}, New DataGridViewTextBoxColumn() With {.Name = "Error", .HeaderText = "状态", .DataPropertyName = "Error", .Width = 100, .ReadOnly = True, .SortMode = DataGridViewColumnSortMode.NotSortable}})
        ' Binding after the columns exist lets each column pick up the row property named by its
        ' DataPropertyName.
        parameterGrid.DataSource = _rows
        AddHandler parameterGrid.CellClick, AddressOf DataGridView_CellClick
        AddHandler parameterGrid.CellValueChanged, AddressOf DataGridView_CellValueChanged
        AddHandler parameterGrid.CurrentCellDirtyStateChanged, AddressOf DataGridView_CurrentCellDirtyStateChanged
        AddHandler parameterGrid.KeyDown, AddressOf DataGridView_KeyDown
        mainLayout.Controls.Add(parameterGrid, 0, 3)

        Me.Padding = New Padding(20, 16, 20, 16)
        ' On load the rule box gets focus with its text selected, so typing replaces the whole
        ' rule.
        AddHandler Me.Load, Sub(_s, _ev)
                                txtRule.Focus()
                                txtRule.SelectAll()
                            End Sub
        ' Refreshing on activation covers selection changes that were dropped while an operation
        ' was running.
        AddHandler Me.Activated, Sub(_s, _ev)
                                     UpdateRangeDisplay()
                                 End Sub
    End Sub

    ''' <summary>
    ''' Owner-draw makes InlineComboBox_DrawItem paint each item. Fixed 22-pixel items in a
    ''' 220-pixel drop-down show ten entries at a time, and IntegralHeight off keeps the list at
    ''' exactly that height.
    ''' </summary>
    Private Sub ConfigureInlineComboBox(cmb As ComboBox)
        If cmb Is Nothing Then Return

        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmb)
        cmb.DrawMode = DrawMode.OwnerDrawFixed
        cmb.ItemHeight = 22
        cmb.IntegralHeight = False
        cmb.DropDownHeight = 220
        AddHandler cmb.DrawItem, AddressOf InlineComboBox_DrawItem
    End Sub

    ''' <summary>
    ''' The background, including the highlight, is painted first. When e.Index is negative the
    ''' current selection is drawn instead, and when there is still no valid index only the
    ''' background remains.
    ''' </summary>
    Private Sub InlineComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        e.DrawBackground()

        Dim cmb = TryCast(sender, ComboBox)
        If cmb Is Nothing Then
            Return
        End If

        Dim index = e.Index
        If index < 0 Then
            index = cmb.SelectedIndex
        End If
        If index < 0 OrElse index >= cmb.Items.Count Then
            Return
        End If

        Dim itemText As String = ""
        Try
            ' Convert.ToString turns a Nothing item into an empty string, and any exception also
            ' leaves the text empty so painting continues.
            itemText = Convert.ToString(cmb.Items(index))
        Catch
            itemText = ""
        End Try

        Dim itemForeColor = If((e.State And DrawItemState.Disabled) = DrawItemState.Disabled, SystemColors.GrayText, cmb.ForeColor)
        ' The text is inset two pixels on each side and cut off with an ellipsis, so long formula
        ' names stay on one line within the box width.
        Dim textBounds = Rectangle.Inflate(e.Bounds, -2, 0)
        TextRenderer.DrawText(e.Graphics, itemText, cmb.Font, textBounds, itemForeColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Creates the progress dialog on first use, or again after it was closed, and shows it
    ''' modeless with this form as owner so it stays above the form.
    ''' </summary>
    Private Sub ShowProgress(statusText As String, percent As Integer)
        If _progressDialog Is Nothing OrElse _progressDialog.IsDisposed Then
            _progressDialog = New ParameterExtractProgressDialog()
            _progressDialog.Show(Me)
        End If
        _progressDialog.UpdateStatus(statusText, percent)
        Dim tickNow = Environment.TickCount
        ' Pulses at most once every 200 ms however often progress is reported: 5000 rows processed
        ' in one second call UpdateStatus 5000 times but Pulse about five times.
        If Math.Abs(tickNow - _lastDoEventsTick) >= 200 Then
            _lastDoEventsTick = tickNow
            AddInExecutionGuard.Pulse()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the reference makes the next ShowProgress build a fresh dialog; calling this when
    ''' no dialog exists only resets the field.
    ''' </summary>
    Private Sub HideProgress()
        If _progressDialog IsNot Nothing AndAlso Not _progressDialog.IsDisposed Then
            _progressDialog.Close()
        End If
        _progressDialog = Nothing
    End Sub

    Private Sub CmbFormula_SelectedIndexChanged(_sender As Object, _e As EventArgs)
        ' Index 0 shows only the material name combo and index 1 only the labor one; any other
        ' index hides both.
        Dim useMaterial = cmbFormula IsNot Nothing AndAlso cmbFormula.SelectedIndex = 0
        Dim useInterval = cmbFormula IsNot Nothing AndAlso cmbFormula.SelectedIndex = 1

        If cmbMaterialFormulaName IsNot Nothing Then
            cmbMaterialFormulaName.Enabled = useMaterial
            cmbMaterialFormulaName.Visible = useMaterial
        End If

        If cmbIntervalFormulaName IsNot Nothing Then
            cmbIntervalFormulaName.Enabled = useInterval
            cmbIntervalFormulaName.Visible = useInterval
        End If

        UpdateActiveParameterColumns()
        UpdateCalculatedValues()
    End Sub

    ''' <summary>
    ''' Reloads both definition lists from the store and refills the combos, keeping the given names
    ''' selected when they still exist; otherwise each combo falls back to its first entry.
    ''' </summary>
    Private Sub ReloadFormulaNameCombos(Optional preferredMaterialName As String = Nothing, Optional preferredLaborName As String = Nothing)
        _materialFormulaDefinitions = ParameterFormulaStore.GetDefinitionsByCategory("主材")
        _laborFormulaDefinitions = ParameterFormulaStore.GetDefinitionsByCategory("劳务")

        PopulateFormulaCombo(cmbMaterialFormulaName, _materialFormulaDefinitions, preferredMaterialName)
        PopulateFormulaCombo(cmbIntervalFormulaName, _laborFormulaDefinitions, preferredLaborName)
    End Sub

    ''' <summary>
    ''' Only non-null, enabled definitions are listed, and a null name becomes an empty entry. The
    ''' preferred name is matched case-insensitively; with no match or no preferred name the first
    ''' item is selected, and an empty combo is left with no selection. Setting SelectedIndex raises
    ''' the combo's SelectedIndexChanged handlers.
    ''' </summary>
    Private Sub PopulateFormulaCombo(combo As ComboBox, definitions As List(Of ParameterFormulaDefinition), preferredName As String)
        If combo Is Nothing Then Return
        combo.Items.Clear()
        If definitions IsNot Nothing Then
            For Each item In definitions
                If item Is Nothing OrElse Not item.Enabled Then Continue For
                combo.Items.Add(If(item.Name, ""))
            Next
        End If
        If combo.Items.Count = 0 Then Return

        Dim selected As Integer = -1
        If Not String.IsNullOrWhiteSpace(preferredName) Then
            For i As Integer = 0 To combo.Items.Count - 1
                If String.Equals(combo.Items(i).ToString(), preferredName, StringComparison.OrdinalIgnoreCase) Then
                    selected = i
                    Exit For
                End If
            Next
        End If

        combo.SelectedIndex = If(selected >= 0, selected, 0)
    End Sub

    ''' <summary>
    ''' Resolves the definition for the current category and name. It returns Nothing when no
    ''' category is selected, when the name combo is empty, or when the name no longer matches a
    ''' loaded definition.
    ''' </summary>
    Private Function GetSelectedFormulaDefinition() As ParameterFormulaDefinition
        Select Case If(cmbFormula Is Nothing, -1, cmbFormula.SelectedIndex)
            Case 0
                Return FindLoadedFormulaDefinition(_materialFormulaDefinitions, GetSelectedComboText(cmbMaterialFormulaName))
            Case 1
                Return FindLoadedFormulaDefinition(_laborFormulaDefinitions, GetSelectedComboText(cmbIntervalFormulaName))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The copper price and processing fee columns are shown only for a material formula whose
    ''' result formula mentions one of the listed variable names; labor formulas and a missing
    ''' definition hide both. For example, a material result formula P1*铜价/1000 shows the copper
    ''' price column and hides the fee column.
    ''' </summary>
    Private Sub UpdateActiveParameterColumns()
        If parameterGrid.Columns.Count = 0 Then Return

        Dim definition = GetSelectedFormulaDefinition()
        Dim resultFormula = If(definition?.ResultFormula, "")
        Dim isMaterial = definition IsNot Nothing AndAlso ParameterFormulaConstants.NormalizeCategory(definition.Category) = "主材"

        parameterGrid.Columns("CopperPrice").Visible = isMaterial AndAlso FormulaUsesVariable(resultFormula, "铜价", "电解铜价格", "CopperPrice", "Copper")
        parameterGrid.Columns("ProcessFee").Visible = isMaterial AndAlso FormulaUsesVariable(resultFormula, "加工费", "ProcessFee", "Fee")
    End Sub

    ''' <summary>
    ''' This is a case-insensitive substring test, not a parse. "Fee" also matches "ProcessFee", and
    ''' a name inside a longer identifier or text still counts as a use.
    ''' </summary>
    Private Shared Function FormulaUsesVariable(expression As String, ParamArray names() As String) As Boolean
        Dim expressionText As String = If(expression, "")
        For Each variableName In names
            If expressionText.IndexOf(variableName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares trimmed names case-insensitively and returns the first match; a blank name or a
    ''' Nothing list gives Nothing.
    ''' </summary>
    Private Shared Function FindLoadedFormulaDefinition(definitions As List(Of ParameterFormulaDefinition), formulaName As String) As ParameterFormulaDefinition
        Dim trimmedName As String = If(formulaName, "").Trim()
        If definitions Is Nothing OrElse trimmedName.Length = 0 Then
            Return Nothing
        End If

        For Each item In definitions
            If item Is Nothing Then Continue For
            If String.Equals(If(item.Name, "").Trim(), trimmedName, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing when nothing is selected, so callers can compare
    ''' it or store it directly.
    ''' </summary>
    Private Shared Function GetSelectedComboText(combo As ComboBox) As String
        If combo Is Nothing OrElse combo.SelectedItem Is Nothing Then Return ""
        Return combo.SelectedItem.ToString()
    End Function

    ''' <summary>
    ''' Commits a cell edit as soon as the cell becomes dirty, so CellValueChanged fires and results
    ''' update without the user leaving the cell.
    ''' </summary>
    Private Sub DataGridView_CurrentCellDirtyStateChanged(_sender As Object, _e As EventArgs)
        If parameterGrid.IsCurrentCellDirty Then
            parameterGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+D and Ctrl+V are handled here rather than by the grid, and SuppressKeyPress keeps the
    ''' key from also reaching the cell.
    ''' </summary>
    Private Sub DataGridView_KeyDown(_sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.D Then
            FillSelectedCellsDown()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.Control AndAlso e.KeyCode = Keys.V Then
            PasteClipboardIntoGrid()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Works column by column: the selected editable cells in each column are sorted by row and all
    ''' take the value of the topmost one. The rows need not be adjacent; for example, P1 selected
    ''' in rows 2, 5 and 7 copies row 2's P1 into rows 5 and 7. Read-only cells are skipped, and a
    ''' column with only one selected cell is left alone.
    ''' </summary>
    Private Sub FillSelectedCellsDown()
        ' Fewer than two selected cells in total leaves nothing to fill.
        If parameterGrid.SelectedCells Is Nothing OrElse parameterGrid.SelectedCells.Count < 2 Then Return

        Dim columns As New Dictionary(Of Integer, List(Of DataGridViewCell))()
        For Each rawCell As Object In parameterGrid.SelectedCells
            Dim selectedCell = TryCast(rawCell, DataGridViewCell)
            If selectedCell Is Nothing OrElse selectedCell.ReadOnly OrElse selectedCell.RowIndex < 0 Then Continue For
            If Not columns.ContainsKey(selectedCell.ColumnIndex) Then
                columns(selectedCell.ColumnIndex) = New List(Of DataGridViewCell)()
            End If
            columns(selectedCell.ColumnIndex).Add(selectedCell)
        Next

        ' Per-cell recalculation is suppressed during the copy and one recalculation runs
        ' afterwards; the Finally clears the flag even if an assignment throws.
        _suppressRowRecalc = True
        Try
            For Each kvp In columns
                kvp.Value.Sort(Function(leftCell, rightCell) leftCell.RowIndex.CompareTo(rightCell.RowIndex))
                If kvp.Value.Count < 2 Then Continue For

                Dim firstValue As Object = kvp.Value(0).Value
                For index As Integer = 1 To kvp.Value.Count - 1
                    kvp.Value(index).Value = firstValue
                Next
            Next
        Finally
            _suppressRowRecalc = False
        End Try

        UpdateCalculatedValues()
    End Sub

    ''' <summary>
    ''' Pastes tab-separated text row by row from the current cell. Lines beyond the last grid row
    ''' are dropped because no rows are added, and values beyond the last column are dropped too.
    ''' Read-only or hidden columns are skipped but still use up a position. For example, 10, 20 and
    ''' 30 on one line pasted into P2 set P2 = 10, P3 = 20 and Brand = 30.
    ''' </summary>
    Private Sub PasteClipboardIntoGrid()
        If parameterGrid.CurrentCell Is Nothing OrElse Not Clipboard.ContainsText() Then Return

        ' Line endings are normalized to LF and trailing LFs are trimmed, so text copied from
        ' Excel, which ends with a line break, does not produce an empty last line.
        Dim lines = Clipboard.GetText().Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
        Dim startRow = parameterGrid.CurrentCell.RowIndex
        Dim startColumn = parameterGrid.CurrentCell.ColumnIndex

        _suppressRowRecalc = True
        Try
            For lineOffset As Integer = 0 To lines.Length - 1
                Dim targetRow = startRow + lineOffset
                If targetRow < 0 Then Exit For
                If targetRow >= parameterGrid.Rows.Count Then Exit For

                Dim parts = lines(lineOffset).Split(ControlChars.Tab)
                For partOffset As Integer = 0 To parts.Length - 1
                    Dim targetColumn = startColumn + partOffset
                    If targetColumn < 0 OrElse targetColumn >= parameterGrid.Columns.Count Then Exit For
                    Dim targetCell = parameterGrid.Rows(targetRow).Cells(targetColumn)
                    ' A skipped column still consumes its value. Pasting a, b and c from P3 while
                    ' the copper price column is hidden puts a in P3 and b in Brand, and c is lost
                    ' with the hidden column.
                    If targetCell.ReadOnly OrElse Not parameterGrid.Columns(targetColumn).Visible Then Continue For
                    targetCell.Value = parts(partOffset)
                Next
            Next
        Finally
            _suppressRowRecalc = False
        End Try

        UpdateCalculatedValues()
    End Sub

    ''' <summary>
    ''' Only edits to formula inputs (P1 to P3, copper price, processing fee) clear that row's
    ''' status and trigger recalculation; a Brand edit does neither. The recalculation covers every
    ''' row, not just the edited one.
    ''' </summary>
    Private Sub DataGridView_CellValueChanged(_sender As Object, e As DataGridViewCellEventArgs)
        If _suppressRowRecalc OrElse e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return

        Dim columnName = parameterGrid.Columns(e.ColumnIndex).Name
        If columnName = "P1" OrElse columnName = "P2" OrElse columnName = "P3" OrElse columnName = "CopperPrice" OrElse columnName = "ProcessFee" Then
            _rows(e.RowIndex).Error = ""
            UpdateCalculatedValues()
        End If
    End Sub

    ''' <summary>
    ''' Clicking a row takes Excel to that row's source cell. The sheet is looked up by name in the
    ''' active workbook only, so a row whose sheet is not there does nothing, and any failed COM
    ''' step ends the handler quietly.
    ''' </summary>
    Private Sub DataGridView_CellClick(_sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return

        Dim row = _rows(e.RowIndex)
        If row Is Nothing Then Return
        If _excelApp Is Nothing Then Return

        Try
            If String.IsNullOrWhiteSpace(row.WorksheetName) OrElse row.SourceRow <= 0 OrElse row.SourceColumn <= 0 Then Return

            Dim workbook As Excel.Workbook = Nothing
            Try
                workbook = _excelApp.ActiveWorkbook
            Catch
                workbook = Nothing
            End Try
            If workbook Is Nothing Then Return

            Dim targetSheet As Excel.Worksheet = Nothing
            Try
                targetSheet = TryCast(workbook.Worksheets(row.WorksheetName), Excel.Worksheet)
            Catch
                targetSheet = Nothing
            End Try
            If targetSheet Is Nothing Then Return

            Dim sourceCellRange As Excel.Range = Nothing
            Try
                sourceCellRange = TryCast(targetSheet.Cells(row.SourceRow, row.SourceColumn), Excel.Range)
            Catch
                sourceCellRange = Nothing
            End Try
            If sourceCellRange Is Nothing Then Return

            Try
                targetSheet.Activate()
                sourceCellRange.Select()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the settings dialog modally and disposes it afterwards; an error opening it is shown
    ''' in a message box instead of being thrown.
    ''' </summary>
    Private Sub BtnSettings_Click(_sender As Object, _e As EventArgs)
        Try
            Using dlg As New ParameterExtractSettingsDialog()
                dlg.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("设置失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the rule, the category and both name combos to their first entries, empties the grid
    ''' and deletes the saved memory. It does nothing while an operation is running.
    ''' </summary>
    Private Sub BtnClearMemory_Click(_sender As Object, _e As EventArgs)
        If _isBusy Then Return
        _suppressRowRecalc = True
        Try
            txtRule.Text = "2*1*1"
            If cmbFormula.Items.Count > 0 Then
                cmbFormula.SelectedIndex = 0
            End If
            If cmbMaterialFormulaName.Items.Count > 0 Then
                cmbMaterialFormulaName.SelectedIndex = 0
            End If
            If cmbIntervalFormulaName.Items.Count > 0 Then
                cmbIntervalFormulaName.SelectedIndex = 0
            End If
            _currentRule = Nothing
            _rows.Clear()

            ParameterExtractMemoryStore.Clear()
        Finally
            _suppressRowRecalc = False
        End Try

        ' Columns are refreshed explicitly because resetting a combo that is already at index 0
        ' raises no change event.
        UpdateActiveParameterColumns()
        parameterGrid.Refresh()
    End Sub

    ''' <summary>
    ''' The current names are captured before the library opens, so that after OK the reloaded
    ''' combos reselect the same formulas if they still exist; after Cancel nothing is reloaded.
    ''' </summary>
    Private Sub BtnFormulaLibrary_Click(_sender As Object, _e As EventArgs)
        Try
            Dim selectedMaterial As String = GetSelectedComboText(cmbMaterialFormulaName)
            Dim selectedLabor As String = GetSelectedComboText(cmbIntervalFormulaName)
            Using dlg As New ParameterFormulaManagerDialog()
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ReloadFormulaNameCombos(selectedMaterial, selectedLabor)
                    UpdateCalculatedValues()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("打开公式库失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the rule, takes Excel's selection, reduces it to the non-blank cells inside the
    ''' sheet's data range, asks for confirmation above the threshold, then rebuilds the rows and
    ''' computes results. Every early Return still passes through Finally, which clears _isBusy.
    ''' </summary>
    Private Sub BtnExtract_Click(_sender As Object, _e As EventArgs)
        Try

            If _isBusy Then Return
            _isBusy = True

            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim ruleTextValue As String = If(txtRule.Text, "")
            ' A rule that fails to parse shows the parser's error text and leaves the current rows
            ' untouched.
            ruleTextValue = ruleTextValue.Trim()

            Dim rule As ExtractRule = Nothing
            Dim err As String = ""
            If Not ParameterExtractEngine.TryParseRule(ruleTextValue, rule, err) Then
                MessageBox.Show("规则格式不正确：" & err, "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim selectionObj As Object = Nothing
            Try
                ' Reading Selection can throw; that leaves the value as Nothing, which the cast
                ' below handles like a selection that is not a range.
                selectionObj = _excelApp.Selection
            Catch
            End Try

            Dim selectedRange As Excel.Range = TryCast(selectionObj, Excel.Range)
            If selectedRange Is Nothing Then
                MessageBox.Show("请先在 Excel 中选中要提取的区域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim effectiveCells As List(Of ExtractSourceCellInfo) = Nothing
            Dim effectiveRowCount As Integer = 0
            Dim effectiveColumnCount As Integer = 0
            Dim effectiveCellCount As Integer = 0
            Dim collectError As String = ""
            If Not TryCollectEffectiveCells(selectedRange, effectiveCells, effectiveRowCount, effectiveColumnCount, effectiveCellCount, collectError) Then
                MessageBox.Show(collectError, "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Declining the prompt returns before any row is touched.
            If Not ConfirmLargeExtraction(effectiveRowCount, effectiveColumnCount, effectiveCellCount) Then
                Return
            End If


            ' 只有成功才覆盖
            _currentRule = rule
            ' Rows are rebuilt first and then priced in one pass with the current formula.
            ExtractFromCells(effectiveCells, rule)
            UpdateCalculatedValues()
        Catch ex As Exception
            MessageBox.Show("提取失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _isBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds _rows from the collected cells. Brand, copper price and processing fee entered
    ''' earlier are carried over when the same sheet, row and column appear again, so re-extracting
    ''' with a new rule keeps manual inputs. Index starts at 1 in collection order, and blank source
    ''' text gets the status 空值 without calling the parser.
    ''' </summary>
    Private Sub ExtractFromCells(cells As List(Of ExtractSourceCellInfo), rule As ExtractRule)
        ' Keys combine sheet name, row and column, with sheet names compared case-insensitively as
        ' Excel itself treats them.
        Dim oldByAddress As New Dictionary(Of String, ParameterExtractRow)(StringComparer.OrdinalIgnoreCase)
        For Each rowItem As ParameterExtractRow In _rows
            If rowItem Is Nothing Then Continue For
            oldByAddress(BuildRowMemoryKey(rowItem.WorksheetName, rowItem.SourceRow, rowItem.SourceColumn)) = rowItem
        Next

        _rows.Clear()
        ' With no cell list the grid is simply left empty and no progress dialog appears.
        If cells Is Nothing Then Return

        Dim total As Integer = cells.Count
        Dim index As Integer = 1
        ShowProgress("正在提取参数... 0 / " & total, 0)

        For Each sourceCell In cells
            Dim worksheetName As String = If(sourceCell.WorksheetName, "")
            Dim sourceRow As Integer = sourceCell.Row
            Dim sourceColumn As Integer = sourceCell.Column
            Dim address As String = If(sourceCell.Address, "")
            Dim sourceText As String = If(sourceCell.SourceText, "")

            Dim p1 As String = ""
            Dim p2 As String = ""
            Dim p3 As String = ""
            Dim err As String = ""

            If String.IsNullOrWhiteSpace(sourceText) Then
                err = "空值"
            Else
                ' The parser's return value is not checked here. On failure its error text becomes
                ' the row's status, and the parameters hold whatever it left in them.
                ParameterExtractEngine.TryExtractParameters(sourceText, rule, p1, p2, p3, err)
            End If

            Dim rowItem = New ParameterExtractRow() With {
                .Index = index,
                .Address = address,
                .WorksheetName = worksheetName,
                .SourceRow = sourceRow,
                .SourceColumn = sourceColumn,
                .SourceText = sourceText,
                .P1 = p1,
                .P2 = p2,
                .P3 = p3,
                .Error = err
            }

            Dim oldRow As ParameterExtractRow = Nothing
            If oldByAddress.TryGetValue(BuildRowMemoryKey(worksheetName, sourceRow, sourceColumn), oldRow) Then
                rowItem.Brand = If(oldRow.Brand, "")
                rowItem.CopperPrice = If(oldRow.CopperPrice, "")
                rowItem.ProcessFee = If(oldRow.ProcessFee, "")
            End If

            _rows.Add(rowItem)

            ' The percentage is index * 100 / total rounded by CInt; for example, row 3 of 7 gives
            ' 42.86, shown as 43. Math.Max keeps a zero total from dividing by zero.
            ShowProgress("正在提取参数... " & index & " / " & total,
                         CInt(index * 100 / Math.Max(1, total)))
            index += 1
        Next

        HideProgress()
    End Sub

    ''' <summary>
    ''' The null-character separator keeps the numeric parts apart: row 1, column 23 and row 12,
    ''' column 3 would both read 123 if concatenated plainly, but they give different keys here.
    ''' </summary>
    Private Shared Function BuildRowMemoryKey(worksheetName As String, row As Integer, column As Integer) As String
        Return worksheetName & ControlChars.NullChar & row.ToString() & ControlChars.NullChar & column.ToString()
    End Function

    ''' <summary>
    ''' Limits the selection to the part that holds data by intersecting it with A1 through the
    ''' sheet's last used row and column, then drops blank cells. Selecting all of column C on a
    ''' sheet whose last content is at F500 scans C1:C500 instead of every row. The row and column
    ''' counts are distinct rows and columns among the kept cells and only feed the confirmation
    ''' message.
    ''' </summary>
    Private Function TryCollectEffectiveCells(sourceRange As Excel.Range, ByRef effectiveCells As List(Of ExtractSourceCellInfo), ByRef effectiveRowCount As Integer, ByRef effectiveColumnCount As Integer, ByRef effectiveCellCount As Integer, ByRef err As String) As Boolean
        effectiveCells = Nothing
        effectiveRowCount = 0
        effectiveColumnCount = 0
        effectiveCellCount = 0
        err = ""

        If sourceRange Is Nothing Then
            err = "请先在 Excel 中选中要提取的区域。"
            Return False
        End If

        Dim workingSheet As Excel.Worksheet = Nothing
        Try
            workingSheet = sourceRange.Worksheet
        Catch
            workingSheet = Nothing
        End Try

        If workingSheet Is Nothing Then
            err = "未能获取当前工作表。"
            Return False
        End If

        Dim dataRange As Excel.Range = Nothing
        If Not TryGetWorksheetDataRange(workingSheet, dataRange) Then
            err = "当前工作表没有可提取的数据。"
            Return False
        End If

        Dim effectiveSelectionRange As Excel.Range = Nothing
        Try
            ' Intersect gives Nothing when the selection lies wholly outside the data range, for
            ' example entirely below the last used row.
            Dim intersectedRange As Excel.Range = _excelApp.Intersect(sourceRange, dataRange)
            If intersectedRange IsNot Nothing Then
                effectiveSelectionRange = intersectedRange
            End If
        Catch
        End Try

        If effectiveSelectionRange Is Nothing Then
            err = "当前选区未选中任何有效数据，请先选择包含数据的单元格、行或列后再提取。"
            Return False
        End If

        ' Passing True skips blank cells, so the count below covers only cells with text.
        effectiveCells = GetCellsInOrder(effectiveSelectionRange, True)
        effectiveCellCount = effectiveCells.Count
        If effectiveCellCount <= 0 Then
            err = "当前选区未选中任何有效数据，请先选择包含数据的单元格、行或列后再提取。"
            Return False
        End If

        Dim rowSet As New HashSet(Of Integer)()
        Dim columnSet As New HashSet(Of Integer)()
        For Each sourceCell In effectiveCells
            If sourceCell Is Nothing Then Continue For
            If sourceCell.Row > 0 Then rowSet.Add(sourceCell.Row)
            If sourceCell.Column > 0 Then columnSet.Add(sourceCell.Column)
        Next

        effectiveRowCount = rowSet.Count
        effectiveColumnCount = columnSet.Count
        Return True
    End Function

    ''' <summary>
    ''' Finds the last used row and the last used column separately. Each is a backward Find for "*"
    ''' starting from A1, which wraps to the end of the sheet, once by rows and once by columns.
    ''' Searching formulas means a cell with a formula counts even if it shows nothing. The data
    ''' range always starts at A1, and an empty sheet gives False.
    ''' </summary>
    Private Shared Function TryGetWorksheetDataRange(ws As Excel.Worksheet, ByRef dataRange As Excel.Range) As Boolean
        dataRange = Nothing
        If ws Is Nothing Then Return False

        Dim lastRow As Long = 0
        Dim lastCol As Long = 0

        Try
            Dim r As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1),
                LookIn:=Excel.XlFindLookIn.xlFormulas,
                LookAt:=Excel.XlLookAt.xlPart,
                SearchOrder:=Excel.XlSearchOrder.xlByRows,
                SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            If r IsNot Nothing Then
                lastRow = r.Row
            End If

            Dim c As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1),
                LookIn:=Excel.XlFindLookIn.xlFormulas,
                LookAt:=Excel.XlLookAt.xlPart,
                SearchOrder:=Excel.XlSearchOrder.xlByColumns,
                SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            If c IsNot Nothing Then
                lastCol = c.Column
            End If
        Catch
            lastRow = 0
            lastCol = 0
        End Try

        ' Both searches must succeed, because a failure in either resets both values to zero.
        If lastRow <= 0 OrElse lastCol <= 0 Then Return False

        Try
            dataRange = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
        Catch
            dataRange = Nothing
        End Try

        Return (dataRange IsNot Nothing)
    End Function

    ''' <summary>
    ''' Only counts above LargeExtractWarningThreshold prompt the user, and only a Yes answer
    ''' continues.
    ''' </summary>
    Private Function ConfirmLargeExtraction(rowCount As Integer, colCount As Integer, cellCount As Integer) As Boolean
        If cellCount <= LargeExtractWarningThreshold Then Return True

        ' {2:0} prints the cell count without decimals.
        Dim message As String = String.Format("当前选区有效范围约 {0} 行 × {1} 列，共 {2:0} 个单元格。", rowCount, colCount, cellCount) & vbCrLf &
                                "数据量较大，提取和表格刷新可能需要较长时间，是否继续？"
        Return MessageBox.Show(message, "参数提取与价格回填",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Recomputes every row with the selected formula, or clears all results when no formula
    ''' resolves; an empty grid is left alone. Both category branches do the same work with their
    ''' own definition, and any other index clears results. Refresh repaints the grid after the row
    ''' objects are changed in place.
    ''' </summary>
    Private Sub UpdateCalculatedValues()
        If _rows Is Nothing OrElse _rows.Count = 0 Then Return

        ' A missing category combo is treated as index 0.
        Select Case If(cmbFormula Is Nothing, 0, cmbFormula.SelectedIndex)
            Case 0
                Dim materialDefinition = GetSelectedFormulaDefinition()
                If materialDefinition Is Nothing Then
                    ClearCalculatedValues()
                    Return
                End If

                For Each row As ParameterExtractRow In _rows
                    RecalculateFormulaRow(row, materialDefinition)
                Next
            Case 1
                Dim laborDefinition = GetSelectedFormulaDefinition()
                If laborDefinition Is Nothing Then
                    ClearCalculatedValues()
                    Return
                End If

                For Each row As ParameterExtractRow In _rows
                    RecalculateFormulaRow(row, laborDefinition)
                Next
            Case Else
                ClearCalculatedValues()
        End Select

        parameterGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Clears only the result fields; parameters, manual inputs and status stay as they are.
    ''' </summary>
    Private Sub ClearCalculatedValues()
        For Each row As ParameterExtractRow In _rows
            If row Is Nothing Then Continue For
            row.ResultText = ""
            row.ResultValue = Nothing
            row.ExcelFormula = ""
        Next
    End Sub


    ''' <summary>
    ''' Builds a "；"-joined description of a formula for a row: the category prefix with the formula
    ''' name, then the metric formula and P3 strategy for kind 区间公式 or the result formula otherwise.
    ''' Material formulas also get any non-blank copper price and fee in 元/吨. A material formula X
    ''' with result formula F and copper price 70000 gives 主材公式价格:X；结果公式:F；电解铜价格:70000元/吨.
    ''' </summary>
    Private Function BuildFormulaParamText(definition As ParameterFormulaDefinition, row As ParameterExtractRow) As String
        If definition Is Nothing Then Return ""

        Dim category As String = ParameterFormulaConstants.NormalizeCategory(definition.Category)
        Dim kind As String = ParameterFormulaConstants.NormalizeKind(definition.Kind)
        Dim prefix As String = If(category = "主材", "主材公式价格:", "劳务公式价格:")
        Dim parts As New List(Of String)()
        parts.Add(prefix & definition.Name)

        If kind = "区间公式" Then
            parts.Add("指标公式:" & definition.MetricFormula)
            parts.Add("参数3策略:" & definition.MissingP3Mode)
        Else
            parts.Add("结果公式:" & definition.ResultFormula)
        End If

        If category = "主材" Then
            Dim copperText As String = (If(row?.CopperPrice, "")).Trim()
            Dim feeText As String = (If(row?.ProcessFee, "")).Trim()
            If copperText.Length > 0 Then parts.Add("电解铜价格:" & copperText & "元/吨")
            If feeText.Length > 0 Then parts.Add("加工费:" & feeText & "元/吨")
        End If

        Return String.Join("；", parts.ToArray())
    End Function

    ''' <summary>
    ''' Writes each row's price into one column, starting at the top-left cell of the Excel
    ''' selection. Checks come first (Excel instance, rows, a category, a resolvable formula), then
    ''' undo targets are captured. The writes run inside AddInExecutionGuard.RunWithoutUndo, and the
    ''' undo record is completed only if at least one cell was written.
    ''' </summary>
    Private Sub BtnPriceWriteback_Click(sender As Object, e As EventArgs)
        Try
            If _isBusy Then Return
            _isBusy = True
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If _rows Is Nothing OrElse _rows.Count = 0 Then
                MessageBox.Show("请先提取参数。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If (If(cmbFormula Is Nothing, -1, cmbFormula.SelectedIndex)) < 0 Then
                MessageBox.Show("请先选择计算公式。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If GetSelectedFormulaDefinition() Is Nothing Then
                MessageBox.Show("请先选择有效公式。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim selObj As Object = Nothing
            Try
                selObj = _excelApp.Selection
            Catch
            End Try

            Dim selectedRange As Excel.Range = TryCast(selObj, Excel.Range)
            If selectedRange Is Nothing Then
                MessageBox.Show("请在 Excel 中选中价格列的首个回填单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim startCell As Excel.Range = Nothing
            Try
                ' Only the top-left cell of the selection matters; a larger selection does not
                ' limit how many rows are written.
                startCell = TryCast(selectedRange.Cells(1, 1), Excel.Range)
            Catch
            End Try

            If startCell Is Nothing Then
                MessageBox.Show("请在 Excel 中选中价格列的首个回填单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim baseRow As Integer = 0
            Dim baseCol As Integer = 0
            ' firstSourceRow is the smallest source row among the rows, so that row lands on the
            ' selected cell and the others keep their distance from it.
            Dim firstSourceRow As Integer = 0
            Try
                baseRow = startCell.Row
                baseCol = startCell.Column
            Catch
                baseRow = 0
                baseCol = 0
            End Try
            firstSourceRow = GetFirstSourceRow()

            Dim undoCtx As AddInUndoSupport.UndoCaptureContext = Nothing
            ' Targets use the same mapping as the write loop below, so the two must stay in step
            ' or undo would restore cells other than those written. If capture cannot begin, the
            ' writeback still runs, only without an undo record.
            Dim undoTargets As List(Of Excel.Range) = CollectWritebackUndoTargets(startCell, baseRow, baseCol, firstSourceRow)
            Try
                If undoTargets.Count > 0 Then
                    undoCtx = AddInUndoSupport.BeginRangeFeatureExecution("参数提取-价格回填", undoTargets, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                End If
            Catch
                undoCtx = Nothing
            End Try

            Dim writeOk As Boolean = False
            Dim undoEmitError As Exception = Nothing
            ' The current ScreenUpdating, EnableEvents and Calculation values are read first, each
            ' in its own Try, with defaults kept when a read fails. They are then switched off for
            ' the writes and restored in Finally even if the loop throws.
            AddInExecutionGuard.RunWithoutUndo("参数提取-价格回填", Sub()
                                                                      Dim savedSU As Boolean = True
                                                                      Dim savedEE As Boolean = True
                                                                      Dim savedCalc As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                                                                      Try : savedSU = _excelApp.ScreenUpdating : Catch : End Try
                                                                      Try : savedEE = _excelApp.EnableEvents : Catch : End Try
                                                                      Try : savedCalc = _excelApp.Calculation : Catch : End Try
                                                                      Try
                                                                          Try : _excelApp.ScreenUpdating = False : Catch : End Try
                                                                          Try : _excelApp.EnableEvents = False : Catch : End Try
                                                                          Try : _excelApp.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

                                                                          Dim total As Integer = _rows.Count
                                                                          ShowProgress("正在回填价格... 0 / " & total, 0)

                                                                          For idx As Integer = 0 To _rows.Count - 1
                                                                              Dim rowItem As ParameterExtractRow = _rows(idx)
                                                                              Dim writeCell As Excel.Range = Nothing
                                                                              Dim writeRow As Integer = 0
                                                                              Try
                                                                                  ' Rows keep their vertical spacing from the source:
                                                                                  ' writeRow = baseRow + (SourceRow - firstSourceRow).
                                                                                  ' Source rows 5, 6 and 9 with H20 selected write
                                                                                  ' H20, H21 and H24. Rows that share a source row map
                                                                                  ' to the same cell, so the last of them is what
                                                                                  ' remains.
                                                                                  If firstSourceRow > 0 AndAlso rowItem.SourceRow > 0 AndAlso baseRow > 0 Then
                                                                                      writeRow = baseRow + (rowItem.SourceRow - firstSourceRow)
                                                                                      writeCell = TryCast(startCell.Worksheet.Cells(writeRow, baseCol), Excel.Range)
                                                                                  Else
                                                                                      ' Without usable row numbers, the row's position in
                                                                                      ' the list is used instead; for example, the third
                                                                                      ' row goes two cells below the start cell.
                                                                                      writeCell = startCell.Offset(idx, 0)
                                                                                  End If
                                                                              Catch
                                                                                  Continue For
                                                                              End Try

                                                                              If writeCell Is Nothing Then Continue For
                                                                              Try
                                                                                  ' A failing cell is skipped so the remaining rows
                                                                                  ' are still written; writeOk records whether any
                                                                                  ' write succeeded.
                                                                                  Cost.SELREREN.参数提取.ParameterPriceWritebackService.WriteCell(writeCell, rowItem)
                                                                                  writeOk = True
                                                                              Catch
                                                                              End Try

                                                                              ShowProgress("正在回填价格... " & (idx + 1) & " / " & total,
                                                                                           CInt((idx + 1) * 100 / Math.Max(1, total)))
                                                                          Next
                                                                      Finally
                                                                          HideProgress()
                                                                          Try : _excelApp.ScreenUpdating = savedSU : Catch : End Try
                                                                          Try : _excelApp.EnableEvents = savedEE : Catch : End Try
                                                                          Try : _excelApp.Calculation = savedCalc : Catch : End Try
                                                                      End Try
                                                                  End Sub)

            ' The undo record is completed only after at least one successful write. A failure at
            ' this stage is shown as a warning, since the cells have already been written.
            If writeOk AndAlso undoCtx IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(undoCtx)
                Catch ex As Exception
                    undoEmitError = ex
                End Try
            End If
            If undoEmitError IsNot Nothing Then
                MessageBox.Show($"价格回填已完成，但撤销记录创建失败：{undoEmitError.Message}",
                                "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' Closes any progress dialog an exception left open before the error is shown.
            HideProgress()
            MessageBox.Show($"价格回填失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _isBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes each row's specification from the top-left selected cell through
    ''' ParameterSpecificationWritebackService, which also supplies the undo targets. A protected
    ''' sheet is refused up front, but if reading the protection flag fails the writeback proceeds.
    ''' Undo is completed only when the service reports at least one written cell.
    ''' </summary>
    Private Sub BtnSpecificationWriteback_Click(sender As Object, e As EventArgs)
        Try
            If _isBusy Then Return
            _isBusy = True
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If _rows Is Nothing OrElse _rows.Count = 0 Then
                MessageBox.Show("请先提取参数。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim selObj As Object = Nothing
            Try
                selObj = _excelApp.Selection
            Catch
            End Try

            Dim selectedRange As Excel.Range = TryCast(selObj, Excel.Range)
            If selectedRange Is Nothing Then
                MessageBox.Show("请在 Excel 中选中参数1列的首个回填单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim startCell As Excel.Range = Nothing
            Try
                startCell = TryCast(selectedRange.Cells(1, 1), Excel.Range)
            Catch
            End Try
            If startCell Is Nothing Then
                MessageBox.Show("请在 Excel 中选中参数1列的首个回填单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim targetWorksheet As Excel.Worksheet = Nothing
            Try
                targetWorksheet = startCell.Worksheet
            Catch
                targetWorksheet = Nothing
            End Try
            If targetWorksheet Is Nothing Then
                MessageBox.Show("未能获取规格回填目标工作表。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Try
                If targetWorksheet.ProtectContents Then
                    MessageBox.Show("目标工作表已受保护，无法回填规格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            Catch
            End Try

            Dim undoCtx As AddInUndoSupport.UndoCaptureContext = Nothing
            Dim undoTargets As List(Of Excel.Range) = Cost.SELREREN.参数提取.ParameterSpecificationWritebackService.CollectUndoTargets(startCell, _rows)
            Try
                If undoTargets.Count > 0 Then
                    undoCtx = AddInUndoSupport.BeginRangeFeatureExecution("参数提取-规格回填", undoTargets, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                End If
            Catch
                undoCtx = Nothing
            End Try

            Dim writtenCount As Integer = 0
            Dim undoEmitError As Exception = Nothing
            AddInExecutionGuard.RunWithoutUndo("参数提取-规格回填", Sub()
                                                                      Dim savedSU As Boolean = True
                                                                      Dim savedEE As Boolean = True
                                                                      Dim savedCalc As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                                                                      Try : savedSU = _excelApp.ScreenUpdating : Catch : End Try
                                                                      Try : savedEE = _excelApp.EnableEvents : Catch : End Try
                                                                      Try : savedCalc = _excelApp.Calculation : Catch : End Try
                                                                      Try
                                                                          Try : _excelApp.ScreenUpdating = False : Catch : End Try
                                                                          Try : _excelApp.EnableEvents = False : Catch : End Try
                                                                          Try : _excelApp.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

                                                                          Dim total As Integer = _rows.Count
                                                                          ShowProgress("正在回填规格... 0 / " & total, 0)

                                                                          ' The service reports progress through this callback
                                                                          ' with its own completed and total counts, which may
                                                                          ' differ from the row count in the first message.
                                                                          writtenCount = Cost.SELREREN.参数提取.ParameterSpecificationWritebackService.Write(
                                                                              startCell,
                                                                              _rows,
                                                                              Sub(completed, sourceTotal)
                                                                                  ShowProgress("正在回填规格... " & completed & " / " & sourceTotal,
                                                                                               CInt(completed * 100 / Math.Max(1, sourceTotal)))
                                                                              End Sub)
                                                                      Finally
                                                                          HideProgress()
                                                                          Try : _excelApp.ScreenUpdating = savedSU : Catch : End Try
                                                                          Try : _excelApp.EnableEvents = savedEE : Catch : End Try
                                                                          Try : _excelApp.Calculation = savedCalc : Catch : End Try
                                                                      End Try
                                                                  End Sub)

            If writtenCount > 0 AndAlso undoCtx IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(undoCtx)
                Catch ex As Exception
                    undoEmitError = ex
                End Try
            End If
            If undoEmitError IsNot Nothing Then
                MessageBox.Show($"规格回填已完成，但撤销记录创建失败：{undoEmitError.Message}",
                                "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            HideProgress()
            MessageBox.Show($"规格回填失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _isBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same target mapping as the write loop in BtnPriceWriteback_Click, so the undo
    ''' capture covers the cells that loop targets. A missing start cell, sheet or rows gives an
    ''' empty list, and the caller then skips undo capture.
    ''' </summary>
    Private Function CollectWritebackUndoTargets(startCell As Excel.Range, baseRow As Integer, baseCol As Integer, firstSourceRow As Integer) As List(Of Excel.Range)
        Dim targets As New List(Of Excel.Range)()
        If startCell Is Nothing OrElse _rows Is Nothing OrElse _rows.Count = 0 Then Return targets

        Dim targetSheet As Excel.Worksheet = Nothing
        Try
            targetSheet = startCell.Worksheet
        Catch
            targetSheet = Nothing
        End Try
        If targetSheet Is Nothing Then Return targets

        For idx As Integer = 0 To _rows.Count - 1
            Dim rowItem As ParameterExtractRow = Nothing
            Try
                rowItem = _rows(idx)
            Catch
                rowItem = Nothing
            End Try
            If rowItem Is Nothing Then Continue For

            Dim cell As Excel.Range = Nothing
            Dim writeRow As Integer = 0
            Try
                If firstSourceRow > 0 AndAlso rowItem.SourceRow > 0 AndAlso baseRow > 0 Then
                    writeRow = baseRow + (rowItem.SourceRow - firstSourceRow)
                    cell = TryCast(targetSheet.Cells(writeRow, baseCol), Excel.Range)
                Else
                    cell = startCell.Offset(idx, 0)
                End If
            Catch
                cell = Nothing
            End Try
            If cell IsNot Nothing Then targets.Add(cell)
        Next

        Return targets
    End Function

    ''' <summary>
    ''' Returns cell records area by area, row by row within each area, and left to right within a
    ''' row; with skipBlankCells, blank cells and wholly blank rows are left out.
    ''' </summary>
    Private Function GetCellsInOrder(rng As Excel.Range, Optional skipBlankCells As Boolean = False) As List(Of ExtractSourceCellInfo)
        Dim result As New List(Of ExtractSourceCellInfo)()
        If rng Is Nothing Then Return result

        Dim visibleCells As Excel.Range = Nothing
        Try
            ' Only visible cells are read, so rows hidden by a filter are not extracted.
            ' SpecialCells throws when nothing matches, and then the unfiltered range is used.
            ' On a single cell SpecialCells would search the whole used range, so it is only
            ' applied to multi-cell ranges.
            If CLng(rng.CountLarge) > 1 Then
                visibleCells = rng.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
            End If
        Catch
            visibleCells = Nothing
        End Try
        If visibleCells IsNot Nothing Then rng = visibleCells

        Dim rngAreas As Excel.Areas = Nothing
        Try
            rngAreas = rng.Areas
        Catch
        End Try

        If rngAreas Is Nothing Then
            Try
                ' Without an Areas collection the range is read as one block.
                AppendAreaCells(rng, result, skipBlankCells)
            Catch
            End Try
            Return result
        End If

        For Each area As Excel.Range In rngAreas
            AppendAreaCells(area, result, skipBlankCells)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads the whole area with one Value2 call and walks the array, avoiding a COM call per cell.
    ''' Value2 returns raw values, so dates arrive as serial numbers and currency as plain numbers.
    ''' If reading the area's shape or values fails, the area is skipped.
    ''' </summary>
    Private Sub AppendAreaCells(area As Excel.Range, result As List(Of ExtractSourceCellInfo), skipBlankCells As Boolean)
        If area Is Nothing OrElse result Is Nothing Then Return

        Dim rowCount As Integer = 0
        Dim colCount As Integer = 0
        Dim startRow As Integer = 0
        Dim startColumn As Integer = 0
        Dim worksheetName As String = ""
        Dim valueArray As Object = Nothing

        Try
            rowCount = area.Rows.Count
            colCount = area.Columns.Count
            startRow = area.Row
            startColumn = area.Column
            worksheetName = TryCast(area.Worksheet, Excel.Worksheet)?.Name
            worksheetName = If(worksheetName, "")
            valueArray = area.Value2
        Catch
            Return
        End Try

        If rowCount <= 0 OrElse colCount <= 0 Then Return

        ' For a single cell Value2 is a scalar rather than an array, so that case is handled on
        ' its own.
        If rowCount = 1 AndAlso colCount = 1 Then
            Dim oneCellText As String = ConvertCellValueToText(valueArray)
            If Not skipBlankCells OrElse Not String.IsNullOrWhiteSpace(oneCellText) Then
                result.Add(New ExtractSourceCellInfo With {
                    .WorksheetName = worksheetName,
                    .Row = startRow,
                    .Column = startColumn,
                    .Address = BuildCellAddress(startRow, startColumn),
                    .SourceText = oneCellText
                })
            End If
            Return
        End If

        ' For a multi-cell area Value2 is a 1-based two-dimensional array, which is why the loops
        ' below start at 1.
        Dim multiCell As Object(,) = TryCast(valueArray, Object(,))

        For rowIndex As Integer = 1 To rowCount
            ' With skipBlankCells each row is first scanned for a non-blank cell, and an all-blank
            ' row is passed over without building any records.
            Dim shouldReadRow As Boolean = Not skipBlankCells
            If skipBlankCells Then
                For colIndex As Integer = 1 To colCount
                    If HasDataInCell(GetCellValue(multiCell, rowIndex, colIndex)) Then
                        shouldReadRow = True
                        Exit For
                    End If
                Next
            End If

            If Not shouldReadRow Then Continue For

            For colIndex As Integer = 1 To colCount
                Dim currentRow As Integer = startRow + rowIndex - 1
                Dim currentColumn As Integer = startColumn + colIndex - 1
                Dim cellValue As Object = GetCellValue(multiCell, rowIndex, colIndex)
                If skipBlankCells AndAlso Not HasDataInCell(cellValue) Then Continue For
                result.Add(New ExtractSourceCellInfo With {
                    .WorksheetName = worksheetName,
                    .Row = currentRow,
                    .Column = currentColumn,
                    .Address = BuildCellAddress(currentRow, currentColumn),
                    .SourceText = ConvertCellValueToText(cellValue)
                })
            Next
        Next
    End Sub

    ''' <summary>
    ''' An out-of-range index or a Nothing array gives Nothing, which callers treat as blank.
    ''' </summary>
    Private Shared Function GetCellValue(valueArray As Object(,), rowIndex As Integer, columnIndex As Integer) As Object
        If valueArray Is Nothing Then Return Nothing
        Try
            Return valueArray(rowIndex, columnIndex)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Text made only of whitespace counts as blank.
    ''' </summary>
    Private Shared Function HasDataInCell(value As Object) As Boolean
        Return Not String.IsNullOrWhiteSpace(ConvertCellValueToText(value))
    End Function

    ''' <summary>
    ''' Uses ToString, so numbers appear in the current culture's format; Nothing gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function ConvertCellValueToText(value As Object) As String
        If value Is Nothing Then Return ""
        Try
            Return value.ToString()
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function BuildCellAddress(row As Integer, column As Integer) As String
        If row <= 0 OrElse column <= 0 Then Return ""
        Return GetExcelColumnLetter(column) & row.ToString()
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to Excel letters in bijective base 26, subtracting 1 before
    ''' each digit because no letter stands for zero. For 28: remaining becomes 27, giving B and
    ''' then 27 \ 26 = 1; 1 becomes 0, giving A, so the result is AB. For 26 the result is Z.
    ''' </summary>
    Private Shared Function GetExcelColumnLetter(column As Integer) As String
        If column <= 0 Then Return ""

        Dim result As String = ""
        Dim remaining As Integer = column
        While remaining > 0
            remaining -= 1
            result = ChrW(AscW("A"c) + (remaining Mod 26)) & result
            remaining \= 26
        End While

        Return result
    End Function

    ''' <summary>
    ''' Builds an evaluation context from the row's text fields and asks ParameterFormulaEvaluator
    ''' for a result and an Excel formula. On failure the results are cleared and the status shows
    ''' the evaluator's error, or a fixed message when it returned Nothing. On success the status
    ''' becomes the warning text or empty, so an earlier extraction status does not survive a
    ''' successful calculation.
    ''' </summary>
    Private Sub RecalculateFormulaRow(r As ParameterExtractRow, definition As ParameterFormulaDefinition)
        If r Is Nothing Then Return

        Dim context As New ParameterFormulaEvaluationContext() With {
            .P1Text = If(r.P1, ""),
            .P2Text = If(r.P2, ""),
            .P3Text = If(r.P3, ""),
            .CopperPriceText = If(r.CopperPrice, ""),
            .ProcessFeeText = If(r.ProcessFee, ""),
            .WriteExcelFormula = True
        }

        Dim evaluation = ParameterFormulaEvaluator.Evaluate(definition, context)
        If evaluation Is Nothing OrElse Not evaluation.Succeeded Then
            r.ResultText = ""
            r.ResultValue = Nothing
            r.ExcelFormula = ""
            r.Error = If(evaluation Is Nothing, "公式计算失败", evaluation.ErrorText)
            Return
        End If

        r.ResultValue = evaluation.Value

        ' 同步生成可写入 Excel 的底层公式文本，供价格回填单元格写入公式。
        r.ExcelFormula = If(evaluation.ExcelFormula, "")
        r.ResultText = If(evaluation.ResultText, "")
        r.Error = If(evaluation.WarningText, "")
    End Sub


    ''' <summary>
    ''' Loads the saved session: the rule text (the default when blank), the two remembered formula
    ''' names, the category index if in range, and all rows with their stored results. Recalculation
    ''' is suppressed while rows are added. The refresh afterwards either recalculates or clears
    ''' every row, so stored results are always replaced using the current formula library.
    ''' </summary>
    Private Sub RestoreMemory()
        Dim memory As ParameterExtractMemory = ParameterExtractMemoryStore.Load()
        If memory Is Nothing Then Return

        _suppressRowRecalc = True
        Try
            txtRule.Text = If(String.IsNullOrWhiteSpace(memory.RuleText), "2*1*1", memory.RuleText)

            ' Names are restored before the category, so each combo already holds its remembered
            ' formula when the category change makes it visible.
            ReloadFormulaNameCombos(memory.MaterialFormulaName, memory.LaborFormulaName)
            If memory.FormulaCategoryIndex >= 0 AndAlso memory.FormulaCategoryIndex < cmbFormula.Items.Count Then
                ' A different index raises CmbFormula_SelectedIndexChanged, which swaps the
                ' visible name combo; _rows is still empty at this point, so nothing is
                ' recalculated yet.
                cmbFormula.SelectedIndex = memory.FormulaCategoryIndex
            End If

            _rows.Clear()
            If memory.Rows IsNot Nothing Then
                For Each mRow As ParameterExtractMemoryRow In memory.Rows
                    If mRow Is Nothing Then Continue For

                    _rows.Add(New ParameterExtractRow With {
                .Index = mRow.Index,
                .Address = If(mRow.Address, ""),
                .WorksheetName = If(mRow.WorksheetName, ""),
                .SourceRow = mRow.SourceRow,
                .SourceColumn = mRow.SourceColumn,
                .SourceText = If(mRow.SourceText, ""),
                .P1 = If(mRow.P1, ""),
                .P2 = If(mRow.P2, ""),
                .P3 = If(mRow.P3, ""),
                .Brand = If(mRow.Brand, ""),
                .CopperPrice = If(mRow.CopperPrice, ""),
                .ProcessFee = If(mRow.ProcessFee, ""),
                .ResultText = If(mRow.ResultText, ""),
                .ResultValue = mRow.ResultValue,
                .ExcelFormula = If(mRow.ExcelFormula, ""),
                .Error = If(mRow.ErrorText, "")
            })
                Next
            End If
        Finally
            _suppressRowRecalc = False
        End Try

        UpdateActiveParameterColumns()
        UpdateCalculatedValues()

    End Sub
    ''' <summary>
    ''' Commits any open cell edit first so a value being typed is kept. An empty grid with the
    ''' default rule clears the store instead of saving. Otherwise the rule, the category index,
    ''' both formula names and every row are written.
    ''' </summary>
    Private Sub SaveMemory()
        Try
            parameterGrid.EndEdit()
        Catch
        End Try

        If _rows.Count = 0 Then
            ' 如果表格为空，且规则是默认的 2*1*1，就不存
            If String.Equals((If(txtRule.Text, "")).Trim(), "2*1*1", StringComparison.Ordinal) Then
                ParameterExtractMemoryStore.Clear()
                Return
            End If
        End If

        Dim memory As New ParameterExtractMemory With {
            .RuleText = If(txtRule.Text, ""),
            .FormulaCategoryIndex = cmbFormula.SelectedIndex,
            .MaterialFormulaName = GetSelectedComboText(cmbMaterialFormulaName),
            .LaborFormulaName = GetSelectedComboText(cmbIntervalFormulaName)
        }

        For Each r As ParameterExtractRow In _rows
            If r Is Nothing Then Continue For
            memory.Rows.Add(New ParameterExtractMemoryRow With {
                .Index = r.Index,
                .Address = If(r.Address, ""),
                .WorksheetName = If(r.WorksheetName, ""),
                .SourceRow = r.SourceRow,
                .SourceColumn = r.SourceColumn,
                .SourceText = If(r.SourceText, ""),
                .P1 = If(r.P1, ""),
                .P2 = If(r.P2, ""),
                .P3 = If(r.P3, ""),
                .Brand = If(r.Brand, ""),
                .CopperPrice = If(r.CopperPrice, ""),
                .ProcessFee = If(r.ProcessFee, ""),
                .ResultText = If(r.ResultText, ""),
                .ResultValue = r.ResultValue,
                .ExcelFormula = If(r.ExcelFormula, ""),
                .ErrorText = If(r.Error, "")
            })
        Next

        ParameterExtractMemoryStore.Save(memory)
    End Sub


    ''' <summary>
    ''' Returns the smallest positive source row among the rows, or 0 when none has one; price
    ''' writeback aligns rows relative to it. Rows from source rows 9, 5 and 6 give 5.
    ''' </summary>
    Private Function GetFirstSourceRow() As Integer
        Dim firstSourceRow As Integer = 0
        For Each r As ParameterExtractRow In _rows
            If r Is Nothing Then Continue For
            If r.SourceRow > 0 Then
                If firstSourceRow = 0 OrElse r.SourceRow < firstSourceRow Then
                    firstSourceRow = r.SourceRow
                End If
            End If
        Next
        Return firstSourceRow
    End Function
End Class
