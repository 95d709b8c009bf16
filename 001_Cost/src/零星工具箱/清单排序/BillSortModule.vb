' Opens a single modeless sort dialog and runs the sort each time the user confirms in it. Execute
' reuses the shared _currentDialog while it is alive; otherwise it builds a new one, wires its
' OnConfirm and FormClosed handlers and shows it. On confirm, the handler first tries to snapshot
' the target cells for undo. It then runs BillSortUseCase.Execute through
' AddInExecutionGuard.RunWithoutUndo and shows any result message. The undo record is committed
' only after a successful run. ShowOwnedMessage parents message boxes to the dialog when it is
' still open.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.清单排序

Public Class BillSortModule

    ' 模块级变量，保存当前对话框实例，用于复用窗口
    Private Shared _currentDialog As BillSortWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' A second call only brings the open dialog forward, so there are never two dialogs or
            ' duplicate handlers.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app As Excel.Application = Globals.ThisAddIn.Application

            _currentDialog = New BillSortWinFormsDialog()
            _currentDialog.SetExcelApp(app)

            AddHandler _currentDialog.OnConfirm, _
            Sub(sender, e)
                ' Stays Nothing when no snapshot could be taken, and then no undo record is
                ' committed.
                Dim undoContext As AddInUndoSupport.UndoCaptureContext = Nothing
                Try
                    Dim targetCells As List(Of Excel.Range) = Nothing
                    Dim targetCellsError = BillSortUseCase.TryCollectUndoTargetCells(app, targetCells)
                    ' A snapshot is started only when collection reported no error and found at
                    ' least one cell.
                    If targetCellsError Is Nothing AndAlso targetCells IsNot Nothing AndAlso targetCells.Count > 0 Then
                        undoContext = AddInUndoSupport.BeginRangeFeatureExecution("清单排序", targetCells, AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
                    End If
                Catch
                    undoContext = Nothing
                End Try

                Dim result As BillSortExecutionResult = Nothing
                ' The result is checked for Nothing below, since the lambda is the only place that
                ' assigns it.
                AddInExecutionGuard.RunWithoutUndo("清单排序", Sub() result = BillSortUseCase.Execute(app))
                ' Blank messages are skipped, so a silent result shows no box.
                If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.Message) Then
                    ShowOwnedMessage(result.Message, result.Caption, result.MessageKind)
                End If

                ' The sort is kept even if committing the undo record fails; that failure is
                ' reported as a warning.
                If result IsNot Nothing AndAlso result.IsSuccess AndAlso undoContext IsNot Nothing Then
                    Try
                        AddInUndoSupport.CompleteFeatureExecution(undoContext)
                    Catch ex As Exception
                        ShowOwnedMessage("清单排序已完成，但撤销记录创建失败：" & ex.Message, "提示", BillSortMessageKind.Warning)
                    End Try
                End If
            End Sub

            AddHandler _currentDialog.FormClosed, _
            Sub(sender, e)
                ' Lets the next Execute call build a fresh dialog instead of activating a disposed
                ' one.
                _currentDialog = Nothing
            End Sub

            _currentDialog.Show()
        Catch ex As Exception
            ShowOwnedMessage("清单排序失败：" & ex.Message, "错误", BillSortMessageKind.Error)
        End Try
    End Sub

    Private Shared Sub ShowOwnedMessage(text As String, caption As String, kind As BillSortMessageKind)
        ' Owner stays Nothing when the dialog is gone, so the top-most fallback below is used.
        Dim owner As System.Windows.Forms.IWin32Window = Nothing
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                owner = _currentDialog
                Try
                    ' Activation errors are ignored; the box is still owned by the dialog.
                    _currentDialog.Activate()
                Catch
                End Try
            End If
        Catch
        End Try

        Dim icon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.None
        ' Any kind not listed keeps MessageBoxIcon.None.
        Select Case kind
            Case BillSortMessageKind.Information
                icon = System.Windows.Forms.MessageBoxIcon.Information
            Case BillSortMessageKind.Warning
                icon = System.Windows.Forms.MessageBoxIcon.Warning
            Case BillSortMessageKind.Error
                icon = System.Windows.Forms.MessageBoxIcon.Error
        End Select

        If owner IsNot Nothing Then
            ' A Nothing caption falls back to "清单排序".
            System.Windows.Forms.MessageBox.Show(owner, text, If(caption, "清单排序"), System.Windows.Forms.MessageBoxButtons.OK, icon)
        Else
            WinFormsDialogHelper.ShowTopMostMessage(text, If(caption, "清单排序"), System.Windows.Forms.MessageBoxButtons.OK, icon)
        End If
    End Sub

End Class

End Namespace
