' Merges worksheets picked in a dialog into a new workbook, in one of two ways: copying whole
' sheets, or stacking each sheet's used range vertically on one sheet. Execute opens a single
' modeless dialog, and its confirm event calls ApplyMerge, which passes control to
' ApplyMergeToWorkbook or ApplyMergeToSheet. Both paths follow the same steps: they open the
' listed temporary workbooks that are not already open, index open workbooks by full name, and
' plan the copies. They then switch off screen updating, events, calculation and alerts while
' writing, and restore those settings in a Finally block. They close only the temporary workbooks
' they opened, on every exit. Public overloads of MergeSelectionsToNewWorksheet let other code run
' the sheet path directly and get back the resulting worksheet.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

Namespace 工作表工具.工作表合并
    ''' <summary>
    ''' Every member is Shared. The only state kept between calls is the reference to the open
    ''' dialog; each merge works on local lists and Excel objects.
    ''' </summary>
    Public Class WorksheetMergeModule

        ''' <summary>
        ''' Points to the dialog while it is open. The FormClosed handler resets it to Nothing, and
        ''' Execute also checks IsDisposed, so a stale reference is never reused.
        ''' </summary>
        Private Shared _currentDialog As WorksheetMergeWinFormsDialog

        ''' <summary>
        ''' A second call while the dialog is open only brings that dialog to the front, so at most
        ''' one merge dialog exists at a time. Errors raised while building or showing the dialog
        ''' are reported in a message box, not thrown.
        ''' </summary>
        Public Shared Sub Execute()
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                ' The application object is taken once and captured by the confirm handler below,
                ' so the merge runs against the same Excel instance that opened the dialog.
                Dim app As Excel.Application = Globals.ThisAddIn.Application

                _currentDialog = New WorksheetMergeWinFormsDialog()
                _currentDialog.SetExcelApp(app)

                ' The handler reads the dialog's properties only when the user confirms, so the
                ' merge uses the options shown at that moment. The dialog's selection type is
                ' converted before ApplyMerge runs inside AddInExecutionGuard.Run. Closing the
                ' sender afterwards raises FormClosed, which clears the shared field.
                AddHandler _currentDialog.OnConfirm, Sub(sender, e)
                                                         AddInExecutionGuard.Run("工作表合并", Sub() ApplyMerge(app, ConvertLegacySelections(_currentDialog.SelectedSheets), _currentDialog.TargetWorksheetName, _currentDialog.IncludeHeaderRow, _currentDialog.AddSourceWorksheetColumn, _currentDialog.IncludeHiddenWorksheets, _currentDialog.TempWorkbookFullNames, _currentDialog.MergeToWorkbook, _currentDialog.UseFastMode))
                                                         ' 对话框不自行关闭，合并结束后由这里关闭。
                                                         CType(sender, Form).Close()
                                                     End Sub

                ' Clearing the field here is what lets the next Execute call build a fresh dialog
                ' instead of activating a closed one.
                AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                          _currentDialog = Nothing
                                                      End Sub

                ' Show, not ShowDialog, keeps the dialog modeless: Execute returns at once and the
                ' merge runs later from the OnConfirm handler.
                _currentDialog.Show()
            Catch ex As Exception
                ShowTopMostMessage($"工作表合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Entry point for callers outside the dialog. It runs the vertical-stack merge directly
        ''' and returns the new target worksheet, or Nothing when there was nothing to merge or the
        ''' merge failed. Passing False for showCompletionMessage suppresses only the final success
        ''' box; error and empty-input messages are still shown.
        ''' </summary>
        Public Shared Function MergeSelectionsToNewWorksheet(
            app As Excel.Application,
            selectedSheets As List(Of WorkbookWorksheetSelection),
            targetWorksheetName As String,
            includeHeaderRow As Boolean,
            addSourceWorksheetColumn As Boolean,
            Optional includeHiddenWorksheets As Boolean = False,
            Optional tempWorkbookFullNames As List(Of String) = Nothing,
            Optional showCompletionMessage As Boolean = True,
            Optional useFastMode As Boolean = False) As Excel.Worksheet
            Return ApplyMergeToSheet(app, selectedSheets, targetWorksheetName, includeHeaderRow,
                                     addSourceWorksheetColumn, includeHiddenWorksheets, tempWorkbookFullNames,
                                     showCompletionMessage, useFastMode)
        End Function

        ''' <summary>
        ''' Overload for the dialog's nested selection type. It converts the list and delegates to
        ''' the overload above, so both overloads behave identically.
        ''' </summary>
        Public Shared Function MergeSelectionsToNewWorksheet(
            app As Excel.Application,
            selectedSheets As List(Of WorksheetMergeWinFormsDialog.WorkbookWorksheetSelection),
            targetWorksheetName As String,
            includeHeaderRow As Boolean,
            addSourceWorksheetColumn As Boolean,
            Optional includeHiddenWorksheets As Boolean = False,
            Optional tempWorkbookFullNames As List(Of String) = Nothing,
            Optional showCompletionMessage As Boolean = True,
            Optional useFastMode As Boolean = False) As Excel.Worksheet
            Return MergeSelectionsToNewWorksheet(app, ConvertLegacySelections(selectedSheets), targetWorksheetName,
                                                 includeHeaderRow, addSourceWorksheetColumn, includeHiddenWorksheets,
                                                 tempWorkbookFullNames, showCompletionMessage, useFastMode)
        End Function

        ''' <summary>
        ''' Copies the three name fields into the module-level selection type. A Nothing list gives
        ''' an empty list and Nothing entries are dropped, so callers always receive a non-null
        ''' list. For example, three entries with one Nothing give two.
        ''' </summary>
        Private Shared Function ConvertLegacySelections(selectedSheets As List(Of WorksheetMergeWinFormsDialog.WorkbookWorksheetSelection)) As List(Of WorkbookWorksheetSelection)
            Dim converted As New List(Of WorkbookWorksheetSelection)()
            If selectedSheets Is Nothing Then Return converted

            For Each oldSelection In selectedSheets
                If oldSelection Is Nothing Then Continue For
                converted.Add(New WorkbookWorksheetSelection() With {
                    .WorkbookName = oldSelection.WorkbookName,
                    .WorkbookFullName = oldSelection.WorkbookFullName,
                    .WorksheetName = oldSelection.WorksheetName
                })
            Next

            Return converted
        End Function

        ' 合并分发
        Private Shared Sub ApplyMerge(app As Excel.Application, selectedSheets As List(Of WorkbookWorksheetSelection),
                                      targetWorksheetName As String, includeHeaderRow As Boolean,
                                      addSourceWorksheetColumn As Boolean, includeHiddenWorksheets As Boolean,
                                      tempWorkbookFullNames As List(Of String), mergeToWorkbook As Boolean,
                                      useFastMode As Boolean)
            Dim pd As MergeProgressDialog = Nothing
            Dim tempOpenedWorkbookNames As New List(Of String)()
            Try
                ' A missing application returns silently. An empty selection shows an information
                ' message. ApplyMergeToWorkbook has no such check of its own, so this is its only
                ' guard for an empty selection.
                If app Is Nothing Then Return
                If selectedSheets Is Nothing OrElse selectedSheets.Count = 0 Then
                    ShowTopMostMessage("请先选择要合并的工作表。", "工作表合并", MessageBoxIcon.Information)
                    Return
                End If

                ' The whole-workbook path takes only the target name, the hidden-sheet flag and
                ' the temporary workbooks; the header, source-column and fast-mode options do not
                ' apply to it.
                If mergeToWorkbook Then
                    ApplyMergeToWorkbook(app, selectedSheets, targetWorksheetName, includeHiddenWorksheets, tempWorkbookFullNames)
                    Return
                End If

                ' The sheet path is run with its completion message on; the worksheet it returns
                ' is not needed here and is discarded.
                ApplyMergeToSheet(app, selectedSheets, targetWorksheetName, includeHeaderRow,
                                  addSourceWorksheetColumn, includeHiddenWorksheets, tempWorkbookFullNames,
                                  True, useFastMode)

            Catch ex As Exception
                Try
                    If pd IsNot Nothing Then pd.Close()
                Catch
                End Try
                ShowTopMostMessage($"工作表合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        ' 合并到工作簿：将所有工作表复制到一个新工作簿中（按源工作簿批量复制）
        Private Shared Sub ApplyMergeToWorkbook(app As Excel.Application, selectedSheets As List(Of WorkbookWorksheetSelection),
                                                targetWorkbookName As String, includeHiddenWorksheets As Boolean,
                                                tempWorkbookFullNames As List(Of String))
            ' Unlike the sheet path, this path never calls Workbooks.Add. The target workbook is
            ' created by the first successful sheet copy, so it holds only copied sheets and no
            ' empty default sheet.
            Dim pd As MergeProgressDialog = Nothing
            Dim tempOpenedWorkbookNames As New List(Of String)()
            Try
                ' The progress dialog appears before the temporary workbooks are opened, because
                ' opening files can take time.
                pd = New MergeProgressDialog()
                pd.Show()

                ' Each listed path is compared case-insensitively with FullName of every open
                ' workbook. Only paths not already open are opened, read-only, and recorded in
                ' tempOpenedWorkbookNames. Workbooks the user already had open are therefore never
                ' closed by this merge. A failed open is ignored; that workbook's selections are
                ' later skipped because it is missing from the cache.
                If tempWorkbookFullNames IsNot Nothing AndAlso tempWorkbookFullNames.Count > 0 Then
                    For Each tempPath In tempWorkbookFullNames
                        If String.IsNullOrWhiteSpace(tempPath) Then Continue For

                        Dim alreadyOpen As Boolean = False
                        Try
                            ' Each workbook access has its own Try so one unreadable workbook does
                            ' not stop the scan; a failure in Count ends the scan and counts as
                            ' not open.
                            For i As Integer = 1 To app.Workbooks.Count
                                Dim wb As Excel.Workbook = Nothing
                                Try : wb = app.Workbooks(i) : Catch : End Try
                                If wb Is Nothing Then Continue For
                                Dim wbFullName As String = ""
                                Try : wbFullName = If(wb.FullName, "") : Catch : End Try
                                If String.Equals(wbFullName, tempPath, StringComparison.OrdinalIgnoreCase) Then
                                    alreadyOpen = True
                                    Exit For
                                End If
                            Next
                        Catch
                        End Try

                        If Not alreadyOpen Then
                            Try
                                ' The omitted second argument leaves UpdateLinks at its default;
                                ' the third argument opens the file read-only.
                                If app.Workbooks.Open(tempPath, _
                                    , True) IsNot Nothing Then
                                    tempOpenedWorkbookNames.Add(tempPath)
                                End If
                            Catch
                            End Try
                        End If
                    Next
                End If

                ' Pulse is called after each status update while Excel is busy.
                pd.UpdateStatus("正在收集工作表...", 10)
                AddInExecutionGuard.Pulse()

                ' 收集工作簿
                Dim wbCache As New Dictionary(Of String, Excel.Workbook)(StringComparer.OrdinalIgnoreCase)
                ' Maps full path to open workbook, ignoring case. Selections are matched against
                ' it by WorkbookFullName. A workbook whose FullName is blank or unreadable is left
                ' out, and the first workbook seen wins for a repeated key.
                Try
                    Dim wbsRef As Excel.Workbooks = app.Workbooks
                    For i As Integer = 1 To wbsRef.Count
                        Dim wb As Excel.Workbook = Nothing
                        Try : wb = wbsRef(i) : Catch : End Try
                        If wb Is Nothing Then Continue For
                        Dim wbFull As String = ""
                        Try : wbFull = If(wb.FullName, "") : Catch : End Try
                        If Not String.IsNullOrWhiteSpace(wbFull) AndAlso Not wbCache.ContainsKey(wbFull) Then
                            wbCache(wbFull) = wb
                        End If
                    Next
                Catch
                End Try

                pd.UpdateStatus("正在创建目标工作簿...", 20)
                AddInExecutionGuard.Pulse()

                ' 创建目标工作簿
                Dim finalTargetName As String = If(targetWorkbookName, "").Trim()
                ' In this path the name is only used as the window caption of the new workbook;
                ' the workbook is neither saved nor renamed.
                If String.IsNullOrWhiteSpace(finalTargetName) Then finalTargetName = "合并结果"
                Dim workbookCopyGroups = BuildWorkbookCopyGroups(selectedSheets, wbCache, includeHiddenWorksheets)
                ' Counts sheets that survived grouping (open workbook, existing sheet,
                ' visibility). When none remain, the method returns before any application setting
                ' is changed, so there is nothing to restore.
                Dim totalSheetsToCopy As Integer = 0
                For Each group In workbookCopyGroups
                    If group Is Nothing OrElse group.SheetNames Is Nothing Then Continue For
                    totalSheetsToCopy += group.SheetNames.Count
                Next
                If totalSheetsToCopy <= 0 Then
                    If pd IsNot Nothing Then pd.Close()
                    pd = Nothing
                    ShowTopMostMessage("没有可复制的工作表。", "工作表合并", MessageBoxIcon.Information)
                    Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                    Return
                End If

                ' These defaults are what Finally restores if reading the current value fails, so
                ' Excel ends in its normal interactive state.
                Dim screenUpdating As Boolean = True
                Dim enableEvents As Boolean = True
                Dim originalCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                Dim displayAlerts As Boolean = True

                Dim copied As Integer = 0
                Try
                    ' The originals are read before anything is changed, each in its own Try so
                    ' one failing property does not stop the others from being saved.
                    Try : screenUpdating = app.ScreenUpdating : Catch : End Try
                    Try : enableEvents = app.EnableEvents : Catch : End Try
                    Try : originalCalculation = app.Calculation : Catch : End Try
                    Try : displayAlerts = app.DisplayAlerts : Catch : End Try

                    ' Turning these off speeds up the repeated sheet copies and keeps Excel
                    ' prompts from interrupting them; Finally puts back the saved values.
                    Try : app.ScreenUpdating = False : Catch : End Try
                    Try : app.EnableEvents = False : Catch : End Try
                    Try : app.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try
                    Try : app.DisplayAlerts = False : Catch : End Try
                    ' newWb starts as Nothing and is passed ByRef. The first group that copies
                    ' successfully fills it with the workbook Excel created, and later groups
                    ' append after its last sheet.
                    Dim newWb As Excel.Workbook = Nothing
                    Dim copiedSheetCount As Integer = 0
                    For Each group In workbookCopyGroups
                        If group Is Nothing OrElse group.Workbook Is Nothing OrElse group.SheetNames Is Nothing OrElse group.SheetNames.Count = 0 Then
                            Continue For
                        End If

                        ' Sheet positions are 1-based across all groups. For 7 sheets in groups of
                        ' 3 and 4, the first status reads 1-3/7 at 20+CInt(1/7*70)=30, and the
                        ' second reads 4-7/7 at 20+CInt(4/7*70)=60. Math.Max keeps the division
                        ' away from zero.
                        Dim currentSheetIndex As Integer = copiedSheetCount + 1
                        Dim currentSheetEndIndex As Integer = copiedSheetCount + group.SheetNames.Count
                        Dim groupProgress As Integer = 20 + CInt(Math.Max(1, currentSheetIndex) / Math.Max(1, totalSheetsToCopy) * 70)
                        Dim previewSheetName As String = group.SheetNames(0)
                        If group.SheetNames.Count = 1 Then
                            pd.UpdateStatus($"复制工作表：{currentSheetIndex}/{totalSheetsToCopy} ({previewSheetName})", groupProgress)
                        Else
                            pd.UpdateStatus($"复制工作表：{currentSheetIndex}-{currentSheetEndIndex}/{totalSheetsToCopy} ({previewSheetName} 等 {group.SheetNames.Count} 个)", groupProgress)
                        End If
                        AddInExecutionGuard.Pulse()
                        ' copied adds up what each group really produced. copiedSheetCount
                        ' advances by the planned group size, so the position labels follow the
                        ' plan even if a group copied fewer sheets.
                        copied += CopyWorkbookGroupSheets(app, group, newWb)
                        copiedSheetCount += group.SheetNames.Count
                    Next

                    ' A Return inside this Try still runs the Finally below, so application
                    ' settings are restored before the warning path ends.
                    If newWb Is Nothing OrElse copied <= 0 Then
                        If pd IsNot Nothing Then pd.Close()
                        pd = Nothing
                        ShowTopMostMessage("复制工作表失败。", "工作表合并", MessageBoxIcon.Warning)
                        Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                        Return
                    End If

                    ' Setting the caption changes only the title shown on the workbook window, not
                    ' its file name.
                    Try
                        If Not String.IsNullOrWhiteSpace(finalTargetName) AndAlso newWb.Windows.Count > 0 Then
                            newWb.Windows(1).Caption = finalTargetName
                        End If
                    Catch
                    End Try

                    ' The first copied sheet is activated with A1 selected, so the user lands at
                    ' the start of the result.
                    Try
                        If newWb.Worksheets.Count > 0 Then
                            Dim firstWs As Excel.Worksheet = TryCast(newWb.Worksheets.Item(1), Excel.Worksheet)
                            If firstWs IsNot Nothing Then firstWs.Activate() : firstWs.Cells(1, 1).Select()
                        End If
                    Catch
                    End Try
                Finally
                    ' CutCopyMode is cleared after the Copy calls, and then each saved setting is
                    ' restored in its own Try so one failure cannot block the rest.
                    Try : app.CutCopyMode = False : Catch : End Try
                    Try : app.DisplayAlerts = displayAlerts : Catch : End Try
                    Try : app.ScreenUpdating = screenUpdating : Catch : End Try
                    Try : app.EnableEvents = enableEvents : Catch : End Try
                    Try : app.Calculation = originalCalculation : Catch : End Try
                End Try

                ' Reached only after a successful copy. The short sleep keeps the final status
                ' visible before the progress dialog closes.
                pd.UpdateStatus("合并完成！", 100)
                AddInExecutionGuard.Pulse()
                Thread.Sleep(300)
                If pd IsNot Nothing Then pd.Close()
                pd = Nothing
                ShowTopMostMessage($"合并完成，共复制 {copied} 个工作表到新工作簿。", "工作表合并", MessageBoxIcon.Information)
                ' The copied sheets already sit in the new workbook, so closing the temporary
                ' source workbooks afterwards leaves the result in place.
                Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try

            Catch ex As Exception
                ' Any unexpected error closes the progress dialog and the temporary workbooks
                ' before reporting. Errors raised inside the inner Try have already run its
                ' Finally, so settings are back.
                Try
                    If pd IsNot Nothing Then pd.Close()
                Catch
                End Try
                Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                ShowTopMostMessage($"工作表合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        Private Shared Function BuildWorkbookCopyGroups(selectedSheets As List(Of WorkbookWorksheetSelection),
                                                        wbCache As Dictionary(Of String, Excel.Workbook),
                                                        includeHiddenWorksheets As Boolean) As List(Of WorkbookSheetCopyGroup)
            ' Builds one group per source workbook, in order of first appearance, with sheet names
            ' kept in selection order within each group. Selections A:S1, B:S1, A:S2 give [A: S1,
            ' S2] and [B: S1], so a workbook's sheets are copied together even if the user
            ' interleaved them. An empty cache gives no groups.
            Dim groups As New List(Of WorkbookSheetCopyGroup)()
            If selectedSheets Is Nothing OrElse wbCache Is Nothing OrElse wbCache.Count = 0 Then
                Return groups
            End If

            Dim groupMap As New Dictionary(Of String, WorkbookSheetCopyGroup)(StringComparer.OrdinalIgnoreCase)
            For Each ws In selectedSheets
                If ws Is Nothing Then Continue For
                ' Names are trimmed before lookup, and selections with a blank workbook path or
                ' sheet name are skipped.
                Dim wbFullName As String = If(ws.WorkbookFullName, "").Trim()
                Dim sheetName As String = If(ws.WorksheetName, "").Trim()
                If String.IsNullOrWhiteSpace(wbFullName) OrElse String.IsNullOrWhiteSpace(sheetName) Then Continue For

                Dim sourceWb As Excel.Workbook = Nothing
                ' A selection counts only if its workbook is open now, including the temporary
                ' ones opened above.
                If Not wbCache.TryGetValue(wbFullName, sourceWb) OrElse sourceWb Is Nothing Then Continue For

                Dim sourceSheet As Excel.Worksheet = Nothing
                Try
                    ' Looking up a missing sheet name throws. That is caught and the selection is
                    ' skipped, as is a sheet that is not a Worksheet.
                    sourceSheet = TryCast(sourceWb.Worksheets(sheetName), Excel.Worksheet)
                Catch
                    sourceSheet = Nothing
                End Try
                If sourceSheet Is Nothing Then Continue For

                ' -1 is Excel's xlSheetVisible, so both hidden states are skipped unless hidden
                ' sheets are requested. If Visible cannot be read, the sheet is treated as visible
                ' and kept.
                If Not includeHiddenWorksheets Then
                    Dim visible As Boolean = True
                    Try
                        visible = (CInt(sourceSheet.Visible) = -1)
                    Catch
                        visible = True
                    End Try
                    If Not visible Then Continue For
                End If

                Dim group As WorkbookSheetCopyGroup = Nothing
                ' The group map ignores case like the cache, so two spellings of the same path
                ' share one group.
                If Not groupMap.TryGetValue(wbFullName, group) Then
                    group = New WorkbookSheetCopyGroup() With {
                        .Workbook = sourceWb,
                        .WorkbookFullName = wbFullName
                    }
                    groupMap(wbFullName) = group
                    groups.Add(group)
                End If
                group.SheetNames.Add(sheetName)
            Next

            Return groups
        End Function

        Private Shared Function CopyWorkbookGroupSheets(app As Excel.Application,
                                                        group As WorkbookSheetCopyGroup,
                                                        ByRef targetWb As Excel.Workbook) As Integer
            ' Returns how many sheets this group added to targetWb, and fills targetWb ByRef the
            ' first time a copy creates it. The first group falls back to copying sheet by sheet
            ' when its batch copy creates no workbook; later groups fall back only when a batch
            ' copy throws and adds nothing.
            If app Is Nothing OrElse group Is Nothing OrElse group.Workbook Is Nothing OrElse
               group.SheetNames Is Nothing OrElse group.SheetNames.Count = 0 Then
                Return 0
            End If

            ' Copying without a destination sheet makes Excel put the copies in a new workbook but
            ' returns no reference to it. Open workbook identities are captured before the copy,
            ' and FindNewWorkbook picks the workbook that appears. Several names go through
            ' Worksheets(array).Copy as one operation.
            If targetWb Is Nothing Then
                Dim newWb As Excel.Workbook = Nothing
                Dim beforeCreateIds As HashSet(Of String) = CaptureWorkbookIdentities(app)
                Try
                    If group.SheetNames.Count = 1 Then
                        Dim singleWs As Excel.Worksheet = TryCast(group.Workbook.Worksheets(group.SheetNames(0)), Excel.Worksheet)
                        If singleWs Is Nothing Then Return 0
                        singleWs.Copy(Nothing, Nothing)
                    Else
                        Dim sheetNameArray() As Object = BuildSheetNameArray(group.SheetNames)
                        group.Workbook.Worksheets(sheetNameArray).Copy()
                    End If
                    newWb = FindNewWorkbook(app, beforeCreateIds)
                Catch
                    ' If the copy threw part way, a partly filled new workbook may exist; it is
                    ' found, closed without saving, and the group is retried sheet by sheet.
                    newWb = FindNewWorkbook(app, beforeCreateIds)
                    TryCloseWorkbook(newWb)
                    newWb = Nothing
                End Try

                If newWb IsNot Nothing Then
                    targetWb = newWb
                    ' The reported count is the new workbook's sheet count clamped between 1 and
                    ' the group size. For example, a group of 3 giving a workbook of 3 sheets
                    ' reports 3.
                    Return Math.Max(1, Math.Min(group.SheetNames.Count, GetWorksheetCount(targetWb)))
                End If

                ' No new workbook was found, so sheets are copied one at a time; that route can
                ' also create targetWb.
                Return CopyWorkbookGroupSheetsIndividually(app, group, targetWb)
            End If

            ' With a target in place, copies go after its last sheet and the count comes from the
            ' change in sheet count. For example, a target of 5 sheets that ends with 8 reports 3.
            Dim beforeCount As Integer = GetWorksheetCount(targetWb)
            Try
                If group.SheetNames.Count = 1 Then
                    Dim singleWs As Excel.Worksheet = TryCast(group.Workbook.Worksheets(group.SheetNames(0)), Excel.Worksheet)
                    If singleWs Is Nothing Then Return 0
                    singleWs.Copy(, targetWb.Worksheets(targetWb.Worksheets.Count))
                Else
                    Dim sheetNameArray() As Object = BuildSheetNameArray(group.SheetNames)
                    group.Workbook.Worksheets(sheetNameArray).Copy(After:=targetWb.Worksheets(targetWb.Worksheets.Count))
                End If
            Catch
                ' If the batch copy threw but some sheets still arrived, those are counted and no
                ' retry runs, so sheets are not duplicated. Only when nothing arrived does the
                ' per-sheet route run.
                Dim delta As Integer = Math.Max(0, GetWorksheetCount(targetWb) - beforeCount)
                If delta > 0 Then Return delta
                Return CopyWorkbookGroupSheetsIndividually(app, group, targetWb)
            End Try

            Return Math.Max(0, GetWorksheetCount(targetWb) - beforeCount)
        End Function

        Private Shared Function CopyWorkbookGroupSheetsIndividually(app As Excel.Application,
                                                                    group As WorkbookSheetCopyGroup,
                                                                    ByRef targetWb As Excel.Workbook) As Integer
            If app Is Nothing OrElse group Is Nothing OrElse group.Workbook Is Nothing OrElse
               group.SheetNames Is Nothing OrElse group.SheetNames.Count = 0 Then
                Return 0
            End If

            ' Copies sheets one at a time. Names that are blank or no longer found are skipped.
            ' Each success is measured by the change in worksheet count, so a failed copy adds 0.
            Dim copiedCount As Integer = 0
            For Each sheetName In group.SheetNames
                If String.IsNullOrWhiteSpace(sheetName) Then Continue For

                Dim sourceWs As Excel.Worksheet = Nothing
                Try
                    sourceWs = TryCast(group.Workbook.Worksheets(sheetName), Excel.Worksheet)
                Catch
                    sourceWs = Nothing
                End Try
                If sourceWs Is Nothing Then Continue For

                ' With no target yet, this sheet is copied into a new workbook using the same
                ' before-and-after identity check as the batch route. That sheet is then done, and
                ' later sheets take the append branch.
                If targetWb Is Nothing Then
                    Dim createdWb As Excel.Workbook = Nothing
                    Dim beforeCreateIds As HashSet(Of String) = CaptureWorkbookIdentities(app)
                    Try
                        sourceWs.Copy(Nothing, Nothing)
                        createdWb = FindNewWorkbook(app, beforeCreateIds)
                    Catch
                        createdWb = FindNewWorkbook(app, beforeCreateIds)
                        TryCloseWorkbook(createdWb)
                        createdWb = Nothing
                    End Try
                    If createdWb IsNot Nothing Then
                        targetWb = createdWb
                        copiedCount += 1
                    End If
                    Continue For
                End If

                Dim before As Integer = GetWorksheetCount(targetWb)
                Try
                    ' A failed append is ignored here; the count comparison below then adds 0 for
                    ' it.
                    sourceWs.Copy(, targetWb.Worksheets(targetWb.Worksheets.Count))
                Catch
                End Try
                copiedCount += Math.Max(0, GetWorksheetCount(targetWb) - before)
            Next

            Return copiedCount
        End Function

        Private Shared Function BuildSheetNameArray(sheetNames As List(Of String)) As Object()
            ' Worksheets(...) takes an Object array to address several sheets at once. VB sizes
            ' the array by its upper bound, hence Count - 1.
            Dim sheetNameArray(sheetNames.Count - 1) As Object
            For i As Integer = 0 To sheetNames.Count - 1
                sheetNameArray(i) = sheetNames(i)
            Next
            Return sheetNameArray
        End Function

        Private Shared Function CaptureWorkbookIdentities(app As Excel.Application) As HashSet(Of String)
            ' Takes a snapshot of the identities of every open workbook, ignoring case. Blank
            ' identities are not stored, and an error during the scan returns whatever was
            ' gathered so far.
            Dim identities As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If app Is Nothing Then Return identities

            Try
                Dim workbooks As Excel.Workbooks = app.Workbooks
                For i As Integer = 1 To workbooks.Count
                    Dim wb As Excel.Workbook = Nothing
                    Try
                        wb = workbooks(i)
                    Catch
                        wb = Nothing
                    End Try
                    If wb Is Nothing Then Continue For

                    Dim identity As String = GetWorkbookIdentity(wb)
                    If Not String.IsNullOrWhiteSpace(identity) Then identities.Add(identity)
                Next
            Catch
            End Try

            Return identities
        End Function

        Private Shared Function FindNewWorkbook(app As Excel.Application, knownWorkbookIds As HashSet(Of String)) As Excel.Workbook
            ' Returns the first open workbook whose identity is not in the snapshot, or Nothing
            ' when none is new or the scan fails. A Nothing snapshot is treated as empty, which
            ' makes the first identifiable workbook count as new.
            If app Is Nothing Then Return Nothing
            If knownWorkbookIds Is Nothing Then
                knownWorkbookIds = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If

            Try
                Dim workbooks As Excel.Workbooks = app.Workbooks
                For i As Integer = 1 To workbooks.Count
                    Dim wb As Excel.Workbook = Nothing
                    Try
                        wb = workbooks(i)
                    Catch
                        wb = Nothing
                    End Try
                    If wb Is Nothing Then Continue For

                    Dim identity As String = GetWorkbookIdentity(wb)
                    If Not String.IsNullOrWhiteSpace(identity) AndAlso Not knownWorkbookIds.Contains(identity) Then
                        Return wb
                    End If
                Next
            Catch
            End Try

            Return Nothing
        End Function

        Private Shared Function GetWorkbookIdentity(wb As Excel.Workbook) As String
            ' FullName is preferred; an unsaved workbook reports its name there, which still tells
            ' it apart from others. Name is the fallback, and "" is returned when neither can be
            ' read.
            If wb Is Nothing Then Return ""

            Dim fullName As String = ""
            Try
                fullName = If(wb.FullName, "").Trim()
            Catch
                fullName = ""
            End Try
            If Not String.IsNullOrWhiteSpace(fullName) Then Return fullName

            Try
                Return If(wb.Name, "").Trim()
            Catch
                Return ""
            End Try
        End Function

        Private Shared Function GetWorksheetCount(wb As Excel.Workbook) As Integer
            ' Nothing or an unreadable workbook counts as 0 sheets, which keeps the
            ' before-and-after differences well defined.
            If wb Is Nothing Then Return 0
            Try
                Return wb.Worksheets.Count
            Catch
                Return 0
            End Try
        End Function

        Private Shared Sub TryCloseWorkbook(wb As Excel.Workbook)
            ' Closes without saving and without a save prompt; used to discard a workbook left
            ' half-built by a failed copy.
            If wb Is Nothing Then Exit Sub
            Try
                wb.Close(False)
            Catch
            End Try
        End Sub

        ''' <summary>将所有选中工作表数据纵向合并到目标工作表（内部实现）</summary>
        Private Shared Function ApplyMergeToSheet(app As Excel.Application, selectedSheets As List(Of WorkbookWorksheetSelection),
                                                  targetWorksheetName As String, includeHeaderRow As Boolean,
                                                  addSourceWorksheetColumn As Boolean, includeHiddenWorksheets As Boolean,
                                                  tempWorkbookFullNames As List(Of String), Optional showCompletionMessage As Boolean = True,
                                                  Optional useFastMode As Boolean = False) As Excel.Worksheet
            ' Works in two phases: first it plans one CopyJob per sheet with data, plus at most
            ' one header job, touching no destination; then it creates a new workbook and writes
            ' the jobs one under another. It returns the target sheet, or Nothing after any
            ' message-reported stop.
            Dim pd As MergeProgressDialog = Nothing
            Dim tempOpenedWorkbookNames As New List(Of String)()
            Dim targetWs As Excel.Worksheet = Nothing
            Try
                ' These guards repeat ApplyMerge's because the public overloads call this method
                ' directly.
                If app Is Nothing Then Return Nothing
                If selectedSheets Is Nothing OrElse selectedSheets.Count = 0 Then
                    ShowTopMostMessage("请先选择要合并的工作表。", "工作表合并", MessageBoxIcon.Information)
                    Return Nothing
                End If

                pd = New MergeProgressDialog()
                pd.Show()

                ' The same open-if-not-already-open logic as the whole-workbook path; only paths
                ' opened here are recorded for closing at the end.
                If tempWorkbookFullNames IsNot Nothing AndAlso tempWorkbookFullNames.Count > 0 Then
                    For Each tempPath In tempWorkbookFullNames
                        If String.IsNullOrWhiteSpace(tempPath) Then Continue For

                        Dim alreadyOpen As Boolean = False
                        Try
                            For i As Integer = 1 To app.Workbooks.Count
                                Dim wb As Excel.Workbook = Nothing
                                Try : wb = app.Workbooks(i) : Catch : End Try
                                If wb Is Nothing Then Continue For
                                Dim wbFullName As String = ""
                                Try : wbFullName = If(wb.FullName, "") : Catch : End Try
                                If String.Equals(wbFullName, tempPath, StringComparison.OrdinalIgnoreCase) Then
                                    alreadyOpen = True
                                    Exit For
                                End If
                            Next
                        Catch
                        End Try

                        If Not alreadyOpen Then
                            Try
                                If app.Workbooks.Open(tempPath,
                                    , True) IsNot Nothing Then
                                    tempOpenedWorkbookNames.Add(tempPath)
                                End If
                            Catch
                            End Try
                        End If
                    Next
                End If

                pd.UpdateStatus("正在收集数据...", 0)
                AddInExecutionGuard.Pulse()

                ' Same full-path index as in the whole-workbook path; the selections below look up
                ' their workbooks here.
                Dim wbCache As New Dictionary(Of String, Excel.Workbook)(StringComparer.OrdinalIgnoreCase)
                Try
                    Dim wbsRef As Excel.Workbooks = app.Workbooks
                    For i As Integer = 1 To wbsRef.Count
                        Dim wb As Excel.Workbook = Nothing
                        Try : wb = wbsRef(i) : Catch : wb = Nothing : End Try
                        If wb Is Nothing Then Continue For
                        Dim wbFull As String = ""
                        Try : wbFull = If(wb.FullName, "") : Catch : wbFull = "" : End Try
                        If Not String.IsNullOrWhiteSpace(wbFull) AndAlso Not wbCache.ContainsKey(wbFull) Then
                            wbCache(wbFull) = wb
                        End If
                    Next
                Catch
                End Try

                ' headerWritten makes sure only the first sheet with data supplies the header row;
                ' headerJob keeps that job.
                Dim copyJobs As New List(Of CopyJob)()
                Dim headerJob As CopyJob = Nothing
                Dim headerWritten As Boolean = False

                ' Progress is measured over all selections, skipped ones included, so the bar
                ' moves at an even pace through the list.
                Dim totalSheets As Integer = selectedSheets.Count
                For si As Integer = 0 To totalSheets - 1
                    Dim ws As WorkbookWorksheetSelection = selectedSheets(si)
                    If ws Is Nothing Then Continue For

                    Dim wbName As String = If(ws.WorkbookName, "").Trim()
                    Dim wbFullName As String = If(ws.WorkbookFullName, "").Trim()
                    Dim wsName As String = If(ws.WorksheetName, "").Trim()
                    ' This path also needs the short workbook name, because it becomes part of the
                    ' source label.
                    If String.IsNullOrWhiteSpace(wbName) OrElse
                       String.IsNullOrWhiteSpace(wbFullName) OrElse
                       String.IsNullOrWhiteSpace(wsName) Then
                        Continue For
                    End If

                    Dim srcWb As Excel.Workbook = Nothing
                    If Not wbCache.TryGetValue(wbFullName, srcWb) OrElse srcWb Is Nothing Then Continue For

                    Dim srcWs As Excel.Worksheet = Nothing
                    Try
                        srcWs = TryCast(srcWb.Worksheets(wsName), Excel.Worksheet)
                    Catch
                        srcWs = Nothing
                    End Try
                    If srcWs Is Nothing Then Continue For

                    If Not includeHiddenWorksheets Then
                        Try
                            ' Sheets that are not xlSheetVisible are skipped. If reading Visible
                            ' fails, the empty Catch lets the sheet through.
                            If CInt(srcWs.Visible) <> -1 Then
                                Continue For
                            End If
                        Catch
                        End Try
                    End If

                    ' Collection fills 0-50 of the bar and the status updates every fifth
                    ' selection and on the last. With 12 selections it updates at positions 1, 6,
                    ' 11 and 12; position 6 shows CInt(6/12*50)=25.
                    Dim sheetProgress As Integer = CInt((si + 1) / totalSheets * 50)
                    If si Mod 5 = 0 OrElse si = totalSheets - 1 Then
                        pd.UpdateStatus($"收集数据：{si + 1}/{totalSheets} ({wbName}｜{wsName})", sheetProgress)
                        AddInExecutionGuard.Pulse()
                    End If

                    Dim usedLastRow As Long = 0
                    Dim usedLastCol As Long = 0

                    ' Searching "*" backwards from A1 wraps to the end of the sheet. By rows this
                    ' finds the last row with content; by columns it finds the last column, and
                    ' the two can come from different cells. Searching formulas counts formulas
                    ' that show blank. Content in B3 and E2 gives last row 3 and last column 5, so
                    ' the block is A1:E3.
                    Try
                        Dim lastCellRange As Excel.Range = srcWs.Cells.Find(
                                                           What:="*",
                                                           After:=srcWs.Cells(1, 1),
                                                           LookIn:=Excel.XlFindLookIn.xlFormulas,
                                                           LookAt:=Excel.XlLookAt.xlPart,
                                                           SearchOrder:=Excel.XlSearchOrder.xlByRows,
                                                           SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                        If lastCellRange IsNot Nothing Then usedLastRow = lastCellRange.Row
                        Dim lastColCell As Excel.Range = srcWs.Cells.Find(
                                                           What:="*",
                                                           After:=srcWs.Cells(1, 1),
                                                           LookIn:=Excel.XlFindLookIn.xlFormulas,
                                                           LookAt:=Excel.XlLookAt.xlPart,
                                                           SearchOrder:=Excel.XlSearchOrder.xlByColumns,
                                                           SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                        If lastColCell IsNot Nothing Then usedLastCol = lastColCell.Column
                    Catch
                    End Try

                    ' An empty sheet, where both searches return Nothing, yields no job.
                    If usedLastRow <= 0 OrElse usedLastCol <= 0 Then Continue For

                    Dim totalUsedRows As Integer = CInt(usedLastRow)
                    Dim totalUsedCols As Integer = CInt(usedLastCol)
                    Dim startRow As Integer = 1
                    Dim startCol As Integer = 1
                    Dim headerEndRow As Integer = 0

                    ' The header is row 1 of the first sheet with data, as wide as that sheet's
                    ' used columns. Its label fills the source column on the header row.
                    If includeHeaderRow AndAlso Not headerWritten Then
                        Dim headerRange As Excel.Range = Nothing
                        Try
                            headerRange = srcWs.Range(srcWs.Cells(startRow, startCol), srcWs.Cells(startRow, startCol + totalUsedCols - 1))
                        Catch
                            headerRange = Nothing
                        End Try

                        If headerRange IsNot Nothing Then
                            headerJob = New CopyJob() With {
                                .SourceRange = headerRange,
                                .DataRowCount = 1,
                                .ColCount = totalUsedCols,
                                .SourceLabel = "来源工作表",
                                .IsHeader = True
                            }
                            copyJobs.Add(headerJob)
                            headerWritten = True
                        End If
                    End If

                    ' With headers on, row 1 of every sheet is left out of the data, not just the
                    ' sheet that supplied the header. A sheet whose last used row is 10 gives rows
                    ' 2-10, so 9 data rows; a sheet with only row 1 gives none.
                    Dim dataStartRow As Integer = startRow
                    If includeHeaderRow Then dataStartRow = startRow + 1
                    Dim dataRowCount As Integer = totalUsedRows - (dataStartRow - startRow)
                    If dataRowCount <= 0 Then Continue For

                    Dim dataRange As Excel.Range = Nothing
                    Try
                        dataRange = srcWs.Range(srcWs.Cells(dataStartRow, startCol), srcWs.Cells(startRow + totalUsedRows - 1, startCol + totalUsedCols - 1))
                    Catch
                        dataRange = Nothing
                    End Try
                    If dataRange Is Nothing Then Continue For

                    ' The label joins workbook and sheet names; it fills the source column for
                    ' every row of this job.
                    Dim sourceLabel As String = $"{wbName}｜{wsName}"
                    copyJobs.Add(New CopyJob() With {
                        .SourceRange = dataRange,
                        .DataRowCount = dataRowCount,
                        .ColCount = totalUsedCols,
                        .SourceLabel = sourceLabel,
                        .IsHeader = False
                    })
                Next

                ' Nothing to write: the method returns before changing any application setting and
                ' closes the temporary workbooks.
                If copyJobs.Count = 0 Then
                    If pd IsNot Nothing Then pd.Close()
                    ShowTopMostMessage("没有可合并的数据。", "工作表合并", MessageBoxIcon.Information)
                    Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                    Return Nothing
                End If

                pd.UpdateStatus("正在创建目标工作簿...", 52)
                AddInExecutionGuard.Pulse()

                Dim finalTargetName As String = If(targetWorksheetName, "").Trim()
                If String.IsNullOrWhiteSpace(finalTargetName) Then finalTargetName = "合并结果"
                ' The name is cleaned to Excel's sheet-name rules before use, so renaming the
                ' target is less likely to fail.
                finalTargetName = MakeValidWorksheetName(finalTargetName)

                Dim screenUpdating As Boolean = True
                Dim enableEvents As Boolean = True
                Dim originalCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                ' The status bar value is saved along with the other settings and restored in
                ' Finally.
                Dim originalStatusBar As Object = Nothing
                Dim displayAlerts As Boolean = True

                Try
                    Try : screenUpdating = app.ScreenUpdating : Catch : End Try
                    Try : enableEvents = app.EnableEvents : Catch : End Try
                    Try : originalCalculation = app.Calculation : Catch : End Try
                    Try : originalStatusBar = app.StatusBar : Catch : End Try
                    Try : displayAlerts = app.DisplayAlerts : Catch : End Try

                    Try : app.ScreenUpdating = False : Catch : End Try
                    Try : app.EnableEvents = False : Catch : End Try
                    Try : app.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try
                    Try : app.DisplayAlerts = False : Catch : End Try

                    Dim newWb As Excel.Workbook = Nothing
                    ' Results always go into a fresh workbook; existing workbooks receive nothing.
                    Try
                        newWb = app.Workbooks.Add()
                    Catch
                        newWb = Nothing
                    End Try

                    If newWb Is Nothing Then
                        If pd IsNot Nothing Then pd.Close()
                        ShowTopMostMessage("新建工作簿失败。", "工作表合并", MessageBoxIcon.Warning)
                        Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                        Return Nothing
                    End If

                    ' The new workbook's first sheet is reused and renamed. If a rename fails it
                    ' keeps its default name. CreateNewWorksheet is used only when no first sheet
                    ' can be obtained.
                    Try
                        targetWs = TryCast(newWb.Worksheets(1), Excel.Worksheet)
                    Catch
                        targetWs = Nothing
                    End Try

                    If targetWs Is Nothing Then
                        targetWs = CreateNewWorksheet(newWb, finalTargetName)
                    Else
                        Try : targetWs.Name = finalTargetName : Catch : End Try
                    End If

                    ' Returning here still runs the Finally below, so settings are restored after
                    ' the progress dialog and temporary workbooks are closed.
                    If targetWs Is Nothing Then
                        If pd IsNot Nothing Then pd.Close()
                        ShowTopMostMessage("创建目标工作表失败。", "工作表合并", MessageBoxIcon.Warning)
                        Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                        Return Nothing
                    End If

                    ' With a source column, data starts in column B and column A is left for the
                    ' labels.
                    Dim targetStartCol As Integer = 1
                    If addSourceWorksheetColumn Then targetStartCol = 2

                    ' Each job is written at writeRow, which then moves down by the job's row
                    ' count; the header job counts 1. A header plus jobs of 9 and 4 rows fill rows
                    ' 1, 2-10 and 11-14, leaving writeRow at 15.
                    Dim writeRow As Integer = 1
                    Dim maxColEnd As Integer = 0
                    Dim sourceColumnEntries As New List(Of SourceColumnEntry)()

                    Dim totalJobs As Integer = copyJobs.Count
                    For ji As Integer = 0 To totalJobs - 1
                        Dim job As CopyJob = copyJobs(ji)
                        ' The write phase fills 55-90 of the bar, updating every fifth job and on
                        ' the last.
                        Dim copyProgress As Integer = 55 + CInt((ji + 1) / totalJobs * 35)
                        If ji Mod 5 = 0 OrElse ji = totalJobs - 1 Then
                            Dim progressText As String = If(useFastMode, $"极速写入：{ji + 1}/{totalJobs}", $"写入数据：{ji + 1}/{totalJobs}")
                            pd.UpdateStatus(progressText, copyProgress)
                            AddInExecutionGuard.Pulse()
                        End If
                        WriteJobToTargetSheet(targetWs, writeRow, targetStartCol, job, useFastMode, app)

                        ' The row span of each job is recorded here so column A can be filled in a
                        ' single write after all jobs are placed.
                        If addSourceWorksheetColumn Then
                            sourceColumnEntries.Add(New SourceColumnEntry() With {
                                .StartRow = writeRow,
                                .RowCount = job.DataRowCount,
                                .Text = job.SourceLabel
                            })
                        End If

                        ' maxColEnd tracks the right edge of the widest job. Fast mode uses it to
                        ' bold the header row across the full width.
                        Dim colEnd As Integer = targetStartCol + job.ColCount - 1
                        If colEnd > maxColEnd Then maxColEnd = colEnd

                        writeRow += job.DataRowCount
                    Next

                    If addSourceWorksheetColumn AndAlso sourceColumnEntries.Count > 0 Then
                        pd.UpdateStatus("写入来源列...", 92)
                        AddInExecutionGuard.Pulse()

                        ' Builds a rows-by-1 array, whose upper bounds are lastDataRow-1 and 0,
                        ' and assigns it in one Value2 call instead of cell by cell. Continuing
                        ' the example, lastDataRow is 14: row 1 gets the header label, rows 2-10
                        ' the first job's label and rows 11-14 the second's. The row0 check keeps
                        ' every entry inside the array.
                        Dim lastDataRow As Integer = writeRow - 1
                        If lastDataRow > 0 Then
                            Dim sourceColArr(lastDataRow - 1, 0) As Object
                            For Each entry In sourceColumnEntries
                                For rr As Integer = 0 To entry.RowCount - 1
                                    Dim row0 As Integer = entry.StartRow - 1 + rr
                                    If row0 >= 0 AndAlso row0 < lastDataRow Then
                                        sourceColArr(row0, 0) = entry.Text
                                    End If
                                Next
                            Next
                            Try
                                Dim srcCol As Excel.Range = targetWs.Range(targetWs.Cells(1, 1), targetWs.Cells(lastDataRow, 1))
                                srcCol.Value2 = sourceColArr
                            Catch
                            End Try

                            Try
                                ' Only A1 is bolded here, since it holds the header label for the
                                ' source column.
                                If includeHeaderRow Then targetWs.Cells(1, 1).Font.Bold = True
                            Catch
                            End Try
                        End If
                    End If

                    ' Fast mode copies values only, so the source header's formatting is lost; row
                    ' 1 is bolded up to maxColEnd instead. Normal mode copies formats along with
                    ' the data.
                    If useFastMode Then
                        If includeHeaderRow AndAlso maxColEnd > 0 Then
                            Try
                                targetWs.Range(targetWs.Cells(1, 1), targetWs.Cells(1, maxColEnd)).Font.Bold = True
                            Catch
                            End Try
                        End If
                    End If

                    pd.UpdateStatus("美化表格...", 96)
                    AddInExecutionGuard.Pulse()

                    Try
                        ' writeRow - 1 is the last written row, which limits row autofit.
                        FormatTargetSheet(targetWs, writeRow - 1, addSourceWorksheetColumn, useFastMode)
                    Catch
                    End Try

                    ' The result sheet is activated with A1 selected.
                    Try
                        targetWs.Activate()
                        targetWs.Cells(1, 1).Select()
                    Catch
                    End Try
                Finally
                    ' Restores every saved setting, including the status bar, whether the write
                    ' phase ended normally, returned early or threw.
                    Try : app.CutCopyMode = False : Catch : End Try
                    Try : app.DisplayAlerts = displayAlerts : Catch : End Try
                    Try : app.ScreenUpdating = screenUpdating : Catch : End Try
                    Try : app.EnableEvents = enableEvents : Catch : End Try
                    Try : app.Calculation = originalCalculation : Catch : End Try
                    Try : app.StatusBar = originalStatusBar : Catch : End Try
                End Try

                ' Only the successful path gets here, after settings are restored. The final
                ' message is optional, but the temporary workbooks are always closed.
                pd.UpdateStatus("合并完成！", 100)
                AddInExecutionGuard.Pulse()
                Thread.Sleep(300)
                If pd IsNot Nothing Then pd.Close()
                pd = Nothing
                If showCompletionMessage Then
                    ShowTopMostMessage("合并完成。", "工作表合并", MessageBoxIcon.Information)
                End If
                ' Temporary workbooks are closed here and on every early or failed exit. The
                ' result holds its own copies or values.
                Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                ' The returned sheet lives in a new, unsaved workbook.
                Return targetWs

            Catch ex As Exception
                ' Any error closes the progress dialog and the temporary workbooks, shows the
                ' message, and returns Nothing so callers can tell it failed.
                Try
                    If pd IsNot Nothing Then pd.Close()
                Catch
                End Try
                Try : CloseTempWorkbooks(app, tempOpenedWorkbookNames) : Catch : End Try
                ShowTopMostMessage($"工作表合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
                Return Nothing
            End Try
        End Function

        Private Shared Sub WriteJobToTargetSheet(targetWs As Excel.Worksheet, writeRow As Integer, targetStartCol As Integer,
                                                 job As CopyJob, useFastMode As Boolean, app As Excel.Application)
            ' Fast mode reads the source block's Value2 and assigns it to a destination of the
            ' same size, DataRowCount by ColCount; this carries values and formula results but no
            ' formats or formulas. Normal mode uses Range.Copy to a single top-left cell, which
            ' carries formats and formulas, and clears CutCopyMode after each job. Errors are
            ' swallowed, and the caller still advances writeRow, so the rows stay reserved for
            ' that job.
            If targetWs Is Nothing OrElse job Is Nothing OrElse job.SourceRange Is Nothing Then Return

            If useFastMode Then
                Try
                    Dim destRange As Excel.Range = targetWs.Range(
                                                       targetWs.Cells(writeRow, targetStartCol),
                                                       targetWs.Cells(writeRow + job.DataRowCount - 1, targetStartCol + job.ColCount - 1))
                    Dim srcArr As Object = job.SourceRange.Value2
                    destRange.Value2 = srcArr
                Catch
                End Try
            Else
                Try
                    Dim destRange As Excel.Range = targetWs.Cells(writeRow, targetStartCol)
                    job.SourceRange.Copy(destRange)
                Catch
                End Try
                Try : app.CutCopyMode = False : Catch : End Try
            End If
        End Sub

        Private Shared Sub ShowTopMostMessage(text As String, caption As String, icon As MessageBoxIcon)
            ' Every message in this module goes through here with an OK button only.
            WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
        End Sub

        ' 收尾格式化
        Private Shared Sub FormatTargetSheet(ws As Excel.Worksheet, totalRows As Integer, hasSourceColumn As Boolean, Optional useFastMode As Boolean = False)
            ' Fixed widths go to ten columns starting after the source column. With a source
            ' column they land on columns 2-11; without one, on 1-10. The source column is
            ' auto-fitted to its labels. Row heights are auto-fitted only outside fast mode and
            ' only for rows 1 to totalRows.
            If ws Is Nothing OrElse totalRows <= 0 Then Return

            Dim shift As Integer = If(hasSourceColumn, 1, 0)
            Dim widths() As Double = {4.5, 11.5, 15.5, 26.0, 8.5, 9.0, 9.0, 10.0, 10.0, 10.0}
            For i As Integer = 0 To widths.Length - 1
                Dim targetCol As Integer = shift + 1 + i
                Try
                    CType(ws.Columns(targetCol), Excel.Range).ColumnWidth = widths(i)
                Catch
                End Try
            Next

            If hasSourceColumn Then
                Try
                    CType(ws.Columns(1), Excel.Range).EntireColumn.AutoFit()
                Catch
                End Try
            End If

            If Not useFastMode Then
                Try
                    ws.Range(ws.Cells(1, 1), ws.Cells(totalRows, 1)).EntireRow.AutoFit()
                Catch
                End Try
            End If
        End Sub

        ' 关闭临时工作簿
        Private Shared Sub CloseTempWorkbooks(app As Excel.Application, tempWorkbookFullNames As List(Of String))
            ' Closes, without saving, each listed path that is still open, matching FullName while
            ' ignoring case. Paths already closed are skipped, so calling this more than once does
            ' no harm.
            If app Is Nothing OrElse tempWorkbookFullNames Is Nothing OrElse tempWorkbookFullNames.Count = 0 Then Return

            For Each rawPath In tempWorkbookFullNames
                Dim path As String = If(rawPath, "").Trim()
                If String.IsNullOrWhiteSpace(path) Then Continue For

                Dim wb As Excel.Workbook = Nothing
                Try
                    Dim wbsRef As Excel.Workbooks = app.Workbooks
                    For i As Integer = 1 To wbsRef.Count
                        Dim candidate As Excel.Workbook = Nothing
                        Try : candidate = wbsRef(i) : Catch : candidate = Nothing : End Try
                        If candidate Is Nothing Then Continue For
                        Dim cFull As String = ""
                        Try : cFull = If(candidate.FullName, "") : Catch : cFull = "" : End Try
                        If String.Equals(cFull, path, StringComparison.OrdinalIgnoreCase) Then
                            wb = candidate
                            Exit For
                        End If
                    Next
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Try
                    wb.Close(False)
                Catch
                End Try
            Next
        End Sub

        ' 创建目标工作表
        Private Shared Function CreateNewWorksheet(wb As Excel.Workbook, baseName As String) As Excel.Worksheet
            ' Finds a sheet name not yet used in the workbook, then adds a sheet after the last
            ' one and names it. A failed rename leaves Excel's default name; Nothing is returned
            ' only when no sheet could be added.
            If wb Is Nothing Then Return Nothing

            Dim baseTitle As String = If(baseName, "合并结果").Trim()
            If String.IsNullOrWhiteSpace(baseTitle) Then baseTitle = "合并结果"
            baseTitle = MakeValidWorksheetName(baseTitle)

            Dim candidate As String = baseTitle
            Dim idx As Integer = 1
            Do While WorksheetExists(wb, candidate)
                idx += 1
                ' Each retry cuts the base so that base plus "_" plus the number stays within 31
                ' characters. For a 31-character base, the second try keeps 29 characters and adds
                ' "_2".
                candidate = MakeValidWorksheetName(baseTitle.Substring(0, Math.Min(baseTitle.Length, 30 - idx.ToString().Length)) & "_" & idx.ToString())
            Loop

            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = TryCast(wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)
            Catch
                ws = Nothing
            End Try

            If ws Is Nothing Then Return Nothing

            Try
                ws.Name = candidate
            Catch
            End Try

            Return ws
        End Function

        ' 检查工作表是否存在
        Private Shared Function WorksheetExists(wb As Excel.Workbook, wsName As String) As Boolean
            ' Looking up a missing name throws, which is reported as False; name matching follows
            ' Excel's own lookup rules.
            If wb Is Nothing OrElse String.IsNullOrWhiteSpace(wsName) Then Return False
            Try
                Return TypeOf wb.Worksheets(wsName) Is Excel.Worksheet
            Catch
                Return False
            End Try
        End Function

        ' 使工作表名符合要求
        Private Shared Function MakeValidWorksheetName(input As String) As String
            ' Replaces the characters Excel forbids in sheet names and cuts the result to Excel's
            ' 31-character limit. "Q1/Q2 [A]" becomes "Q1_Q2 _A_", and a blank input becomes the
            ' default name.
            Dim name As String = If(input, "").Trim()
            If String.IsNullOrWhiteSpace(name) Then name = "合并结果"

            Dim invalidChars() As Char = {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
            For Each ch As Char In invalidChars
                name = name.Replace(ch, "_"c)
            Next

            If name.Length > 31 Then name = name.Substring(0, 31)
            Return name
        End Function

    End Class
End Namespace
