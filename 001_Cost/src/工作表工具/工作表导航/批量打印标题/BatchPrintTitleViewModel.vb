' Holds the state behind a dialog that sets print-title rows and columns on several worksheets of
' the active workbook at once. The constructor keeps a filtered list of sheet names, seeds the
' options from the active worksheet and builds a preview. SetOptions and
' LoadOptionsFromActiveWorksheet each replace Options and rebuild the preview. The preview and
' ExecuteApply both read each sheet's current titles and resolve them through the same shared
' helpers, so the preview shows what applying would write. After ExecuteApply writes the titles,
' the preview is rebuilt.
Imports Cost.工作表工具.工作表导航.批量打印标题.BatchPrintTitleService
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.批量打印标题

Public Class BatchPrintTitleViewModel
    ''' <summary>
    ''' Can be Nothing, so every use is guarded or wrapped in Try.
    ''' </summary>
    Private ReadOnly _excelApp As Excel.Application
    ''' <summary>
    ''' Only non-blank names, in the caller's order; duplicates are kept and processed twice.
    ''' </summary>
    Private ReadOnly _sheetNames As List(Of String)

    Public Property Options As BatchPrintTitleOptions
    Public ReadOnly Property PreviewItems As List(Of BatchPrintTitlePreviewItem)

    Public Sub New(app As Excel.Application, sheetNames As IEnumerable(Of String))
        _excelApp = app
        _sheetNames = New List(Of String)()
        If sheetNames IsNot Nothing Then
            For Each sheetName In sheetNames
                If Not String.IsNullOrWhiteSpace(sheetName) Then
                    _sheetNames.Add(sheetName)
                End If
            Next
        End If

        Options = New BatchPrintTitleOptions()
        ' The preview list must exist before LoadOptionsFromActiveWorksheet, because that method
        ' ends by calling RefreshPreview.
        _PreviewItems = New List(Of BatchPrintTitlePreviewItem)()
        LoadOptionsFromActiveWorksheet()
    End Sub

    Public Function GetSelectedSheetNames() As List(Of String)
        ' Returns a copy, so callers cannot change the list the view model iterates.
        Return New List(Of String)(_sheetNames)
    End Function

    Public Sub SetOptions(applyRows As Boolean, printTitleRows As String, applyColumns As Boolean, printTitleColumns As String)
        Options = New BatchPrintTitleOptions(applyRows, printTitleRows, applyColumns, printTitleColumns)
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Failed COM reads are swallowed. When the active sheet is not a Worksheet (for example a
    ''' chart sheet), or there is no application, default options are used instead.
    ''' </summary>
    Public Sub LoadOptionsFromActiveWorksheet()
        Dim sheet As Excel.Worksheet = Nothing
        Try
            If _excelApp IsNot Nothing Then
                sheet = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
            End If
        Catch
        End Try

        If sheet IsNot Nothing Then
            Options = CreateOptionsFromWorksheet(sheet)
        Else
            Options = New BatchPrintTitleOptions()
        End If

        RefreshPreview()
    End Sub

    Public Function ValidateOptions(ByRef validationMessage As String) As Boolean
        Return BatchPrintTitleService.ValidateOptions(Options, validationMessage)
    End Function

    ''' <summary>
    ''' Leaves the list empty when there is no active workbook. Missing sheets get a placeholder row
    ''' rather than being dropped.
    ''' </summary>
    Public Sub RefreshPreview()
        PreviewItems.Clear()

        Dim workbook As Excel.Workbook = Nothing
        Try
            If _excelApp IsNot Nothing Then
                workbook = _excelApp.ActiveWorkbook
            End If
        Catch
        End Try

        If workbook Is Nothing Then Return

        For Each sheetName In _sheetNames
            Dim sheet As Excel.Worksheet = Nothing
            Try
                ' Looking up an absent name throws a COM error, which is caught here and leaves
                ' sheet as Nothing.
                sheet = TryCast(workbook.Worksheets(sheetName), Excel.Worksheet)
            Catch
            End Try

            If sheet Is Nothing Then
                PreviewItems.Add(New BatchPrintTitlePreviewItem(sheetName, "（无）", "（无）", "（无）", "（无）", "工作表不存在"))
                Continue For
            End If

            Dim currentRows As String = ""
            Dim currentCols As String = ""
            GetWorksheetPrintTitles(sheet, currentRows, currentCols)

            Dim newRows As String = currentRows
            Dim newCols As String = currentCols
            Dim message As String = ""
            ' The Boolean result is ignored; on failure the row shows the current titles, because
            ' newRows and newCols start as copies of them, together with the failure message.
            TryBuildPreview(currentRows, currentCols, Options, newRows, newCols, message)

            PreviewItems.Add(New BatchPrintTitlePreviewItem(
                sheet.Name,
                GetDisplayText(currentRows),
                GetDisplayText(currentCols),
                GetDisplayText(newRows),
                GetDisplayText(newCols),
                message))
        Next
    End Sub

    ''' <summary>
    ''' Returns counts of applied, skipped and failed sheets. progress receives a status text and a
    ''' whole percentage for every sheet, including missing and skipped ones.
    ''' </summary>
    Public Function ExecuteApply(Optional progress As Action(Of String, Integer) = Nothing) As BatchPrintTitleResult
        Dim result As New BatchPrintTitleResult()

        Dim validationMessage As String = ""
        If Not ValidateOptions(validationMessage) Then
            ' With invalid options no sheet is touched, and every selected sheet counts as failed.
            result.FailedCount = _sheetNames.Count
            result.Messages.Add(validationMessage)
            Return result
        End If

        Dim workbook As Excel.Workbook = Nothing
        Try
            If _excelApp IsNot Nothing Then
                workbook = _excelApp.ActiveWorkbook
            End If
        Catch
        End Try

        If workbook Is Nothing Then
            result.FailedCount = _sheetNames.Count
            result.Messages.Add("未检测到活动工作簿。")
            Return result
        End If

        Dim oldEnableEvents As Boolean = True
        Dim oldScreenUpdating As Boolean = True
        Dim oldDisplayAlerts As Boolean = True
        Dim oldPrintCommunication As Boolean = True
        ' Restoring PrintCommunication is attempted only when it could be read, since some
        ' environments throw on access.
        Dim printCommunicationKnown As Boolean = False

        Try
            oldEnableEvents = _excelApp.EnableEvents
        Catch
        End Try

        Try
            oldScreenUpdating = _excelApp.ScreenUpdating
        Catch
        End Try

        Try
            oldDisplayAlerts = _excelApp.DisplayAlerts
        Catch
        End Try

        Try
            oldPrintCommunication = _excelApp.PrintCommunication
            printCommunicationKnown = True
        Catch
        End Try

        ' Screen updating, events and alerts are switched off for the batch. With
        ' PrintCommunication False, Excel holds page-setup changes until it is turned back on in
        ' Finally.
        Try
            Try
                _excelApp.ScreenUpdating = False
            Catch
            End Try
            Try
                _excelApp.EnableEvents = False
            Catch
            End Try
            Try
                _excelApp.DisplayAlerts = False
            Catch
            End Try

            If printCommunicationKnown Then
                Try
                    _excelApp.PrintCommunication = False
                Catch
                End Try
            End If

            For index = 0 To _sheetNames.Count - 1
                Dim sheetName = _sheetNames(index)
                Dim percent As Integer = 0
                If _sheetNames.Count > 0 Then
                    ' Floating division rounded by CInt, for example with 3 sheets:
                    ' 100*1/3=33.3→33, 100*2/3=66.7→67, 100*3/3=100.
                    percent = CInt((100 * (index + 1)) / _sheetNames.Count)
                End If

                Dim sheet As Excel.Worksheet = Nothing
                Try
                    sheet = TryCast(workbook.Worksheets(sheetName), Excel.Worksheet)
                Catch
                End Try

                If sheet Is Nothing Then
                    result.FailedCount += 1
                    result.Messages.Add("工作表不存在：" & sheetName)
                    progress?.Invoke("工作表不存在：" & sheetName, percent)
                    Continue For
                End If

                Dim currentRows As String = ""
                Dim currentCols As String = ""
                GetWorksheetPrintTitles(sheet, currentRows, currentCols)

                Dim resolvedRows As String = currentRows
                Dim resolvedCols As String = currentCols
                Dim message As String = ""
                If Not TryBuildPreview(currentRows, currentCols, Options, resolvedRows, resolvedCols, message) Then
                    result.FailedCount += 1
                    result.Messages.Add(sheet.Name & "：" & message)
                    progress?.Invoke("失败：" & sheet.Name, percent)
                    Continue For
                End If

                ' "无需更改" is the resolver's no-change result, so such sheets count as skipped and
                ' are not written.
                If String.Equals(message, "无需更改", StringComparison.OrdinalIgnoreCase) Then
                    result.SkippedCount += 1
                    progress?.Invoke("跳过：" & sheet.Name, percent)
                    Continue For
                End If

                Dim failureMessage As String = ""
                If TryApplyResolvedTitles(sheet, Options.ApplyRows, resolvedRows, Options.ApplyColumns, resolvedCols, failureMessage) Then
                    result.AppliedCount += 1
                    progress?.Invoke("已设置：" & sheet.Name, percent)
                Else
                    result.FailedCount += 1
                    ' The fallback text is used only when failureMessage is Nothing; an empty
                    ' string is kept as is.
                    result.Messages.Add(sheet.Name & "：" & (If(failureMessage, "设置失败")))
                    progress?.Invoke("失败：" & sheet.Name, percent)
                End If
            Next
        Finally
            ' Settings are restored in the reverse order they were changed, even when the loop
            ' throws.
            If printCommunicationKnown Then
                Try
                    _excelApp.PrintCommunication = oldPrintCommunication
                Catch
                End Try
            End If
            Try
                _excelApp.DisplayAlerts = oldDisplayAlerts
            Catch
            End Try
            Try
                _excelApp.EnableEvents = oldEnableEvents
            Catch
            End Try
            Try
                _excelApp.ScreenUpdating = oldScreenUpdating
            Catch
            End Try

            ' Rebuilt after the settings are restored, so the preview reads the titles as now
            ' stored.
            RefreshPreview()
        End Try

        Return result
    End Function
End Class

End Namespace
