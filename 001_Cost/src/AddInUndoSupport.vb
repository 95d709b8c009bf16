' Gives Excel add-in features their own undo, triggered from a Ctrl+L hotkey, by recording
' per-cell snapshots before a feature edits a worksheet. A feature calls one of the Begin* methods
' before it changes cells, which returns an UndoCaptureContext holding a snapshot (or a failure
' reason). Afterwards it calls CompleteFeatureExecution to push that snapshot onto the shared
' history, or DiscardFeatureExecution to drop it. Hotkey presses pass through a WinForms message
' filter and a low-level keyboard hook, then queue one undo request onto the hidden invoke
' control's thread. All of this state is Shared, and _undoUnavailableReason tells the UI why no
' undo is currently offered.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport
    ''' <summary>
    ''' The undo hotkey only checks the key against this letter; the Ctrl part of the label is not
    ''' tested in IsUndoHotkeyKey.
    ''' </summary>
    Private Const MaxTrackedWorkbookCount As Integer = 2
    Private Const MaxUndoHistoryCount As Integer = 10
    ''' <summary>
    ''' Used both as the text shown to users and as the source tag written to the log when a hotkey
    ''' request is queued.
    ''' </summary>
    Private Const UndoHotkeyLabel As String = "Ctrl+L"
    ' 关闭“整个工作簿快照”插件撤销（内存快照/磁盘副本回滚）。
    Private Const EnableGlobalWorkbookSnapshotUndo As Boolean = False
    ''' <summary>
    ''' ValuesOnly captures may cover 20000 cells. Every other capture mode falls back to the
    ''' smaller 4000-cell limit below, because it also stores formats.
    ''' </summary>
    Private Const MaxValuesOnlyUndoCellCount As Integer = 20000
    Private Const MaxValuesAndFormatsUndoCellCount As Integer = 4000
    ''' <summary>
    ''' Guards the install flag and the creation and removal of the hotkey handler objects. The
    ''' snapshot list and reason string are changed outside this lock in several places.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    Private Shared ReadOnly _undoSnapshots As New List(Of WorkbookUndoSnapshot)()
    Private Shared _isInstalled As Boolean
    ''' <summary>
    ''' Empty after a successful capture or push; otherwise it holds user-facing text explaining why
    ''' undo is unavailable. GetUndoUnavailableReason trims it on read.
    ''' </summary>
    Private Shared _undoUnavailableReason As String = ""
    ''' <summary>
    ''' Hidden control whose BeginInvoke moves queued undo work onto its UI thread. QueueUndoRequest
    ''' refuses to queue anything while this is Nothing.
    ''' </summary>
    Private Shared _invokeControl As HotkeyInvokeControl
    Private Shared _messageFilter As UndoHotkeyMessageFilter
    Private Shared _workbookOpenHandler As Excel.AppEvents_WorkbookOpenEventHandler
    Private Shared _newWorkbookHandler As Excel.AppEvents_NewWorkbookEventHandler
    Private Shared _workbookBeforeCloseHandler As Excel.AppEvents_WorkbookBeforeCloseEventHandler
    Private Shared _workbookBeforeSaveHandler As Excel.AppEvents_WorkbookBeforeSaveEventHandler
    Private Shared _keyboardHookHandle As IntPtr
    ''' <summary>
    ''' Kept in a Shared field so the delegate stays reachable for as long as the native hook holds
    ''' a pointer to it; a collected delegate would crash the hook callback.
    ''' </summary>
    Private Shared _keyboardHookProc As NativeMethods.LowLevelKeyboardProc
    ''' <summary>
    ''' Integer so it can be read and swapped with Interlocked. A value of 0 means no request is
    ''' pending; otherwise it holds the queued UndoRequestKind as an Integer.
    ''' </summary>
    Private Shared _queuedUndoRequest As Integer
    Private Shared _invalidationSuspendCount As Integer

    Private Sub New()
    End Sub

    Friend Shared Event UndoStateChanged As EventHandler

    ''' <summary>
    ''' Idempotent: only the first call flips _isInstalled. Every call that gets past the check
    ''' raises the state-changed notification.
    ''' </summary>
    Public Shared Sub Install()
        SyncLock SyncRoot
            If _isInstalled Then
                Return
            End If

            _isInstalled = True
        End SyncLock

        NotifyUndoStateChanged()
    End Sub

    ''' <summary>
    ''' Handlers are detached under the lock so that they cannot be half-removed while being
    ''' created. History, reason and the pending-request flag are then reset, and listeners are
    ''' notified last so they observe the cleared state.
    ''' </summary>
    Public Shared Sub Shutdown()
        SyncLock SyncRoot
            RemoveExcelEventHandlers()
            RemoveUndoHotkeyHandlers()
            _isInstalled = False
        End SyncLock

        ClearUndoSnapshots()
        _undoUnavailableReason = ""
        Interlocked.Exchange(_queuedUndoRequest, 0)
        NotifyUndoStateChanged()
    End Sub

    ''' <summary>
    ''' Returns immediately if a hook handle already exists, so repeated calls never stack multiple
    ''' hooks.
    ''' </summary>
    Private Shared Sub EnsureKeyboardHookInstalled()
        If _keyboardHookHandle <> IntPtr.Zero Then
            Return
        End If

        If _keyboardHookProc Is Nothing Then
            _keyboardHookProc = New NativeMethods.LowLevelKeyboardProc(AddressOf LowLevelKeyboardHookProc)
        End If

        Dim moduleHandle As IntPtr = IntPtr.Zero
        Try
            moduleHandle = Marshal.GetHINSTANCE(GetType(AddInUndoSupport).Module)
        Catch
            moduleHandle = IntPtr.Zero
        End Try

        ' 优先用当前模块句柄（对托管 DLL 更通常正确），失败再尝试 NULL 兜底。
        ' 13 = WH_KEYBOARD_LL
        Try
            ' Thread id 0 makes the low-level hook global rather than tied to one thread.
            _keyboardHookHandle = NativeMethods.SetWindowsHookEx(13, _keyboardHookProc, moduleHandle, 0)
        Catch
            _keyboardHookHandle = IntPtr.Zero
        End Try
        ' The second attempt with a NULL module handle only runs when the first attempt used a
        ' real module handle, so the same call is never retried twice.
        If _keyboardHookHandle = IntPtr.Zero AndAlso moduleHandle <> IntPtr.Zero Then
            Try
                _keyboardHookHandle = NativeMethods.SetWindowsHookEx(13, _keyboardHookProc, IntPtr.Zero, 0)
            Catch
                _keyboardHookHandle = IntPtr.Zero
            End Try
        End If

        If _keyboardHookHandle = IntPtr.Zero Then
            LogUndoLine("low-level keyboard hook install failed.")
        End If
    End Sub

    ''' <summary>
    ''' Creates each handler lazily at most once, under the lock. CreateControl is needed so the
    ''' control gets a window handle, which BeginInvoke requires later.
    ''' </summary>
    Private Shared Sub EnsureUndoHotkeyHandlers()
        SyncLock SyncRoot
            If _invokeControl Is Nothing Then
                _invokeControl = New HotkeyInvokeControl()
                _invokeControl.CreateControl()
            End If

            If _messageFilter Is Nothing Then
                _messageFilter = New UndoHotkeyMessageFilter()
                Application.AddMessageFilter(_messageFilter)
            End If

            EnsureKeyboardHookInstalled()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each removal step swallows its own exception so that one failing step does not stop the
    ''' others. The fields are nulled regardless, so a later EnsureUndoHotkeyHandlers rebuilds them.
    ''' </summary>
    Private Shared Sub RemoveUndoHotkeyHandlers()
        If _messageFilter IsNot Nothing Then
            Try
                Application.RemoveMessageFilter(_messageFilter)
            Catch
            End Try

            _messageFilter = Nothing
        End If

        If _invokeControl IsNot Nothing Then
            Try
                _invokeControl.Dispose()
            Catch
            End Try

            _invokeControl = Nothing
        End If

        RemoveKeyboardHook()
    End Sub

    Private Shared Sub RemoveKeyboardHook()
        If _keyboardHookHandle = IntPtr.Zero Then
            Return
        End If

        ' The field is cleared before unhooking so that a throwing UnhookWindowsHookEx cannot
        ' leave a stale handle behind, and repeat calls become no-ops.
        Dim hookHandle As IntPtr = _keyboardHookHandle
        _keyboardHookHandle = IntPtr.Zero

        Try
            NativeMethods.UnhookWindowsHookEx(hookHandle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Always yields a context with no snapshot, so whole-workbook undo never happens here. Passing
    ''' this context to CompleteFeatureExecution stores its reason as the unavailable reason. Any
    ''' existing history is cleared, because the feature's changes would make older snapshots
    ''' inconsistent.
    ''' </summary>
    Public Shared Function BeginFeatureExecution(featureName As String) As UndoCaptureContext
        Dim context As New UndoCaptureContext()
        context.FailureReason = BuildGlobalWorkbookUndoDisabledReason(featureName)
        ' 关闭整工作簿快照，避免内存/临时文件无上限增长。
        SetUndoUnavailableReasonAndClearSnapshots(
            context.FailureReason,
            "global workbook snapshot undo disabled for [" & featureName & "]")
        Return context
    End Function

    ''' <summary>
    ''' Checks the area-based estimate before walking individual cells, so an oversized selection is
    ''' rejected without enumerating it through COM.
    ''' </summary>
    Friend Shared Function BeginRangeFeatureExecution(featureName As String, targetRange As Excel.Range, Optional captureMode As LightweightUndoCaptureMode = LightweightUndoCaptureMode.ValuesAndFormats) As UndoCaptureContext
        Dim context As New UndoCaptureContext()
        Dim cellCountLimit As Integer = GetLightweightUndoCellLimit(captureMode)
        ' Passing limit+1 lets counting stop as soon as the limit is exceeded. For example, with
        ' ValuesAndFormats the limit is 4000, so a 100x50 area yields 5000, counting halts, and
        ' the capture is refused.
        Dim estimatedCellCount As Integer = EstimateUndoTargetCellCount(targetRange, cellCountLimit + 1)
        If estimatedCellCount > cellCountLimit Then
            context.FailureReason = BuildLargeRangeUndoUnavailableReason(featureName, estimatedCellCount, captureMode)
            context.IsSnapshotPrepared = False
            ' An oversized edit cannot be undone, so older snapshots are dropped too; undoing them
            ' would skip over this change.
            SetUndoUnavailableReasonAndClearSnapshots(
                context.FailureReason,
                "skip lightweight undo snapshot for oversized range [" & featureName & "]")
            Return context
        End If

        Return BeginRangeFeatureExecution(featureName, EnumerateRangeCellsForUndo(targetRange), captureMode)
    End Function

    Friend Shared Function BeginRangeFeatureExecution(featureName As String, targetCells As IEnumerable(Of Excel.Range), Optional captureMode As LightweightUndoCaptureMode = LightweightUndoCaptureMode.ValuesAndFormats) As UndoCaptureContext
        Dim context As New UndoCaptureContext()
        Dim cellCountLimit As Integer = GetLightweightUndoCellLimit(captureMode)
        ' For ICollection inputs the Count is taken as is, including any Nothing entries. For lazy
        ' sequences counting stops once limit+1 non-null cells have been seen.
        Dim estimatedCellCount As Integer = EstimateUndoTargetCellCount(targetCells, cellCountLimit + 1)
        If estimatedCellCount > cellCountLimit Then
            context.FailureReason = BuildLargeRangeUndoUnavailableReason(featureName, estimatedCellCount, captureMode)
            context.IsSnapshotPrepared = False
            SetUndoUnavailableReasonAndClearSnapshots(
                context.FailureReason,
                "skip lightweight undo snapshot for oversized cell set [" & featureName & "]")
            Return context
        End If

        Try
            ' On success the context is marked prepared, so CompleteFeatureExecution later only
            ' counts the snapshot's cells instead of running the second preparation pass.
            context.Snapshot = CreateRangeSnapshot(featureName, targetCells, captureMode)
            context.FailureReason = ""
            context.IsSnapshotPrepared = True
        Catch ex As Exception
            CleanupSnapshot(context.Snapshot)
            context.Snapshot = Nothing
            context.FailureReason = ex.Message
            context.IsSnapshotPrepared = False
            ' A failed capture also clears history, so the user is never offered an undo that
            ' skips this operation's changes.
            SetUndoUnavailableReasonAndClearSnapshots(
                context.FailureReason,
                "lightweight undo capture unavailable: " & If(featureName, "unknown"))
        End Try

        Return context
    End Function

    ''' <summary>
    ''' Same capture path as the overload above but with no cell-count check. It suits callers that
    ''' know their cell set is small, such as the single-cell wrapper below.
    ''' </summary>
    Friend Shared Function BeginRangeFeatureExecutionWithoutCellLimit(featureName As String,
                                                                      targetCells As IEnumerable(Of Excel.Range),
                                                                      Optional captureMode As LightweightUndoCaptureMode = LightweightUndoCaptureMode.ValuesAndFormats) As UndoCaptureContext
        Dim context As New UndoCaptureContext()

        Try
            context.Snapshot = CreateRangeSnapshot(featureName, targetCells, captureMode)
            context.FailureReason = ""
            context.IsSnapshotPrepared = True
        Catch ex As Exception
            CleanupSnapshot(context.Snapshot)
            context.Snapshot = Nothing
            context.FailureReason = ex.Message
            context.IsSnapshotPrepared = False
            SetUndoUnavailableReasonAndClearSnapshots(
                context.FailureReason,
                "lightweight undo capture unavailable without cell limit: " & If(featureName, "unknown"))
        End Try

        Return context
    End Function


    Friend Shared Function BeginSingleCellFeatureExecution(featureName As String, targetCell As Excel.Range, Optional captureMode As LightweightUndoCaptureMode = LightweightUndoCaptureMode.ValuesAndFormats) As UndoCaptureContext
        ' Wraps the one cell in an array, which skips the size limit entirely.
        Return BeginRangeFeatureExecutionWithoutCellLimit(featureName, New Excel.Range() {targetCell}, captureMode)
    End Function

    ''' <summary>
    ''' Records a row insertion under a parent row rather than cell values. Calls are ignored when
    ''' the worksheet is missing, the parent row is not positive, the inserted row is not below the
    ''' parent, or the owning workbook cannot be resolved.
    ''' </summary>
    Friend Shared Sub RegisterQuotaStructuralUndo(featureName As String, worksheet As Excel.Worksheet, parentRow As Integer, insertedRow As Integer, previousLastChildRow As Integer)
        If worksheet Is Nothing OrElse parentRow <= 0 OrElse insertedRow <= parentRow Then
            Return
        End If

        Dim workbook As Excel.Workbook = Nothing
        Try
            workbook = TryCast(worksheet.Parent, Excel.Workbook)
        Catch
            workbook = Nothing
        End Try

        If workbook Is Nothing Then
            Return
        End If

        ' This snapshot has no RootDirectory and never sets ForceFullWorkbookRestore. It is pushed
        ' straight away, with no Complete step and no cell-count limit.
        Dim snapshot As New WorkbookUndoSnapshot() With {
            .SnapshotId = Guid.NewGuid().ToString("N"),
            .FeatureName = featureName,
            .ForceFullWorkbookRestore = False,
            .CreatedAt = DateTime.Now
        }
        snapshot.QuotaStructuralUndoRecords.Add(CreateQuotaStructuralUndoRecord(workbook, worksheet, parentRow, insertedRow, previousLastChildRow))
        PushUndoSnapshot(snapshot)
        _undoUnavailableReason = ""
        LogUndoLine("prepared quota structural undo snapshot [" & featureName & "] parentRow=" & parentRow.ToString() & ", insertedRow=" & insertedRow.ToString() & ", previousLastChildRow=" & previousLastChildRow.ToString() & ".")
    End Sub

    ''' <summary>
    ''' A Nothing context does nothing at all. A context without a snapshot only records its failure
    ''' reason.
    ''' </summary>
    Public Shared Sub CompleteFeatureExecution(context As UndoCaptureContext)
        If context Is Nothing Then
        ElseIf context.Snapshot Is Nothing Then
            _undoUnavailableReason = If(context.FailureReason, "")
        Else
            Dim hasChange As Boolean
            ' Prepared snapshots already hold their cells and are just counted. Unprepared ones go
            ' through PrepareSnapshotForUndoWithoutUiJitter, whose Boolean result decides whether
            ' anything changed.
            If context.IsSnapshotPrepared Then
                hasChange = CountSnapshotUndoCells(context.Snapshot) > 0
            Else
                hasChange = PrepareSnapshotForUndoWithoutUiJitter(context.Snapshot)
            End If

            ' A snapshot with no recorded change is cleaned up instead of pushed, so an undo never
            ' reverts nothing. The reason text tells the user no undoable change was recorded.
            If Not hasChange Then
                _undoUnavailableReason = "当前操作未记录可撤销的内容变化。"
                CleanupSnapshot(context.Snapshot)
            Else
                PushUndoSnapshot(context.Snapshot)
                _undoUnavailableReason = ""
            End If
        End If
    End Sub

    Friend Shared Sub DiscardFeatureExecution(context As UndoCaptureContext)
        If context IsNot Nothing AndAlso context.Snapshot IsNot Nothing Then
            CleanupSnapshot(context.Snapshot)
            context.Snapshot = Nothing
        End If
    End Sub

    Friend Shared Function CanUndoLastOperation() As Boolean
        Return GetUndoSnapshot() IsNot Nothing

    End Function

    ''' <summary>
    ''' Only queues the undo and returns whether it was accepted. The actual undo runs later on the
    ''' invoke control's thread.
    ''' </summary>
    Friend Shared Function TryUndoLastOperation() As Boolean
        Return QueueUndoRequest("manual", UndoRequestKind.Snapshot)

    End Function

    ''' <summary>
    ''' Unlike TryUndoLastOperation, this runs the undo synchronously on the caller's thread and
    ''' bypasses the busy guard and the queue.
    ''' </summary>
    Friend Shared Function TryUndoLastOperationImmediately(app As Excel.Application) As Boolean
        Dim snapshot As WorkbookUndoSnapshot = GetUndoSnapshot()
        If snapshot Is Nothing OrElse app Is Nothing Then
            Return False
        End If

        UndoSnapshot(snapshot, app)
        Return True
    End Function

    Friend Shared Function GetUndoHotkeyLabel() As String
        Return UndoHotkeyLabel
    End Function

    Friend Shared Function GetUndoUnavailableReason() As String
        Return If(_undoUnavailableReason, "").Trim()
    End Function

    ''' <summary>
    ''' While invalidation is suspended, both the reason and the history are left untouched.
    ''' </summary>
    Friend Shared Sub InvalidateUndoHistoryForNonUndoableOperation(Optional featureName As String = "", Optional customReason As String = "")
        If IsInvalidationSuspended() Then
            Return
        End If

        Dim normalizedFeature As String = (If(featureName, "")).Trim()
        Dim normalizedReason As String = (If(customReason, "")).Trim()
        ' Reason priority: a custom reason wins, then "<feature> does not support add-in undo",
        ' then a generic message.
        If normalizedReason.Length > 0 Then
            _undoUnavailableReason = normalizedReason
        ElseIf normalizedFeature.Length > 0 Then
            _undoUnavailableReason = normalizedFeature & " 不支持插件撤销。"
        Else
            _undoUnavailableReason = "当前操作不支持插件撤销。"
        End If

        ' With no history there is nothing to clear, so listeners are notified directly. Otherwise
        ' the history is cleared via ClearUndoSnapshots instead, and the drop is logged.
        If GetUndoSnapshot() Is Nothing Then
            NotifyUndoStateChanged()
        Else
            LogUndoLine("invalidate undo snapshot for non-undoable operation: " & If(normalizedFeature.Length > 0, normalizedFeature, "unknown"))
            ClearUndoSnapshots()
        End If
    End Sub

    Private Shared Function GetLightweightUndoCellLimit(captureMode As LightweightUndoCaptureMode) As Integer
        Select Case captureMode
            Case LightweightUndoCaptureMode.ValuesOnly
                Return MaxValuesOnlyUndoCellCount
            Case Else
                Return MaxValuesAndFormatsUndoCellCount
        End Select
    End Function

    Private Shared Function BuildGlobalWorkbookUndoDisabledReason(featureName As String) As String
        Dim normalizedFeature As String = (If(featureName, "")).Trim()
        If normalizedFeature.Length = 0 Then
            Return "整工作簿快照撤销已关闭。"
        End If

        Return normalizedFeature & " 已关闭整工作簿快照撤销。"
    End Function

    Private Shared Function BuildLargeRangeUndoUnavailableReason(featureName As String,
                                                                  estimatedCellCount As Integer,
                                                                  captureMode As LightweightUndoCaptureMode) As String
        Dim normalizedFeature As String = (If(featureName, "")).Trim()
        If normalizedFeature.Length = 0 Then
            normalizedFeature = "当前操作"
        End If

        Dim cellCountLimit As Integer = GetLightweightUndoCellLimit(captureMode)
        Dim revertMode As String = If(captureMode = LightweightUndoCaptureMode.ValuesOnly, "值撤销", "值+格式撤销")
        Return normalizedFeature & " 数据量较大（约 " & estimatedCellCount.ToString() & " 个目标单元格，超过" & revertMode & "上限 " & cellCountLimit.ToString() & "），为避免卡顿已跳过插件撤销。"
    End Function

    ''' <summary>
    ''' Only decides whether the undo threshold is exceeded. For multi-area ranges the total may
    ''' stop short once it passes maxCellCount, which is enough for the caller's greater-than test.
    ''' </summary>
    Private Shared Function EstimateUndoTargetCellCount(targetRange As Excel.Range, maxCellCount As Integer) As Integer
        If targetRange Is Nothing Then
            Return 0
        End If

        Dim totalCellCount As Long = 0
        ' 这里只用于判断是否超出撤销阈值，不需要真的枚举全部单元格。
        Dim areas As Excel.Areas = Nothing
        Try
            areas = targetRange.Areas
        Catch
            areas = Nothing
        End Try

        Dim areaCount As Integer = 0
        Try
            areaCount = If(areas Is Nothing, 0, areas.Count)
        Catch
            areaCount = 0
        End Try

        ' 单块区域可直接按 rows*columns 计数，避免枚举所有 cell 带来的 Excel COM 开销。
        If areaCount <= 0 Then
            totalCellCount = EstimateUndoTargetCellCountForArea(targetRange)
            Return ClampUndoTargetCellCount(totalCellCount)
        End If

        ' Unreadable areas are skipped rather than aborting the estimate, which can undercount.
        ' For example, with areas of 100 and 50 cells where the second one throws, the estimate is
        ' 100.
        For areaIndex As Integer = 1 To areaCount
            Dim areaRange As Excel.Range = Nothing
            Try
                areaRange = areas.Item(areaIndex)
            Catch
                areaRange = Nothing
            End Try

            If areaRange Is Nothing Then
                Continue For
            End If

            totalCellCount += EstimateUndoTargetCellCountForArea(areaRange)
            If maxCellCount > 0 AndAlso totalCellCount > maxCellCount Then
                Exit For
            End If
        Next

        Return ClampUndoTargetCellCount(totalCellCount)
    End Function

    Private Shared Function EstimateUndoTargetCellCount(targetCells As IEnumerable(Of Excel.Range), maxCellCount As Integer) As Integer
        If targetCells Is Nothing Then
            Return 0
        End If

        ' A collection's Count is trusted directly, avoiding enumeration even though it may count
        ' Nothing items.
        Dim collection As ICollection(Of Excel.Range) = TryCast(targetCells, ICollection(Of Excel.Range))
        If collection IsNot Nothing Then
            Return collection.Count
        End If

        Dim count As Integer = 0
        For Each item As Excel.Range In targetCells
            If item Is Nothing Then
                Continue For
            End If

            count += 1
            If maxCellCount > 0 AndAlso count > maxCellCount Then
                Exit For
            End If
        Next

        Return count
    End Function

    Private Shared Function EstimateUndoTargetCellCountForArea(area As Excel.Range) As Long
        If area Is Nothing Then
            Return 0
        End If

        Dim rowCount As Long = 0
        Dim columnCount As Long = 0
        Try
            rowCount = area.Rows.Count
        Catch
            rowCount = 0
        End Try

        Try
            columnCount = area.Columns.Count
        Catch
            columnCount = 0
        End Try

        If rowCount <= 0 OrElse columnCount <= 0 Then
            Return 0
        End If

        ' Dividing first avoids overflowing Long. If rows exceed MaxValue \ columns, the product
        ' would overflow, so MaxValue is returned instead.
        If rowCount > Long.MaxValue \ columnCount Then
            Return Long.MaxValue
        End If

        Return rowCount * columnCount
    End Function

    ''' <summary>
    ''' Maps the Long estimate into Integer range: non-positive values become 0 and anything at or
    ''' above Integer.MaxValue saturates there.
    ''' </summary>
    Private Shared Function ClampUndoTargetCellCount(value As Long) As Integer
        If value <= 0 Then
            Return 0
        End If

        If value >= Integer.MaxValue Then
            Return Integer.MaxValue
        End If

        Return CInt(value)
    End Function

    ''' <summary>
    ''' The reason is always stored, trimmed. The log line is written only when there was history to
    ''' drop, and in that case ClearUndoSnapshots runs instead of the direct notification.
    ''' </summary>
    Private Shared Sub SetUndoUnavailableReasonAndClearSnapshots(reason As String, Optional logMessage As String = "")
        _undoUnavailableReason = (If(reason, "")).Trim()
        If GetUndoSnapshot() Is Nothing Then
            NotifyUndoStateChanged()
            Return
        End If

        If Not String.IsNullOrWhiteSpace(logMessage) Then
            LogUndoLine(logMessage)
        End If

        ClearUndoSnapshots()
    End Sub

    ''' <summary>
    ''' Returns True only when a request was queued or one was already pending. A False result lets
    ''' the key press continue to its normal target.
    ''' </summary>
    Friend Shared Function TryHandleUndoHotkey(windowHandle As IntPtr) As Boolean
        Dim requestKind As UndoRequestKind = DetermineHotkeyUndoRequest(windowHandle)
        If requestKind = UndoRequestKind.None Then
            Return False
        End If

        Return QueueUndoRequest(UndoHotkeyLabel, requestKind)
    End Function

    Private Shared Function IsUndoHotkeyKey(keyCode As Integer) As Boolean
        ' Compares against the virtual-key code of the letter L, which equals the ASCII code of
        ' uppercase L.
        Return keyCode = AscW("L"c)
    End Function

    ''' <summary>
    ''' The checks run in order: busy add-in, resolve the focused window, reject editable WinForms
    ''' controls, then require either an add-in control or an Excel window. Undo is offered only
    ''' when history exists. This order keeps Ctrl+L working normally inside text boxes.
    ''' </summary>
    Private Shared Function DetermineHotkeyUndoRequest(windowHandle As IntPtr) As UndoRequestKind
        If AddInExecutionGuard.IsBusy() Then
            Return UndoRequestKind.None
        End If

        If windowHandle = IntPtr.Zero Then
            windowHandle = GetFocusedWindowHandle()
        End If

        If windowHandle = IntPtr.Zero Then
            Return UndoRequestKind.None
        End If

        If IsEditableWinFormsControl(windowHandle) Then
            Return UndoRequestKind.None
        End If

        Dim isNonEditableAddInControl As Boolean = AddInUndoSupport.IsNonEditableAddInControl(windowHandle)

        Dim isExcelWindow As Boolean = AddInUndoSupport.IsExcelWindow(windowHandle)
        If Not isNonEditableAddInControl AndAlso Not isExcelWindow Then
            Return UndoRequestKind.None
        End If

        If GetUndoSnapshot() IsNot Nothing Then
            Return UndoRequestKind.Snapshot
        End If

        Return UndoRequestKind.None
    End Function

    Private Shared Function IsExcelWindow(windowHandle As IntPtr) As Boolean
        If windowHandle = IntPtr.Zero Then
            Return False
        End If

        Dim app As Excel.Application = GetExcelApp()
        If app Is Nothing Then
            Return False
        End If

        Dim excelWindowHandle As IntPtr = IntPtr.Zero
        Try
            excelWindowHandle = New IntPtr(app.Hwnd)
        Catch
            excelWindowHandle = IntPtr.Zero
        End Try

        If excelWindowHandle = IntPtr.Zero Then
            Return False
        End If

        ' Accepts the Excel main window itself or any descendant window of it, such as the grid or
        ' a formula bar hosted inside it.
        If windowHandle = excelWindowHandle Then
            Return True
        End If

        Try
            Return NativeMethods.IsChild(excelWindowHandle, windowHandle)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks from the focused control up through its parents. Any editable control in the chain
    ''' (text box, combo box, numeric spinner, grid text editor) means the key belongs to editing.
    ''' Windows that are not WinForms controls return False.
    ''' </summary>
    Private Shared Function IsNonEditableAddInControl(windowHandle As IntPtr) As Boolean
        If windowHandle = IntPtr.Zero Then
            Return False
        End If

        Try
            Dim ctrl As Control = Control.FromHandle(windowHandle)
            If ctrl Is Nothing Then
                Return False
            End If

            Dim current As Control = ctrl
            While current IsNot Nothing
                If TypeOf current Is TextBoxBase Then
                    Return False
                End If

                If TypeOf current Is ComboBox Then
                    Return False
                End If

                If TypeOf current Is NumericUpDown Then
                    Return False
                End If

                If TypeOf current Is DataGridViewTextBoxEditingControl Then
                    Return False
                End If

                current = current.Parent
            End While

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Snapshot kind is the only one that is queued; every other kind is refused.
    ''' </summary>
    Private Shared Function QueueUndoRequest(source As String, requestKind As UndoRequestKind) As Boolean
        If _invokeControl Is Nothing Then
            Return False
        End If

        If AddInExecutionGuard.IsBusy() Then
            Return False
        End If

        Select Case requestKind
            Case UndoRequestKind.Snapshot
                If GetUndoSnapshot() Is Nothing Then
                    Return False
                End If
            Case Else
                Return False
        End Select

        ' Only the caller that moves the flag from 0 posts the BeginInvoke. Later presses while a
        ' request is pending return True without posting, so rapid key repeats collapse into a
        ' single undo.
        If Interlocked.CompareExchange(_queuedUndoRequest, CInt(requestKind), 0) <> 0 Then
            Return True
        End If

        Try
            LogUndoLine("queue undo request: " & If(source, "unknown") & " [" & requestKind.ToString() & "]")
            _invokeControl.BeginInvoke(New MethodInvoker(AddressOf ProcessQueuedUndoRequest))
        Catch
            ' If posting fails the flag is reset, otherwise every later request would be treated
            ' as already pending and never processed.
            Interlocked.Exchange(_queuedUndoRequest, 0)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Builds a whole-workbook backup. It requires at least one user workbook and at least one
    ''' tracked workbook, and it throws so that callers can turn the message into an unavailable
    ''' reason.
    ''' </summary>
    Private Shared Function CaptureSnapshot(app As Excel.Application, featureName As String) As WorkbookUndoSnapshot
        Dim userWorkbooks As List(Of Excel.Workbook) = GetUserWorkbooks(app)
        If userWorkbooks.Count = 0 Then
            Throw New InvalidOperationException("当前没有可撤回的工作簿。")
        End If

        Dim trackedWorkbooks As List(Of Excel.Workbook) = ChooseTrackedWorkbooks(app, userWorkbooks)
        If trackedWorkbooks.Count = 0 Then
            Throw New InvalidOperationException("未识别到可跟踪的目标工作簿。")
        End If

        Dim snapshot As New WorkbookUndoSnapshot()
        snapshot.SnapshotId = Guid.NewGuid().ToString("N")
        snapshot.FeatureName = featureName
        snapshot.ForceFullWorkbookRestore = ShouldForceFullWorkbookRestore(featureName)
        snapshot.CreatedAt = DateTime.Now
        ' Each snapshot gets its own directory, named by a fresh GUID, under the undo root, so
        ' backup files from different snapshots never mix.
        snapshot.RootDirectory = Path.Combine(GetUndoRootDirectory(), snapshot.SnapshotId)
        Directory.CreateDirectory(snapshot.RootDirectory)

        ' InitialWorkbooks records every user workbook open at capture time, while only the chosen
        ' tracked workbooks get backup files.
        For Each workbook As Excel.Workbook In userWorkbooks
            snapshot.InitialWorkbooks.Add(workbook)
        Next

        For Each workbook As Excel.Workbook In trackedWorkbooks
            snapshot.Backups.Add(CreateBackupItem(snapshot.RootDirectory, workbook))
        Next

        LogUndoLine("captured undo snapshot for [" & featureName & "] with " & snapshot.Backups.Count.ToString() & " workbook(s), fullRestore=" & snapshot.ForceFullWorkbookRestore.ToString() & ".")
        Return snapshot
    End Function


    Private Shared Function ShouldForceFullWorkbookRestore(featureName As String) As Boolean
        Dim normalizedFeatureName As String = (If(featureName, "")).Trim()
        If normalizedFeatureName.Length = 0 Then
            Return False
        End If

        ' Full restore is forced only for this one exact feature name, compared case-insensitively
        ' after trimming.
        Return String.Equals(normalizedFeatureName, "成本库-双击写回", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CreateBackupItem(rootDirectory As String, workbook As Excel.Workbook) As WorkbookBackupItem
        Dim item As New WorkbookBackupItem()
        item.SourceWorkbook = workbook
        item.WorkbookName = GetWorkbookName(workbook)
        item.ActiveSheetName = GetActiveSheetName(workbook)

        ' The GUID suffix keeps the backup names unique even when two tracked workbooks share a
        ' stem. The original extension is kept so the copy stays in the same file format.
        Dim backupFileName As String = GetSafeWorkbookFileStem(workbook) & "_" & Guid.NewGuid().ToString("N") & GetWorkbookFileExtension(workbook)
        item.BackupFilePath = Path.Combine(rootDirectory, backupFileName)
        ' SaveCopyAs writes the copy to disk without changing the open workbook's own path or
        ' saved state.
        workbook.SaveCopyAs(item.BackupFilePath)
        Return item
    End Function

End Class
