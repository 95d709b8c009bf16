' Opens a single modeless auto column width dialog for Excel and, when the user confirms, runs the
' operation with undo turned off, a progress window, and a one-time prompt about shrinking fonts.
' Results are reported in a message box owned by the dialog while it is visible. A separate
' worksheet entry point resolves a target range without any dialog and hands it to the use case.
' The shared _currentDialog field links these paths: Execute sets it, its FormClosed handler
' clears it, and the progress window and messages use it as their owner.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Excel

Namespace 零星工具箱.美化表格
Public Class BeautifyColumnWidthModule

    ''' <summary>
    ''' The one open configuration dialog, or Nothing. Execute reuses it instead of opening a second
    ''' one, and FormClosed resets it.
    ''' </summary>
    Private Shared _currentDialog As BeautifyColumnWidthWinFormsDialog

    ''' <summary>
    ''' Shows the message over the dialog when it exists, is not disposed and is visible. Otherwise,
    ''' or if showing with an owner throws, it falls back to the top-most helper. Errors while
    ''' checking the dialog leave owner as Nothing, so the fallback still runs.
    ''' </summary>
    Private Shared Sub ShowOwnedMessage(text As String, caption As String, icon As MessageBoxIcon)
        Dim owner As IWin32Window = Nothing

        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed AndAlso _currentDialog.Visible Then
                owner = _currentDialog

                Try
                    _currentDialog.Activate()
                Catch
                End Try
            End If
        Catch
        End Try

        If owner IsNot Nothing Then
            Try
                MessageBox.Show(owner, text, caption, MessageBoxButtons.OK, icon)
                ' Leaving here keeps the fallback below from showing the same text a second time.
                Exit Sub
            Catch
            End Try
        End If

        WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
    End Sub

    Public Shared Sub Execute()
        Try
            ' 窗口复用：若已打开则激活，不重复弹出
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            ' The confirm handler closes over this same app reference, so every confirm from this
            ' dialog acts on it.
            Dim app As Excel.Application = Globals.ThisAddIn.Application

            _currentDialog = New BeautifyColumnWidthWinFormsDialog()
            _currentDialog.SetExcelApp(app)

            ' Options are read from the sender at confirm time, so each confirm uses the dialog's
            ' current settings. The undo history is invalidated before the work runs inside
            ' RunWithoutUndo.
            AddHandler _currentDialog.OnConfirm, Sub(sender, e)
                                                      Dim dlg As BeautifyColumnWidthWinFormsDialog = TryCast(sender, BeautifyColumnWidthWinFormsDialog)
                                                      If dlg IsNot Nothing Then
                                                          Dim options = dlg.Options
                                                          AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation(
                                                              "自动列宽",
                                                              "自动列宽 为避免撤销卡顿，已关闭插件撤销。")
                                                          AddInExecutionGuard.RunWithoutUndo(
                                                              "自动列宽",
                                                              Sub()
                                                                  ApplyBeautifyColumnWidth(app, options)
                                                              End Sub)
                                                      End If
                                                  End Sub

            ' Clearing the field lets the next Execute create a fresh dialog rather than try to
            ' activate a closed one.
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                                       _currentDialog = Nothing
                                                   End Sub
            _currentDialog.Show()

        Catch ex As Exception
            ' Failures while building or showing the dialog end here. The dialog has not been
            ' shown yet, so the message usually takes the top-most fallback.
            ShowOwnedMessage("打开自动列宽窗口失败：" & ex.Message, "错误", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reports problems as messages in the returned result instead of throwing. Missing app,
    ''' missing sheet or no resolvable range each return early with one message. The progress
    ''' callback is passed through unchanged.
    ''' </summary>
    Public Shared Function ExecuteForWorksheet(app As Excel.Application, ws As Excel.Worksheet, targetRangeAddress As String, Optional orientationMode As BeautifyColumnWidthOrientationMode = BeautifyColumnWidthOrientationMode.Portrait, Optional marginMode As BeautifyColumnWidthMarginMode = BeautifyColumnWidthMarginMode.Normal, Optional progress As Action(Of String, Integer) = Nothing) As BeautifyColumnWidthResult
        Dim result As New BeautifyColumnWidthResult()

        If app Is Nothing Then
            result.Messages.Add("未能连接到 Excel。")
            Return result
        End If

        If ws Is Nothing Then
            result.Messages.Add("未能获取当前工作表。")
            Return result
        End If

        Dim targetRange As Excel.Range = Nothing
        ' A blank address skips straight to the data-range fallback. A malformed one throws from
        ' ws.Range, which is swallowed so the fallback still applies.
        Try
            If Not String.IsNullOrWhiteSpace(targetRangeAddress) Then
                targetRange = ws.Range(targetRangeAddress)
            End If
        Catch
        End Try

        If targetRange Is Nothing Then
            Try
                Dim fallbackRange As Excel.Range = Nothing
                If BeautifyColumnWidthExcelHelper.TryGetWorksheetDataRange(ws, fallbackRange) Then
                    targetRange = fallbackRange
                End If
            Catch
            End Try
        End If

        If targetRange Is Nothing Then
            result.Messages.Add("未识别到要处理的表格区域。")
            Return result
        End If

        ' Settings start from the worksheet's own options. Only orientation and margin are
        ' overridden by the caller's arguments.
        Dim options = BeautifyColumnWidthUseCase.CreateOptionsFromWorksheet(ws)
        options.OrientationMode = orientationMode
        options.MarginMode = marginMode

        Return BeautifyColumnWidthUseCase.ExecuteForRange(app, targetRange, options, "由标准打印调用自动列宽。", progress)
    End Function

    ''' <summary>
    ''' Runs the column width pass with a progress window, then shows one summary message after that
    ''' window is closed.
    ''' </summary>
    Private Shared Sub ApplyBeautifyColumnWidth(app As Excel.Application, options As BeautifyColumnWidthOptions)
        Dim progressDialog As BeautifyColumnWidthProgressDialog = Nothing
        Dim resultMessage As String = ""
        Dim resultTitle As String = ""
        Dim resultIcon As MessageBoxIcon = MessageBoxIcon.Information
        ' Captured by the prompt lambda so the question is asked at most once per run. Every later
        ' call returns False without showing anything.
        Dim promptShown As Boolean = False

        Try
            If options IsNot Nothing Then
                ' The callback is installed only when options is not Nothing. It reads
                ' progressDialog when it is called, not when it is created, so it sees the window
                ' assigned further down.
                options.FontSizeReductionPrompt =
                    Function(context As BeautifyColumnWidthFontReductionPromptContext) As Boolean
                        If promptShown Then
                            Return False
                        End If
                        promptShown = True

                        ' 处理弹窗现在是同步阻塞模式，避免遮罩条和主流程并行跑导致的撤销栈卡顿。
                        If progressDialog IsNot Nothing Then
                            Try
                                progressDialog.UpdateStatus("等待确认是否缩小字号...", 94)
                            Catch
                            End Try
                            Try
                                progressDialog.Activate()
                            Catch
                            End Try
                        End If

                        ' With a Nothing context the text falls back to blanks, 0 for the widths
                        ' and the current size, and 8 for the minimum readable size.
                        Dim promptText As String =
                            "当前列宽已压缩到可读下限附近，但仍无法完整落入当前 A4 页面。" & Environment.NewLine & Environment.NewLine &
                            "处理范围：" & If(context Is Nothing, "", context.TargetAddress) & Environment.NewLine &
                            "页面设置：" & If(context Is Nothing, "", context.OrientationText) & "，页边距：" & If(context Is Nothing, "", context.MarginText) & Environment.NewLine &
                            "页面可打印宽度：" & If(context Is Nothing, 0R, context.PrintableWidthPoints).ToString("0.0") & " 磅" & Environment.NewLine &
                            "当前区域宽度：" & If(context Is Nothing, 0R, context.FinalRangeWidthPoints).ToString("0.0") & " 磅" & Environment.NewLine &
                            "当前最小字号约：" & If(context Is Nothing, 0R, context.CurrentMinimumFontSize).ToString("0.#") & "，最低保留 " & If(context Is Nothing, 8R, context.MinimumReadableFontSize).ToString("0.#") & "。" & Environment.NewLine & Environment.NewLine &
                            "是否允许系统逐次缩小 1 磅字号，并再次执行自动列宽，直到可放入页面或达到最低字号？"
                        ' Starts as No. A failed MessageBox also yields No, and Button2 (No) is
                        ' the default choice, so no font reduction happens unless the user
                        ' explicitly answers Yes.
                        Dim promptResult As DialogResult = DialogResult.No

                        Try
                            If progressDialog IsNot Nothing Then
                                promptResult = MessageBox.Show(progressDialog, promptText, "自动列宽", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                            Else
                                promptResult = MessageBox.Show(promptText, "自动列宽", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                            End If
                        Catch
                            promptResult = DialogResult.No
                        Finally
                            ' Runs whether the prompt was answered or threw, so the status never
                            ' stays on the waiting text.
                            If progressDialog IsNot Nothing Then
                                Try
                                    progressDialog.UpdateStatus("正在继续自动列宽...", 94)
                                Catch
                                End Try
                            End If
                        End Try

                        Return promptResult = DialogResult.Yes
                    End Function
            End If

            progressDialog = New BeautifyColumnWidthProgressDialog()
            ' Owning the progress window by the configuration dialog keeps it above that dialog.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                progressDialog.Owner = _currentDialog
            End If
            progressDialog.Show()
            progressDialog.UpdateStatus("正在准备自动列宽...", 0)
            ' 统一通过回调刷新弹窗和状态栏，避免 UI 线程与 Excel 执行线程相互等待。
            Dim result As BeautifyColumnWidthResult = BeautifyColumnWidthUseCase.Execute(
                app,
                options,
                Sub(statusText As String, percent As Integer)
                    ' Dialog.Update() 可能重新分发消息循环，导致 WinForms 弹窗显示在 Excel 操作前
                    ' 改为仅更新进度窗口标签（不触发排队消息），并更新 Excel 状态栏作为反馈
                    If progressDialog IsNot Nothing Then
                        Try
                            progressDialog.UpdateStatus(statusText, percent)
                        Catch
                        End Try
                    End If

                    ' The Excel status bar is updated as well as the window. Each setter is
                    ' guarded separately, so one failing does not block the others.
                    Try
                        app.StatusBar = "自动列宽：" & statusText
                    Catch
                    End Try

                    Try
                        ' Called on every progress report, not only at the end.
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try
                End Sub)

            If progressDialog IsNot Nothing Then
                Try
                    progressDialog.UpdateStatus("正在整理结果...", 100)
                Catch
                End Try
            End If

            Dim messageLines As New List(Of String)

            If result IsNot Nothing AndAlso result.Messages IsNot Nothing Then
                messageLines.AddRange(result.Messages)
            End If

            ' An empty or missing message list still yields one generic completion line.
            If messageLines.Count = 0 Then
                messageLines.Add("自动列宽已结束。")
            End If

            resultMessage = String.Join(vbCrLf, messageLines)
            ' A Nothing result counts as not successful and gets the "提示" title with a warning
            ' icon.
            resultTitle = If(result IsNot Nothing AndAlso result.IsSuccess, "自动列宽", "提示")
            resultIcon = If(result IsNot Nothing AndAlso result.IsSuccess, MessageBoxIcon.Information, MessageBoxIcon.Warning)
        Catch ex As Exception
            resultMessage = "自动列宽失败：" & ex.Message
            resultTitle = "错误"
            resultIcon = MessageBoxIcon.Error
        Finally
            ' The progress window is closed and disposed even when the run throws, before any
            ' summary appears. Errors from Close or Dispose are ignored.
            If progressDialog IsNot Nothing Then
                Try : progressDialog.Close() : Catch : End Try
                Try : progressDialog.Dispose() : Catch : End Try
            End If
        End Try

        ' Shown only after the Finally block, so the summary never sits behind the progress
        ' window. An empty message is skipped.
        If Not String.IsNullOrWhiteSpace(resultMessage) Then
            ShowOwnedMessage(resultMessage, resultTitle, resultIcon)
        End If
    End Sub

End Class
End Namespace
