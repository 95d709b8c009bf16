' Shows a dialog for merging bill items that share the same values: the user picks pivot columns,
' one or more quantity columns to sum, optional area, category and section columns, and a start
' row. The column lists come from the current Excel selection. SetExcelApp reads the selection
' once. UpdateFromTarget limits it to a working range with GetEffectiveSelectionRange and
' ClampSelectionRange, then rebuilds the lists through RefreshColumnList. When OK is pressed,
' btnOK_Click validates the choices, writes them to the public properties as 1-based offsets
' within the selection, and raises OnConfirm only when every check passes.
Imports Excel = Microsoft.Office.Interop.Excel

Public Class BillPivotWinFormsDialog

    ''' <summary>
    ''' Kept so the dialog can read the selection; nothing in this class subscribes to its events.
    ''' </summary>
    Private _excelApp As Excel.Application ' 保留但不再使用事件
    ''' <summary>
    ''' Holds the A1 address of the last selection that was read, in relative form without dollar
    ''' signs.
    ''' </summary>
    Private _lastSelectionAddress As String = "(无)"
    Private _columnHeaders As New List(Of String)
    ''' <summary>
    ''' Together with _rowCount, caches the shape of the last effective range so UpdateFromTarget
    ''' can tell whether the lists must be rebuilt. RefreshColumnList reads this value, so it must
    ''' be set before that call.
    ''' </summary>
    Private _columnCount As Integer = 0 ' 记录当前列数，用于检测列变化
    Private _rowCount As Integer = 0 ' 记录当前行数，用于检测行变化

    ''' <summary>
    ''' Client-area sizes in pixels that are passed to the shared dialog styling helper; the minimum
    ''' keeps the ten fixed-height layout rows readable.
    ''' </summary>
    Private Const DialogClientWidth As Integer = 540
    Private Const DialogClientHeight As Integer = 430
    Private Const DialogMinimumClientWidth As Integer = 460
    Private Const DialogMinimumClientHeight As Integer = 410

    ''' <summary>
    ''' These are output values filled by btnOK_Click. Column indices are 1-based positions inside
    ''' the selected range, not sheet column numbers, and -1 means the optional column is not used.
    ''' </summary>
    Public Property PivotColumnIndices As New List(Of Integer)
    ''' <summary>
    ''' Holds the first entry of QuantityColumnIndices, for callers that handle only one quantity
    ''' column.
    ''' </summary>
    Public Property QuantityColumnIndex As Integer = -1
    Public Property QuantityColumnIndices As New List(Of Integer)
    Public Property CategoryColumnIndex As Integer = -1
    Public Property AreaColumnIndex As Integer = -1
    Public Property SectionColumnIndex As Integer = -1
    ''' <summary>
    ''' This is the row chosen in nudStartRow. It is at least 1, and after a refresh it defaults to
    ''' 2 when the range has two or more rows.
    ''' </summary>
    Public Property StartRowIndex As Integer = 2

    ''' <summary>
    ''' Raised only after all checks in btnOK_Click pass; the dialog does not close itself, so the
    ''' subscriber decides what happens next.
    ''' </summary>
    Public Event OnConfirm As EventHandler

    ''' <summary>
    ''' Builds every control first so the transparency helper gets a fully populated form.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' 绑定 Excel 并按当前选区填充列表（不挂接选区事件）。
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        ' Reads the selection once at bind time; to see a later selection, call this again or
        ' route Excel_SheetSelectionChange to the form.
        _excelApp = app
        UpdateFromSelection()
    End Sub

    ''' <summary>
    ''' Excel can raise selection events off the UI thread, so BeginInvoke marshals the update onto
    ''' the form's thread before any control is touched.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(ByVal Sh As Object, ByVal Target As Excel.Range)
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub() UpdateFromTarget(Target))
        Else
            UpdateFromTarget(Target)
        End If
    End Sub

    ''' <summary>
    ''' A missing application or a failed COM call both fall back to the "(无)" display.
    ''' </summary>
    Private Sub UpdateFromSelection()
        If _excelApp Is Nothing Then
            UpdateFromTarget(Nothing)
            Return
        End If

        Try
            ' TryCast gives Nothing when the selection is not a cell range, for example a shape,
            ' so that case shows "(无)" as well.
            Dim rng As Excel.Range = TryCast(_excelApp.Selection, Excel.Range)
            UpdateFromTarget(rng)
        Catch
            UpdateFromTarget(Nothing)
        End Try
    End Sub
    Private Sub UpdateFromTarget(rng As Excel.Range)
        ' Returns early while the form is not yet built.
        If lblRangeDisplay Is Nothing Then Return

        If rng Is Nothing Then
            lblRangeDisplay.Text = "当前选区: (无)"
            Return
        End If

        Try
            ' 保存当前选区地址
            _lastSelectionAddress = rng.Address(False, False, Excel.XlReferenceStyle.xlA1)
            lblRangeDisplay.Text = "当前选区: " & _lastSelectionAddress

            ' The raw selection can be whole rows or columns, so it is reduced to a bounded range
            ' before its size is used.
            Dim effectiveRange As Excel.Range = GetEffectiveSelectionRange(rng)

            If effectiveRange Is Nothing Then
                _columnCount = 0
                _rowCount = 0
                RefreshColumnList(Nothing)
                Return
            End If

            ' 检查列数和行数是否真正变化
            Dim currentColumnCount = effectiveRange.Columns.Count
            Dim currentRowCount = effectiveRange.Rows.Count

            ' The lists are rebuilt only when the row or column count changes, so ticks the user
            ' has made survive reselecting a range of the same shape. When the shape is unchanged,
            ' only the start-row bounds are refreshed.
            If currentColumnCount <> _columnCount OrElse currentRowCount <> _rowCount Then
                _columnCount = currentColumnCount
                _rowCount = currentRowCount

                ' 只在列数或行数真正变化时才更新UI
                RefreshColumnList(effectiveRange)
            Else
                ' 列数和行数未变化时，只更新行号控制器的范围，不更新列表
                UpdateStartRowControl(currentRowCount)
            End If

        Catch
            ' The display line is the only thing updated on failure; the lists keep their previous
            ' contents.
            lblRangeDisplay.Text = "当前选区: (无法读取)"
        End Try
    End Sub

    ''' <summary>
    ''' Picks the range whose columns will be listed. A selection of 1 to 64 columns is used
    ''' directly. A wider one, such as whole rows, is cut down to its overlap with the sheet's
    ''' UsedRange. For example, selecting rows 1:10 on a sheet that uses A1:H200 gives A1:H10, which
    ''' has 8 columns and 10 rows. Every path ends in ClampSelectionRange, so the result is never
    ''' larger than 1000 rows by 64 columns.
    ''' </summary>
    Private Function GetEffectiveSelectionRange(rng As Excel.Range) As Excel.Range
        If rng Is Nothing Then Return Nothing

        Try
            Dim ws As Excel.Worksheet = rng.Worksheet
            If ws Is Nothing Then Return ClampSelectionRange(rng)

            Dim columnCount As Integer = 0
            Try
                columnCount = rng.Columns.Count
            Catch
                columnCount = 0
            End Try

            ' This cap keeps the checklists and combo boxes from being filled with thousands of
            ' column entries.
            Const MAX_SELECTION_COLUMNS As Integer = 64
            If columnCount > 0 AndAlso columnCount <= MAX_SELECTION_COLUMNS Then
                Return ClampSelectionRange(rng, MAX_SELECTION_COLUMNS)
            End If

            Dim usedRange As Excel.Range = Nothing
            Try
                ' Each COM read is wrapped on its own, so one failing property falls back to
                ' clamping the raw selection instead of aborting.
                usedRange = ws.UsedRange
            Catch
                usedRange = Nothing
            End Try

            If usedRange Is Nothing Then Return ClampSelectionRange(rng)

            Dim rowCount As Integer = 0
            Dim maxColumns As Integer = 0
            Try
                rowCount = usedRange.Rows.Count
            Catch
                rowCount = 0
            End Try

            Try
                maxColumns = usedRange.Columns.Count
            Catch
                maxColumns = 0
            End Try

            If rowCount <= 0 OrElse maxColumns <= 0 Then
                Return ClampSelectionRange(rng)
            End If

            Dim app As Excel.Application = Nothing
            Try
                app = ws.Application
            Catch
                app = Nothing
            End Try

            If app IsNot Nothing Then
                Dim clampedSelection As Excel.Range = Nothing
                Try
                    ' Excel's Intersect returns Nothing when the ranges do not overlap; in that
                    ' case the code falls through to the column limit taken from UsedRange.
                    clampedSelection = app.Intersect(rng, usedRange)
                Catch
                    clampedSelection = Nothing
                End Try

                If clampedSelection IsNot Nothing Then Return ClampSelectionRange(clampedSelection, MAX_SELECTION_COLUMNS)
            End If

            ' With no overlap, the width is capped at the used width, but the range still starts
            ' at the selection's first cell.
            Return ClampSelectionRange(rng, Math.Min(maxColumns, MAX_SELECTION_COLUMNS))
        Catch
            Return ClampSelectionRange(rng)
        End Try
    End Function

    ''' <summary>
    ''' Keeps the top-left cell and resizes from there to at most 1000 rows and maxColumns columns,
    ''' with both values at least 1. For example, a 5000×3 range becomes 1000×3. A maxColumns of 0
    ''' or less is treated as 1. If the resize fails, the range is returned unchanged.
    ''' </summary>
    Private Function ClampSelectionRange(rng As Excel.Range, Optional maxColumns As Integer = 64) As Excel.Range
        If rng Is Nothing Then Return Nothing

        Try
            Const MAX_SELECTION_ROWS As Integer = 1000
            ' The outer Math.Max means an empty count still gives a valid 1-row Resize argument.
            Dim rowCap As Integer = Math.Max(1, Math.Min(rng.Rows.Count, MAX_SELECTION_ROWS))
            Dim columnCap As Integer = Math.Max(1, Math.Min(rng.Columns.Count, Math.Max(1, maxColumns)))
            Dim firstCell As Excel.Range = TryCast(rng.Cells(1, 1), Excel.Range)

            If firstCell Is Nothing Then Return rng

            Return firstCell.Resize(rowCap, columnCap)
        Catch
            Return rng
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the pivot and quantity checklists and the three optional-column combo boxes from
    ''' the effective range. Each combo box gets a placeholder at index 0, so a SelectedIndex of n
    ''' means the nth column of the range. For example, with range C1:F20 the items are "C列" to
    ''' "F列", and choosing "D列" gives index 2.
    ''' </summary>
    Private Sub RefreshColumnList(rng As Excel.Range)

        If clbPivotColumns Is Nothing OrElse clbQuantityColumns Is Nothing Then
            Return
        End If

        ' Everything is cleared before the early return, so an empty or unreadable range leaves
        ' only the placeholders.
        _columnHeaders.Clear()
        clbPivotColumns.Items.Clear()
        clbQuantityColumns.Items.Clear()
        ' The combo boxes are checked for Nothing on their own because only the two checklists are
        ' required by the guard above.
        If cboCategoryColumn IsNot Nothing Then
            cboCategoryColumn.Items.Clear()
            cboCategoryColumn.Items.Add("(不使用分类列)")
            cboCategoryColumn.SelectedIndex = 0
        End If
        If cboAreaColumn IsNot Nothing Then
            cboAreaColumn.Items.Clear()
            cboAreaColumn.Items.Add("(不使用标段/区域列)")
            cboAreaColumn.SelectedIndex = 0
        End If
        If cboSectionColumn IsNot Nothing Then
            cboSectionColumn.Items.Clear()
            cboSectionColumn.Items.Add("(不使用分部列)")
            cboSectionColumn.SelectedIndex = 0
        End If

        ' The loop uses the cached _columnCount rather than rng.Columns.Count, which is why
        ' callers update the cache first.
        If rng Is Nothing OrElse _columnCount <= 0 Then
            UpdateStartRowControl(1)
            Return
        End If

        ' If the first column cannot be read, labels start at column A; the stored indices are
        ' unaffected because they are offsets within the range.
        Dim currentStartCol As Integer = 1
        Try
            currentStartCol = rng.Column
        Catch
        End Try

        Try
            ' Any exception stops the loop but keeps the items already added, then default
            ' selection and row bounds are still applied.
            For i As Integer = 1 To _columnCount
                Dim cellValue As Object = Nothing
                Try
                    cellValue = rng.Cells(1, i).Value2
                Catch
                End Try

                If cellValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellValue.ToString()) Then
                    Dim value As String = cellValue.ToString().Trim()
                End If

                ' 修改列标题格式：使用字母标识列（A列, B列, C列等）
                Dim colIndex As Integer = currentStartCol + i - 1
                ' Labels use sheet column letters while the indices stay relative to the range, so
                ' the same label text is used to map back in GetSelectedQuantityColumnIndices.
                ' Letters are unique per column, so IndexOf finds the right item.
                Dim colLetter As String = ColumnNumberToLetter(colIndex)

                Dim displayText As String = colLetter & "列"
                _columnHeaders.Add(displayText)
                clbPivotColumns.Items.Add(displayText, False)
                clbQuantityColumns.Items.Add(displayText, False)
                If cboCategoryColumn IsNot Nothing Then
                    cboCategoryColumn.Items.Add(displayText)
                End If
                If cboAreaColumn IsNot Nothing Then
                    cboAreaColumn.Items.Add(displayText)
                End If
                If cboSectionColumn IsNot Nothing Then
                    cboSectionColumn.Items.Add(displayText)
                End If
            Next
        Catch
        End Try
        ' After a rebuild with no ticks, the first column is ticked as the quantity column.
        EnsureDefaultQuantitySelection()

        ' A refresh to a range with at least two rows moves a start row of 1 up to 2.
        UpdateStartRowControl(_rowCount)

    End Sub
    ''' <summary>
    ''' Limits the start-row picker to 1..rowCount and keeps the user's value where it fits. For
    ''' example, with rowCount 0 the bounds are 1..1 and the value is 1. With rowCount 50 and a
    ''' current value of 80, the value becomes 50. With rowCount 50 and a current value of 1, it
    ''' becomes 2.
    ''' </summary>
    Private Sub UpdateStartRowControl(rowCount As Integer)
        If nudStartRow Is Nothing Then Return

        ' A row count of 0 or less is raised to 1, so Maximum never falls below Minimum.
        Dim safeRow = Math.Max(1, rowCount)
        Dim currentValue = Convert.ToInt32(Math.Max(1, nudStartRow.Value))

        ' The current value is read before the bounds change, and Value is written last, so the
        ' control's own clamping on a lower Maximum does not decide the result.
        nudStartRow.Minimum = 1
        nudStartRow.Maximum = safeRow
        If currentValue > safeRow Then currentValue = safeRow
        If currentValue = 1 AndAlso safeRow >= 2 Then currentValue = 2
        nudStartRow.Value = currentValue
    End Sub

    ''' <summary>
    ''' Builds the layout: a single-column TableLayoutPanel with ten fixed-height rows for the
    ''' selection banner, the two checklists with their captions, the start row, the area, category
    ''' and section pickers, and the button bar.
    ''' </summary>
    Private Sub InitializeUI()
        Dim accentColor = Color.FromArgb(33, 115, 70)
        Dim secondaryText = Color.FromArgb(96, 96, 96)
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "清单同类项合并",
            New Size(DialogClientWidth, DialogClientHeight),
            New Size(DialogMinimumClientWidth, DialogMinimumClientHeight),
            New Size(),
            True,
            True)
        MinimizeBox = True

        Dim pad As Integer = 16
        ' Computed after the base style has set ClientSize; combo box widths are derived from it
        ' so each fills the space to the right of its label.
        Dim contentWidth = ClientSize.Width - pad * 2
        ' AutoScroll lets the fixed row heights stay usable when the form is shrunk toward its
        ' minimum size.
        Dim root = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .ColumnCount = 1,
            .RowCount = 10,
            .Padding = New Padding(12, 10, 12, 12)
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Controls.Add(root)

        Dim rangePanel = New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(248, 248, 248),
            .Margin = New Padding(0, 0, 0, 6)
        }
        WinFormsDialogHelper.AddFeatureBorder(rangePanel, accentColor)
        lblRangeDisplay = New Label With {
            .Text = "当前选区: (无)",
            .Dock = DockStyle.Fill,
            .ForeColor = accentColor,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold),
            .Padding = New Padding(10, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        rangePanel.Controls.Add(lblRangeDisplay)
        root.Controls.Add(rangePanel, 0, 0)

        ' === 3. 透视列选择 ===
        lblPivotColumns = New Label With {
            .Text = "选择透视列（内容相同的行将合并）:",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .TextAlign = ContentAlignment.BottomLeft,
            .Margin = New Padding(0, 0, 0, 2)
        }
        root.Controls.Add(lblPivotColumns, 0, 1)

        Dim pivotColumnsPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4),
            .Padding = New Padding(6),
            .BackColor = Color.White
        }
        WinFormsDialogHelper.AddFeatureBorder(pivotColumnsPanel, accentColor)
        clbPivotColumns = New CheckedListBox With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.White,
            .MultiColumn = True,
            .HorizontalScrollbar = True,
            .IntegralHeight = False,
            .ColumnWidth = 58
        }
        clbPivotColumns.ItemHeight = 14
        pivotColumnsPanel.Controls.Add(clbPivotColumns)

        root.Controls.Add(pivotColumnsPanel, 0, 2)

        lblQuantityColumn = New Label With {
            .Text = "选择工程量求和列（可多选）:",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .TextAlign = ContentAlignment.BottomLeft,
            .Margin = New Padding(0, 0, 0, 2)
        }
        root.Controls.Add(lblQuantityColumn, 0, 3)

        Dim quantityColumnsPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4),
            .Padding = New Padding(6),
            .BackColor = Color.White
        }
        WinFormsDialogHelper.AddFeatureBorder(quantityColumnsPanel, accentColor)
        clbQuantityColumns = New CheckedListBox With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.White,
            .MultiColumn = True,
            .HorizontalScrollbar = True,
            .IntegralHeight = False,
            .ColumnWidth = 58
        }
        clbQuantityColumns.ItemHeight = 14
        quantityColumnsPanel.Controls.Add(clbQuantityColumns)
        root.Controls.Add(quantityColumnsPanel, 0, 4)

        Dim startRowPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4)
        }
        lblStartRow = New Label With {
            .Text = "从第几行开始处理:",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        lblStartRow.Location = New Point(0, 6)
        ' The label width is measured so the next control sits just past the caption text in any
        ' font; the area, category and section rows repeat this pattern.
        Dim startRowLabelWidth = TextRenderer.MeasureText(lblStartRow.Text, Font).Width + 4
        nudStartRow = New NumericUpDown With {
            .Minimum = 1,
            .Maximum = 99999,
            .Value = 2,
            .Width = 90,
            .TextAlign = HorizontalAlignment.Center
        }
        nudStartRow.Location = New Point(startRowLabelWidth + 4, 3)
        startRowPanel.Controls.AddRange(New Control() {lblStartRow, nudStartRow})
        root.Controls.Add(startRowPanel, 0, 5)

        Dim sectionColumnPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4)
        }
        '标段/区域列选择
        lblAreaColumn = New Label With {
            .Text = "标段/区域列（可选，作为单位工程父项）:",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        lblAreaColumn.Location = New Point(0, 6)
        Dim areaLabelWidth = TextRenderer.MeasureText(lblAreaColumn.Text, Font).Width + 4
        cboAreaColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        ' The width is the content width minus the label and a 4-pixel gap. If the label is very
        ' long, this can become small.
        cboAreaColumn.Width = contentWidth - areaLabelWidth - 4
        cboAreaColumn.Location = New Point(areaLabelWidth + 4, 3)
        cboAreaColumn.Items.Add("(不使用标段/区域列)")
        cboAreaColumn.SelectedIndex = 0
        sectionColumnPanel.Controls.AddRange(New Control() {lblAreaColumn, cboAreaColumn})
        root.Controls.Add(sectionColumnPanel, 0, 6)

        Dim categoryColumnPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4)
        }
        lblCategoryColumn = New Label With {
            .Text = "单位工程列（可选，按此列分列求和）:",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        lblCategoryColumn.Location = New Point(0, 6)
        Dim categoryLabelWidth = TextRenderer.MeasureText(lblCategoryColumn.Text, Font).Width + 4
        cboCategoryColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        cboCategoryColumn.Width = contentWidth - categoryLabelWidth - 4
        cboCategoryColumn.Location = New Point(categoryLabelWidth + 4, 3)
        cboCategoryColumn.Items.Add("(不使用分类列)")
        cboCategoryColumn.SelectedIndex = 0
        categoryColumnPanel.Controls.AddRange(New Control() {lblCategoryColumn, cboCategoryColumn})
        root.Controls.Add(categoryColumnPanel, 0, 7)

        Dim sectionAreaPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 4)
        }
        lblSectionColumn = New Label With {
            .Text = "选择分部列（可选）:",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        lblSectionColumn.Location = New Point(0, 6)
        Dim sectionLabelWidth = TextRenderer.MeasureText(lblSectionColumn.Text, Font).Width + 4
        cboSectionColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        cboSectionColumn.Width = contentWidth - sectionLabelWidth - 4
        cboSectionColumn.Location = New Point(sectionLabelWidth + 4, 3)
        cboSectionColumn.Items.Add("(不使用分部列)")
        cboSectionColumn.SelectedIndex = 0
        sectionAreaPanel.Controls.AddRange(New Control() {lblSectionColumn, cboSectionColumn})
        root.Controls.Add(sectionAreaPanel, 0, 8)

        Dim bottomPanel = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Margin = New Padding(0, 8, 0, 4),
            .Padding = Padding.Empty
        }
        ' Only the OK button is created, and AcceptButton below makes Enter confirm as well.
        btnOK = WinFormsDialogHelper.CreateFeatureButton("确认执行", True)
        btnOK.Size = New Size(90, 28)
        btnOK.Margin = New Padding(8, 5, 0, 0)
        AddHandler btnOK.Click, AddressOf btnOK_Click
        bottomPanel.Controls.Add(btnOK)
        root.Controls.Add(bottomPanel, 0, 9)

        AcceptButton = btnOK
    End Sub

    ''' <summary>
    ''' Checks run in this order: at least one pivot column, at least one quantity column, no
    ''' overlap between quantity and pivot columns, then category, area and section columns are each
    ''' checked against the quantity columns, then the start row. The first failure shows a warning
    ''' and returns, and in that case OnConfirm is not raised.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        PivotColumnIndices.Clear()
        For i As Integer = 0 To clbPivotColumns.Items.Count - 1
            If clbPivotColumns.GetItemChecked(i) Then
                ' Checklist position i matches the range's column i+1, because items are added in
                ' column order.
                PivotColumnIndices.Add(i + 1) ' 添加1-based索引
            End If
        Next

        If PivotColumnIndices.Count = 0 Then
            MessageBox.Show("请至少选择一个透视列。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Replaces the whole list instead of adding to it, so an earlier attempt leaves nothing
        ' behind.
        QuantityColumnIndices = GetSelectedQuantityColumnIndices()
        If QuantityColumnIndices.Count = 0 Then
            MessageBox.Show("请至少选择一个工程量求和列。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        QuantityColumnIndex = QuantityColumnIndices(0)

        ' A column cannot be both grouped and summed; for example, ticking "A列" in both lists
        ' stops here.
        For Each qty In QuantityColumnIndices
            If PivotColumnIndices.Contains(qty) Then
                MessageBox.Show("工程量求和列不能同时作为透视列。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Next

        ' The placeholder sits at index 0, so any index above 0 is the 1-based column offset
        ' itself.
        If cboCategoryColumn.SelectedIndex > 0 Then
            CategoryColumnIndex = cboCategoryColumn.SelectedIndex
        Else
            CategoryColumnIndex = -1
        End If

        ' These optional columns are compared only with the quantity columns; matching a pivot
        ' column is allowed.
        If CategoryColumnIndex > 0 AndAlso QuantityColumnIndices.Contains(CategoryColumnIndex) Then
            MessageBox.Show("分类列不能与工程量求和列相同。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        AreaColumnIndex = -1
        If cboAreaColumn IsNot Nothing AndAlso cboAreaColumn.SelectedIndex > 0 Then
            AreaColumnIndex = cboAreaColumn.SelectedIndex
        End If
        If AreaColumnIndex > 0 AndAlso QuantityColumnIndices.Contains(AreaColumnIndex) Then
            MessageBox.Show("标段/区域列不能与工程量求和列相同。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        SectionColumnIndex = -1
        If cboSectionColumn IsNot Nothing AndAlso cboSectionColumn.SelectedIndex > 0 Then
            SectionColumnIndex = cboSectionColumn.SelectedIndex
        End If
        If SectionColumnIndex > 0 AndAlso QuantityColumnIndices.Contains(SectionColumnIndex) Then
            MessageBox.Show("分部工程列不能与工程量求和列相同。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Defaults to 1 if the picker is missing, and otherwise takes the picker's value.
        StartRowIndex = 1
        If nudStartRow IsNot Nothing Then
            StartRowIndex = Convert.ToInt32(nudStartRow.Value)
        End If

        If StartRowIndex < 1 Then
            MessageBox.Show("起始行必须大于等于 1。", "清单同类项合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Raised only after every selection is stored in the public properties, so handlers can
        ' read them at once.
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Builds a grid with one combo-box column for choosing quantity columns row by row. The
    ''' DataError handler suppresses the exception a combo cell raises when its value is not in the
    ''' column's Items.
    ''' </summary>
    Private Function CreateQuantityColumnGrid() As DataGridView
        Dim dgv As New DataGridView()
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(dgv)
        dgv.Dock = DockStyle.Fill
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.RowHeadersVisible = False
        dgv.AutoGenerateColumns = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = True
        dgv.RowTemplate.Height = 24
        dgv.ColumnHeadersHeight = 26
        dgv.ScrollBars = ScrollBars.Vertical
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        Dim comboColumn As New DataGridViewComboBoxColumn With {
            .Name = "QuantityColumn",
            .HeaderText = "工程量求和列",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .FlatStyle = FlatStyle.Flat
        }
        comboColumn.SortMode = DataGridViewColumnSortMode.NotSortable
        dgv.Columns.Add(comboColumn)
        ' Setting ThrowException to False stops the grid's default error dialog from appearing.
        AddHandler dgv.DataError, Sub(sender As Object, e As DataGridViewDataErrorEventArgs)
                                      e.ThrowException = False
                                  End Sub
        Return dgv
    End Function

    Private Function GetQuantityGridComboColumn() As DataGridViewComboBoxColumn
        If dgvQuantityColumns Is Nothing OrElse Not dgvQuantityColumns.Columns.Contains("QuantityColumn") Then Return Nothing
        Return TryCast(dgvQuantityColumns.Columns("QuantityColumn"), DataGridViewComboBoxColumn)
    End Function

    ''' <summary>
    ''' Guarantees at least one row. A lone row with no value gets the first combo item, if the
    ''' column has any items.
    ''' </summary>
    Private Sub EnsureDefaultQuantityRow()
        If dgvQuantityColumns Is Nothing Then Return

        If dgvQuantityColumns.Rows.Count = 0 Then
            AddQuantityRow()
            Return
        End If

        ' Only a single empty row is filled; with several rows, empty cells are left as they are.
        If dgvQuantityColumns.Rows.Count = 1 AndAlso dgvQuantityColumns.Rows(0).Cells(0).Value Is Nothing Then
            Dim comboColumn = GetQuantityGridComboColumn()
            If comboColumn IsNot Nothing AndAlso comboColumn.Items.Count > 0 Then
                dgvQuantityColumns.Rows(0).Cells(0).Value = comboColumn.Items(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new row is pre-filled with the first combo item, then selected, made current and
    ''' scrolled into view.
    ''' </summary>
    Private Sub AddQuantityRow()
        If dgvQuantityColumns Is Nothing Then Return

        Dim newIndex = dgvQuantityColumns.Rows.Add()
        Dim comboColumn = GetQuantityGridComboColumn()
        If comboColumn IsNot Nothing AndAlso comboColumn.Items.Count > 0 Then
            dgvQuantityColumns.Rows(newIndex).Cells(0).Value = comboColumn.Items(0)
        End If

        ' Errors from selection and scrolling are ignored, so the row stays added either way.
        Try
            dgvQuantityColumns.ClearSelection()
            dgvQuantityColumns.Rows(newIndex).Selected = True
            dgvQuantityColumns.CurrentCell = dgvQuantityColumns.Rows(newIndex).Cells(0)
            dgvQuantityColumns.FirstDisplayedScrollingRowIndex = newIndex
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Selected rows are copied into a list first, because removing them while enumerating
    ''' SelectedRows would change that collection. The uncommitted new-row placeholder is skipped.
    ''' </summary>
    Private Sub RemoveSelectedQuantityRows()
        If dgvQuantityColumns Is Nothing Then Return

        ' After the removal, the checklist default is re-applied.
        Dim selectedRows As New List(Of DataGridViewRow)
        For Each row As DataGridViewRow In dgvQuantityColumns.SelectedRows
            If Not row.IsNewRow Then
                selectedRows.Add(row)
            End If
        Next

        For Each row In selectedRows
            dgvQuantityColumns.Rows.Remove(row)
        Next

        EnsureDefaultQuantitySelection()
    End Sub

    ''' <summary>
    ''' Ticks the first column when nothing is ticked; an empty list is left alone.
    ''' </summary>
    Private Sub EnsureDefaultQuantitySelection()
        If clbQuantityColumns Is Nothing Then Return
        If clbQuantityColumns.Items.Count = 0 Then Return
        If clbQuantityColumns.CheckedIndices.Count <= 0 Then
            clbQuantityColumns.SetItemChecked(0, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps ticked labels back to 1-based positions through _columnHeaders. CheckedItems follows
    ''' list order, so the indices come out ascending. The HashSet ensures no index appears twice.
    ''' </summary>
    Private Function GetSelectedQuantityColumnIndices() As List(Of Integer)
        Dim indices As New List(Of Integer)
        Dim added As New HashSet(Of Integer)

        If clbQuantityColumns Is Nothing Then Return indices

        For Each item In clbQuantityColumns.CheckedItems
            ' If() turns a null item into an empty string; that matches no header, so it is
            ' dropped.
            Dim colStr = If(item, "").ToString()
            Dim idx = _columnHeaders.IndexOf(colStr)
            If idx >= 0 Then
                Dim value = idx + 1
                If Not added.Contains(value) Then
                    added.Add(value)
                    indices.Add(value)
                End If
            End If
        Next

        Return indices
    End Function

    ''' <summary>
    ''' Converts a 1-based column number to bijective base-26 letters. For example, 28 gives (27 mod
    ''' 26 = 1) → "B", then 27 \ 26 = 1, and (0 mod 26 = 0) → "A", so the result is "AB". Zero or
    ''' negative input gives an empty string.
    ''' </summary>
    Private Shared Function ColumnNumberToLetter(col As Integer) As String
        Dim result As String = ""
        While col > 0
            col -= 1
            ' The decrement before the modulo maps 1..26 onto A..Z, since the letter system has no
            ' zero digit.
            result = Chr(65 + (col Mod 26)) & result
            col = col \ 26
        End While
        Return result
    End Function

End Class
