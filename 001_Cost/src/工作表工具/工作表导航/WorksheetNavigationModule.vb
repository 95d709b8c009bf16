' Keeps one navigation task pane per Excel window, recorded in two shared dictionaries keyed by
' window handle that must always be changed together. Execute first drops records whose panes no
' longer respond. It then either toggles the existing pane for the active window or builds a new
' control and pane, subscribes to VisibleChanged and hands the control the Excel application.
' Whenever a pane becomes visible again, its control refreshes the sheet list. CleanupTaskPane
' removes a single window's records, and CleanupAll removes every one.
Imports System.Windows.Forms
Imports Microsoft.Office.Tools

Namespace 工作表工具.工作表导航
    ''' <summary>
    ''' 工作表导航模块的公开入口。
    ''' </summary>
    Public Class WorksheetNavigationModule
        ''' <summary>
        ''' 每个窗口对应一个任务窗格，按 Excel 窗口句柄记录。
        ''' </summary>
        Private Shared _taskPanes As New Dictionary(Of IntPtr, CustomTaskPane)()

        ''' <summary>
        ''' 每个窗口对应一个 WinForms 控件宿主，避免重复创建窗体。
        ''' </summary>
        Private Shared _taskPaneControls As New Dictionary(Of IntPtr, NavigationTaskPaneControl)()

        ''' <summary>
        ''' 显示或切换当前活动 Excel 窗口的工作表导航任务窗格。
        ''' </summary>
        Public Shared Sub Execute()
            Try
                Dim excelApp = Globals.ThisAddIn.Application
                If excelApp.ActiveWindow Is Nothing Then Return

                ' Pruning happens before the handle lookup, so the lookup cannot land on a dead
                ' pane record.
                CleanupStalePanes()

                Dim windowHwnd = New IntPtr(excelApp.ActiveWindow.Hwnd)
                If _taskPanes.ContainsKey(windowHwnd) Then
                    Try
                        Dim existing = _taskPanes(windowHwnd)
                        ' Hiding keeps both records, so showing the pane again reuses the same
                        ' control instead of creating a new one.
                        existing.Visible = Not existing.Visible
                        If existing.Visible AndAlso _taskPaneControls.ContainsKey(windowHwnd) Then
                            _taskPaneControls(windowHwnd).RefreshSheets()
                        End If
                        Return
                    Catch
                        ' 记录已失效，清理后重新创建。
                        CleanupTaskPane(windowHwnd)
                    End Try
                End If

                Dim control As New NavigationTaskPaneControl()

                ' Binding the pane to the active window is what gives each window its own pane.
                Dim taskPane = Globals.ThisAddIn.CustomTaskPanes.Add(control, "工作表导航", excelApp.ActiveWindow)
                taskPane.DockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
                taskPane.Width = 280
                taskPane.Visible = True
                ' The handler is attached after Visible is set to True, so the first display does
                ' not refresh through the handler. The initial data comes from LoadNavigation
                ' instead.
                AddHandler taskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged

                ' The records are stored before LoadNavigation runs. A load error is caught inside
                ' that call, so the pane stays registered and can still be toggled.
                _taskPanes(windowHwnd) = taskPane
                _taskPaneControls(windowHwnd) = control

                control.LoadNavigation(excelApp)
            Catch ex As Exception
                MessageBox.Show(
                    $"工作表导航启动失败：{ex.Message}",
                    "错误",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' 任务窗格重新显示时，刷新对应的导航列表。
        ''' </summary>
        Private Shared Sub TaskPane_VisibleChanged(sender As Object, e As EventArgs)
            Try
                Dim taskPane = TryCast(sender, CustomTaskPane)
                If taskPane Is Nothing OrElse Not taskPane.Visible Then Return

                ' The sender is the pane, not a handle, so the matching control is found by
                ' comparing pane references across the records.
                For Each pair In _taskPaneControls
                    If _taskPanes.ContainsKey(pair.Key) AndAlso _taskPanes(pair.Key) Is taskPane Then
                        pair.Value.RefreshSheets()
                        Exit For
                    End If
                Next
            Catch
                ' 可见性事件中的异常不能影响 Excel 宿主稳定性。
            End Try
        End Sub

        ''' <summary>
        ''' 同时释放任务窗格记录和控件记录，供当前窗口手动重建时复用。
        ''' </summary>
        Private Shared Sub CleanupTaskPane(hwnd As IntPtr)
            Try
                If _taskPanes.ContainsKey(hwnd) Then
                    Dim taskPane = _taskPanes(hwnd)
                    RemoveHandler taskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged
                    Globals.ThisAddIn.CustomTaskPanes.Remove(taskPane)
                End If
            Catch
            End Try
            ' This removal sits outside the Try, so the record is dropped even if the Office
            ' removal threw. Removing a missing key does nothing.
            _taskPanes.Remove(hwnd)

            Try
                If _taskPaneControls.ContainsKey(hwnd) Then
                    _taskPaneControls(hwnd).Dispose()
                End If
            Catch
            End Try
            _taskPaneControls.Remove(hwnd)
        End Sub

        ''' <summary>
        ''' 清理已因窗口关闭或宿主重置而失效的任务窗格记录。
        ''' </summary>
        Private Shared Sub CleanupStalePanes()
            Dim staleHandles As New List(Of IntPtr)()

            For Each hwnd In _taskPanes.Keys
                Try
                    ' The value read here is unused. The read only checks whether the pane object
                    ' still responds, and an exception marks the pane as stale.
                    Dim isVisible = _taskPanes(hwnd).Visible
                Catch
                    staleHandles.Add(hwnd)
                End Try
            Next

            ' Stale handles are cleaned after the scan ends, because removing keys while
            ' enumerating the dictionary would throw.
            For Each staleHwnd In staleHandles
                CleanupTaskPane(staleHwnd)
            Next
        End Sub

        ''' <summary>
        ''' 清理所有导航任务窗格。
        ''' </summary>
        Public Shared Sub CleanupAll()
            ' ToList takes a snapshot of the keys, because CleanupTaskPane removes entries from
            ' the dictionary being iterated.
            For Each hwnd In _taskPanes.Keys.ToList()
                CleanupTaskPane(hwnd)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' 工作表导航所需的最小工作表元数据。
    ''' </summary>
    Public Class SheetInfo
        ''' <summary>
        ''' The defaults describe a visible, inactive sheet with an empty name and index 0.
        ''' </summary>
        Public Property SheetName As String = ""
        Public Property Index As Integer = 0
        Public Property IsVisible As Boolean = True
        Public Property IsActive As Boolean = False
    End Class
End Namespace
