' Shows a read-only grid of a spreadsheet preview and lets the user pick a start row plus the
' name, unit, quantity and unit-price columns, then stores those choices in Selection. The
' constructor builds the layout, then runs three steps in order: it fills the four combo boxes
' from the sheet's first row, fills the grid from the sheet's cells, and guesses each column by
' matching header keywords. The order matters because keyword matching searches the combo items.
' Selection is filled and the result set to OK only when the OK handler finds all four columns
' chosen.
Imports System.Globalization

Friend Class RandomQuoteImportMappingDialog
    Inherits Form

    ''' <summary>
    ''' Set once by the constructor, which rejects Nothing; it is read for its row count, column
    ''' count and cell text.
    ''' </summary>
    Private ReadOnly _sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview
    Private _grid As DataGridView
    Private _startRow As NumericUpDown
    Private _nameColumn As ComboBox
    Private _unitColumn As ComboBox
    Private _quantityColumn As ComboBox
    Private _unitPriceColumn As ComboBox

    ''' <summary>
    ''' Created empty in the constructor and populated only by OkButton_Click after validation, so
    ''' callers should read it only when DialogResult is OK.
    ''' </summary>
    Public ReadOnly Property Selection As RandomQuoteImportSelection

    Public Sub New(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        If sheet Is Nothing Then
            Throw New ArgumentNullException(NameOf(sheet))
        End If
        _sheet = sheet
        Selection = New RandomQuoteImportSelection()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "导入字段选择", New Size(920, 620), New Size(760, 520), Nothing, True, True)
        FormBorderStyle = FormBorderStyle.Sizable

        Dim root = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.White,
            .Padding = New Padding(10)}
        ' The options panel and the button bar get fixed heights of 92 and 40, and the grid takes
        ' all the remaining height.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 92.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0!))
        Controls.Add(root)

        Dim optionsPanel = CreateOptionsPanel()
        root.Controls.Add(optionsPanel, 0, 0)

        _grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .[ReadOnly] = True,
            .RowHeadersVisible = True,
            .RowHeadersWidth = 48,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None}
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(_grid)
        root.Controls.Add(_grid, 0, 1)

        Dim buttonPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = Padding.Empty}
        Dim okButton = WinFormsDialogHelper.CreateFeatureButton("确定导入", True)
        okButton.Width = 96
        okButton.Margin = New Padding(8, 4, 0, 0)
        AddHandler okButton.Click, AddressOf OkButton_Click
        Dim cancelActionButton = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        cancelActionButton.Width = 80
        cancelActionButton.Margin = New Padding(8, 4, 0, 0)
        ' Cancel sets the result before closing and leaves Selection at its default values.
        AddHandler cancelActionButton.Click, Sub(sender As Object, e As EventArgs)
                                                 DialogResult = DialogResult.Cancel
                                                 Close()
                                             End Sub
        buttonPanel.Controls.Add(okButton)
        buttonPanel.Controls.Add(cancelActionButton)
        root.Controls.Add(buttonPanel, 0, 2)

        ' The combos must be filled before AutoDetectColumns runs, because that method only
        ' selects among existing items.
        BindColumnOptions()
        BindPreviewGrid()
        AutoDetectColumns()
    End Sub

    Private Function CreateOptionsPanel() As TableLayoutPanel
        Dim panel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 10,
            .RowCount = 2,
            .BackColor = Color.White,
            .Padding = New Padding(0, 0, 0, 6)}
        For index = 0 To 9
            panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10.0!))
        Next
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0!))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0!))

        Dim tip = New Label() With {
            .Text = "请选择导入起始行和字段列。导入后只保留名称、单位、数量、单价；合价按数量乘单价重新计算。",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70)}
        panel.Controls.Add(tip, 0, 0)
        panel.SetColumnSpan(tip, 10)

        ' Both bounds are clamped, so a preview with zero rows still gets the valid range 1..1.
        ' With one row the default is 1; otherwise it is row 2, the row after the header row that
        ' BindColumnOptions reads.
        _startRow = New NumericUpDown() With {
            .Minimum = 1,
            .Maximum = Math.Max(1, _sheet.PreviewRowCount),
            .Value = Math.Min(2, Math.Max(1, _sheet.PreviewRowCount)),
            .Dock = DockStyle.Fill}
        _nameColumn = CreateColumnCombo()
        _unitColumn = CreateColumnCombo()
        _quantityColumn = CreateColumnCombo()
        _unitPriceColumn = CreateColumnCombo()

        ' Each label and input pair fills two adjacent cells of the second row, so start columns
        ' 0, 2, 4, 6 and 8 use all ten columns.
        AddOption(panel, "起始行", _startRow, 0)
        AddOption(panel, "名称列", _nameColumn, 2)
        AddOption(panel, "单位列", _unitColumn, 4)
        AddOption(panel, "数量列", _quantityColumn, 6)
        AddOption(panel, "单价列", _unitPriceColumn, 8)

        Return panel
    End Function

    Private Shared Function CreateColumnCombo() As ComboBox
        Return New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList}
    End Function

    Private Shared Sub AddOption(panel As TableLayoutPanel, labelText As String, inputControl As Control, column As Integer)
        Dim labelControl = New Label() With {
            .Text = labelText,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(55, 66, 60)}
        panel.Controls.Add(labelControl, column, 1)
        panel.Controls.Add(inputControl, column + 1, 1)
    End Sub

    Private Sub BindColumnOptions()
        ' Columns are 1-based and their header text comes from preview row 1. The same read-only
        ' ColumnOption instance is added to all four combos, so no choice changes another.
        For columnIndex As Integer = 1 To _sheet.PreviewColumnCount
            Dim columnName = GetColumnName(columnIndex)
            Dim headerText = GetCellText(_sheet, 1, columnIndex)
            Dim option1 = New ColumnOption(columnIndex, columnName, headerText)
            _nameColumn.Items.Add(option1)
            _unitColumn.Items.Add(option1)
            _quantityColumn.Items.Add(option1)
            _unitPriceColumn.Items.Add(option1)
        Next
    End Sub

    Private Sub BindPreviewGrid()
        ' Clearing first makes a repeat call rebuild the grid instead of appending to it.
        _grid.Columns.Clear()
        _grid.Rows.Clear()
        For columnIndex As Integer = 1 To _sheet.PreviewColumnCount
            _grid.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "C" & columnIndex.ToString(CultureInfo.InvariantCulture),
                .HeaderText = GetColumnName(columnIndex),
                .SortMode = DataGridViewColumnSortMode.NotSortable,
                .Width = 86})
        Next
        ' Rows.Add with a count needs at least one column to exist, so all rows are added in one
        ' call only when both counts are positive.
        If _sheet.PreviewRowCount > 0 AndAlso _sheet.PreviewColumnCount > 0 Then
            _grid.Rows.Add(_sheet.PreviewRowCount)
        End If
        For rowIndex As Integer = 1 To _sheet.PreviewRowCount
            ' The grid is 0-based and the preview is 1-based, so preview row n sits at grid index
            ' n-1 with header "n". This matches the numbers used by the start-row box.
            _grid.Rows(rowIndex - 1).HeaderCell.Value = rowIndex.ToString(CultureInfo.InvariantCulture)
            For columnIndex As Integer = 1 To _sheet.PreviewColumnCount
                _grid.Rows(rowIndex - 1).Cells(columnIndex - 1).Value = GetCellText(_sheet, rowIndex, columnIndex)
            Next
        Next
    End Sub

    Private Sub AutoDetectColumns()
        SelectByKeywords(_nameColumn, "项目名称", "名称", "材料名称", "设备名称")
        SelectByKeywords(_unitColumn, "单位", "计量单位")
        SelectByKeywords(_quantityColumn, "工程量", "数量", "清单量")
        SelectByKeywords(_unitPriceColumn, "主单价", "单价", "综合单价")
    End Sub

    ''' <summary>
    ''' Items are scanned in column order, and every keyword is tried against each item. As a
    ''' result, the leftmost column that matches any keyword wins, not the column matching the first
    ''' keyword. The test is a case-insensitive substring match, so "名称" also matches a header
    ''' "材料名称". Example: if A is "序号" and B is "项目名称", the name combo picks B.
    ''' </summary>
    Private Sub SelectByKeywords(combo As ComboBox, ParamArray keywords() As String)
        If combo Is Nothing OrElse combo.Items.Count = 0 Then
            Return
        End If
        For Each item In combo.Items
            Dim option1 As ColumnOption = TryCast(item, ColumnOption)
            If option1 Is Nothing Then
                Continue For
            End If
            ' The header text and the column letter are joined with a space before lowercasing.
            Dim searchText = (option1.HeaderText & " " & option1.ColumnName).ToLowerInvariant()
            For Each keyword In keywords
                ' A Nothing keyword is treated as an empty string, which Contains matches against
                ' any text.
                If searchText.Contains(If(keyword, "").ToLowerInvariant()) Then
                    combo.SelectedItem = option1
                    Return
                End If
            Next
        Next
        ' This is reached only when no keyword matched. Items are known to exist here, so index 0
        ' (column A) is a valid fallback.
        If combo.SelectedIndex < 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        Dim nameColumn = GetSelectedColumnIndex(_nameColumn)
        Dim unitColumn = GetSelectedColumnIndex(_unitColumn)
        Dim quantityColumn = GetSelectedColumnIndex(_quantityColumn)
        Dim unitPriceColumn = GetSelectedColumnIndex(_unitPriceColumn)
        ' An unselected combo yields 0. The combos are drop-down lists that SelectByKeywords
        ' always fills when items exist, so this mainly catches a sheet with no preview columns.
        ' The same column may be chosen for several fields; only missing choices are rejected.
        If nameColumn <= 0 OrElse unitColumn <= 0 OrElse quantityColumn <= 0 OrElse unitPriceColumn <= 0 Then
            MessageBox.Show(Me, "请完整选择名称列、单位列、数量列、单价列。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The up-down box has no decimal places and is bounded by 1..PreviewRowCount, so the
        ' conversion is exact.
        Selection.StartRowIndex = CInt(_startRow.Value)
        Selection.NameColumnIndex = nameColumn
        Selection.UnitColumnIndex = unitColumn
        Selection.QuantityColumnIndex = quantityColumn
        Selection.UnitPriceColumnIndex = unitPriceColumn
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Shared Function GetSelectedColumnIndex(combo As ComboBox) As Integer
        Dim option1 As ColumnOption = TryCast(combo?.SelectedItem, ColumnOption)
        Return If(option1 Is Nothing, 0, option1.ColumnIndex)
    End Function

    ''' <summary>
    ''' Scans every cell on each lookup, so filling the grid costs rows × columns × cell count. A
    ''' missing cell and a cell whose Text is Nothing both return "".
    ''' </summary>
    Private Shared Function GetCellText(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, rowIndex As Integer, columnIndex As Integer) As String
        If sheet Is Nothing Then
            Return ""
        End If
        For Each cell In sheet.Cells
            If cell.RowIndex = rowIndex AndAlso cell.ColumnIndex = columnIndex Then
                Return If(cell.Text, "")
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Converts a 1-based index to spreadsheet letters in bijective base 26. Subtracting one before
    ''' Mod makes 26 give "Z" rather than a carry. Example, 28: 27 Mod 26 = 1 gives "B" and leaves
    ''' 1; then 0 gives "A", for "AB". Zero or negative input returns "".
    ''' </summary>
    Private Shared Function GetColumnName(columnIndex As Integer) As String
        Dim value = columnIndex
        Dim result = ""
        While value > 0
            value -= 1
            result = ChrW(AscW("A"c) + (value Mod 26)) & result
            value \= 26
        End While
        Return result
    End Function

    ''' <summary>
    ''' Combo item pairing a 1-based column index with its letter and its row-1 header. The list
    ''' displays the letter through ToString, while keyword matching also uses the header.
    ''' </summary>
    Private NotInheritable Class ColumnOption
        Public Sub New(columnIndexValue As Integer, columnNameValue As String, headerTextValue As String)
            ColumnIndex = columnIndexValue
            ColumnName = columnNameValue
            HeaderText = If(headerTextValue, "")
        End Sub

        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property ColumnName As String
        Public ReadOnly Property HeaderText As String

        Public Overrides Function ToString() As String
            Return ColumnName & "列"
        End Function
    End Class
End Class
