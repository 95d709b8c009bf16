' Keeps a filterable, owner-drawn list of the active workbook's worksheets in step with Excel, and
' lets the user activate, reorder, rename, delete, unhide, sort, export and index those sheets.
' Excel application events and the refresh button all lead to RefreshSheetList. It waits 150 ms
' after the last request and then calls DoRefreshSheetList, which reads every worksheet into
' _allSheets; ApplyFilter then rebuilds the ListView only when the signature of the filtered rows
' has changed. Bulk operations detach the Excel handlers and switch off screen updating and events
' first, restore them in Finally, reattach, and then ask for one refresh. Clicking a row activates
' that sheet and only moves the '当前' marker, while a short suppression window keeps workbook-level
' events from forcing a full rebuild in the meantime.
Imports System.Drawing.Drawing2D
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表导航

''' <summary>
''' 工作表导航面板（UserControl）
''' </summary>
Partial Public Class NavigationWinFormsPanel
    Inherits UserControl

    ''' <summary>
    ''' The bound Excel instance. Every workbook read and command goes through its ActiveWorkbook.
    ''' It is Nothing before SetExcelApp is called and after Cleanup.
    ''' </summary>
    Private _excelApp As Excel.Application
    Private _filterTextBox As TextBox
    Private _sheetListView As ListView
    Private _countLabel As Label
    Private _listHost As Panel
    Private _emptyStateLabel As Label
    ''' <summary>
    ''' Holds the last complete read of the active workbook's worksheets and is replaced only when a
    ''' read succeeds. ApplyFilter filters it, and its SheetInfo objects become the ListView item
    ''' Tags, so changing a flag here changes what the matching row paints.
    ''' </summary>
    Private _allSheets As New List(Of SheetInfo)
    Private _btnRefresh As RoundedButton
    Private _btnGenerateTOC As RoundedButton
    Private _btnExport As RoundedButton
    Private _ctxMenu As ContextMenuStrip
    ''' <summary>
    ''' The row picked up by ItemDrag. DragDrop uses its Tag to find the source sheet and clears the
    ''' field once the drop is handled.
    ''' </summary>
    Private _dragItem As ListViewItem = Nothing
    ''' <summary>
    ''' The insertion slot shown during a drag. -1 means no line; otherwise the value runs from 0 to
    ''' Items.Count, where Items.Count means after the last row. ListView_DrawItem reads it to paint
    ''' the green line.
    ''' </summary>
    Private _insertIndex As Integer = -1
    ''' <summary>
    ''' Set around calls that activate or move sheets from this panel. Only OnSheetActivated reads
    ''' it; it returns early so the panel's own activation does not schedule another refresh.
    ''' </summary>
    Private _suppressRefresh As Boolean = False
    ''' <summary>手动多选时 Shift+点击的起始锚点（0-based 索引）</summary>
    Private _shiftAnchorIndex As Integer = -1
    ''' <summary>刷新防抖计时器：连续操作时合并为最后一次操作后的一次刷新</summary>
    Private _refreshDebounce As Timer = Nothing
    ''' <summary>上次刷新时的列表快照签名（用于判断是否需要重建 Items）</summary>
    Private _lastListSignature As String = ""
    ''' <summary>搜索框外层包裹面板（用于在 Paint 事件中绘制圆角边）</summary>
    Private _searchBoxWrapper As Panel = Nothing
    ''' <summary>在此时间之前跳过工作簿级的全量刷新</summary>
    Private _suppressFullRefreshUntil As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Every button and menu handler except the table-of-contents button goes through this wrapper
    ''' with a feature name. The wrapper passes the action on unchanged to AddInExecutionGuard.Run.
    ''' </summary>
    Private Sub RunProtectedAction(featureName As String, action As Action)
        AddInExecutionGuard.Run(featureName, action)
    End Sub

    ' ===== 配色常量 =====
    Private Shared ReadOnly InsertLineColor As Color = Color.FromArgb(33, 115, 70)
    ''' <summary>
    ''' ExcelGreen marks the active row (accent bar, bold name, green '当前' status) and the feature
    ''' borders in the dialogs. InsertLineColor uses the same green for the drag insertion line.
    ''' </summary>
    Private Shared ReadOnly ExcelGreen As Color = Color.FromArgb(33, 115, 70)
    Private Shared ReadOnly SubtleGray As Color = Color.FromArgb(245, 245, 245)
    Private Shared ReadOnly BorderGray As Color = Color.FromArgb(220, 220, 220)
    Private Shared ReadOnly TextPrimary As Color = Color.FromArgb(34, 34, 34)
    Private Shared ReadOnly TextSecondary As Color = Color.FromArgb(100, 100, 100)
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(160, 160, 160)
    Private Shared ReadOnly SelectedBg As Color = Color.FromArgb(200, 230, 210)
    Private Shared ReadOnly ZebraGray As Color = Color.FromArgb(250, 250, 250)
    ''' <summary>
    ''' Used for any status text other than '当前', which means '隐藏' or an empty cell.
    ''' </summary>
    Private Shared ReadOnly HiddenColor As Color = Color.FromArgb(200, 120, 50)

    ''' <summary>
    ''' Builds every control up front. The count label shows '准备中...' until SetExcelApp binds an
    ''' application and the first debounced refresh completes.
    ''' </summary>
    Public Sub New()
        Me.BackColor = Color.White
        Me.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.DoubleBuffered = True
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        BuildUI()
    End Sub

    ' ===== Excel 绑定 =====

    Public Sub SetExcelApp(app As Excel.Application)
        ' The handlers are detached from the previous application before the field changes.
        ' DetachExcelEvents removes them from _eventsApp, and ReattachExcelEvents returns early
        ' while _eventsApp is still set.
        If _excelApp IsNot Nothing Then DetachExcelEvents()
        _excelApp = app
        If _excelApp IsNot Nothing Then ReattachExcelEvents()
        ' Also runs when app is Nothing. In that case headerOk stays False, so _allSheets keeps
        ' its previous contents and a retry is queued.
        RefreshSheetList()
    End Sub

    ' ===== 数据刷新（防抖合并） =====

    ''' <summary>
    ''' 刷新工作表列表（带 150ms 防抖，合并多次连续调用）。
    ''' </summary>
    Public Sub RefreshSheetList()
        ' Can be called from any thread. Off the UI thread the call is posted back through
        ' BeginInvoke, because the Windows Forms Timer below has to be created and started on the
        ' UI thread.
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf RefreshSheetList))
            Return
        End If

        ' 防抖：150ms 内最后一次调用才真正执行
        If _refreshDebounce Is Nothing Then
            ' Created lazily on the first call and reused afterwards. Cleanup disposes it, and a
            ' later call simply creates a new one.
            _refreshDebounce = New Timer() With {.Interval = 150}
            AddHandler _refreshDebounce.Tick, Sub(s2, e2)
                                                  _refreshDebounce.Stop()
                                                  DoRefreshSheetList()
                                              End Sub
        End If
        ' Stop followed by Start restarts the 150 ms countdown. Calls at 0, 100 and 200 ms
        ' therefore produce a single DoRefreshSheetList at about 350 ms.
        _refreshDebounce.Stop()
        _refreshDebounce.Start()
    End Sub

    ''' <summary>
    ''' Reads the active workbook synchronously on the UI thread. It is reached from the debounce
    ''' tick, from ForceFullRefresh, and from the delayed 500 ms timer.
    ''' </summary>
    Private Sub DoRefreshSheetList()
        If IsDisposed Then Return
        ' Rows are collected into a local list first. A COM failure halfway through the loop
        ' therefore leaves _allSheets untouched rather than half filled.
        Dim newSheets As New List(Of SheetInfo)
        Dim headerOk As Boolean = False

        Try
            If _excelApp IsNot Nothing AndAlso _excelApp.ActiveWorkbook IsNot Nothing Then
                Dim wb = _excelApp.ActiveWorkbook
                Dim activeName As String = ""
                ' ActiveSheet may be unreadable. An empty name just means no row is flagged as
                ' active.
                Try
                    activeName = wb.ActiveSheet.Name
                Catch
                End Try

                ' Enumerates only the Worksheets collection, so chart sheets never appear in the
                ' list.
                For Each ws As Excel.Worksheet In wb.Worksheets
                    Dim info As New SheetInfo()
                    info.SheetName = ws.Name
                    info.Index = ws.Index
                    ' -1 is xlSheetVisible. Both hidden and very hidden sheets therefore count as
                    ' not visible.
                    info.IsVisible = (CInt(ws.Visible) = -1)
                    info.IsActive = (ws.Name = activeName)
                    newSheets.Add(info)
                Next
                ' headerOk marks a complete read. It stays False when no application is bound or
                ' when a COM call throws.
                headerOk = True
            ElseIf _excelApp IsNot Nothing Then
                ' No open workbook: the empty list is a complete result.
                headerOk = True
            End If

        Catch
            ' Excel COM 忙（弹窗/对话框等），跳过本次刷新，等下次
        End Try

        ' ========== 只有数据完整时才更新 _allSheets ==========
        If headerOk Then
            ' The contents are swapped in place, so the list object itself never changes.
            _allSheets.Clear()
            _allSheets.AddRange(newSheets)
        Else
            ' 未取到数据，250ms 后重试（一次性定时器）
            If _refreshDebounce IsNot Nothing Then
                Try
                    ' A separate one-shot timer is used because the debounce timer has just fired.
                    ' Its Tick disposes it and calls RefreshSheetList, so the retry actually runs
                    ' about 250 + 150 ms later, and it keeps repeating at that pace while reads
                    ' fail.
                    Dim retryTimer = New Timer() With {.Interval = 250}
                    AddHandler retryTimer.Tick, Sub(s3, e3)
                                                    retryTimer.Stop()
                                                    retryTimer.Dispose()
                                                    RefreshSheetList()
                                                End Sub
                    retryTimer.Start()
                Catch
                    ' 严格守护：定时器创建/启动失败不影响主流程
                End Try
            End If
        End If

        ' Runs even after a failed read, so the filter, the count text and the empty-state label
        ' stay consistent with the list that was read last.
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' 强制全量刷新（绕过签名检测）。
    ''' 用于：点击按钮、工作簿级事件等需要完全重建列表的场景。
    ''' </summary>
    Private Sub ForceFullRefresh()
        ' 清空筛选框，重置为"全部显示"状态
        If _filterTextBox IsNot Nothing Then
            ' ForeColor is set to TextMuted before Text changes. FilterTextChanged then treats the
            ' TextChanged raised by this assignment as a placeholder change and ignores it.
            _filterTextBox.ForeColor = TextMuted
            _filterTextBox.Text = "输入关键词筛选..."
            _filterTextBox.BackColor = SubtleGray
            If _searchBoxWrapper IsNot Nothing Then
                _searchBoxWrapper.BackColor = SubtleGray
            End If
        End If
        ' Cleared so ApplyFilter rebuilds every item even when the sheets look unchanged.
        _lastListSignature = ""
        ' Called directly, not through the debounce, so the list updates at once. The delayed pass
        ' then catches changes that Excel finishes later.
        DoRefreshSheetList()
        ' 500ms 后发起二次刷新：等 Excel 完成内部处理后同步工作表顺序
        ScheduleDelayedRefresh()
    End Sub

    Private _delayedRefreshTimer As Timer = Nothing

    Private Sub ScheduleDelayedRefresh()
        ' Only one delayed pass is pending at a time. A new request disposes the old timer, so
        ' repeated calls push the refresh back to 500 ms after the last call.
        If _delayedRefreshTimer IsNot Nothing Then
            _delayedRefreshTimer.Stop()
            _delayedRefreshTimer.Dispose()
            _delayedRefreshTimer = Nothing
        End If

        _delayedRefreshTimer = New Timer() With {.Interval = 500}
        AddHandler _delayedRefreshTimer.Tick, Sub(s4, e4)
                                                  _delayedRefreshTimer.Stop()
                                                  _delayedRefreshTimer.Dispose()
                                                  _delayedRefreshTimer = Nothing
                                                  ' The signature is cleared again so the delayed read
                                                  ' always rebuilds the rows.
                                                  _lastListSignature = ""
                                                  DoRefreshSheetList()
                                              End Sub
        _delayedRefreshTimer.Start()
    End Sub

    ' ===== 筛选 =====

    Private Sub FilterTextChanged(sender As Object, e As EventArgs)
        ' 仅在用户实际输入（非占位态）时触发筛选；否则 FilterTextBox.Leave 会错误地清空列表
        If _filterTextBox.ForeColor = TextMuted Then Return
        ' 文本变更时重置签名缓存，确保不会因签名相同而跳过刷新
        _lastListSignature = ""
        ApplyFilter()
    End Sub

    ' ===== 筛选与事件防护 =====

    Private Shared Function BuildSignature(sheets As List(Of SheetInfo), keyword As String) As String
        ' The signature covers the keyword plus each filtered row's index, name, visibility and
        ' active flag. For keyword "a" with rows 1 Data (visible, active) and 2 Arch (hidden) it
        ' becomes "a|1,Data,V,A;2,Arch,H,_;". Selection is not part of the signature.
        Dim sb As New Text.StringBuilder()
        sb.Append(keyword) : sb.Append("|")
        For Each item In sheets
            sb.Append(item.Index).Append(",").Append(item.SheetName).Append(",")
            sb.Append(If(item.IsVisible, "V", "H")).Append(",")
            sb.Append(If(item.IsActive, "A", "_")).Append(";")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the trimmed filter text, or an empty string while the placeholder is shown.
    ''' </summary>
    Private Function GetCurrentFilterKeyword() As String
        Dim keyword As String = ""
        ' The placeholder state is recognised by its muted colour. The literal check below also
        ' clears text that equals the placeholder when the colour is not muted.
        If _filterTextBox IsNot Nothing AndAlso _filterTextBox.ForeColor <> TextMuted Then
            keyword = If(_filterTextBox.Text, "").Trim()
        End If
        If keyword = "输入关键词筛选..." Then keyword = ""
        Return keyword
    End Function

    ''' <summary>
    ''' Matching is a case-insensitive substring test against the name, then against the index
    ''' digits, then against the word '隐藏' for hidden sheets. Keyword '1' matches indices 1, 10 and
    ''' 21 as well as any name containing 1, and '隐' alone matches every hidden sheet.
    ''' </summary>
    Private Shared Function IsFilterMatch(info As SheetInfo, keyword As String) As Boolean
        If info Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(keyword) Then Return True
        Dim key As String = keyword.Trim()
        If key.Length = 0 Then Return True
        If Not String.IsNullOrWhiteSpace(info.SheetName) AndAlso
           info.SheetName.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If info.Index.ToString().IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If Not info.IsVisible AndAlso "隐藏".IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Return False
    End Function

    Private Shared Sub EnableListViewDoubleBuffer(listView As ListView)
        If listView Is Nothing Then Return
        Try
            ' DoubleBuffered is a protected member of Control, so it is set through reflection on
            ' this instance to reduce flicker from the owner-drawn rows. If the property is not
            ' found, the step is skipped.
            Dim prop = GetType(ListView).GetProperty("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If prop IsNot Nothing Then prop.SetValue(listView, True, Nothing)
        Catch
            ' 严格守护：反射失败不影响功能
        End Try
    End Sub

    Private Sub CancelPendingRefresh()
        Try
            ' The debounce timer is only stopped and kept for reuse. The delayed timer is disposed
            ' and cleared, because ScheduleDelayedRefresh creates a fresh one each time.
            If _refreshDebounce IsNot Nothing Then
                _refreshDebounce.Stop()
            End If
        Catch
            ' 少数环境下定时器停止可能触发用户代码异常，静默保护。
        End Try
        Try
            If _delayedRefreshTimer IsNot Nothing Then
                _delayedRefreshTimer.Stop()
                _delayedRefreshTimer.Dispose()
                _delayedRefreshTimer = Nothing
            End If
        Catch
            ' 临时挂起只是 UI 优化，不能影响主流程。
        End Try
    End Sub

    Private Sub SuppressFullRefreshBriefly()
        ' Opens a 900 ms window during which OnWorkbookChanged, OnWorkbookOpened and
        ' OnWorkbookBeforeClose return without refreshing. It also drops any refresh that is
        ' already queued.
        _suppressFullRefreshUntil = DateTime.UtcNow.AddMilliseconds(900)
        CancelPendingRefresh()
    End Sub

    Private Function IsFullRefreshTemporarilySuppressed() As Boolean
        ' Compare <= 0 treats the deadline instant itself as still suppressed. With MinValue the
        ' result is always False.
        Return DateTime.Compare(DateTime.UtcNow, _suppressFullRefreshUntil) <= 0
    End Function

    Private Function CaptureSelectedSheetNames() As HashSet(Of String)
        ' Names are compared case-insensitively, which matches Excel's rule that sheet names
        ' differing only in case refer to the same sheet.
        Dim selectedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If _sheetListView Is Nothing Then Return selectedNames

        Try
            For Each selectedItem As ListViewItem In _sheetListView.SelectedItems
                Dim selectedInfo = TryCast(selectedItem.Tag, SheetInfo)
                If selectedInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectedInfo.SheetName) Then
                    selectedNames.Add(selectedInfo.SheetName)
                End If
            Next
        Catch
        End Try

        Return selectedNames
    End Function

    Private Function GetSheetStatusText(info As SheetInfo) As String
        If info Is Nothing Then Return ""
        ' Hidden takes precedence over active, so an active hidden sheet shows '隐藏'.
        If Not info.IsVisible Then Return "隐藏"
        If info.IsActive Then Return "当前"
        Return ""
    End Function

    ''' <summary>
    ''' 仅更新"当前"标记（不重建列表）。找不到对应工作表时返回 False。
    ''' </summary>
    Private Function TryUpdateActiveSheetMarker(activeSheetName As String) As Boolean
        ' Returns False for empty names so that callers fall back to a full refresh.
        If String.IsNullOrWhiteSpace(activeSheetName) Then Return False
        If _sheetListView Is Nothing Then Return False

        Dim found As Boolean = False
        Dim previousActiveNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The flags are rewritten for every entry before it is known whether the name exists. When
        ' the name is not found, every entry is left inactive until the caller's full refresh
        ' rebuilds them.
        For Each info In _allSheets
            If info.IsActive AndAlso Not String.IsNullOrWhiteSpace(info.SheetName) Then
                previousActiveNames.Add(info.SheetName)
            End If
            Dim isNowActive As Boolean = String.Equals(info.SheetName, activeSheetName, StringComparison.OrdinalIgnoreCase)
            info.IsActive = isNowActive
            If isNowActive Then found = True
        Next
        If Not found Then Return False

        ' Rows can still hold SheetInfo objects from an earlier read when ApplyFilter skipped a
        ' rebuild because the signature matched. Each item's Tag is therefore re-pointed to the
        ' current object by name.
        Dim lookup As New Dictionary(Of String, SheetInfo)(StringComparer.OrdinalIgnoreCase)
        For Each info In _allSheets
            If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.SheetName) Then
                lookup(info.SheetName) = info
            End If
        Next

        Dim invalidatedAny As Boolean = False
        For Each item As ListViewItem In _sheetListView.Items
            Dim itemInfo = TryCast(item.Tag, SheetInfo)
            If itemInfo IsNot Nothing Then
                Dim latest As SheetInfo = Nothing
                If lookup.TryGetValue(itemInfo.SheetName, latest) Then
                    itemInfo = latest
                    item.Tag = latest
                End If
                ' Only the status column text changes here. The green accent and the bold name
                ' come from IsActive when the row repaints.
                If item.SubItems.Count > 2 Then
                    item.SubItems(2).Text = GetSheetStatusText(itemInfo)
                End If
                ' Only the rows losing or gaining the marker are repainted. The whole control is
                ' invalidated if neither row is in the filtered view.
                If previousActiveNames.Contains(itemInfo.SheetName) OrElse
                   String.Equals(itemInfo.SheetName, activeSheetName, StringComparison.OrdinalIgnoreCase) Then
                    _sheetListView.Invalidate(item.Bounds)
                    invalidatedAny = True
                End If
            End If
        Next
        If Not invalidatedAny Then _sheetListView.Invalidate()
        Return True
    End Function

    ''' <summary>
    ''' Switches between the list and a centred message, and picks the message from the sheet count
    ''' and the keyword.
    ''' </summary>
    Private Sub UpdateEmptyState(keyword As String, filteredCount As Integer)
        If _emptyStateLabel Is Nothing OrElse _sheetListView Is Nothing Then Return

        ' The label and the list share _listHost, so exactly one of them is visible at a time.
        Dim showEmpty As Boolean = filteredCount = 0
        _emptyStateLabel.Visible = showEmpty
        _sheetListView.Visible = Not showEmpty

        If showEmpty Then
            ' Three messages are possible: nothing was read at all, nothing is shown without a
            ' keyword, or the keyword matched nothing, for example '未找到与abc匹配的工作表'.
            If _allSheets.Count = 0 Then
                _emptyStateLabel.Text = "当前工作簿暂无工作表"
            ElseIf String.IsNullOrWhiteSpace(keyword) Then
                _emptyStateLabel.Text = "暂无可显示的工作表"
            Else
                _emptyStateLabel.Text = "未找到与" & keyword & "匹配的工作表"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Filters _allSheets by the current keyword, then rebuilds the rows only when the signature
    ''' differs from the last build.
    ''' </summary>
    Private Sub ApplyFilter()
        If _sheetListView Is Nothing Then Return

        Dim keyword As String = GetCurrentFilterKeyword()

        ' 先计算筛选结果，再决定是否重建 ListView items。
        ' 若筛选结果签名未变，仅按需刷新顶部计数文案，避免键盘输入时整表闪烁。
        Dim filtered As New List(Of SheetInfo)
        For Each ws In _allSheets
            If IsFilterMatch(ws, keyword) Then filtered.Add(ws)
        Next

        Dim sig As String = BuildSignature(filtered, keyword)
        ' An equal signature means the same rows in the same state. The items, their selection and
        ' the scroll position are left alone, and only the labels are updated.
        If String.Equals(sig, _lastListSignature, StringComparison.Ordinal) Then
            UpdateEmptyState(keyword, filtered.Count)
            UpdateCountLabel(keyword, filtered.Count)
            Return
        End If

        _lastListSignature = sig
        ' Selection is captured by name before Clear and reapplied to the new items. It therefore
        ' survives rebuilds and reorders as long as the sheet keeps its name.
        Dim selectedNames As HashSet(Of String) = CaptureSelectedSheetNames()
        ' BeginUpdate, with EndUpdate in Finally, suppresses repainting while the items are
        ' replaced, even if building an item throws.
        _sheetListView.BeginUpdate()
        Try
            _sheetListView.Items.Clear()
            For Each ws In filtered
                ' Column 0 holds the index, column 1 the name and column 2 the status text.
                ' ListView_DrawSubItem and TryUpdateActiveSheetMarker rely on these positions.
                Dim item As New ListViewItem(ws.Index.ToString())
                item.SubItems.Add(ws.SheetName)
                item.SubItems.Add(GetSheetStatusText(ws))
                item.Tag = ws
                _sheetListView.Items.Add(item)
                If selectedNames.Contains(ws.SheetName) Then
                    item.Selected = True
                End If
            Next
        Finally
            _sheetListView.EndUpdate()
        End Try

        UpdateEmptyState(keyword, filtered.Count)
        UpdateCountLabel(keyword, filtered.Count)
        _sheetListView.Invalidate()
    End Sub

    Private Sub UpdateCountLabel(keyword As String, filteredCount As Integer)
        If _countLabel Is Nothing Then Return
        ' With 12 sheets and no keyword the label reads '当前工作簿共 12 个工作表'. A keyword matching 3 of
        ' them gives '筛选结果：3 / 12'.
        If String.IsNullOrEmpty(keyword) Then
            _countLabel.Text = $"当前工作簿共 {_allSheets.Count} 个工作表"
        Else
            _countLabel.Text = $"筛选结果：{filteredCount} / {_allSheets.Count}"
        End If
    End Sub

    ' ===== 拖拽排序 =====

    Private Sub ListView_ItemDrag(sender As Object, e As ItemDragEventArgs)
        ' DoDragDrop blocks until the drop finishes or is cancelled, so _dragItem stays set
        ' through DragOver and DragDrop.
        _dragItem = TryCast(e.Item, ListViewItem)
        If _dragItem IsNot Nothing Then
            _sheetListView.DoDragDrop(_dragItem, DragDropEffects.Move)
        End If
    End Sub

    Private Sub ListView_DragOver(sender As Object, e As DragEventArgs)
        e.Effect = DragDropEffects.Move
        Dim pt = _sheetListView.PointToClient(New Point(e.X, e.Y))
        Dim hitItem = _sheetListView.GetItemAt(pt.X, pt.Y)
        Dim oldIndex As Integer = _insertIndex
        If hitItem IsNot Nothing Then
            ' The row is split at its vertical middle. With Bounds.Top 40 and Height 20, midY is
            ' 50, so a pointer at Y 45 inserts before that row and a pointer at Y 55 inserts after
            ' it. Empty space below the rows targets Items.Count.
            Dim midY = hitItem.Bounds.Top + hitItem.Bounds.Height \ 2
            If pt.Y < midY Then
                _insertIndex = hitItem.Index
            Else
                _insertIndex = hitItem.Index + 1
            End If
        Else
            _insertIndex = _sheetListView.Items.Count
        End If
        ' Repaints only when the slot changes, rather than on every mouse move.
        If _insertIndex <> oldIndex Then _sheetListView.Invalidate()
    End Sub

    Private Sub ListView_DragLeave(sender As Object, e As EventArgs)
        If _insertIndex >= 0 Then
            _insertIndex = -1
            _sheetListView.Invalidate()
        End If
    End Sub

    Private Sub ListView_DragDrop(sender As Object, e As DragEventArgs)
        ' The target is recomputed from the drop point instead of being read from _insertIndex,
        ' using the same midpoint rule as DragOver.
        Dim pt = _sheetListView.PointToClient(New Point(e.X, e.Y))
        Dim hitItem = _sheetListView.GetItemAt(pt.X, pt.Y)
        Dim targetIndex As Integer
        If hitItem IsNot Nothing Then
            Dim midY = hitItem.Bounds.Top + hitItem.Bounds.Height \ 2
            targetIndex = If(pt.Y < midY, hitItem.Index, hitItem.Index + 1)
        Else
            targetIndex = _sheetListView.Items.Count
        End If
        _insertIndex = -1

        If _dragItem Is Nothing Then Return
        Dim draggedInfo = TryCast(_dragItem.Tag, SheetInfo)
        If draggedInfo Is Nothing Then Return

        Dim originalIndex As Integer = _dragItem.Index
        ' Dropping into the slot just above or just below the dragged row leaves the order
        ' unchanged. With rows A, B, C, D and A dragged, targets 0 and 1 do nothing.
        If targetIndex = originalIndex OrElse targetIndex = originalIndex + 1 Then
            _dragItem = Nothing
            _sheetListView.Invalidate()
            Return
        End If

        Try
            If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return

            Dim wb = _excelApp.ActiveWorkbook
            Dim srcSheet As Excel.Worksheet = Nothing
            ' Sheets are looked up by name in Excel, because list positions differ from workbook
            ' positions when a filter hides rows.
            Try : srcSheet = TryCast(wb.Worksheets(draggedInfo.SheetName), Excel.Worksheet) : Catch : End Try
            If srcSheet Is Nothing Then Return

            Dim lastSheetIndex As Integer = wb.Worksheets.Count
            ' While the sheet is moved, OnSheetActivated returns early. The list is refreshed once
            ' afterwards through RefreshSheetList.
            _suppressRefresh = True

            ' A slot past the last row moves the sheet after the workbook's last worksheet, and
            ' slot 0 moves it before the first worksheet, even if the filtered view shows other
            ' rows there. Any other slot moves it before the sheet shown in that row. For example,
            ' with rows A, B, C, D, dragging A to slot 3 moves A before D, giving B, C, A, D.
            If targetIndex >= _sheetListView.Items.Count Then
                Dim lastSheet = TryCast(wb.Worksheets(lastSheetIndex), Excel.Worksheet)
                If lastSheet IsNot Nothing AndAlso lastSheet.Name <> srcSheet.Name Then
                    srcSheet.Move(After:=lastSheet)
                End If
            ElseIf targetIndex = 0 Then
                Dim firstSheet = TryCast(wb.Worksheets(1), Excel.Worksheet)
                If firstSheet IsNot Nothing AndAlso firstSheet.Name <> srcSheet.Name Then
                    srcSheet.Move(Before:=firstSheet)
                End If
            Else
                Dim targetInfo = TryCast(_sheetListView.Items(targetIndex).Tag, SheetInfo)
                If targetInfo IsNot Nothing Then
                    Dim targetSheet As Excel.Worksheet = Nothing
                    Try : targetSheet = TryCast(wb.Worksheets(targetInfo.SheetName), Excel.Worksheet) : Catch : End Try
                    If targetSheet IsNot Nothing AndAlso targetSheet.Name <> srcSheet.Name Then
                        srcSheet.Move(Before:=targetSheet)
                    End If
                End If
            End If

            _suppressRefresh = False
            _dragItem = Nothing
            RefreshSheetList()
        Catch
            ' The failure path clears the same state and still asks for a refresh, so the list
            ' matches whatever order Excel ended up with.
            _suppressRefresh = False
            _dragItem = Nothing
            Try : RefreshSheetList() : Catch : End Try
        End Try
    End Sub

    Private Sub SheetList_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only a plain left press sets the Shift anchor, so Shift-clicks extend from the last
        ' plain click.
        If e.Button = MouseButtons.Left AndAlso Not Control.ModifierKeys.HasFlag(Keys.Shift) AndAlso
           Not Control.ModifierKeys.HasFlag(Keys.Control) Then
            Dim pressedItem = _sheetListView.GetItemAt(e.X, e.Y)
            If pressedItem IsNot Nothing Then
                _shiftAnchorIndex = pressedItem.Index
            End If
        End If
    End Sub

    Private Sub SheetItem_Click(sender As Object, e As MouseEventArgs)
        ' Ctrl and Shift clicks only change the selection; activation happens only for a single
        ' plain selection. This handler serves both MouseClick and MouseDoubleClick.
        If Control.ModifierKeys.HasFlag(Keys.Shift) OrElse Control.ModifierKeys.HasFlag(Keys.Control) Then
            Return
        End If

        If _sheetListView.SelectedItems.Count <> 1 Then Return

        Dim selectedInfo = TryCast(_sheetListView.SelectedItems(0).Tag, SheetInfo)
        If selectedInfo Is Nothing Then Return

        Try
            If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return
            ' An already active sheet only gets its marker repainted, with no COM activation.
            If selectedInfo.IsActive Then
                TryUpdateActiveSheetMarker(selectedInfo.SheetName)
                Return
            End If
            ' The suppression window and _suppressRefresh stop the workbook-level and
            ' SheetActivate handlers from rebuilding the list because of this activation. The
            ' marker is moved directly afterwards instead.
            SuppressFullRefreshBriefly()
            _suppressRefresh = True
            Try
                _excelApp.ActiveWorkbook.Sheets(selectedInfo.SheetName).Activate()
            Finally
                _suppressRefresh = False
            End Try
            TryUpdateActiveSheetMarker(selectedInfo.SheetName)
        Catch
        End Try
    End Sub

    Private Sub ListView_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = True
    End Sub

    Private Sub ListView_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        ' Cell backgrounds and text come from ListView_DrawSubItem; this method only paints the
        ' insertion line. DrawSubItem calls it again after the last column so the line ends up on
        ' top of the cell fills.
        e.DrawDefault = False
        If _insertIndex >= 0 Then
            Dim lineY As Integer = -1
            ' The line goes on the top edge of the row at _insertIndex, or on the bottom edge of
            ' the last row when the slot is Items.Count. The arrow is a triangle 6 px wide and 8
            ' px tall at the left edge.
            If _insertIndex = e.ItemIndex Then
                lineY = e.Bounds.Top
            ElseIf _insertIndex = e.ItemIndex + 1 AndAlso e.ItemIndex = _sheetListView.Items.Count - 1 Then
                lineY = e.Bounds.Bottom - 1
            End If
            If lineY >= 0 Then
                Using linePen As New Pen(InsertLineColor, 2.0F)
                    e.Graphics.DrawLine(linePen, 0, lineY, _sheetListView.ClientSize.Width, lineY)
                End Using
                Using arrowBrush As New SolidBrush(InsertLineColor)
                    Dim arrowPts As Point() = {New Point(0, lineY - 4), New Point(6, lineY), New Point(0, lineY + 4)}
                    e.Graphics.FillPolygon(arrowBrush, arrowPts)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints each cell in turn: the background, the active accent, then the text in a font and
    ''' colour chosen by column.
    ''' </summary>
    Private Sub ListView_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        Dim info = TryCast(e.Item.Tag, SheetInfo)
        Dim bgColor As Color
        ' Selected rows get SelectedBg, odd indices get ZebraGray, and all other rows are white.
        If e.Item.Selected Then
            bgColor = SelectedBg
        ElseIf e.ItemIndex Mod 2 = 1 Then
            bgColor = ZebraGray
        Else
            bgColor = Color.White
        End If

        Using bg As New SolidBrush(bgColor)
            e.Graphics.FillRectangle(bg, e.Bounds)
        End Using

        ' Because this runs once per column, the 3 px accent is drawn at the left edge of every
        ' cell in the active row.
        If info IsNot Nothing AndAlso info.IsActive Then
            Using activeAccent As New SolidBrush(ExcelGreen)
                e.Graphics.FillRectangle(activeAccent, e.Bounds.X, e.Bounds.Y, 3, e.Bounds.Height)
            End Using
        End If

        Dim subText As String = If(e.SubItem IsNot Nothing, e.SubItem.Text, "")
        Dim textColor As Color = TextPrimary
        ' drawFont starts as the control's own font. It is replaced by a new Font for column 0,
        ' for column 2, and for the name of the active row, and the Dispose check below frees
        ' exactly those fonts, never Me.Font.
        Dim drawFont As Font = Me.Font

        Select Case e.ColumnIndex
            Case 0
                textColor = TextMuted
                drawFont = New Font("Microsoft YaHei UI", 8.5F)
            ' '当前' is drawn in bold green. Any other status text, which means '隐藏' or empty, uses
            ' HiddenColor.
            Case 2
                If String.Equals(subText, "当前", StringComparison.Ordinal) Then
                    textColor = ExcelGreen
                    drawFont = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Bold)
                Else
                    textColor = HiddenColor
                    drawFont = New Font("Microsoft YaHei UI", 8.0F)
                End If
            Case Else
                If info IsNot Nothing AndAlso info.IsActive Then
                    textColor = ExcelGreen
                    drawFont = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold)
                End If
        End Select

        Dim textRect As Rectangle = e.Bounds
        ' Leaves 6 px of padding on both sides. Index text is centred; the other columns are
        ' left-aligned, because TextFormatFlags.Default adds no alignment bit.
        textRect.Inflate(-6, 0)
        Dim flags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or
                                       TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
        If e.ColumnIndex = 0 Then
            flags = flags Or TextFormatFlags.HorizontalCenter
        Else
            flags = flags Or TextFormatFlags.Default
        End If
        TextRenderer.DrawText(e.Graphics, subText, drawFont, textRect, textColor, flags)
        If e.ColumnIndex = 0 OrElse e.ColumnIndex = 2 OrElse
           (e.ColumnIndex = 1 AndAlso info IsNot Nothing AndAlso info.IsActive) Then
            drawFont.Dispose()
        End If
        ' The insert line is drawn again over the painted cells once the last column is done.
        If e.ColumnIndex = _sheetListView.Columns.Count - 1 Then
            ListView_DrawItem(sender, New DrawListViewItemEventArgs(e.Graphics, e.Item, e.Item.Bounds, e.ItemIndex, e.ItemState))
        End If
    End Sub

    ' ===== Excel 事件处理器（带 InvokeRequired 保护） =====

    Private Sub OnWorkbookChanged(wb As Excel.Workbook)
        ' Skipped during the window opened by a panel click. Otherwise it is marshalled to the UI
        ' thread and runs as a full refresh with the filter reset.
        If IsFullRefreshTemporarilySuppressed() Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       ForceFullRefresh()
                                   End Sub))
        Else
            ForceFullRefresh()
        End If
    End Sub

    ''' <summary>
    ''' A new sheet changes the set of rows, so this goes through the debounced refresh rather than
    ''' the marker shortcut.
    ''' </summary>
    Private Sub OnSheetChanged(wb As Excel.Workbook, sh As Object)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       RefreshSheetList()
                                   End Sub))
        Else
            RefreshSheetList()
        End If
    End Sub

    Private Sub OnSheetActivated(sh As Object)
        ' Returns while the panel itself is activating or moving sheets, because those paths
        ' update the list themselves.
        If _suppressRefresh Then Return

        Dim activeName As String = ""
        Try
            ' The name is read on the thread that raised the event. A sheet that fails the
            ' Worksheet cast falls back to the workbook's ActiveSheet name, and any failure ends
            ' in an empty name.
            Dim ws = TryCast(sh, Excel.Worksheet)
            If ws IsNot Nothing Then activeName = ws.Name
        Catch
            activeName = ""
        End Try
        If String.IsNullOrWhiteSpace(activeName) Then
            Try : activeName = _excelApp.ActiveWorkbook.ActiveSheet.Name : Catch : activeName = "" : End Try
        End If

        Dim updateAction As Action = Sub()
                                         ' Moves the marker in place when the sheet is already
                                         ' listed. An unknown sheet or an empty name triggers a
                                         ' debounced full read instead.
                                         Dim handled = TryUpdateActiveSheetMarker(activeName)
                                         If Not handled Then RefreshSheetList()
                                     End Sub

        If InvokeRequired Then
            BeginInvoke(updateAction)
        Else
            updateAction.Invoke()
        End If
    End Sub

    Private Sub OnWorkbookOpened(wb As Excel.Workbook)
        If IsFullRefreshTemporarilySuppressed() Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       ForceFullRefresh()
                                   End Sub))
        Else
            ForceFullRefresh()
        End If
    End Sub

    Private Sub OnWorkbookDeactivated(wb As Excel.Workbook)
        ' 不调用 RefreshSheetList() — Deactivate 不修改工作表结构
    End Sub

    ''' <summary>
    ''' Cancel is never changed. The immediate read may still see the closing workbook; the 500 ms
    ''' pass started by ForceFullRefresh reads again afterwards.
    ''' </summary>
    Private Sub OnWorkbookBeforeClose(wb As Excel.Workbook, ByRef Cancel As Boolean)
        If IsFullRefreshTemporarilySuppressed() Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       ForceFullRefresh()
                                   End Sub))
        Else
            ForceFullRefresh()
        End If
    End Sub

    Private Sub OnSheetBeforeDelete(sh As Object)
        ' Goes through the 150 ms debounce instead of reading at once, because the event fires
        ' before the sheet is removed.
        If InvokeRequired Then
            BeginInvoke(New Action(Sub()
                                       RefreshSheetList()
                                   End Sub))
        Else
            RefreshSheetList()
        End If
    End Sub

    ''' <summary>已挂接事件的 Excel 实例（Nothing 表示未挂接），重复调用安全</summary>
    Private _eventsApp As Excel.Application = Nothing

    Private Sub ReattachExcelEvents()
        ' Calling it again while _eventsApp is set does nothing. The bulk operations can therefore
        ' call it in Finally without subscribing the handlers twice.
        If _excelApp Is Nothing OrElse _eventsApp IsNot Nothing Then Return
        _eventsApp = _excelApp
        AddHandler _eventsApp.WorkbookActivate, AddressOf OnWorkbookChanged
        ' The cast to AppEvents_Event selects the NewWorkbook event, which would otherwise clash
        ' with the Application member of the same name.
        AddHandler CType(_eventsApp, Excel.AppEvents_Event).NewWorkbook, AddressOf OnWorkbookChanged
        AddHandler _eventsApp.WorkbookNewSheet, AddressOf OnSheetChanged
        AddHandler _eventsApp.SheetActivate, AddressOf OnSheetActivated
        AddHandler _eventsApp.WorkbookOpen, AddressOf OnWorkbookOpened
        AddHandler _eventsApp.WorkbookDeactivate, AddressOf OnWorkbookDeactivated
        AddHandler _eventsApp.WorkbookBeforeClose, AddressOf OnWorkbookBeforeClose
        AddHandler _eventsApp.SheetBeforeDelete, AddressOf OnSheetBeforeDelete
    End Sub

    Private Sub DetachExcelEvents()
        ' _eventsApp is cleared even if removing a handler throws, so the next ReattachExcelEvents
        ' subscribes again from scratch.
        If _eventsApp Is Nothing Then Return
        Try
            RemoveHandler _eventsApp.WorkbookActivate, AddressOf OnWorkbookChanged
            RemoveHandler CType(_eventsApp, Excel.AppEvents_Event).NewWorkbook, AddressOf OnWorkbookChanged
            RemoveHandler _eventsApp.WorkbookNewSheet, AddressOf OnSheetChanged
            RemoveHandler _eventsApp.SheetActivate, AddressOf OnSheetActivated
            RemoveHandler _eventsApp.WorkbookOpen, AddressOf OnWorkbookOpened
            RemoveHandler _eventsApp.WorkbookDeactivate, AddressOf OnWorkbookDeactivated
            RemoveHandler _eventsApp.WorkbookBeforeClose, AddressOf OnWorkbookBeforeClose
            RemoveHandler _eventsApp.SheetBeforeDelete, AddressOf OnSheetBeforeDelete
        Catch
        End Try
        _eventsApp = Nothing
    End Sub

    ' ===== 右键菜单 =====

    Private Sub SheetList_MouseUp(sender As Object, e As MouseEventArgs)
        ' 左键：Shift+点击锚点范围选
        If e.Button = MouseButtons.Left Then
            ' Releasing the button with Shift held and an anchor set selects exactly the rows
            ' between the anchor and the clicked row and clears all others. With anchor 2, a
            ' Shift-click on row 5 selects rows 2 to 5.
            If Control.ModifierKeys.HasFlag(Keys.Shift) AndAlso _shiftAnchorIndex >= 0 Then
                Dim shiftItem = _sheetListView.GetItemAt(e.X, e.Y)
                If shiftItem IsNot Nothing Then
                    Dim lo = Math.Min(_shiftAnchorIndex, shiftItem.Index)
                    Dim hi = Math.Max(_shiftAnchorIndex, shiftItem.Index)
                    _sheetListView.BeginUpdate()
                    For i = 0 To _sheetListView.Items.Count - 1
                        _sheetListView.Items(i).Selected = (i >= lo AndAlso i <= hi)
                    Next
                    _sheetListView.EndUpdate()
                End If
            End If
            Return
        End If

        If e.Button <> MouseButtons.Right Then Return

        ' 右键菜单弹出时，如果点中的项没有被选中就自动选他
        Dim clicked = _sheetListView.GetItemAt(e.X, e.Y)
        ' Right-clicking an unselected row makes it the only selection. Right-clicking inside an
        ' existing selection keeps that selection, so menu actions apply to the whole group.
        If clicked IsNot Nothing AndAlso Not clicked.Selected Then
            _sheetListView.SelectedItems.Clear()
            clicked.Selected = True
        End If

        ' 动态更新右键菜单项
        Dim exportItem As ToolStripMenuItem = Nothing
        Try
            ' Items whose captions change are found by text prefix, which matches both a counted
            ' caption such as '导出 3 个工作表...' and the default one. The select-all and print items
            ' are found by Name instead.
            For Each tsi As ToolStripItem In _ctxMenu.Items
                Dim tsm = TryCast(tsi, ToolStripMenuItem)
                If tsm IsNot Nothing AndAlso tsm.Text IsNot Nothing AndAlso tsm.Text.StartsWith("导出") Then
                    exportItem = tsm
                    Exit For
                End If
            Next
        Catch
        End Try
        If exportItem IsNot Nothing Then
            Dim selCount = _sheetListView.SelectedItems.Count
            exportItem.Text = If(selCount > 0, $"导出 {selCount} 个工作表...", "导出选中工作表...")
            exportItem.Enabled = selCount > 0
        End If

        Dim selectAllItem As ToolStripMenuItem = Nothing
        Try
            Dim foundItems = _ctxMenu.Items.Find("mnuSelectAll", False)
            If foundItems IsNot Nothing AndAlso foundItems.Length > 0 Then
                selectAllItem = TryCast(foundItems(0), ToolStripMenuItem)
            End If
        Catch
        End Try
        If selectAllItem IsNot Nothing Then
            Dim totalCount = _sheetListView.Items.Count
            selectAllItem.Enabled = totalCount > 0
            selectAllItem.Text = If(totalCount > 0, $"全选（{totalCount} 个）", "全选")
        End If

        Dim batchRenameItem As ToolStripMenuItem = Nothing
        Try
            For Each tsi As ToolStripItem In _ctxMenu.Items
                Dim tsm = TryCast(tsi, ToolStripMenuItem)
                If tsm IsNot Nothing AndAlso tsm.Text IsNot Nothing AndAlso tsm.Text.StartsWith("批量重命名", StringComparison.OrdinalIgnoreCase) Then
                    batchRenameItem = tsm
                    Exit For
                End If
            Next
        Catch
        End Try
        If batchRenameItem IsNot Nothing Then
            Dim selCount = _sheetListView.SelectedItems.Count
            batchRenameItem.Enabled = selCount > 0
            batchRenameItem.Text = If(selCount > 0, $"批量重命名（{selCount} 个）...", "批量重命名...")
        End If

        Dim standardPrintItem As ToolStripMenuItem = Nothing
        Try
            Dim foundItems = _ctxMenu.Items.Find("mnuStandardPrintSetup", False)
            If foundItems IsNot Nothing AndAlso foundItems.Length > 0 Then
                standardPrintItem = TryCast(foundItems(0), ToolStripMenuItem)
            End If
        Catch
        End Try
        If standardPrintItem IsNot Nothing Then
            Dim selCount = _sheetListView.SelectedItems.Count
            standardPrintItem.Enabled = selCount > 0
            standardPrintItem.Text = If(selCount > 0, $"标准打印/PDF准备（{selCount} 个）...", "标准打印/PDF准备...")
        End If

        Dim unhideItem As ToolStripMenuItem = Nothing
        Try
            For Each tsi As ToolStripItem In _ctxMenu.Items
                Dim tsm = TryCast(tsi, ToolStripMenuItem)
                ' The unhide item keeps a fixed caption, so an exact text match works. It is
                ' enabled only when at least one selected row is hidden.
                If tsm IsNot Nothing AndAlso String.Equals(tsm.Text, "取消隐藏", StringComparison.OrdinalIgnoreCase) Then
                    unhideItem = tsm
                    Exit For
                End If
            Next
        Catch
        End Try
        If unhideItem IsNot Nothing Then
            Dim hasHidden = False
            Try
                For Each selectedItem As ListViewItem In _sheetListView.SelectedItems
                    Dim info = TryCast(selectedItem.Tag, SheetInfo)
                    If info IsNot Nothing AndAlso Not info.IsVisible Then
                        hasHidden = True
                        Exit For
                    End If
                Next
            Catch
            End Try
            unhideItem.Enabled = hasHidden
        End If
    End Sub

    ''' <summary>
    ''' Makes the selected hidden sheets visible and reports how many were restored.
    ''' </summary>
    Private Sub CtxUnhide_Click(sender As Object, e As EventArgs)
        If _sheetListView Is Nothing OrElse _sheetListView.SelectedItems.Count = 0 Then Return
        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return

        Dim selectedNames As New List(Of String)
        For Each item As ListViewItem In _sheetListView.SelectedItems
            Dim info = TryCast(item.Tag, SheetInfo)
            ' Only selected rows that are already marked hidden are collected; visible selections
            ' are ignored.
            If info IsNot Nothing AndAlso Not info.IsVisible AndAlso Not String.IsNullOrWhiteSpace(info.SheetName) Then
                selectedNames.Add(info.SheetName)
            End If
        Next
        If selectedNames.Count = 0 Then Return

        Dim restoredCount = 0
        Dim eventsWas = True
        Dim screenUpdating = True
        ' The current EnableEvents and ScreenUpdating values are saved so that Finally restores
        ' them rather than forcing them on.
        Try : eventsWas = _excelApp.EnableEvents : Catch : End Try
        Try : screenUpdating = _excelApp.ScreenUpdating : Catch : End Try
        Try
            ' The handlers come off before any sheet changes, so each unhide does not queue a
            ' panel refresh. Finally reattaches them and asks for one refresh.
            DetachExcelEvents()
            Try : _excelApp.ScreenUpdating = False : Catch : End Try
            Try : _excelApp.EnableEvents = False : Catch : End Try
            Dim wb = _excelApp.ActiveWorkbook
            For Each sName In selectedNames
                Try
                    Dim targetSheet As Excel.Worksheet = Nothing
                    Try : targetSheet = TryCast(wb.Worksheets(sName), Excel.Worksheet) : Catch : targetSheet = Nothing : End Try
                    ' Any value other than -1 (xlSheetVisible) counts as hidden, so very hidden
                    ' sheets are restored too. A failure on one sheet is skipped.
                    If targetSheet IsNot Nothing AndAlso CInt(targetSheet.Visible) <> -1 Then
                        targetSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible
                        restoredCount += 1
                    End If
                Catch
                    ' 严格守护：单表处理异常，跳过继续
                End Try
            Next
        Finally
            Try : _excelApp.EnableEvents = eventsWas : Catch : End Try
            Try : _excelApp.ScreenUpdating = screenUpdating : Catch : End Try
            ReattachExcelEvents()
            RefreshSheetList()
        End Try

        If restoredCount > 0 Then
            Try : MessageBox.Show($"已取消隐藏 {restoredCount} 个工作表。", "取消隐藏", MessageBoxButtons.OK, MessageBoxIcon.Information) : Catch : End Try
        End If
    End Sub

    ''' <summary>
    ''' Selects every row currently shown, which under a filter means only the matching rows.
    ''' </summary>
    Private Sub CtxSelectAll_Click(sender As Object, e As EventArgs)
        If _sheetListView Is Nothing OrElse _sheetListView.Items.Count = 0 Then Return

        _sheetListView.BeginUpdate()
        Try
            For Each item As ListViewItem In _sheetListView.Items
                item.Selected = True
            Next
            If _sheetListView.Items.Count > 0 Then
                ' Resets the Shift anchor to the first row, so a following Shift-click extends
                ' from the top.
                _shiftAnchorIndex = 0
                _sheetListView.Items(0).Focused = True
                Try : _sheetListView.EnsureVisible(0) : Catch : End Try
            End If
        Finally
            _sheetListView.EndUpdate()
        End Try
    End Sub

    Private Sub CtxRename_Click(sender As Object, e As EventArgs)
        If _sheetListView.SelectedItems.Count <> 1 Then
            MessageBox.Show("请选中一个工作表进行重命名。", "重命名", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim selectedInfo = TryCast(_sheetListView.SelectedItems(0).Tag, SheetInfo)
        If selectedInfo Is Nothing Then Return

        ' The dialog is built in code. The preview strip sits at Y 14, the text box at Y 52 and
        ' the buttons at Y 88, so the requested client area is 360 x 132.
        Dim renameForm As New Form() With {
            .Text = "重命名工作表",
            .FormBorderStyle = FormBorderStyle.Sizable,
            .StartPosition = FormStartPosition.Manual,
            .MinimumSize = New Size(330, 120),
            .AutoScaleMode = AutoScaleMode.Dpi,
            .AutoScroll = True,
            .MaximizeBox = True,
            .MinimizeBox = False,
            .BackColor = Color.White,
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .TopMost = True,
            .ShowInTaskbar = False,
            .ClientSize = New Size(360, 120)
        }

        Dim sideMargin As Integer = 16
        Dim contentY As Integer = 14
        Dim contentWidth As Integer = renameForm.ClientSize.Width

        Dim previewLabel As New Label() With {
            .Text = $"将 {ChrW(8220)}{selectedInfo.SheetName}{ChrW(8221)} 重命名为：",
            .Location = New Point(8, 6),
            .AutoSize = True,
            .ForeColor = ExcelGreen,
            .BackColor = Color.FromArgb(248, 248, 248),
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
        }

        Dim previewPanel As New Panel() With {
            .Location = New Point(sideMargin, contentY),
            .Size = New Size(contentWidth - sideMargin * 2, 30),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(previewPanel, ExcelGreen)
        previewPanel.Controls.Add(previewLabel)
        renameForm.Controls.Add(previewPanel)

        contentY += 38

        Dim renameTextBox As New TextBox() With {
            .Text = selectedInfo.SheetName
        }
        Dim textPanel = WinFormsDialogHelper.CreateFeatureTextBoxPanel(renameTextBox, contentWidth - sideMargin * 2, 28)
        textPanel.Location = New Point(sideMargin, contentY)
        renameForm.Controls.Add(textPanel)

        contentY += 36

        Dim btnOk = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOk.Size = New Size(80, 28)
        ' OK is right-aligned at X 264 (360 - 16 - 80), and Cancel sits 8 px to its left at X 176.
        btnOk.Location = New Point(contentWidth - sideMargin - btnOk.Width, contentY)
        Dim btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnCancel.Size = New Size(btnOk.Width, 28)
        btnCancel.Location = New Point(btnOk.Left - btnCancel.Width - 8, contentY)

        AddHandler btnOk.Click, Sub(s2, e2) renameForm.DialogResult = DialogResult.OK
        AddHandler btnCancel.Click, Sub(s2, e2) renameForm.DialogResult = DialogResult.Cancel

        renameForm.AcceptButton = btnOk
        renameForm.CancelButton = btnCancel
        renameForm.Controls.AddRange(New Control() {btnOk, btnCancel})
        renameForm.ClientSize = New Size(contentWidth, contentY + 44)
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(
            renameForm,
            New Size(contentWidth, contentY + 44),
            renameForm.MinimumSize,
            New Size(contentWidth, contentY + 44),
            True, 48, 72, True)
        Dim renameDialogScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(renameForm, New Size(contentWidth, contentY + 44), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(renameForm, renameDialogScale, 8.0F, 10.5F)

        renameTextBox.SelectAll()
        renameTextBox.Focus()

        Dim renameResult As DialogResult = renameForm.ShowDialog()
        ' The text is read before Dispose because the text box is disposed together with the form.
        Dim newName = renameTextBox.Text.Trim()
        renameForm.Dispose()
        If renameResult <> DialogResult.OK Then Return

        ' Empty input or an unchanged name ends the rename here, before any COM call.
        If String.IsNullOrEmpty(newName) OrElse newName = selectedInfo.SheetName Then Return

        Dim prog As New ExportProgressDialog("重命名")
        prog.Show()
        Try
            prog.UpdateStatus($"正在重命名为 {newName}...", 40)
            ' This Return still runs Finally, which closes the progress dialog and refreshes the
            ' list.
            If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return

            DetachExcelEvents()
            Try : _excelApp.ScreenUpdating = False : Catch : End Try
            Try : _excelApp.EnableEvents = False : Catch : End Try

            Dim ws = TryCast(_excelApp.ActiveWorkbook.Worksheets(selectedInfo.SheetName), Excel.Worksheet)
            ' Excel rejects duplicate or invalid names by throwing. The Catch shows that message.
            If ws IsNot Nothing Then ws.Name = newName

            prog.UpdateStatus("完成！", 100)
            System.Threading.Thread.Sleep(200)
        Catch ex As Exception
            MessageBox.Show($"重命名失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Unlike the unhide and delete commands, this Finally switches EnableEvents and
            ' ScreenUpdating back on rather than restoring saved values.
            Try : _excelApp.EnableEvents = True : Catch : End Try
            Try : _excelApp.ScreenUpdating = True : Catch : End Try
            ReattachExcelEvents()
            prog.Close()
            RefreshSheetList()
        End Try
    End Sub

    ''' <summary>
    ''' Opens the batch-rename dialog for the names of the selected rows.
    ''' </summary>
    Private Sub CtxSmartRename_Click(sender As Object, e As EventArgs)
        If _sheetListView Is Nothing OrElse _sheetListView.SelectedItems.Count = 0 Then
            MessageBox.Show("请先选中要重命名的工作表（可用 Ctrl/Shift 多选）。", "批量重命名", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then
            MessageBox.Show("未检测到活动工作簿。", "批量重命名", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Names come from the selected rows' Tags; rows without a usable name are skipped.
        Dim selectedSheets As List(Of String) = GetSelectedSheetNamesFromListView()
        If selectedSheets.Count = 0 Then Return

        Try
            Dim viewModel As New Cost.工作表工具.工作表导航.批量重命名.BatchRenameViewModel(_excelApp, selectedSheets)

            ' Shown modally over the host form when there is one. Finally refreshes the list
            ' whether the dialog renamed anything or failed to open.
            Using win As New BatchRenameWinFormsDialog(viewModel)
                Dim owner As Form = Me.FindForm
                If owner IsNot Nothing Then
                    win.ShowDialog(owner)
                Else
                    win.ShowDialog()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("打开窗口失败：" & ex.Message, "批量重命名", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RefreshSheetList()
        End Try
    End Sub

    Private Sub CtxStandardPrintSetup_Click(sender As Object, e As EventArgs)
        If _sheetListView Is Nothing OrElse _sheetListView.SelectedItems.Count = 0 Then
            MessageBox.Show("请先选中要设置的工作表（可用 Ctrl/Shift 多选）。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then
            MessageBox.Show("未检测到活动工作簿。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim selectedSheets As List(Of String) = GetSelectedSheetNamesFromListView()
        If selectedSheets.Count = 0 Then Return

        Try
            ' owner can be Nothing when the panel is not hosted on a form. It is passed through
            ' unchanged.
            Dim owner As Form = Me.FindForm
            工作表工具.工作表导航.标准打印准备.StandardPrintSetupModule.ExecuteForSheets(_excelApp, selectedSheets, owner)
        Catch ex As Exception
            MessageBox.Show("打开窗口失败：" & ex.Message, "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RefreshSheetList()
        End Try
    End Sub

    Private Function GetSelectedSheetNamesFromListView() As List(Of String)
        Dim result As New List(Of String)
        If _sheetListView Is Nothing Then Return result
        For Each item As ListViewItem In _sheetListView.SelectedItems
            Dim info = TryCast(item.Tag, SheetInfo)
            If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.SheetName) Then
                result.Add(info.SheetName)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Deletes the selected worksheets after confirmation, always keeping at least one worksheet in
    ''' the workbook.
    ''' </summary>
    Private Sub CtxDelete_Click(sender As Object, e As EventArgs)
        If _sheetListView Is Nothing OrElse _sheetListView.SelectedItems.Count = 0 Then
            MessageBox.Show("请先选中要删除的工作表。", "删除", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then
            MessageBox.Show("未检测到活动工作簿。", "删除", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim wb = _excelApp.ActiveWorkbook
        Dim selectedNames As New List(Of String)
        For Each item As ListViewItem In _sheetListView.SelectedItems
            Dim info = TryCast(item.Tag, SheetInfo)
            If info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.SheetName) Then
                selectedNames.Add(info.SheetName)
            End If
        Next
        If selectedNames.Count = 0 Then Return

        ' Worksheets.Count counts only worksheets, so a workbook with a single worksheet is
        ' refused outright.
        Dim wholeCount = wb.Worksheets.Count
        If wholeCount <= 1 Then
            MessageBox.Show("当前工作簿只剩 1 个工作表，不能删除。", "删除", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim confirmText = If(selectedNames.Count = 1,
            $"确定要删除工作表【{selectedNames(0)}】吗？{vbCrLf}此操作不可撤销。",
            $"确定要删除选中的 {selectedNames.Count} 个工作表吗？{vbCrLf}此操作不可撤销。")

        If MessageBox.Show(confirmText, "删除", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return

        ' DisplayAlerts, EnableEvents and ScreenUpdating are saved here and restored in Finally.
        ' Turning DisplayAlerts off suppresses Excel's own delete prompt after the panel's
        ' confirmation.
        Dim alertState = True
        Dim eventsWas = True
        Dim screenUpdating = True
        Try : alertState = _excelApp.DisplayAlerts : Catch : End Try
        Try : eventsWas = _excelApp.EnableEvents : Catch : End Try
        Try : screenUpdating = _excelApp.ScreenUpdating : Catch : End Try

        Dim deletedCount = 0
        Try
            DetachExcelEvents()
            Try : _excelApp.ScreenUpdating = False : Catch : End Try
            Try : _excelApp.DisplayAlerts = False : Catch : End Try
            Try : _excelApp.EnableEvents = False : Catch : End Try

            For Each sName In selectedNames
                ' Stops before the last worksheet is deleted. With three worksheets all selected,
                ' the first two names are deleted and the third stays.
                If wb.Worksheets.Count <= 1 Then Exit For
                Try
                    Dim ws As Excel.Worksheet = Nothing
                    Try : ws = TryCast(wb.Worksheets(sName), Excel.Worksheet) : Catch : ws = Nothing : End Try
                    If ws IsNot Nothing Then
                        ws.Delete()
                        deletedCount += 1
                    End If
                Catch ex As Exception
                    ' A failed delete is reported, and the loop continues with the next name.
                    MessageBox.Show($"删除工作表【{sName}】失败：{ex.Message}", "删除", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Next
        Finally
            Try : _excelApp.EnableEvents = eventsWas : Catch : End Try
            Try : _excelApp.DisplayAlerts = alertState : Catch : End Try
            Try : _excelApp.ScreenUpdating = screenUpdating : Catch : End Try
            ReattachExcelEvents()
            RefreshSheetList()
        End Try

        If deletedCount > 0 Then
            MessageBox.Show($"已删除 {deletedCount} 个工作表。", "删除", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Reorders all worksheets of the active workbook by name after confirmation.
    ''' </summary>
    Private Sub CtxSortByName_Click(sender As Object, e As EventArgs)
        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return
        Dim wb = _excelApp.ActiveWorkbook

        Dim confirm = MessageBox.Show("将按工作表名称（升序）重新排列所有工作表，是否继续？",
            "按名称排序", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
        If confirm <> DialogResult.OK Then Return

        Dim prog As New ExportProgressDialog("按名称排序")
        prog.Show()
        Try
            ' The handlers are detached and _suppressRefresh is set for the whole reorder. Finally
            ' clears both and issues one refresh.
            DetachExcelEvents()
            Try : _excelApp.ScreenUpdating = False : Catch : End Try
            Try : _excelApp.EnableEvents = False : Catch : End Try
            _suppressRefresh = True

            prog.UpdateStatus("正在收集工作表名称...", 10)

            Dim sheetNames As New List(Of String)
            For Each ws As Excel.Worksheet In wb.Worksheets
                sheetNames.Add(ws.Name)
            Next
            ' Only worksheets are collected. They are sorted with current-culture,
            ' case-insensitive comparison.
            sheetNames.Sort(StringComparer.CurrentCultureIgnoreCase)

            For i = 0 To sheetNames.Count - 1
                ' Progress runs from 15 to just under 95. With 4 sheets, i = 2 gives 15 + 80 * 2 /
                ' 4 = 55.
                Dim pct As Integer = 15 + CInt(80 * i / sheetNames.Count)
                prog.UpdateStatus($"正在移动：{sheetNames(i)} ({i + 1}/{sheetNames.Count})", pct)
                Dim ws = TryCast(wb.Worksheets(sheetNames(i)), Excel.Worksheet)
                If ws Is Nothing Then Continue For

                ' The first name goes before the first worksheet, and each later name goes right
                ' after its predecessor. Names C, A, B therefore end up in the order A, B, C.
                If i = 0 Then
                    ws.Move(Before:=wb.Worksheets(1))
                Else
                    Dim prevSheet = TryCast(wb.Worksheets(sheetNames(i - 1)), Excel.Worksheet)
                    If prevSheet IsNot Nothing Then
                        ws.Move(After:=prevSheet)
                    End If
                End If
            Next

            prog.UpdateStatus("完成！", 100)
            System.Threading.Thread.Sleep(300)

        Catch ex As Exception
            MessageBox.Show($"排序失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _suppressRefresh = False
            Try : _excelApp.EnableEvents = True : Catch : End Try
            Try : _excelApp.ScreenUpdating = True : Catch : End Try
            ReattachExcelEvents()
            prog.Close()
            RefreshSheetList()
        End Try
    End Sub

    ''' <summary>
    ''' Collects the selected names, asks which export mode to use, then hands off to the merge
    ''' export or the multi-sheet copy.
    ''' </summary>
    Private Sub ExportSelectedSheets()
        If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then Return

        Dim selectedSheets As New List(Of String)
        For Each item As ListViewItem In _sheetListView.SelectedItems
            Dim info = TryCast(item.Tag, SheetInfo)
            If info IsNot Nothing Then selectedSheets.Add(info.SheetName)
        Next
        If selectedSheets.Count = 0 Then
            MessageBox.Show("请先选中要导出的工作表（可用 Ctrl/Shift 多选）。", "导出", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The layout steps down from Y 14: the preview strip, two radio buttons at Y 54 and Y 82,
        ' the fast-mode box at Y 112, and the buttons at Y 142. That gives a requested 400 x 186
        ' client area, with OK at X 304 and Cancel at X 216.
        Dim dlg As New Form() With {
            .Text = "导出工作表",
            .FormBorderStyle = FormBorderStyle.Sizable,
            .StartPosition = FormStartPosition.Manual,
            .MinimumSize = New Size(360, 220),
            .AutoScaleMode = AutoScaleMode.Dpi,
            .AutoScroll = True,
            .MaximizeBox = True,
            .MinimizeBox = False,
            .BackColor = Color.White,
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .TopMost = True,
            .ShowInTaskbar = False,
            .ClientSize = New Size(400, 230)
        }

        Dim sideMargin As Integer = 16
        Dim contentY As Integer = 14
        Dim contentWidth As Integer = dlg.ClientSize.Width

        Dim previewLabel As New Label() With {
            .Text = String.Format("已选 {0} 个工作表，请选择导出方式：", selectedSheets.Count),
            .Location = New Point(8, 6),
            .AutoSize = True,
            .ForeColor = ExcelGreen,
            .BackColor = Color.FromArgb(248, 248, 248),
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
        }
        Dim previewPanel As New Panel() With {
            .Location = New Point(sideMargin, contentY),
            .Size = New Size(contentWidth - sideMargin * 2, 30),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(previewPanel, ExcelGreen)
        previewPanel.Controls.Add(previewLabel)
        dlg.Controls.Add(previewPanel)

        contentY += 40

        Dim radioMulti As New RadioButton() With {
            .Text = "导出到新工作簿（保留各工作表，多个 Sheet）",
            .Location = New Point(sideMargin, contentY),
            .Size = New Size(contentWidth - sideMargin * 2, 20),
            .ForeColor = TextPrimary,
            .Checked = True
        }
        dlg.Controls.Add(radioMulti)

        contentY += 28

        Dim radioMerge As New RadioButton() With {
            .Text = "导出并合并到新工作簿（单 Sheet，调用工作表合并）",
            .Location = New Point(sideMargin, contentY),
            .Size = New Size(contentWidth - sideMargin * 2, 20),
            .ForeColor = TextPrimary
        }
        dlg.Controls.Add(radioMerge)

        contentY += 30

        Dim chkFastMode As New CheckBox() With {
            .Text = "极速模式（仅值，更快）",
            .Location = New Point(sideMargin + 22, contentY),
            .Size = New Size(contentWidth - sideMargin * 2 - 22, 20),
            .ForeColor = TextPrimary,
            .Checked = True,
            .Enabled = False
        }
        ' The fast-mode box only matters for the merge option, so it is enabled only while that
        ' radio button is checked. The Invoke below sets its initial state.
        Dim updateFastModeMenu As Action = Sub()
                                               chkFastMode.Enabled = radioMerge.Checked
                                           End Sub
        AddHandler radioMulti.CheckedChanged, Sub(s, e) updateFastModeMenu()
        AddHandler radioMerge.CheckedChanged, Sub(s, e) updateFastModeMenu()
        updateFastModeMenu.Invoke()
        dlg.Controls.Add(chkFastMode)

        contentY += 30

        Dim btnOk = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOk.Size = New Size(80, 28)
        btnOk.Location = New Point(contentWidth - sideMargin - btnOk.Width, contentY)
        Dim btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnCancel.Size = New Size(btnOk.Width, 28)
        btnCancel.Location = New Point(btnOk.Left - btnCancel.Width - 8, contentY)

        AddHandler btnOk.Click, Sub(s2, e2) dlg.DialogResult = DialogResult.OK
        AddHandler btnCancel.Click, Sub(s2, e2) dlg.DialogResult = DialogResult.Cancel

        dlg.AcceptButton = btnOk
        dlg.CancelButton = btnCancel
        dlg.Controls.AddRange(New Control() {btnOk, btnCancel})
        dlg.ClientSize = New Size(contentWidth, contentY + 44)
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(
            dlg,
            New Size(contentWidth, contentY + 44),
            dlg.MinimumSize,
            New Size(contentWidth, contentY + 44),
            True, 48, 72, True)
        Dim exportDialogScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(dlg, New Size(contentWidth, contentY + 44), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(dlg, exportDialogScale, 8.0F, 10.5F)

        Dim exportResult As DialogResult = dlg.ShowDialog()
        dlg.Dispose()
        ' The chosen option is read after the dialog closes. Merge goes through the worksheet
        ' merge module; otherwise the sheets are copied into a new workbook.
        If exportResult <> DialogResult.OK Then Return

        If radioMerge.Checked Then
            DoExportMerge(selectedSheets, chkFastMode.Checked)
        Else
            DoExportMultiSheet(selectedSheets)
        End If
    End Sub

    ''' <summary>
    ''' Returns a new workbook holding copies of the named sheets, or Nothing, and reports the
    ''' number copied through copiedCount. It tries one grouped copy first and falls back to copying
    ''' the sheets one at a time.
    ''' </summary>
    Private Function CopySelectedSheetsToNewWorkbook(srcWb As Excel.Workbook, selectedSheets As List(Of String), prog As ExportProgressDialog, ByRef copiedCount As Integer) As Excel.Workbook
        copiedCount = 0
        If srcWb Is Nothing OrElse selectedSheets Is Nothing OrElse selectedSheets.Count = 0 Then Return Nothing

        Dim targetWb As Excel.Workbook = Nothing
        Try
            prog.UpdateStatus($"正在复制 {selectedSheets.Count} 个工作表...", 20)
            AddInExecutionGuard.Pulse()

            If selectedSheets.Count = 1 Then
                Dim one = TryCast(srcWb.Worksheets(selectedSheets(0)), Excel.Worksheet)
                If one Is Nothing Then Return Nothing
                ' Copy with no destination creates a new workbook and makes it active. That is why
                ' the result is read from ActiveWorkbook right afterwards.
                one.Copy()
            Else
                ' An array of names selects all the sheets at once, so a single Copy puts them all
                ' in one new workbook.
                Dim selectedObjs(selectedSheets.Count - 1) As Object
                For i = 0 To selectedSheets.Count - 1
                    selectedObjs(i) = selectedSheets(i)
                Next
                srcWb.Worksheets(selectedObjs).Copy()
            End If

            Try : targetWb = _excelApp.ActiveWorkbook : Catch : targetWb = Nothing : End Try
            If targetWb IsNot Nothing Then
                ' The count is capped by the number of worksheets that actually reached the
                ' target.
                copiedCount = Math.Min(selectedSheets.Count, targetWb.Worksheets.Count)
            End If
        Catch
            ' After a failed grouped copy, the active workbook is compared with the source by
            ' FullName, or by Name when the source has no FullName. When they differ, the active
            ' workbook is closed without saving before the per-sheet fallback runs.
            Try
                Dim preferredWb As Excel.Workbook = Nothing
                Try : preferredWb = _excelApp.ActiveWorkbook : Catch : preferredWb = Nothing : End Try
                Dim activeChangedByCopy As Boolean = False
                If preferredWb IsNot Nothing Then
                    Try
                        Dim targetFullName As String = If(preferredWb.FullName, "")
                        Dim srcFullName As String = If(srcWb.FullName, "")
                        If Not String.IsNullOrWhiteSpace(srcFullName) Then
                            activeChangedByCopy = String.Equals(targetFullName, srcFullName, StringComparison.OrdinalIgnoreCase)
                        Else
                            activeChangedByCopy = String.Equals(If(preferredWb.Name, ""), If(srcWb.Name, ""), StringComparison.OrdinalIgnoreCase)
                        End If
                    Catch
                    End Try
                End If
                If preferredWb IsNot Nothing AndAlso Not activeChangedByCopy Then
                    preferredWb.Close(SaveChanges:=False)
                End If
            Catch
            End Try
            targetWb = Nothing
        End Try

        If targetWb Is Nothing Then
            For i = 0 To selectedSheets.Count - 1
                Dim pct = 10 + CInt(80 * i / Math.Max(1, selectedSheets.Count))
                prog.UpdateStatus($"正在导出：{selectedSheets(i)} ({i + 1}/{selectedSheets.Count})", pct)
                AddInExecutionGuard.Pulse()
                Try
                    Dim ws = TryCast(srcWb.Worksheets(selectedSheets(i)), Excel.Worksheet)
                    If ws Is Nothing Then Continue For
                    ' The first successful copy creates the target workbook. Later sheets are
                    ' appended after its last worksheet, keeping the order of selectedSheets.
                    If targetWb Is Nothing Then
                        ws.Copy()
                        Try : targetWb = _excelApp.ActiveWorkbook : Catch : targetWb = Nothing : End Try
                    Else
                        ws.Copy(After:=targetWb.Worksheets(targetWb.Worksheets.Count))
                    End If
                    If targetWb IsNot Nothing Then copiedCount += 1
                Catch
                End Try
            Next
        End If

        If targetWb Is Nothing Then Return Nothing

        Try
            ' Each worksheet in the target is set visible, so hidden source sheets come out
            ' visible; failures are skipped.
            For Each ws In targetWb.Worksheets
                Dim targetSheet = TryCast(ws, Excel.Worksheet)
                If targetSheet Is Nothing Then Continue For
                Try
                    targetSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible
                Catch
                End Try
            Next
        Catch
        End Try
        Try
            ' The first sheet is activated with A1 selected, so the new workbook opens at its
            ' top-left cell.
            Dim firstSheet = TryCast(targetWb.Worksheets(1), Excel.Worksheet)
            If firstSheet IsNot Nothing Then
                firstSheet.Activate()
                firstSheet.Cells(1, 1).Select()
            End If
        Catch
        End Try

        Return targetWb
    End Function

    ''' <summary>
    ''' Copies the selected sheets into one new workbook, with calculation switched to manual while
    ''' the copy runs.
    ''' </summary>
    Private Sub DoExportMultiSheet(selectedSheets As List(Of String))
        Dim prog As New ExportProgressDialog("导出工作表")
        prog.Show()

        Dim copiedCount = 0
        Dim targetWb As Excel.Workbook = Nothing
        Dim exportSuccess = False
        Dim calcWas As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
        ' Calculation is read before it is switched to manual. If the read fails, the fallback
        ' value restores automatic calculation.
        Try : calcWas = _excelApp.Calculation : Catch : End Try
        Try
            DetachExcelEvents()
            Try : _excelApp.ScreenUpdating = False : Catch : End Try
            Try : _excelApp.DisplayAlerts = False : Catch : End Try
            Try : _excelApp.EnableEvents = False : Catch : End Try
            ' Calculation stays manual while copying; Finally restores the previous setting.
            Try : _excelApp.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

            prog.UpdateStatus("正在准备导出...", 5)

            Dim srcWb = _excelApp.ActiveWorkbook
            targetWb = CopySelectedSheetsToNewWorkbook(srcWb, selectedSheets, prog, copiedCount)
            ' Throwing here sends a failed copy to the same error message as any other failure.
            If targetWb Is Nothing OrElse copiedCount = 0 Then
                Throw New Exception("复制工作表失败。")
            End If

            prog.UpdateStatus("正在清理...", 92)

            prog.UpdateStatus("完成！", 100)
            System.Threading.Thread.Sleep(300)
            exportSuccess = True

        Catch ex As Exception
            MessageBox.Show($"导出失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Try : prog.Close() : Catch : End Try
            Try : _excelApp.Calculation = calcWas : Catch : End Try
            Try : _excelApp.EnableEvents = True : Catch : End Try
            Try : _excelApp.ScreenUpdating = True : Catch : End Try
            Try : _excelApp.DisplayAlerts = True : Catch : End Try
            ReattachExcelEvents()
        End Try

        ' Activating the new workbook changes ActiveWorkbook, so the refresh that follows lists
        ' the exported sheets.
        If exportSuccess AndAlso targetWb IsNot Nothing Then
            Try : targetWb.Activate() : Catch : End Try
            RefreshSheetList()
            MessageBox.Show($"已导出 {copiedCount} 个工作表到新工作簿。", "导出完成", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub DoExportMerge(selectedSheets As List(Of String), Optional useFastMode As Boolean = True)
        Try
            Dim srcWb = _excelApp.ActiveWorkbook
            If srcWb Is Nothing Then Return

            Dim wbName As String = ""
            Dim wbFullName As String = ""
            Try : wbName = If(srcWb.Name, "") : Catch : wbName = "" : End Try
            Try : wbFullName = If(srcWb.FullName, "") : Catch : wbFullName = "" : End Try

            ' Each selected name is paired with the active workbook's Name and FullName. Blank
            ' names are skipped, and nothing happens if none remain.
            Dim selections As New List(Of Cost.工作表工具.工作表合并.WorkbookWorksheetSelection)
            For Each sName In selectedSheets
                If String.IsNullOrWhiteSpace(sName) Then Continue For
                selections.Add(New Cost.工作表工具.工作表合并.WorkbookWorksheetSelection() With {
                    .WorkbookName = wbName,
                    .WorkbookFullName = wbFullName,
                    .WorksheetName = sName
                })
            Next
            If selections.Count = 0 Then Return

            ' The arguments are passed positionally, with useFastMode last. A Nothing result ends
            ' the export without a message.
            Dim mergedWs = Cost.工作表工具.工作表合并.WorksheetMergeModule.MergeSelectionsToNewWorksheet(_excelApp, selections, "合并结果", True, True, True, Nothing, False, useFastMode)
            If mergedWs Is Nothing Then Return

            Dim mergedWb As Excel.Workbook = Nothing
            ' The merged sheet's Parent is its workbook, which is activated so that the panel
            ' lists it.
            Try : mergedWb = TryCast(mergedWs.Parent, Excel.Workbook) : Catch : mergedWb = Nothing : End Try
            If mergedWb Is Nothing Then Return
            Try : mergedWb.Activate() : Catch : End Try

            RefreshSheetList()
            ' The count in the message is the length of selectedSheets, including any blank names
            ' skipped above.
            MessageBox.Show($"已将 {selectedSheets.Count} 个工作表合并到新工作簿。", "导出完成", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show($"导出并合并失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 生成表目录 — 在活动工作簿中创建一个带超链接的目录工作表。
    ''' 支持选中工作表后生成（含目录标题、序号、工作表名称、返回目录超链接）。
    ''' </summary>
    Private Sub GenerateTableOfContents()
        Try
            If _excelApp Is Nothing OrElse _excelApp.ActiveWorkbook Is Nothing Then
                MessageBox.Show("请先打开一个工作簿。", "生成表目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim wb = _excelApp.ActiveWorkbook
            ' 优先目录选中的工作表，无选中则全部
            Dim sheetsToList As New List(Of String)
            ' Selected rows take priority. Otherwise every sheet from the last read except one
            ' named '目录' is listed; a selection may still include an existing '目录' sheet.
            If _sheetListView.SelectedItems.Count > 0 Then
                For Each item As ListViewItem In _sheetListView.SelectedItems
                    Dim info = TryCast(item.Tag, SheetInfo)
                    If info IsNot Nothing Then sheetsToList.Add(info.SheetName)
                Next
            End If
            If sheetsToList.Count = 0 Then
                For Each info In _allSheets
                    If Not String.Equals(info.SheetName, "目录", StringComparison.OrdinalIgnoreCase) Then sheetsToList.Add(info.SheetName)
                Next
            End If
            If sheetsToList.Count = 0 Then
                MessageBox.Show("当前工作簿没有工作表。", "生成表目录", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim result = MessageBox.Show($"将为 {sheetsToList.Count} 个工作表生成目录页，是否继续？", "生成表目录", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If result <> DialogResult.OK Then Return

            ' The undo history is invalidated before the workbook is changed.
            AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("工作表导航-生成目录", "")

            Dim prog As New ExportProgressDialog("生成表目录")
            prog.Show()

            Dim screenWas = True
            Dim eventsWas = True
            Try : screenWas = _excelApp.ScreenUpdating : Catch : End Try
            Try : eventsWas = _excelApp.EnableEvents : Catch : End Try
            Try
                DetachExcelEvents()
                ' These two assignments are not wrapped in Try. A failure skips to Finally and
                ' then to the outer Catch message.
                _excelApp.ScreenUpdating = False
                _excelApp.EnableEvents = False

                prog.UpdateStatus("正在检查目录页...", 5)

                Dim tocName As String = "目录"
                Try
                    ' An existing '目录' sheet is deleted with alerts off, so Excel does not prompt.
                    ' If no such sheet exists, the lookup throws and the exception is ignored.
                    Dim existingTOC = TryCast(wb.Worksheets(tocName), Excel.Worksheet)
                    If existingTOC IsNot Nothing Then
                        _excelApp.DisplayAlerts = False
                        existingTOC.Delete()
                        _excelApp.DisplayAlerts = True
                    End If
                Catch
                End Try

                prog.UpdateStatus("正在创建目录页...", 15)
                ' The new sheet is inserted before the first worksheet and renamed '目录'. A rename
                ' failure lands in the outer Catch.
                Dim tocSheet = TryCast(wb.Worksheets.Add(Before:=wb.Worksheets(1)), Excel.Worksheet)
                tocSheet.Name = tocName

                ' ===== 预计算配色（COM 调用外提循环） =====
                Dim headerBgColor As Integer = ColorTranslator.ToOle(Color.FromArgb(33, 115, 70))
                ' Like headerBgColor, the colours are converted once with ColorTranslator.ToOle,
                ' which gives the BGR integers that Excel's Color properties take.
                Dim rowEvenColor As Integer = ColorTranslator.ToOle(Color.FromArgb(232, 245, 233))
                Dim rowOddColor As Integer = ColorTranslator.ToOle(Color.FromArgb(245, 252, 245))
                Dim headerFontColor As Integer = ColorTranslator.ToOle(Color.White)
                Dim primaryFontColor As Integer = ColorTranslator.ToOle(Color.FromArgb(34, 34, 34))
                Dim secondaryFontColor As Integer = ColorTranslator.ToOle(Color.FromArgb(120, 120, 120))
                Dim borderColor As Integer = ColorTranslator.ToOle(Color.FromArgb(200, 220, 200))

                ' 列宽
                tocSheet.Columns("A").ColumnWidth = 3
                ' Layout: narrow margin columns A and D, the index in B and names in C. The title
                ' goes in B2, the subtitle in B3, divider row 4 is 8 points high, the header is
                ' row 5, and entries start at row 6.
                tocSheet.Columns("B").ColumnWidth = 8
                tocSheet.Columns("C").ColumnWidth = 40
                tocSheet.Columns("D").ColumnWidth = 3

                ' 标题
                Dim titleCell = tocSheet.Range("B2")
                titleCell.Value2 = "工 作 表 目 录"
                titleCell.Font.Size = 18
                titleCell.Font.Bold = True
                titleCell.Font.Color = headerBgColor
                titleCell.Font.Name = "微软雅黑"

                ' 副标题
                Dim subTitle = tocSheet.Range("B3")
                ' The subtitle holds the sheet count and the local generation time in yyyy-MM-dd
                ' HH:mm.
                subTitle.Value2 = $"共 {sheetsToList.Count} 个工作表  |  生成时间：{System.DateTime.Now.ToString("yyyy-MM-dd HH:mm")}"
                subTitle.Font.Size = 9
                subTitle.Font.Color = secondaryFontColor
                subTitle.Font.Name = "微软雅黑"

                ' 分隔线
                Dim dividerRange = tocSheet.Range("B4:D4")
                dividerRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Color = headerBgColor
                dividerRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                tocSheet.Rows(4).RowHeight = 8

                ' 表头行
                Dim headerRow = 5
                Dim headerRange = tocSheet.Range($"B{headerRow}:C{headerRow}")
                tocSheet.Cells(headerRow, 2).Value2 = "序号"
                tocSheet.Cells(headerRow, 3).Value2 = "工作表名称"
                headerRange.Font.Bold = True
                headerRange.Font.Size = 10
                headerRange.Font.Color = headerFontColor
                headerRange.Font.Name = "微软雅黑"
                headerRange.Interior.Color = headerBgColor
                headerRange.RowHeight = 28
                headerRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                tocSheet.Cells(headerRow, 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                ' 写入目录条目
                prog.UpdateStatus("正在写入目录条目...", 30)
                Dim startRow = 6
                For i = 0 To sheetsToList.Count - 1
                    ' Entry i goes to row 6 + i, so three sheets fill rows 6 to 8.
                    Dim row = startRow + i
                    Dim sheetName = sheetsToList(i)

                    ' Per-entry progress is shown only for more than five sheets, moving from 30
                    ' toward 70.
                    If sheetsToList.Count > 5 Then
                        Dim pct = 30 + CInt(40 * i / sheetsToList.Count)
                        prog.UpdateStatus($"正在写入：{sheetName} ({i + 1}/{sheetsToList.Count})", pct)
                    End If

                    tocSheet.Cells(row, 2).Value2 = i + 1
                    tocSheet.Cells(row, 2).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    tocSheet.Cells(row, 2).Font.Color = secondaryFontColor
                    tocSheet.Cells(row, 2).Font.Name = "微软雅黑"
                    tocSheet.Cells(row, 2).Font.Size = 9

                    Dim nameCell As Excel.Range = tocSheet.Cells(row, 3)
                    nameCell.Value2 = sheetName
                    Try
                        ' The link target quotes the sheet name and doubles any apostrophes, so
                        ' Q'1 becomes 'Q''1'!A1. If adding the link fails, the cell keeps the
                        ' plain name.
                        tocSheet.Hyperlinks.Add(nameCell, "", $"'{sheetName.Replace("'", "''")}'!A1", , sheetName)
                    Catch
                    End Try
                    nameCell.Font.Name = "微软雅黑"
                    nameCell.Font.Size = 10
                    nameCell.Font.Color = primaryFontColor
                    ' Underline is switched off after the hyperlink is added, because adding a
                    ' hyperlink applies the hyperlink style.
                    nameCell.Font.Underline = False

                    ' 行条带底色 + 下边框
                    Dim dataRange = tocSheet.Range($"B{row}:C{row}")
                    ' Striping starts with rowEvenColor at i = 0, so the first, third and fifth
                    ' entries share one shade.
                    If i Mod 2 = 0 Then
                        dataRange.Interior.Color = rowEvenColor
                    Else
                        dataRange.Interior.Color = rowOddColor
                    End If
                    dataRange.RowHeight = 26
                    dataRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    dataRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Color = borderColor
                    dataRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    dataRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                Next

                ' 表头底边框
                Dim hdrBottom = tocSheet.Range($"B{headerRow}:C{headerRow}")
                hdrBottom.Borders(Excel.XlBordersIndex.xlEdgeBottom).Color = borderColor
                hdrBottom.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
                hdrBottom.Borders(Excel.XlBordersIndex.xlEdgeTop).Color = borderColor
                hdrBottom.Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin

                ' 最后一行底边框
                Dim lastRowEnd = tocSheet.Range($"B{headerRow}:C{startRow + sheetsToList.Count - 1}")
                ' The outer bottom border spans from the header to the last entry (B5:C8 for three
                ' sheets) and puts a medium line under the last row.
                lastRowEnd.Borders(Excel.XlBordersIndex.xlEdgeBottom).Color = borderColor
                lastRowEnd.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium

                ' 添加返回链接
                prog.UpdateStatus("正在添加返回链接...", 72)
                ' Each listed sheet gets a '返回目录' link in row 1 pointing at A1 of the index sheet.
                ' Failures on one sheet are skipped.
                For i = 0 To sheetsToList.Count - 1
                    Try
                        Dim ws = TryCast(wb.Worksheets(sheetsToList(i)), Excel.Worksheet)
                        If ws IsNot Nothing Then
                            Dim lastCol As Long = 1
                            Dim reuseBackCol As Boolean = False
                            Try
                                ' Searching backwards by columns from A1 wraps round to the
                                ' rightmost used column. The back link goes one column to its
                                ' right, or reuses an existing back link found there, and
                                ' never before column B. For example, data up to
                                ' column E puts the link in F1, and an empty sheet gets it in
                                ' B1.
                                Dim foundCell = ws.Cells.Find("*",
                                    SearchOrder:=Excel.XlSearchOrder.xlByColumns,
                                    SearchDirection:=Excel.XlSearchDirection.xlPrevious,
                                    After:=ws.Cells(1, 1))
                                If foundCell IsNot Nothing Then
                                    lastCol = foundCell.Column
                                    reuseBackCol = (foundCell.Row = 1 AndAlso String.Equals(CStr(foundCell.Value2), "返回目录", StringComparison.Ordinal))
                                End If
                            Catch
                            End Try
                            ' reuseBackCol stops a repeated run from adding a second link: an old
                            ' '返回目录' in the rightmost used column of row 1 is overwritten in
                            ' place.
                            Dim backColIdx As Integer = If(reuseBackCol, CInt(lastCol), Math.Max(CInt(lastCol) + 1, 2))
                            Dim backCell As Excel.Range = ws.Cells(1, backColIdx)
                            backCell.Value2 = "返回目录"
                            Try
                                ws.Hyperlinks.Add(backCell, "", $"'{tocName}'!A1", , "返回目录")
                            Catch
                            End Try
                            backCell.Font.Name = "微软雅黑"
                            backCell.Font.Size = 9
                            backCell.Font.Color = headerBgColor
                            backCell.Font.Bold = True
                        End If
                    Catch
                    End Try
                Next

                prog.UpdateStatus("正在应用整体格式...", 90)
                ' Row 1 is shrunk to 10 points and the whole sheet gets one font. The index sheet
                ' is then activated with A1 selected.
                tocSheet.Rows(1).RowHeight = 10
                tocSheet.Cells.Font.Name = "微软雅黑"
                tocSheet.Activate()
                tocSheet.Range("A1").Select()

                prog.UpdateStatus("完成！", 100)
                System.Threading.Thread.Sleep(300)

            Finally
                Try : _excelApp.ScreenUpdating = screenWas : Catch : End Try
                Try : _excelApp.EnableEvents = eventsWas : Catch : End Try
                ' DisplayAlerts is forced back on here. This also covers the case where the delete
                ' above threw before it could restore the setting.
                Try : _excelApp.DisplayAlerts = True : Catch : End Try
                ReattachExcelEvents()
                prog.Close()
            End Try

            ' Runs after the handlers are reattached and outside Finally, so it only runs when
            ' generation succeeded.
            RefreshSheetList()
            MessageBox.Show($"已成功生成目录页，包含 {sheetsToList.Count} 个工作表链接。",
                "生成表目录", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show($"生成表目录失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ===== 生命周期清理 =====

    ''' <summary>
    ''' 清理所有资源（防抖计时器、Excel 事件绑定、Excel 应用引用）。
    ''' </summary>
    Public Sub Cleanup()
        ' Stops and releases both timers, removes the Excel subscriptions and drops the
        ' application reference. A later RefreshSheetList would create a new debounce timer.
        If _refreshDebounce IsNot Nothing Then
            _refreshDebounce.Stop()
            _refreshDebounce.Dispose()
            _refreshDebounce = Nothing
        End If
        If _delayedRefreshTimer IsNot Nothing Then
            _delayedRefreshTimer.Stop()
            _delayedRefreshTimer.Dispose()
            _delayedRefreshTimer = Nothing
        End If
        DetachExcelEvents()
        _excelApp = Nothing
    End Sub

    ''' <summary>
    ''' Builds three docked areas: the search panel at the top, the button bar at the bottom, and
    ''' the list host filling the space between them.
    ''' </summary>
    Private Sub BuildUI()
        Me.SuspendLayout()

        ' ===== 顶部搜索栏面板 =====
        Dim searchPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .BackColor = Color.White,
            .Padding = New Padding(12, 12, 12, 12)
        }

        ' --- 计数标签（搜索栏面板顶部）---
        _countLabel = New Label() With {
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = TextSecondary,
            .Dock = DockStyle.Top,
            .Height = 18,
            .BackColor = Color.White,
            .Text = "准备中..."
        }
        ' The count label and the search box both dock to the top. SetChildIndex below decides
        ' which one sits uppermost.
        searchPanel.Controls.Add(_countLabel)

        ' --- 搜索框包装 Panel（占位：灰底；文字区：白底）---
        ' 不使用 BorderStyle.FixedSingle，改为手动绘制圆角边框
        Dim searchBoxWrapper As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .BackColor = SubtleGray,
            .Padding = New Padding(8, 5, 8, 4),
            .Margin = New Padding(0, 4, 0, 0)
        }
        ' 圆角边框由 Paint 事件绘制
        AddHandler searchBoxWrapper.Paint, Sub(sWrap As Object, eWrap As PaintEventArgs)
                                               ' The border is drawn inside the panel with a 4 px
                                               ' corner radius. The wrapper colour switches between
                                               ' SubtleGray for the placeholder and white while the
                                               ' user types.
                                               eWrap.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                                               ' 绘制圆角边框（灰色）
                                               Using borderPen As New Pen(BorderGray)
                                                   Dim rect As New Rectangle(0, 0, searchBoxWrapper.Width - 1, searchBoxWrapper.Height - 1)
                                                   Using path As GraphicsPath = GetRoundedRectPath(rect, 4)
                                                       eWrap.Graphics.DrawPath(borderPen, path)
                                                   End Using
                                               End Using
                                           End Sub

        ' --- 筛选文本框（填充 wrapper 全部内容）---
        _filterTextBox = New TextBox() With {
            .Font = New Font("Microsoft YaHei UI", 9.5F),
            .Dock = DockStyle.Fill,
            .BackColor = SubtleGray,
            .BorderStyle = BorderStyle.None,
            .ForeColor = TextMuted,
            .Text = "输入关键词筛选..."
        }
        AddHandler _filterTextBox.TextChanged, AddressOf FilterTextChanged
        ' 自定义 Enter：清空占位符
        AddHandler _filterTextBox.Enter, Sub(sE As Object, eE As EventArgs)
                                             ' ForeColor changes before Text is cleared, so the
                                             ' TextChanged raised by clearing reaches ApplyFilter
                                             ' with an empty keyword and shows the full list.
                                             If _filterTextBox.ForeColor = TextMuted Then
                                                 _filterTextBox.ForeColor = TextPrimary
                                                 _filterTextBox.Text = ""
                                                 searchBoxWrapper.BackColor = Color.White
                                                 _filterTextBox.BackColor = Color.White
                                             End If
                                         End Sub
        ' 自定义 Leave：恢复占位符
        AddHandler _filterTextBox.Leave, Sub(sL As Object, eL As EventArgs)
                                             ' Only an empty box returns to the placeholder. The
                                             ' colour is set to muted first so FilterTextChanged
                                             ' ignores the placeholder text, and then ApplyFilter
                                             ' runs explicitly.
                                             If String.IsNullOrEmpty(_filterTextBox.Text) Then
                                                 _filterTextBox.ForeColor = TextMuted
                                                 _filterTextBox.Text = "输入关键词筛选..."
                                                 searchBoxWrapper.BackColor = SubtleGray
                                                 _filterTextBox.BackColor = SubtleGray
                                                 ApplyFilter()
                                             End If
                                         End Sub
        searchBoxWrapper.Controls.Add(_filterTextBox)
        searchPanel.Controls.Add(searchBoxWrapper)
        _searchBoxWrapper = searchBoxWrapper

        ' ===== 分隔线（搜索栏底部）=====
        AddHandler searchPanel.Paint, Sub(sDiv As Object, eDiv As PaintEventArgs)
                                          ' 绘制搜索栏底部分隔线
                                          Using dividerPen As New Pen(BorderGray)
                                              eDiv.Graphics.DrawLine(dividerPen, 0, searchPanel.Height - 1, searchPanel.Width, searchPanel.Height - 1)
                                          End Using
                                      End Sub

        ' Docked controls are laid out from the highest child index down. The count label (index
        ' 1) therefore takes the top 18 px, and the search box (index 0) sits beneath it.
        searchPanel.Controls.SetChildIndex(_countLabel, 1)
        searchPanel.Controls.SetChildIndex(searchBoxWrapper, 0)
        Me.Controls.Add(searchPanel)

        ' ===== 统一按钮栏 =====
        ' 左侧：导出按钮；右侧：生成表目录 + 刷新按钮
        ' 刷新按钮使用主按钮样式（Primary = True）
        Dim buttonBar As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 44,
            .BackColor = SubtleGray,
            .Padding = New Padding(12, 6, 12, 6)
        }
        ' 按钮栏顶部分隔线
        AddHandler buttonBar.Paint, Sub(sBar As Object, eBar As PaintEventArgs)
                                        Using topPen As New Pen(BorderGray)
                                            eBar.Graphics.DrawLine(topPen, 0, 0, buttonBar.Width, 0)
                                        End Using
                                    End Sub
        ' 使用 TableLayoutPanel 布局：左(导出) | 中(填充) | 右(生成表目录、刷新)
        Dim buttonInnerTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .BackColor = SubtleGray,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' Four columns: the export button, a 100 % spacer that pushes the rest to the right, the
        ' index button, and then refresh.
        buttonInnerTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonInnerTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        buttonInnerTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonInnerTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonInnerTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' --- 导出按钮（左）---
        _btnExport = WinFormsDialogHelper.CreateFeatureButton("导出", False)
        _btnExport.Size = New Size(56, 28)
        _btnExport.Anchor = AnchorStyles.Left
        _btnExport.Margin = New Padding(0, 2, 0, 0)
        AddHandler _btnExport.Click, Sub(s, e) RunProtectedAction("工作表导航-导出工作表", Sub() ExportSelectedSheets())
        buttonInnerTable.Controls.Add(_btnExport, 0, 0)
        ' --- 生成表目录按钮（倒数第二）---
        _btnGenerateTOC = WinFormsDialogHelper.CreateFeatureButton("生成表目录", False)
        _btnGenerateTOC.Size = New Size(84, 28)
        _btnGenerateTOC.Anchor = AnchorStyles.Right
        _btnGenerateTOC.Margin = New Padding(8, 2, 0, 0)
        ' The index button runs through AddInExecutionGuard.RunWithoutUndo instead of
        ' RunProtectedAction.
        AddHandler _btnGenerateTOC.Click, Sub(s, e) AddInExecutionGuard.RunWithoutUndo("工作表导航-生成目录", Sub() GenerateTableOfContents())
        buttonInnerTable.Controls.Add(_btnGenerateTOC, 2, 0)
        ' --- 刷新按钮（右）---
        _btnRefresh = WinFormsDialogHelper.CreateFeatureButton("刷新", True)
        _btnRefresh.Size = New Size(64, 28)
        _btnRefresh.Anchor = AnchorStyles.Right
        _btnRefresh.Margin = New Padding(8, 2, 0, 0)
        ' Refresh forces a full rebuild: the filter is reset, the workbook is read at once, and a
        ' delayed second read follows.
        AddHandler _btnRefresh.Click, Sub(s, e) RunProtectedAction("工作表导航-刷新", Sub() ForceFullRefresh())
        buttonInnerTable.Controls.Add(_btnRefresh, 3, 0)
        buttonBar.Controls.Add(buttonInnerTable)
        Me.Controls.Add(buttonBar)

        ' ===== 列表区 =====
        _listHost = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        ' OwnerDraw sends all painting to the three Draw handlers. AllowDrop enables the
        ' drag-reorder handlers wired below.
        _sheetListView = New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .OwnerDraw = True,
            .MultiSelect = True,
            .AllowDrop = True
        }
        WinFormsDialogHelper.ApplyStandardListViewStyle(_sheetListView, ColumnHeaderStyle.None, False)
        EnableListViewDoubleBuffer(_sheetListView)
        ' Column widths: index 36 px, name 180 px (resized below), status 44 px.
        _sheetListView.Columns.Add("序号", 36)
        _sheetListView.Columns.Add("名称", 180)
        _sheetListView.Columns.Add("状态", 44)

        AddHandler _sheetListView.DrawColumnHeader, AddressOf ListView_DrawColumnHeader
        AddHandler _sheetListView.DrawItem, AddressOf ListView_DrawItem
        AddHandler _sheetListView.DrawSubItem, AddressOf ListView_DrawSubItem
        AddHandler _sheetListView.MouseDown, AddressOf SheetList_MouseDown
        ' The same handler serves single and double clicks, so a double click repeats the
        ' activation check.
        AddHandler _sheetListView.MouseClick, AddressOf SheetItem_Click
        AddHandler _sheetListView.MouseDoubleClick, AddressOf SheetItem_Click
        AddHandler _sheetListView.ItemDrag, AddressOf ListView_ItemDrag
        AddHandler _sheetListView.DragOver, AddressOf ListView_DragOver
        AddHandler _sheetListView.DragLeave, AddressOf ListView_DragLeave
        AddHandler _sheetListView.DragDrop, AddressOf ListView_DragDrop
        AddHandler _sheetListView.MouseUp, AddressOf SheetList_MouseUp

        AddHandler _sheetListView.Resize, Sub(sResize As Object, eResize As EventArgs)
                                              If _sheetListView.Columns.Count >= 3 Then
                                                  Dim totalWidth As Integer = _sheetListView.ClientSize.Width
                                                  ' The name column takes the remaining width. A
                                                  ' client width of 300 gives 300 - 36 - 44 - 4 = 216,
                                                  ' and the width never goes below 60.
                                                  _sheetListView.Columns(1).Width = Math.Max(60, totalWidth - 36 - 44 - 4)
                                              End If
                                          End Sub

        _ctxMenu = New ContextMenuStrip() With {
            .Font = New Font("Microsoft YaHei UI", 9.0F)
        }
        ' Only select-all and print setup get Names, so SheetList_MouseUp can look them up with
        ' Find. The other items are matched by caption.
        Dim mnuSelectAll As New ToolStripMenuItem("全选") With {.Name = "mnuSelectAll"}
        Dim mnuRename As New ToolStripMenuItem("重命名")
        Dim mnuBatchRename As New ToolStripMenuItem("批量重命名...")
        Dim mnuStandardPrint As New ToolStripMenuItem("标准打印/PDF准备...") With {.Name = "mnuStandardPrintSetup"}
        Dim mnuDelete As New ToolStripMenuItem("删除")
        Dim mnuUnhide As New ToolStripMenuItem("取消隐藏")
        Dim mnuSortByName As New ToolStripMenuItem("按名称排序")
        Dim sep As New ToolStripSeparator()
        Dim mnuExport As New ToolStripMenuItem("导出选中工作表...")

        _ctxMenu.Items.AddRange(New ToolStripItem() {mnuSelectAll, mnuRename, mnuBatchRename, mnuStandardPrint, mnuDelete, mnuUnhide, mnuSortByName, sep, mnuExport})
        WinFormsDialogHelper.ApplyStandardContextMenuStyle(_ctxMenu)

        AddHandler mnuSelectAll.Click, Sub(s, e) RunProtectedAction("工作表导航-全选", Sub() CtxSelectAll_Click(s, e))
        AddHandler mnuRename.Click, Sub(s, e) RunProtectedAction("工作表导航-重命名", Sub() CtxRename_Click(s, e))
        AddHandler mnuBatchRename.Click, Sub(s, e) RunProtectedAction("工作表导航-批量重命名", Sub() CtxSmartRename_Click(s, e))
        AddHandler mnuStandardPrint.Click, Sub(s, e) RunProtectedAction("工作表导航-标准打印准备", Sub() CtxStandardPrintSetup_Click(s, e))
        AddHandler mnuDelete.Click, Sub(s, e) RunProtectedAction("工作表导航-删除工作表", Sub() CtxDelete_Click(s, e))
        AddHandler mnuUnhide.Click, Sub(s, e) RunProtectedAction("工作表导航-取消隐藏", Sub() CtxUnhide_Click(s, e))
        AddHandler mnuSortByName.Click, Sub(s, e) RunProtectedAction("工作表导航-按名称排序", Sub() CtxSortByName_Click(s, e))
        AddHandler mnuExport.Click, Sub(s, e) RunProtectedAction("工作表导航-导出工作表", Sub() ExportSelectedSheets())
        _sheetListView.ContextMenuStrip = _ctxMenu

        ' Shares _listHost with the list. UpdateEmptyState shows one or the other.
        _emptyStateLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .Visible = False,
            .BackColor = Color.White,
            .ForeColor = TextSecondary,
            .Font = New Font("Microsoft YaHei UI", 9.5F),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        _listHost.Controls.Add(_sheetListView)
        _listHost.Controls.Add(_emptyStateLabel)
        Me.Controls.Add(_listHost)
        ' BringToFront gives _listHost child index 0, so it is docked last and fills the space
        ' left between the search panel and the button bar.
        _listHost.BringToFront()

        Me.ResumeLayout(True)
    End Sub

    ''' <summary>生成圆角矩形路径（GDI+）</summary>
    Private Function GetRoundedRectPath(rect As Rectangle, radius As Integer) As GraphicsPath
        ' Four quarter-circle arcs of diameter 2 * radius trace the corners clockwise from the
        ' top-left, and CloseFigure adds the left edge. With radius 4, each arc sits in an 8 x 8
        ' square in one corner of rect.
        Dim diameter As Integer = radius * 2
        Dim path As New GraphicsPath()
        path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
        path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
        path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Class
