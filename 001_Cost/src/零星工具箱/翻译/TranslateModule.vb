Imports System.ComponentModel

Namespace 零星工具箱.翻译
''' <summary>
''' TranslateModule - 翻译功能入口模块
''' 
''' 架构说明：
''' ================
''' 本模块作为翻译功能的 Facade 入口，负责：
''' 1. 显示配置对话框收集用户选项
''' 2. 调用 TranslateUseCase 执行业务逻辑
''' 3. 处理线程切换，将翻译任务放到后台线程
''' 4. 处理进度、异常和错误消息展示
'''
''' 重要原则：
''' - Excel UI 操作（MessageBox）必须在 UI 线程执行
''' - 翻译任务在后台线程执行
''' - 翻译完成后先回到 UI 线程关闭进度窗口，再显示弹窗
''' </summary>
Public Class TranslateModule
    ' ========== 私有字段 ==========

    Private Shared _currentDialog As TranslateWinFormsDialog
    ''' <summary>
    ''' Every worker started by ExecuteTranslation is held here until its completion handler removes
    ''' it. Additions and removals happen in ExecuteTranslation and that handler, and both are
    ''' wrapped in SyncLock.
    ''' </summary>
    Private Shared ReadOnly _activeWorkers As New List(Of BackgroundWorker)

    ''' <summary>
    ''' 执行翻译工作流程
    ''' 
    ''' 流程步骤：
    ''' 1. 显示配置对话框
    ''' 2. 用户确认后，通过 BackgroundWorker 进入后台线程
    ''' 3. 在后台线程调用 TranslateUseCase.Execute()
    ''' 4. TranslateUseCase 完成后回调到 UI 线程显示 MessageBox
    ''' </summary>
    Public Shared Sub Execute()
        Try
            ' 防止重复弹出：如果对话框已存在则激活
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                ' Only one configuration dialog exists at a time. A repeated call while it is
                ' alive just brings it to the front, and no new dialog or worker is created.
                _currentDialog.Activate()
                Return
            End If

            ' 获取 Excel 应用实例，供后续后台操作使用
            Dim app = Globals.ThisAddIn.Application

            ' 创建非模态的 WinForms 对话框
            _currentDialog = New TranslateWinFormsDialog()
            ' 将 Excel 实例传给对话框，用于选区等操作
            _currentDialog.SetExcelApp(app)

            ' 订阅确认事件，当用户点击“确定”时触发
            AddHandler _currentDialog.OnConfirm, Sub(sender, options)
                                                     ' The lambda captures the Application obtained when
                                                     ' the dialog opened, so translation always runs
                                                     ' against that instance.
                                                     ExecuteTranslation(app, options)
                                                 End Sub

            ' 订阅窗体关闭事件，关闭时清空引用方便后续新建
            AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                      ' Clearing the shared field lets the next Execute
                                                      ' build a fresh dialog. It also means
                                                      ' ShowOwnedMessage finds no owner afterwards and
                                                      ' falls back to the top-most helper.
                                                      _currentDialog = Nothing
                                                  End Sub

            ' 以非模态方式显示对话框（不阻塞主线程）
            _currentDialog.Show()
        Catch ex As Exception
            ' Startup errors are reported through a message here instead of propagating out of the
            ' entry point.
            ShowOwnedMessage("翻译启动失败：" & ex.Message, "翻译", TranslateMessageKind.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 执行实际翻译逻辑（由窗体“确定”按钮触发）
    ''' </summary>
    ''' <param name="app">Excel 应用实例</param>
    ''' <param name="options">用户选择的翻译选项</param>
    Private Shared Sub ExecuteTranslation(app As Microsoft.Office.Interop.Excel.Application, options As TranslateOptions)
        Dim progressDialog As TranslateProgressDialog = Nothing
        Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing

        ' This first Try covers only preflight collection and undo setup, so any failure there is
        ' absorbed and translation still proceeds.
        Try
            ' 在进入后台线程前，先用主线程同步收集目标单元格。
            Dim undoTargetCells As List(Of Microsoft.Office.Interop.Excel.Range) = Nothing
            ' Target cells are collected on the calling thread before any worker exists.
            ' undoTargetCells is expected to be filled by this call, and a returned result is used
            ' only to decide whether to stop.
            Dim preflightResult = TranslateUseCase.TryCollectUndoTargetCells(app, options, undoTargetCells)
            ' Only a result that carries text halts the run; Nothing, or a result without a
            ' message, lets translation continue.
            If preflightResult IsNot Nothing AndAlso preflightResult.HasMessage Then
                ShowOwnedMessage(preflightResult.Message, preflightResult.Caption, preflightResult.MessageKind)
                Return
            End If

            ' With no target cells, undoContext stays Nothing, and the completion handler then
            ' neither discards nor completes an undo record.
            If undoTargetCells IsNot Nothing AndAlso undoTargetCells.Count > 0 Then
                ' The undo capture begins before the worker writes anything, so it is set up while
                ' the cells still hold their pre-translation content.
                undoContext = AddInUndoSupport.BeginRangeFeatureExecution("翻译", undoTargetCells,
                                                                          AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
            End If
        Catch
            ' If preflight throws, the message check is skipped too, and translation runs without
            ' undo support.
            undoContext = Nothing
        End Try

        ' The progress dialog is created on this thread and handed to the use case, which reports
        ' through it from the background thread.
        progressDialog = New TranslateProgressDialog()
        ' finalResult is shared by the completion lambda and the catch below. Once RunWorkerAsync
        ' is reached the method returns, so within a run only one of them assigns it.
        Dim finalResult As TranslateExecutionResult = Nothing

        Try
            ' 翻译在后台线程执行时，配置窗口先隐藏。
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                ' The dialog is hidden, not closed, so _currentDialog stays set. This blocks a
                ' second dialog from Execute and keeps the dialog available as a message owner
                ' until the completion handler closes it.
                _currentDialog.Hide()
            End If

            progressDialog.Show()
            ' A preparing status is reported before the worker starts, so the window shows text
            ' while setup continues.
            progressDialog.Report(0, 1, 1, 1, "准备翻译...")

            ' 使用 BackgroundWorker 将翻译任务放到后台线程
            Dim worker As New BackgroundWorker()
            SyncLock _activeWorkers
                ' Registering the worker before it starts guarantees the completion handler has an
                ' entry to remove.
                _activeWorkers.Add(worker)
            End SyncLock

            ' DoWork：在后台线程执行翻译。
            AddHandler worker.DoWork, Sub(sender, e)
                                          Dim doWorkResult As TranslateExecutionResult = Nothing
                                          ' The use case runs inside
                                          ' AddInExecutionGuard.RunWithoutUndo; doWorkResult is
                                          ' assigned in the inner lambda and read once the guard
                                          ' returns.
                                          AddInExecutionGuard.RunWithoutUndo("翻译",
                                              Sub()
                                                  doWorkResult = TranslateUseCase.Execute(app, options, progressDialog)
                                              End Sub)
                                          ' Whatever Execute returned, including Nothing, becomes
                                          ' e.Result. An exception thrown in DoWork arrives as
                                          ' e.Error in RunWorkerCompleted instead.
                                          e.Result = doWorkResult
                                      End Sub

            ' RunWorkerCompleted：任务完成后在 UI 线程执行，映射最终结果。
            AddHandler worker.RunWorkerCompleted, Sub(sender, e)
                                                      Try
                                                          If e.Error IsNot Nothing Then
                                                              ' A background exception is turned into an
                                                              ' Error-kind result, so it follows the same message
                                                              ' path as normal results.
                                                              finalResult = TranslateExecutionResult.Fail("翻译失败：" & e.Error.Message, "翻译")
                                                          Else
                                                              ' TryCast gives Nothing for a missing or foreign
                                                              ' result. In that case no message is shown, and the
                                                              ' undo record is completed rather than discarded.
                                                              finalResult = TryCast(e.Result, TranslateExecutionResult)
                                                          End If

                                                          ' 没有写入任何单元格时丢弃撤销记录，避免留下空的撤销步骤。
                                                          If Not undoContext Is Nothing AndAlso e.Error Is Nothing AndAlso finalResult IsNot Nothing AndAlso finalResult.TranslatedCount = 0 Then
                                                              ' The undo record is discarded only when there was
                                                              ' no error and zero cells were translated, for
                                                              ' example when all cells were skipped. An e.Error
                                                              ' run always goes to CompleteFeatureExecution.
                                                              AddInUndoSupport.DiscardFeatureExecution(undoContext)
                                                          ElseIf Not undoContext Is Nothing Then
                                                              Try
                                                                  AddInUndoSupport.CompleteFeatureExecution(undoContext)
                                                              Catch undoEx As Exception
                                                                  ' This warning appears before cleanup. The hidden
                                                                  ' configuration dialog is still alive, so it becomes
                                                                  ' the owner, and the final result message follows
                                                                  ' afterwards.
                                                                  ShowOwnedMessage("翻译已完成，但撤销记录创建失败：" & undoEx.Message, "翻译", TranslateMessageKind.Warning)
                                                              End Try
                                                          End If
                                                      Finally
                                                          ' Cleanup sits in Finally, so windows close and the
                                                          ' worker is released even if result mapping or undo
                                                          ' handling throws. Each close is guarded separately
                                                          ' so one failure does not block the next.
                                                          Try
                                                              If progressDialog IsNot Nothing AndAlso Not progressDialog.IsDisposed Then
                                                                  progressDialog.Close()
                                                              End If
                                                          Catch
                                                              ' ignore
                                                          End Try

                                                          ' 翻译完成后关闭配置窗口
                                                          Try
                                                              If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                                                                  ' Closing raises FormClosed, which sets
                                                                  ' _currentDialog to Nothing, so the final message
                                                                  ' below is shown through the top-most helper without
                                                                  ' an owner.
                                                                  _currentDialog.Close()
                                                              End If
                                                          Catch
                                                              ' ignore
                                                          End Try

                                                          SyncLock _activeWorkers
                                                              ' The worker is removed before the popup, so the
                                                              ' list no longer holds it while the user reads the
                                                              ' message.
                                                              _activeWorkers.Remove(worker)
                                                          End SyncLock

                                                          ' 最后才弹消息；此时进度对话框已关闭，消息不会盖住它。
                                                          If finalResult IsNot Nothing AndAlso finalResult.HasMessage Then
                                                              ' A result that is Nothing or has no text shows
                                                              ' nothing at all.
                                                              ShowOwnedMessage(finalResult.Message, finalResult.Caption, finalResult.MessageKind)
                                                          End If
                                                      End Try
                                                  End Sub

            ' RunWorkerAsync returns at once; all remaining work happens in the two handlers
            ' above.
            worker.RunWorkerAsync()
            ' Returning here skips the trailing message block, which only serves failures that
            ' occur before the worker starts.
            Return

        Catch ex As Exception
            ' A failure while hiding the dialog, showing progress or starting the worker becomes
            ' an Error result, shown below on this thread.
            finalResult = TranslateExecutionResult.Fail("翻译失败：" & ex.Message, "翻译")
        End Try

        If finalResult IsNot Nothing AndAlso finalResult.HasMessage Then
            ShowOwnedMessage(finalResult.Message, finalResult.Caption, finalResult.MessageKind)
        End If
    End Sub

    ''' <summary>
    ''' 显示一条由翻译模块发起的消息框。
    ''' 这是给“执行后才知道结果”的场景使用的，避免从后台线程直接弹窗。
    ''' </summary>
    Private Shared Sub ShowOwnedMessage(ByVal text As String, ByVal caption As String, ByVal kind As TranslateMessageKind)
        ' owner stays Nothing unless the configuration dialog is still alive. Lookups are guarded
        ' so that trouble reaching the dialog never prevents the message.
        Dim owner As Windows.Forms.IWin32Window = Nothing

        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                owner = _currentDialog
                Try
                    _currentDialog.Activate()
                Catch
                    ' ignore
                End Try
            End If
        Catch
            ' ignore
        End Try

        ' Any kind not matched below keeps MessageBoxIcon.None.
        Dim icon = Windows.Forms.MessageBoxIcon.None
        Select Case kind
            Case TranslateMessageKind.Information
                icon = Windows.Forms.MessageBoxIcon.Information
            Case TranslateMessageKind.Warning
                icon = Windows.Forms.MessageBoxIcon.Warning
            Case TranslateMessageKind.Error
                icon = Windows.Forms.MessageBoxIcon.Error
        End Select

        ' With an owner, the box is modal to the configuration dialog; without one, the top-most
        ' helper is used. In both paths a Nothing caption becomes "翻译".
        If owner IsNot Nothing Then
            Windows.Forms.MessageBox.Show(owner, text, If(caption, "翻译"), Windows.Forms.MessageBoxButtons.OK, icon)
        Else
            WinFormsDialogHelper.ShowTopMostMessage(text, If(caption, "翻译"), Windows.Forms.MessageBoxButtons.OK, icon)
        End If
    End Sub
End Class
End Namespace
