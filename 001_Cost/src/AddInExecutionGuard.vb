' Runs add-in commands one at a time inside a process-wide guard that refuses overlapping
' commands, shows progress on Excel's status bar, turns Esc into cancellation and logs failures to
' a per-user file. Run calls BeginOperation, which marks the shared state busy under SyncRoot,
' snapshots Excel application settings and starts a 500 ms UI timer and a 5 s thread-pool
' watchdog. The Finally in Run calls EndOperation, which stops both timers, writes the snapshot
' back to Excel and clears the shared state. Long loops inside the action must call Pulse or
' ThrowIfCancellationRequested, because the cancel flag only becomes an OperationCanceledException
' there, and Run catches it. Global handlers, installed once, log unhandled exceptions and reset
' the guard when no command is running.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 插件执行保护：负责互斥、超时提示、Esc 取消和异常日志。
''' </summary>
Friend NotInheritable Class AddInExecutionGuard

    ''' <summary>
    ''' Holds the Win32 GetAsyncKeyState import; the high bit of the returned Short is set while the
    ''' key is held down at the moment of the call.
    ''' </summary>
    Private NotInheritable Class NativeMethods

        ' 读取虚拟键的异步状态，用来识别 Esc。
        <DllImport("user32.dll", EntryPoint:="GetAsyncKeyState")>
        Public Shared Function GetAsyncKeyState(vKey As Integer) As Short
        End Function

        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Excel settings read at the start of a command. Each HasX flag tells RestoreExcelState
    ''' whether to write the paired value back. StatusBar is an Object because Excel reports either
    ''' text or False there.
    ''' </summary>
    Private NotInheritable Class ExcelStateSnapshot
        Public Property HasScreenUpdating As Boolean
        Public Property ScreenUpdating As Boolean
        Public Property HasEnableEvents As Boolean
        Public Property EnableEvents As Boolean
        Public Property HasDisplayAlerts As Boolean
        Public Property DisplayAlerts As Boolean
        Public Property HasCalculation As Boolean
        Public Property Calculation As Excel.XlCalculation
        Public Property HasCursor As Boolean
        Public Property Cursor As Excel.XlMousePointer
        Public Property HasStatusBar As Boolean
        Public Property StatusBar As Object
    End Class

    ' 当前执行状态是进程级共享的，统一使用同一把锁保护。
    Private Shared ReadOnly SyncRoot As New Object()
    ''' <summary>
    ''' Set once InstallGlobalHandlers has subscribed, so later calls do not attach the handlers a
    ''' second time.
    ''' </summary>
    Private Shared _isInstalled As Boolean
    Private Shared _isRunning As Boolean
    Private Shared _activeFeatureName As String = ""
    Private Shared _activeStartedAtUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' An Integer rather than a Boolean so the UI thread and the watchdog's thread-pool thread can
    ''' read and set it through Interlocked; 1 means cancel requested, 0 means not.
    ''' </summary>
    Private Shared _cancelRequested As Integer
    ''' <summary>
    ''' A Forms timer ticks on the UI thread only when messages are pumped, so it is silent during a
    ''' tight loop that never calls Pulse.
    ''' </summary>
    Private Shared _statusTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' A thread-pool timer fires even while the UI thread is blocked, which lets it notice a loop
    ''' that has stopped pumping messages.
    ''' </summary>
    Private Shared _watchdogTimer As System.Threading.Timer
    Private Shared _stateSnapshot As ExcelStateSnapshot
    ''' <summary>
    ''' Makes sure the original status bar text is captured only once per command, just before the
    ''' first overwrite.
    ''' </summary>
    Private Shared _statusBarTouched As Boolean
    ''' <summary>
    ''' Refreshed by Pulse and by status ticks; the watchdog measures how old this timestamp is.
    ''' </summary>
    Private Shared _lastResponsiveAtUtc As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 安装全局异常处理，只允许安装一次。
    ''' </summary>
    Public Shared Sub InstallGlobalHandlers()
        SyncLock SyncRoot
            If _isInstalled Then
                Return
            End If

            AddHandler Application.ThreadException, AddressOf OnThreadException
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
            _isInstalled = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' 关闭加载项时清理运行态。
    ''' </summary>
    Public Shared Sub Shutdown()
        ResetGuardState()
    End Sub

    ''' <summary>
    ''' 串行执行真实的插件功能入口。
    ''' </summary>
    Public Shared Sub Run(featureName As String, action As Action)
        If action Is Nothing Then
            Return
        End If

        Dim safeFeatureName = NormalizeFeatureName(featureName)
        ' When another command holds the guard, BeginOperation returns False and the running
        ' command is left untouched; the new request only gets a message.
        If Not BeginOperation(safeFeatureName) Then
            ShowBusyMessage(safeFeatureName)
            Return
        End If

        Try
            ' 在保护范围内执行功能，取消和异常都由这里统一处理。
            action.Invoke()
        Catch ex As OperationCanceledException
            ' A cancellation is logged as an ordinary line and reported as information, not as an
            ' error.
            LogLine(safeFeatureName, "用户取消。")
            MessageBox.Show(safeFeatureName & "已取消。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            LogException(safeFeatureName, ex)
            MessageBox.Show(safeFeatureName & "执行失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success, cancellation and failure alike, so Excel settings and the busy flag
            ' are always released for the next command.
            EndOperation()
        End Try
    End Sub

    ''' <summary>
    ''' 兼容旧调用名，直接按 Run 执行。
    ''' </summary>
    Public Shared Sub RunWithoutUndo(featureName As String, action As Action)
        Run(featureName, action)
    End Sub

    ''' <summary>
    ''' 当前是否有任务在执行。
    ''' </summary>
    Public Shared Function IsBusy() As Boolean
        SyncLock SyncRoot
            Return _isRunning
        End SyncLock
    End Function

    ''' <summary>
    ''' 获取当前正在执行的功能名。
    ''' </summary>
    Public Shared Function GetActiveFeatureName() As String
        SyncLock SyncRoot
            Return _activeFeatureName
        End SyncLock
    End Function

    ' 外部请求取消当前任务。
    Public Shared Sub RequestCancel()
        ' Setting the flag stops nothing by itself; the running action sees it at its next
        ' ThrowIfCancellationRequested or Pulse. Any thread may call this.
        Interlocked.Exchange(_cancelRequested, 1)
    End Sub

    ' 判断当前是否已经请求取消。
    Public Shared Function IsCancellationRequested() As Boolean
        ' CompareExchange with 0 and 0 is an atomic read that never changes the stored value.
        Return Interlocked.CompareExchange(_cancelRequested, 0, 0) <> 0
    End Function

    ' 在长循环的关键节点抛出取消异常，让外层统一结束整个插件功能。
    Public Shared Sub ThrowIfCancellationRequested()
        ' The IsBusy check keeps a flag set outside a command from throwing.
        If IsBusy() AndAlso IsCancellationRequested() Then
            Throw New OperationCanceledException("操作已取消。")
        End If
    End Sub

    ' 长循环定期让出消息泵，保证 Esc 和界面状态更新能及时生效。
    Public Shared Sub Pulse()
        ' 只要循环还在主消息链上继续推进，就视为用户可感知的“仍在响应”。
        TouchResponsiveness()

        ' 先把系统按键状态转换成取消标记，再决定是否中断当前任务。
        If IsEscapePressed() Then
            RequestCancel()
        End If

        ' 让状态栏更新、WebView 消息和其它排队消息有机会被处理。
        Try
            ' DoEvents can run other queued messages, so a nested call to Run made here finds
            ' _isRunning set and is refused with the busy message.
            Application.DoEvents()
        Catch ex As Exception
            LogLine(GetActiveFeatureName(), "消息泵异常：" & ex.Message)
        End Try

        ' 如果这一轮刚好发现用户按下 Esc，就在最近的业务节点立即中断。
        ThrowIfCancellationRequested()
    End Sub

    ''' <summary>
    ''' The check and the set happen under one lock, so two callers cannot both pass. The cancel
    ''' flag is cleared so a leftover Esc from an earlier command does not cancel this one.
    ''' </summary>
    Private Shared Function BeginOperation(featureName As String) As Boolean
        SyncLock SyncRoot
            If _isRunning Then
                Return False
            End If

            _isRunning = True
            _activeFeatureName = featureName
            _activeStartedAtUtc = DateTime.UtcNow
            _lastResponsiveAtUtc = _activeStartedAtUtc
            Interlocked.Exchange(_cancelRequested, 0)
        End SyncLock

        ' The snapshot is taken before the action runs, so any change the action makes to
        ' ScreenUpdating, events, alerts, calculation or cursor is undone afterwards.
        CaptureExcelState()
        StartStatusTimer()
        StartWatchdogTimer()
        Return True
    End Function

    Private Shared Sub EndOperation()
        ' 结束时把所有运行态一次性清空，避免状态泄漏到下一个命令。
        ResetGuardState()
    End Sub

    ''' <summary>
    ''' Timers are stopped before the restore so a late tick cannot rewrite the status bar after it
    ''' has been put back. RestoreExcelState clears the snapshot, so a second call changes nothing
    ''' in Excel.
    ''' </summary>
    Private Shared Sub ResetGuardState()
        ' 先停掉外围观察设施，再恢复 Excel 全局开关，保证结束动作幂等。
        StopStatusTimer()
        StopWatchdogTimer()
        RestoreExcelState()
        ' Reset so the next command captures the status bar again.
        _statusBarTouched = False

        SyncLock SyncRoot
            _isRunning = False
            _activeFeatureName = ""
            _activeStartedAtUtc = DateTime.MinValue
            _lastResponsiveAtUtc = DateTime.MinValue
        End SyncLock

        Interlocked.Exchange(_cancelRequested, 0)
    End Sub

    Private Shared Sub StartStatusTimer()
        ' 同一时刻只允许一个状态栏计时器，避免界面状态各写各的。
        StopStatusTimer()

        Try
            ' Created on the thread that calls Run, so ticks arrive on that thread's message loop,
            ' every 500 ms at most.
            _statusTimer = New System.Windows.Forms.Timer() With {
                .Interval = 500
            }
            AddHandler _statusTimer.Tick, AddressOf OnStatusTimerTick
            _statusTimer.Start()
        Catch ex As Exception
            LogLine(GetActiveFeatureName(), "状态计时器启动失败：" & ex.Message)
        End Try
    End Sub

    Private Shared Sub StopStatusTimer()
        If _statusTimer Is Nothing Then
            Return
        End If

        Try
            RemoveHandler _statusTimer.Tick, AddressOf OnStatusTimerTick
        Catch
        End Try

        Try
            _statusTimer.Stop()
        Catch
        End Try

        Try
            _statusTimer.Dispose()
        Catch
        End Try

        _statusTimer = Nothing
    End Sub

    Private Shared Sub StartWatchdogTimer()
        ' 没有主动 UI 往返的长耗时循环，必须靠看门狗给出无响应提示。
        StopWatchdogTimer()

        Try
            ' 每 5 秒检查一次长时间没有推进的任务，并在超时后触发取消。
            _watchdogTimer = New System.Threading.Timer(AddressOf OnWatchdogTick, Nothing, 5000, 5000)
        Catch ex As Exception
            LogLine(GetActiveFeatureName(), "看门狗启动失败：" & ex.Message)
        End Try
    End Sub

    Private Shared Sub StopWatchdogTimer()
        If _watchdogTimer Is Nothing Then
            Return
        End If

        Try
            ' Disposing does not wait for a callback already in progress; OnWatchdogTick's IsBusy
            ' check covers a tick that lands after the reset.
            _watchdogTimer.Dispose()
        Catch
        End Try

        _watchdogTimer = Nothing
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so it can write Excel's status bar directly and also watch for Esc
    ''' between Pulse calls.
    ''' </summary>
    Private Shared Sub OnStatusTimerTick(sender As Object, e As EventArgs)
        If Not IsBusy() Then
            Return
        End If

        ' 定时刷新状态栏，说明当前任务和已运行时长。
        TouchResponsiveness()

        If IsEscapePressed() Then
            RequestCancel()
        End If

        UpdateExcelStatusBar()
    End Sub

    ''' <summary>
    ''' Example: if the last touch was at the start and nothing pumps messages, the tick at 15 s
    ''' logs a warning, every later tick logs again, and the tick at 45 s sets the cancel flag. The
    ''' action still stops only at its next cancellation check; the watchdog never interrupts the UI
    ''' thread.
    ''' </summary>
    Private Shared Sub OnWatchdogTick(state As Object)
        If Not IsBusy() Then
            Return
        End If

        Dim secondsUnresponsive As Integer = 0
        Dim featureName As String = ""
        SyncLock SyncRoot
            featureName = _activeFeatureName
            If _lastResponsiveAtUtc <> DateTime.MinValue Then
                ' Truncation means 14.9 seconds counts as 14 and produces no log line.
                secondsUnresponsive = CInt(Math.Truncate((DateTime.UtcNow - _lastResponsiveAtUtc).TotalSeconds))
            End If
        End SyncLock

        If secondsUnresponsive >= 15 Then
            LogLine(featureName, "检测到界面超过 " & secondsUnresponsive.ToString() & " 秒未响应。")
        End If

        If secondsUnresponsive >= 45 Then
            RequestCancel()
        End If
    End Sub

    Private Shared Sub UpdateExcelStatusBar()
        Dim excelApp = GetExcelApp()
        If excelApp Is Nothing Then
            Return
        End If

        Dim activeFeatureName As String = ""
        Dim startedAtUtc As DateTime = DateTime.MinValue
        SyncLock SyncRoot
            activeFeatureName = _activeFeatureName
            startedAtUtc = _activeStartedAtUtc
        End SyncLock

        If String.IsNullOrWhiteSpace(activeFeatureName) Then
            Return
        End If

        Dim elapsed As TimeSpan = TimeSpan.Zero
        If startedAtUtc <> DateTime.MinValue Then
            elapsed = DateTime.UtcNow - startedAtUtc
        End If

        ' Example: 65 seconds elapsed gives 00:01:05 in the text. The format shows no days, so
        ' runs past 24 hours wrap to 00 hours.
        Dim busyText = activeFeatureName & "运行中 " & elapsed.ToString("hh\:mm\:ss") & "，按 Esc 请求取消"

        Try
            ' Errors from a busy Excel are swallowed so a failed update never breaks the timer
            ' tick.
            CaptureStatusBarStateIfNeeded(excelApp)
            excelApp.StatusBar = busyText
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marks the status bar as touched even when there is no snapshot, so the capture is attempted
    ''' only once; with no snapshot the status bar is not restored.
    ''' </summary>
    Private Shared Sub CaptureStatusBarStateIfNeeded(app As Excel.Application)
        If app Is Nothing OrElse _statusBarTouched Then
            Return
        End If

        Try
            If _stateSnapshot IsNot Nothing Then
                _stateSnapshot.HasStatusBar = True
                _stateSnapshot.StatusBar = app.StatusBar
            End If
        Catch
        End Try

        _statusBarTouched = True
    End Sub

    ''' <summary>
    ''' The status bar is not read here but on its first update, so a command that finishes before
    ''' any tick never writes it back.
    ''' </summary>
    Private Shared Sub CaptureExcelState()
        Dim excelApp = GetExcelApp()
        If excelApp Is Nothing Then
            _stateSnapshot = Nothing
            Return
        End If

        Dim snapshot As New ExcelStateSnapshot()

        Try
            snapshot.HasScreenUpdating = True
            snapshot.ScreenUpdating = excelApp.ScreenUpdating
        Catch
        End Try

        Try
            snapshot.HasEnableEvents = True
            snapshot.EnableEvents = excelApp.EnableEvents
        Catch
        End Try

        Try
            snapshot.HasDisplayAlerts = True
            snapshot.DisplayAlerts = excelApp.DisplayAlerts
        Catch
        End Try

        Try
            snapshot.HasCalculation = True
            snapshot.Calculation = excelApp.Calculation
        Catch
        End Try

        Try
            snapshot.HasCursor = True
            snapshot.Cursor = excelApp.Cursor
        Catch
        End Try

        _stateSnapshot = snapshot
    End Sub

    Private Shared Sub RestoreExcelState()
        ' The snapshot is taken and cleared before anything else, which makes repeated restores do
        ' nothing.
        Dim snapshot = _stateSnapshot
        _stateSnapshot = Nothing

        Dim excelApp = GetExcelApp()
        If excelApp Is Nothing OrElse snapshot Is Nothing Then
            Return
        End If

        Try
            ' Each property is restored in its own Try so one failed write does not skip the rest.
            If snapshot.HasScreenUpdating Then
                excelApp.ScreenUpdating = snapshot.ScreenUpdating
            End If
        Catch
        End Try

        Try
            If snapshot.HasEnableEvents Then
                excelApp.EnableEvents = snapshot.EnableEvents
            End If
        Catch
        End Try

        Try
            If snapshot.HasDisplayAlerts Then
                excelApp.DisplayAlerts = snapshot.DisplayAlerts
            End If
        Catch
        End Try

        Try
            If snapshot.HasCalculation Then
                excelApp.Calculation = snapshot.Calculation
            End If
        Catch
        End Try

        Try
            If snapshot.HasCursor Then
                excelApp.Cursor = snapshot.Cursor
            End If
        Catch
        End Try

        Try
            If snapshot.HasStatusBar Then
                excelApp.StatusBar = snapshot.StatusBar
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the add-in object is missing or cannot be reached; every caller treats
    ''' Nothing as "skip the Excel work".
    ''' </summary>
    Private Shared Function GetExcelApp() As Excel.Application
        Try
            If Globals.ThisAddIn Is Nothing Then
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try

        Try
            Return Globals.ThisAddIn.Application
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does nothing outside a command, so idle ticks leave no timestamp behind.
    ''' </summary>
    Private Shared Sub TouchResponsiveness()
        If Not IsBusy() Then
            Return
        End If

        SyncLock SyncRoot
            _lastResponsiveAtUtc = DateTime.UtcNow
        End SyncLock
    End Sub

    ''' <summary>
    ''' Example: Nothing or "   " becomes the default name, and "  Report  " becomes "Report".
    ''' </summary>
    Private Shared Function NormalizeFeatureName(featureName As String) As String
        Dim safeFeatureName = If(featureName, "").Trim()
        If safeFeatureName.Length = 0 Then
            safeFeatureName = "插件功能"
        End If

        Return safeFeatureName
    End Function

    Private Shared Sub ShowBusyMessage(requestedFeatureName As String)
        ' The active name can already be empty if the running command ended between the refusal
        ' and this call, so it is normalized again.
        Dim activeFeatureName = NormalizeFeatureName(GetActiveFeatureName())
        MessageBox.Show("当前正在执行：" & activeFeatureName & "。" & Environment.NewLine &
            "请等待当前操作完成后，再启动：" & requestedFeatureName & "。" & Environment.NewLine &
            "如果等待时间过长，可按 Esc 请求取消当前操作。",
            "请稍候",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    Private Shared Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        Dim ex As Exception = Nothing
        Try
            If e IsNot Nothing Then
                ex = e.Exception
            End If
        Catch
        End Try

        ' Only logs and resets; the exception is not shown to the user.
        HandleUnhandledFailure("UI 线程异常", ex)
    End Sub

    Private Shared Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Dim ex As Exception = Nothing
        Try
            If e IsNot Nothing Then
                ' ExceptionObject need not be an Exception; TryCast then gives Nothing and a
                ' generic line is logged instead.
                ex = TryCast(e.ExceptionObject, Exception)
            End If
        Catch
        End Try

        HandleUnhandledFailure("未处理异常", ex)
    End Sub

    Private Shared Sub HandleUnhandledFailure(title As String, ex As Exception)
        Try
            If ex IsNot Nothing Then
                LogException(title, ex)
            Else
                LogLine(title, "发生未知未处理异常。")
            End If
        Catch
        End Try

        ' 最后一个异常到达全局处理器后，直接清掉插件侧所有临时开关。
        Try
            ' Without this, a command that crashed would leave Excel with our temporary settings,
            ' and every later Run would be refused as busy. A command that is still running
            ' releases its own state in the Finally of Run, so the reset is skipped while busy.
            If Not IsBusy() Then
                ' The reset also restores the Excel settings from the snapshot when one still
                ' exists.
                ResetGuardState()
            End If
        Catch
        End Try
    End Sub

    Private Shared Function IsEscapePressed() As Boolean
        Try
            ' Keys.Escape matches the Win32 virtual-key code; &H8000 tests only the "currently
            ' down" bit, so a press that was released between polls is missed.
            Return (NativeMethods.GetAsyncKeyState(CInt(Keys.Escape)) And &H8000) <> 0
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub LogException(featureName As String, ex As Exception)
        If ex Is Nothing Then
            LogLine(featureName, "发生空异常对象。")
            Return
        End If

        LogLine(featureName, ex.GetType().FullName & ": " & ex.Message & Environment.NewLine & ex.StackTrace)
    End Sub

    ''' <summary>
    ''' Every failure is swallowed so logging can never throw into a command, a timer tick or a
    ''' global handler. Timestamps use local time with milliseconds.
    ''' </summary>
    Private Shared Sub LogLine(featureName As String, message As String)
        Dim safeFeatureName = NormalizeFeatureName(featureName)
        Dim logPath = GetLogPath()
        Dim textLine = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & safeFeatureName & "] " & message

        Try
            Dim directoryPath = Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            File.AppendAllText(logPath, textLine & Environment.NewLine, Encoding.UTF8)
        Catch
        End Try
    End Sub

    Private Shared Function GetLogPath() As String
        ' One log file per Windows user under the local application data folder, appended to
        ' across sessions.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cost", "Logs", "addin-guard.log")
    End Function

End Class
