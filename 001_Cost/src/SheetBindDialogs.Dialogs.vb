' Shows a 1-based table of sheet values in a grid, gives each non-empty row a hierarchy level
' ("标段/区域", "单位工程", "分部工程", "子分部工程" or "分项工程"), and lets the user correct levels, edit cells,
' insert or delete rows, and rename or reorder columns. The constructor builds everything in a
' fixed order: controls, the list of displayed source columns, the display-target choices, the
' grid columns, then the rows. Grid column 0 is the sequence number, column 1 the level combo, and
' column i+2 shows source column _displayCols(i).Key. On confirm, the hierarchy order is checked
' and the grid is written back into a new value array. The caller then reads Values, RowCount,
' SourceRows, RowTypes and OutputColumns.
Partial Public Class BillPivotPreviewDialog
    Inherits Form

    ' ========== 输入数据 ==========
    Private _values(,) As Object        ' 数组要被 RebuildValuesFromGrid 替换，所以不能 ReadOnly
    ''' <summary>
    ''' Number of data rows in _values, addressed 1.._rowCount; set to the grid row count when the
    ''' grid is written back.
    ''' </summary>
    Private _rowCount As Integer
    ''' <summary>
    ''' Highest source column index; every column lookup treats 1.._colCount as the valid range.
    ''' </summary>
    Private ReadOnly _colCount As Integer
    ''' <summary>
    ''' Role columns below use values &lt;= 0 to mean the role is absent; every check tests &gt; 0
    ''' before comparing.
    ''' </summary>
    Private ReadOnly _pivotCols As List(Of Integer)
    ''' <summary>
    ''' First entry of _quantityCols, left at 0 when that list is empty.
    ''' </summary>
    Private ReadOnly _quantityCol As Integer
    Private ReadOnly _quantityCols As List(Of Integer)
    Private ReadOnly _categoryCol As Integer
    Private ReadOnly _areaCol As Integer
    Private ReadOnly _sectionCol As Integer
    ''' <summary>
    ''' Indexed directly by source column index, so entry 0 is only read if a caller asks for column
    ''' 0.
    ''' </summary>
    Private ReadOnly _colHeaders() As String

    ''' <summary>
    ''' Ordered source column index and header text; its position i is grid column i+2 in every loop
    ''' over cells.
    ''' </summary>
    Private _displayCols As New List(Of KeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Grid column index of the header last right-clicked (&gt;= 2), or -1 when the click was on a
    ''' body cell; read by the rename menu item.
    ''' </summary>
    Private _headerContextColumnIndex As Integer = -1
    ''' <summary>
    ''' Set while RestoreLockedColumnOrder assigns DisplayIndex, because those assignments raise
    ''' ColumnDisplayIndexChanged again.
    ''' </summary>
    Private _isRestoringColumnOrder As Boolean = False
    ''' <summary>
    ''' Display target column whose cells currently hold the section text on 分部 and 子分部 rows.
    ''' </summary>
    Private _lastHierarchyDisplayTargetColumn As Integer = -1


    ''' <summary>
    ''' One entry of OutputColumns: the source column, its possibly renamed header and its 1-based
    ''' position in the user's column order.
    ''' </summary>
    Public Class PreviewOutputColumn
        Public Property SourceColumnIndex As Integer
        Public Property HeaderText As String
        Public Property DisplayIndex As Integer
    End Class

    ''' <summary>
    ''' Drop-down item; ToString returns Text so the ComboBox shows the label while
    ''' SourceColumnIndex carries the column (-1 for the placeholder).
    ''' </summary>
    Private Class DisplayTargetOption
        Public Property SourceColumnIndex As Integer
        Public Property Text As String

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ' ========== 输出数据 ==========
    Public Property Confirmed As Boolean = False
    ''' <summary>
    ''' Before confirm this is the array given to the constructor; after confirm it is the rebuilt
    ''' array in grid order, still 1-based in both dimensions.
    ''' </summary>
    Public ReadOnly Property Values As Object(,)
        Get
            Return _values
        End Get
    End Property
    Public ReadOnly Property RowCount As Integer
        Get
            Return _rowCount
        End Get
    End Property

    ''' <summary>
    ''' Filled only by RebuildValuesFromGrid: entry k is the original source row of output row k, or
    ''' 0 for a row inserted in the grid; Nothing before confirm.
    ''' </summary>
    Private _sourceRows() As Integer

    Public ReadOnly Property SourceRows() As Integer()
        Get
            Return _sourceRows
        End Get
    End Property

    ''' <summary>
    ''' Keys are row Tags: original source rows before confirm (inserted rows carry 0), output
    ''' positions after confirm because the rebuild renumbers Tags; a blank level counts as "分项工程".
    ''' </summary>
    Public ReadOnly Property RowTypes As Dictionary(Of Integer, String)
        Get
            ' Commits a combo edit still in progress so the reported level matches what is on
            ' screen.
            _grid.EndEdit()
            Dim result As New Dictionary(Of Integer, String)
            For Each row As DataGridViewRow In _grid.Rows
                If row.Tag IsNot Nothing Then
                    Dim srcRow As Integer = CInt(row.Tag)
                    Dim rowType As String = If(row.Cells(1).Value IsNot Nothing, row.Cells(1).Value.ToString(), "分项工程")
                    result(srcRow) = rowType
                End If
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Lists dynamic columns in the order the user sees them, skipping the sequence and level
    ''' columns.
    ''' </summary>
    Public ReadOnly Property OutputColumns As List(Of PreviewOutputColumn)
        Get
            _grid.EndEdit()
            Dim visibleColumns As New List(Of DataGridViewColumn)()
            For Each column As DataGridViewColumn In _grid.Columns
                visibleColumns.Add(column)
            Next

            ' Grid Columns come in creation order; sorting by DisplayIndex gives the dragged,
            ' on-screen order.
            visibleColumns.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))

            Dim result As New List(Of PreviewOutputColumn)()
            Dim nextDisplayIndex As Integer = 0
            For Each column As DataGridViewColumn In visibleColumns
                ' Only dynamic columns are named "Col_"; "ColSeq" and "ColType" fail this test.
                If column.Name.StartsWith("Col_", StringComparison.OrdinalIgnoreCase) Then
                    Dim sourceColumnIndex As Integer = 0
                    ' Tag holds the source index set in BuildGridColumns; the name suffix is a
                    ' fallback, and a column yielding 0 is dropped.
                    If column.Tag IsNot Nothing Then
                        sourceColumnIndex = CInt(column.Tag)
                    ElseIf column.Name.Length > 4 Then
                        Integer.TryParse(column.Name.Substring(4), sourceColumnIndex)
                    End If

                    If sourceColumnIndex > 0 Then
                        ' Positions are renumbered from 1 over kept columns only, e.g. on-screen
                        ' order ColSeq, Col_2, ColType, Col_5 gives Col_2 → 1 and Col_5 → 2.
                        nextDisplayIndex += 1
                        result.Add(New PreviewOutputColumn() With {
                            .SourceColumnIndex = sourceColumnIndex,
                            .HeaderText = If(column.HeaderText, ""),
                            .DisplayIndex = nextDisplayIndex
                        })
                    End If
                End If
            Next

            Return result
        End Get
    End Property

    ''' <summary>
    ''' The drop-down choice, or the automatic pick when the drop-down holds only the placeholder.
    ''' </summary>
    Public ReadOnly Property HierarchyDisplayTargetColumn As Integer
        Get
            Return ResolveHierarchyDisplayTargetColumn()
        End Get
    End Property

    Public Sub New(values(,) As Object, rowCount As Integer, colCount As Integer,
                   pivotCols As List(Of Integer), quantityCol As Integer,
                   categoryCol As Integer, sectionCol As Integer,
                   colHeaders() As String, Optional areaCol As Integer = -1)
        ' The single quantity column is wrapped in a list even when it is <= 0; TryAddCol later
        ' drops such an index.
        Me.New(values, rowCount, colCount, pivotCols, New List(Of Integer) From {quantityCol}, categoryCol, sectionCol, colHeaders, areaCol)
    End Sub

    Public Sub New(values(,) As Object, rowCount As Integer, colCount As Integer,
                   pivotCols As List(Of Integer), quantityCols As List(Of Integer),
                   categoryCol As Integer, sectionCol As Integer,
                   colHeaders() As String, Optional areaCol As Integer = -1)
        ' The array reference is kept and read by LoadRows; it is replaced only when the user
        ' confirms.
        _values = values
        _rowCount = rowCount
        _colCount = colCount
        ' Null lists become empty lists, so later code can call Contains on them.
        _pivotCols = If(pivotCols, New List(Of Integer)())
        _quantityCols = If(quantityCols, New List(Of Integer)())
        If _quantityCols.Count > 0 Then _quantityCol = _quantityCols(0)
        _categoryCol = categoryCol
        _areaCol = areaCol
        _sectionCol = sectionCol
        _colHeaders = colHeaders

        ' Order matters: the drop-down needs _displayCols, and LoadRows needs a selected display
        ' target because GetPreviewCellValue asks for it per cell.
        InitializeUI()
        BuildDisplayCols()
        PopulateHierarchyDisplayTargetOptions()
        BuildGridColumns()
        LoadRows()
        ' The target is recorded after the rows are filled, so the first drop-down change knows
        ' which column currently holds section text.
        _lastHierarchyDisplayTargetColumn = ResolveHierarchyDisplayTargetColumn()
        ' Attached last, so the SelectedIndex set during PopulateHierarchyDisplayTargetOptions
        ' does not run the cell-swapping handler.
        AddHandler _cboHierarchyDisplayTarget.SelectedIndexChanged, AddressOf CboHierarchyDisplayTarget_SelectedIndexChanged
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

#Region "UI 初始化"

    ''' <summary>
    ''' Lays out the note, the display-target selector, the grid and the two buttons top to bottom,
    ''' advancing curY after each row of controls.
    ''' </summary>
    Private Sub InitializeUI()
        Dim primaryColor As Color = Color.FromArgb(33, 115, 70)


        Dim outerMargin = 12
        Dim formW = 920    ' 工程名称类列较多，需要更宽

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "预览确认 - 清单同类项合并（层级模式）",
            New Size(formW, 560), New Size(640, 420), Nothing, True, True)
        Me.MinimizeBox = True
        Dim curY = outerMargin

        ' ---------- 说明 ----------
        Dim lblNote As New Label() With {
            .Text = "请确认每行类型：标段/区域、单位工程、分部工程、子分部工程、分项工程。",
            .Location = New Point(outerMargin, curY),
            .Size = New Size(formW - outerMargin * 2, 34),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Font = New Font("Microsoft YaHei UI", 8.5)
        }
        Me.Controls.Add(lblNote)
        curY += 38

        ' ---------- 层级显示列目标选择 ----------
        _lblHierarchyDisplayTarget = New Label() With {
            .Text = "分部/子分部名称显示列:",
            .Location = New Point(outerMargin, curY + 4),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Font = New Font("Microsoft YaHei UI", 8.5)
        }
        Me.Controls.Add(_lblHierarchyDisplayTarget)

        _cboHierarchyDisplayTarget = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(_lblHierarchyDisplayTarget.Right + 8, curY),
            .Size = New Size(260, 26),
            .Font = New Font("Microsoft YaHei UI", 8.5)
        }
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(_cboHierarchyDisplayTarget)
        Me.Controls.Add(_cboHierarchyDisplayTarget)
        curY += 34

        ' ---------- DataGridView ----------
        _grid = New DataGridView() With {
            .Location = New Point(outerMargin, curY),
            .Size = New Size(formW - outerMargin * 2, 426),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                      AnchorStyles.Left Or AnchorStyles.Right,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToOrderColumns = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BorderStyle = BorderStyle.FixedSingle,
            .RowHeadersVisible = False,
            .ScrollBars = ScrollBars.Vertical,
            .BackgroundColor = Color.White,
            .GridColor = Color.FromArgb(200, 200, 200),
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        }

        ' 设置行高
        _grid.RowTemplate.Height = 22

        ' These grid settings are repeated after the shared style call, so they are the values in
        ' effect.
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_grid)
        _grid.AllowUserToOrderColumns = True
        _grid.MultiSelect = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.RowHeadersVisible = False
        _grid.ScrollBars = ScrollBars.Vertical
        _grid.RowTemplate.Height = 22
        Me.Controls.Add(_grid)

        ' ---------- 按钮 ----------
        Dim btnY = ClientSize.Height - 36

        _btnCancel = WinFormsDialogHelper.CreateFeatureButton("返回上一步", False)
        _btnCancel.Size = New Size(96, 28)
        _btnCancel.Location = New Point(formW - outerMargin - _btnCancel.Width, btnY)
        _btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' The back button closes with Retry rather than Cancel, and Confirmed stays False.
        _btnCancel.DialogResult = DialogResult.Retry
        AddHandler _btnCancel.Click, Sub(s, ev)
                                         Me.DialogResult = DialogResult.Retry
                                         Me.Close()
                                     End Sub
        Me.Controls.Add(_btnCancel)

        _btnConfirm = WinFormsDialogHelper.CreateFeatureButton("确认执行", True)
        _btnConfirm.Size = New Size(90, 28)
        _btnConfirm.Location = New Point(_btnCancel.Left - 8 - _btnConfirm.Width, btnY)
        _btnConfirm.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AddHandler _btnConfirm.Click, AddressOf BtnConfirm_Click
        Me.Controls.Add(_btnConfirm)

        AcceptButton = _btnConfirm
        ' Esc triggers the back button, so it also yields Retry.
        CancelButton = _btnCancel

        ' Grid logic hangs on these events: immediate commit of edits, level-based colouring, the
        ' context menu, and column-order locking.
        AddHandler _grid.CellFormatting, AddressOf Grid_CellFormatting
        AddHandler _grid.CurrentCellDirtyStateChanged, AddressOf Grid_DirtyChanged
        AddHandler _grid.EditingControlShowing, AddressOf Grid_EditingControlShowing
        AddHandler _grid.CellMouseDown, AddressOf Grid_CellMouseDown
        AddHandler _grid.CellToolTipTextNeeded, AddressOf Grid_CellToolTipTextNeeded
        AddHandler _grid.ColumnDisplayIndexChanged, AddressOf Grid_ColumnDisplayIndexChanged
        AddHandler _grid.ColumnHeaderMouseDoubleClick, AddressOf Grid_ColumnHeaderMouseDoubleClick
        AddHandler _grid.DataError, AddressOf Grid_DataError

        ' ========== 右键菜单 ==========
        Dim ctxMenu As New ContextMenuStrip()
        _mnuRenameColumn = New ToolStripMenuItem("重命名列")
        AddHandler _mnuRenameColumn.Click, AddressOf MnuRenameColumn_Click
        ctxMenu.Items.Add(_mnuRenameColumn)
        ctxMenu.Items.Add(New ToolStripSeparator())
        _mnuInsertRow = New ToolStripMenuItem("插入行")
        AddHandler _mnuInsertRow.Click, AddressOf MnuInsertRow_Click
        ctxMenu.Items.Add(_mnuInsertRow)
        _mnuDeleteRow = New ToolStripMenuItem("删除行")
        AddHandler _mnuDeleteRow.Click, AddressOf MnuDeleteRow_Click
        ctxMenu.Items.Add(_mnuDeleteRow)
        ' The visibility of each menu item is set per right-click in Grid_CellMouseDown.
        _grid.ContextMenuStrip = ctxMenu
    End Sub

#End Region

#Region "显示列构建（跳过单列和复用列）"

    ''' <summary>
    ''' Order of displayed columns. With a shared level column, the non-shared level columns come
    ''' first, then pivots and quantities. Otherwise area and category come first, pivots and
    ''' quantities follow, and section comes last. Example: area=2, category=2 and section=4 makes
    ''' column 2 shared and dropped, and column 4 leads.
    ''' </summary>
    Private Sub BuildDisplayCols()
        ' 去重：保持插入顺序，跳过重复列
        _displayCols.Clear()
        Dim seen As New HashSet(Of Integer)

        ' TryAddCol rejects the shared column itself, so here only the unshared role columns are
        ' placed first.
        If HasSharedHierarchyColumn() Then
            TryAddCol(seen, _areaCol)
            TryAddCol(seen, _categoryCol)
            TryAddCol(seen, _sectionCol)
        Else
            ' 标段/区域放最前面
            TryAddCol(seen, _areaCol)
            TryAddCol(seen, _categoryCol)
        End If

        For Each ci As Integer In _pivotCols
            TryAddCol(seen, ci)
        Next
        If _quantityCols IsNot Nothing Then
            For Each ci As Integer In _quantityCols
                TryAddCol(seen, ci)
            Next
        Else
            TryAddCol(seen, _quantityCol)
        End If
        If Not HasSharedHierarchyColumn() Then
            TryAddCol(seen, _sectionCol)
        End If
    End Sub

    ''' <summary>
    ''' Adds a column once, skipping out-of-range, shared and already-seen indexes; display headers
    ''' are "列N" except the fixed area and unit names.
    ''' </summary>
    Private Sub TryAddCol(seen As HashSet(Of Integer), ci As Integer)
        If ci <= 0 OrElse ci > _colCount Then Return
        If IsSharedHierarchyColumn(ci) Then Return
        If seen.Contains(ci) Then Return
        seen.Add(ci)

        ' 默认标头文本，标段/区域/单位工程列使用更友好的名称
        Dim headerText As String = "列" & ci
        If IsSharedHierarchyColumn(ci) Then
            headerText = ResolveSourceHeader(ci)
        ElseIf _areaCol > 0 AndAlso ci = _areaCol Then
            headerText = "标段/区域"
        ElseIf _categoryCol > 0 AndAlso ci = _categoryCol Then
            headerText = "单位工程"
        End If

        _displayCols.Add(New KeyValuePair(Of Integer, String)(ci, headerText))
    End Sub

    ''' <summary>
    ''' True when ci serves two or more of the area, unit and section roles, e.g. area=3 and
    ''' category=3 gives two hits for column 3.
    ''' </summary>
    Private Function IsSharedHierarchyColumn(ci As Integer) As Boolean
        If ci <= 0 Then Return False
        Dim hits As Integer = 0
        If _areaCol > 0 AndAlso ci = _areaCol Then hits += 1
        If _categoryCol > 0 AndAlso ci = _categoryCol Then hits += 1
        If _sectionCol > 0 AndAlso ci = _sectionCol Then hits += 1
        Return hits > 1
    End Function

    Private Function HasSharedHierarchyColumn() As Boolean
        Return ResolveSharedHierarchyColumn() > 0
    End Function

    ''' <summary>
    ''' Trimmed source header for ci, or "列N" when the header is missing, blank or out of range.
    ''' </summary>
    Private Function ResolveSourceHeader(ci As Integer) As String
        Dim header As String = ""
        If _colHeaders IsNot Nothing AndAlso ci >= 0 AndAlso ci < _colHeaders.Length Then
            header = If(_colHeaders(ci), "").Trim()
        End If
        If String.IsNullOrWhiteSpace(header) Then
            header = "列" & ci.ToString()
        End If
        Return header
    End Function

    ''' <summary>
    ''' Offers every displayed column that is neither shared nor quantity as "header（列N）". It
    ''' preselects the automatic pick, or the first item if that is absent.
    ''' </summary>
    Private Sub PopulateHierarchyDisplayTargetOptions()
        If _cboHierarchyDisplayTarget Is Nothing Then Return

        _cboHierarchyDisplayTarget.Items.Clear()
        Dim autoTarget As Integer = ResolveAutoHierarchyDisplayTargetColumn()
        Dim selectedIndex As Integer = -1

        For Each displayCol In _displayCols
            Dim sourceColumnIndex As Integer = displayCol.Key
            If sourceColumnIndex <= 0 Then Continue For
            If IsSharedHierarchyColumn(sourceColumnIndex) Then Continue For
            If IsQuantityColumn(sourceColumnIndex) Then Continue For

            Dim headerText As String = If(displayCol.Value, "").Trim()
            If String.IsNullOrWhiteSpace(headerText) Then
                headerText = ResolveSourceHeader(sourceColumnIndex)
            End If
            ' The column number is appended so two columns with the same header stay
            ' distinguishable.
            headerText = headerText & "（列" & sourceColumnIndex.ToString() & "）"

            Dim itemIndex = _cboHierarchyDisplayTarget.Items.Add(New DisplayTargetOption() With {
                .SourceColumnIndex = sourceColumnIndex,
                .Text = headerText
            })

            If sourceColumnIndex = autoTarget Then
                selectedIndex = itemIndex
            End If
        Next

        If _cboHierarchyDisplayTarget.Items.Count > 0 Then
            _cboHierarchyDisplayTarget.SelectedIndex = If(selectedIndex >= 0, selectedIndex, 0)
            _cboHierarchyDisplayTarget.Enabled = True
        Else
            ' With no candidates, a disabled placeholder with index -1 is shown; the resolver then
            ' falls back to the automatic pick, which also finds none.
            _cboHierarchyDisplayTarget.Items.Add(New DisplayTargetOption() With {
                .SourceColumnIndex = -1,
                .Text = "无可用显示列"
            })
            _cboHierarchyDisplayTarget.SelectedIndex = 0
            _cboHierarchyDisplayTarget.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Since the constructor never leaves _quantityCols null, the list lookup decides the answer.
    ''' </summary>
    Private Function IsQuantityColumn(ci As Integer) As Boolean
        If ci <= 0 Then Return False
        If _quantityCols IsNot Nothing Then
            Return _quantityCols.Contains(ci)
        End If
        Return _quantityCol > 0 AndAlso ci = _quantityCol
    End Function

#End Region

#Region "Grid 列定义"

    ''' <summary>
    ''' Rebuilds all columns: fixed sequence and level columns at indexes 0 and 1, then one editable
    ''' text column per _displayCols entry.
    ''' </summary>
    Private Sub BuildGridColumns()
        _grid.Columns.Clear()

        ' ── 序号列（第0列，跳过原数据列，从1开始编号）──
        Dim seqCol As New DataGridViewTextBoxColumn() With {
            .Name = "ColSeq",
            .HeaderText = "序号",
            .Width = 42,
            .MinimumWidth = 42,
            .Resizable = DataGridViewTriState.False,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .ReadOnly = True
        }
        seqCol.SortMode = DataGridViewColumnSortMode.NotSortable
        seqCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        _grid.Columns.Add(seqCol)

        ' ── 行类型列（第1列）──
        Dim combo As New DataGridViewComboBoxColumn() With {
            .Name = "ColType",
            .HeaderText = "行类型",
            .Width = 90,
            .MinimumWidth = 90,
            .Resizable = DataGridViewTriState.False,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.None,
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
            .FlatStyle = FlatStyle.Flat
        }
        combo.SortMode = DataGridViewColumnSortMode.NotSortable
        combo.Items.AddRange("标段/区域", "单位工程", "分部工程", "子分部工程", "分项工程")
        _grid.Columns.Add(combo)

        ' 工程名称写入动态数据列，行类型只切换分部/子分部显示时使用的源列。

        ' ── 动态数据列（跳过单列）──
        Dim totalDyn = _displayCols.Count
        ' Dynamic columns share the fill width equally, e.g. four columns get a weight of 25 each.
        Dim dynFillWeight = If(totalDyn > 0, 100.0F / totalDyn, 100.0F)
        For Each col In _displayCols
            Dim c As New DataGridViewTextBoxColumn() With {
                .Name = "Col_" & col.Key,
                .HeaderText = col.Value,
                .ReadOnly = False,
                .MinimumWidth = 60,
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                .FillWeight = dynFillWeight
            }
            ' The source index travels with the column so OutputColumns finds it after the user
            ' renames or reorders.
            c.Tag = col.Key
            c.SortMode = DataGridViewColumnSortMode.NotSortable
            c.DefaultCellStyle.WrapMode = DataGridViewTriState.False
            _grid.Columns.Add(c)
        Next

        ' Puts the area and unit columns before the level combo right after creation.
        RestoreLockedColumnOrder()
    End Sub

#End Region

#Region "填充行数据"

    ''' <summary>
    ''' Walks source rows 1.._rowCount and assigns each non-empty one a level from which columns
    ''' hold text and from earlier rows. seenSubTotal is reset after every row to whether that row
    ''' was a section row, so two section-only rows in a row give "分部工程" then "子分部工程".
    ''' seenGrandTotal turns true at the first "分项工程" row; after that, a shared-column-only row can
    ''' no longer become an area or unit row.
    ''' </summary>
    Private Sub LoadRows()
        _grid.Rows.Clear()

        Dim seenSubTotal = False
        Dim seenAreaRow = False
        Dim seenUnitProjectRow = False
        Dim seenGrandTotal = False

        For r = 1 To _rowCount
            ' ★跳过全空行
            If Not RowHasAnyData(r) Then Continue For

            Dim rowType As String

            ' Shared path, example area=category=2: the first row with text only in column 2
            ' becomes an area and the next a unit. A third such row matches neither, nor the
            ' section role, and becomes "分项工程".
            If IsSharedHierarchyOnlyRow(r) Then
                If SharedColumnHasAreaRole() AndAlso Not seenAreaRow AndAlso Not seenGrandTotal Then
                    rowType = "标段/区域"
                    seenAreaRow = True
                    seenUnitProjectRow = False
                    seenSubTotal = False
                ElseIf SharedColumnHasUnitRole() AndAlso Not seenUnitProjectRow AndAlso Not seenGrandTotal Then
                    rowType = "单位工程"
                    seenUnitProjectRow = True
                    seenSubTotal = False
                ElseIf SharedColumnHasSectionRole() Then
                    rowType = If(seenSubTotal, "子分部工程", "分部工程")
                Else
                    rowType = "分项工程"
                    seenGrandTotal = True
                End If
            Else
                ' Checked in this order, so a row with only area text is an area row even though
                ' IsUnitProjectRow would ignore the area column.
                Dim isAreaOnly As Boolean = IsAreaOnlyRow(r)
                Dim isUnitProj As Boolean = IsUnitProjectRow(r)
                Dim isSectionColOnly As Boolean = IsSectionColOnlyRow(r)

                If isAreaOnly Then
                    rowType = "标段/区域"
                    seenSubTotal = False   ' 新标段开始，重置分部状态
                ElseIf isUnitProj Then
                    rowType = "单位工程"
                    seenSubTotal = False   ' 新单位工程开始，重置分部状态
                ElseIf isSectionColOnly Then
                    ' 只有分部工程列有数据（无单位工程/单位工程列为空）
                    rowType = If(seenSubTotal, "子分部工程", "分部工程")
                Else
                    rowType = "分项工程"   ' 默认为分项工程
                    seenGrandTotal = True  ' 遇到分项工程，标记层级已进入明细行
                End If
            End If

            ' Upper bound Count+1 gives Count+2 cells: sequence, level, then one per displayed
            ' column.
            Dim rowVals(_displayCols.Count + 1) As Object
            ' Numbering follows grid position, so skipped empty rows leave no gaps.
            rowVals(0) = _grid.Rows.Count + 1
            rowVals(1) = rowType   ' ColType combo

            ' 动态数据列 Col_N
            For ci As Integer = 0 To _displayCols.Count - 1
                Dim actualCol = _displayCols(ci).Key
                rowVals(ci + 2) = GetPreviewCellValue(r, actualCol, rowType)
            Next

            Dim rIdx = _grid.Rows.Add(rowVals)
            ' The Tag keeps the original source row for the write-back, the level report and the
            ' display-target swap.
            _grid.Rows(rIdx).Tag = r

            ' 只有分部/子分部工程行才标记合计行
            seenSubTotal = (rowType = "分部工程" OrElse rowType = "子分部工程")
        Next
    End Sub

    ''' <summary>
    ''' A row counts as having data if any column not ignored by the rule below has non-blank text.
    ''' </summary>
    Private Function RowHasAnyData(r As Integer) As Boolean
        For c = 1 To _colCount
            If ShouldIgnoreHierarchyLabelColumnForEmptyCheck(c) Then Continue For
            Dim v = _values(r, c)
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Area and unit columns are ignored only when there is no section column and they are neither
    ''' shared, pivot nor quantity columns. Example: section=0 and area=1 means a row with text only
    ''' in column 1 is treated as empty and skipped.
    ''' </summary>
    Private Function ShouldIgnoreHierarchyLabelColumnForEmptyCheck(c As Integer) As Boolean
        If c <= 0 Then Return False

        ' 保留分部工程 / 子分部工程 / 分项工程的真实源数据。
        ' 标段/区域、单位工程只是层级标识，不能因为它们有值就判定整行有数据；
        ' 否则空行会被抬成汇总行，形成一串空白分部工程。
        If IsSharedHierarchyColumn(c) Then Return False
        If _sectionCol > 0 AndAlso c = _sectionCol Then Return False
        If _sectionCol > 0 AndAlso _areaCol > 0 AndAlso c = _areaCol Then Return False
        If _sectionCol > 0 AndAlso _categoryCol > 0 AndAlso c = _categoryCol Then Return False

        If _pivotCols IsNot Nothing AndAlso _pivotCols.Contains(c) Then Return False
        If _quantityCols IsNot Nothing AndAlso _quantityCols.Contains(c) Then Return False
        If _areaCol > 0 AndAlso c = _areaCol Then Return True
        If _categoryCol > 0 AndAlso c = _categoryCol Then Return True
        Return False
    End Function

    ' 判断是否是"只有标段/区域列有值"的行（标段汇总行，无数量/工程名称）
    Private Function IsAreaOnlyRow(r As Integer) As Boolean
        ' An area that shares its column with another role is handled by the shared-column path
        ' instead.
        If _areaCol <= 0 Then Return False
        If _categoryCol > 0 AndAlso _areaCol = _categoryCol Then Return False
        If _sectionCol > 0 AndAlso _areaCol = _sectionCol Then Return False

        ' 标段列必须有值
        Dim areaVal = _values(r, _areaCol)
        If areaVal Is Nothing OrElse String.IsNullOrWhiteSpace(areaVal.ToString()) Then Return False

        ' 其他所有列（不含标段列）必须为空
        For c = 1 To _colCount
            If c = _areaCol Then Continue For
            Dim v = _values(r, c)
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' True when the shared column has text and every other column is blank; false when no column
    ''' is shared.
    ''' </summary>
    Private Function IsSharedHierarchyOnlyRow(r As Integer) As Boolean
        Dim sharedCol = ResolveSharedHierarchyColumn()
        If sharedCol <= 0 Then Return False

        Dim sharedVal = _values(r, sharedCol)
        If sharedVal Is Nothing OrElse String.IsNullOrWhiteSpace(sharedVal.ToString()) Then Return False

        For c = 1 To _colCount
            If c = sharedCol Then Continue For
            Dim v = _values(r, c)
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Checks the pairs area=unit, area=section, unit=section in that order; if all three are equal
    ''' the area column is returned. Returns -1 when all differ.
    ''' </summary>
    Private Function ResolveSharedHierarchyColumn() As Integer
        If _areaCol > 0 AndAlso _categoryCol > 0 AndAlso _areaCol = _categoryCol Then Return _areaCol
        If _areaCol > 0 AndAlso _sectionCol > 0 AndAlso _areaCol = _sectionCol Then Return _areaCol
        If _categoryCol > 0 AndAlso _sectionCol > 0 AndAlso _categoryCol = _sectionCol Then Return _categoryCol
        Return -1
    End Function

    Private Function SharedColumnHasAreaRole() As Boolean
        Dim sharedCol = ResolveSharedHierarchyColumn()
        Return sharedCol > 0 AndAlso _areaCol > 0 AndAlso sharedCol = _areaCol
    End Function

    Private Function SharedColumnHasUnitRole() As Boolean
        Dim sharedCol = ResolveSharedHierarchyColumn()
        Return sharedCol > 0 AndAlso _categoryCol > 0 AndAlso sharedCol = _categoryCol
    End Function

    Private Function SharedColumnHasSectionRole() As Boolean
        Dim sharedCol = ResolveSharedHierarchyColumn()
        Return sharedCol > 0 AndAlso _sectionCol > 0 AndAlso sharedCol = _sectionCol
    End Function

    ''' <summary>
    ''' A placeholder item (-1) or no selection falls through to the automatic pick.
    ''' </summary>
    Private Function ResolveHierarchyDisplayTargetColumn() As Integer
        If _cboHierarchyDisplayTarget IsNot Nothing AndAlso _cboHierarchyDisplayTarget.SelectedItem IsNot Nothing Then
            Dim selectedOption = TryCast(_cboHierarchyDisplayTarget.SelectedItem, DisplayTargetOption)
            If selectedOption IsNot Nothing AndAlso selectedOption.SourceColumnIndex > 0 Then
                Return selectedOption.SourceColumnIndex
            End If
        End If

        Return ResolveAutoHierarchyDisplayTargetColumn()
    End Function

    ''' <summary>
    ''' Three passes over _displayCols, each skipping shared and quantity columns. The first column
    ''' whose header contains "项目名称" wins, then column 3, then the first remaining column; -1 when
    ''' none qualify.
    ''' </summary>
    Private Function ResolveAutoHierarchyDisplayTargetColumn() As Integer
        If _displayCols Is Nothing OrElse _displayCols.Count = 0 Then Return -1

        Dim quantityLookup As New HashSet(Of Integer)()
        If _quantityCols IsNot Nothing Then
            For Each quantityCol In _quantityCols
                If quantityCol > 0 Then quantityLookup.Add(quantityCol)
            Next
        ElseIf _quantityCol > 0 Then
            quantityLookup.Add(_quantityCol)
        End If

        For Each displayCol In _displayCols
            Dim sourceColumnIndex = displayCol.Key
            If IsProjectNameColumn(sourceColumnIndex) AndAlso
               Not IsSharedHierarchyColumn(sourceColumnIndex) AndAlso
               Not quantityLookup.Contains(sourceColumnIndex) Then
                Return sourceColumnIndex
            End If
        Next

        For Each displayCol In _displayCols
            Dim sourceColumnIndex = displayCol.Key
            If sourceColumnIndex = 3 AndAlso Not IsSharedHierarchyColumn(sourceColumnIndex) AndAlso Not quantityLookup.Contains(sourceColumnIndex) Then
                Return sourceColumnIndex
            End If
        Next

        For Each displayCol In _displayCols
            Dim sourceColumnIndex = displayCol.Key
            If Not IsSharedHierarchyColumn(sourceColumnIndex) AndAlso Not quantityLookup.Contains(sourceColumnIndex) Then
                Return sourceColumnIndex
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Substring match on the trimmed source header; an index outside _colHeaders counts as not
    ''' matching.
    ''' </summary>
    Private Function IsProjectNameColumn(ci As Integer) As Boolean
        If _colHeaders Is Nothing OrElse ci < 0 OrElse ci >= _colHeaders.Length Then Return False
        Return (If(_colHeaders(ci), "").Trim()).IndexOf("项目名称", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' On section and subsection rows, the display-target cell shows the section column's text
    ''' instead of its own. Example: section=4, target=3, a "分部工程" row r shows _values(r, 4) under
    ''' column 3. Every other cell shows its own source text.
    ''' </summary>
    Private Function GetPreviewCellValue(r As Integer, sourceColumnIndex As Integer, rowType As String) As String
        Dim rowTypeSourceColumn = ResolveRowTypeSourceColumn(rowType)
        Dim displayTargetColumn = ResolveHierarchyDisplayTargetColumn()

        If rowTypeSourceColumn > 0 AndAlso displayTargetColumn > 0 AndAlso sourceColumnIndex = displayTargetColumn Then
            If String.Equals(rowType, "分部工程", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(rowType, "子分部工程", StringComparison.OrdinalIgnoreCase) Then
                Return SafeCellText(r, rowTypeSourceColumn)
            End If
        End If

        Return SafeCellText(r, sourceColumnIndex)
    End Function

    ''' <summary>
    ''' Maps a level to the column that carries its name; "分项工程" and unknown text give -1.
    ''' </summary>
    Private Function ResolveRowTypeSourceColumn(rowType As String) As Integer
        Select Case rowType
            Case "标段/区域"
                Return _areaCol
            Case "单位工程"
                Return _categoryCol
            Case "分部工程", "子分部工程"
                Return _sectionCol
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' Empty text for an out-of-range column or a null value, so callers never index past
    ''' _colCount.
    ''' </summary>
    Private Function SafeCellText(r As Integer, sourceColumnIndex As Integer) As String
        If sourceColumnIndex <= 0 OrElse sourceColumnIndex > _colCount Then Return ""
        Dim v = _values(r, sourceColumnIndex)
        Return If(v IsNot Nothing, v.ToString(), "")
    End Function

    ' 判断是否是"只有单位工程列有值"的行（单位工程汇总行，无数量/工程名称）
    Private Function IsUnitProjectRow(r As Integer) As Boolean
        ' Shares the area-only pattern, but a row with both area and unit text still qualifies
        ' because the area column is skipped.
        If _categoryCol <= 0 Then Return False
        If _sectionCol > 0 AndAlso _categoryCol = _sectionCol Then Return False

        ' 单位工程列必须有值
        Dim uVal = _values(r, _categoryCol)
        If uVal Is Nothing OrElse String.IsNullOrWhiteSpace(uVal.ToString()) Then Return False

        ' 其他所有列（不含单位工程列）必须为空
        For c = 1 To _colCount
            If c = _categoryCol Then Continue For
            ' 排除标段列也为空
            If _areaCol > 0 AndAlso c = _areaCol Then Continue For
            Dim v = _values(r, c)
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then Return False
        Next

        Return True
    End Function

    ' 判断是否是"只有分部工程列有值"的行（无单位工程/单位工程列为空）
    Private Function IsSectionColOnlyRow(r As Integer) As Boolean
        If _sectionCol <= 0 Then Return False

        ' 统计非空列数
        Dim nonEmptyCount As Integer = 0
        Dim nonEmptyColIdx As Integer = 0

        For c = 1 To _colCount
            If _categoryCol > 0 AndAlso c = _categoryCol Then Continue For
            If _areaCol > 0 AndAlso c = _areaCol Then Continue For
            Dim v = _values(r, c)
            If v IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(v.ToString()) Then
                nonEmptyCount += 1
                nonEmptyColIdx = c
            End If
        Next

        ' 只有一列有值，且该列是分部工程列
        Return nonEmptyCount = 1 AndAlso nonEmptyColIdx = _sectionCol
    End Function

    ''' <summary>
    ''' Suppresses the grid's exception for cell value errors, such as a combo value not in the
    ''' list, so the dialog keeps running.
    ''' </summary>
    Private Sub Grid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.ThrowException = False
        e.Cancel = False
    End Sub

#End Region

#Region "Grid 事件"

    ' Grid_CurrentCellDirtyStateChanged 处理所有列
    Private Sub Grid_DirtyChanged(sender As Object, e As EventArgs)
        ' Commits each change at once, so a new level recolours the row without leaving the cell.
        If _grid.IsCurrentCellDirty Then
            _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ' Grid_EditingControlShowing 只响应 ColType
    Private Sub Grid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        ' The grid reuses its editing control across cells, so the handler is removed first and
        ' re-added only for the level column; this avoids stacking duplicate handlers.
        Dim cb = TryCast(e.Control, ComboBox)
        If cb Is Nothing Then Return
        RemoveHandler cb.SelectionChangeCommitted, AddressOf RowTypeCombo_SelectionChangeCommitted
        If _grid.CurrentCell IsNot Nothing AndAlso _grid.CurrentCell.ColumnIndex = 1 Then   ' ColType at index 1
            AddHandler cb.SelectionChangeCommitted, AddressOf RowTypeCombo_SelectionChangeCommitted
        End If
    End Sub
    Private Sub RowTypeCombo_SelectionChangeCommitted(sender As Object, e As EventArgs)
        If _grid.CurrentCell IsNot Nothing AndAlso _grid.CurrentCell.ColumnIndex = 1 Then
            ' Commit failures are ignored here; any bad value is left to Grid_DataError.
            Try
                _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                _grid.EndEdit()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Colours every cell of a row by its level; a blank or unknown level is drawn like "分项工程".
    ''' </summary>
    Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return

        Dim typeCell = _grid.Rows(e.RowIndex).Cells(1)   ' ColType at index 1
        Dim t As String = If(typeCell.Value IsNot Nothing, typeCell.Value.ToString(), "分项工程")

        Select Case t
            Case "标段/区域"
                e.CellStyle.BackColor = Color.FromArgb(189, 215, 238)
                e.CellStyle.ForeColor = Color.FromArgb(31, 78, 121)
            Case "单位工程"
                e.CellStyle.BackColor = Color.FromArgb(217, 225, 242)
                e.CellStyle.ForeColor = Color.FromArgb(47, 84, 150)
            Case "分部工程"
                e.CellStyle.BackColor = Color.FromArgb(198, 239, 206)
                e.CellStyle.ForeColor = Color.FromArgb(0, 100, 0)
            Case "子分部工程"
                e.CellStyle.BackColor = Color.FromArgb(222, 247, 225)
                e.CellStyle.ForeColor = Color.FromArgb(0, 120, 0)
            Case Else
                e.CellStyle.BackColor = Color.White
                e.CellStyle.ForeColor = Color.Black
        End Select
    End Sub

#End Region

#Region "确认按钮"

    ''' <summary>
    ''' Validation runs before the rebuild, so on failure the dialog stays open with _values and
    ''' Confirmed unchanged.
    ''' </summary>
    Private Sub BtnConfirm_Click(sender As Object, e As EventArgs)
        _grid.EndEdit()
        If Not ValidateHierarchyOrder() Then Return
        RebuildValuesFromGrid()
        Confirmed = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks that each level has the required parents above it in grid order, and only when a
    ''' shared level column exists. An area row resets the remembered unit and section, and a unit
    ''' row resets the section. A subsection row does not count as a section. Example: with a unit
    ''' column present, rows "标段/区域" then "分部工程" stop at the second row. It reports the first
    ''' violation only.
    ''' </summary>
    Private Function ValidateHierarchyOrder() As Boolean
        If ResolveSharedHierarchyColumn() <= 0 Then Return True

        Dim currentAreaIndex As Integer = -1
        Dim currentUnitIndex As Integer = -1
        Dim currentSectionIndex As Integer = -1

        For Each row As DataGridViewRow In _grid.Rows
            ' Inserted rows have Tag 0, not Nothing, so they are checked too.
            If row Is Nothing OrElse row.Tag Is Nothing Then Continue For

            Dim rowType As String = If(row.Cells(1).Value IsNot Nothing, row.Cells(1).Value.ToString(), "分项工程")
            Select Case rowType
                Case "标段/区域"
                    currentAreaIndex = row.Index
                    currentUnitIndex = -1
                    currentSectionIndex = -1
                Case "单位工程"
                    If _areaCol > 0 AndAlso currentAreaIndex < 0 Then
                        Return ShowHierarchyOrderError(row, "单位工程上方必须先有标段/区域，层级不能从单位工程开始。")
                    End If
                    currentUnitIndex = row.Index
                    currentSectionIndex = -1
                Case "分部工程"
                    If _areaCol > 0 AndAlso currentAreaIndex < 0 Then
                        Return ShowHierarchyOrderError(row, "分部工程上方必须先有标段/区域。")
                    End If
                    If _categoryCol > 0 AndAlso currentUnitIndex < 0 Then
                        Return ShowHierarchyOrderError(row, "分部工程上方必须先有单位工程。")
                    End If
                    currentSectionIndex = row.Index
                Case "子分部工程"
                    If currentSectionIndex < 0 Then
                        Return ShowHierarchyOrderError(row, "子分部工程上方必须先有分部工程，不能直接接在标段/区域或单位工程后面。")
                    End If
                Case Else
                    If _sectionCol > 0 AndAlso currentSectionIndex < 0 Then
                        Return ShowHierarchyOrderError(row, "分项工程上方必须先有分部工程，不能直接接在标段/区域或单位工程后面。")
                    End If
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Selects and scrolls to the offending row, ignoring positioning errors, then always returns
    ''' False so callers can return its result directly.
    ''' </summary>
    Private Function ShowHierarchyOrderError(row As DataGridViewRow, message As String) As Boolean
        Try
            _grid.ClearSelection()
            row.Selected = True
            If row.Cells.Count > 1 Then
                _grid.CurrentCell = row.Cells(1)
            End If
            _grid.FirstDisplayedScrollingRowIndex = Math.Max(0, row.Index)
        Catch
        End Try
        MessageBox.Show(Me, message & vbCrLf & "请在预览确认窗体中调整该行的行类型后再执行。", "层级顺序检查",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

#End Region

#Region "右键菜单事件"

    Private Sub Grid_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button = MouseButtons.Right Then
            ' Rename applies only to a header right-click at column index 2 or above (dynamic
            ' columns by creation index). Insert and delete show only for body cells.
            _headerContextColumnIndex = If(e.RowIndex < 0 AndAlso e.ColumnIndex >= 2, e.ColumnIndex, -1)
            If _mnuRenameColumn IsNot Nothing Then _mnuRenameColumn.Visible = (_headerContextColumnIndex >= 2)
            If _mnuInsertRow IsNot Nothing Then _mnuInsertRow.Visible = (e.RowIndex >= 0)
            If _mnuDeleteRow IsNot Nothing Then _mnuDeleteRow.Visible = (e.RowIndex >= 0)
            If e.RowIndex >= 0 Then
                _grid.ClearSelection()
                _grid.Rows(e.RowIndex).Selected = True
            End If
        End If
    End Sub

    Private Sub Grid_ColumnHeaderMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        RenameColumnHeader(e.ColumnIndex)
    End Sub

    Private Sub Grid_ColumnDisplayIndexChanged(sender As Object, e As DataGridViewColumnEventArgs)
        If _isRestoringColumnOrder OrElse Not IsHandleCreated Then Return
        ' Deferred with BeginInvoke so the order is reset after the drag finishes; BeginInvoke
        ' needs a window handle, hence the handle check.
        BeginInvoke(New Action(AddressOf RestoreLockedColumnOrder))
    End Sub

    ''' <summary>
    ''' Moves section text from the old display-target cell to the new one on section and subsection
    ''' rows. Example with section=4, old target 3, new target 5: a row's column-3 text moves to
    ''' column 5, and column 3 gets back _values(r, 3). When the old target is the section column
    ''' itself, its cell keeps its text.
    ''' </summary>
    Private Sub CboHierarchyDisplayTarget_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim oldTarget = _lastHierarchyDisplayTargetColumn
        Dim newTarget = ResolveHierarchyDisplayTargetColumn()
        _lastHierarchyDisplayTargetColumn = newTarget
        If oldTarget = newTarget OrElse _sectionCol <= 0 Then Return
        _grid.EndEdit()
        Dim oldIdx = _displayCols.FindIndex(Function(p) p.Key = oldTarget)
        Dim newIdx = _displayCols.FindIndex(Function(p) p.Key = newTarget)
        For Each row As DataGridViewRow In _grid.Rows
            Dim rowType As String = If(row.Cells(1).Value IsNot Nothing, row.Cells(1).Value.ToString(), "分项工程")
            If rowType <> "分部工程" AndAlso rowType <> "子分部工程" Then Continue For
            Dim srcRow As Integer = If(row.Tag IsNot Nothing, CInt(row.Tag), 0)
            ' Guards against Tags that no longer fit the source array; such rows are treated like
            ' inserted rows.
            If srcRow > _rowCount Then srcRow = 0
            Dim sectionText As Object = If(srcRow > 0, SafeCellText(srcRow, _sectionCol), "")
            If oldIdx >= 0 Then
                ' Text already in the old target cell wins over source text, so user edits move
                ' with it.
                sectionText = row.Cells(oldIdx + 2).Value
                If oldTarget <> _sectionCol Then row.Cells(oldIdx + 2).Value = If(srcRow > 0, SafeCellText(srcRow, oldTarget), "")
            End If
            If newIdx >= 0 Then row.Cells(newIdx + 2).Value = sectionText
        Next
    End Sub

    Private Sub MnuRenameColumn_Click(sender As Object, e As EventArgs)
        RenameColumnHeader(_headerContextColumnIndex)
    End Sub

    Private Sub MnuInsertRow_Click(sender As Object, e As EventArgs)
        If _grid Is Nothing Then Return
        ' Inserts above the current row, or at the end when there is none.
        Dim insertAt As Integer = If(_grid.CurrentRow IsNot Nothing, _grid.CurrentRow.Index, _grid.Rows.Count)
        If insertAt < 0 OrElse insertAt > _grid.Rows.Count Then insertAt = _grid.Rows.Count

        Dim emptyVals(_displayCols.Count + 1) As Object
        emptyVals(0) = insertAt + 1
        emptyVals(1) = "分部工程"
        For ci = 0 To _displayCols.Count - 1
            emptyVals(ci + 2) = ""
        Next

        _grid.Rows.Insert(insertAt, emptyVals)
        Dim newRow = _grid.Rows(insertAt)
        ' Tag 0 marks a row with no source row; the write-back leaves its undisplayed columns
        ' empty.
        newRow.Tag = 0
        RefreshSequenceNumbers()

        Try
            _grid.ClearSelection()
            newRow.Selected = True
            _grid.CurrentCell = newRow.Cells(1)   ' ColType
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Renames only dynamic columns; a blank entry or a cancelled dialog keeps the old header, and
    ''' the new text is trimmed.
    ''' </summary>
    Private Sub RenameColumnHeader(columnIndex As Integer)
        If columnIndex < 2 OrElse columnIndex >= _grid.Columns.Count Then Return

        Dim col = _grid.Columns(columnIndex)
        If Not col.Name.StartsWith("Col_", StringComparison.OrdinalIgnoreCase) Then Return

        Using dlg As New InputDialog("请输入列名", If(col.HeaderText, ""))
            dlg.StartPosition = FormStartPosition.CenterParent
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrWhiteSpace(dlg.InputValue) Then
                col.HeaderText = dlg.InputValue.Trim()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Pins display order to sequence, area column, unit column, then the level combo. Example:
    ''' area=1 and category=2 gives ColSeq 0, Col_1 1, Col_2 2, ColType 3. Only DisplayIndex
    ''' changes, so code that reads Cells(1) as the level keeps working.
    ''' </summary>
    Private Sub RestoreLockedColumnOrder()
        If _isRestoringColumnOrder OrElse _grid Is Nothing OrElse _grid.Columns.Count = 0 Then Return

        _isRestoringColumnOrder = True
        Try
            Dim displayIndex As Integer = 0

            If _grid.Columns.Contains("ColSeq") Then
                _grid.Columns("ColSeq").DisplayIndex = displayIndex
                displayIndex += 1
            End If

            If _areaCol > 0 Then
                Dim areaColName = "Col_" & _areaCol
                If _grid.Columns.Contains(areaColName) Then
                    _grid.Columns(areaColName).DisplayIndex = displayIndex
                    displayIndex += 1
                End If
            End If

            If _categoryCol > 0 Then
                Dim categoryColName = "Col_" & _categoryCol
                If _grid.Columns.Contains(categoryColName) Then
                    _grid.Columns(categoryColName).DisplayIndex = displayIndex
                    displayIndex += 1
                End If
            End If

            If _grid.Columns.Contains("ColType") Then
                _grid.Columns("ColType").DisplayIndex = displayIndex
            End If
        Finally
            ' Reset in Finally so a failed assignment does not leave reordering blocked for good.
            _isRestoringColumnOrder = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the full text, since cells do not wrap and long names are cut off.
    ''' </summary>
    Private Sub Grid_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        Dim cellValue = _grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        If cellValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(cellValue.ToString()) Then
            e.ToolTipText = cellValue.ToString()
        End If
    End Sub

    Private Sub MnuDeleteRow_Click(sender As Object, e As EventArgs)
        If _grid.SelectedRows.Count > 0 Then
            ' With MultiSelect off at most one row is selected; the removal cannot be undone in
            ' the dialog.
            _grid.Rows.Remove(_grid.SelectedRows(0))
            RefreshSequenceNumbers()
        End If
    End Sub

    ''' <summary>删除/插入行后，重新填写序号列</summary>
    Private Sub RefreshSequenceNumbers()
        ' Writes position+1 into column 0 of every row, overwriting numbers set when the rows were
        ' loaded or inserted.
        If _grid Is Nothing Then Return
        For i = 0 To _grid.Rows.Count - 1
            Try
                _grid.Rows(i).Cells(0).Value = i + 1   ' ColSeq at index 0
            Catch
            End Try
        Next
    End Sub

#End Region

#Region "从 Grid 重建 _values"

    ''' <summary>用户在 Grid 里修改后，将 Grid 内容写回 _values（此时 _values 不在 ReadOnly 声明中）</summary>
    Private Sub RebuildValuesFromGrid()
        ' Builds a new 1-based array with one row per grid row, in grid order. Each row starts as
        ' a copy of its source row, so undisplayed columns keep their values; inserted rows start
        ' empty. Displayed cells then overwrite their columns as strings, and section and
        ' subsection rows get their name written into the display target and section columns.
        _grid.EndEdit()
        Dim rows = _grid.Rows.Count
        ' Upper bounds rows and _colCount give indexes 0..rows and 0..colCount; row and column 0
        ' stay unused.
        Dim newVals(rows, _colCount) As Object
        Dim newSourceRows(rows) As Integer
        Dim displayTargetColumn = ResolveHierarchyDisplayTargetColumn()

        For r = 0 To rows - 1
            Dim gRow = _grid.Rows(r)

            ' 原行号
            Dim srcRow = 0
            If gRow.Tag IsNot Nothing Then
                Integer.TryParse(gRow.Tag.ToString(), srcRow)
            End If

            If srcRow > 0 AndAlso srcRow <= _rowCount Then
                ' 复制原始值（用于未显示列）
                For c = 1 To _colCount
                    newVals(r + 1, c) = _values(srcRow, c)
                Next
                newSourceRows(r + 1) = srcRow
            End If

            Dim rowType As String = If(gRow.Cells(1).Value IsNot Nothing, gRow.Cells(1).Value.ToString(), "分项工程")
            Dim rowTypeSourceColumn = ResolveRowTypeSourceColumn(rowType)
            Dim rowDerivedTarget = ""
            Dim isHierarchyRowType = String.Equals(rowType, "分部工程", StringComparison.OrdinalIgnoreCase) OrElse
                                     String.Equals(rowType, "子分部工程", StringComparison.OrdinalIgnoreCase)

            For ci = 0 To _displayCols.Count - 1
                Dim actualCol = _displayCols(ci).Key
                Dim rawValue = gRow.Cells(ci + 2).Value
                Dim cellValue As String = If(rawValue IsNot Nothing, rawValue.ToString(), "")  ' shifted by 2 (ColType at 1)
                newVals(r + 1, actualCol) = cellValue
                ' A non-blank target cell always sets the row name; otherwise the first non-blank
                ' displayed cell does.
                If isHierarchyRowType AndAlso actualCol = displayTargetColumn AndAlso Not String.IsNullOrWhiteSpace(cellValue) Then
                    rowDerivedTarget = cellValue
                ElseIf String.IsNullOrWhiteSpace(rowDerivedTarget) AndAlso Not String.IsNullOrWhiteSpace(cellValue) Then
                    rowDerivedTarget = cellValue
                End If
                ' For 分部 and 子分部 rows with a role column, an edited target cell is copied into that
                ' role column, overwriting the copied source value.
                If rowTypeSourceColumn > 0 AndAlso displayTargetColumn > 0 AndAlso actualCol = displayTargetColumn AndAlso isHierarchyRowType Then
                    newVals(r + 1, rowTypeSourceColumn) = cellValue
                End If
            Next

            ' Any level except "分项工程" whose role column is still blank takes the derived name,
            ' e.g. an inserted "单位工程" row typed only in column 5 gets that text in the unit
            ' column.
            If rowTypeSourceColumn > 0 AndAlso Not String.Equals(rowType, "分项工程", StringComparison.OrdinalIgnoreCase) Then
                Dim currentSourceValue As String = ""
                If newVals(r + 1, rowTypeSourceColumn) IsNot Nothing Then
                    currentSourceValue = newVals(r + 1, rowTypeSourceColumn).ToString()
                End If
                If String.IsNullOrWhiteSpace(currentSourceValue) AndAlso Not String.IsNullOrWhiteSpace(rowDerivedTarget) Then
                    newVals(r + 1, rowTypeSourceColumn) = rowDerivedTarget
                End If
            End If

            ' Writes the final name into both the target and the section column, so they agree
            ' even when the target cell was blank and another cell supplied the name.
            If isHierarchyRowType AndAlso displayTargetColumn > 0 AndAlso Not String.IsNullOrWhiteSpace(rowDerivedTarget) Then
                newVals(r + 1, displayTargetColumn) = rowDerivedTarget
                If rowTypeSourceColumn > 0 Then
                    newVals(r + 1, rowTypeSourceColumn) = rowDerivedTarget
                End If
            End If
        Next

        ' The Values, RowCount and SourceRows properties now return the rebuilt data.
        _values = newVals
        _rowCount = rows
        _sourceRows = newSourceRows
        ' 同步序号
        For i = 0 To _grid.Rows.Count - 1
            ' Tags become output positions, so later RowTypes keys and a second confirm refer to
            ' rows of the new array.
            _grid.Rows(i).Tag = i + 1   ' 序号
        Next
    End Sub

#End Region


End Class
