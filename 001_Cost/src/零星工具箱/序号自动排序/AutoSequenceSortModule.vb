' Opens the sequence-sort dialog as a single modeless instance and runs the sort when the user
' confirms. Execute either reactivates the live dialog or creates one, wires its confirm and close
' events, and shows it. On confirm, the handler reads the chosen columns from the dialog and tries
' to start an undo capture on the target range. It then runs the use case inside the execution
' guard, reports its message, and completes the undo record only after a successful run.
' ShowOwnedMessage parents messages to the dialog while it is alive.
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Namespace 零星工具箱.序号自动排序

    Public Class AutoSequenceSortModule

        ''' <summary>
        ''' Shared across calls so that a second Execute finds the open dialog; FormClosed clears
        ''' it.
        ''' </summary>
        Private Shared _currentDialog As AutoSequenceSortWinFormsDialog

        Public Shared Sub Execute()
            Try
                ' Only one dialog exists at a time: a live one is brought to the front instead of
                ' opening another.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
                _currentDialog = New AutoSequenceSortWinFormsDialog()
                _currentDialog.SetExcelApp(app)
                AddHandler _currentDialog.OnConfirm,
                    Sub(sender As Object, e As EventArgs)
                        ' Start row is fixed at 5 here; the dialog supplies only the three column
                        ' indices.
                        Dim options As New AutoSequenceSortOptions() With {
                            .SequenceColumnIndex = _currentDialog.SequenceColumnIndex,
                            .ProjectNameColumnIndex = _currentDialog.ProjectNameColumnIndex,
                            .ProjectFeatureColumnIndex = _currentDialog.ProjectFeatureColumnIndex,
                            .StartRowIndex = 5
                        }

                        Dim usageContext As AddInUndoSupport.UndoCaptureContext = Nothing
                        ' Undo capture is attempted only when TryCollectUndoTargetRange returns
                        ' Nothing and yields a range. Any exception leaves usageContext Nothing,
                        ' so the sort still runs but no undo record is made.
                        Try
                            Dim targetRange As Microsoft.Office.Interop.Excel.Range = Nothing
                            If AutoSequenceSortUseCase.TryCollectUndoTargetRange(app, options, targetRange) Is Nothing AndAlso
                               targetRange IsNot Nothing Then
                                ' The capture is begun before the use case runs, so it sees the
                                ' range before the sort touches it.
                                usageContext = AddInUndoSupport.BeginRangeFeatureExecution(
                                    "序号自动排序",
                                    targetRange,
                                    AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                            End If
                        Catch
                            usageContext = Nothing
                        End Try

                        Dim executionResult As AutoSequenceSortExecutionResult = Nothing
                        ' If the delegate never assigns executionResult, it stays Nothing, and
                        ' then no message or undo step follows.
                        AddInExecutionGuard.RunWithoutUndo(
                            "序号自动排序",
                            Sub()
                                executionResult = AutoSequenceSortUseCase.Execute(app, options)
                            End Sub)
                        If executionResult IsNot Nothing AndAlso
                           Not String.IsNullOrWhiteSpace(executionResult.Message) Then
                            ShowOwnedMessage(
                                executionResult.Message,
                                executionResult.Caption,
                                executionResult.MessageKind)
                        End If

                        ' Completion needs both a successful result and a started capture; a
                        ' failure here is only shown as a warning, because the sort has already
                        ' run.
                        If executionResult IsNot Nothing AndAlso executionResult.IsSuccess AndAlso usageContext IsNot Nothing Then
                            Try
                                AddInUndoSupport.CompleteFeatureExecution(usageContext)
                            Catch ex As Exception
                                ShowOwnedMessage(
                                    "序号自动排序已完成，但撤销记录创建失败：" & ex.Message,
                                    "提示",
                                    AutoSequenceSortMessageKind.Warning)
                            End Try
                        End If
                    End Sub

                AddHandler _currentDialog.FormClosed,
                    Sub(sender As Object, e As FormClosedEventArgs)
                        ' Clearing the field lets the next Execute build a fresh dialog instead of
                        ' touching a disposed one.
                        _currentDialog = Nothing
                    End Sub

                _currentDialog.Show()
            Catch ex As Exception
                ' This catches errors while creating or showing the dialog; the confirm handler
                ' runs later on its event, so its errors are not caught here.
                ShowOwnedMessage("序号自动排序失败：" & ex.Message, "错误", AutoSequenceSortMessageKind.Error)
            End Try
        End Sub

        Private Shared Sub ShowOwnedMessage(
            ByVal text As String,
            ByVal caption As String,
            ByVal kind As AutoSequenceSortMessageKind)
            ' The dialog is used as owner so the message box stays above it; activation failures
            ' are ignored so the message is still shown.
            Dim ownerWindow As IWin32Window = Nothing
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    ownerWindow = _currentDialog
                    Try
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
            End Try

            Dim icon As MessageBoxIcon = MessageBoxIcon.None
            ' Any kind without a case here gets no icon.
            Select Case kind
                Case AutoSequenceSortMessageKind.Information
                    icon = MessageBoxIcon.Information
                Case AutoSequenceSortMessageKind.Warning
                    icon = MessageBoxIcon.Warning
                Case AutoSequenceSortMessageKind.Error
                    icon = MessageBoxIcon.Error
            End Select

            If ownerWindow IsNot Nothing Then
                MessageBox.Show(ownerWindow, text, If(caption, "序号自动排序"), MessageBoxButtons.OK, icon)
                Return
            End If

            ' With no live dialog there is no owner, so the shared top-most helper is used with
            ' the same caption fallback.
            WinFormsDialogHelper.ShowTopMostMessage(
                text,
                If(caption, "序号自动排序"),
                MessageBoxButtons.OK,
                icon)
        End Sub

    End Class

End Namespace
