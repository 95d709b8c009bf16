' Opens the unify-format dialog as a single modeless window and runs the formatting each time the
' user confirms. On confirm, the cells about to change are collected first so an undo snapshot can
' be started. The use case then runs through the execution guard, any message it returns is shown,
' and the undo record is completed only after a successful run. A single shared dialog reference
' links these steps: Execute reuses the dialog, FormClosed clears it, and messages use it as their
' owner window.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.统一格式

    Public Class UnifyFormatModule

        ''' <summary>
        ''' At most one dialog is tracked. It is cleared on FormClosed and also read by
        ''' ShowOwnedMessage to parent its message boxes.
        ''' </summary>
        Private Shared _currentDialog As UnifyFormatWinFormsDialog '跟踪当前打开的对话框

        Public Shared Sub Execute()
            Try
                ' If the dialog is still open, it is brought forward instead of opening a second
                ' one.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If
                Dim app = Globals.ThisAddIn.Application
                _currentDialog = New UnifyFormatWinFormsDialog()
                _currentDialog.SetExcelApp(app)
                AddHandler _currentDialog.OnConfirm,
                Sub(sender As Object, options As UnifyFormatOptions)
                    ' The undo context stays Nothing in three cases: target collection returns a
                    ' non-Nothing value, it yields no cells, or it throws. In each case the change
                    ' still runs, just without an undo record.
                    Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                    Try
                        Dim targetCells As List(Of Range) = Nothing
                        ' A Nothing return from TryCollectUndoTargetCells is treated as success;
                        ' any other return skips undo capture.
                        If UnifyFormatUseCase.TryCollectUndoTargetCells(app, options, targetCells) Is Nothing AndAlso
                           targetCells IsNot Nothing AndAlso targetCells.Count > 0 Then
                            undoContext = AddInUndoSupport.BeginRangeFeatureExecution("统一格式",
                                                                                       CType(targetCells, IEnumerable(Of Range)),
                                                                                       AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
                        End If
                    Catch
                        undoContext = Nothing
                    End Try

                    Dim result As UnifyFormatExecutionResult = Nothing
                    ' Result is assigned inside the lambda, so it stays Nothing unless that lambda
                    ' finishes; the checks below allow for that.
                    AddInExecutionGuard.RunWithoutUndo("统一格式",
                                                       Sub()
                                                           result = UnifyFormatUseCase.Execute(app, options)
                                                       End Sub)
                    If result IsNot Nothing AndAlso result.HasMessage Then
                        ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                    End If

                    ' The undo record is finished only for a successful run with a started
                    ' capture. A failure here is shown as a warning, because the formatting has
                    ' already been applied.
                    If result IsNot Nothing AndAlso result.IsSuccess AndAlso undoContext IsNot Nothing Then
                        Try
                            AddInUndoSupport.CompleteFeatureExecution(undoContext)
                        Catch ex As Exception
                            ShowOwnedMessage("统一格式已完成，但撤销记录创建失败：" & ex.Message, "提示", UnifyFormatMessageKind.Warning)
                        End Try
                    End If
                End Sub

                '关闭时清理引用
                AddHandler _currentDialog.FormClosed,
                Sub(sender, e)
                    ' Clearing the reference lets the next Execute create a fresh dialog instead
                    ' of activating a disposed one.
                    _currentDialog = Nothing
                End Sub

                ' Show is modeless, so Execute returns at once and OnConfirm can fire several
                ' times while the dialog stays open.
                _currentDialog.Show()

            Catch ex As Exception
                ' This only catches failures while the dialog is being set up; errors raised later
                ' by the confirm handler are not caught here.
                ShowOwnedMessage("统一格式失败：" & ex.Message, "错误", UnifyFormatMessageKind.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Applies the format to a given range without the dialog or undo capture, and returns the
        ''' processed count. If the use case returns Nothing, the count is 0.
        ''' </summary>
        Public Shared Function ApplyUnifyFormatToRange(targetRange As Range, options As UnifyFormatOptions) As Integer
            Dim result = UnifyFormatUseCase.ApplyToRange(targetRange, options)
            Return If(result, New UnifyFormatExecutionResult()).ProcessedCount
        End Function

        Private Shared Sub ShowOwnedMessage(text As String, caption As String, kind As UnifyFormatMessageKind)
            Dim owner As System.Windows.Forms.IWin32Window = Nothing

            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    owner = _currentDialog
                    Try
                        ' Activating the dialog brings the message to the front over it; failures
                        ' are ignored and the dialog is still used as owner.
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
                '获取owner失败时，继续回退
            End Try

            Dim icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None
            ' None, or any kind not listed, leaves the box without an icon.
            Select Case kind
                Case UnifyFormatMessageKind.Information
                    icon = System.Windows.Forms.MessageBoxIcon.Information
                Case UnifyFormatMessageKind.Warning
                    icon = System.Windows.Forms.MessageBoxIcon.Warning
                Case UnifyFormatMessageKind.Error
                    icon = System.Windows.Forms.MessageBoxIcon.Error
            End Select

            ' With no open dialog, the helper's top-most message box is used so the message is not
            ' hidden behind Excel.
            If owner IsNot Nothing Then
                System.Windows.Forms.MessageBox.Show(owner, text, If(caption, "统一格式"), System.Windows.Forms.MessageBoxButtons.OK, icon)
            Else
                WinFormsDialogHelper.ShowTopMostMessage(text, If(caption, "统一格式"), System.Windows.Forms.MessageBoxButtons.OK, icon)
            End If
        End Sub

    End Class

End Namespace
