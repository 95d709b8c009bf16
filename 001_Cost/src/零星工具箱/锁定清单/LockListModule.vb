' Opens one non-modal window for locking columns on the active Excel sheet and passes its lock and
' unlock requests to LockListUseCase. A shared field holds the open window, so Execute reuses it
' while it is alive, and its FormClosed handler clears the field. After each lock or unlock, the
' result message is shown and the window's locked-column list is reloaded from the use case for
' whatever sheet is active then. The remaining public members forward directly to LockListUseCase.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.锁定清单
''' <summary>
''' 锁定清单无按钮版入口。
''' 提供统一的 Execute / GetLockedColumns / MakeSheetKey / UpdateRibbonButtonLabel。
''' </summary>
Public Class LockListModule

    ''' <summary>
    ''' The single open window, shared by all calls; Nothing or a disposed instance means no window
    ''' is open.
    ''' </summary>
    Private Shared _currentDialog As LockListWinFormsDialog

    ''' <summary>
    ''' 主入口。打开锁定清单导航窗体。
    ''' 如果窗体已打开则激活，不重复创建。
    ''' </summary>
    Public Shared Sub Execute()
        Try
            ' ===== 防重入：已打开则激活 =====
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            ' ===== 创建并显示窗体 =====
            Dim app As Excel.Application = Globals.ThisAddIn.Application
            _currentDialog = New LockListWinFormsDialog()
            _currentDialog.SetExcelApp(app)

            ' 同步当前工作表的锁定状态
            SyncDialogLockedState(app)

            ' 绑定锁定请求事件
            AddHandler _currentDialog.OnLock, Sub(sender As Object, e As EventArgs)
                                                  ' The handler reads the shared field when it fires,
                                                  ' so it uses the current window's column selection.
                                                  Dim result As LockListExecutionResult = LockListUseCase.LockColumns(app, _currentDialog.GetSelectedColumns())
                                                  ShowResult(result, _currentDialog)
                                                  ' Reloading after every action makes the window show
                                                  ' what the use case now holds for the active sheet,
                                                  ' not just what the user picked.
                                                  SyncDialogLockedState(app)
                                              End Sub

            ' 绑定解锁请求事件
            AddHandler _currentDialog.OnUnlock, Sub(sender As Object, e As EventArgs)
                                                    Dim result As LockListExecutionResult = LockListUseCase.UnlockCurrentSheet(app)
                                                    ShowResult(result, _currentDialog)
                                                    SyncDialogLockedState(app)
                                                End Sub

            ' 窗体关闭时清理引用
            AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                      ' Clearing the field makes the next Execute build a
                                                      ' fresh window.
                                                      _currentDialog = Nothing
                                                  End Sub

            ' 显示窗体（非模态，用户可继续操作 Excel）
            _currentDialog.Show()
        Catch ex As Exception
            MessageBox.Show("锁定清单失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' 获取指定工作表已锁定的列索引集合（1-based）。
    ''' 委托到 LockListUseCase。
    ''' </summary>
    Public Shared Function GetLockedColumns(ByVal sheetKey As String) As HashSet(Of Integer)
        Return LockListUseCase.GetLockedColumns(sheetKey)
    End Function

    ''' <summary>
    ''' 生成工作表唯一键。委托到 LockListUseCase。
    ''' </summary>
    Public Shared Function MakeSheetKey(ByVal ws As Excel.Worksheet) As String
        Return LockListUseCase.MakeSheetKey(ws)
    End Function

    ''' <summary>
    ''' 更新 ribbon 按钮标签。委托到 LockListUseCase。
    ''' </summary>
    Public Shared Sub UpdateRibbonButtonLabel()
        LockListUseCase.UpdateRibbonButtonLabel()
    End Sub

    ''' <summary>
    ''' 同步窗体锁定状态。
    ''' </summary>
    Private Shared Sub SyncDialogLockedState(ByVal app As Excel.Application)
        ' SyncDialogLockedState does nothing unless a live window exists.
        If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
            ' Any exception while reading or refreshing is ignored, and the window keeps its
            ' previous list.
            Try
                ' A non-worksheet active sheet, such as a chart, gives Nothing here and skips the
                ' refresh.
                Dim ws As Excel.Worksheet = TryCast(app.ActiveSheet, Excel.Worksheet)
                If ws IsNot Nothing Then
                    Dim sheetKey As String = LockListUseCase.MakeSheetKey(ws)
                    Dim lockedCols As HashSet(Of Integer) = LockListUseCase.GetLockedColumns(sheetKey)
                    _currentDialog.SetCurrentLockedColumns(lockedCols)
                    _currentDialog.RefreshColumns()
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 显示用例返回的结果消息
    ''' </summary>
    Private Shared Sub ShowResult(ByVal result As LockListExecutionResult, ByVal owner As IWin32Window)
        ' A missing result or a blank message shows no box at all.
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(result.Message) Then Return

        ' Any kind other than Warning or Error is shown with the Information icon.
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        If result.MessageKind = LockListMessageKind.Warning Then
            icon = MessageBoxIcon.Warning
        ElseIf result.MessageKind = LockListMessageKind.Error Then
            icon = MessageBoxIcon.Error
        End If

        Try
            MessageBox.Show(owner, result.Message, result.Caption, MessageBoxButtons.OK, icon)
        Catch
            ' If showing the box with the window as owner throws, it is shown again without an
            ' owner.
            MessageBox.Show(result.Message, result.Caption, MessageBoxButtons.OK, icon)
        End Try
    End Sub

End Class
End Namespace
