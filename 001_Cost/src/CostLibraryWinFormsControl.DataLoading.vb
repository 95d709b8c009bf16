Imports Cost.知识库.成本库
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

#Region "加载 / 导入 / 保存 / 导出"

    ''' <summary>
    ''' 从 SQLite（必要时先迁移旧 XML）读取成本库；后台线程只做读取，界面更新回到 UI 线程。
    ''' 未强制重载且共享缓存不旧于存储时直接使用缓存。
    ''' </summary>
    Private Async Sub LoadDataAsync(ByVal forceReload As Boolean, ByVal userInitiated As Boolean)
        ' Returns while the toolbar is busy, for example during an import, so loads cannot overlap
        ' it.
        If _toolbarBusy Then Return
        SetToolbarBusy(True)
        ShowLoading()
        Try
            Dim snapshot As LoadSnapshot = Nothing
            Dim useCache As Boolean = False
            Dim storageUtc As DateTime = DateTime.MinValue
            ' Only storage work runs on the pool thread; snapshot, useCache and storageUtc are
            ' written there and read after the Await.
            Await Task.Run(Sub()
                               MigrateLegacyDataFileIfNeeded()
                               storageUtc = CostLibrarySqliteStore.GetStorageLastWriteUtc()
                               ' The cache is reused only when it exists, forceReload is off and
                               ' the storage stamp is not later than the cache stamp; any newer
                               ' write forces a reread.
                               useCache = Not forceReload AndAlso _cachedData IsNot Nothing AndAlso storageUtc <= _cachedLastWriteUtc
                               If Not useCache Then
                                   snapshot = CostLibrarySqliteStore.LoadSnapshotState()
                                   ' When the SQLite store yields no snapshot, the file reader is
                                   ' tried; its result may still be Nothing, which ApplySnapshot
                                   ' turns into an empty library.
                                   If snapshot Is Nothing Then snapshot = ReadSnapshotFromFile()
                               End If
                           End Sub)

            ' Runs after the Await on the captured UI context, so controls and fields can be
            ' touched here.
            If useCache Then
                TryLoadFromCache()
                ApplyPerFileMapping(_cachedPerFileMapping)
            Else
                ApplySnapshot(snapshot)
                ' The cache stamp is the storage time read before loading, so a write made during
                ' the load makes the next load reread.
                _cachedData = _libraryData
                _cachedLastWriteUtc = storageUtc
                ' The per-file mapping just applied is turned back into its dictionary form for
                ' the cache.
                UpdateWritebackSettingsCache(BuildPerFileMappingCache())
            End If

            ' Selection is cleared before the tree is rebuilt so that no stale node or item list
            ' refers to replaced data.
            ResetSelection()
            UpdateTreeView()
            UpdateDataGridColumns()
            EnsureInitialPreview()
        Catch ex As Exception
            ' Background loads fail silently; only a load the user started shows the error.
            If userInitiated Then
                MessageBox.Show("加载成本库失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Finally
            ' Runs on success and failure alike, so the busy flag is always released.
            HideLoading()
            SetToolbarBusy(False)
        End Try
    End Sub

    ''' <summary>清空当前选中（含树的选中节点），使重建后的树按首个节点预览。</summary>
    Private Sub ResetSelection()
        _selectedNode = Nothing
        _selectedFileNode = Nothing
        _currentItems.Clear()
        ' The flag is raised around the programmatic deselect so that code checking
        ' _suppressTreeSelect can ignore it; Finally lowers it even if the assignment throws.
        _suppressTreeSelect = True
        Try
            treeView.SelectedNode = Nothing
        Finally
            _suppressTreeSelect = False
        End Try
    End Sub

    Private Sub ApplySnapshot(ByVal snapshot As LoadSnapshot)
        ' With no snapshot only the data is reset; writeback mode, header row and mappings keep
        ' their current values.
        If snapshot Is Nothing Then
            _libraryData = New CostLibraryData()
            Return
        End If
        _libraryData = If(snapshot.Data, New CostLibraryData())
        Dim mode As WritebackMode
        ' The parse ignores case; unknown or empty text keeps the current mode.
        If [Enum].TryParse(If(snapshot.WritebackModeText, ""), True, mode) Then _writebackMode = mode
        ' A stored header row of zero or less keeps the current one.
        If snapshot.HeaderRowIndex > 0 Then _excelHeaderRowIndex = snapshot.HeaderRowIndex
        _quotaQuantityColumn = If(snapshot.QuotaQuantityColumn, "")
        _quotaMaterialLossColumn = If(snapshot.QuotaMaterialLossColumn, "")
        ' Header names and columns are replaced only when the snapshot has names; the column map
        ' is copied into a case-insensitive dictionary.
        If snapshot.ExcelHeaderNames IsNot Nothing AndAlso snapshot.ExcelHeaderNames.Count > 0 Then
            _excelHeaderNames = New List(Of String)(snapshot.ExcelHeaderNames)
            _excelHeaderColumns = New Dictionary(Of String, Integer)(If(snapshot.ExcelHeaderColumns, New Dictionary(Of String, Integer)()), StringComparer.OrdinalIgnoreCase)
        End If
        ApplyPerFileMapping(snapshot.PerFileMapping)
    End Sub

    Private Sub ApplyPerFileMapping(ByVal mapping As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String))))
        ' Always starts a fresh case-insensitive map, so Nothing leaves no mappings at all; file
        ' keys that differ only in case, such as "A.xlsx" and "a.xlsx", end as one entry holding
        ' the later one.
        _perFileMappingRows = New Dictionary(Of String, List(Of FieldMappingRow))(StringComparer.OrdinalIgnoreCase)
        If mapping Is Nothing Then Return
        For Each fileEntry In mapping
            Dim rows As New List(Of FieldMappingRow)()
            If fileEntry.Value IsNot Nothing Then
                For Each fieldEntry In fileEntry.Value
                    rows.Add(New FieldMappingRow() With {
                        .LibraryField = fieldEntry.Key,
                        .Enabled = fieldEntry.Value IsNot Nothing AndAlso fieldEntry.Value.Item1,
                        .ExcelHeader = If(fieldEntry.Value Is Nothing, "", If(fieldEntry.Value.Item2, ""))})
                Next
            End If
            _perFileMappingRows(If(fileEntry.Key, "")) = rows
        Next
    End Sub

    ''' <summary>
    ''' Inverse of ApplyPerFileMapping, used to fill the writeback settings cache.
    ''' </summary>
    Private Function BuildPerFileMappingCache() As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))
        Dim result As New Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))(StringComparer.OrdinalIgnoreCase)
        For Each fileEntry In _perFileMappingRows
            Dim inner As New Dictionary(Of String, Tuple(Of Boolean, String))(StringComparer.OrdinalIgnoreCase)
            If fileEntry.Value IsNot Nothing Then
                For Each row In fileEntry.Value
                    ' Rows without a field name are dropped; a repeated field name, compared
                    ' without case, keeps the last row.
                    If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.LibraryField) Then Continue For
                    inner(row.LibraryField) = Tuple.Create(row.Enabled, If(row.ExcelHeader, ""))
                Next
            End If
            result(fileEntry.Key) = inner
        Next
        Return result
    End Function

    Private Sub BtnImport_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Ignored while another toolbar action is running.
        If _toolbarBusy Then Return
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Excel 文件|*.xlsx;*.xlsm;*.xls"
            dlg.Title = "导入成本库表格"
            dlg.Multiselect = True
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Dim message = ImportFiles(dlg.FileNames)
            If Not String.IsNullOrWhiteSpace(message) Then
                MessageBox.Show(message, "导入", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' 读取每个文件的第一个工作表并按文件名加入（同名文件替换旧的），然后刷新界面并保存。返回结果说明。
    ''' </summary>
    Friend Function ImportFiles(ByVal filePaths As IEnumerable(Of String)) As String
        Dim imported As New List(Of String)()
        Dim failed As New List(Of String)()
        SetToolbarBusy(True)
        ShowLoading("正在导入表格...")
        Try
            ' Nothing is treated as an empty list.
            For Each filePath In If(filePaths, Enumerable.Empty(Of String)())
                Dim fileName = Path.GetFileName(filePath)
                ' Each file has its own Try, so an unreadable file is listed as failed and the
                ' rest still import.
                Try
                    Dim table = ReadTableFromExcelFile(filePath)
                    Dim fileNode = BuildFileNodeFromTable(table, fileName)
                    ' A file with the same name, ignoring case, replaces the old node in place and
                    ' keeps its position in the list.
                    Dim existingIndex = _libraryData.FileNodes.FindIndex(Function(f) f IsNot Nothing AndAlso String.Equals(f.FileName, fileName, StringComparison.OrdinalIgnoreCase))
                    If existingIndex >= 0 Then
                        _libraryData.FileNodes(existingIndex) = fileNode
                    Else
                        _libraryData.FileNodes.Add(fileNode)
                    End If
                    imported.Add(fileName)
                Catch ex As Exception
                    failed.Add(fileName & "：" & ex.Message)
                End Try
            Next
            ' Merge, save and refresh happen only if at least one file imported; if every file
            ' failed, the library is left as it was.
            If imported.Count > 0 Then
                RebuildMergedHeadersAndRootNodesFromFiles()
                SaveDataToFile()
                ResetSelection()
                UpdateTreeView()
                UpdateDataGridColumns()
                EnsureInitialPreview()
            End If
        Finally
            HideLoading()
            SetToolbarBusy(False)
        End Try

        Dim lines As New List(Of String)()
        ' Example: two successes give "已导入 2 个文件：a.xlsx、b.xlsx"; failures follow on their own
        ' lines, each with its reason.
        If imported.Count > 0 Then lines.Add("已导入 " & imported.Count.ToString() & " 个文件：" & String.Join("、", imported))
        If failed.Count > 0 Then lines.Add("导入失败：" & vbCrLf & String.Join(vbCrLf, failed))
        Return String.Join(vbCrLf, lines)
    End Function

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _toolbarBusy Then Return
        Try
            ' Success is reported only if SaveDataToFile does not throw.
            SaveDataToFile()
            MessageBox.Show("成本库已保存。", "保存", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("保存失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnExportXml_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _toolbarBusy Then Return
        Using dlg As New SaveFileDialog()
            dlg.Filter = "XML 文件|*.xml"
            dlg.Title = "导出成本库"
            dlg.FileName = "CostLibraryData.xml"
            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Try
                ExportToXml(dlg.FileName)
                MessageBox.Show("已导出：" & dlg.FileName, "导出", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("导出失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

#End Region

#Region "Excel 表头 / 选区联动"

    ''' <summary>
    ''' 从活动工作表的表头行读取列名与列号；refresh 为 False 且已有列名时不重读。读不到任何列名时保留原有列名。
    ''' </summary>
    Private Sub EnsureExcelColumnOptions(ByVal refresh As Boolean)
        ' With refresh False and headers already mapped this returns at once; DoWriteback and the
        ' settings dialog pass True to reread.
        If Not refresh AndAlso _excelHeaderColumns IsNot Nothing AndAlso _excelHeaderColumns.Count > 0 Then Return
        If _excelApp Is Nothing Then Return
        Try
            Dim ws = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
            If ws Is Nothing Then Return
            ' Header rows below 1 read row 1.
            Dim headerRow = Math.Max(1, _excelHeaderRowIndex)
            Dim used = ws.UsedRange
            ' The last used column is the first used column plus the used column count minus one;
            ' at most 512 columns are scanned.
            Dim lastCol = CInt(used.Column) + CInt(used.Columns.Count) - 1
            Dim names As New List(Of String)()
            Dim columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = 1 To Math.Min(lastCol, 512)
                Dim text = Convert.ToString(DirectCast(ws.Cells(headerRow, c), Excel.Range).Value2).Trim()
                ' Blank headers are skipped, and a repeated name, compared without case, keeps its
                ' first column: 单价 in C and again in F maps to 3.
                If String.IsNullOrWhiteSpace(text) OrElse columns.ContainsKey(text) Then Continue For
                names.Add(text)
                columns(text) = c
            Next
            ' A header row with no text keeps the previous names and columns; any Excel error is
            ' swallowed the same way.
            If names.Count = 0 Then Return
            _excelHeaderNames = names
            _excelHeaderColumns = columns
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 把保存的列引用（表头名，或列字母如 "F"）解析为当前表头名；解析不到时原样返回（去空白）。
    ''' </summary>
    Private Function ResolveSavedExcelColumnRef(ByVal savedRef As String, ByVal headerColumns As Dictionary(Of String, Integer)) As String
        Dim refText = If(savedRef, "").Trim()
        If refText.Length = 0 Then Return ""
        ' Nothing means the current header map is used.
        Dim columns = If(headerColumns, _excelHeaderColumns)
        If columns Is Nothing Then Return refText
        ' A name match wins and returns the key as stored, e.g. saved "qty" gives "Qty".
        If columns.ContainsKey(refText) Then Return columns.Keys.First(Function(k) String.Equals(k, refText, StringComparison.OrdinalIgnoreCase))
        ' One to three ASCII letters are read as a column letter: "F" becomes 6 and resolves to
        ' the header found in column 6; if there is none, "F" is returned unchanged.
        If refText.All(Function(ch) (ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "a"c AndAlso ch <= "z"c)) AndAlso refText.Length <= 3 Then
            Dim colNumber = ColumnLettersToNumber(refText)
            For Each kv In columns
                If kv.Value = colNumber Then Return kv.Key
            Next
        End If
        Return refText
    End Function

    Private Function GetCurrentFileKey() As String
        ' The file node selected in the tree wins, then the file that owns the selected cost node,
        ' then that node's own FileName.
        If _selectedFileNode IsNot Nothing Then Return If(_selectedFileNode.FileName, "")
        Dim owner = FindFileNodeForCostNode(_selectedNode)
        If owner IsNot Nothing Then Return If(owner.FileName, "")
        If _selectedNode IsNot Nothing Then Return If(_selectedNode.FileName, "")
        Return ""
    End Function

    ''' <summary>取某文件的字段映射；没有该文件的映射时用通用映射（键 ""）。</summary>
    Private Function GetMappingRowsForFile(ByVal fileKey As String) As List(Of FieldMappingRow)
        Dim rows As List(Of FieldMappingRow) = Nothing
        ' A file's own rows are used only when the list is non-empty; otherwise the shared rows
        ' under "" apply, or else a new empty list that is not stored.
        If _perFileMappingRows.TryGetValue(If(fileKey, ""), rows) AndAlso rows IsNot Nothing AndAlso rows.Count > 0 Then Return rows
        If _perFileMappingRows.TryGetValue("", rows) AndAlso rows IsNot Nothing Then Return rows
        Return New List(Of FieldMappingRow)()
    End Function

    Private Sub AttachExcelSelectionEvent()
        ' The handler field doubles as the subscribed flag, so repeated calls do not subscribe
        ' twice.
        If _excelApp Is Nothing OrElse _selectionChangeHandler IsNot Nothing Then Return
        Try
            _selectionChangeHandler = New Excel.AppEvents_SheetSelectionChangeEventHandler(AddressOf ExcelApp_SheetSelectionChange)
            AddHandler _excelApp.SheetSelectionChange, _selectionChangeHandler
        Catch
            ' On failure the field is cleared so that a later call can try again.
            _selectionChangeHandler = Nothing
        End Try
    End Sub

    Private Sub DetachExcelSelectionEvent()
        If _excelApp Is Nothing OrElse _selectionChangeHandler Is Nothing Then
            ' Clears the field even when nothing was subscribed, so the flag and the subscription
            ' stay in step.
            _selectionChangeHandler = Nothing
            Return
        End If
        Try
            RemoveHandler _excelApp.SheetSelectionChange, _selectionChangeHandler
        Catch
        End Try
        _selectionChangeHandler = Nothing
    End Sub

    ''' <summary>自动筛选：选中单元格的文字填入明细筛选框（用户正在编辑筛选框时不动）。</summary>
    Private Sub ExcelApp_SheetSelectionChange(ByVal sh As Object, ByVal target As Excel.Range)
        If Not _autoFilterEnabled OrElse _itemFilterUserEditing OrElse target Is Nothing Then Return
        Dim text As String = ""
        Try
            ' Only the top-left cell of the selection is used.
            text = Convert.ToString(DirectCast(target.Cells(1, 1), Excel.Range).Value2).Trim()
        Catch
            Return
        End Try
        Dim number As Double
        ' Blank and numeric cells are skipped, so selecting a quantity such as 12.5 leaves the
        ' filter alone while a text cell replaces it.
        If String.IsNullOrWhiteSpace(text) OrElse Double.TryParse(text, number) Then Return
        ' The text box is updated through RunOnUI, and only while it exists and is enabled.
        RunOnUI(Sub()
                    If txtItemFilter Is Nothing OrElse Not txtItemFilter.Enabled Then Return
                    txtItemFilter.ForeColor = Color.FromArgb(50, 50, 50)
                    txtItemFilter.Text = text
                End Sub)
    End Sub

#End Region

#Region "写回"

    ''' <summary>
    ''' 双击明细行写回到 Excel 当前选区：多列模式按字段映射累加写入各列；定额模式在父项下插入定额子项行。
    ''' </summary>
    Private Sub DoWriteback(ByVal e As MouseEventArgs)
        If _writebackMode = WritebackMode.None Then Return
        Dim hit = dataGrid.HitTest(e.X, e.Y)
        ' Clicks on the column header row (-1) or past the loaded items do nothing.
        If hit.RowIndex < 0 OrElse hit.RowIndex >= _currentItems.Count Then Return
        Dim item = _currentItems(hit.RowIndex)

        ' Headers are always reread so the mapping resolves against the sheet as it is now.
        EnsureExcelColumnOptions(True)
        If Not IsWritebackReady() Then
            MessageBox.Show("请先完成写回设置（表头行、字段映射" & If(_writebackMode = WritebackMode.Quota, "、工程量列和材料损耗列", "") & "）。", "写回", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ShowWritebackSettingsDialog()
            Return
        End If

        ' A selection that is not a range, such as a shape, gives Nothing.
        Dim selection = TryCast(_excelApp.Selection, Excel.Range)
        If selection Is Nothing Then
            MessageBox.Show("请先在 Excel 中选中要写入的行。", "写回", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim mappedColumns As New List(Of Tuple(Of Integer, String))()
        ' Each enabled mapping row becomes one (column, value) pair; rows whose saved header no
        ' longer resolves to a column in the current header map are skipped.
        For Each row In GetMappingRowsForFile(GetCurrentFileKey())
            If row Is Nothing OrElse Not row.Enabled Then Continue For
            Dim header = ResolveSavedExcelColumnRef(row.ExcelHeader, Nothing)
            Dim column As Integer
            If String.IsNullOrWhiteSpace(header) OrElse Not _excelHeaderColumns.TryGetValue(header, column) OrElse column <= 0 Then Continue For
            mappedColumns.Add(Tuple.Create(column, item(row.LibraryField)))
        Next

        If _writebackMode = WritebackMode.Quota Then
            Dim values = mappedColumns.Select(Function(m) New CostLibraryQuotaWritebackValue() With {.ColumnIndex = m.Item1, .Value = m.Item2}).ToList()
            ' The quantity and loss columns go through the same name-or-letter resolution as the
            ' mapped headers.
            Dim qtyColumn = _excelHeaderColumns(ResolveSavedExcelColumnRef(_quotaQuantityColumn, Nothing))
            Dim lossColumn = _excelHeaderColumns(ResolveSavedExcelColumnRef(_quotaMaterialLossColumn, Nothing))
            Dim quotaResult = CostLibraryQuotaWritebackService.Execute(_excelApp, selection, values, qtyColumn, lossColumn)
            If Not quotaResult.IsSuccess Then
                MessageBox.Show(quotaResult.Message, quotaResult.MessageTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' Quota mode ends here, and the multi-column path below is not run.
            Return
        End If

        Dim ws = selection.Worksheet
        Dim firstRow = CInt(selection.Row)
        Dim lastRow = firstRow + CInt(selection.Rows.Count) - 1
        ' Only the first selected row is checked: with header row 3, selecting rows 3 to 5 is
        ' refused and rows 4 to 6 are written.
        If firstRow <= _excelHeaderRowIndex Then
            MessageBox.Show("请选中表头行以下的数据行。", "写回", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim operations As New List(Of CostLibraryCellWritebackOperation)()
        ' There is one operation per selected row and mapped column: 3 rows with 2 mapped columns
        ' give 6 writes, all passed in one call.
        For r As Integer = firstRow To lastRow
            For Each m In mappedColumns
                operations.Add(New CostLibraryCellWritebackOperation() With {
                    .TargetCell = DirectCast(ws.Cells(r, m.Item1), Excel.Range),
                    .Value = m.Item2})
            Next
        Next
        Dim result = CostLibraryCellWritebackService.Execute(operations, "成本库-双击写回")
        ' A message is shown on failure or whenever the service returns text; the icon follows
        ' success.
        If Not result.IsSuccess OrElse Not String.IsNullOrWhiteSpace(result.Message) Then
            MessageBox.Show(If(String.IsNullOrWhiteSpace(result.Message), "写入失败。", result.Message), "写回", MessageBoxButtons.OK, If(result.IsSuccess, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        End If
    End Sub

    ''' <summary>写回设置：模式、表头行、定额模式的工程量/材料损耗列、当前文件的字段映射。确定后保存。</summary>
    Private Sub ShowWritebackSettingsDialog()
        ' Headers are reread so the choices in the dialog match the active sheet.
        EnsureExcelColumnOptions(True)
        Dim fileKey = GetCurrentFileKey()
        Using dlg = CreateWritebackSettingsDialog(fileKey)
            ' _settingsDialog refers to the dialog only while it is shown; Finally clears it even
            ' if applying or saving throws.
            _settingsDialog = dlg
            Try
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ' Settings are applied and saved only on OK; Cancel leaves everything as it
                    ' was.
                    ApplyWritebackSettingsDialog(dlg, fileKey)
                    SaveDataToFile()
                End If
            Finally
                _settingsDialog = Nothing
            End Try
        End Using
    End Sub

    Private Function CreateWritebackSettingsDialog(ByVal fileKey As String) As Form
        Dim dlg As New Form()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(dlg, "写回设置", New Size(620, 520), New Size(520, 420), Nothing, True, True)
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(14), .BackColor = Color.White}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim cmbMode As New ComboBox() With {.Name = "cmbMode", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
        cmbMode.Items.AddRange(New Object() {"不写回", "多列写回", "定额模式"})
        ' Combo positions map to modes as 0 None, 2 Quota and anything else MultiColumn;
        ' ApplyWritebackSettingsDialog uses the same mapping in reverse.
        cmbMode.SelectedIndex = If(_writebackMode = WritebackMode.None, 0, If(_writebackMode = WritebackMode.Quota, 2, 1))
        ' The header row is clamped to 1..1000 to fit the control, so a stored 0 shows as 1.
        Dim nudHeaderRow As New NumericUpDown() With {.Name = "nudHeaderRow", .Minimum = 1, .Maximum = 1000, .Value = Math.Max(1, Math.Min(1000, _excelHeaderRowIndex)), .Width = 80}
        ' The leading "" lets a combo mean "no column".
        Dim headerChoices = New Object() {""}.Concat(_excelHeaderNames.Cast(Of Object)()).ToArray()
        Dim cmbQty As New ComboBox() With {.Name = "cmbQty", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        cmbQty.Items.AddRange(headerChoices)
        ' The saved reference is resolved to the current header name, so a saved letter such as
        ' "F" shows as that column's header.
        cmbQty.SelectedItem = ResolveSavedExcelColumnRef(_quotaQuantityColumn, Nothing)
        Dim cmbLoss As New ComboBox() With {.Name = "cmbLoss", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        cmbLoss.Items.AddRange(headerChoices)
        cmbLoss.SelectedItem = ResolveSavedExcelColumnRef(_quotaMaterialLossColumn, Nothing)

        Dim grid As New DataGridView() With {.Name = "gridMapping", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False}
        WinFormsDialogHelper.ApplyFeatureDataGridStyle(grid)
        grid.ReadOnly = False
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Enabled", .HeaderText = "启用", .Width = 50})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "LibraryField", .HeaderText = "知识库字段", .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        Dim excelColumn As New DataGridViewComboBoxColumn() With {.Name = "ExcelHeader", .HeaderText = "Excel 列", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        excelColumn.Items.AddRange(headerChoices)
        grid.Columns.Add(excelColumn)

        Dim saved = GetMappingRowsForFile(fileKey)
        ' Fields come from the selected file's own headers when it has any, otherwise from the
        ' merged library headers.
        Dim fileHeaders = If(_selectedFileNode IsNot Nothing AndAlso _selectedFileNode.Headers.Count > 0, _selectedFileNode.Headers, _libraryData.Headers)
        For Each field In fileHeaders
            Dim savedRow = saved.FirstOrDefault(Function(r) r IsNot Nothing AndAlso String.Equals(r.LibraryField, field, StringComparison.OrdinalIgnoreCase))
            ' Without a saved row, a field whose name is also an Excel header is mapped to that
            ' header; otherwise the saved header is resolved.
            Dim header = If(savedRow Is Nothing, If(_excelHeaderColumns.ContainsKey(field), ResolveSavedExcelColumnRef(field, Nothing), ""), ResolveSavedExcelColumnRef(savedRow.ExcelHeader, Nothing))
            ' A combo cell may hold only a listed item, so a header not among the choices becomes
            ' "".
            If Not excelColumn.Items.Contains(header) Then header = ""
            ' New rows are enabled only when a header was matched; saved rows keep their own flag.
            grid.Rows.Add(If(savedRow Is Nothing, header.Length > 0, savedRow.Enabled), field, header)
        Next

        AddSettingsRow(root, "写回模式", cmbMode, 34)
        AddSettingsRow(root, "Excel 表头行", nudHeaderRow, 34)
        AddSettingsRow(root, "工程量列", cmbQty, 34)
        AddSettingsRow(root, "材料损耗列", cmbLoss, 34)
        ' Height 0 gives the grid a percent row that takes the space left over.
        AddSettingsRow(root, "字段映射", grid, 0)

        Dim footer As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .BackColor = Color.White}
        Dim btnOk = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        Dim btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnOk.Size = New Size(92, 28)
        btnCancel.Size = New Size(92, 28)
        ' These DialogResult values close the dialog when the buttons are clicked.
        btnOk.DialogResult = DialogResult.OK
        btnCancel.DialogResult = DialogResult.Cancel
        ' In a right-to-left flow the first control added sits rightmost, so 确定 ends up to the
        ' left of 取消.
        footer.Controls.Add(btnCancel)
        footer.Controls.Add(btnOk)
        ' The footer row is added after the settings rows and spans both columns.
        Dim footerRow = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        root.Controls.Add(footer, 0, footerRow)
        root.SetColumnSpan(footer, 2)
        dlg.Controls.Add(root)
        ' Enter presses 确定 and Esc presses 取消.
        dlg.AcceptButton = btnOk
        dlg.CancelButton = btnCancel
        Return dlg
    End Function

    Private Shared Sub AddSettingsRow(ByVal root As TableLayoutPanel, ByVal labelText As String, ByVal control As Control, ByVal height As Single)
        Dim row = root.RowCount
        root.RowCount += 1
        root.RowStyles.Add(If(height > 0, New RowStyle(SizeType.Absolute, height), New RowStyle(SizeType.Percent, 100)))
        root.Controls.Add(New Label() With {.Text = labelText, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, row)
        root.Controls.Add(control, 1, row)
    End Sub

    Private Sub ApplyWritebackSettingsDialog(ByVal dlg As Form, ByVal fileKey As String)
        ' Controls are found by the names given in CreateWritebackSettingsDialog; Find with True
        ' searches nested containers.
        Dim cmbMode = DirectCast(dlg.Controls.Find("cmbMode", True)(0), ComboBox)
        Dim nudHeaderRow = DirectCast(dlg.Controls.Find("nudHeaderRow", True)(0), NumericUpDown)
        Dim cmbQty = DirectCast(dlg.Controls.Find("cmbQty", True)(0), ComboBox)
        Dim cmbLoss = DirectCast(dlg.Controls.Find("cmbLoss", True)(0), ComboBox)
        Dim grid = DirectCast(dlg.Controls.Find("gridMapping", True)(0), DataGridView)

        _writebackMode = If(cmbMode.SelectedIndex = 0, WritebackMode.None, If(cmbMode.SelectedIndex = 2, WritebackMode.Quota, WritebackMode.MultiColumn))
        ' The comparison is made before the assignment, so the header map is reread below only
        ' when the row really changed.
        Dim headerRowChanged = CInt(nudHeaderRow.Value) <> _excelHeaderRowIndex
        _excelHeaderRowIndex = CInt(nudHeaderRow.Value)
        ' With no selection, Convert.ToString gives "".
        _quotaQuantityColumn = Convert.ToString(cmbQty.SelectedItem)
        _quotaMaterialLossColumn = Convert.ToString(cmbLoss.SelectedItem)
        Dim rows As New List(Of FieldMappingRow)()
        For Each gridRow As DataGridViewRow In grid.Rows
            ' An unset check box cell counts as disabled.
            rows.Add(New FieldMappingRow() With {
                .Enabled = Convert.ToBoolean(If(gridRow.Cells("Enabled").Value, False)),
                .LibraryField = Convert.ToString(gridRow.Cells("LibraryField").Value),
                .ExcelHeader = Convert.ToString(gridRow.Cells("ExcelHeader").Value)})
        Next
        ' The grid replaces this file's whole mapping; other files are untouched.
        _perFileMappingRows(If(fileKey, "")) = rows
        ' Runs after the new header row is stored, so the reread uses it.
        If headerRowChanged Then EnsureExcelColumnOptions(True)
    End Sub

#End Region

    ''' <summary>模糊筛选的一条命中：条目、所属节点、得分和原始顺序。</summary>
    Private NotInheritable Class FuzzyItemMatch
        Public Property Item As CostItem
        Public Property Node As CostNode
        Public Property Score As Double
        Public Property OriginalOrder As Integer
    End Class

End Class
