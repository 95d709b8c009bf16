' Backs the cost-library mode of the control, covering the tree, the item grid, the toolbar,
' saving and Excel writeback. The tree is built either filtered by node name or lazily, with
' placeholder children expanded on demand. RefreshCurrentItems fills _currentItems and
' _itemToNodeMap, either from a fuzzy search or from the selected subtree. RenderCurrentItems then
' snapshots the column names so the virtual-mode grid can pull each cell through
' DataGrid_CellValueNeeded. Search text and fuzzy candidates are cached per item and per text, so
' repeated searches do not re-prepare them.
Imports System.ComponentModel
Imports Cost.知识库.成本库
Imports InteropExcel = Microsoft.Office.Interop.Excel

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

#Region "成本库模式"

    ' 知识库数据

    ' 当前显示的明细

    ' 当前选中的节点

    ' ─── 结构缓存（跳过重复解析）───

    ' ─── 控件 ───

    Private Function CreateTreeNodeFiltered(ByVal node As CostNode, ByVal filterText As String) As TreeNode
        ' A null node produces no tree node, so the caller's child loop simply skips it.
        If node Is Nothing Then Return Nothing
        ' A blank filter makes every node match itself, so the whole subtree is copied; otherwise
        ' the node's own name must contain the filter, ignoring case.
        Dim selfMatch As Boolean = If(
            Not String.IsNullOrWhiteSpace(filterText),
            FuzzyMatchIgnoreCase(If(node.Name, ""), filterText),
            True)

        ' A node that fails the filter stays Nothing unless a descendant matches, in which case it
        ' is created below as an ancestor so the match stays reachable. For example, with filter
        ' "pipe", "Plumbing" fails but its child "Pipe fittings" matches, so "Plumbing" is kept as
        ' the child's parent.
        Dim tn As TreeNode = Nothing
        If selfMatch Then tn = New TreeNode(If(node.Name, "")) With {.Tag = node}
        If node.Children IsNot Nothing Then
            For Each child As CostNode In node.Children
                Dim childNode = CreateTreeNodeFiltered(child, filterText)
                If childNode IsNot Nothing Then
                    If tn Is Nothing Then tn = New TreeNode(If(node.Name, "")) With {.Tag = node}
                    tn.Nodes.Add(childNode)
                End If
            Next
        End If
        ' Nothing means neither this node nor any descendant matched, which prunes the whole
        ' branch.
        Return tn
    End Function

    ''' <summary>
    ''' Expands a node lazily by swapping its placeholder child for real child nodes built by
    ''' CreateTreeNodeLazy.
    ''' </summary>
    Private Sub TreeView_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs)
        Dim parentNode = e.Node
        If parentNode Is Nothing OrElse parentNode.Nodes.Count = 0 Then Exit Sub
        ' Only a node whose single child carries LAZY_DUMMY_TAG is rebuilt, so expanding an
        ' already populated node again changes nothing.
        If parentNode.Nodes.Count <> 1 OrElse Not (TypeOf parentNode.Nodes(0).Tag Is String AndAlso CStr(parentNode.Nodes(0).Tag) = LAZY_DUMMY_TAG) Then Exit Sub

        Dim cn As CostNode = TryCast(parentNode.Tag, CostNode)
        If cn Is Nothing OrElse cn.Children Is Nothing Then Exit Sub
        ' EndUpdate sits in Finally so tree redrawing resumes even if building a child throws.
        treeView.BeginUpdate()
        Try
            parentNode.Nodes.Clear()
            For Each child In cn.Children
                Dim childNode = CreateTreeNodeLazy(child, 0, 2)
                If childNode IsNot Nothing Then parentNode.Nodes.Add(childNode)
            Next
        Finally
            treeView.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the file that owns a node, first by a case-insensitive FileName match and then by
    ''' searching every file's tree for the same object.
    ''' </summary>
    Private Function FindFileNodeForCostNode(ByVal target As CostNode) As FileNode
        If target Is Nothing OrElse _libraryData Is Nothing OrElse _libraryData.FileNodes Is Nothing Then
            Return Nothing
        End If

        ' If FileName is set but matches no file entry, the code falls through to the slower tree
        ' search instead of giving up.
        If Not String.IsNullOrWhiteSpace(target.FileName) Then
            For Each fileEntry In _libraryData.FileNodes
                If fileEntry IsNot Nothing AndAlso String.Equals(fileEntry.FileName, target.FileName, StringComparison.OrdinalIgnoreCase) Then
                    Return fileEntry
                End If
            Next
        End If

        For Each fileEntry In _libraryData.FileNodes
            If fileEntry IsNot Nothing AndAlso fileEntry.RootNodes IsNot Nothing AndAlso ContainsNodeRecursive(fileEntry.RootNodes, target) Then
                Return fileEntry
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search by reference identity, so a different node with identical name and data
    ''' is not counted as found.
    ''' </summary>
    Private Function ContainsNodeRecursive(ByVal nodes As IEnumerable(Of CostNode), ByVal target As CostNode) As Boolean
        If nodes Is Nothing Then Return False
        For Each node In nodes
            If ReferenceEquals(node, target) Then Return True
            If node.Children IsNot Nothing AndAlso ContainsNodeRecursive(node.Children, target) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A maxRows of zero or less means no limit.
    ''' </summary>
    Private Sub RefreshCurrentItems(Optional ByVal maxRows As Integer = -1)
        ' 清空 DataGridView 和绑定
        dataGrid.RowCount = 0
        _currentItems.Clear()
        _itemToNodeMap.Clear()

        ' Text equal to the placeholder counts as no filter.
        Dim itemFilterText As String = GetEffectiveFilterText(txtItemFilter, ItemFilterPlaceholder)
        Dim remaining As Integer = If(maxRows <= 0, Integer.MaxValue, maxRows)

        ' With a filter, the search covers every root when nothing is selected, or only the
        ' selected subtree otherwise. With no filter and no selection, the grid stays empty.
        If Not String.IsNullOrWhiteSpace(itemFilterText) Then
            Dim query = CostLibraryFuzzyMatcher.CreateQuery(itemFilterText)
            Dim matches As New List(Of FuzzyItemMatch)()
            Dim originalOrder As Integer = 0

            If _selectedNode Is Nothing Then
                For Each rootNode In _libraryData.RootNodes
                    CollectFuzzyMatches(rootNode, query, matches, originalOrder)
                Next
            Else
                CollectFuzzyMatches(_selectedNode, query, matches, originalOrder)
            End If

            ' Sorts by score from high to low, and equal scores keep tree order through
            ' OriginalOrder because List.Sort is not stable.
            matches.Sort(Function(leftMatch, rightMatch)
                             Dim scoreCompare = rightMatch.Score.CompareTo(leftMatch.Score)
                             If scoreCompare <> 0 Then Return scoreCompare
                             Return leftMatch.OriginalOrder.CompareTo(rightMatch.OriginalOrder)
                         End Function)

            ' The row limit is applied after sorting, so the highest-scoring matches are the ones
            ' kept.
            For Each itemMatch In matches
                If remaining <= 0 Then Exit For
                _currentItems.Add(itemMatch.Item)
                _itemToNodeMap(itemMatch.Item) = itemMatch.Node
                remaining -= 1
            Next
        ElseIf _selectedNode IsNot Nothing Then
            ' An empty filter is passed, so every item in the selected subtree is added in
            ' depth-first order until remaining reaches zero.
            AddAllItemsRecursiveFiltered(_selectedNode, "", remaining)
        End If

        RenderCurrentItems()  ' 设置行数并触发 CellValueNeeded 填充
    End Sub

    ''' <summary>
    ''' originalOrder is passed ByRef and counts every item visited, matched or not, so tie-breaking
    ''' reflects position in the whole traversal.
    ''' </summary>
    Private Sub CollectFuzzyMatches(ByVal node As CostNode,
                                    ByVal query As CostLibraryFuzzyQuery,
                                    ByVal matches As List(Of FuzzyItemMatch),
                                    ByRef originalOrder As Integer)
        If node Is Nothing OrElse query Is Nothing Then Return

        If node.Items IsNot Nothing Then
            For Each item In node.Items
                Dim searchText = GetItemSearchText(item)
                Dim itemScore = CostLibraryFuzzyMatcher.Score(query, GetFuzzyCandidate(searchText))
                ' An item's score is the best of three: its own text, the node name scaled by
                ' 0.92, and the name joined with the text. If the node name scores 1.0 and the
                ' item text 0.5, the item gets 0.92, just below an exact item hit.
                If Not String.IsNullOrWhiteSpace(node.Name) Then
                    Dim parentScore = CostLibraryFuzzyMatcher.Score(query, GetFuzzyCandidate(node.Name)) * 0.92
                    Dim combinedScore = CostLibraryFuzzyMatcher.Score(query, GetFuzzyCandidate(node.Name & " " & searchText))
                    itemScore = Math.Max(itemScore, Math.Max(parentScore, combinedScore))
                End If
                ' Items below the query's MinimumScore are dropped, but they still advance
                ' originalOrder.
                If itemScore >= query.MinimumScore Then
                    matches.Add(New FuzzyItemMatch() With {.Item = item, .Node = node, .Score = itemScore, .OriginalOrder = originalOrder})
                End If
                originalOrder += 1
            Next
        End If

        If node.Children IsNot Nothing Then
            For Each child In node.Children
                CollectFuzzyMatches(child, query, matches, originalOrder)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Search text is the item's non-blank field values joined by spaces, in the order Data
    ''' enumerates them.
    ''' </summary>
    Private Function GetItemSearchText(ByVal item As CostItem) As String
        If item Is Nothing OrElse item.Data Is Nothing Then Return ""
        Dim searchText As String = Nothing
        ' A cached string is returned on later calls even if item.Data has changed since.
        If _itemSearchTextCache.TryGetValue(item, searchText) Then Return searchText

        searchText = String.Join(" ", item.Data.Values.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))
        _itemSearchTextCache(item) = searchText
        Return searchText
    End Function

    ''' <summary>
    ''' Null text is keyed as an empty string, and a node name shared by many items is turned into a
    ''' candidate only once.
    ''' </summary>
    Private Function GetFuzzyCandidate(ByVal candidateText As String) As CostLibraryFuzzyCandidate
        Dim key As String = If(candidateText, "")
        Dim candidate As CostLibraryFuzzyCandidate = Nothing
        If _fuzzyCandidateCache.TryGetValue(key, candidate) Then Return candidate

        candidate = CostLibraryFuzzyMatcher.CreateCandidate(key)
        _fuzzyCandidateCache(key) = candidate
        Return candidate
    End Function

    ''' <summary>
    ''' remaining is shared ByRef through the recursion, so the limit is global across the subtree,
    ''' and a node's own items come before its children's.
    ''' </summary>
    Private Sub AddAllItemsRecursiveFiltered(ByVal node As CostNode, ByVal itemFilterText As String, ByRef remaining As Integer)
        If remaining <= 0 OrElse node Is Nothing Then Return
        If node.Items IsNot Nothing Then
            For Each item In node.Items
                If remaining <= 0 Then Exit For
                ' A non-blank filter uses a plain substring test on field values rather than fuzzy
                ' scoring.
                If String.IsNullOrWhiteSpace(itemFilterText) OrElse CostItemMatches(item, itemFilterText) Then
                    _currentItems.Add(item)
                    _itemToNodeMap(item) = node
                    remaining -= 1
                End If
            Next
        End If
        If node.Children IsNot Nothing Then
            For Each child In node.Children
                If remaining <= 0 Then Exit For
                AddAllItemsRecursiveFiltered(child, itemFilterText, remaining)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The column names are snapshotted so CellValueNeeded can map a column index to the item key
    ''' of the same name.
    ''' </summary>
    Private Sub RenderCurrentItems()
        _columnNames.Clear()
        For Each col As DataGridViewColumn In dataGrid.Columns
            _columnNames.Add(col.Name)
        Next
        ' RowCount = 0 before, now set to actual count → CellValueNeeded fires for each visible cell
        dataGrid.RowCount = _currentItems.Count
        ' A repaint is forced only when there are rows to show.
        If _currentItems.Count > 0 Then
            dataGrid.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Supplies cell values for the virtual grid. Out-of-range indexes return no value, and any
    ''' exception during lookup is swallowed, so the cell just stays blank.
    ''' </summary>
    Private Sub DataGrid_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
        Try
            If e.RowIndex < 0 OrElse e.RowIndex >= _currentItems.Count Then Exit Sub
            If e.ColumnIndex < 0 OrElse e.ColumnIndex >= _columnNames.Count Then Exit Sub
            e.Value = _currentItems(e.RowIndex)(_columnNames(e.ColumnIndex))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True on the first field value containing the filter, ignoring case; null values
    ''' count as empty, and an item with no Data never matches a non-blank filter.
    ''' </summary>
    Private Function CostItemMatches(ByVal item As CostItem, ByVal filterText As String) As Boolean
        If item Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(filterText) Then Return True
        If item.Data Is Nothing Then Return False

        For Each kv In item.Data
            If If(kv.Value, "").IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The text is trimmed before comparing, and the placeholder check ignores case, so typing
    ''' exactly the placeholder text means no filter.
    ''' </summary>
    Private Function GetEffectiveFilterText(ByVal txt As TextBox, ByVal placeholder As String) As String
        If txt Is Nothing Then Return ""
        Dim trimmedText = If(txt.Text, "").Trim()
        If String.Equals(trimmedText, placeholder, StringComparison.OrdinalIgnoreCase) Then Return ""
        Return trimmedText
    End Function

    ''' <summary>
    ''' Despite the name, this is an ordinal substring test that ignores case. A blank filter always
    ''' matches, and blank input matches only a blank filter.
    ''' </summary>
    Private Function FuzzyMatchIgnoreCase(ByVal input As String, ByVal filterText As String) As Boolean
        If String.IsNullOrWhiteSpace(filterText) Then Return True
        If String.IsNullOrWhiteSpace(input) Then Return False
        Return input.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ' 行高切换
    Private Sub BtnAutoRowHeight_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Clicks are ignored while the toolbar is busy.
        If _toolbarBusy Then Exit Sub
        _autoRowHeightEnabled = Not _autoRowHeightEnabled
        ApplyPreviewRowHeightMode()
    End Sub

    ''' <summary>
    ''' Auto mode turns on wrapping and sizes only the displayed rows. Fixed mode restores a
    ''' 30-pixel template and resets the heights of only the rows currently shown.
    ''' </summary>
    Private Sub ApplyPreviewRowHeightMode()
        If dataGrid Is Nothing Then Exit Sub
        Try
            dataGrid.SuspendLayout()
            If _autoRowHeightEnabled Then
                dataGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
                dataGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            Else
                dataGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                dataGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
                dataGrid.RowTemplate.Height = 30
                Dim firstRow = dataGrid.FirstDisplayedScrollingRowIndex
                If firstRow >= 0 Then
                    Dim visCount = dataGrid.DisplayedRowCount(False)
                    ' The range runs one row past the fully visible count to cover a partly shown
                    ' row, clamped to the last row. With first row 10, 20 visible and 25 rows, it
                    ' resets rows 10 to 24.
                    Dim last = Math.Min(dataGrid.RowCount - 1, firstRow + visCount)

                    For r = firstRow To last
                        dataGrid.Rows(r).Height = 30
                    Next
                End If

            End If
            dataGrid.ResumeLayout()
        Catch
        End Try
    End Sub

    Private Sub BtnWritebackSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _toolbarBusy Then Exit Sub
        ShowWritebackSettingsDialog()
    End Sub

    Private Sub BtnToggleMode_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _toolbarBusy Then Exit Sub
        RaiseEvent RequestToggleMode(Me, EventArgs.Empty)
    End Sub

    Private Sub BtnLoad_Click(ByVal sender As Object, ByVal e As EventArgs)
        LoadDataAsync(True, True)
    End Sub

    ''' <summary>
    ''' The data and writeback settings are stored as one snapshot. Afterwards the in-memory cache
    ''' and the store's last-write time are updated, so a later load can tell that the stored data
    ''' matches _cachedData.
    ''' </summary>
    Private Sub SaveDataToFile()
        EnsureDataFolder()
        EnsureExcelColumnOptions(False)
        Dim mappingSnapshot = BuildPerFileMappingCache()
        Dim snapshot = CreateWritebackSettingsSnapshot(mappingSnapshot)
        snapshot.Data = _libraryData
        CostLibrarySqliteStore.SaveSnapshotState(snapshot)
        _cachedData = _libraryData
        _cachedLastWriteUtc = CostLibrarySqliteStore.GetStorageLastWriteUtc()
        ' The writeback cache receives the same mapping object that was saved, keeping the cache
        ' and the stored state in step.
        UpdateWritebackSettingsCache(mappingSnapshot)
    End Sub

    ''' <summary>
    ''' Header names and header columns are copied into new collections, so later edits to the live
    ''' fields do not change the snapshot; the column lookup ignores case.
    ''' </summary>
    Private Function CreateWritebackSettingsSnapshot(ByVal mappingSnapshot As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))) As LoadSnapshot
        Return New LoadSnapshot() With {
            .WritebackModeText = _writebackMode.ToString(),
            .HeaderRowIndex = _excelHeaderRowIndex,
            .PerFileMapping = mappingSnapshot,
            .ExcelHeaderNames = New List(Of String)(_excelHeaderNames),
            .ExcelHeaderColumns = New Dictionary(Of String, Integer)(_excelHeaderColumns, StringComparer.OrdinalIgnoreCase),
            .QuotaQuantityColumn = _quotaQuantityColumn,
            .QuotaMaterialLossColumn = _quotaMaterialLossColumn
        }
    End Function

    Private Sub UpdateWritebackSettingsCache(ByVal mappingSnapshot As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String))))
        _cachedWritebackMode = _writebackMode
        _cachedHeaderRowIndex = _excelHeaderRowIndex
        _cachedQuotaQuantityColumn = _quotaQuantityColumn
        _cachedQuotaMaterialLossColumn = _quotaMaterialLossColumn
        _cachedPerFileMapping = mappingSnapshot
    End Sub

    ''' <summary>
    ''' Writes a 成本库 root holding a 表头 list of 列 elements followed by one 节点 element per root node,
    ''' replacing any existing file at filePath.
    ''' </summary>
    Private Sub ExportToXml(ByVal filePath As String)
        Dim doc As New XDocument()
        Dim root As New XElement("成本库")

        ' 保存表头
        Dim headerEl As New XElement("表头")
        For Each h As String In _libraryData.Headers
            headerEl.Add(New XElement("列", h))
        Next
        root.Add(headerEl)

        ' 保存节点树
        For Each node As CostNode In _libraryData.RootNodes
            root.Add(CreateXmlElement(node))
        Next

        doc.Add(root)
        doc.Save(filePath)
    End Sub

    ''' <summary>
    ''' Children are written before the node's items. Each field becomes a 字段 element whose 名称
    ''' attribute holds the key, with null keys and values written as empty. Children and Items must
    ''' be non-null here.
    ''' </summary>
    Private Function CreateXmlElement(ByVal node As CostNode) As XElement
        Dim el As New XElement("节点", New XAttribute("层级", node.Level), New XAttribute("名称", If(node.Name, "")))

        ' 子节点
        For Each child As CostNode In node.Children
            el.Add(CreateXmlElement(child))
        Next

        ' 项目数据
        For Each item As CostItem In node.Items
            Dim itemEl As New XElement("项目")
            For Each kv In item.Data
                Dim fieldEl As New XElement("字段", If(kv.Value, ""))
                fieldEl.SetAttributeValue("名称", If(kv.Key, ""))
                itemEl.Add(fieldEl)
            Next
            el.Add(itemEl)
        Next

        Return el
    End Function

    ''' <summary>
    ''' The mode None is always ready. Any other mode needs the Excel header columns, plus at least
    ''' one enabled mapping row for the current file whose header resolves to non-blank text.
    ''' </summary>
    Private Function IsWritebackReady() As Boolean
        If _writebackMode = WritebackMode.None Then Return True
        EnsureExcelColumnOptions(False)
        If _excelHeaderColumns Is Nothing OrElse _excelHeaderColumns.Count = 0 Then Return False

        ' Quota mode also needs quantity and material-loss columns that both resolve to known
        ' headers and differ from each other, ignoring case.
        If _writebackMode = WritebackMode.Quota Then
            Dim qtyHeader = ResolveSavedExcelColumnRef(_quotaQuantityColumn, Nothing)
            Dim lossHeader = ResolveSavedExcelColumnRef(_quotaMaterialLossColumn, Nothing)
            If String.IsNullOrWhiteSpace(qtyHeader) OrElse Not _excelHeaderColumns.ContainsKey(qtyHeader) Then Return False
            If String.IsNullOrWhiteSpace(lossHeader) OrElse Not _excelHeaderColumns.ContainsKey(lossHeader) OrElse String.Equals(qtyHeader, lossHeader, StringComparison.OrdinalIgnoreCase) Then Return False
        End If

        Dim mappingRows = GetMappingRowsForFile(GetCurrentFileKey())
        If mappingRows Is Nothing OrElse mappingRows.Count = 0 Then Return False

        For Each row In mappingRows
            ' A null row resolves to an empty reference and is skipped.
            Dim headerRef = ResolveSavedExcelColumnRef(If(row Is Nothing, "", row.ExcelHeader), Nothing)
            If row IsNot Nothing AndAlso row.Enabled AndAlso Not String.IsNullOrWhiteSpace(headerRef) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Excel events are switched off during writeback and restored to their earlier value
    ''' afterwards. Each COM access has its own Try, so a failed read leaves restoreEnableEvents at
    ''' True.
    ''' </summary>
    Private Sub DataGrid_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If _excelApp Is Nothing Then Return
        Dim restoreEnableEvents As Boolean = True
        Try : restoreEnableEvents = _excelApp.EnableEvents : Catch : End Try
        Try : _excelApp.EnableEvents = False : Catch : End Try
        Try
            DoWriteback(e)
        Catch ex As Exception
            MessageBox.Show("写入失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try : _excelApp.EnableEvents = restoreEnableEvents : Catch : End Try
        End Try
    End Sub

#End Region
End Class
