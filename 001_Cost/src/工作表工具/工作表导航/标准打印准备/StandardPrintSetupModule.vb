' Opens the standard print/PDF setup window for worksheets of the active Excel workbook. Execute
' gathers every worksheet name of the active workbook and hands them to ExecuteForSheets.
' ExecuteForSheets trims and de-duplicates the names, then either retargets the window that is
' already open or builds a StandardPrintSetupViewModel and a new StandardPrintSetupWinFormsDialog
' over them. The shared _currentDialog field tracks at most one window at a time and is cleared
' when that window closes. Each step that cannot go on shows the reason in a message box and
' returns instead of throwing.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.标准打印准备
    ''' <summary>
    ''' 标准打印/PDF 准备：选择一个或多个工作表进行打印设置。
    ''' </summary>
    Public NotInheritable Class StandardPrintSetupModule
        ''' <summary>
        ''' The one window this module tracks, shared across calls so a later request reuses it
        ''' instead of opening another. It is set when a window is shown and reset to Nothing by
        ''' that window's FormClosed handler.
        ''' </summary>
        Private Shared _currentDialog As StandardPrintSetupWinFormsDialog

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Targets all worksheets of the active workbook, not only the selected tabs.
        ''' </summary>
        Public Shared Sub Execute()
            Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
            ' Reading the add-in application can throw. The exception is swallowed so that the
            ' Nothing check below shows the message instead.
            Try
                excelApp = Globals.ThisAddIn.Application
            Catch
            End Try

            If excelApp Is Nothing OrElse excelApp.ActiveWorkbook Is Nothing Then
                MessageBox.Show("未检测到活动工作簿。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Chart sheets are left out, so a workbook that holds only chart sheets gives an empty
            ' list and stops here.
            Dim sheetNames As List(Of String) = GetWorksheetNamesFromActiveWorkbook(excelApp)
            If sheetNames.Count = 0 Then
                MessageBox.Show("请先打开一个工作表。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ExecuteForSheets(excelApp, sheetNames)
        End Sub

        ''' <summary>
        ''' Works with any caller-supplied name list. When owner is given, the window is shown as
        ''' owned by it.
        ''' </summary>
        Public Shared Sub ExecuteForSheets(app As Microsoft.Office.Interop.Excel.Application, sheetNames As IEnumerable(Of String), Optional owner As IWin32Window = Nothing)
            If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then
                MessageBox.Show("未检测到活动工作簿。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Names are trimmed, blanks are dropped and duplicates are removed with case-sensitive
            ' comparison, so {" Sheet1", "Sheet1", "", "sheet1"} becomes {"Sheet1", "sheet1"}.
            Dim targetSheetNames As New List(Of String)()
            If sheetNames IsNot Nothing Then
                For Each sheetName As String In sheetNames
                    Dim normalizedName As String = If(sheetName, "").Trim()
                    If normalizedName.Length > 0 AndAlso Not targetSheetNames.Contains(normalizedName) Then
                        targetSheetNames.Add(normalizedName)
                    End If
                Next
            End If

            If targetSheetNames.Count = 0 Then
                MessageBox.Show("请先选择要设置的工作表。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Try
                ' Reuse path: a live window is pointed at the new names and brought forward. Any
                ' failure here is ignored, and no second window is opened.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    Try
                        _currentDialog.UpdateSelectedSheets(targetSheetNames)
                        _currentDialog.Activate()
                        _currentDialog.BringToFront()
                    Catch
                    End Try
                    Return
                End If

                ' The model loads its starting options from the active worksheet in its own
                ' constructor.
                Dim model As New StandardPrintSetupViewModel(app, targetSheetNames)
                _currentDialog = New StandardPrintSetupWinFormsDialog(model)
                ' Clearing the field on close lets the next call build a fresh window instead of
                ' reaching a disposed one.
                AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                            _currentDialog = Nothing
                                                        End Sub

                ' Show is modeless, so this method returns while the window stays open.
                If owner IsNot Nothing Then
                    _currentDialog.Show(owner)
                Else
                    _currentDialog.Show()
                End If
            Catch ex As Exception
                ' Errors while building or showing the window are reported with their message
                ' rather than raised to the caller.
                MessageBox.Show("打开窗口失败：" & ex.Message, "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' 从工作簿选项卡获取用户选中的工作表名称
        ''' </summary>
        Private Shared Function GetSelectedSheetNamesFromWorkbookTabs(app As Microsoft.Office.Interop.Excel.Application) As List(Of String)
            Dim result As New List(Of String)()
            If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then Return result

            ' SelectedSheets is held as Object because its shape varies. If reading it throws, it
            ' stays Nothing and CollectWorksheetNames adds nothing.
            Dim selectedSheets As Object = Nothing
            Try
                Dim win As Microsoft.Office.Interop.Excel.Window = app.ActiveWindow
                If win IsNot Nothing Then
                    selectedSheets = win.SelectedSheets
                End If
            Catch
            End Try

            CollectWorksheetNames(result, selectedSheets)

            ' Fallback: when none of the selected tabs is a worksheet, the active sheet is used if
            ' it is one.
            If result.Count = 0 Then
                Dim activeSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                Try
                    activeSheet = TryCast(app.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
                Catch
                End Try

                If activeSheet IsNot Nothing Then
                    AddSheetName(result, activeSheet.Name)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Walks Worksheets rather than Sheets. An error partway through returns the names
        ''' collected up to that point.
        ''' </summary>
        Private Shared Function GetWorksheetNamesFromActiveWorkbook(app As Microsoft.Office.Interop.Excel.Application) As List(Of String)
            Dim result As New List(Of String)()
            If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then Return result

            Try
                For Each item As Object In app.ActiveWorkbook.Worksheets
                    Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = TryCast(item, Microsoft.Office.Interop.Excel.Worksheet)
                    If worksheet IsNot Nothing Then
                        AddSheetName(result, worksheet.Name)
                    End If
                Next
            Catch
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Accepts the selection in whichever shape it arrives: a single Worksheet, a Sheets
        ''' collection or any other enumerable. Items that are not worksheets are skipped in every
        ''' case.
        ''' </summary>
        Private Shared Sub CollectWorksheetNames(target As List(Of String), source As Object)
            If target Is Nothing OrElse source Is Nothing Then Return

            Dim singleWorksheet As Microsoft.Office.Interop.Excel.Worksheet = TryCast(source, Microsoft.Office.Interop.Excel.Worksheet)
            If singleWorksheet IsNot Nothing Then
                AddSheetName(target, singleWorksheet.Name)
                Return
            End If

            Dim sheets As Microsoft.Office.Interop.Excel.Sheets = TryCast(source, Microsoft.Office.Interop.Excel.Sheets)
            If sheets IsNot Nothing Then
                For Each item As Object In sheets
                    Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = TryCast(item, Microsoft.Office.Interop.Excel.Worksheet)
                    If worksheet IsNot Nothing Then
                        AddSheetName(target, worksheet.Name)
                    End If
                Next
                Return
            End If

            Dim items As System.Collections.IEnumerable = TryCast(source, System.Collections.IEnumerable)
            If items IsNot Nothing Then
                For Each item As Object In items
                    Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = TryCast(item, Microsoft.Office.Interop.Excel.Worksheet)
                    If worksheet IsNot Nothing Then
                        AddSheetName(target, worksheet.Name)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Shared normalizer for the lists built here. It trims, ignores blank or Nothing names and
        ''' keeps the first of case-sensitive duplicates, so " Data " and "Data" collapse to one
        ''' entry while "data" is kept separately.
        ''' </summary>
        Private Shared Sub AddSheetName(target As List(Of String), sheetName As String)
            If target Is Nothing Then Return
            Dim normalizedName As String = If(sheetName, "").Trim()
            If normalizedName.Length = 0 Then Return
            If Not target.Contains(normalizedName) Then
                target.Add(normalizedName)
            End If
        End Sub

    End Class

End Namespace
