' Edits the library of custom parameter-extraction formulas: it loads cloned definitions from
' ParameterFormulaStore into a BindingList, binds that list to an upper grid, and shows the
' selected formula's price intervals in a lower grid. Both grids edit the in-memory definition
' objects directly, and the store is written only when Save or Export calls SaveCustomDefinitions.
' Every selection change or cell edit in the formula grid rebinds the interval grid, which is
' enabled only for interval-kind formulas. Import replaces the whole in-memory list from an Excel
' template, while Export saves the list to the store before asking the template service to write
' the file.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Cost.SELREREN.参数提取

Public Class ParameterFormulaManagerDialog
    Inherits Form

    Private ReadOnly _formulaGrid As New DataGridView()
    Private ReadOnly _intervalGrid As New DataGridView()
    Private ReadOnly _statusLabel As New Label()
    ''' <summary>
    ''' Working list behind the formula grid, holding clones of the loaded definitions; the Close
    ''' button sets Cancel without writing them back to the store.
    ''' </summary>
    Private ReadOnly _formulas As BindingList(Of ParameterFormulaDefinition)

    Public Sub New()
        ' The list must exist before BindData runs, since BindData hands it to the grid as its
        ' data source.
        _formulas = New BindingList(Of ParameterFormulaDefinition)(
            ParameterFormulaStore.LoadCustomDefinitions().Select(Function(item) item.Clone()).ToList())
        ' The controls are built before the transparency helper runs over Me, and binding comes
        ' last so the grids already have their columns.
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        BindData()
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "参数提取 - 自定义公式库",
            New Size(1080, 680),
            New Size(820, 520),
            Nothing,
            True,
            True)
        MinimizeBox = True

        ' Five rows, top to bottom: formula buttons, formula grid at 62% of the spare height,
        ' interval buttons, interval grid at 38%, and a 48-pixel footer.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 62))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        Controls.Add(root)

        Dim formulaButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0, 0, 0, 6)
        }
        Dim btnAddFormula = WinFormsDialogHelper.CreateFeatureButton("新增公式", True)
        Dim btnDeleteFormula = WinFormsDialogHelper.CreateFeatureButton("删除公式", False)
        Dim btnImport = WinFormsDialogHelper.CreateFeatureButton("导入模板", False)
        Dim btnExport = WinFormsDialogHelper.CreateFeatureButton("导出公式", False)
        btnAddFormula.Size = New Size(90, 28)
        btnDeleteFormula.Size = New Size(90, 28)
        btnImport.Size = New Size(90, 28)
        btnExport.Size = New Size(90, 28)
        AddHandler btnAddFormula.Click, AddressOf AddFormula_Click
        AddHandler btnDeleteFormula.Click, AddressOf DeleteFormula_Click
        AddHandler btnImport.Click, AddressOf ImportTemplate_Click
        AddHandler btnExport.Click, AddressOf ExportTemplate_Click
        formulaButtons.Controls.AddRange(New Control() {btnAddFormula, btnDeleteFormula, btnImport, btnExport})
        root.Controls.Add(formulaButtons, 0, 0)

        ConfigureFormulaGrid()
        Dim formulaSection = WinFormsDialogHelper.CreateFeatureSectionPanel(
            "公式定义",
            New Padding(8),
            New Padding(0, 0, 0, 8))
        formulaSection.Controls.Add(_formulaGrid)
        root.Controls.Add(formulaSection, 0, 1)

        Dim intervalButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        Dim btnAddInterval = WinFormsDialogHelper.CreateFeatureButton("新增区间", False)
        Dim btnDeleteInterval = WinFormsDialogHelper.CreateFeatureButton("删除区间", False)
        btnAddInterval.Size = New Size(90, 28)
        btnDeleteInterval.Size = New Size(90, 28)
        AddHandler btnAddInterval.Click, AddressOf AddInterval_Click
        AddHandler btnDeleteInterval.Click, AddressOf DeleteInterval_Click
        intervalButtons.Controls.AddRange(New Control() {btnAddInterval, btnDeleteInterval})
        root.Controls.Add(intervalButtons, 0, 2)

        ConfigureIntervalGrid()
        Dim intervalSection = WinFormsDialogHelper.CreateFeatureSectionPanel(
            "区间明细",
            New Padding(8),
            New Padding(0, 0, 0, 8))
        intervalSection.Controls.Add(_intervalGrid)
        root.Controls.Add(intervalSection, 0, 3)

        _statusLabel.Dock = DockStyle.Fill
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusLabel.ForeColor = Color.FromArgb(96, 96, 96)
        _statusLabel.AutoEllipsis = True

        Dim saveButton = WinFormsDialogHelper.CreateFeatureButton("保存", True)
        Dim closeButton = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
        saveButton.Size = New Size(82, 30)
        closeButton.Size = New Size(82, 30)
        AddHandler saveButton.Click, AddressOf Save_Click
        ' Closing returns Cancel and leaves the store untouched; unsaved grid edits are simply
        ' discarded with the dialog.
        AddHandler closeButton.Click, Sub()
                                          DialogResult = DialogResult.Cancel
                                          Close()
                                      End Sub

        Dim footer = WinFormsDialogHelper.CreateFeatureFooterPanel(
            _statusLabel,
            New Control() {closeButton, saveButton},
            180)
        root.Controls.Add(footer, 0, 4)

        Padding = New Padding(20, 16, 20, 16)
    End Sub

    Private Sub ConfigureFormulaGrid()
        _formulaGrid.Dock = DockStyle.Fill
        _formulaGrid.AutoGenerateColumns = False
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_formulaGrid)

        ' Combo columns bind to plain string lists, so a bound value must equal one of those
        ' strings exactly; FormulaGrid_CellValueChanged runs each such value through the matching
        ' Normalize call after an edit.
        _formulaGrid.Columns.Add(New DataGridViewComboBoxColumn() With {
            .Name = "Category",
            .HeaderText = "类别",
            .DataPropertyName = "Category",
            .DataSource = New String() {"主材", "劳务"},
            .Width = 70,
            .FlatStyle = FlatStyle.Flat,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Name",
            .HeaderText = "公式名称",
            .DataPropertyName = "Name",
            .Width = 160,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewComboBoxColumn() With {
            .Name = "Kind",
            .HeaderText = "公式类型",
            .DataPropertyName = "Kind",
            .DataSource = New String() {"直接公式", "区间公式"},
            .Width = 100,
            .FlatStyle = FlatStyle.Flat,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ResultFormula",
            .HeaderText = "结果公式",
            .DataPropertyName = "ResultFormula",
            .Width = 250,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "MetricFormula",
            .HeaderText = "指标公式",
            .DataPropertyName = "MetricFormula",
            .Width = 160,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        ' The three entries set how a formula treats a missing third parameter: unused, an error,
        ' or the projected area in its place.
        _formulaGrid.Columns.Add(New DataGridViewComboBoxColumn() With {
            .Name = "MissingP3Mode",
            .HeaderText = "参数3策略",
            .DataPropertyName = "MissingP3Mode",
            .DataSource = New String() {"不使用参数3", "缺少参数3时报错", "缺少参数3时按投影面积"},
            .Width = 170,
            .FlatStyle = FlatStyle.Flat,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "Enabled",
            .HeaderText = "启用",
            .DataPropertyName = "Enabled",
            .Width = 55,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _formulaGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Remark",
            .HeaderText = "备注",
            .DataPropertyName = "Remark",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })

        AddHandler _formulaGrid.SelectionChanged, AddressOf FormulaGrid_SelectionChanged
        AddHandler _formulaGrid.CellValueChanged, AddressOf FormulaGrid_CellValueChanged
        ' Combo and checkbox edits are committed as soon as the cell turns dirty, so
        ' CellValueChanged fires at once; changing Kind then enables or disables the interval grid
        ' immediately rather than when the cell is left.
        AddHandler _formulaGrid.CurrentCellDirtyStateChanged, Sub()
                                                                  If _formulaGrid.IsCurrentCellDirty Then
                                                                      _formulaGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                  End If
                                                              End Sub
    End Sub

    Private Sub ConfigureIntervalGrid()
        _intervalGrid.Dock = DockStyle.Fill
        _intervalGrid.AutoGenerateColumns = False
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_intervalGrid)

        ' Headers mark each interval as excluding its lower bound and including its upper bound,
        ' so a row with 0 and 100 covers values above 0 up to 100.
        _intervalGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "MinExclusive",
            .HeaderText = "下限不含",
            .DataPropertyName = "MinExclusive",
            .Width = 110,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _intervalGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "MaxInclusive",
            .HeaderText = "上限含",
            .DataPropertyName = "MaxInclusive",
            .Width = 110,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _intervalGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Price",
            .HeaderText = "价格",
            .DataPropertyName = "Price",
            .Width = 110,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _intervalGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Remark",
            .HeaderText = "备注",
            .DataPropertyName = "Remark",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
    End Sub

    Private Sub BindData()
        ' Binding makes the first row current when the list is not empty, so BindCurrentIntervals
        ' can show that formula's intervals straight away.
        _formulaGrid.DataSource = _formulas
        BindCurrentIntervals()
        UpdateStatus()
    End Sub

    Private Sub FormulaGrid_SelectionChanged(sender As Object, e As EventArgs)
        BindCurrentIntervals()
    End Sub

    Private Sub FormulaGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Skips the header row (index -1) and any index past the bound list, such as the grid's
        ' new-row placeholder.
        If e.RowIndex < 0 OrElse e.RowIndex >= _formulas.Count Then Return
        Dim item = _formulas(e.RowIndex)
        If item Is Nothing Then Return
        ' All three choice fields are normalized after any cell edit, not only the one that
        ' changed, and the interval grid is rebound because Kind may have changed.
        item.Category = ParameterFormulaConstants.NormalizeCategory(item.Category)
        item.Kind = ParameterFormulaConstants.NormalizeKind(item.Kind)
        item.MissingP3Mode = ParameterFormulaConstants.NormalizeMissingP3Mode(item.MissingP3Mode)
        BindCurrentIntervals()
    End Sub

    ''' <summary>
    ''' The interval grid is always bound to the selected formula's list, even for a direct formula,
    ''' but it accepts input only when Kind normalizes to "区间公式".
    ''' </summary>
    Private Sub BindCurrentIntervals()
        Dim formula = GetSelectedFormula()
        Dim isInterval = formula IsNot Nothing AndAlso ParameterFormulaConstants.NormalizeKind(formula.Kind) = "区间公式"
        _intervalGrid.Enabled = isInterval
        If formula Is Nothing Then
            _intervalGrid.DataSource = Nothing
            Return
        End If
        ' A null Intervals list is replaced here so the BindingList below wraps the formula's own
        ' list; the BindingList does not copy it, so rows edited in the grid change
        ' formula.Intervals directly.
        If formula.Intervals Is Nothing Then
            formula.Intervals = New List(Of ParameterFormulaInterval)()
        End If
        _intervalGrid.DataSource = New BindingList(Of ParameterFormulaInterval)(formula.Intervals)
    End Sub

    Private Function GetSelectedFormula() As ParameterFormulaDefinition
        ' Returns Nothing when there is no current row or the row is not bound to a definition,
        ' and every caller returns early in that case.
        Return If(_formulaGrid.CurrentRow Is Nothing, Nothing, TryCast(_formulaGrid.CurrentRow.DataBoundItem, ParameterFormulaDefinition))
    End Function

    Private Sub AddFormula_Click(sender As Object, e As EventArgs)
        ' The default name uses the list count plus one, so with 3 formulas the new one is
        ' "自定义公式4"; after a deletion this number can match an existing name.
        Dim nextIndex = _formulas.Count + 1
        Dim item As New ParameterFormulaDefinition() With {
            .Category = "主材",
            .Name = "自定义公式" & nextIndex.ToString(),
            .Kind = "直接公式",
            .ResultFormula = "P1*P2",
            .MissingP3Mode = "不使用参数3",
            .Enabled = True,
            .IsBuiltIn = False
        }
        _formulas.Add(item)
        _formulaGrid.ClearSelection()
        ' The new row is selected and made current on its Name cell; moving the current cell
        ' raises SelectionChanged, which rebinds the interval grid to the new formula.
        _formulaGrid.Rows(_formulas.Count - 1).Selected = True
        _formulaGrid.CurrentCell = _formulaGrid.Rows(_formulas.Count - 1).Cells("Name")
        UpdateStatus()
    End Sub

    Private Sub DeleteFormula_Click(sender As Object, e As EventArgs)
        Dim formula = GetSelectedFormula()
        If formula Is Nothing Then Return
        ' Nothing is removed unless the user confirms with Yes.
        If MessageBox.Show(Me, "确定删除公式【" & formula.Name & "】？", "自定义公式库", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        ' Removing through the BindingList updates the grid; the intervals are rebound for
        ' whichever row becomes current.
        _formulas.Remove(formula)
        BindCurrentIntervals()
        UpdateStatus()
    End Sub

    Private Sub AddInterval_Click(sender As Object, e As EventArgs)
        Dim formula = GetSelectedFormula()
        If formula Is Nothing Then Return
        If formula.Intervals Is Nothing Then formula.Intervals = New List(Of ParameterFormulaInterval)()
        ' The new interval starts at the highest existing upper bound and spans 100: with upper
        ' bounds 100 and 250 it becomes (250, 350] at price 0, and with no intervals it becomes
        ' (0, 100].
        Dim nextMin As Double = 0R
        If formula.Intervals.Count > 0 Then nextMin = formula.Intervals.Max(Function(item) item.MaxInclusive)
        formula.Intervals.Add(New ParameterFormulaInterval() With {
            .MinExclusive = nextMin,
            .MaxInclusive = nextMin + 100R,
            .Price = 0R
        })
        ' The row was added to the plain List rather than through the grid's BindingList, so the
        ' grid gets no change notice; rebinding makes the new row appear.
        BindCurrentIntervals()
    End Sub

    Private Sub DeleteInterval_Click(sender As Object, e As EventArgs)
        Dim formula = GetSelectedFormula()
        If formula Is Nothing OrElse formula.Intervals Is Nothing OrElse _intervalGrid.CurrentRow Is Nothing Then Return
        Dim item = TryCast(_intervalGrid.CurrentRow.DataBoundItem, ParameterFormulaInterval)
        If item Is Nothing Then Return
        ' Removal goes to the underlying list too, so the grid is rebound afterwards to drop the
        ' row.
        formula.Intervals.Remove(item)
        BindCurrentIntervals()
    End Sub

    Private Sub ImportTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using dialog As New OpenFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx;*.xlsm"
                dialog.Title = "选择参数提取公式库模板"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

                ' The template is read completely before the list is cleared, so a read that
                ' throws leaves the current formulas in place.
                Dim imported = ParameterFormulaTemplateService.ReadDefinitionsFromTemplate(dialog.FileName)
                ' Import replaces every current formula; the store stays unchanged until Save or
                ' Export writes it, as the status text reminds the user.
                _formulas.Clear()
                For Each item In imported
                    _formulas.Add(item)
                Next
                BindCurrentIntervals()
                UpdateStatus("已导入 " & imported.Count.ToString() & " 条公式，请点击保存生效。")
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "导入失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ExportTemplate_Click(sender As Object, e As EventArgs)
        Try
            Using dialog As New SaveFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx"
                dialog.Title = "导出参数提取公式库"
                dialog.FileName = "参数提取公式库.xlsx"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

                ' Pending cell edits are pushed into the bound objects first, so text still being
                ' typed is included in the save.
                SaveCurrentGridEdits()
                ' Exporting also saves the current list to the store, so these edits persist even
                ' if the dialog is then closed with Cancel.
                ParameterFormulaStore.SaveCustomDefinitions(_formulas)
                ParameterFormulaTemplateService.ExportTemplate(dialog.FileName)
                UpdateStatus("公式库已导出：" & dialog.FileName)
                MessageBox.Show(Me, "公式库已导出到：" & Environment.NewLine & dialog.FileName, "导出公式", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "导出失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Save_Click(sender As Object, e As EventArgs)
        Try
            ' Any failure in committing or saving shows an error and keeps the dialog open with
            ' the edits intact.
            SaveCurrentGridEdits()
            ParameterFormulaStore.SaveCustomDefinitions(_formulas)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(Me, "保存失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' EndEdit ends an active text edit in a grid, and CommitEdit then pushes any dirty cell value
    ''' into the bound object, for both the formula grid and the interval grid.
    ''' </summary>
    Private Sub SaveCurrentGridEdits()
        If _formulaGrid.IsCurrentCellInEditMode Then _formulaGrid.EndEdit()
        If _intervalGrid.IsCurrentCellInEditMode Then _intervalGrid.EndEdit()
        _formulaGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        _intervalGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' An explicit non-blank message takes priority; null, empty or whitespace text falls back to
    ''' the count summary, which also warns that importing a template overwrites the current
    ''' formulas.
    ''' </summary>
    Private Sub UpdateStatus(Optional text As String = Nothing)
        If Not String.IsNullOrWhiteSpace(text) Then
            _statusLabel.Text = text
            Return
        End If
        _statusLabel.Text = "当前自定义公式：" & _formulas.Count.ToString() & " 条。导入模板会覆盖当前自定义公式。"
    End Sub
End Class
