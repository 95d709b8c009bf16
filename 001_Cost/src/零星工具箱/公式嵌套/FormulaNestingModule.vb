' Opens a single modeless nesting dialog and, on each confirm, runs the nesting over the current
' Excel selection with optional undo support. The shared field holds the open dialog so a second
' Execute just activates it, and FormClosed clears it. On confirm the selection is read fresh, the
' affected range's values are captured for undo before the run, the work runs inside the execution
' guard, and the undo step is committed only when the result reports success.
Imports System.Windows.Forms

Namespace 零星工具箱.公式嵌套
Public Class FormulaNestingModule

    Private Shared _currentDialog As FormulaNestingWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' An existing, undisposed dialog is reused instead of opening a second one.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If
            Dim app = Globals.ThisAddIn.Application
            _currentDialog = New FormulaNestingWinFormsDialog()
            _currentDialog.SetExcelApp(app)
            AddHandler _currentDialog.OnConfirm, Sub(sender, e)
                                                    ' The selection is read at confirm time, not when
                                                    ' the dialog opened, so the user can change it while
                                                    ' the dialog stays open.
                                                    Dim selectionInfo = FormulaNestingUseCase.ReadSelection(app)
                                                    Dim options As New FormulaNestingOptions() With {
                                                        .TemplateText = _currentDialog.TemplateText,
                                                        .Operation = _currentDialog.Operation,
                                                        .TargetSelectionAddress = selectionInfo.SelectionAddress,
                                                        .TargetWorkbookName = selectionInfo.WorkbookName,
                                                        .TargetWorkbookFullName = selectionInfo.WorkbookFullName,
                                                        .TargetWorksheetName = selectionInfo.WorksheetName
                                                    }

                                                    ' The old formulas are captured before the run; the undo
                                                    ' step is recorded only after a successful run.
                                                    Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                                                    Try
                                                        Dim targetRange As Microsoft.Office.Interop.Excel.Range = Nothing
                                                        ' Capture is attempted only when the collection call
                                                        ' returns Nothing and supplies a range; any
                                                        ' exception here just leaves the run without undo
                                                        ' rather than stopping it.
                                                        If FormulaNestingUseCase.TryCollectUndoTargetRange(app, options, targetRange) Is Nothing AndAlso targetRange IsNot Nothing Then
                                                            undoContext = AddInUndoSupport.BeginRangeFeatureExecution("公式嵌套", targetRange, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
                                                        End If
                                                    Catch
                                                        undoContext = Nothing
                                                    End Try

                                                    Dim exeResult As FormulaNestingExecutionResult = Nothing
                                                    AddInExecutionGuard.Run("公式嵌套",
                                                    Sub()
                                                        ' The result is assigned inside the guarded lambda;
                                                        ' if this lambda does not complete, exeResult stays
                                                        ' Nothing and no undo step is committed.
                                                        exeResult = FormulaNestingUseCase.Execute(app, options)
                                                        ShowResult(exeResult, _currentDialog)
                                                    End Sub)
                                                    If exeResult IsNot Nothing AndAlso exeResult.IsSuccess AndAlso undoContext IsNot Nothing Then
                                                        AddInUndoSupport.CompleteFeatureExecution(undoContext)
                                                    End If
                                                End Sub
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                                    ' Clearing the field lets the next Execute build a
                                                    ' fresh dialog.
                                                    _currentDialog = Nothing
                                                End Sub
            _currentDialog.Show()
        Catch ex As Exception
            MessageBox.Show("公式嵌套失败：" & ex.Message, "错误",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Results without a non-blank message show nothing; Warning and Error kinds pick their icons
    ''' and anything else shows as information. If showing with the dialog as owner throws, the box
    ''' is shown again without an owner.
    ''' </summary>
    Private Shared Sub ShowResult(result As FormulaNestingExecutionResult, owner As IWin32Window)
        If result Is Nothing OrElse Not result.HasMessage Then
            Return
        End If

        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        If result.MessageKind = FormulaNestingMessageKind.Warning Then
            icon = MessageBoxIcon.Warning
        ElseIf result.MessageKind = FormulaNestingMessageKind.Error Then
            icon = MessageBoxIcon.Error
        End If

        Try
            MessageBox.Show(owner, result.Message, result.Caption, MessageBoxButtons.OK, icon)
        Catch
            MessageBox.Show(result.Message, result.Caption, MessageBoxButtons.OK, icon)
        End Try
    End Sub

End Class
End Namespace
