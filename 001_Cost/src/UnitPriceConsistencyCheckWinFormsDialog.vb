' Finds rows in an Excel selection whose key columns match but whose unit prices differ, fills
' those price cells with the mark colour and lists them in a grid. The dialog follows Excel's
' selection and offers the selected columns as key and price choices. The detect button reads each
' selected area through ProcessArea into groups keyed by the joined key texts, and each group with
' more than one distinct normalized price becomes result rows. Each marked cell's previous fill is
' recorded so the next detection can restore it. The per-key result lists saved from the last run
' drive the grid's context menu: copying a price, writing one price across its group, and jumping
' to a cell.
Imports System.Globalization
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports Excel = Microsoft.Office.Interop.Excel

Public Class UnitPriceConsistencyCheckWinFormsDialog

    ''' <summary>
    ''' Name shown in the completion message; it must describe the same colour as MarkColor.
    ''' </summary>
    Private Const MarkColorName As String = "Red"
    Private Shared ReadOnly MarkColor As Color = Color.Red
    ''' <summary>
    ''' The mark colour as the OLE integer Excel uses for Interior.Color; MarkCell sets it, and
    ''' ClearLastMarks compares against it to tell whether a cell still carries the mark.
    ''' </summary>
    Private Shared ReadOnly MarkColorOle As Integer = ColorTranslator.ToOle(MarkColor)

    ''' <summary>
    ''' One grid row per price cell of an inconsistent group; the grid binds Index, KeyText and
    ''' PriceText by property name, while WorksheetName, Row and Column let the menu actions find
    ''' the cell again.
    ''' </summary>
    Public Class UnitPriceInconsistencyRow
        Public Property Index As Integer
        Public Property WorksheetName As String
        Public Property Address As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property KeyText As String
        Public Property PriceText As String
        Public Property GroupPriceSet As String
    End Class

    ''' <summary>
    ''' Remembers a marked cell by sheet name and coordinates rather than by range, plus its fill
    ''' before marking; OriginalColorOle is captured only when the colour index is not -4142, so a
    ''' set index with a null OLE colour means restore to no fill.
    ''' </summary>
    Private Class MarkedCellInfo
        Public Property WorksheetName As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property OriginalColorIndex As Integer?
        Public Property OriginalColorOle As Integer?
    End Class

    ''' <summary>
    ''' Built during the first detection pass; NormalizedPrice is what the group comparison uses,
    ''' PriceText is what is shown and applied, and PriceCell is the live range that MarkCell
    ''' colours.
    ''' </summary>
    Private Class PriceRowRecord
        Public Property WorksheetName As String
        Public Property Address As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property KeyText As String
        Public Property PriceText As String
        Public Property NormalizedPrice As String
        Public Property PriceCell As Excel.Range
    End Class

    Private _excelApp As Excel.Application
    ''' <summary>
    ''' Placeholder "(无)" shown whenever no range address can be read.
    ''' </summary>
    Private _lastSelectionAddress As String = "(无)"
    ''' <summary>
    ''' Workbook of the last detection; restoring marks, jumping and applying look sheets up here,
    ''' so they keep addressing that workbook after the user switches to another one.
    ''' </summary>
    Private _lastDetectionWorkbook As Excel.Workbook

    ''' <summary>
    ''' Bound as the grid's data source, so adding or clearing rows here updates the grid.
    ''' </summary>
    Private ReadOnly _results As New BindingList(Of UnitPriceInconsistencyRow)()
    ''' <summary>
    ''' Cells coloured by the last detection; ClearLastMarks empties it after restoring their fills.
    ''' </summary>
    Private ReadOnly _lastMarkedCells As New List(Of MarkedCellInfo)()
    ''' <summary>
    ''' Maps each inconsistent group's key id to its result rows and is rebuilt on every detection;
    ''' ApplyToGroup searches it by row reference, so it only holds objects that are also in
    ''' _results.
    ''' </summary>
    Private _lastDetectionGroups As New Dictionary(Of String, List(Of UnitPriceInconsistencyRow))(StringComparer.Ordinal)
    ''' <summary>
    ''' Background colour per displayed key text, filled lazily by CellFormatting and cleared on
    ''' each detection so colours restart with the first group.
    ''' </summary>
    Private ReadOnly _keyTextColorMap As New Dictionary(Of String, Color)(StringComparer.Ordinal)
    ''' <summary>
    ''' Next GroupColors slot to hand out; it is taken modulo the palette length, so the eleventh
    ''' distinct key reuses the first colour.
    ''' </summary>
    Private _keyTextColorIndex As Integer = 0

    ' 分组颜色方案
    Private Shared ReadOnly GroupColors As Color() = {
        Color.FromArgb(255, 230, 230),    ' 浅红
        Color.FromArgb(230, 245, 255),    ' 浅蓝
        Color.FromArgb(230, 255, 230),    ' 浅绿
        Color.FromArgb(255, 245, 220),    ' 浅橙
        Color.FromArgb(240, 230, 255),    ' 浅紫
        Color.FromArgb(255, 240, 245),    ' 浅粉
        Color.FromArgb(220, 250, 245),    ' 浅青
        Color.FromArgb(255, 255, 220),    ' 浅黄
        Color.FromArgb(235, 235, 255),    ' 浅靛
        Color.FromArgb(245, 255, 240)     ' 浅薄荷
    }

    Public Sub New()
        InitializeUI()
    End Sub

    ''' <summary>
    ''' If SetExcelApp ran before the form was shown, this fills the column lists from the current
    ''' selection; otherwise LoadColumnsFromSelection returns without change.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        LoadColumnsFromSelection()
    End Sub

    ''' <summary>
    ''' Keeps the Excel reference, follows its selection until the dialog closes, and refreshes now.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        UpdateRangeDisplay()
    End Sub

    ''' <summary>
    ''' Handles Excel's selection change. It caches the new relative address (for example B2:E20),
    ''' updates the label and rebuilds the column lists, which drops any key-column checks and price
    ''' choice the user had made.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(ByVal Sh As Object, ByVal Target As Excel.Range)
        If Target IsNot Nothing Then
            Try
                ' If the address cannot be read, the placeholder is shown instead of a stale
                ' address.
                _lastSelectionAddress = Target.Address(RowAbsolute:=False, ColumnAbsolute:=False)
            Catch
                _lastSelectionAddress = "(无)"
            End Try
        End If

        ' Control updates must run on the thread that created the form; when the event arrives on
        ' another thread, BeginInvoke queues the work without blocking Excel's caller, and the
        ' method returns.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(
                Sub()
                    If lblRangeDisplay IsNot Nothing Then lblRangeDisplay.Text = "当前选区: " & _lastSelectionAddress
                    LoadColumnsFromSelection()
                End Sub))
            Exit Sub
        End If

        If lblRangeDisplay IsNot Nothing Then lblRangeDisplay.Text = "当前选区: " & _lastSelectionAddress
        LoadColumnsFromSelection()
    End Sub

    ''' <summary>
    ''' Uses the same label logic as the selection handler but reads the selection directly from the
    ''' application; a COM failure or a selection that is not a cell range shows the placeholder.
    ''' </summary>
    Private Sub UpdateRangeDisplay()
        If lblRangeDisplay Is Nothing Then
            Return
        End If

        If _excelApp Is Nothing Then
            lblRangeDisplay.Text = "当前选区: (无)"
            Return
        End If

        Try
            Dim app As Excel.Application = _excelApp
            Dim sel = TryCast(app.Selection, Excel.Range)
            If sel IsNot Nothing Then
                _lastSelectionAddress = sel.Address(RowAbsolute:=False, ColumnAbsolute:=False)
                lblRangeDisplay.Text = "当前选区: " & _lastSelectionAddress
            Else
                lblRangeDisplay.Text = "当前选区: (无)"
            End If
        Catch
            lblRangeDisplay.Text = "当前选区: (无)"
        End Try
    End Sub

    ''' <summary>
    ''' Builds a three-row layout: a fixed 34-pixel band holding the selection label, a split
    ''' container taking the remaining height, and an auto-sized button strip at the bottom.
    ''' </summary>
    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "同材异价检测", New Size(1000, 700), New Size(860, 600), Nothing, True, True)
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        Me.TopMost = True
        Me.ShowInTaskbar = True
        Me.Padding = New Padding(16, 12, 16, 12)

        Dim root As New TableLayoutPanel()
        root.Dock = DockStyle.Fill
        root.ColumnCount = 1
        root.RowCount = 3
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.Controls.Add(root)

        ' 顶部区域容器（带背景色）
        Dim topPanel As New Panel()
        topPanel.Dock = DockStyle.Fill
        topPanel.BackColor = Color.FromArgb(248, 248, 248)
        topPanel.Margin = New Padding(0, 0, 0, 8)
        WinFormsDialogHelper.AddFeatureBorder(topPanel, Color.FromArgb(33, 115, 70))

        lblRangeDisplay = New Label()
        lblRangeDisplay.Text = "当前选区: (无)"
        lblRangeDisplay.Dock = DockStyle.Fill
        lblRangeDisplay.BackColor = Color.Transparent
        lblRangeDisplay.ForeColor = Color.FromArgb(33, 115, 70)
        lblRangeDisplay.Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold)
        lblRangeDisplay.Padding = New Padding(10, 0, 10, 0)
        lblRangeDisplay.TextAlign = ContentAlignment.MiddleLeft
        topPanel.Controls.Add(lblRangeDisplay)
        root.Controls.Add(topPanel, 0, 0)

        ' The left pane holds the column choices and settings; the right pane holds the result
        ' grid.
        _splitContainer = New SplitContainer()
        _splitContainer.Dock = DockStyle.Fill
        _splitContainer.SplitterWidth = 8
        _splitContainer.BorderStyle = BorderStyle.None
        root.Controls.Add(_splitContainer, 0, 1)

        InitializeLeftPanel(_splitContainer.Panel1)
        InitializeRightPanel(_splitContainer.Panel2)

        Dim buttonsBottom As New FlowLayoutPanel()
        buttonsBottom.Dock = DockStyle.Bottom
        buttonsBottom.FlowDirection = FlowDirection.RightToLeft
        buttonsBottom.Height = 40
        buttonsBottom.Margin = New Padding(0, 10, 0, 0)
        buttonsBottom.Padding = Padding.Empty
        btnDetect = WinFormsDialogHelper.CreateFeatureButton("开始检测", True)
        btnDetect.Size = New Size(100, 30)
        btnDetect.Margin = New Padding(8, 4, 0, 0)
        AddHandler btnDetect.Click, AddressOf btnDetect_Click
        buttonsBottom.Controls.Add(btnDetect)
        root.Controls.Add(buttonsBottom, 0, 2)

        ' The splitter position is applied on Load, after the docked split container has been laid
        ' out, giving the left pane 280 pixels.
        AddHandler Me.Load, Sub()
                                _splitContainer.SplitterDistance = 280
                            End Sub
    End Sub

    ''' <summary>
    ''' Stacks two fixed-layout sections top to bottom in the left pane: the key-column checklist
    ''' and the comparison settings.
    ''' </summary>
    Private Sub InitializeLeftPanel(panel As Panel)
        panel.Padding = New Padding(0, 0, 12, 0)

        Dim leftFlow As New FlowLayoutPanel()
        leftFlow.Dock = DockStyle.Fill
        leftFlow.FlowDirection = FlowDirection.TopDown
        leftFlow.WrapContents = False
        leftFlow.AutoScroll = False
        panel.Controls.Add(leftFlow)

        Dim grpKeyColumns As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, 0, 260, 260, Color.FromArgb(33, 115, 70))
        grpKeyColumns.Margin = New Padding(0, 0, 0, 16)
        WinFormsDialogHelper.AddSectionTitle(grpKeyColumns, "1. 被对比列(多选)")

        clbKeyColumns = New CheckedListBox()
        clbKeyColumns.Location = New Point(12, 35)
        clbKeyColumns.Size = New Size(236, 210)
        clbKeyColumns.BorderStyle = BorderStyle.None
        ' CheckOnClick toggles an item with one click instead of a select followed by a second
        ' click.
        clbKeyColumns.CheckOnClick = True
        clbKeyColumns.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpKeyColumns.Controls.Add(clbKeyColumns)
        leftFlow.Controls.Add(grpKeyColumns)

        Dim grpSettings As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(0, 0, 260, 226, Color.FromArgb(33, 115, 70))
        WinFormsDialogHelper.AddSectionTitle(grpSettings, "2. 对比设置")

        Dim lblPrice As New Label()
        lblPrice.Text = "对比列(单价):"
        lblPrice.Location = New Point(12, 36)
        lblPrice.AutoSize = True
        lblPrice.BackColor = Color.Transparent

        cmbPriceColumn = New ComboBox()
        cmbPriceColumn.Location = New Point(12, 58)
        cmbPriceColumn.Size = New Size(180, 24)
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmbPriceColumn)

        ' Unchecked by default, so prices are compared as rounded numbers unless the user opts for
        ' exact text.
        chkCompareAsText = WinFormsDialogHelper.CreateCheckBox("按文本精确比较", 12, 96, False)

        ' Checked by default: the first row of each selected area is treated as a header and left
        ' out of grouping.
        chkSkipHeaderRow = WinFormsDialogHelper.CreateCheckBox("首行为表头(跳过)", 12, 128, True)

        Dim lblDec As New Label()
        lblDec.Text = "对比小数位:"
        lblDec.Location = New Point(12, 168)
        lblDec.AutoSize = True
        lblDec.BackColor = Color.Transparent

        ' Decimal places used to round numeric prices before comparison, limited to 0 through 6;
        ' with 2, 12.345 and 12.35 both become "12.35".
        numDecimals = New NumericUpDown()
        numDecimals.Location = New Point(90, 163)
        numDecimals.Width = 50
        numDecimals.Minimum = 0
        numDecimals.Maximum = 6
        numDecimals.Value = 2

        grpSettings.Controls.AddRange(New Control() {
            lblPrice, cmbPriceColumn, chkCompareAsText, chkSkipHeaderRow,
            lblDec, numDecimals
        })
        leftFlow.Controls.Add(grpSettings)

        ' Keeps both sections 16 pixels narrower than the pane, the checklist 24 pixels narrower
        ' than its section, and the combo box at most 180 pixels wide; a 300-pixel pane gives
        ' sections of 284 and a combo of 180.
        AddHandler panel.SizeChanged, Sub(sender, args)
                                          Dim w As Integer = panel.Width - 16
                                          grpKeyColumns.Width = w
                                          grpSettings.Width = w
                                          clbKeyColumns.Width = w - 24
                                          cmbPriceColumn.Width = Math.Min(w - 24, 180)
                                      End Sub
    End Sub

    ''' <summary>
    ''' Alternative resize routine based on the sender panel's client width, never letting the
    ''' sections shrink below 260 pixels; each target control is null-checked before it is resized.
    ''' </summary>
    Private Sub LeftPanel_SizeChanged(sender As Object, e As EventArgs)
        Dim p = TryCast(sender, Panel)
        If p IsNot Nothing Then
            Dim w = Math.Max(260, p.ClientSize.Width - 16)
            If _grpKeyColumns IsNot Nothing Then _grpKeyColumns.Width = w
            If _grpSettings IsNot Nothing Then _grpSettings.Width = w

            If clbKeyColumns IsNot Nothing AndAlso _grpKeyColumns IsNot Nothing Then
                clbKeyColumns.Width = _grpKeyColumns.ClientSize.Width - 24
            End If

            If cmbPriceColumn IsNot Nothing AndAlso _grpSettings IsNot Nothing Then
                cmbPriceColumn.Width = _grpSettings.ClientSize.Width - 24
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the right pane: a title docked at the top, the result grid filling the rest, and a
    ''' context menu for copying, applying to the group and jumping.
    ''' </summary>
    Private Sub InitializeRightPanel(panel As Panel)
        panel.BackColor = Color.White
        panel.Padding = New Padding(8, 4, 0, 0)

        Dim rightTitle As New Label()
        rightTitle.Text = "不一致明细(点击行跳转到单元格)"
        rightTitle.Dock = DockStyle.Top
        rightTitle.Height = 22
        rightTitle.TextAlign = ContentAlignment.MiddleLeft
        rightTitle.ForeColor = Color.FromArgb(50, 50, 50)
        rightTitle.Font = New Font("Microsoft YaHei UI", 10, FontStyle.Bold)

        dataGridView = New DataGridView()
        dataGridView.Dock = DockStyle.Fill
        WinFormsDialogHelper.ApplyFeatureDataGridStyle(dataGridView)

        ' Columns are declared by hand and bound through DataPropertyName, with sorting disabled
        ' on each, so a grid row index always equals its _results index; CellClick and
        ' CellFormatting rely on that.
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Index",
            .HeaderText = "序号",
            .DataPropertyName = "Index",
            .Width = 50,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "KeyText",
            .HeaderText = "被对比内容",
            .DataPropertyName = "KeyText",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        Dim priceColumn As New DataGridViewTextBoxColumn() With {
            .Name = "PriceText",
            .HeaderText = "单价",
            .DataPropertyName = "PriceText",
            .Width = 100,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        priceColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dataGridView.Columns.Add(priceColumn)

        dataGridView.DataSource = _results

        AddHandler dataGridView.CellClick, AddressOf dataGridView_CellClick
        AddHandler dataGridView.CellFormatting, AddressOf dataGridView_CellFormatting

        ' 添加右键菜单
        _contextMenu = New ContextMenuStrip()

        _contextMenu.Items.Add("复制单价", Nothing, AddressOf ContextMenu_CopyPrice)
        _contextMenu.Items.Add("应用到同组", Nothing, AddressOf ContextMenu_ApplyToGroup)
        _contextMenu.Items.Add(New ToolStripSeparator())
        _contextMenu.Items.Add("跳转到单元格", Nothing, AddressOf ContextMenu_JumpToCell)
        dataGridView.ContextMenuStrip = _contextMenu

        panel.Controls.Add(dataGridView)
        ' The title is added after the grid so that docking places it along the top edge first,
        ' and the filling grid takes what remains.
        panel.Controls.Add(rightTitle)
    End Sub

    ''' <summary>
    ''' Builds a bold group box at the given vertical offset, anchored to stretch horizontally.
    ''' </summary>
    Private Shared Function CreateStyledGroupBox(text As String, y As Integer, width As Integer, height As Integer) As GroupBox
        Return New GroupBox() With {
            .Text = text,
            .Location = New Point(0, y),
            .Size = New Size(width, height),
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
    End Function

    ''' <summary>
    ''' Pairs a column's 1-based position within the selection with its letter label; ToString
    ''' supplies the text the checklist and combo box display.
    ''' </summary>
    Private Class ColumnOption
        Public Property RelativeIndex As Integer
        Public Property Display As String

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    ''' <summary>
    ''' Rebuilds both column lists from the current selection. For C2:F30, colCount 4 and firstCol 3
    ''' give items C列 through F列 with relative indexes 1 to 4, and the price box defaults to the
    ''' last one, F列. Relative indexes are stored so that detection can apply them to every selected
    ''' area.
    ''' </summary>
    Private Sub LoadColumnsFromSelection()
        If _excelApp Is Nothing Then
            Return
        End If

        Dim sel As Excel.Range = GetCurrentSelectionRange()
        If sel Is Nothing Then
            Return
        End If

        Dim colCount As Integer = 0
        Dim firstCol As Integer = 1
        Try
            ' For a multi-area selection, Columns.Count and Column describe the first area only,
            ' so the options follow that area's width and starting column.
            colCount = sel.Columns.Count
            firstCol = sel.Column
        Catch
            colCount = 0
        End Try

        ' The lists are cleared before the count check, so a selection whose columns cannot be
        ' read leaves both lists empty.
        clbKeyColumns.Items.Clear()
        cmbPriceColumn.Items.Clear()

        If colCount <= 0 Then Return

        For i As Integer = 1 To colCount
            Dim absCol As Integer = firstCol + i - 1
            Dim colLetter As String = ColumnNumberToLetter(absCol)
            Dim disp As String = colLetter & "列"
            Dim item As New ColumnOption() With {.RelativeIndex = i, .Display = disp}
            clbKeyColumns.Items.Add(item, False)
            cmbPriceColumn.Items.Add(item)
        Next

        If cmbPriceColumn.Items.Count > 0 Then
            cmbPriceColumn.SelectedIndex = Math.Max(0, cmbPriceColumn.Items.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Runs a detection. It validates the inputs and restores the previous marks, then makes two
    ''' passes: ProcessArea groups every data row by its key texts, and the second pass keeps groups
    ''' of two or more rows with more than one normalized price, marking each of their price cells
    ''' and adding a result row for it. An unexpected exception ends the run with an error message,
    ''' keeping whatever was already marked and listed.
    ''' </summary>
    Private Sub btnDetect_Click(sender As Object, e As EventArgs)
        Try
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim selection As Excel.Range = GetCurrentSelectionRange()
            If selection Is Nothing Then
                MessageBox.Show("请先在 Excel 中选中要检测的区域。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Collects the relative indexes of the checked key columns in checklist order, which
            ' is also the order in which key texts are joined.
            Dim keyCols As New List(Of Integer)()
            For Each itemObj In clbKeyColumns.CheckedItems
                Dim item = TryCast(itemObj, ColumnOption)
                If item IsNot Nothing Then keyCols.Add(item.RelativeIndex)
            Next

            If keyCols.Count = 0 Then
                MessageBox.Show("请先选择至少一个被对比列。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim priceOption = TryCast(cmbPriceColumn.SelectedItem, ColumnOption)
            If priceOption Is Nothing Then
                MessageBox.Show("请先选择对比列(单价)。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' With the price column inside the key, rows with different price texts would fall
            ' into different groups, so no group could ever show a price difference.
            If keyCols.Contains(priceOption.RelativeIndex) Then
                MessageBox.Show("对比列(单价)不能同时勾选为被对比列。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Old marks are restored before the workbook reference is replaced, so their sheets
            ' are looked up in the previous detection's workbook rather than the one now selected.
            ClearLastMarks()
            Try
                ' A worksheet's Parent is its workbook; if it cannot be read, later sheet lookups
                ' fall back to the application's active workbook.
                _lastDetectionWorkbook = TryCast(selection.Worksheet.Parent, Excel.Workbook)
            Catch
                _lastDetectionWorkbook = Nothing
            End Try
            _results.Clear()
            _keyTextColorMap.Clear()
            _keyTextColorIndex = 0

            Dim compareAsText As Boolean = (chkCompareAsText IsNot Nothing AndAlso chkCompareAsText.Checked)
            Dim skipHeaderRow As Boolean = (chkSkipHeaderRow IsNot Nothing AndAlso chkSkipHeaderRow.Checked)
            ' The NumericUpDown already limits the value to 0 through 6; the fallback of 2 only
            ' covers a failed conversion.
            Dim decimals As Integer = 2
            Try
                decimals = Convert.ToInt32(numDecimals.Value)
            Catch
                decimals = 2
            End Try

            ' 第一遍：收集所有数据行的 Key 和价格信息
            Dim groups As New Dictionary(Of String, List(Of PriceRowRecord))(StringComparer.Ordinal)

            Dim areas As Excel.Areas = Nothing
            Try
                ' Areas splits a multi-range selection into its rectangles; each one is read into
                ' the same group dictionary, so matching keys in different areas are compared
                ' together.
                areas = selection.Areas
            Catch
                areas = Nothing
            End Try

            If areas Is Nothing Then
                ProcessArea(selection, keyCols, priceOption.RelativeIndex, compareAsText, decimals, skipHeaderRow, groups)
            Else
                For Each area As Excel.Range In areas
                    ProcessArea(area, keyCols, priceOption.RelativeIndex, compareAsText, decimals, skipHeaderRow, groups)
                Next
            End If

            ' 第二遍：找出 2个及以上 不同单价的 Key 组，标记并添加到结果
            Dim seq As Integer = 1
            Dim inconsistentGroupCount As Integer = 0

            _lastDetectionGroups.Clear()
            For Each kvp As KeyValuePair(Of String, List(Of PriceRowRecord)) In groups
                Dim list As List(Of PriceRowRecord) = kvp.Value
                ' A key seen only once has nothing to disagree with.
                If list Is Nothing OrElse list.Count < 2 Then
                    Continue For
                End If

                ' 找出所有不同的单价
                Dim distinctPrices As New HashSet(Of String)(StringComparer.Ordinal)
                For Each rec As PriceRowRecord In list
                    ' A null normalized price counts as empty, so a blank price next to a priced
                    ' row with the same key is a difference: "12.50" and "" are two distinct
                    ' values.
                    distinctPrices.Add(If(rec.NormalizedPrice, ""))
                Next

                If distinctPrices.Count > 1 Then
                    inconsistentGroupCount += 1
                    ' For prices 12.5 and 13 at two decimals, this gives the two values "12.50"
                    ' and "13.00" joined by " / ".
                    Dim groupPriceSetText As String = String.Join(" / ", distinctPrices)
                    ' The key id is the same string used in groups, so each inconsistent group is
                    ' saved under a unique key.
                    Dim groupKey As String = kvp.Key

                    ' 收集本组的所有记录
                    Dim groupRecords As New List(Of UnitPriceInconsistencyRow)()

                    ' Every record of an inconsistent group is marked and listed, including the
                    ' ones that agree with the rest, and sequence numbers run on across groups.
                    For Each rec As PriceRowRecord In list
                        ' 标记单元格(标记所有不一致的组)
                        MarkCell(rec.PriceCell)

                        Dim row As New UnitPriceInconsistencyRow()
                        row.Index = seq
                        row.WorksheetName = rec.WorksheetName
                        row.Address = rec.Address
                        row.Row = rec.Row
                        row.Column = rec.Column
                        row.KeyText = rec.KeyText
                        row.PriceText = rec.PriceText
                        row.GroupPriceSet = groupPriceSetText
                        _results.Add(row)
                        groupRecords.Add(row)
                        seq += 1
                    Next

                    ' 保存本组记录，用于后续的批量应用
                    _lastDetectionGroups(groupKey) = groupRecords
                End If
            Next

            dataGridView.Refresh()

            MessageBox.Show($"检测完成：发现 {inconsistentGroupCount} 组单价不一致，共 {_results.Count} 个单元格已标记为{MarkColorName}。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("检测失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one selected area into groups. The area is first cut down to the sheet's filled
    ''' extent, then its values are read in one Value2 call. Each row is walked to build a key id
    ''' from the key columns and to record the price cell's text, normalized price and range.
    ''' </summary>
    Private Sub ProcessArea(area As Excel.Range,
                            keyCols As List(Of Integer),
                            priceCol As Integer,
                            compareAsText As Boolean,
                            decimals As Integer,
                            skipHeaderRow As Boolean,
                            groups As Dictionary(Of String, List(Of PriceRowRecord)))

        If area Is Nothing Then Return

        Dim usedArea As Excel.Range = Nothing
        Try
            Dim ws As Excel.Worksheet = area.Worksheet
            If ws IsNot Nothing Then
                ' 使用 Find 方法获取真正有值的区域边界（反向搜索）
                Dim lastRow As Long = 0
                Dim lastCol As Long = 0

                ' 搜索最后一个有值的行
                Dim lastRowCell = ws.Cells.Find("*",
                                                    ws.Cells(1, 1),
                                                    Excel.XlFindLookIn.xlValues,
                                                    Excel.XlLookAt.xlPart,
                                                    Excel.XlSearchOrder.xlByRows,
                                                    Excel.XlSearchDirection.xlPrevious)

                If lastRowCell IsNot Nothing Then
                    lastRow = lastRowCell.Row
                End If

                ' 搜索最后一个有值的列
                Dim lastColumnCell = ws.Cells.Find("*",
                                                     ws.Cells(1, 1),
                                                     Excel.XlFindLookIn.xlValues,
                                                     Excel.XlLookAt.xlPart,
                                                     Excel.XlSearchOrder.xlByColumns,
                                                     Excel.XlSearchDirection.xlPrevious)

                ' The last column may come from a different row than the last row; together they
                ' bound the rectangle A1 to (lastRow, lastCol).
                If lastColumnCell IsNot Nothing Then
                    lastCol = lastColumnCell.Column
                End If

                ' 如果找到有值的单元格，创建范围
                If lastRow > 0 AndAlso lastCol > 0 Then
                    ' Because this rectangle starts at A1, a non-empty intersection shares the
                    ' area's top-left cell and drops trailing empty rows and columns: area B2:F40
                    ' with data up to D25 gives B2:D25. An area lying wholly below or to the right
                    ' of the data yields Nothing and is skipped.
                    Dim ur As Excel.Range = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
                    ' 求交集，确保只处理被选中的区域且都有值的部分
                    usedArea = _excelApp.Intersect(area, ur)
                End If
            End If
        Catch
            usedArea = Nothing
        End Try

        If usedArea Is Nothing Then Return

        Dim rowCount As Integer = 0
        Dim colCount As Integer = 0
        Try
            rowCount = usedArea.Rows.Count
            colCount = usedArea.Columns.Count
        Catch
            rowCount = 0
        End Try

        If rowCount <= 0 OrElse colCount <= 0 Then Return

        Dim values As Object(,) = Nothing
        Try
            ' Value2 on a single cell returns the bare value rather than an array, so it is
            ' wrapped in a 1-based 1×1 array with the same shape Value2 gives for larger ranges.
            If rowCount = 1 AndAlso colCount = 1 Then
                values = CType(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}), Object(,))
                values(1, 1) = usedArea.Value2
            Else
                values = TryCast(usedArea.Value2, Object(,))
            End If
        Catch
            values = Nothing
        End Try

        If values Is Nothing Then Return

        Dim firstRow As Integer = 0
        Dim firstCol As Integer = 0
        Try
            firstRow = usedArea.Row
            firstCol = usedArea.Column
        Catch
            Return
        End Try

        ' 关键：绝对列号 - 使用 area（原始选中范围）的起始列，而不是 usedArea 的起始列
        ' 这样即使原始选中范围为空，也能正确计算列偏移
        Dim areaStartCol As Integer = 0
        Try
            areaStartCol = area.Column
        Catch
            areaStartCol = firstCol
        End Try
        ' Because the trimmed range starts at the area's first column, this offset comes out 0,
        ' and a relative index such as 3 addresses column 3 of values.
        Dim colOffsetAbs As Integer = firstCol - areaStartCol

        Dim sheetName As String = ""
        Try
            sheetName = If(usedArea.Worksheet?.Name, "")
        Catch
            sheetName = ""
        End Try

        Dim maxR As Integer = values.GetLength(0)
        Dim maxC As Integer = values.GetLength(1)

        ' The header skip drops row 1 of the trimmed range, which is the area's own first row;
        ' with several areas, each area loses its first row.
        Dim dataStartRow = If(skipHeaderRow, 2, 1)

        For r As Integer = dataStartRow To maxR
            Dim priceColIndex As Integer = priceCol - colOffsetAbs
            ' When the price column lies to the right of the last filled column, it falls outside
            ' values and every row of the area is skipped.
            If priceColIndex < 1 OrElse priceColIndex > maxC Then Continue For

            Dim priceRaw = values(r, priceColIndex)

            Dim keyValues As New List(Of String)()
            Dim keyAllEmpty As Boolean = True
            For Each relCol In keyCols
                Dim keyColIndex As Integer = relCol - colOffsetAbs
                Dim keyText As String = ""
                ' A key column outside the trimmed range contributes an empty string, so the key
                ' always has one entry per checked column.
                If keyColIndex >= 1 AndAlso keyColIndex <= maxC Then
                    Dim v = values(r, keyColIndex)
                    If v IsNot Nothing Then keyText = v.ToString().Trim()
                End If

                keyValues.Add(keyText)
                If Not String.IsNullOrWhiteSpace(keyText) Then
                    keyAllEmpty = False
                End If
            Next

            ' Rows whose keys and price are all blank are dropped; a row with a price but blank
            ' keys still joins a group, so all such rows share one key.
            If keyAllEmpty AndAlso (priceRaw Is Nothing OrElse String.IsNullOrWhiteSpace(priceRaw.ToString())) Then
                Continue For
            End If

            Dim keyDisplay As String = String.Join(" | ", keyValues)
            ' The grouping id joins the same texts with ChrW(30) instead of " | ", keeping the
            ' grouping key separate from the display text; keys "A" and "B" display as "A | B".
            Dim keyId As String = String.Join(ChrW(30), keyValues)

            ' values is 1-based and its row 1 is firstRow, so with firstRow 2 and r 5 the cell
            ' lies on sheet row 6.
            Dim absRow As Integer = firstRow + r - 1
            Dim absCol As Integer = firstCol + priceColIndex - 1
            Dim address As String = ColumnNumberToLetter(absCol) & absRow.ToString()

            Dim priceText As String = ""
            If priceRaw IsNot Nothing Then priceText = priceRaw.ToString().Trim()

            ' Grouping compares this normalized form, not priceText, so 12.5 and "12.50" agree at
            ' two decimals unless exact text comparison is on.
            Dim priceNormalized = NormalizePrice(priceRaw, compareAsText, decimals)

            Dim cell As Excel.Range = Nothing
            Try
                cell = TryCast(usedArea.Worksheet.Cells(absRow, absCol), Excel.Range)
            Catch
                cell = Nothing
            End Try

            Dim rec As New PriceRowRecord()
            rec.WorksheetName = sheetName
            rec.Address = address
            rec.Row = absRow
            rec.Column = absCol
            rec.KeyText = keyDisplay
            rec.PriceText = priceText
            rec.NormalizedPrice = priceNormalized
            rec.PriceCell = cell

            Dim list As List(Of PriceRowRecord) = Nothing
            ' The first row seen with a key creates its list; later rows with the same key id
            ' append to it in reading order.
            If Not groups.TryGetValue(keyId, list) Then
                list = New List(Of PriceRowRecord)()
                groups(keyId) = list
            End If
            list.Add(rec)
        Next
    End Sub

    ''' <summary>
    ''' Converts a 1-based column number to letters in bijective base 26. For 28: col becomes 27, 27
    ''' Mod 26 = 1 gives "B", and 27 \ 26 = 1; then 1 becomes 0, which gives "A", producing "AB". An
    ''' input of 26 gives "Z", and 0 or less gives "".
    ''' </summary>
    Private Shared Function ColumnNumberToLetter(col As Integer) As String
        Dim s As String = ""
        Do While col > 0
            col -= 1
            s = Chr(65 + (col Mod 26)) & s
            col \= 26
        Loop
        Return s
    End Function

    ''' <summary>
    ''' Colours a price cell after recording its position and its previous fill, so that
    ''' ClearLastMarks can put the fill back. The entry is added before the colour is set, so a cell
    ''' whose colouring fails is still listed; restoration leaves it alone because its fill won't
    ''' match the mark colour.
    ''' </summary>
    Private Sub MarkCell(cell As Excel.Range)
        If cell Is Nothing Then Return

        Try
            Dim sheetName As String = ""
            Dim row As Integer = 0
            Dim col As Integer = 0
            ' If the position cannot be read, row and column stay 0, and ClearLastMarks skips the
            ' entry.
            Try
                sheetName = If(cell.Worksheet?.Name, "")
                row = cell.Row
                col = cell.Column
            Catch
            End Try

            Dim originalColorIndex As Integer? = Nothing
            Dim originalColorOle As Integer? = Nothing
            Try
                Dim ciObj As Object = cell.Interior.ColorIndex
                If ciObj IsNot Nothing Then
                    Dim ci As Integer = CInt(ciObj)
                    originalColorIndex = ci
                    ' -4142 is the index the restore step treats as no fill; the OLE colour is
                    ' captured only for a real fill.
                    If ci <> -4142 Then
                        Try
                            originalColorOle = CInt(cell.Interior.Color)
                        Catch
                            originalColorOle = Nothing
                        End Try
                    End If
                End If
            Catch
            End Try

            _lastMarkedCells.Add(New MarkedCellInfo() With {
                .WorksheetName = sheetName,
                .Row = row,
                .Column = col,
                .OriginalColorIndex = originalColorIndex,
                .OriginalColorOle = originalColorOle
            })

            cell.Interior.Color = MarkColorOle
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Restores the fills of the cells marked by the previous detection, then forgets them; without
    ''' an Excel reference the list is only cleared. Each cell is found again by sheet name and
    ''' coordinates, and a lookup or COM failure skips that cell alone.
    ''' </summary>
    Private Sub ClearLastMarks()
        If _excelApp Is Nothing Then
            _lastMarkedCells.Clear()
            Return
        End If

        If _lastMarkedCells.Count = 0 Then Return

        ' Iterates over a copy, and the list itself is cleared only after the loop.
        For Each mc As MarkedCellInfo In New List(Of MarkedCellInfo)(_lastMarkedCells)
            Try
                If mc Is Nothing OrElse String.IsNullOrWhiteSpace(mc.WorksheetName) OrElse mc.Row <= 0 OrElse mc.Column <= 0 Then
                    Continue For
                End If

                Dim ws As Excel.Worksheet = Nothing
                Try
                    ws = GetDetectionWorksheet(mc.WorksheetName)
                Catch
                    ws = Nothing
                End Try

                If ws Is Nothing Then
                    Continue For
                End If

                Dim cell As Excel.Range = Nothing
                Try
                    cell = TryCast(ws.Cells(mc.Row, mc.Column), Excel.Range)
                Catch
                    cell = Nothing
                End Try

                If cell Is Nothing Then
                    Continue For
                End If

                Try
                    ' 只在单元格仍是本检测标记颜色时才恢复，避免覆盖用户后续手工改过的格式
                    If CInt(cell.Interior.Color) = MarkColorOle Then
                        ' A cell that had no fill goes back to no fill, and a cell with a captured
                        ' colour gets that colour back; when neither is known, no fill is the
                        ' fallback.
                        If mc.OriginalColorIndex IsNot Nothing AndAlso mc.OriginalColorIndex.Value = -4142 Then
                            cell.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                        ElseIf mc.OriginalColorOle IsNot Nothing Then
                            cell.Interior.Color = CInt(mc.OriginalColorOle.Value)
                        Else
                            cell.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                        End If
                    End If
                Catch
                End Try
            Catch
            End Try
        Next

        _lastMarkedCells.Clear()
    End Sub

    ''' <summary>
    ''' Shades every cell of a result row with a colour tied to its key text, so rows with the same
    ''' key share a background. Colours are handed out in the order rows are first formatted and
    ''' cycle through the ten GroupColors entries.
    ''' </summary>
    Private Sub dataGridView_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= _results.Count Then Return

        Dim item As UnitPriceInconsistencyRow = _results(e.RowIndex)
        Dim keyText As String = If(item.KeyText, "")

        ' Rows with blank key text keep the grid's default background and use no palette slot.
        If String.IsNullOrWhiteSpace(keyText) Then Return

        Dim bgColor As Color
        ' 获取或分配该 Key 的颜色
        If Not _keyTextColorMap.TryGetValue(keyText, bgColor) Then
            bgColor = GroupColors(_keyTextColorIndex Mod GroupColors.Length)
            _keyTextColorMap(keyText) = bgColor
            _keyTextColorIndex += 1
        End If

        ' 应用颜色到所有列（KeyText 和 PriceText）
        e.CellStyle.BackColor = bgColor
    End Sub

    ''' <summary>
    ''' Clicking any cell of a result row selects its Excel cell; the negative-index check excludes
    ''' the header row.
    ''' </summary>
    Private Sub dataGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= _results.Count Then Return

        Dim item As UnitPriceInconsistencyRow = _results(e.RowIndex)

        JumpToCell(item)
    End Sub

    ''' <summary>
    ''' Activates the recorded sheet and selects the cell; if the sheet or cell cannot be found or
    ''' selected, the method returns silently.
    ''' </summary>
    Private Sub JumpToCell(row As UnitPriceInconsistencyRow)
        If row Is Nothing OrElse _excelApp Is Nothing Then Return
        Try
            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = GetDetectionWorksheet(row.WorksheetName)
            Catch
                ws = Nothing
            End Try

            If ws Is Nothing Then Return

            Dim r As Excel.Range = Nothing
            Try
                r = TryCast(ws.Cells(row.Row, row.Column), Excel.Range)
            Catch
                r = Nothing
            End Try

            If r Is Nothing Then Return

            Try
                ws.Activate()
                r.Select()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Copies the trimmed displayed price of the first selected grid row to the clipboard; a blank
    ''' price is refused with a message.
    ''' </summary>
    Private Sub ContextMenu_CopyPrice(sender As Object, e As EventArgs)
        Try
            If dataGridView.SelectedRows.Count = 0 Then Return

            Dim row As UnitPriceInconsistencyRow = TryCast(dataGridView.SelectedRows(0).DataBoundItem, UnitPriceInconsistencyRow)
            If row Is Nothing Then Return

            Dim priceText As String = If(row.PriceText, "").Trim()
            If String.IsNullOrWhiteSpace(priceText) Then
                MessageBox.Show("当前行的单价为空，无法复制。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Try
                Clipboard.SetText(priceText)
                MessageBox.Show($"单价 {priceText} 已复制到剪贴板。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("复制失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Catch ex As Exception
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, writes the selected row's trimmed price text into every cell of its
    ''' group, counting successes and failures per cell. The group is found by reference in
    ''' _lastDetectionGroups, so only rows from the latest detection qualify, and the count in the
    ''' prompt includes the row's own cell. Written cells keep the mark colour and the results are
    ''' not rebuilt, which is why the messages suggest detecting again.
    ''' </summary>
    Private Sub ContextMenu_ApplyToGroup(sender As Object, e As EventArgs)
        Try
            If dataGridView.SelectedRows.Count = 0 Then Return

            Dim row As UnitPriceInconsistencyRow = TryCast(dataGridView.SelectedRows(0).DataBoundItem, UnitPriceInconsistencyRow)
            If row Is Nothing Then Return

            Dim priceToApply As String = If(row.PriceText, "").Trim()
            If String.IsNullOrWhiteSpace(priceToApply) Then
                MessageBox.Show("当前行的单价为空，无法应用。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 查找当前行所在的组
            Dim targetGroup As List(Of UnitPriceInconsistencyRow) = Nothing
            For Each kvp In _lastDetectionGroups
                If kvp.Value.Contains(row) Then
                    targetGroup = kvp.Value
                    Exit For
                End If
            Next

            ' Saved groups always hold at least two rows, since they needed two distinct prices,
            ' so this mainly catches a row that belongs to no saved group.
            If targetGroup Is Nothing OrElse targetGroup.Count <= 1 Then
                MessageBox.Show("未找到同组的其他单元格。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 确认操作
            Dim confirmResult As Integer = MessageBox.Show(
                $"确定要将单价 {priceToApply} 应用到同组的 {targetGroup.Count} 个单元格吗？" & vbCrLf & vbCrLf &
                $"被对比内容：{row.KeyText}",
                "确认应用",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

            ' Any answer other than Yes cancels the operation.
            If confirmResult <> DialogResult.Yes Then Return

            ' 应用到同组的所有单元格
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim successCount As Integer = 0
            Dim failCount As Integer = 0

            For Each groupRow As UnitPriceInconsistencyRow In targetGroup
                Try
                    Dim ws As Excel.Worksheet = Nothing
                    Try
                        ws = GetDetectionWorksheet(groupRow.WorksheetName)
                    Catch
                        ws = Nothing
                    End Try

                    If ws Is Nothing Then
                        failCount += 1
                        Continue For
                    End If

                    Dim cell As Excel.Range = Nothing
                    Try
                        cell = TryCast(ws.Cells(groupRow.Row, groupRow.Column), Excel.Range)
                    Catch
                        cell = Nothing
                    End Try

                    If cell Is Nothing Then
                        failCount += 1
                        Continue For
                    End If

                    Try
                        ' Value2 receives the price text as displayed, not the normalized form, so
                        ' formatting such as trailing zeros follows the chosen row.
                        cell.Value2 = priceToApply
                        successCount += 1
                    Catch
                        failCount += 1
                    End Try
                Catch
                    failCount += 1
                End Try
            Next

            If failCount > 0 Then
                MessageBox.Show($"应用完成：成功 {successCount} 个，失败 {failCount} 个。" & vbCrLf & vbCrLf &
                        "建议再次点击【检测】验证结果。",
                           "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show($"应用完成：已成功应用到 {successCount} 个单元格。" & vbCrLf & vbCrLf &
                  $"建议再次点击【检测】验证结果。",
                    "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            MessageBox.Show($"操作失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Jumps to the same target as a row click, here for the first selected row through the context
    ''' menu.
    ''' </summary>
    Private Sub ContextMenu_JumpToCell(sender As Object, e As EventArgs)
        Try
            If dataGridView.SelectedRows.Count = 0 Then Return

            Dim row As UnitPriceInconsistencyRow = TryCast(dataGridView.SelectedRows(0).DataBoundItem, UnitPriceInconsistencyRow)
            If row Is Nothing Then Return

            JumpToCell(row)
        Catch ex As Exception
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a sheet by name in the last detection's workbook, or in the application's active
    ''' workbook when none was captured. A name that doesn't exist makes the Worksheets indexer
    ''' throw, so every caller wraps this call in Try.
    ''' </summary>
    Private Function GetDetectionWorksheet(name As String) As Excel.Worksheet
        If _lastDetectionWorkbook IsNot Nothing Then
            Return TryCast(_lastDetectionWorkbook.Worksheets(name), Excel.Worksheet)
        End If
        Return TryCast(_excelApp.Worksheets(name), Excel.Worksheet)
    End Function

    ''' <summary>
    ''' Returns the application's selection when it is a cell range, and Nothing when Excel is
    ''' unavailable, the read fails, or something other than cells is selected.
    ''' </summary>
    Private Function GetCurrentSelectionRange() As Excel.Range
        If _excelApp Is Nothing Then
            Return Nothing
        End If

        Dim selObj As Object = Nothing
        Try
            selObj = _excelApp.Selection
        Catch
            selObj = Nothing
        End Try

        Return TryCast(selObj, Excel.Range)
    End Function

    ''' <summary>
    ''' Produces the string used to compare prices. Exact-text mode returns the trimmed text.
    ''' Otherwise a parsable number is rounded half away from zero and formatted with fixed decimals
    ''' in the invariant culture: with 2 decimals, 12.345 becomes "12.35" and 12.3 becomes "12.30";
    ''' with 0 decimals, 2.5 becomes "3". Unparsable text is compared as its trimmed text, and null
    ''' becomes "".
    ''' </summary>
    Private Function NormalizePrice(value As Object, compareAsText As Boolean, decimals As Integer) As String
        If value Is Nothing Then Return ""

        Dim text As String = ""
        Try
            ' For numeric cells Value2 holds a Double, and ToString uses the current culture, so
            ' the text may carry a comma as decimal separator; TryParseDouble handles that case.
            text = value.ToString().Trim()
        Catch
            text = ""
        End Try

        If compareAsText Then
            Return text
        End If

        Dim d As Double
        If TryParseDouble(text, d) Then
            Try
                Dim rounded As Double = Math.Round(d, decimals, MidpointRounding.AwayFromZero)
                Dim fmt As String = If(decimals <= 0, "0", "0." & New String("0"c, decimals))
                Return rounded.ToString(fmt, CultureInfo.InvariantCulture)
            Catch
                ' Reached only if rounding or formatting throws; the unrounded value is then
                ' compared instead.
                Return d.ToString(CultureInfo.InvariantCulture)
            End Try
        End If

        Return text
    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then the current one. In a culture with a comma decimal
    ''' separator, "12,5" fails the invariant parse because NumberStyles.Float allows no group
    ''' separators, then parses as 12.5 under the current culture. value is 0 whenever the function
    ''' returns False.
    ''' </summary>
    Private Function TryParseDouble(text As String, ByRef value As Double) As Boolean
        value = 0
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim s As String = text.Trim()
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return True
        End If

        If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then
            Return True
        End If

        Return False
    End Function

End Class
