' Loads a saved cost library from an XML file and shows it in the tree and grid.
' ReadSnapshotFromFile and the recursive ReadCostNode fill a LoadSnapshot (writeback settings,
' field mappings, Excel headers, headers, file nodes and root nodes) without touching any control.
' UpdateTreeView and ApplyTreeFilter turn _libraryData into TreeNodes: file nodes carry their
' FileNode and cost nodes their CostNode in Tag. TreeView_AfterSelect and EnsureInitialPreview
' read those tags to set _selectedFileNode and _selectedNode, rebuild the grid columns, then call
' RefreshCurrentItems. The filter timers delay re-filtering until a tick fires.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Cost.知识库.成本库

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

#Disable Warning IDE1006 ' 命名样式
#Enable Warning IDE1006 ' 命名样式

    '=============================
    ' 本地持久化文件路径
    '=============================

    '=============================
    ' 获取相关 Keywords 文件路径
    '=============================

    ' 主界面加载用：仅解析 XML 不创建任何 WinForms 控件，可在后台线程安全执行。
    Private Function ReadSnapshotFromFile() As LoadSnapshot
        ' Returns Nothing when no saved file exists, so callers must handle a null snapshot. The
        ' mapping dictionary compares file keys case-insensitively.
        If Not File.Exists(SaveFilePath) Then Return Nothing
        Dim snapshot As New LoadSnapshot With {
            .Data = New Cost.知识库.成本库.CostLibraryData(),
            .PerFileMapping = New Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))(StringComparer.OrdinalIgnoreCase)
        }
        ' The load sits outside every Try, so a read or XML parse failure reaches the caller
        ' instead of yielding a partial snapshot.
        Dim doc = XDocument.Load(SaveFilePath)

        ' Each of the three sections below has its own empty Catch. A fault in one keeps whatever
        ' that section already set and still lets the later sections load.
        Try
            Dim wb = doc.Root.Element("写回设置")
            If wb IsNot Nothing Then
                snapshot.WritebackModeText = If(wb.Element("模式")?.Value, "")
                Dim hStr = If(wb.Element("表头行")?.Value, "")
                ' If the text is empty or not a number, TryParse leaves HeaderRowIndex at 0.
                Integer.TryParse(hStr, snapshot.HeaderRowIndex)
                snapshot.QuotaQuantityColumn = If(wb.Element("工程量列")?.Value, "")
                snapshot.QuotaMaterialLossColumn = If(wb.Element("材料损耗列")?.Value, "")

                Dim fmEl = wb.Element("字段映射")
                If fmEl IsNot Nothing Then
                    Dim fileMapEls = fmEl.Elements("文件映射")
                    ' Accepts two layouts. One has 文件映射 groups keyed by their 文件 attribute. The
                    ' other has bare 映射 elements directly under 字段映射, stored below under the
                    ' empty-string key.
                    If fileMapEls IsNot Nothing AndAlso fileMapEls.Any() Then
                        For Each fEl In fileMapEls
                            ' A group without a 文件 attribute is keyed by "". A later group whose
                            ' key matches an earlier one, ignoring case, replaces it.
                            Dim fKey = If(fEl.Attribute("文件")?.Value, "")
                            Dim fInner As New Dictionary(Of String, Tuple(Of Boolean, String))(StringComparer.OrdinalIgnoreCase)
                            For Each mEl In fEl.Elements("映射")
                                Dim field = If(mEl.Attribute("字段")?.Value, "")
                                ' A mapping without a field name cannot be looked up, so it is
                                ' dropped.
                                If String.IsNullOrWhiteSpace(field) Then Continue For
                                ' Enabled unless the attribute is exactly "0". A missing
                                ' attribute, "1" or "false" all give True.
                                Dim en = (If(mEl.Attribute("启用")?.Value, "1") <> "0")
                                Dim ex = If(mEl.Attribute("列名")?.Value, "")
                                ' The placeholder "无" means no column and is stored as an empty
                                ' string.
                                If ex = "无" Then ex = ""
                                ' If a field name appears twice, the last entry wins.
                                fInner(field) = Tuple.Create(en, ex)
                            Next
                            snapshot.PerFileMapping(fKey) = fInner
                        Next
                    Else
                        Dim inner As New Dictionary(Of String, Tuple(Of Boolean, String))(StringComparer.OrdinalIgnoreCase)
                        For Each mEl In fmEl.Elements("映射")
                            Dim field = If(mEl.Attribute("字段")?.Value, "")
                            If String.IsNullOrWhiteSpace(field) Then Continue For
                            Dim en = (If(mEl.Attribute("启用")?.Value, "1") <> "0")
                            Dim ex = If(mEl.Attribute("列名")?.Value, "")
                            If ex = "无" Then ex = ""
                            inner(field) = Tuple.Create(en, ex)
                        Next
                        ' A flat mapping is stored only if at least one entry survives, so an
                        ' empty 字段映射 leaves PerFileMapping empty.
                        If inner.Count > 0 Then snapshot.PerFileMapping("") = inner
                    End If
                End If

                Dim hdEl = wb.Element("Excel表头")
                If hdEl IsNot Nothing Then
                    ' Both collections are assigned only when an Excel表头 element exists.
                    snapshot.ExcelHeaderNames = New List(Of String)()
                    snapshot.ExcelHeaderColumns = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                    For Each c In hdEl.Elements("列")
                        Dim nm = (c.Value & "").Trim()
                        If String.IsNullOrWhiteSpace(nm) Then Continue For
                        snapshot.ExcelHeaderNames.Add(nm)
                        Dim col As Integer = 0
                        ' A missing or non-numeric 列号 gives column 0.
                        Integer.TryParse(If(c.Attribute("列号")?.Value, "0"), col)
                        ' Every name goes into the list, but only the first column number is kept
                        ' for a duplicate. Two "单价" entries at columns 3 and 7 give a list with
                        ' both names and a map entry of 3.
                        If Not snapshot.ExcelHeaderColumns.ContainsKey(nm) Then
                            snapshot.ExcelHeaderColumns(nm) = col
                        End If
                    Next
                End If
            End If
        Catch
        End Try

        Try
            Dim masterHeaderElement = doc.Root.Element("表头")
            If masterHeaderElement IsNot Nothing Then
                For Each c In masterHeaderElement.Elements("列")
                    Dim name = If(c.Value, "")
                    ' Master header names are added as read, without trimming or a duplicate
                    ' check.
                    If Not String.IsNullOrWhiteSpace(name) Then snapshot.Data.Headers.Add(name)
                Next
            End If
        Catch
        End Try

        Try
            Dim filesElement = doc.Root.Element("文件列表")
            If filesElement IsNot Nothing Then
                For Each f In filesElement.Elements("文件")
                    ' A file element without 名称 is shown as "未命名文件".
                    Dim fileNode As New Cost.知识库.成本库.FileNode With {.FileName = If(f.Attribute("名称")?.Value, "未命名文件")}
                    Dim fileHeaderElement = f.Element("表头")
                    If fileHeaderElement IsNot Nothing Then
                        For Each c In fileHeaderElement.Elements("列")
                            Dim name = If(c.Value, "")
                            If Not String.IsNullOrWhiteSpace(name) Then
                                fileNode.Headers.Add(name)
                                ' A file's headers are merged into the master list only if the
                                ' exact string is not already there (case-sensitive).
                                If Not snapshot.Data.Headers.Contains(name) Then snapshot.Data.Headers.Add(name)
                            End If
                        Next
                    End If

                    For Each ne In f.Elements("节点")
                        ' The same CostNode object goes into both the file's RootNodes and the
                        ' flat Data.RootNodes, so a change made through either list affects both.
                        Dim costNode = ReadCostNode(ne, fileNode.FileName)
                        If costNode IsNot Nothing Then
                            fileNode.RootNodes.Add(costNode)
                            snapshot.Data.RootNodes.Add(costNode)
                        End If
                    Next
                    ' A file is added even when it has no headers or nodes.
                    snapshot.Data.FileNodes.Add(fileNode)
                Next
            Else
                ' Without 文件列表, nodes are read straight under the root with no file name.
                ' Data.FileNodes then stays empty, which selects the flat display path in the tree
                ' methods.
                For Each ne In doc.Root.Elements("节点")
                    Dim costNode = ReadCostNode(ne, Nothing)
                    If costNode IsNot Nothing Then snapshot.Data.RootNodes.Add(costNode)
                Next
            End If
        Catch
        End Try

        Return snapshot
    End Function

    ''' <summary>
    ''' Builds one CostNode and its whole subtree depth-first. Children inherit the file name passed
    ''' in, and document order is kept for both children and items.
    ''' </summary>
    Private Function ReadCostNode(nodeElement As XElement, Optional fileName As String = Nothing) As Cost.知识库.成本库.CostNode
        If nodeElement Is Nothing Then Return Nothing
        Dim node As New Cost.知识库.成本库.CostNode With {.Name = If(nodeElement.Attribute("名称")?.Value, ""), .FileName = fileName}
        Dim levelStr = If(nodeElement.Attribute("层级")?.Value, "0")
        Dim lvl As Integer = 0
        ' A missing or non-numeric 层级 gives level 0.
        Integer.TryParse(levelStr, lvl)
        node.Level = lvl

        For Each ce In nodeElement.Elements("节点")
            Dim child = ReadCostNode(ce, fileName)
            If child IsNot Nothing Then node.Children.Add(child)
        Next

        For Each ie In nodeElement.Elements("项目")
            Dim item As New Cost.知识库.成本库.CostItem()
            For Each ia In ie.Attributes()
                ' Every attribute of 项目 becomes a field first. 字段 children then set or overwrite
                ' fields by their 名称, so a 字段 名称="单价" element overrides an 单价 attribute.
                item(ia.Name.LocalName) = ia.Value
            Next
            For Each fe In ie.Elements("字段")
                Dim ff = fe.Attribute("名称")
                ' A 字段 element without 名称 is ignored.
                If ff IsNot Nothing Then item(ff.Value) = fe.Value
            Next
            node.Items.Add(item)
        Next

        Return node
    End Function

    '=============================
    ' 从文本解析搜索关键词列表
    '=============================
    Private Shared Function ParseKeywords(text As String) As List(Of String)
        If String.IsNullOrWhiteSpace(text) Then Return New List(Of String)()
        ' Splits on ASCII comma, full-width comma, LF and CR. For example "a, b，a\r\n c" yields
        ' "a", " b", "a", " c" before cleanup.
        Dim rawParts = text.Split(New Char() {","c, "，"c, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        ' Filters blank parts, trims, then removes exact, case-sensitive duplicates, so the
        ' example above becomes a, b, c in first-seen order.
        Return rawParts.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) s.Trim()).Distinct().ToList()
    End Function

    '=============================
    ' 加载 KeywordsFile
    '=============================
    Private Sub LoadKeywords()
        Try
            ' Once cached, the file is not read again. _keywords gets its own copy so later edits
            ' to it do not change the cache.
            If _cachedKeywords IsNot Nothing Then
                _keywords = New List(Of String)(_cachedKeywords)
                Return
            End If
            EnsureDataFolder()
            ' If the file is absent, _keywords keeps its previous value, and that value is what
            ' gets cached.
            If File.Exists(KeywordsFilePath) Then
                Dim text = File.ReadAllText(KeywordsFilePath, Encoding.UTF8)
                _keywords = ParseKeywords(text)
            End If
            _cachedKeywords = New List(Of String)(_keywords)
        Catch
            ' On any failure keywords become empty, and the cache is not assigned, so the next
            ' call tries the file again.
            _keywords = New List(Of String)()
        End Try
    End Sub

    '=============================
    ' 完善 TreeView 更新
    '=============================
    Private Sub UpdateTreeView()
        ' Calls from other threads are re-run on the UI thread through RunOnUI, and the off-thread
        ' call returns at once.
        If treeView IsNot Nothing AndAlso treeView.InvokeRequired Then
            RunOnUI(Sub()
                        UpdateTreeView()
                    End Sub)
            Return
        End If
        ' Both search caches are emptied on every rebuild.
        _itemSearchTextCache.Clear()
        _fuzzyCandidateCache.Clear()
        treeView.BeginUpdate()
        Try
            treeView.Nodes.Clear()
            ' Returning inside the Try still runs the Finally, so EndUpdate always pairs with
            ' BeginUpdate.
            If _libraryData Is Nothing Then Return
            ' The bold font is created once from the tree's font and shared by all file nodes.
            If _treeBoldFont Is Nothing Then _treeBoldFont = New Drawing.Font(treeView.Font, FontStyle.Bold)
            ' File grouping takes priority. RootNodes is shown only when there are no files,
            ' because it repeats every file's roots.
            If _libraryData.FileNodes IsNot Nothing AndAlso _libraryData.FileNodes.Count > 0 Then
                For Each fileNode In _libraryData.FileNodes
                    If fileNode IsNot Nothing Then
                        Dim fileTreeNode As New TreeNode("文件 " & fileNode.FileName) With {.Tag = fileNode, .NodeFont = _treeBoldFont}
                        If fileNode.RootNodes IsNot Nothing Then
                            For Each node In fileNode.RootNodes
                                fileTreeNode.Nodes.Add(BuildTreeNode(node))
                            Next
                        End If
                        treeView.Nodes.Add(fileTreeNode)
                    End If
                Next
            ElseIf _libraryData.RootNodes IsNot Nothing Then
                For Each node In _libraryData.RootNodes
                    treeView.Nodes.Add(BuildTreeNode(node))
                Next
            End If
            ' maxLevel 2 expands levels 0 and 1. File nodes and their top cost nodes open, and
            ' deeper nodes are visible but collapsed.
            ExpandToLevel(treeView.Nodes, maxLevel:=2)
        Finally
            treeView.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole subtree at once, unlike CreateTreeNodeLazy. Each UI node's Tag holds its
    ''' CostNode for selection and filtering.
    ''' </summary>
    Private Function BuildTreeNode(node As Cost.知识库.成本库.CostNode) As TreeNode
        Dim uiNode As New TreeNode(If(node.Name, "")) With {.Tag = node}
        If node.Children IsNot Nothing Then
            For Each child In node.Children
                uiNode.Nodes.Add(BuildTreeNode(child))
            Next
        End If
        Return uiNode
    End Function

    '=============================
    ' 更新 DataGridView 列
    '=============================
    Private Sub UpdateDataGridColumns()
        ' Invoke blocks the calling thread until the columns are rebuilt on the UI thread.
        If dataGrid.InvokeRequired Then
            dataGrid.Invoke(Sub()
                                UpdateDataGridColumns()
                            End Sub)
            Return
        End If

        dataGrid.Columns.Clear()

        ' If the master headers are Nothing, the grid is left with no columns at all.
        If _libraryData IsNot Nothing AndAlso _libraryData.Headers IsNot Nothing Then
            ' 优先使用当前选中文件的表头，如果没有选中文件则使用主界面的表头
            Dim headersToUse As List(Of String) = Nothing
            ' A selected file with a non-empty header list supplies the columns. Otherwise the
            ' master list covering all files is used.
            If _selectedFileNode IsNot Nothing AndAlso _selectedFileNode.Headers IsNot Nothing AndAlso _selectedFileNode.Headers.Count > 0 Then
                ' 使用文件自己的表头
                headersToUse = _selectedFileNode.Headers
            Else
                ' 使用主界面的表头
                headersToUse = _libraryData.Headers
            End If

            For Each header In headersToUse
                Dim column As New DataGridViewTextBoxColumn With {.HeaderText = header, .Name = header}
                column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dataGrid.Columns.Add(column)
            Next
            ' Rows are cleared along with the columns, so items must be refreshed afterwards
            ' (RefreshCurrentItems) to show data.
            dataGrid.RowCount = 0
        End If
    End Sub

    '=============================
    ' 初始化：无选中节点时预填充第一个节点的数据
    '=============================
    Private Sub EnsureInitialPreview()
        ' Marshals to the UI thread with a blocking Invoke before touching the tree or grid.
        If Me.InvokeRequired Then
            Me.Invoke(Sub()
                          EnsureInitialPreview()
                      End Sub)
            Return
        End If

        Try
            ' If something is already selected, only the item list is refreshed.
            If treeView.SelectedNode IsNot Nothing Then
                RefreshCurrentItems(-1)
                Return
            End If

            ' With files, the first file's columns are set before its first root node's items are
            ' loaded, so the rows match that file's headers.
            If _libraryData IsNot Nothing AndAlso _libraryData.FileNodes IsNot Nothing AndAlso _libraryData.FileNodes.Count > 0 Then
                Dim firstFileNode = _libraryData.FileNodes(0)
                If firstFileNode IsNot Nothing Then
                    _selectedFileNode = firstFileNode
                    UpdateDataGridColumns()
                    If firstFileNode.RootNodes IsNot Nothing AndAlso firstFileNode.RootNodes.Count > 0 Then
                        _selectedNode = firstFileNode.RootNodes(0)
                        RefreshCurrentItems(-1)
                    End If
                End If
                ' Selects the first cost node under the first file in the tree. A failure here is
                ' ignored, leaving the preview state already set.
                If treeView.Nodes.Count > 0 AndAlso treeView.Nodes(0).Nodes.Count > 0 Then
                    Try
                        treeView.SelectedNode = treeView.Nodes(0).Nodes(0)
                    Catch
                    End Try
                End If
                Return
            End If

            ' Flat layout: an empty library leaves nothing selected.
            If _libraryData Is Nothing OrElse _libraryData.RootNodes Is Nothing OrElse
               _libraryData.RootNodes.Count = 0 Then Return

            _selectedNode = _libraryData.RootNodes(0)
            RefreshCurrentItems(-1)

            If treeView.Nodes.Count > 0 Then
                Try
                    treeView.SelectedNode = treeView.Nodes(0)
                Catch
                End Try
            End If

        Catch
            ' 忽略异常
        End Try
    End Sub

    Private Sub TreeFilterTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first means each tick filters only once. Filtering again needs the timer
        ' restarted.
        _treeFilterTimer.Stop()
        ApplyTreeFilter()
    End Sub

    Private Sub ItemFilterTimer_Tick(sender As Object, e As EventArgs)
        _itemFilterTimer.Stop()
        RefreshCurrentItems(-1)
    End Sub

    ' 遍历折叠树, 递归所有子节点
    Private Sub CollapseAllTreeNodes(nodes As TreeNodeCollection)
        For Each tn As TreeNode In nodes
            tn.Collapse()
            CollapseAllTreeNodes(tn.Nodes)
        Next
    End Sub

    ''' <summary>
    ''' Walks depth-first, expanding every node whose data has a matching item, along with all its
    ''' ancestors. firstMatch is ByRef so it keeps the first cost node in pre-order across the
    ''' recursion. File nodes expand but never become firstMatch. Callers pass Nothing to start.
    ''' </summary>
    Private Sub ExpandTreeNodesWithMatchingItems(nodes As TreeNodeCollection, filterText As String, ByRef firstMatch As TreeNode)
        For Each tn As TreeNode In nodes
            Dim costNode = TryCast(tn.Tag, Cost.知识库.成本库.CostNode)
            Dim fileNode = TryCast(tn.Tag, Cost.知识库.成本库.FileNode)
            Dim hasMatch As Boolean = False

            If costNode IsNot Nothing Then
                hasMatch = CostNodeHasMatchingItems(costNode, filterText)
            ElseIf fileNode IsNot Nothing AndAlso fileNode.RootNodes IsNot Nothing Then
                ' A file node matches if any of its root subtrees does, and the scan stops at the
                ' first hit.
                For Each rn In fileNode.RootNodes
                    If CostNodeHasMatchingItems(rn, filterText) Then
                        hasMatch = True
                        Exit For
                    End If
                Next
            End If

            If hasMatch Then
                tn.Expand()
                Dim parent = tn.Parent
                While parent IsNot Nothing
                    parent.Expand()
                    parent = parent.Parent
                End While
                If firstMatch Is Nothing AndAlso costNode IsNot Nothing Then firstMatch = tn
            End If

            ExpandTreeNodesWithMatchingItems(tn.Nodes, filterText, firstMatch)
        Next
    End Sub

    ''' <summary>
    ''' Searches items before children and returns on the first match. Walking the whole tree
    ''' repeats these subtree scans for each ancestor.
    ''' </summary>
    Private Function CostNodeHasMatchingItems(node As Cost.知识库.成本库.CostNode, filterText As String) As Boolean
        If node Is Nothing Then Return False

        If node.Items IsNot Nothing Then
            For Each item In node.Items
                If CostItemMatches(item, filterText) Then Return True
            Next
        End If

        If node.Children IsNot Nothing Then
            For Each child In node.Children
                If CostNodeHasMatchingItems(child, filterText) Then Return True
            Next
        End If

        Return False
    End Function

    '=============================
    ' 节点选中事件
    '=============================
    Private Sub TreeView_AfterSelect(sender As Object, e As TreeViewEventArgs)
        ' Set while selection is changed in code, so this handler does not reset state.
        If _suppressTreeSelect Then Return
        Dim selectedNode = treeView.SelectedNode
        If selectedNode IsNot Nothing Then
            Dim fileNode = TryCast(selectedNode.Tag, Cost.知识库.成本库.FileNode)
            ' Selecting a file clears the cost-node selection and empties the grid. Columns are
            ' rebuilt only when a different file is chosen.
            If fileNode IsNot Nothing Then
                _selectedNode = Nothing
                If Not ReferenceEquals(fileNode, _selectedFileNode) Then
                    _selectedFileNode = fileNode
                    UpdateDataGridColumns()
                End If
                _currentItems.Clear()
                dataGrid.RowCount = 0
                Return
            End If
            Dim costNode = TryCast(selectedNode.Tag, Cost.知识库.成本库.CostNode)
            If costNode IsNot Nothing Then
                _selectedNode = costNode
                ' When no owning file is found (flat layout), the previous file and its columns
                ' stay in effect.
                Dim parentFile = FindFileNodeForCostNode(costNode)
                If parentFile IsNot Nothing AndAlso Not ReferenceEquals(parentFile, _selectedFileNode) Then
                    _selectedFileNode = parentFile
                    UpdateDataGridColumns()
                End If
                RefreshCurrentItems(-1)
            End If
        End If
    End Sub

    '=============================
    ' 筛选树视图（模糊匹配, 恢复标准 TreeView;保留滚动条与缩进）
    '=============================
    Private Sub ApplyTreeFilter()
        ' Rebuilds the tree from scratch on every call, and the placeholder text counts as no
        ' filter.
        Dim filterText = GetEffectiveFilterText(txtTreeFilter, TreeFilterPlaceholder)
        treeView.BeginUpdate()
        Try
            treeView.Nodes.Clear()
            If _libraryData Is Nothing Then Return
            If _treeBoldFont Is Nothing Then _treeBoldFont = New Drawing.Font(treeView.Font, FontStyle.Bold)
            Dim hasFilter = Not String.IsNullOrWhiteSpace(filterText)
            If _libraryData.FileNodes IsNot Nothing AndAlso _libraryData.FileNodes.Count > 0 Then
                For Each fileNode In _libraryData.FileNodes
                    If fileNode IsNot Nothing Then
                        Dim fileTreeNode As New TreeNode("文件 " & fileNode.FileName) With {.Tag = fileNode, .NodeFont = _treeBoldFont}
                        Dim hasAnyChild As Boolean = False
                        If fileNode.RootNodes IsNot Nothing Then
                            For Each nodeData In fileNode.RootNodes
                                ' With no filter, nodes are built lazily to depth 2. With a
                                ' filter, CreateTreeNodeFiltered returns Nothing for branches to
                                ' hide.
                                Dim childTreeNode = If(hasFilter,
                                    CreateTreeNodeFiltered(nodeData, filterText),
                                    CreateTreeNodeLazy(nodeData, 0, 2))
                                If childTreeNode IsNot Nothing Then
                                    fileTreeNode.Nodes.Add(childTreeNode)
                                    hasAnyChild = True
                                End If
                            Next
                        End If
                        ' A file node is hidden only while filtering and only when none of its
                        ' roots produced a node.
                        If hasAnyChild OrElse Not hasFilter Then treeView.Nodes.Add(fileTreeNode)
                    End If
                Next
            ElseIf _libraryData.RootNodes IsNot Nothing Then
                For Each nodeData In _libraryData.RootNodes
                    Dim uiNode = If(hasFilter, CreateTreeNodeFiltered(nodeData, filterText), CreateTreeNodeLazy(nodeData, 0, 2))
                    If uiNode IsNot Nothing Then treeView.Nodes.Add(uiNode)
                Next
            End If

            ' 没有筛选时，默认展开到第二层
            ' 有筛选时，手动收缩的节点也会被展开显示所有匹配的节点
            If Not hasFilter Then
                ExpandToLevel(treeView.Nodes, maxLevel:=2)
            Else
                ' While filtering, everything is expanded, so matches inside nodes the user
                ' collapsed become visible.
                treeView.ExpandAll()
            End If
        Finally
            treeView.EndUpdate()
        End Try
    End Sub

    Private Sub ExpandToLevel(nodes As TreeNodeCollection, maxLevel As Integer, Optional currentLevel As Integer = 0)
        ' Stops once currentLevel reaches maxLevel. With maxLevel 2, only levels 0 and 1 are
        ' expanded.
        If nodes Is Nothing OrElse currentLevel >= maxLevel Then Return
        For Each node As TreeNode In nodes
            node.Expand()
            ExpandToLevel(node.Nodes, maxLevel, currentLevel + 1)
        Next
    End Sub

    ''' <summary>
    ''' Builds real nodes down to maxDepth. A node at maxDepth that still has children gets one
    ''' empty child tagged LAZY_DUMMY_TAG, which shows an expand arrow without building the subtree.
    ''' With depths 0 to 2, grandchildren are built, and a grandchild with children gets the
    ''' placeholder.
    ''' </summary>
    Private Function CreateTreeNodeLazy(node As Cost.知识库.成本库.CostNode, currentDepth As Integer, maxDepth As Integer) As TreeNode
        If node Is Nothing Then Return Nothing
        Dim uiNode As New TreeNode(If(node.Name, "")) With {.Tag = node}
        If node.Children IsNot Nothing AndAlso node.Children.Count > 0 Then
            If currentDepth < maxDepth Then
                For Each child In node.Children
                    Dim childUiNode = CreateTreeNodeLazy(child, currentDepth + 1, maxDepth)
                    If childUiNode IsNot Nothing Then uiNode.Nodes.Add(childUiNode)
                Next
            Else
                uiNode.Nodes.Add(New TreeNode("") With {.Tag = LAZY_DUMMY_TAG})
            End If
        End If
        Return uiNode
    End Function

End Class
