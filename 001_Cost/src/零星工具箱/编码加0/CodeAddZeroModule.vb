' Opens a single non-modal dialog for the code-add-zero feature and runs the feature each time the
' dialog confirms. The shared _currentDialog field is the only state: Execute reuses it while it
' is alive, and its FormClosed handler clears it so the next call builds a new one. On confirm, a
' values-only undo snapshot is begun first, the use case then runs inside
' AddInExecutionGuard.RunWithoutUndo, and the snapshot is completed only after a successful run.
' ShowOwnedMessage parents message boxes to the live dialog when there is one.
Imports Microsoft.Office.Interop.Excel
Imports Cost.WPF_UI.工具类

Namespace 零星工具箱.编码加0

    ''' <summary>
    ''' 编码+0 功能入口
    ''' </summary>
    Public Class CodeAddZeroModule
        Private Shared _currentDialog As CodeAddZeroWinFormsDialog

        Public Shared Sub Execute()
            Try
                ' Repeated invocations bring the existing window forward instead of opening a
                ' second dialog.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
                _currentDialog = New CodeAddZeroWinFormsDialog()
                _currentDialog.SetExcelApp(app)
                ' The handler captures the Application obtained when the dialog was created and
                ' reuses it for every confirm.
                AddHandler _currentDialog.OnConfirm, New EventHandler(Sub(sender As Object, e As EventArgs)
                                                                         Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                                                                         Try
                                                                             Dim targetRange As Range = Nothing
                                                                             ' Undo capture starts only when
                                                                             ' TryCollectUndoTargetRange returns Nothing and
                                                                             ' supplies a range; any exception leaves undoContext
                                                                             ' Nothing, so the feature still runs, just without
                                                                             ' an undo record.
                                                                             If CodeAddZeroUseCase.TryCollectUndoTargetRange(app, targetRange) Is Nothing AndAlso targetRange IsNot Nothing Then
                                                                                 undoContext = AddInUndoSupport.BeginRangeFeatureExecution("编码加0", targetRange, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                                                                             End If
                                                                         Catch
                                                                             undoContext = Nothing
                                                                         End Try

                                                                         Dim preparedResult As CodeAddZeroExecutionResult = Nothing
                                                                         AddInExecutionGuard.RunWithoutUndo("编码加0", Sub()
                                                                                                                        preparedResult = CodeAddZeroUseCase.Execute(app)
                                                                                                                        ' Failed results are reported here, inside the
                                                                                                                        ' guarded call; a successful run shows no message
                                                                                                                        ' from this handler.
                                                                                                                        If preparedResult IsNot Nothing AndAlso Not preparedResult.IsSuccess Then
                                                                                                                            ShowOwnedMessage(preparedResult.Message, preparedResult.Caption, preparedResult.MessageKind)
                                                                                                                        End If
                                                                                                                    End Sub)

                                                                         ' Completing the undo record is skipped when the run
                                                                         ' failed, returned no result, or no snapshot was
                                                                         ' started.
                                                                         If preparedResult IsNot Nothing AndAlso preparedResult.IsSuccess AndAlso undoContext IsNot Nothing Then
                                                                             Try
                                                                                 AddInUndoSupport.CompleteFeatureExecution(undoContext)
                                                                             Catch ex As Exception
                                                                                 ' The run itself succeeded, so only a warning is
                                                                                 ' shown.
                                                                                 ShowOwnedMessage("编码加0已完成，但撤销记录创建失败：" & ex.Message, "提示", CodeAddZeroMessageKind.Warning)
                                                                             End Try
                                                                         End If
                                                                     End Sub)

                AddHandler _currentDialog.FormClosed,
                    Sub(sender, e)
                        ' Clearing the field lets the next Execute call create a fresh dialog
                        ' instead of touching a disposed one.
                        _currentDialog = Nothing
                    End Sub

                _currentDialog.Show()  ' 非模态
            Catch ex As Exception
                ' Errors while building or showing the dialog end here.
                ShowOwnedMessage("编码+0失败：" & ex.Message, "错误", CodeAddZeroMessageKind.[Error])
            End Try
        End Sub

        Private Shared Sub ShowOwnedMessage(text As String, caption As String, kind As CodeAddZeroMessageKind)
            Dim owner As IWin32Window = Nothing
            Try
                ' Checking or activating the dialog may fail; such errors are swallowed so the
                ' message is still shown, parented when the dialog reference was obtained and
                ' top-most otherwise.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    owner = _currentDialog
                    Try
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
            End Try

            Dim icon As MessageBoxIcon = MessageBoxIcon.None
            ' Any kind not listed keeps MessageBoxIcon.None.
            Select Case kind
                Case CodeAddZeroMessageKind.Information
                    icon = MessageBoxIcon.Asterisk
                Case CodeAddZeroMessageKind.Warning
                    icon = MessageBoxIcon.Exclamation
                Case CodeAddZeroMessageKind.[Error]
                    icon = MessageBoxIcon.Error
            End Select

            If owner IsNot Nothing Then
                MessageBox.Show(owner, text, caption, MessageBoxButtons.OK, icon)
            Else
                WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
            End If
        End Sub
    End Class
End Namespace
