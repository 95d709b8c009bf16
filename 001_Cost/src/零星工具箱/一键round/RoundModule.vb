' Opens the one-click Round dialog as a single modeless instance tied to the running Excel
' application and turns its two buttons into worksheet changes. Each button handler follows the
' same order. It asks the use case which cells will change and starts a values-only undo capture
' for them. It then runs the operation inside the add-in's no-undo guard and finishes the undo
' record only when the operation succeeded. The shared _currentDialog field serves both as the
' single-instance check and as the owner window for message boxes, and it is cleared when the form
' closes.
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports Cost.Core.DialogHost
Imports Cost.Core.Excel
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.一键round
    Public Class RoundModule
        ''' <summary>
        ''' Holds the live dialog between Execute calls; Nothing or a disposed form means a new one
        ''' must be built.
        ''' </summary>
        Private Shared _currentDialog As RoundWinFormsDialog

        ''' <summary>
        ''' 入口只负责把当前 Excel 正确接到 WinForms 对话框上，然后把业务执行委托回案例层。
        ''' Ribbon 不再感知执行前校验，它只表达“点击了确定”，具体是否允许执行由 ViewModel/ Form 完成。
        ''' </summary>
        Public Shared Sub Execute()
            Try
                ' A second ribbon click while the dialog is open only brings it to the front
                ' instead of opening a duplicate.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                ' Captured once here and reused by both handlers for the whole lifetime of the
                ' dialog.
                Dim app As Excel.Application = Globals.ThisAddIn.Application
                _currentDialog = New RoundWinFormsDialog()
                _currentDialog.SetExcelApp(app)

                ' Options are read from the dialog at click time, so each confirm runs with
                ' whatever the form last holds.
                AddHandler _currentDialog.OnConfirm, Sub(sender, e)
                                                         Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                                                         Try
                                                             Dim undoTargets As List(Of Excel.Range) = Nothing
                                                             ' Capture starts only when the collector returns
                                                             ' Nothing and at least one cell was found. Any other
                                                             ' outcome, or an exception, leaves undoContext
                                                             ' Nothing, and the Round still runs without an undo
                                                             ' record.
                                                             If RoundUseCase.TryCollectUndoTargetCells(app, _currentDialog.Options, undoTargets) Is Nothing AndAlso undoTargets IsNot Nothing AndAlso undoTargets.Count > 0 Then
                                                                 undoContext = AddInUndoSupport.BeginRangeFeatureExecution("一键 Round",
                                                                                                                           undoTargets,
                                                                                                                           AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                                                             End If
                                                         Catch
                                                             undoContext = Nothing
                                                         End Try
                                                         Dim result As RoundExecutionResult = Nothing
                                                         ' A failure that carries text is reported from
                                                         ' inside the guarded block; a success shows nothing
                                                         ' here.
                                                         AddInExecutionGuard.RunWithoutUndo("一键 Round",
                                                                                            Sub()
                                                                                                result = RoundUseCase.Execute(app, _currentDialog.Options)
                                                                                                If result IsNot Nothing AndAlso Not result.IsSuccess AndAlso result.HasMessage Then
                                                                                                    ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                                                                                                End If
                                                                                            End Sub)
                                                         ' The undo record is completed only after a
                                                         ' successful run with a started capture. An error
                                                         ' while completing does not roll back the Round; it
                                                         ' only adds a warning that no undo record was made.
                                                         If result IsNot Nothing AndAlso result.IsSuccess AndAlso undoContext IsNot Nothing Then
                                                             Try
                                                                 AddInUndoSupport.CompleteFeatureExecution(undoContext)
                                                             Catch ex As Exception
                                                                 ShowOwnedMessage("Round 已完成，但撤销记录创建失败：" & ex.Message, "提示", RoundExecutionMessageKind.Warning)
                                                             End Try
                                                         End If
                                                     End Sub

                ' Follows the same sequence as confirm, but the undo targets come from the cancel
                ' collector and the operation takes only the application, with no options.
                AddHandler _currentDialog.OnCancelRound, Sub(sender, e)
                                                             Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                                                             Try
                                                                 Dim undoTargets As List(Of Excel.Range) = Nothing
                                                                 If RoundUseCase.TryCollectCancelRoundUndoTargetCells(app, undoTargets) Is Nothing AndAlso undoTargets IsNot Nothing AndAlso undoTargets.Count > 0 Then
                                                                     undoContext = AddInUndoSupport.BeginRangeFeatureExecution("取消 Round",
                                                                                                                               undoTargets,
                                                                                                                               AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                                                                 End If
                                                             Catch
                                                                 undoContext = Nothing
                                                             End Try
                                                             Dim result As RoundExecutionResult = Nothing
                                                             AddInExecutionGuard.RunWithoutUndo("取消 Round",
                                                                                                Sub()
                                                                                                    result = RoundUseCase.ExecuteCancelRound(app)
                                                                                                    If result IsNot Nothing AndAlso Not result.IsSuccess AndAlso result.HasMessage Then
                                                                                                        ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                                                                                                    End If
                                                                                                End Sub)
                                                             If result IsNot Nothing AndAlso result.IsSuccess AndAlso undoContext IsNot Nothing Then
                                                                 Try
                                                                     AddInUndoSupport.CompleteFeatureExecution(undoContext)
                                                                 Catch ex As Exception
                                                                     ShowOwnedMessage("取消 Round 已完成，但撤销记录创建失败：" & ex.Message, "提示", RoundExecutionMessageKind.Warning)
                                                                 End Try
                                                             End If
                                                         End Sub

                ' Clearing the field here is what lets the next Execute build a fresh dialog
                ' instead of activating a closed one.
                AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                          _currentDialog = Nothing
                                                      End Sub

                ' Show rather than ShowDialog keeps the dialog modeless, so Excel stays usable
                ' while it is open.
                _currentDialog.Show()
            Catch ex As Exception
                ' Any exception while building or wiring the dialog ends here. If _currentDialog
                ' was already assigned and is still alive, it becomes the owner of this error box.
                ShowOwnedMessage("一键 Round 失败：" & ex.Message, "错误", RoundExecutionMessageKind.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Shows the box owned by the dialog when one is alive, so the box stays above it. If
        ''' reading the owner or showing with it throws, the box is shown without an owner instead.
        ''' </summary>
        Private Shared Sub ShowOwnedMessage(text As String, caption As String, kind As RoundExecutionMessageKind)
            Dim owner As IWin32Window = Nothing
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    owner = _currentDialog
                    Try
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
            End Try

            ' A blank caption falls back to the feature name; for example, a failure built with an
            ' empty caption is titled 一键 Round.
            Dim finalCaption As String = If(String.IsNullOrWhiteSpace(caption), "一键 Round", caption)
            Dim icon As MessageBoxIcon = ConvertMessageKindToIcon(kind)
            If owner IsNot Nothing Then
                Try
                    MessageBox.Show(owner, text, finalCaption, MessageBoxButtons.OK, icon)
                Catch
                    MessageBox.Show(text, finalCaption, MessageBoxButtons.OK, icon)
                End Try
            Else
                MessageBox.Show(text, finalCaption, MessageBoxButtons.OK, icon)
            End If
        End Sub

        ''' <summary>
        ''' None, and any value not listed, map to a box without an icon.
        ''' </summary>
        Private Shared Function ConvertMessageKindToIcon(kind As RoundExecutionMessageKind) As MessageBoxIcon
            Select Case kind
                Case RoundExecutionMessageKind.Information
                    Return MessageBoxIcon.Information
                Case RoundExecutionMessageKind.Warning
                    Return MessageBoxIcon.Warning
                Case RoundExecutionMessageKind.Error
                    Return MessageBoxIcon.Error
                Case Else
                    Return MessageBoxIcon.None
            End Select
        End Function
    End Class
End Namespace
