' Opens one cross-workbook interaction dialog in the Excel add-in process, but only when a
' workbook is active and at least two visible, non-add-in workbooks are open. A shared field holds
' the open dialog, and its FormClosed handler clears that field, so a later call either brings the
' existing window forward or builds a new one. Any exception is shown in a topmost message box and
' does not propagate to Excel. The module class only forwards to the use case.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.跨工作簿交互
    ''' <summary>
    ''' 跨工作簿交互用例（进程内 API 方式）
    ''' 直接使用 Excel.Application 对象访问各工作簿
    ''' </summary>
    Public Class WorksheetInteractionUseCase

        ''' <summary>
        ''' 当前打开的跨工作簿交互对话框引用（单例；Nothing 表示未打开）
        ''' </summary>
        Private Shared _currentDialog As WorksheetInteractionWinFormsDialog

        ''' <summary>
        ''' 主入口：检查环境 → 打开跨工作簿交互对话框
        ''' 工作簿列表、数据读写直接通过 Excel API
        ''' </summary>
        Public Shared Sub Execute()
            Try
                '第一步：检查是否已有交互窗口打开（避免重复打开）
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    ' The IsDisposed test covers a form that was disposed while the field still
                    ' held it, so a new dialog is built instead.
                    _currentDialog.Activate()
                    Return
                End If

                '第二步：检查当前是否有打开的 Excel 工作簿
                Dim excelApp As Excel.Application = Globals.ThisAddIn.Application
                If excelApp.ActiveWorkbook Is Nothing Then
                    ShowTopMostMessage("请先打开一个工作簿。", "跨工作簿交互", System.Windows.Forms.MessageBoxIcon.Information)
                    Return
                End If

                '第三步：检查至少有2个可见普通工作簿（排除插件等不可见工作簿）
                Dim visibleNormalWorkbookCount As Integer = 0
                Try
                    ' Names are compared case-insensitively, so entries named "Book1" and "book1"
                    ' count as one workbook.
                    Dim countedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each wb As Excel.Workbook In excelApp.Workbooks
                        If wb Is Nothing Then Continue For
                        Dim isAddin As Boolean = False
                        Try
                            ' If IsAddin cannot be read, the workbook is treated as a normal one.
                            isAddin = wb.IsAddin
                        Catch
                        End Try
                        If isAddin Then Continue For

                        Dim hasVisibleWindow As Boolean = False
                        Try
                            If wb.Windows IsNot Nothing AndAlso wb.Windows.Count > 0 Then
                                ' Excel's Windows collection is 1-based, so the loop runs from 1
                                ' to Count.
                                For i As Integer = 1 To wb.Windows.Count
                                    Dim wnd As Excel.Window = Nothing
                                    Try
                                        wnd = wb.Windows(i)
                                    Catch
                                        wnd = Nothing
                                    End Try
                                    If wnd IsNot Nothing Then
                                        ' It defaults to True, so a window whose Visible property
                                        ' throws still counts as visible.
                                        Dim visible As Boolean = True
                                        Try
                                            visible = wnd.Visible
                                        Catch
                                        End Try
                                        If visible Then
                                            hasVisibleWindow = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Catch
                        End Try
                        If Not hasVisibleWindow Then Continue For

                        Dim wbName As String = ""
                        Try
                            wbName = wb.Name
                        Catch
                        End Try
                        ' HashSet.Add returns False for a name that was already counted, so
                        ' duplicate and blank names never raise the count.
                        If Not String.IsNullOrWhiteSpace(wbName) AndAlso countedNames.Add(wbName) Then
                            visibleNormalWorkbookCount += 1
                        End If
                    Next
                Catch
                    ' If enumeration fails, the raw Workbooks.Count is used, and that count
                    ' includes hidden and add-in workbooks.
                    visibleNormalWorkbookCount = excelApp.Workbooks.Count
                End Try

                ' For example, one visible workbook plus a hidden add-in gives a count of 1, so
                ' the message shows.
                If visibleNormalWorkbookCount < 2 Then
                    ShowTopMostMessage("需要至少打开 2 个工作簿后才能使用跨工作簿交互功能。", "跨工作簿交互", System.Windows.Forms.MessageBoxIcon.Information)
                    Return
                End If

                '第四步：直接使用 Excel.Application 初始化对话框（进程内 API）
                _currentDialog = New WorksheetInteractionWinFormsDialog()
                ' The Excel application is handed over before Show, so the dialog has it when it
                ' loads.
                _currentDialog.SetExcelApp(excelApp)
                ' Clearing the shared field on close lets the next Execute create a fresh dialog.
                AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing
                ' Show is modeless, so Execute returns while the dialog stays open.
                _currentDialog.Show()
            Catch ex As Exception
                ShowTopMostMessage($"跨工作簿交互启动失败：{ex.Message}", "错误", System.Windows.Forms.MessageBoxIcon.Error)
            End Try
        End Sub

        Private Shared Sub ShowTopMostMessage(text As String, caption As String, icon As System.Windows.Forms.MessageBoxIcon)
            ' Every message here uses a single OK button.
            WinFormsDialogHelper.ShowTopMostMessage(text, caption, System.Windows.Forms.MessageBoxButtons.OK, icon)
        End Sub

    End Class

    ''' <summary>
    ''' 跨工作簿交互功能公开入口
    ''' </summary>
    Public Class WorksheetInteractionModule

        Public Shared Sub Execute()
            WorksheetInteractionUseCase.Execute()
        End Sub

    End Class

End Namespace
