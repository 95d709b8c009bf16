' Turns a parsed sheet (a list of rows of cell strings) into a per-file tree of cost nodes and
' merges every file's headers and root nodes into the library-level collections that the views
' read. BuildTreeAndItemsFromTable passes a table to BuildFileNodeFromTable, appends the result to
' _libraryData.FileNodes, then calls RebuildMergedHeadersAndRootNodesFromFiles. The delete handler
' also calls that rebuild before it refreshes the tree and grid and saves. The shared static
' cache, data-file candidate discovery and migration, and the loading overlay and busy toolbar all
' send their UI updates through RunOnUI, so they work from worker threads.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Cost.知识库.成本库

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

    ' 宿主设置的回写偏好

    ' 宿主提供的 Excel 表头行号

    ' 宿主提供的定额量/定额含量损耗率列

    ' 静态缓存，用于避免重复加载数据

#Region " Private Helper Methods "
    ' 将单元格字母转为列号
    Private Function ParseCellAddress(ByVal address As String) As CellRc
        ' Everything before the first digit is taken as column letters, and everything from that
        ' digit on as row digits, e.g. "AB12" gives "AB" and "12".
        Dim colLetters = New String(address.TakeWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim rowDigits = New String(address.SkipWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim col As Integer = ColumnLettersToNumber(colLetters)
        Dim row As Integer = 0
        ' The TryParse result is ignored, so a missing or bad row part leaves row at 0, e.g. "C"
        ' gives Row 0, Col 3.
        Integer.TryParse(rowDigits, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, row)
        Return New CellRc With {.Row = row, .Col = col}
    End Function

    Private Function BuildCellAddress(ByVal row As Integer, ByVal col As Integer) As String
        ' This is the inverse of ParseCellAddress for positive values, e.g. row 5, col 28 gives
        ' "AB5".
        Return NumberToColumnLetters(col) & row.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ' 将字母列标转换为列号 (A->1, Z->26, AA->27, ...)
    Private Function ColumnLettersToNumber(ByVal letters As String) As Integer
        Dim result As Integer = 0
        Dim s = letters.ToUpperInvariant()
        For Each ch In s
            ' Characters other than A–Z are skipped rather than rejected, and an empty string
            ' yields 0.
            If ch >= "A"c AndAlso ch <= "Z"c Then
                ' Base-26 accumulation with A=1, e.g. "AB": A gives 1, then B gives 1*26+2 = 28.
                result = result * 26 + (AscW(ch) - AscW("A"c) + 1)
            End If
        Next

        Return result
    End Function

    ' 将列号转换为字母 (1->A, 26->Z, 27->AA, ...)
    Private Function NumberToColumnLetters(ByVal col As Integer) As String
        Dim n = col
        Dim result As String = ""
        While n > 0
            ' Subtracting 1 before Mod makes this bijective base-26 with no zero digit. For 28:
            ' rem=1 gives "B" and n=1; then rem=0 gives "A" and n=0, so the result is "AB". For
            ' 26: rem=25 gives "Z" and n=0. Zero or negative input returns "".
            Dim [rem] = (n - 1) Mod 26
            result = ChrW(AscW("A"c) + [rem]) & result
            n = (n - [rem]) \ 26
        End While

        Return result
    End Function

    ' 根据解析的表格数据构建左侧树结构及右侧列信息
    Private Sub BuildTreeAndItemsFromTable(ByVal table As System.Collections.Generic.List(Of System.Collections.Generic.List(Of String)), ByVal fileName As String)
        ' 兼容旧逻辑：封装到 FileNode
        Dim fileNode = BuildFileNodeFromTable(table, fileName)
        ' The merged headers and roots are rebuilt from every file, in FileNodes order, rather
        ' than added to one file at a time.
        _libraryData.FileNodes.Add(fileNode)
        RebuildMergedHeadersAndRootNodesFromFiles()
    End Sub

    ' 构建单个文件表头及其节点树
    Private Function BuildFileNodeFromTable(ByVal table As System.Collections.Generic.List(Of System.Collections.Generic.List(Of String)), ByVal fileName As String) As FileNode
        Dim fileNode As New FileNode() With {.FileName = fileName}
        ' A null or empty table yields an empty FileNode instead of throwing.
        If table Is Nothing OrElse table.Count = 0 Then Return fileNode

        Dim rowCount = table.Count

        ' 1) 找到“清单编码”表头行
        Dim headerRowIndex As Integer = -1
        For r As Integer = 0 To rowCount - 1
            Dim cellA = SafeCell(table, r, 0).Trim()
            If String.Equals(cellA, "清单编码", StringComparison.OrdinalIgnoreCase) Then
                headerRowIndex = r
                Exit For
            End If
        Next

        ' 如果未找到“清单编码”，则退一步找第一列为“0级节点”的行作为表头
        If headerRowIndex = -1 Then
            For r As Integer = 0 To rowCount - 1
                Dim cellA = SafeCell(table, r, 0)
                ' As a fallback, the header is the first row whose first cell is non-blank and has
                ' no leading asterisk.
                If Not String.IsNullOrWhiteSpace(cellA) AndAlso GetLevel(cellA) = 0 Then
                    headerRowIndex = r
                    Exit For
                End If
            Next
        End If

        ' 如果既没有“清单编码”也没有0级节点，则抛出异常
        If headerRowIndex = -1 Then
            ' Reached only when every non-blank first cell starts with an asterisk, or no first
            ' cell has text.
            Throw New Exception("未找到表头行：请确保存在一行表头，例如第一列为 清单编码。")
        End If

        ' 2) 找到该行中最后一个有内容的单元格，作为表头结束列
        Dim headerRow = table(headerRowIndex)
        ' Trailing blank cells are trimmed off the header width, e.g. cells 清单编码, 名称, blank, 单位,
        ' blank give lastHeaderColIndex 3.
        Dim lastHeaderColIndex As Integer = headerRow.Count - 1
        While lastHeaderColIndex >= 0 AndAlso String.IsNullOrWhiteSpace(headerRow(lastHeaderColIndex))
            lastHeaderColIndex -= 1
        End While
        If lastHeaderColIndex < 0 Then Throw New Exception("表头行为空。")

        ' 3) 从表头行收集所有列名（0 到 lastHeaderColIndex），空表头用 "列N" 填充
        For c As Integer = 0 To lastHeaderColIndex
            Dim headerText = (If(headerRow(c), "")).Trim()
            ' A blank header inside that width gets a 1-based placeholder, so in the example above
            ' index 2 becomes 列3.
            If String.IsNullOrWhiteSpace(headerText) Then headerText = $"列{c + 1}"
            fileNode.Headers.Add(headerText)
        Next

        ' Uses the raw trimmed texts, with blanks left blank rather than replaced by placeholders,
        ' so a repeated header row elsewhere in the sheet can be recognised by exact tab-joined
        ' match.
        Dim headerKey As String = String.Join(vbTab, headerRow.Take(lastHeaderColIndex + 1).Select(Function(h) (If(h, "")).Trim()))

        ' 4) 构建树：以星号个数为层级，其余行作为最近节点的条目
        Dim stack As New Stack(Of CostNode)
        Dim lastNode As CostNode = Nothing

        ' Scanning starts at row 0, not after the header, so asterisk rows above the header still
        ' become nodes.
        For r As Integer = 0 To rowCount - 1
            Dim firstCell = SafeCell(table, r, 0)
            If String.IsNullOrWhiteSpace(firstCell) Then Continue For

            ' 跳过表头行自身
            If r = headerRowIndex Then Continue For

            ' 跳过与表头完全相同的行（避免重复表头）
            Dim rowTexts As New System.Collections.Generic.List(Of String)
            ' Only cells up to the header width are compared, so extra trailing columns don't stop
            ' a repeated header from matching.
            For c As Integer = 0 To System.Math.Min(lastHeaderColIndex, If(table(r) Is Nothing, -1, table(r).Count - 1))
                rowTexts.Add((If(SafeCell(table, r, c), "")).Trim())
            Next
            If String.Join(vbTab, rowTexts) = headerKey Then Continue For

            Dim level = GetLevel(firstCell)
            If level > 0 Then
                ' Leading whitespace and both half-width and full-width asterisks are stripped. If
                ' nothing is left, the name comes from the first non-empty cell to the right, then
                ' from a fixed placeholder.
                Dim nodeName = firstCell.TrimStart().TrimStart("*"c, "＊"c).Trim()
                If String.IsNullOrWhiteSpace(nodeName) Then
                    nodeName = GetFirstNonEmptyCellInRow(table, r, 1)
                End If

                If String.IsNullOrWhiteSpace(nodeName) Then nodeName = "未命名节点"

                Dim node As New CostNode With {
                .Level = level,
                .Name = nodeName,
                .FileName = fileName}

                ' The stack holds the current ancestor chain. Popping every entry at the same or a
                ' deeper level leaves the nearest shallower node as parent. For levels 1,2,3,2,
                ' the last level-2 node pops the 3 and the 2 and hangs under the 1. A skip from 1
                ' to 3 nests the 3 directly under the 1.
                While stack.Count > 0 AndAlso stack.Peek().Level >= level
                    stack.Pop()
                End While

                ' With no shallower ancestor left, the node becomes a root of this file.
                If stack.Count = 0 Then
                    fileNode.RootNodes.Add(node)
                Else
                    stack.Peek().Children.Add(node)
                End If

                stack.Push(node)
                lastNode = node
            Else
                ' Data rows that come before any asterisk node are dropped.
                If lastNode Is Nothing OrElse fileNode.Headers.Count = 0 Then Continue For
                Dim item As New CostItem()
                ' Each item maps header text to the untrimmed cell at the same index. Cells past
                ' the row's end become "".
                For c = 0 To fileNode.Headers.Count - 1
                    Dim key = fileNode.Headers(c)
                    item(key) = SafeCell(table, r, c)
                Next

                lastNode.Items.Add(item)
            End If
        Next

        Return fileNode
    End Function

    ' 安全获取单元格
    Private Function SafeCell(ByVal table As System.Collections.Generic.List(Of System.Collections.Generic.List(Of String)), ByVal row As Integer, ByVal col As Integer) As String
        ' Returns "" for a null table or row, an out-of-range index or a Nothing cell, so callers
        ' can Trim the result directly.
        If table Is Nothing OrElse row < 0 OrElse row >= table.Count Then Return ""
        Dim r = table(row)
        If r Is Nothing OrElse col < 0 OrElse col >= r.Count Then Return ""
        Return If(r(col), "")
    End Function

    ' 获取名称前导星号个数（识别 * 或 ＊）
    Private Function GetLevel(ByVal text As String) As Integer
        If String.IsNullOrWhiteSpace(text) Then Return 0
        Dim s = text.TrimStart()
        Dim level = 0
        For Each ch In s
            ' Counts both "*" and the full-width asterisk, the same two characters stripped when
            ' the name is built. Counting stops at the first other character, so "** *x" gives 2.
            If ch = "*"c OrElse ch = ChrW(&HFF0A) Then
                level += 1
            Else
                Exit For
            End If
        Next

        Return level
    End Function

    ' 获取指定行中，从指定列开始的第一个非空单元格（用于取名称）
    Private Function GetFirstNonEmptyCellInRow(ByVal table As System.Collections.Generic.List(Of System.Collections.Generic.List(Of String)), ByVal rowIndex As Integer, ByVal startCol As Integer) As String
        If table Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= table.Count Then Return ""
        Dim row = table(rowIndex)
        ' Callers pass column 1, so the first column, which holds the asterisks, is skipped.
        For c = startCol To row.Count - 1
            Dim v = (If(row(c), "")).Trim()
            If Not String.IsNullOrWhiteSpace(v) Then Return v
        Next

        Return ""
    End Function

    ' 删除选中的文件节点或树层级
    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            Dim node = treeView.SelectedNode
            If node Is Nothing Then
                MessageBox.Show("请先在左侧树中选择要删除的层级。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' 优先判断是否为文件节点
            Dim selectedFile = TryCast(node.Tag, FileNode)
            ' 其次判断是否为普通树节点
            Dim selectedTreeNode = TryCast(node.Tag, CostNode)
            If selectedFile Is Nothing AndAlso selectedTreeNode Is Nothing Then
                MessageBox.Show("请先在左侧树中选择要删除的层级。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim confirm = System.Windows.Forms.MessageBox.Show(If(selectedFile IsNot Nothing, "确定要删除该文件节点及其所有子节点吗？", "确定要删除选中的节点及其所有子节点吗？"), "确认删除", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If confirm <> DialogResult.Yes Then Return

            Dim removed = False
            If selectedFile IsNot Nothing Then
                ' 删除整个文件节点
                Try
                    If _libraryData.FileNodes IsNot Nothing Then
                        ' An exception during removal is swallowed and leaves removed False, so
                        ' nothing is rebuilt or saved.
                        removed = _libraryData.FileNodes.Remove(selectedFile)
                    End If
                Catch
                    ' ignore
                End Try

                If removed Then
                    ' 重新构建合并表头和根节点
                    RebuildMergedHeadersAndRootNodesFromFiles()
                End If
            ElseIf selectedTreeNode IsNot Nothing Then
                ' 在所有文件节点的根节点中删除指定节点
                If _libraryData.FileNodes IsNot Nothing AndAlso _libraryData.FileNodes.Count > 0 Then
                    ' Every file is searched, since the same node could sit under any file's
                    ' roots. Each call stops at its first match.
                    For Each fn In _libraryData.FileNodes
                        If fn IsNot Nothing AndAlso fn.RootNodes IsNot Nothing Then
                            If RemoveNodeRecursive(fn.RootNodes, selectedTreeNode) Then
                                removed = True
                            End If
                        End If
                    Next

                    If removed Then
                        RebuildMergedHeadersAndRootNodesFromFiles()
                    End If
                Else
                    ' 兼容旧结构：在 _libraryData.RootNodes 中删除
                    removed = RemoveNodeRecursive(_libraryData.RootNodes, selectedTreeNode)
                End If
            End If

            ' Selection and current items are cleared before the views refresh, so nothing points
            ' at the removed node. A save failure is reported on its own, and the deletion stays
            ' in memory.
            If removed Then
                _selectedNode = Nothing
                _selectedFileNode = Nothing
                _currentItems.Clear()
                UpdateTreeView()
                UpdateDataGridColumns()
                Try
                    SaveDataToFile()
                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show("保存失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("删除失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' 递归在节点列表中删除指定节点（支持删除任意层级）。
    ''' </summary>
    Private Function RemoveNodeRecursive(ByVal nodes As IEnumerable(Of CostNode), ByVal target As CostNode) As Boolean
        If nodes Is Nothing OrElse target Is Nothing Then Return False

        ' 为避免枚举期间修改集合，先转为列表再操作
        Dim list As List(Of CostNode)
        ' A List is edited in place. Any other sequence is copied in the same order, so an index
        ' in the copy also fits an ObservableCollection source.
        If TypeOf nodes Is List(Of CostNode) Then
            list = CType(nodes, List(Of CostNode))
        Else
            list = nodes.ToList()
        End If

        ' Search is depth-first, checking each node and then its subtree, walking backwards. It
        ' returns after the first reference match, so only one occurrence is removed.
        For i = list.Count - 1 To 0 Step -1
            Dim nd = list(i)
            If ReferenceEquals(nd, target) Then
                list.RemoveAt(i)
                If TypeOf nodes Is ObservableCollection(Of CostNode) Then
                    CType(nodes, ObservableCollection(Of CostNode)).RemoveAt(i)
                End If

                Return True
            Else
                If nd.Children IsNot Nothing AndAlso nd.Children.Count > 0 Then
                    If RemoveNodeRecursive(nd.Children, target) Then Return True
                End If
            End If
        Next

        ' 把更改写回到原始集合（如果原集合是 ObservableCollection）
        If TypeOf nodes Is ObservableCollection(Of CostNode) Then
            Dim oc = CType(nodes, ObservableCollection(Of CostNode))
            oc.Clear()
            For Each n In list
                oc.Add(n)
            Next
        End If

        Return False
    End Function

    ' 从所有 FileNode 中重新构建合并后的表头列表和根节点集合
    Private Sub RebuildMergedHeadersAndRootNodesFromFiles()
        ' Each Clear is guarded on its own, so a failure in one doesn't stop the other or the
        ' rebuild.
        Try
            _libraryData.Headers.Clear()
        Catch
        End Try

        Try
            _libraryData.RootNodes.Clear()
        Catch
        End Try

        Try
            If _libraryData.FileNodes Is Nothing Then Return
            For Each fn In _libraryData.FileNodes
                If fn Is Nothing Then Continue For
                If fn.Headers IsNot Nothing Then
                    For Each h In fn.Headers
                        ' Headers are merged in first-seen order across files, with blanks and
                        ' repeats left out, so a column shared by several files appears once.
                        If Not String.IsNullOrWhiteSpace(h) AndAlso Not _libraryData.Headers.Contains(h) Then
                            _libraryData.Headers.Add(h)
                        End If
                    Next
                End If

                If fn.RootNodes IsNot Nothing Then
                    For Each rn In fn.RootNodes
                        ' The same node instances are added, not copies, so a node found in the
                        ' merged view can be removed by reference from its file's roots.
                        _libraryData.RootNodes.Add(rn)
                    Next
                End If
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' 收集可能的数据文件路径（便于定位集成环境或部署时的原始数据文件）
    ''' </summary>
    Private Shared Function GetBundledAndLegacyDataFileCandidates() As System.Collections.Generic.List(Of String)
        ' Order sets priority: the save path first, then the working directory, the application
        ' base directory and the assembly directory, each with the XML file name and the seed
        ' path. Each group is guarded so one failing path doesn't drop the later groups.
        Dim candidates As New System.Collections.Generic.List(Of String)()
        Try
            candidates.Add(SaveFilePath)
        Catch
        End Try
        Try
            candidates.Add(System.IO.Path.Combine(Environment.CurrentDirectory, "CostLibraryData.xml"))
            candidates.Add(System.IO.Path.Combine(Environment.CurrentDirectory, SeedDataRelativePath))
        Catch
        End Try
        Try
            candidates.Add(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CostLibraryData.xml"))
            candidates.Add(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SeedDataRelativePath))
        Catch
        End Try
        Try
            Dim asmDir As String = ""
            Try
                asmDir = System.IO.Path.GetDirectoryName(GetType(CostLibraryWinFormsControl).Assembly.Location)
            Catch
                asmDir = ""
            End Try
            If Not String.IsNullOrWhiteSpace(asmDir) Then
                candidates.Add(System.IO.Path.Combine(asmDir, "CostLibraryData.xml"))
                candidates.Add(System.IO.Path.Combine(asmDir, SeedDataRelativePath))
            End If
        Catch
        End Try

        Return candidates
    End Function

    ''' <summary>
    ''' 尝试复制第一个存在的数据文件到 SaveFilePath（便于集成环境从构建目录或自定义路径迁移数据）
    ''' </summary>
    Private Shared Sub MigrateLegacyDataFileIfNeeded()
        Try
            EnsureDataFolder()
            Try
                ' The SQLite store gets the same candidate list. Its failures are ignored so the
                ' file copy below still runs.
                CostLibrarySqliteStore.MigrateLegacySnapshotIfNeeded(GetBundledAndLegacyDataFileCandidates())
            Catch
            End Try

            ' An existing save file is never overwritten by a candidate.
            If System.IO.File.Exists(SaveFilePath) Then Return

            For Each candidate In GetBundledAndLegacyDataFileCandidates()
                Try
                    If String.IsNullOrWhiteSpace(candidate) Then Continue For
                    ' A candidate that resolves to the save path itself is skipped. Only the first
                    ' existing candidate is copied.
                    If String.Equals(System.IO.Path.GetFullPath(candidate), System.IO.Path.GetFullPath(SaveFilePath), StringComparison.OrdinalIgnoreCase) Then Continue For
                    If System.IO.File.Exists(candidate) Then
                        System.IO.File.Copy(candidate, SaveFilePath, True)

                        Exit For
                    End If
                Catch
                End Try
            Next

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' 尝试从静态缓存加载数据，避免重复解析
    ''' </summary>
    Private Sub TryLoadFromCache()
        Try
            ' 如果缓存可用，直接使用缓存数据
            If _cachedData IsNot Nothing Then
                _libraryData = _cachedData
                _writebackMode = _cachedWritebackMode
                _excelHeaderRowIndex = _cachedHeaderRowIndex
                _quotaQuantityColumn = _cachedQuotaQuantityColumn
                _quotaMaterialLossColumn = _cachedQuotaMaterialLossColumn
            End If
        Catch
        End Try
    End Sub
#End Region

#Region "Loading Helper"

    ' 显示控件内的等待提示，progressPercent >= 0 时显示百分比
    Private Sub ShowLoading(Optional ByVal text As String = "正在加载数据...", Optional ByVal progressPercent As Integer = -1)
        ' Does nothing until the loading panel and label exist. Off the UI thread, the same
        ' updates are marshalled through RunOnUI.
        If _loadingPanel Is Nothing OrElse _loadingLabel Is Nothing Then Return
        If InvokeRequired Then
            RunOnUI(Sub()
                        _loadingLabel.Text = text
                        If _loadingProgressBar IsNot Nothing Then
                            If progressPercent < 0 Then
                                _loadingProgressBar.Style = ProgressBarStyle.Marquee
                                _loadingProgressBar.MarqueeAnimationSpeed = 24
                            Else
                                _loadingProgressBar.MarqueeAnimationSpeed = 0
                                _loadingProgressBar.Style = ProgressBarStyle.Continuous
                                ' Percentages are clamped to the bar's range, e.g. 150 on a 0–100
                                ' bar shows 100.
                                _loadingProgressBar.Value = Math.Max(_loadingProgressBar.Minimum, Math.Min(_loadingProgressBar.Maximum, progressPercent))
                            End If
                        End If
                        _loadingPanel.Visible = True
                        _loadingPanel.BringToFront()
                        _loadingPanel.Refresh()
                    End Sub)
            Return
        End If

        _loadingLabel.Text = text
        If _loadingProgressBar IsNot Nothing Then
            If progressPercent < 0 Then
                _loadingProgressBar.Style = ProgressBarStyle.Marquee
                _loadingProgressBar.MarqueeAnimationSpeed = 24
            Else
                _loadingProgressBar.MarqueeAnimationSpeed = 0
                _loadingProgressBar.Style = ProgressBarStyle.Continuous
                _loadingProgressBar.Value = Math.Max(_loadingProgressBar.Minimum, Math.Min(_loadingProgressBar.Maximum, progressPercent))
            End If
        End If
        _loadingPanel.Visible = True
        _loadingPanel.BringToFront()
        ' Refresh repaints at once, so the overlay shows even if the UI thread then runs blocking
        ' work.
        _loadingPanel.Refresh()
    End Sub

    ' 隐藏等待提示
    Private Sub HideLoading()
        If _loadingPanel Is Nothing Then Return
        If InvokeRequired Then
            ' Re-enters on the UI thread, where InvokeRequired is False.
            RunOnUI(Sub() HideLoading())
            Return
        End If

        _loadingPanel.Visible = False
    End Sub

    ''' <summary>
    ''' 设置工具栏与主要交互控件的可用状态
    ''' </summary>
    Private Sub SetToolbarBusy(ByVal isBusy As Boolean)
        If InvokeRequired Then
            RunOnUI(Sub() SetToolbarBusy(isBusy))
            Return
        End If

        ' Records the busy state before the controls are disabled.
        _toolbarBusy = isBusy

        If _toolbarButtons IsNot Nothing Then
            For Each b In _toolbarButtons
                If b IsNot Nothing Then b.Enabled = Not isBusy
            Next
        End If

        If treeView IsNot Nothing Then treeView.Enabled = Not isBusy
        If dataGrid IsNot Nothing Then dataGrid.Enabled = Not isBusy

        If txtTreeFilter IsNot Nothing Then txtTreeFilter.Enabled = Not isBusy
        If txtItemFilter IsNot Nothing Then txtItemFilter.Enabled = Not isBusy
        If chkAutoFilter IsNot Nothing Then chkAutoFilter.Enabled = Not isBusy
        If cmbFontSize IsNot Nothing Then cmbFontSize.Enabled = Not isBusy

        ' Sets both the wait-cursor flag and the explicit cursor so the busy state shows over
        ' child controls too.
        Me.UseWaitCursor = isBusy
        Me.Cursor = If(isBusy, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>
    ''' 在 UI 线程执行委托，避免控件释放时机异常导致的跨线程调用错误。
    ''' </summary>
    Private Sub RunOnUI(ByVal action As System.Action)
        If action Is Nothing Then Return
        ' Actions sent to a disposed or disposing control are dropped silently.
        If IsDisposed OrElse Disposing Then Return
        Try
            If InvokeRequired Then
                ' Without a window handle, Invoke has no thread to marshal to, so the action is
                ' dropped.
                If Not IsHandleCreated Then Return
                Invoke(action)
            Else
                action()
            End If
        Catch ex As ObjectDisposedException
            ' 控件已释放，直接忽略
        Catch ex As InvalidOperationException
            ' 控件正在释放/句柄失效，直接忽略
            If Not IsDisposed AndAlso Not Disposing Then
                ' An InvalidOperationException is rethrown only if the control is still live.
                ' During teardown it is ignored like ObjectDisposedException.
                Throw
            End If
        End Try
    End Sub

#End Region

End Class
