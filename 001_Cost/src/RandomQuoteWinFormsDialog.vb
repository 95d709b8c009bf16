' Loads a quote workbook through an Excel instance into in-memory sheet previews, reshapes each
' sheet into a fixed five-column layout, and shows it in a grid with a strip of sheet tabs. From
' there it generates one or more supplier price columns per sheet. Data flows from the preview
' service (a workbook summary first, then one sheet at a time) into RandomQuoteSheetPreview
' objects, through ApplyImportSelection into the imported layout, then through BuildSourceRows
' into the pricing engine, whose results are written back as cell text. Every value lives as text
' in a sheet's Cells list, read and written through GetCellText and SetCellText, and BindSheet
' rebuilds the grid from that model. SetExcelApp must be called before loading, and a sheet must
' be imported before generation. Totals and factor adjustments work only on the columns recorded
' by the last generation run.
Imports System.Globalization

Partial Public Class RandomQuoteWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Reads workbooks through the Excel instance given to SetExcelApp; its LoadWorkbookSummary
    ''' result becomes _preview and its LoadSheetPreview results are copied into the existing sheet
    ''' objects.
    ''' </summary>
    Private ReadOnly _service As New 零星工具箱.随机数报价.RandomQuoteWorkbookPreviewService()
    ''' <summary>
    ''' Called once per supplier in BtnGenerate_Click with the same source rows and a 1-based
    ''' supplier index.
    ''' </summary>
    Private ReadOnly _pricingEngine As New 零星工具箱.随机数报价.RandomQuoteConstrainedPricingEngine()
    ''' <summary>
    ''' Stays Nothing until SetExcelApp runs; LoadWorkbook refuses to load while it is Nothing.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _preview As 零星工具箱.随机数报价.RandomQuoteWorkbookPreview
    ''' <summary>
    ''' The sheet shown in the grid. Edits, width changes and height changes in the grid are written
    ''' back to this object, and ResolveOutputColumn uses _columnMappings only when asked about this
    ''' exact object.
    ''' </summary>
    Private _currentSheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview
    ''' <summary>
    ''' True while BindSheet rebuilds the grid, so the grid's CellEndEdit, ColumnWidthChanged and
    ''' RowHeightChanged handlers ignore the changes that rebuilding itself raises.
    ''' </summary>
    Private _isBinding As Boolean
    ''' <summary>
    ''' The last column selection confirmed in the mapping dialog, kept as a clone.
    ''' ImportSheetColumns applies it to later sheets without asking again whenever it fits their
    ''' size, and it is not reset when another workbook is loaded.
    ''' </summary>
    Private _defaultImportSelection As RandomQuoteImportSelection
    ''' <summary>
    ''' Keyed by sheet object reference. It records which columns each supplier's unit and total
    ''' prices were written to in the last successful generation, for the totals dialog and factor
    ''' adjustments.
    ''' </summary>
    Private _lastOutputBySheet As Dictionary(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview, List(Of SupplierOutputColumns))
    ''' <summary>
    ''' Maps a role name to a 1-based grid column, with case-insensitive keys. It holds fixed
    ''' columns 1 to 5 for an imported sheet; for a raw sheet it is filled by header keyword
    ''' matching.
    ''' </summary>
    Private ReadOnly _columnMappings As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Role names double as the header texts written into row 1 of imported and appended columns,
    ''' and as keys of _columnMappings.
    ''' </summary>
    Private Const RoleProjectName As String = "项目名称"
    Private Const RoleFeature As String = "项目特征描述"
    Private Const RoleUnit As String = "单位"
    Private Const RoleQuantity As String = "工程量"
    Private Const RoleMainUnitPrice As String = "主单价"
    Private Const RoleMainTotalPrice As String = "主合价"
    Private Const RoleSubUnitPrice As String = "副1单价"
    Private Const RoleSubTotalPrice As String = "副1合价"
    Private Shared ReadOnly MappingRoles As String() = {
        RoleProjectName, RoleUnit, RoleQuantity, RoleMainUnitPrice
    }

    ''' <summary>
    ''' The UI is built before the transparent-background helper runs, so the helper sees the full
    ''' control tree.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
    End Sub

    Private Sub InitializeUI()
        ' The two sizes are passed as the dialog's size arguments (1120×720 and 860×560); the
        ' remaining arguments are passed straight to the shared helper.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "随机数报价", New Size(1120, 720), New Size(860, 560), Nothing, True, True)

        ' Three stacked rows: a 42 px command bar, the grid filling the remaining height, and a 54
        ' px strip of sheet tabs.
        Dim root = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        Controls.Add(root)

        root.Controls.Add(CreateCommandBar(), 0, 0)

        Dim gridPanel = New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeColumns = True,
            .AllowUserToResizeRows = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .MultiSelect = True,
            .ReadOnly = True,
            .RowHeadersVisible = True,
            .RowHeadersWidth = 48,
            .EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2,
            .ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        }
        ' The grid settings below are set again after the shared style helper, so the values here
        ' are the ones in effect afterwards.
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(grid)
        grid.RowHeadersVisible = True
        grid.RowHeadersWidth = 48
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersHeight = 42
        grid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        grid.SelectionMode = DataGridViewSelectionMode.CellSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grid.AllowUserToResizeColumns = True
        grid.AllowUserToResizeRows = True
        ' These three handlers copy user changes in the grid back into _currentSheet; each one
        ' returns early while _isBinding is set.
        AddHandler grid.CellEndEdit, AddressOf Grid_CellEndEdit
        AddHandler grid.ColumnWidthChanged, AddressOf Grid_ColumnWidthChanged
        AddHandler grid.RowHeightChanged, AddressOf Grid_RowHeightChanged
        gridPanel.Controls.Add(grid)
        root.Controls.Add(gridPanel, 0, 1)

        ' Holds one button per worksheet, built by BuildSheetTabs. WrapContents is off with
        ' AutoScroll on, so many sheets scroll horizontally instead of wrapping onto a second
        ' line.
        tabHost = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(242, 244, 245),
            .Padding = New Padding(8, 3, 8, 14)
        }
        root.Controls.Add(tabHost, 0, 2)

        ' Shows an empty spreadsheet-like grid until a workbook is loaded.
        InitializeEmptyGrid()
    End Sub

    ''' <summary>
    ''' Creates the four command buttons and stores them in the form's fields, which SetBusy and the
    ''' click handlers use afterwards.
    ''' </summary>
    Private Function CreateCommandBar() As Control
        btnLoad = WinFormsDialogHelper.CreateFeatureButton("加载主报价", True)
        btnLoad.Width = 112
        AddHandler btnLoad.Click, AddressOf BtnLoad_Click

        btnImportAll = WinFormsDialogHelper.CreateFeatureButton("导入全部表", False)
        btnImportAll.Width = 112
        AddHandler btnImportAll.Click, AddressOf BtnImportAll_Click

        btnGenerate = WinFormsDialogHelper.CreateFeatureButton("生成报价", True)
        btnGenerate.Width = 112
        AddHandler btnGenerate.Click, AddressOf BtnGenerate_Click

        btnTotals = WinFormsDialogHelper.CreateFeatureButton("总造价", False)
        btnTotals.Width = 96
        AddHandler btnTotals.Click, AddressOf BtnTotals_Click

        Return WinFormsDialogHelper.CreateFeatureCommandBar(
            New Control() {btnLoad, btnImportAll, btnGenerate, btnTotals},
            "随机数报价",
            130)
    End Function

    ''' <summary>
    ''' Builds a placeholder of 12 lettered columns (A to L) in Fill mode and 60 numbered rows 24 px
    ''' high. BindSheet later switches AutoSizeColumnsMode to None so that stored sheet widths
    ''' apply.
    ''' </summary>
    Private Sub InitializeEmptyGrid()
        grid.Columns.Clear()
        grid.Rows.Clear()
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        For colIndex = 1 To 12
            Dim column = New DataGridViewTextBoxColumn With {
                .Name = "C" & colIndex.ToString(CultureInfo.InvariantCulture),
                .HeaderText = GetColumnName(colIndex),
                .SortMode = DataGridViewColumnSortMode.NotSortable,
                .FillWeight = 1
            }
            grid.Columns.Add(column)
        Next

        grid.Rows.Add(60)
        For rowIndex = 1 To grid.Rows.Count
            grid.Rows(rowIndex - 1).HeaderCell.Value = rowIndex.ToString(CultureInfo.InvariantCulture)
            grid.Rows(rowIndex - 1).Height = 24
        Next
    End Sub

    ''' <summary>
    ''' Opens one workbook file; LoadWorkbook does nothing further if the user cancels the file
    ''' dialog.
    ''' </summary>
    Private Sub BtnLoad_Click(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {
            .Title = "选择主报价工作簿",
            .Filter = "Excel 工作簿 (*.xlsx;*.xlsm;*.xls)|*.xlsx;*.xlsm;*.xls|所有文件 (*.*)|*.*",
            .Multiselect = False,
            .CheckFileExists = True,
            .CheckPathExists = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            LoadWorkbook(dialog.FileName)
        End Using
    End Sub
    ''' <summary>
    ''' Loads and imports every sheet that is not yet imported. The count includes sheets imported
    ''' earlier, so with 3 sheets, 1 already imported and 1 cancelled in the mapping dialog, it
    ''' reports 2.
    ''' </summary>
    Private Sub BtnImportAll_Click(sender As Object, e As EventArgs)
        If _preview Is Nothing OrElse _preview.Sheets Is Nothing OrElse _preview.Sheets.Count = 0 Then
            ShowOwnedMessage("请先加载主报价工作簿。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            ' The outer SetBusy covers the whole loop, so each EnsureSheetLoaded call below gets
            ' showBusy False and does not re-enable the controls part way through.
            SetBusy(True)
            Dim importedCount As Integer = 0

            For Each sheet In _preview.Sheets
                If sheet.IsImported Then
                    importedCount += 1
                ElseIf EnsureSheetLoaded(sheet, False) Then
                    importedCount += 1
                End If
            Next

            ' Rebinds so the grid shows the imported layout of the current sheet, or of the first
            ' sheet if none was shown yet.
            If _currentSheet Is Nothing AndAlso _preview.Sheets.Count > 0 Then
                BindSheet(_preview.Sheets(0))
            ElseIf _currentSheet IsNot Nothing Then
                BindSheet(_currentSheet)
            End If

            ShowOwnedMessage("导入完成，已导入工作表：" & importedCount.ToString(CultureInfo.InvariantCulture), "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the workbook summary, rebuilds the tabs, then loads, imports and shows only the first
    ''' sheet; other sheets load when their tab is clicked or through Import All.
    ''' </summary>
    Private Sub LoadWorkbook(filePath As String)
        If _excelApp Is Nothing Then
            ShowOwnedMessage("未检测到 Excel 应用实例。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            SetBusy(True)
            UpdateStatus("正在打开主报价工作簿...", 8)
            ' Replaces the whole preview, so tabs and sheet objects from an earlier workbook are
            ' no longer reachable from the tab strip.
            _preview = _service.LoadWorkbookSummary(_excelApp, filePath)
            Text = "随机数报价 - " & _preview.WorkbookName
            ' Cleared so that PopulateColumnMapping runs keyword auto-mapping afresh for the new
            ' workbook's first raw sheet.
            _columnMappings.Clear()
            BuildSheetTabs()

            If _preview.Sheets.Count > 0 Then
                UpdateStatus("正在加载首个工作表预览...", 72)
                ' If the first sheet fails to load or its mapping dialog is cancelled, the grid
                ' keeps its previous contents.
                If EnsureSheetLoaded(_preview.Sheets(0), False) Then
                    BindSheet(_preview.Sheets(0))
                End If
            End If
            UpdateStatus("已加载 " & _preview.Sheets.Count.ToString(CultureInfo.InvariantCulture) & " 个工作表。", 100)
        Catch ex As Exception
            UpdateStatus("加载失败。", 0)
            ShowOwnedMessage("主报价加载失败：" & ex.Message, "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Recreates one tab button per sheet. Each button's Tag holds the sheet object itself, and
    ''' SheetTab_Click and HighlightActiveTab rely on that reference.
    ''' </summary>
    Private Sub BuildSheetTabs()
        tabHost.SuspendLayout()
        tabHost.Controls.Clear()

        If _preview Is Nothing Then
            tabHost.ResumeLayout()
            Return
        End If

        For Each sheet In _preview.Sheets
            Dim button = WinFormsDialogHelper.CreateFeatureButton(sheet.Name, False)
            button.Tag = sheet
            button.AutoSize = False
            ' Width follows the measured text plus 28 px padding, kept between 92 and 180 px; a
            ' name measuring 40 px gives 92, one measuring 200 px gives 180.
            button.Width = Math.Min(180, Math.Max(92, TextRenderer.MeasureText(sheet.Name, Font).Width + 28))
            button.Height = 28
            button.BackColor = Color.FromArgb(250, 250, 250)
            button.ForeColor = Color.FromArgb(55, 66, 60)
            button.Font = New Font("Microsoft YaHei UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
            button.Margin = New Padding(0, 2, 2, 0)
            button.TextAlign = ContentAlignment.MiddleCenter
            button.FlatAppearance.BorderSize = 1
            button.FlatAppearance.BorderColor = Color.FromArgb(205, 216, 210)
            button.FlatAppearance.MouseOverBackColor = Color.FromArgb(245, 250, 247)
            button.FlatAppearance.MouseDownBackColor = Color.FromArgb(232, 245, 237)
            AddHandler button.Click, AddressOf SheetTab_Click
            tabHost.Controls.Add(button)
        Next

        tabHost.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Ignores clicks from anything that is not a Button tagged with a sheet. It loads and imports
    ''' the sheet on demand before showing it.
    ''' </summary>
    Private Sub SheetTab_Click(sender As Object, e As EventArgs)
        Dim button = TryCast(sender, Button)
        Dim sheet = TryCast(If(button Is Nothing, Nothing, button.Tag), 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        If sheet Is Nothing Then Return
        If EnsureSheetLoaded(sheet, True) Then
            BindSheet(sheet)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the sheet ends up imported. A loaded sheet that was never imported
    ''' goes straight to import. An unloaded sheet is first fetched through the service, and its
    ''' contents are copied into the existing object. Load errors are shown to the user and yield
    ''' False instead of propagating.
    ''' </summary>
    Private Function EnsureSheetLoaded(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, showBusy As Boolean) As Boolean
        If sheet Is Nothing Then Return False
        If sheet.IsLoaded Then
            If sheet.IsImported Then Return True
            Return ImportSheetColumns(sheet)
        End If

        ' Sheet contents are fetched by file path and sheet name, so a preview without a path
        ' cannot load more sheets.
        If _preview Is Nothing OrElse String.IsNullOrWhiteSpace(_preview.FilePath) Then Return False

        Try
            If showBusy Then SetBusy(True)
            UpdateStatus("正在加载工作表预览：" & sheet.Name, 72)
            Dim loadedSheet = _service.LoadSheetPreview(_excelApp, _preview.FilePath, sheet.Name)
            ' Copies into the existing object instead of replacing it, so the tab's Tag,
            ' _currentSheet and any dictionary keyed by this sheet still refer to the same object.
            CopySheetPreview(sheet, loadedSheet)
            ' A cancelled mapping dialog returns False here, and the Finally still restores the
            ' busy state.
            If Not sheet.IsImported AndAlso Not ImportSheetColumns(sheet) Then Return False
            UpdateStatus("已加载工作表：" & sheet.Name, 100)
            Return True
        Catch ex As Exception
            UpdateStatus("工作表预览加载失败。", 0)
            ShowOwnedMessage("工作表预览加载失败：" & ex.Message, "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            If showBusy Then SetBusy(False)
        End Try
    End Function
    ''' <summary>
    ''' Copies every preview property field by field. Lists are assigned by reference, so target and
    ''' source share the same ColumnWidths, RowHeights and Cells lists afterwards.
    ''' </summary>
    Private Shared Sub CopySheetPreview(target As 零星工具箱.随机数报价.RandomQuoteSheetPreview, source As 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        If target Is Nothing OrElse source Is Nothing Then Return

        target.Name = source.Name
        target.OriginalRowCount = source.OriginalRowCount
        target.OriginalColumnCount = source.OriginalColumnCount
        target.PreviewRowCount = source.PreviewRowCount
        target.PreviewColumnCount = source.PreviewColumnCount
        target.IsRowTruncated = source.IsRowTruncated
        target.IsColumnTruncated = source.IsColumnTruncated
        target.IsLoaded = source.IsLoaded
        target.IsImported = source.IsImported
        target.ImportStartRowIndex = source.ImportStartRowIndex
        target.ColumnWidths = source.ColumnWidths
        target.RowHeights = source.RowHeights
        target.Cells = source.Cells
    End Sub

    ''' <summary>
    ''' Reuses the remembered selection silently when it fits the sheet; otherwise asks the user
    ''' through the mapping dialog. Cancelling returns False and leaves the sheet unimported.
    ''' </summary>
    Private Function ImportSheetColumns(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview) As Boolean
        If CanApplyImportSelection(sheet, _defaultImportSelection) Then
            ApplyImportSelection(sheet, _defaultImportSelection)
            Return True
        End If
        Using dialog As New RandomQuoteImportMappingDialog(sheet)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
            ' Stored as a clone, so the saved default does not share an object with the dialog's
            ' Selection.
            _defaultImportSelection = CloneImportSelection(dialog.Selection)
            ApplyImportSelection(sheet, dialog.Selection)
            ShowOwnedMessage(
                "导入完成。" & Environment.NewLine &
                "导入起始行：" & dialog.Selection.StartRowIndex.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "已导入字段：名称、单位、数量、单价；合价已按 数量×单价 重新计算。",
                "随机数报价",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' The start row must lie within 1..PreviewRowCount. The largest of the four column indices
    ''' must lie within 1..PreviewColumnCount; for selection columns 2, 3, 5 and 7 on a 6-column
    ''' sheet, the largest is 7 and the selection is rejected.
    ''' </summary>
    Private Shared Function CanApplyImportSelection(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, selection As RandomQuoteImportSelection) As Boolean
        If sheet Is Nothing OrElse selection Is Nothing Then Return False
        If selection.StartRowIndex <= 0 OrElse selection.StartRowIndex > sheet.PreviewRowCount Then Return False

        Dim requiredColumn = Math.Max(Math.Max(selection.NameColumnIndex, selection.UnitColumnIndex), Math.Max(selection.QuantityColumnIndex, selection.UnitPriceColumnIndex))
        Return requiredColumn > 0 AndAlso requiredColumn <= sheet.PreviewColumnCount
    End Function

    Private Shared Function CloneImportSelection(selection As RandomQuoteImportSelection) As RandomQuoteImportSelection
        If selection Is Nothing Then Return Nothing
        Return New RandomQuoteImportSelection With {
            .StartRowIndex = selection.StartRowIndex,
            .NameColumnIndex = selection.NameColumnIndex,
            .UnitColumnIndex = selection.UnitColumnIndex,
            .QuantityColumnIndex = selection.QuantityColumnIndex,
            .UnitPriceColumnIndex = selection.UnitPriceColumnIndex
        }
    End Function

    ''' <summary>
    ''' Rewrites the sheet model into a fixed layout. Row 1 holds five role headers. Row 2 is a
    ''' totals row labelled 合计, with the grand total in column 5. Rows 3 onwards hold the selected
    ''' name, unit, quantity and unit price text, plus a recomputed amount. Everything else on the
    ''' original sheet is discarded.
    ''' </summary>
    Private Sub ApplyImportSelection(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, selection As RandomQuoteImportSelection)
        If sheet Is Nothing OrElse selection Is Nothing Then Return

        Dim cells As New List(Of 零星工具箱.随机数报价.RandomQuoteCellPreview)()
        AddImportedCell(cells, 1, 1, RoleProjectName, True)
        AddImportedCell(cells, 1, 2, RoleUnit, True)
        AddImportedCell(cells, 1, 3, RoleQuantity, True)
        AddImportedCell(cells, 1, 4, RoleMainUnitPrice, True)
        AddImportedCell(cells, 1, 5, RoleMainTotalPrice, True)
        AddImportedCell(cells, 2, 1, "合计", True)
        AddImportedCell(cells, 2, 2, "", True)
        AddImportedCell(cells, 2, 3, "", True)
        AddImportedCell(cells, 2, 4, "", True)
        ' Placeholder text; SetImportedCellText replaces it with the real total after the loop.
        AddImportedCell(cells, 2, 5, "0.00", True)

        Dim total As Decimal = 0D
        Dim targetRow As Integer = 3

        ' Rows with all four selected cells blank are skipped and do not take an output row, so
        ' gaps in the source close up.
        For rowIndex = selection.StartRowIndex To sheet.PreviewRowCount
            Dim itemName = GetCellText(sheet, rowIndex, selection.NameColumnIndex)
            Dim unit = GetCellText(sheet, rowIndex, selection.UnitColumnIndex)
            Dim quantityText = GetCellText(sheet, rowIndex, selection.QuantityColumnIndex)
            Dim unitPriceText = GetCellText(sheet, rowIndex, selection.UnitPriceColumnIndex)

            If String.IsNullOrWhiteSpace(itemName) AndAlso
               String.IsNullOrWhiteSpace(unit) AndAlso
               String.IsNullOrWhiteSpace(quantityText) AndAlso
               String.IsNullOrWhiteSpace(unitPriceText) Then
                Continue For
            End If

            Dim quantity = ParseDecimal(quantityText)
            Dim unitPrice = ParseDecimal(unitPriceText)
            Dim amountText As String = ""
            ' The amount is computed whenever either quantity or price has text; a missing or
            ' unparseable side counts as 0. With quantity "3" and price "12.5" the amount is
            ' 37.50. With quantity "3" and a blank price the amount is "0.00". Only when both are
            ' blank is the amount left empty.
            If Not String.IsNullOrWhiteSpace(quantityText) OrElse Not String.IsNullOrWhiteSpace(unitPriceText) Then
                Dim amount = quantity * unitPrice
                total += amount
                amountText = amount.ToString("0.00", CultureInfo.CurrentCulture)
            End If

            AddImportedCell(cells, targetRow, 1, itemName, False)
            AddImportedCell(cells, targetRow, 2, unit, False)
            AddImportedCell(cells, targetRow, 3, quantityText, False)
            AddImportedCell(cells, targetRow, 4, unitPriceText, False)
            AddImportedCell(cells, targetRow, 5, amountText, False)

            targetRow += 1
        Next

        SetImportedCellText(cells, 2, 5, total.ToString("0.00", CultureInfo.CurrentCulture))

        sheet.PreviewColumnCount = 5
        sheet.OriginalColumnCount = 5
        ' targetRow ends one past the last written row, so 4 data rows (rows 3 to 6) leave
        ' targetRow at 7 and PreviewRowCount at 6. With no data rows the header and totals rows
        ' still exist, but PreviewRowCount becomes 1.
        sheet.PreviewRowCount = Math.Max(1, targetRow - 1)
        sheet.OriginalRowCount = sheet.PreviewRowCount
        ' One stored width per column of the fixed layout; AppendPreviewColumn adds further widths
        ' as supplier columns are appended.
        sheet.ColumnWidths = New List(Of Double) From {180, 72, 88, 88, 100}
        sheet.RowHeights = New List(Of Double)()
        For rowIndex = 1 To sheet.PreviewRowCount
            ' The header row is 28 px and every other row is 24 px.
            sheet.RowHeights.Add(If(rowIndex = 1, 28, 24))
        Next
        ' Cells, counts and flags are replaced together so that BindSheet and the generation code
        ' see a consistent imported layout.
        sheet.Cells = cells
        sheet.IsLoaded = True
        sheet.IsImported = True
        ' Records which source row the import started from; the preview's other row indices are
        ' now positions in the new layout.
        sheet.ImportStartRowIndex = selection.StartRowIndex
    End Sub

    ''' <summary>
    ''' Updates the first cell at the given position, or appends a non-header cell if there is none.
    ''' </summary>
    Private Shared Sub SetImportedCellText(cells As List(Of 零星工具箱.随机数报价.RandomQuoteCellPreview), rowIndex As Integer, columnIndex As Integer, text As String)
        For Each cell In cells
            If cell.RowIndex = rowIndex AndAlso cell.ColumnIndex = columnIndex Then
                cell.Text = If(text, "")
                Return
            End If
        Next
        AddImportedCell(cells, rowIndex, columnIndex, text, False)
    End Sub


    ''' <summary>
    ''' Always appends, even when a cell already exists at that position; callers use it only while
    ''' building a new list. Header cells get a bold, centred, tinted style, and data cells a
    ''' left-aligned style whose empty background falls back to white in ParseCssColor.
    ''' </summary>
    Private Shared Sub AddImportedCell(cells As List(Of 零星工具箱.随机数报价.RandomQuoteCellPreview), rowIndex As Integer, columnIndex As Integer, text As String, isHeader As Boolean)
        cells.Add(New 零星工具箱.随机数报价.RandomQuoteCellPreview With {
            .RowIndex = rowIndex,
            .ColumnIndex = columnIndex,
            .RowSpan = 1,
            .ColumnSpan = 1,
            .Text = If(text, ""),
            .Style = If(isHeader,
            New 零星工具箱.随机数报价.RandomQuoteCellStyle With {
                .BackgroundColor = "#DDEEE5",
                .ForeColor = "#214D36",
                .Bold = True,
                .WrapText = True,
                .HorizontalAlignment = "center",
                .VerticalAlignment = "middle"
            },
                New 零星工具箱.随机数报价.RandomQuoteCellStyle With {
                .BackgroundColor = "",
                .ForeColor = "#222222",
                .WrapText = True,
                .HorizontalAlignment = "left",
                .VerticalAlignment = "middle"
            })
        })
    End Sub

    ''' <summary>
    ''' Rebuilds all grid columns and rows from the sheet model. For imported sheets, model row 1
    ''' becomes the column headers, so display row 1 shows model row 2, the totals row. _isBinding
    ''' stays set through the final row auto-resize, so the height changes that resize causes are
    ''' not written back into RowHeights.
    ''' </summary>
    Private Sub BindSheet(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        If sheet Is Nothing Then Return

        _isBinding = True
        Try
            _currentSheet = sheet
            grid.SuspendLayout()
            grid.Columns.Clear()
            grid.Rows.Clear()
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            For colIndex = 1 To sheet.PreviewColumnCount
                Dim columnHeaderText = If(sheet.IsImported, GetCellText(sheet, 1, colIndex), GetColumnName(colIndex))
                Dim column = New DataGridViewTextBoxColumn With {
                    .Name = "C" & colIndex.ToString(CultureInfo.InvariantCulture),
                    .HeaderText = columnHeaderText,
                    .SortMode = DataGridViewColumnSortMode.NotSortable,
                    .Width = CInt(Math.Max(36, If(colIndex <= sheet.ColumnWidths.Count, sheet.ColumnWidths(colIndex - 1), 72)))
                }
                grid.Columns.Add(column)
            Next

            Dim rowCount As Integer = GetDisplayRowCount(sheet)
            If rowCount > 0 AndAlso sheet.PreviewColumnCount > 0 Then
                ' Rows are added only when there is at least one column, since rows cannot be
                ' added to a grid with no columns.
                grid.Rows.Add(rowCount)
            End If

            For rowIndex = 1 To rowCount
                Dim modelRowIndex = GetModelRowIndex(sheet, rowIndex)
                Dim row = grid.Rows(rowIndex - 1)
                row.HeaderCell.Value = rowIndex.ToString(CultureInfo.InvariantCulture)
                ' Heights are looked up by model row, so for an imported sheet display row 1 uses
                ' the height stored for model row 2. The minimum is 18 px, and 24 px is used when
                ' no height is stored.
                row.Height = CInt(Math.Max(18, If(modelRowIndex <= sheet.RowHeights.Count, sheet.RowHeights(modelRowIndex - 1), 24)))
            Next

            For Each cell In sheet.Cells
                Dim displayRowIndex = GetDisplayRowIndex(sheet, cell.RowIndex)
                ' Cells that map outside the built grid are skipped. This includes an imported
                ' sheet's row 1, which maps to display row 0.
                If displayRowIndex <= 0 OrElse displayRowIndex > grid.Rows.Count Then Continue For
                If cell.ColumnIndex <= 0 OrElse cell.ColumnIndex > grid.Columns.Count Then Continue For

                Dim gridCell = grid.Rows(displayRowIndex - 1).Cells(cell.ColumnIndex - 1)
                gridCell.Value = cell.Text
                ApplyCellStyle(gridCell, cell.Style)

                ' Merged areas are not reproduced in the grid; only their span is reported in the
                ' tooltip of the top-left cell.
                If cell.RowSpan > 1 OrElse cell.ColumnSpan > 1 Then
                    gridCell.ToolTipText = "原工作簿合并区域：" & cell.RowSpan.ToString(CultureInfo.InvariantCulture) &
                        " 行 x " & cell.ColumnSpan.ToString(CultureInfo.InvariantCulture) & " 列"
                End If
            Next

            ' Runs after the columns exist, because ApplyColumnHeaderMapping rewrites the header
            ' text of the columns just built.
            PopulateColumnMapping(sheet)
            grid.ResumeLayout()
            HighlightActiveTab(sheet)
            grid.AutoResizeRows(DataGridViewAutoSizeRowsMode.DisplayedCells)
        Finally
            _isBinding = False
        End Try
    End Sub

    ''' <summary>
    ''' Matches tabs to the sheet by object identity, so it depends on tabs and _currentSheet
    ''' holding the same preview instances.
    ''' </summary>
    Private Sub HighlightActiveTab(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        For Each tabItem As Control In tabHost.Controls
            Dim button = TryCast(tabItem, Button)
            If button Is Nothing Then Continue For
            Dim active = ReferenceEquals(button.Tag, sheet)
            button.BackColor = If(active, Color.White, Color.FromArgb(250, 250, 250))
            button.ForeColor = If(active, Color.FromArgb(33, 115, 70), Color.FromArgb(55, 66, 60))
            ' A new Font is created for every tab on each call.
            button.Font = New Font("Microsoft YaHei UI", 9.0!, If(active, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point)
            button.FlatAppearance.BorderColor = If(active, Color.FromArgb(33, 115, 70), Color.FromArgb(205, 216, 210))
        Next
    End Sub

    ''' <summary>
    ''' Converts the model's text-based style to grid cell style; a cell without a style keeps the
    ''' grid defaults.
    ''' </summary>
    Private Sub ApplyCellStyle(gridCell As DataGridViewCell, style As 零星工具箱.随机数报价.RandomQuoteCellStyle)
        If style Is Nothing Then Return

        Dim gridCellStyle = gridCell.Style
        Dim cellBackColor = ParseCssColor(style.BackgroundColor, Color.White)
        Dim cellForeColor = ParseCssColor(style.ForeColor, Color.FromArgb(32, 36, 40))
        gridCellStyle.BackColor = cellBackColor
        gridCellStyle.ForeColor = cellForeColor
        gridCellStyle.SelectionBackColor = Color.FromArgb(221, 235, 247)
        gridCellStyle.SelectionForeColor = cellForeColor
        gridCellStyle.WrapMode = If(style.WrapText, DataGridViewTriState.True, DataGridViewTriState.False)
        gridCellStyle.Alignment = MapAlignment(style.HorizontalAlignment, style.VerticalAlignment)

        Dim cellFontStyle As FontStyle = FontStyle.Regular
        If style.Bold Then cellFontStyle = cellFontStyle Or FontStyle.Bold
        If style.Italic Then cellFontStyle = cellFontStyle Or FontStyle.Italic
        If style.Underline Then cellFontStyle = cellFontStyle Or FontStyle.Underline

        Dim fontName = If(String.IsNullOrWhiteSpace(style.FontName), Font.FontFamily.Name, style.FontName)
        ' The font size is clamped to 8–18 pt, and a size of 0 or less means the form's size; a
        ' source size of 24 becomes 18 and 6 becomes 8.
        Dim fontSize = CSng(Math.Max(8, Math.Min(18, If(style.FontSize <= 0, Font.Size, style.FontSize))))
        ' If the font cannot be created from the stored name, the form's font family is used with
        ' the same size and style.
        Try
            gridCellStyle.Font = New Font(fontName, fontSize, cellFontStyle)
        Catch
            gridCellStyle.Font = New Font(Font.FontFamily, fontSize, cellFontStyle)
        End Try
    End Sub

    ''' <summary>
    ''' Vertical top or bottom is chosen first, and any other value means middle. Horizontal
    ''' "center" and "right" are recognised and anything else means left, so ("justify", "") gives
    ''' MiddleLeft.
    ''' </summary>
    Private Shared Function MapAlignment(horizontal As String, vertical As String) As DataGridViewContentAlignment
        Dim h = (If(horizontal, "")).Trim().ToLowerInvariant()
        Dim v = (If(vertical, "")).Trim().ToLowerInvariant()

        If v = "top" Then
            If h = "center" Then Return DataGridViewContentAlignment.TopCenter
            If h = "right" Then Return DataGridViewContentAlignment.TopRight
            Return DataGridViewContentAlignment.TopLeft
        End If
        If v = "bottom" Then
            If h = "center" Then Return DataGridViewContentAlignment.BottomCenter
            If h = "right" Then Return DataGridViewContentAlignment.BottomRight
            Return DataGridViewContentAlignment.BottomLeft
        End If

        If h = "center" Then Return DataGridViewContentAlignment.MiddleCenter
        If h = "right" Then Return DataGridViewContentAlignment.MiddleRight
        Return DataGridViewContentAlignment.MiddleLeft
    End Function
    ''' <summary>
    ''' Only values beginning with "#" are parsed; empty text, named colours and values
    ''' ColorTranslator cannot read all give the fallback.
    ''' </summary>
    Private Shared Function ParseCssColor(value As String, fallback As Color) As Color
        Dim colorText = (If(value, "")).Trim()
        If colorText.Length = 0 OrElse Not colorText.StartsWith("#", StringComparison.Ordinal) Then Return fallback

        Try
            Return ColorTranslator.FromHtml(colorText)
        Catch
            Return fallback
        End Try
    End Function

    ''' <summary>
    ''' Writes the edited text back into the model cell, converting the display row to the model row
    ''' (one lower for imported sheets) and creating the cell if it does not exist yet.
    ''' </summary>
    Private Sub Grid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If _isBinding OrElse _currentSheet Is Nothing Then Return

        Dim rowIndex = GetModelRowIndex(_currentSheet, e.RowIndex + 1)
        Dim colIndex = e.ColumnIndex + 1
        Dim modelCell = FindModelCell(_currentSheet, rowIndex, colIndex)
        If modelCell Is Nothing Then
            modelCell = New 零星工具箱.随机数报价.RandomQuoteCellPreview With {
                .RowIndex = rowIndex,
                .ColumnIndex = colIndex,
                .RowSpan = 1,
                .ColumnSpan = 1
            }
            _currentSheet.Cells.Add(modelCell)
        End If
        modelCell.Text = Convert.ToString(grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Pads ColumnWidths with 72 px entries up to the resized column, so resizing column 8 while 5
    ''' widths are stored adds three entries and then stores the new width at index 7.
    ''' </summary>
    Private Sub Grid_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs)
        If _isBinding OrElse _currentSheet Is Nothing OrElse e.Column Is Nothing Then Return
        Dim columnIndex = e.Column.Index + 1
        While _currentSheet.ColumnWidths.Count < columnIndex
            _currentSheet.ColumnWidths.Add(72)
        End While
        _currentSheet.ColumnWidths(columnIndex - 1) = e.Column.Width
    End Sub

    ''' <summary>
    ''' Stores heights by model row; on an imported sheet, resizing display row 1 updates
    ''' RowHeights(1), the entry for model row 2.
    ''' </summary>
    Private Sub Grid_RowHeightChanged(sender As Object, e As DataGridViewRowEventArgs)
        If _isBinding OrElse _currentSheet Is Nothing OrElse e.Row Is Nothing Then Return
        Dim rowIndex = GetModelRowIndex(_currentSheet, e.Row.Index + 1)
        While _currentSheet.RowHeights.Count < rowIndex
            _currentSheet.RowHeights.Add(24)
        End While
        _currentSheet.RowHeights(rowIndex - 1) = e.Row.Height
    End Sub

    ''' <summary>
    ''' An imported sheet shows one row fewer because its header row becomes the column headers;
    ''' PreviewRowCount 6 shows 5 grid rows.
    ''' </summary>
    Private Shared Function GetDisplayRowCount(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview) As Integer
        If sheet Is Nothing Then Return 0
        If sheet.IsImported Then
            Return Math.Max(0, sheet.PreviewRowCount - 1)
        End If
        Return sheet.PreviewRowCount
    End Function

    ''' <summary>
    ''' GetModelRowIndex and GetDisplayRowIndex are inverses; for imported sheets they add and
    ''' subtract 1.
    ''' </summary>
    Private Shared Function GetModelRowIndex(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, displayRowIndex As Integer) As Integer
        If sheet IsNot Nothing AndAlso sheet.IsImported Then
            Return displayRowIndex + 1
        End If
        Return displayRowIndex
    End Function

    Private Shared Function GetDisplayRowIndex(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, modelRowIndex As Integer) As Integer
        If sheet IsNot Nothing AndAlso sheet.IsImported Then
            Return modelRowIndex - 1
        End If
        Return modelRowIndex
    End Function

    ''' <summary>
    ''' A linear scan that returns the first cell with matching coordinates, or Nothing; every
    ''' GetCellText and SetCellText call goes through it.
    ''' </summary>
    Private Shared Function FindModelCell(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, rowIndex As Integer, columnIndex As Integer) As 零星工具箱.随机数报价.RandomQuoteCellPreview
        For Each cell In sheet.Cells
            If cell.RowIndex = rowIndex AndAlso cell.ColumnIndex = columnIndex Then
                Return cell
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Disables the buttons other than Totals, the grid and the tab strip, and shows the wait
    ''' cursor, while a load or generation runs on the UI thread.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean)
        btnLoad.Enabled = Not isBusy
        If btnImportAll IsNot Nothing Then
            btnImportAll.Enabled = Not isBusy
        End If
        btnGenerate.Enabled = Not isBusy
        grid.Enabled = Not isBusy
        tabHost.Enabled = Not isBusy
        Cursor = If(isBusy, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>
    ''' Restores a minimised dialog and brings it forward so the message box, owned by this form,
    ''' appears over it. Failures while activating are ignored so the message still shows.
    ''' </summary>
    Private Function ShowOwnedMessage(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        Try
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
            BringToFront()
        Catch
        End Try

        Return MessageBox.Show(Me, text, caption, buttons, icon)
    End Function
    ''' <summary>
    ''' Repaints the form and processes pending window messages so the UI redraws between long
    ''' synchronous Excel steps; the message and percent arguments are not shown anywhere here.
    ''' </summary>
    Private Sub UpdateStatus(message As String, percent As Integer)
        Try
            Refresh()
            Application.DoEvents()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to spreadsheet letters. For 28: index 27 gives "B" and
    ''' leaves 1, then index 0 gives "A", so the result is "AB". For 26 the result is "Z", and 0 or
    ''' less gives an empty string.
    ''' </summary>
    Private Shared Function GetColumnName(columnIndex As Integer) As String
        Dim index = columnIndex
        Dim result As String = ""
        While index > 0
            index -= 1
            result = ChrW(AscW("A"c) + (index Mod 26)) & result
            index \= 26
        End While
        Return result
    End Function

    ''' <summary>
    ''' For imported sheets the five roles are fixed to columns 1 to 5. For a raw sheet, keyword
    ''' matching runs only while the mapping is empty, so a mapping found on one raw sheet carries
    ''' over to the next one shown.
    ''' </summary>
    Private Sub PopulateColumnMapping(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        If sheet Is Nothing Then Return

        If sheet.IsImported Then
            _columnMappings.Clear()
            _columnMappings(RoleProjectName) = 1
            _columnMappings(RoleUnit) = 2
            _columnMappings(RoleQuantity) = 3
            _columnMappings(RoleMainUnitPrice) = 4
            _columnMappings(RoleMainTotalPrice) = 5
        ElseIf _columnMappings.Count = 0 Then
            AutoMapColumn(sheet, RoleProjectName, RoleProjectName, "名称")
            AutoMapColumn(sheet, RoleUnit, RoleUnit)
            AutoMapColumn(sheet, RoleQuantity, RoleQuantity, "数量")
            AutoMapColumn(sheet, RoleMainUnitPrice, RoleMainUnitPrice)
        End If

        ApplyColumnHeaderMapping()
    End Sub


    ''' <summary>
    ''' Finds the first column whose row-1 text contains any keyword, ignoring case, and skips
    ''' columns already assigned to another role. A role that is already mapped keeps its column.
    ''' </summary>
    Private Sub AutoMapColumn(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, role As String, ParamArray keywords As String())
        If _columnMappings.ContainsKey(role) Then Return
        For colIndex = 1 To sheet.PreviewColumnCount
            If _columnMappings.ContainsValue(colIndex) Then Continue For
            Dim header = GetCellText(sheet, 1, colIndex).ToLowerInvariant()
            If header.Length = 0 Then Continue For
            For Each keyword In keywords
                If header.Contains((If(keyword, "")).ToLowerInvariant()) Then
                    _columnMappings(role) = colIndex
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Headers show the column letter with the mapped role on a second line, for example "C" plus
    ''' the role name. Imported sheets instead use their row-1 text when it is not blank, and mapped
    ''' columns get green text and a tooltip.
    ''' </summary>
    Private Sub ApplyColumnHeaderMapping()
        If grid Is Nothing Then Return

        For Each column As DataGridViewColumn In grid.Columns
            Dim colIndex = column.Index + 1
            Dim roleName = GetRoleForColumn(colIndex)
            Dim baseHeader = GetColumnName(colIndex)
            column.HeaderText = If(roleName.Length = 0, baseHeader, baseHeader & Environment.NewLine & roleName)
            If _currentSheet IsNot Nothing AndAlso _currentSheet.IsImported Then
                Dim importedHeader = GetCellText(_currentSheet, 1, colIndex).Trim()
                If importedHeader.Length > 0 Then column.HeaderText = importedHeader
            End If
            column.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            column.HeaderCell.Style.ForeColor = If(roleName.Length = 0, Color.FromArgb(55, 66, 60), Color.FromArgb(33, 115, 70))
            column.HeaderCell.ToolTipText = If(roleName.Length = 0, "", "已导入字段：" & roleName)
        Next
    End Sub

    ''' <summary>
    ''' Reverse lookup over _columnMappings; an unmapped column gives an empty string.
    ''' </summary>
    Private Function GetRoleForColumn(columnIndex As Integer) As String
        For Each pair In _columnMappings
            If pair.Value = columnIndex Then Return pair.Key
        Next
        Return ""
    End Function


    ''' <summary>
    ''' For each imported sheet with a valid mapping and at least one priceable row, it resolves or
    ''' creates the supplier columns and runs the engine once per supplier. Each result is written
    ''' into that supplier's columns, and the count of generated and corrected cells is accumulated.
    ''' Sheets that fail validation or have no rows are skipped without stopping the others.
    ''' </summary>
    Private Sub BtnGenerate_Click(sender As Object, e As EventArgs)
        Dim sheets As List(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview) = GetImportedSheets()
        If sheets.Count = 0 Then
            ShowOwnedMessage("请先导入主报价工作表。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim quoteCount As Integer
        If Not TryPromptQuoteCount(quoteCount) Then
            Return
        End If

        Try
            SetBusy(True)
            ' Only sheets that actually received output are recorded, so the totals dialog never
            ' lists sheets that were skipped.
            Dim outputBySheet As New Dictionary(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview, List(Of SupplierOutputColumns))()
            Dim generatedTotal As Integer = 0
            Dim correctedTotal As Integer = 0
            Dim sourceRowTotal As Integer = 0

            For Each sheet In sheets
                Dim mapping = BuildColumnMapping(sheet)
                If Not ValidateColumnMapping(mapping) Then Continue For

                Dim rows = BuildSourceRows(sheet, mapping)
                If rows.Count = 0 Then Continue For
                sourceRowTotal += rows.Count

                Dim outputColumns As List(Of SupplierOutputColumns) = EnsureSupplierOutputColumns(sheet, mapping, quoteCount)
                outputBySheet(sheet) = outputColumns

                For supplierIndex = 1 To quoteCount
                    Dim result = _pricingEngine.Generate(rows, supplierIndex)
                    ApplyGenerationResult(sheet, outputColumns(supplierIndex - 1), result)
                    generatedTotal += result.GeneratedRowCount
                    correctedTotal += result.CorrectedRowCount
                Next
            Next

            If outputBySheet.Count = 0 Then
                ShowOwnedMessage("没有可生成的报价数据。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Set only after at least one sheet produced output, so a run that produced nothing
            ' keeps the previous run's record for the Totals button.
            _lastOutputBySheet = outputBySheet
            If _currentSheet IsNot Nothing Then
                BindSheet(_currentSheet)
            End If
            ' Opens the modal totals dialog before the completion message, so the message appears
            ' only after that dialog closes.
            ShowCurrentTotals()
            ShowOwnedMessage(
                "生成完成。" & Environment.NewLine &
                "有效行数：" & sourceRowTotal.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "报价份数：" & quoteCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "生成单元：" & generatedTotal.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                "修正单元：" & correctedTotal.ToString(CultureInfo.InvariantCulture),
                "随机数报价",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            ShowOwnedMessage("生成报价失败：" & ex.Message, "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            SetBusy(False)
        End Try
    End Sub

    ''' <summary>
    ''' Reopens the totals dialog for the columns recorded by the last generation.
    ''' </summary>
    Private Sub BtnTotals_Click(sender As Object, e As EventArgs)
        ShowCurrentTotals()
    End Sub

    ''' <summary>
    ''' Keeps the order of the workbook's sheets and leaves out sheets that were never imported.
    ''' </summary>
    Private Function GetImportedSheets() As List(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview)
        Dim sheets As New List(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview)()
        If _preview Is Nothing OrElse _preview.Sheets Is Nothing Then Return sheets
        For Each sheet In _preview.Sheets
            If sheet IsNot Nothing AndAlso sheet.IsImported Then
                sheets.Add(sheet)
            End If
        Next
        Return sheets
    End Function

    ''' <summary>
    ''' Accepts only whole numbers from 1 to 10 inclusive; quoteCount is left unchanged when the
    ''' dialog is cancelled or the input is rejected.
    ''' </summary>
    Private Function TryPromptQuoteCount(ByRef quoteCount As Integer) As Boolean
        Using dialog As New InputDialog("请输入需要生成的报价份数（1-10）", "例如：3")
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            Dim value As Integer
            If Not Integer.TryParse(dialog.InputValue, value) OrElse value < 1 OrElse value > 10 Then
                ShowOwnedMessage("报价份数必须是 1 到 10 之间的整数。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If

            quoteCount = value
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Returns one column pair per supplier in supplier order. Supplier 1 uses the mapped or
    ''' header-found sub-price columns, and suppliers 2..n look for headers built from their number.
    ''' Missing columns are appended, so a second run finds the headers written by the first and
    ''' reuses them. On a 5-column imported sheet with 3 quotes, the pairs are columns 6/7, 8/9 and
    ''' 10/11.
    ''' </summary>
    Private Function EnsureSupplierOutputColumns(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, mapping As 零星工具箱.随机数报价.RandomQuoteColumnMapping, quoteCount As Integer) As List(Of SupplierOutputColumns)
        Dim result As New List(Of SupplierOutputColumns)()

        If mapping.SubUnitPriceColumnIndex <= 0 Then
            mapping.SubUnitPriceColumnIndex = AppendPreviewColumn(sheet, RoleSubUnitPrice)
        End If
        If mapping.SubTotalPriceColumnIndex <= 0 Then
            mapping.SubTotalPriceColumnIndex = AppendPreviewColumn(sheet, RoleSubTotalPrice)
        End If
        ' Row 2 of the unit-price column holds the 合计 label, while row 2 of the total column holds
        ' the sum.
        SetCellText(sheet, 2, mapping.SubUnitPriceColumnIndex, "合计")

        result.Add(New SupplierOutputColumns(mapping.SubUnitPriceColumnIndex, mapping.SubTotalPriceColumnIndex))

        Dim lastOutputColumn As Integer = Math.Max(mapping.SubUnitPriceColumnIndex, mapping.SubTotalPriceColumnIndex)
        For supplierIndex = 2 To quoteCount
            Dim unitColumnIndex As Integer = FindHeaderColumn(sheet, "副" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "单价")
            Dim totalColumnIndex As Integer = FindHeaderColumn(sheet, "副" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "合价")
            If unitColumnIndex <= 0 Then
                unitColumnIndex = AppendPreviewColumn(sheet, "副" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "单价")
            End If
            If totalColumnIndex <= 0 Then
                totalColumnIndex = AppendPreviewColumn(sheet, "副" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "合价")
            End If
            SetCellText(sheet, 2, unitColumnIndex, "合计")
            lastOutputColumn = Math.Max(lastOutputColumn, Math.Max(unitColumnIndex, totalColumnIndex))
            result.Add(New SupplierOutputColumns(unitColumnIndex, totalColumnIndex))
        Next

        Return result
    End Function
    ''' <summary>
    ''' Compares the trimmed row-1 text against the header, ignoring case, and returns the first
    ''' matching column or 0.
    ''' </summary>
    Private Function FindHeaderColumn(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, headerText As String) As Integer
        For columnIndex = 1 To sheet.PreviewColumnCount
            If String.Equals(GetCellText(sheet, 1, columnIndex).Trim(), headerText, StringComparison.OrdinalIgnoreCase) Then
                Return columnIndex
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Grows the sheet by one column, adding an 82 px width and a row-1 header. Row 2 gets "0.00"
    ''' for headers ending in 合价 and 合计 otherwise. The new column number is returned.
    ''' </summary>
    Private Function AppendPreviewColumn(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, headerText As String) As Integer
        sheet.PreviewColumnCount += 1
        sheet.OriginalColumnCount = Math.Max(sheet.OriginalColumnCount, sheet.PreviewColumnCount)
        sheet.ColumnWidths.Add(82)
        SetCellText(sheet, 1, sheet.PreviewColumnCount, headerText)
        SetCellText(sheet, 2, sheet.PreviewColumnCount, If(headerText.EndsWith("合价", StringComparison.Ordinal), "0.00", "合计"))
        Return sheet.PreviewColumnCount
    End Function

    Private Function BuildColumnMapping() As 零星工具箱.随机数报价.RandomQuoteColumnMapping
        Return BuildColumnMapping(_currentSheet)
    End Function
    ''' <summary>
    ''' Imported sheets always use columns 1 to 5 for name, unit, quantity, main unit price and main
    ''' total. Other sheets use _columnMappings, where 0 means unmapped. FeatureColumnIndex is
    ''' always 0, so feature text is empty in every source row.
    ''' </summary>
    Private Function BuildColumnMapping(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview) As 零星工具箱.随机数报价.RandomQuoteColumnMapping
        Return New 零星工具箱.随机数报价.RandomQuoteColumnMapping With {
            .HeaderRowIndex = 1,
            .ProjectNameColumnIndex = If(sheet IsNot Nothing AndAlso sheet.IsImported, 1, GetMappedColumnIndex(RoleProjectName)),
            .FeatureColumnIndex = 0,
            .UnitColumnIndex = If(sheet IsNot Nothing AndAlso sheet.IsImported, 2, GetMappedColumnIndex(RoleUnit)),
            .QuantityColumnIndex = If(sheet IsNot Nothing AndAlso sheet.IsImported, 3, GetMappedColumnIndex(RoleQuantity)),
            .MainUnitPriceColumnIndex = If(sheet IsNot Nothing AndAlso sheet.IsImported, 4, GetMappedColumnIndex(RoleMainUnitPrice)),
            .MainTotalPriceColumnIndex = If(sheet IsNot Nothing AndAlso sheet.IsImported, 5, GetMappedColumnIndex(RoleMainTotalPrice)),
            .SubUnitPriceColumnIndex = ResolveOutputColumn(sheet, RoleSubUnitPrice, RoleSubUnitPrice),
            .SubTotalPriceColumnIndex = ResolveOutputColumn(sheet, RoleSubTotalPrice, RoleSubTotalPrice)
        }
    End Function
    Private Function ResolveOutputColumn(role As String, headerText As String) As Integer
        Return ResolveOutputColumn(_currentSheet, role, headerText)
    End Function

    ''' <summary>
    ''' Uses the grid's role mapping only for the sheet currently shown. Otherwise it searches row 1
    ''' for the header text, and 0 means the caller must append the column.
    ''' </summary>
    Private Function ResolveOutputColumn(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, role As String, headerText As String) As Integer
        If ReferenceEquals(sheet, _currentSheet) AndAlso _columnMappings.ContainsKey(role) Then
            Return _columnMappings(role)
        End If
        If sheet Is Nothing Then Return 0

        Dim headerIndex = FindHeaderColumn(sheet, headerText)
        If headerIndex > 0 Then Return headerIndex
        Return 0
    End Function

    ''' <summary>
    ''' Shows a message for every sheet that fails, so a run over several unmapped sheets shows it
    ''' several times.
    ''' </summary>
    Private Function ValidateColumnMapping(mapping As 零星工具箱.随机数报价.RandomQuoteColumnMapping) As Boolean
        If mapping.ProjectNameColumnIndex <= 0 OrElse
           mapping.UnitColumnIndex <= 0 OrElse
           mapping.QuantityColumnIndex <= 0 OrElse
           mapping.MainUnitPriceColumnIndex <= 0 Then
            ShowOwnedMessage("请先导入并确认名称列、单位列、数量列、单价列。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Scans from the row after the header to the end. On imported sheets that includes the totals
    ''' row, which drops out because its quantity cell is blank and parses to 0. A row is skipped
    ''' when name and feature are both blank, when its quantity is 0, or when its unit price is 0 or
    ''' less. A negative quantity is kept.
    ''' </summary>
    Private Function BuildSourceRows(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, mapping As 零星工具箱.随机数报价.RandomQuoteColumnMapping) As List(Of 零星工具箱.随机数报价.RandomQuoteSourceRow)
        Dim rows As New List(Of 零星工具箱.随机数报价.RandomQuoteSourceRow)()

        For rowIndex = mapping.HeaderRowIndex + 1 To sheet.PreviewRowCount
            Dim projectName = GetCellText(sheet, rowIndex, mapping.ProjectNameColumnIndex)
            Dim feature = If(mapping.FeatureColumnIndex > 0, GetCellText(sheet, rowIndex, mapping.FeatureColumnIndex), "")
            Dim unit = GetCellText(sheet, rowIndex, mapping.UnitColumnIndex)
            Dim quantity = ParseDecimal(GetCellText(sheet, rowIndex, mapping.QuantityColumnIndex))
            Dim mainUnitPrice = ParseDecimal(GetCellText(sheet, rowIndex, mapping.MainUnitPriceColumnIndex))
            ' The main total is recomputed from quantity and price, so 4 × 12.50 gives 50.00
            ' whatever total the sheet itself holds.
            Dim mainTotalPrice = quantity * mainUnitPrice
            If String.IsNullOrWhiteSpace(projectName) AndAlso String.IsNullOrWhiteSpace(feature) Then Continue For
            If quantity = 0D OrElse mainUnitPrice <= 0D Then Continue For

            rows.Add(New 零星工具箱.随机数报价.RandomQuoteSourceRow With {
                .RowIndex = rowIndex,
                .ProjectName = projectName,
                .FeatureDescription = feature,
                .Unit = unit,
                .Quantity = quantity,
                .MainUnitPrice = mainUnitPrice,
                .MainTotalPrice = mainTotalPrice,
                .SameItemKey = 零星工具箱.随机数报价.RandomQuoteTextNormalizer.BuildSameItemKey(projectName, feature, unit, mainUnitPrice),
                .GroupKey = 零星工具箱.随机数报价.RandomQuoteTextNormalizer.BuildGroupKey(projectName, feature, unit),
                .SpecScore = 零星工具箱.随机数报价.RandomQuoteTextNormalizer.ExtractSpecScore(projectName, feature)
            })
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Writes each result row's unit and total prices at that row's original RowIndex. The sum of
    ''' the written totals goes into row 2 of the total column.
    ''' </summary>
    Private Sub ApplyGenerationResult(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, outputColumns As SupplierOutputColumns, result As 零星工具箱.随机数报价.RandomQuoteGenerationResult)
        Dim total As Decimal = 0D
        For Each row In result.Rows
            SetCellText(sheet, row.RowIndex, outputColumns.UnitPriceColumnIndex, row.SubUnitPrice.ToString("0.00", CultureInfo.CurrentCulture))
            SetCellText(sheet, row.RowIndex, outputColumns.TotalPriceColumnIndex, row.SubTotalPrice.ToString("0.00", CultureInfo.CurrentCulture))
            total += row.SubTotalPrice
        Next
        SetCellText(sheet, 2, outputColumns.TotalPriceColumnIndex, total.ToString("0.00", CultureInfo.CurrentCulture))
    End Sub

    ''' <summary>
    ''' Opens the modal totals dialog. Each apply request from the dialog scales the supplier
    ''' prices, rebinds the visible sheet and refreshes the dialog's rows while it stays open.
    ''' </summary>
    Private Sub ShowTotalsAndApplyAdjustments(outputBySheet As Dictionary(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview, List(Of SupplierOutputColumns)))
        If outputBySheet Is Nothing OrElse outputBySheet.Count = 0 Then Return

        Dim rows As List(Of RandomQuoteTotalRow) = BuildTotalRows(outputBySheet)
        Using dialog As New RandomQuoteTotalsDialog(rows)
            AddHandler dialog.ApplyRequested, Sub(sender, e)
                                                  ApplyQuoteFactors(outputBySheet, dialog.Factors)
                                                  If _currentSheet IsNot Nothing Then
                                                      BindSheet(_currentSheet)
                                                  End If
                                                  dialog.RefreshRows(BuildTotalRows(outputBySheet))
                                              End Sub
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ShowCurrentTotals()
        If _lastOutputBySheet Is Nothing OrElse _lastOutputBySheet.Count = 0 Then
            ShowOwnedMessage("请先生成报价后再查看总造价。", "随机数报价", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ShowTotalsAndApplyAdjustments(_lastOutputBySheet)
    End Sub
    ''' <summary>
    ''' Recalculates every total column from its data rows, rewriting each row-2 total on the way.
    ''' It returns one row per sheet, with a summary row inserted first. Supplier totals are keyed
    ''' 副1, 副2 and so on by position, and the main total is read from column 5.
    ''' </summary>
    Private Function BuildTotalRows(outputBySheet As Dictionary(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview, List(Of SupplierOutputColumns))) As List(Of RandomQuoteTotalRow)
        Dim rows As New List(Of RandomQuoteTotalRow)()
        Dim summaryRow As New RandomQuoteTotalRow With {
            .SheetName = "合计",
            .IsSummary = True
        }

        For Each pair In outputBySheet
            Dim row As New RandomQuoteTotalRow With {
                .SheetName = pair.Key.Name,
                .MainTotal = RecalculateTotalColumn(pair.Key, 5),
                .IsSummary = False
            }
            summaryRow.MainTotal += row.MainTotal

            For supplierIndex = 0 To pair.Value.Count - 1
                Dim header As String = "副" & (supplierIndex + 1).ToString(CultureInfo.InvariantCulture)
                Dim subtotal As Decimal = RecalculateTotalColumn(pair.Key, pair.Value(supplierIndex).TotalPriceColumnIndex)
                row.QuoteTotals(header) = subtotal
                If Not summaryRow.QuoteTotals.ContainsKey(header) Then
                    summaryRow.QuoteTotals(header) = 0D
                End If
                summaryRow.QuoteTotals(header) += subtotal
            Next

            rows.Add(row)
        Next

        rows.Insert(0, summaryRow)
        Return rows
    End Function
    ''' <summary>
    ''' Multiplies each stored unit price by the factor for that supplier key and recomputes the
    ''' total from the quantity in column 3. Price 10.00 with factor 1.05 and quantity 4 becomes
    ''' 10.50 and 42.00. Each apply starts from the current text, so repeated applies compound. Rows
    ''' whose price is 0 or less are left alone and excluded from the new row-2 sum.
    ''' </summary>
    Private Sub ApplyQuoteFactors(outputBySheet As Dictionary(Of 零星工具箱.随机数报价.RandomQuoteSheetPreview, List(Of SupplierOutputColumns)), factors As Dictionary(Of String, Decimal))
        If outputBySheet Is Nothing OrElse factors Is Nothing OrElse factors.Count = 0 Then Return
        For Each pair In outputBySheet
            Dim sheet = pair.Key
            Dim quoteColumns = pair.Value
            For index = 0 To quoteColumns.Count - 1
                Dim header As String = "副" & (index + 1).ToString(CultureInfo.InvariantCulture)
                If Not factors.ContainsKey(header) Then Continue For

                Dim factor As Decimal = factors(header)
                Dim output = quoteColumns(index)
                Dim sheetTotal As Decimal = 0D
                For rowIndex = 3 To sheet.PreviewRowCount
                    Dim unitPrice = ParseDecimal(GetCellText(sheet, rowIndex, output.UnitPriceColumnIndex))
                    If unitPrice <= 0D Then Continue For

                    Dim quantity = ParseDecimal(GetCellText(sheet, rowIndex, 3))
                    Dim adjustedUnitPrice = unitPrice * factor
                    Dim adjustedTotal = adjustedUnitPrice * quantity
                    SetCellText(sheet, rowIndex, output.UnitPriceColumnIndex, adjustedUnitPrice.ToString("0.00", CultureInfo.CurrentCulture))
                    SetCellText(sheet, rowIndex, output.TotalPriceColumnIndex, adjustedTotal.ToString("0.00", CultureInfo.CurrentCulture))
                    sheetTotal += adjustedTotal
                Next
                SetCellText(sheet, 2, output.TotalPriceColumnIndex, sheetTotal.ToString("0.00", CultureInfo.CurrentCulture))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sums rows 3 onwards, treating unparseable or blank cells as 0, and writes the sum into row 2
    ''' of the same column before returning it.
    ''' </summary>
    Private Function RecalculateTotalColumn(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, totalColumnIndex As Integer) As Decimal
        If sheet Is Nothing OrElse totalColumnIndex <= 0 Then Return 0D
        Dim total As Decimal = 0D
        For rowIndex = 3 To sheet.PreviewRowCount
            total += ParseDecimal(GetCellText(sheet, rowIndex, totalColumnIndex))
        Next
        SetCellText(sheet, 2, totalColumnIndex, total.ToString("0.00", CultureInfo.CurrentCulture))
        Return total
    End Function

    Private Function GetMappedColumnIndex(role As String) As Integer
        If _columnMappings.ContainsKey(role) Then Return _columnMappings(role)
        Return 0
    End Function

    ''' <summary>
    ''' Commas are removed first, so "1,234.50" reads as 1234.5. The current culture is tried before
    ''' the invariant culture, and text neither can parse, including empty text, gives 0.
    ''' </summary>
    Private Shared Function ParseDecimal(value As String) As Decimal
        Dim numberText = (If(value, "")).Trim().Replace(",", "")
        Dim result As Decimal
        If Decimal.TryParse(numberText, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
            Return result
        End If
        If Decimal.TryParse(numberText, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
            Return result
        End If
        Return 0D
    End Function

    Private Shared Function GetCellText(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, rowIndex As Integer, columnIndex As Integer) As String
        Dim cell = FindModelCell(sheet, rowIndex, columnIndex)
        If cell Is Nothing Then Return ""
        Return If(cell.Text, "")
    End Function

    ''' <summary>
    ''' Creates the model cell when none exists, so cells written to appended columns or new rows
    ''' need no prior entry.
    ''' </summary>
    Private Shared Sub SetCellText(sheet As 零星工具箱.随机数报价.RandomQuoteSheetPreview, rowIndex As Integer, columnIndex As Integer, value As String)
        Dim cell = FindModelCell(sheet, rowIndex, columnIndex)
        If cell Is Nothing Then
            cell = New 零星工具箱.随机数报价.RandomQuoteCellPreview With {
                .RowIndex = rowIndex,
                .ColumnIndex = columnIndex,
                .RowSpan = 1,
                .ColumnSpan = 1
            }
            sheet.Cells.Add(cell)
        End If
        cell.Text = value
    End Sub

    ''' <summary>
    ''' An immutable pair of 1-based column indices holding one supplier's generated unit prices and
    ''' totals.
    ''' </summary>
    Private Class SupplierOutputColumns
        Public Sub New(unitPriceColumnIndex As Integer, totalPriceColumnIndex As Integer)
            Me.UnitPriceColumnIndex = unitPriceColumnIndex
            Me.TotalPriceColumnIndex = totalPriceColumnIndex
        End Sub

        Public ReadOnly Property UnitPriceColumnIndex As Integer
        Public ReadOnly Property TotalPriceColumnIndex As Integer
    End Class
End Class
