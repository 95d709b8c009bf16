' Rolls open Excel workbooks back to an undo snapshot, either by rebuilding a workbook's sheets
' and defined names from a backup workbook or by rewriting only cell contents into matching
' sheets. Row-insert records are reverted by deleting the inserted rows from the bottom up and
' regrouping the parent's previous children. Application UI settings and the active workbook and
' sheet are captured and suspended before snapshot work. They are put back afterwards by passing
' the captured state object to the matching restore method. Almost every COM call is wrapped so
' that one failing property skips only that step. Only the missing-snapshot and failed-copy or
' failed-clear cases throw InvalidOperationException.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport
    Private Shared Sub ReplaceWorkbookSheets(targetWorkbook As Workbook, backupWorkbook As Workbook)
        If targetWorkbook Is Nothing OrElse backupWorkbook Is Nothing Then
            Return
        End If

        ' The placeholder is needed because Excel refuses to delete a workbook's last sheet; it
        ' keeps the target non-empty while every original sheet is removed.
        Dim tempSheet As Worksheet = Nothing
        Try
            tempSheet = TryCast(targetWorkbook.Worksheets.Add(Before:=targetWorkbook.Worksheets(1)), Worksheet)
        Catch
            tempSheet = Nothing
        End Try

        If tempSheet Is Nothing Then
            Throw New InvalidOperationException("鏃犳硶涓烘挙鍥炴搷浣滃垱寤轰复鏃跺伐浣滆〃銆?")
        End If

        Try
            ' A naming failure is ignored; the placeholder then keeps Excel's default name, which
            ' is still deleted at the end.
            tempSheet.Name = BuildUniquePlaceholderName(targetWorkbook)
        Catch
        End Try

        DeleteAllSheetsExcept(targetWorkbook, tempSheet)

        Dim sheetCount As Integer = 0
        Try
            sheetCount = backupWorkbook.Sheets.Count
        Catch
            sheetCount = 0
        End Try
        ' Throwing here leaves the target holding only the placeholder sheet, so callers must
        ' treat this as a failed restore.
        If sheetCount <= 0 Then
            Throw New InvalidOperationException("撤回快照中未包含可恢复的工作表。")
        End If

        ' Sheets is used rather than Worksheets so chart sheets are copied too; the index is
        ' 1-based as in Excel.
        For sheetIndex As Integer = 1 To sheetCount
            Dim backupSheet As Object = Nothing
            Try
                backupSheet = backupWorkbook.Sheets(sheetIndex)
            Catch
                backupSheet = Nothing
            End Try

            If backupSheet Is Nothing Then
                Continue For
            End If

            Try
                ' Appending each copy after the current last sheet reproduces the backup's order
                ' behind the placeholder, which sits at position 1.
                backupSheet.Copy(After:=targetWorkbook.Sheets(targetWorkbook.Sheets.Count))
            Catch ex As Exception
                Throw New InvalidOperationException("复制撤回快照工作表失败：" & ex.Message, ex)
            End Try
        Next

        Try
            ' References to sheets copied later were written as links to the backup workbook; they
            ' are pointed back at the target workbook so they resolve to its own sheets.
            targetWorkbook.ChangeLink(Name:=backupWorkbook.FullName, NewName:=targetWorkbook.FullName, Type:=XlLinkType.xlLinkTypeExcelLinks)
        Catch
        End Try

        ' Done last so the workbook is never left without a sheet; by now the copied sheets exist.
        Try
            tempSheet.Delete()
        Catch
        End Try
    End Sub

    Private Shared Sub RestoreWorkbookNames(targetWorkbook As Workbook, backupWorkbook As Workbook)
        If targetWorkbook Is Nothing OrElse backupWorkbook Is Nothing Then
            Return
        End If

        ' Names are collected before any deletion so the live Names collection is not modified
        ' while it is being enumerated.
        Dim existingNames As New List(Of Name)()

        Try
            For Each nameItem As Object In targetWorkbook.Names
                Dim existingName As Name = TryCast(nameItem, Name)
                If existingName IsNot Nothing Then
                    existingNames.Add(existingName)
                End If
            Next
        Catch
        End Try

        For Each existingName As Name In existingNames
            Try
                existingName.Delete()
            Catch
            End Try
        Next

        Try
            For Each backupItem As Object In backupWorkbook.Names
                Dim backupName As Name = TryCast(backupItem, Name)
                If backupName Is Nothing Then
                    Continue For
                End If

                ' Defaults keep a failed read from skipping the name silently only when both text
                ' fields are empty; visibility falls back to True.
                Dim nameText As String = ""
                Dim refersToText As String = ""
                Dim isVisible As Boolean = True

                Try
                    nameText = backupName.Name
                Catch
                    nameText = ""
                End Try

                Try
                    refersToText = CStr(backupName.RefersTo)
                Catch
                    refersToText = ""
                End Try

                Try
                    isVisible = backupName.Visible
                Catch
                    isVisible = True
                End Try

                If String.IsNullOrWhiteSpace(nameText) OrElse String.IsNullOrWhiteSpace(refersToText) Then
                    Continue For
                End If

                Try
                    ' Only the name and its RefersTo text are passed; every other optional
                    ' argument is Missing.Value so Excel applies its defaults. Visibility is set
                    ' afterwards on the returned object.
                    Dim restoredName As Name = targetWorkbook.Names.Add(
                        Name:=nameText,
                        RefersTo:=refersToText,
                        Visible:=Missing.Value,
                        MacroType:=Missing.Value,
                        ShortcutKey:=Missing.Value,
                        Category:=Missing.Value,
                        NameLocal:=Missing.Value,
                        RefersToLocal:=Missing.Value,
                        CategoryLocal:=Missing.Value,
                        RefersToR1C1:=Missing.Value,
                        RefersToR1C1Local:=Missing.Value)

                    If restoredName IsNot Nothing Then
                        Try
                            restoredName.Visible = isVisible
                        Catch
                        End Try
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Shared Sub CloseNewWorkbooks(app As Excel.Application, snapshot As WorkbookUndoSnapshot)
        If app Is Nothing OrElse snapshot Is Nothing Then
            Return
        End If

        ' Every user workbook the snapshot does not record as already open is closed without
        ' saving, discarding anything opened after the snapshot.
        Dim currentWorkbooks As List(Of Workbook) = GetUserWorkbooks(app)
        For Each workbook As Workbook In currentWorkbooks
            If WorkbookWasAlreadyOpen(snapshot, workbook) Then
                Continue For
            End If

            Try
                workbook.Close(SaveChanges:=False)
            Catch
            End Try
        Next
    End Sub

    Private Shared Function CaptureSnapshotPreparationUiState(app As Excel.Application) As SnapshotPreparationUiState
        Dim state As New SnapshotPreparationUiState()
        If app Is Nothing Then
            Return state
        End If

        Try
            ' Each Has flag tells the restore method that this setting was captured and should be
            ' written back.
            state.HasScreenUpdating = True
            state.ScreenUpdating = app.ScreenUpdating
        Catch
        End Try

        Try
            state.HasEnableEvents = True
            state.EnableEvents = app.EnableEvents
        Catch
        End Try

        Try
            state.HasDisplayAlerts = True
            state.DisplayAlerts = app.DisplayAlerts
        Catch
        End Try

        Try
            state.ActiveWorkbook = app.ActiveWorkbook
        Catch
            state.ActiveWorkbook = Nothing
        End Try

        Try
            state.ActiveSheetName = GetActiveSheetName(state.ActiveWorkbook)
        Catch
            state.ActiveSheetName = ""
        End Try

        ' Screen updating, events and alerts are switched off only after their old values are
        ' saved, so the restore can return them. Alerts off also suppresses Excel's
        ' delete-confirmation prompts during sheet replacement.
        Try
            app.ScreenUpdating = False
        Catch
        End Try

        Try
            app.EnableEvents = False
        Catch
        End Try

        Try
            app.DisplayAlerts = False
        Catch
        End Try

        Return state
    End Function

    Private Shared Sub RestoreSnapshotPreparationUiState(app As Excel.Application, state As SnapshotPreparationUiState)
        If app Is Nothing OrElse state Is Nothing Then
            Return
        End If

        ' Activation runs before screen updating is restored, so the user sees only the final
        ' selection.
        Try
            If state.ActiveWorkbook IsNot Nothing Then
                state.ActiveWorkbook.Activate()
            End If
        Catch
        End Try

        If state.ActiveWorkbook IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(state.ActiveSheetName) Then
            Try
                Dim activeSheet As Object = state.ActiveWorkbook.Sheets(state.ActiveSheetName)
                If activeSheet IsNot Nothing Then
                    ' The Sheets collection may return a worksheet or a chart sheet, so Activate
                    ' is called late-bound rather than through the Worksheet type.
                    CallByName(activeSheet, "Activate", CallType.Method)
                End If
            Catch
            End Try
        End If

        Try
            If state.HasDisplayAlerts Then
                app.DisplayAlerts = state.DisplayAlerts
            End If
        Catch
        End Try

        Try
            If state.HasEnableEvents Then
                app.EnableEvents = state.EnableEvents
            End If
        Catch
        End Try

        Try
            If state.HasScreenUpdating Then
                app.ScreenUpdating = state.ScreenUpdating
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True only when the snapshot holds at least one structural record; a Nothing or empty list
    ''' means there is no row-level undo to apply.
    ''' </summary>
    Private Shared Function HasQuotaStructuralUndo(snapshot As WorkbookUndoSnapshot) As Boolean
        Return snapshot IsNot Nothing AndAlso
            snapshot.QuotaStructuralUndoRecords IsNot Nothing AndAlso
            snapshot.QuotaStructuralUndoRecords.Count > 0
    End Function

    Private Shared Sub ApplyQuotaStructuralUndoSnapshot(snapshot As WorkbookUndoSnapshot)
        If snapshot Is Nothing OrElse snapshot.QuotaStructuralUndoRecords Is Nothing Then
            Return
        End If

        Dim orderedRecords As New List(Of QuotaStructuralUndoRecord)(snapshot.QuotaStructuralUndoRecords)
        ' Sorts by InsertedRow descending, then ParentRow descending, with Nothing records last.
        ' Deleting bottom rows first keeps earlier records' row numbers valid. With inserts at
        ' rows 10 and 5, row 10 goes first and row 5 is still row 5. In the reverse order, row 10
        ' would have shifted to 9.
        orderedRecords.Sort(Function(left As QuotaStructuralUndoRecord, right As QuotaStructuralUndoRecord)
            If left Is Nothing AndAlso right Is Nothing Then
                Return 0
            End If
            If left Is Nothing Then
                Return 1
            End If
            If right Is Nothing Then
                Return -1
            End If

            Dim insertedRowCompare As Integer = right.InsertedRow.CompareTo(left.InsertedRow)
            If insertedRowCompare <> 0 Then
                Return insertedRowCompare
            End If

            Return right.ParentRow.CompareTo(left.ParentRow)
        End Function)

        For Each record As QuotaStructuralUndoRecord In orderedRecords
            ApplyQuotaStructuralUndoRecord(record)
        Next
    End Sub

    Private Shared Sub ApplyQuotaStructuralUndoRecord(record As QuotaStructuralUndoRecord)
        If record Is Nothing OrElse record.SourceWorkbook Is Nothing Then
            Return
        End If

        Dim worksheet As Worksheet = FindQuotaUndoTargetWorksheet(record)
        If worksheet Is Nothing Then
            LogUndoLine("skip quota structural undo for missing worksheet: " & (If(record.SheetCodeName, record.SheetName)))
            Return
        End If

        ' Example: ParentRow 4, PreviousLastChildRow 7, InsertedRow 8 gives children 5 to 8.
        ' Grouping on 5 to 8 is cleared, row 8 is deleted, and grouping is reapplied for parent 4
        ' through row 7.
        Dim firstChildRow As Integer = record.ParentRow + 1
        Dim lastChildRow As Integer = Math.Max(record.InsertedRow, record.PreviousLastChildRow)
        If lastChildRow >= firstChildRow Then
            ClearQuotaGroupingForUndo(worksheet, record.ParentRow, firstChildRow, lastChildRow)
        End If

        DeleteWorksheetRowForUndo(worksheet, record.InsertedRow)

        ' When PreviousLastChildRow is not above ParentRow, for example 0 or equal to it, the
        ' parent had no children before the insert, so no grouping is rebuilt.
        If record.PreviousLastChildRow > record.ParentRow Then
            ApplyQuotaGroupingForUndo(worksheet, record.ParentRow, record.PreviousLastChildRow)
        End If
    End Sub

    Private Shared Sub RestoreWorkbookActivation(snapshot As WorkbookUndoSnapshot)
        If snapshot Is Nothing OrElse snapshot.Backups Is Nothing OrElse snapshot.Backups.Count = 0 Then
            Return
        End If

        ' The first backup is treated as the primary one whose workbook and sheet are brought to
        ' the front.
        Dim primaryBackup As WorkbookBackupItem = snapshot.Backups(0)
        If primaryBackup Is Nothing OrElse primaryBackup.SourceWorkbook Is Nothing Then
            Return
        End If

        Try
            primaryBackup.SourceWorkbook.Activate()
        Catch
        End Try

        If Not String.IsNullOrWhiteSpace(primaryBackup.ActiveSheetName) Then
            Try
                Dim activeSheet As Object = primaryBackup.SourceWorkbook.Sheets(primaryBackup.ActiveSheetName)
                If activeSheet IsNot Nothing Then
                    CallByName(activeSheet, "Activate", CallType.Method)
                End If
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub RestoreWorkbookContents(targetWorkbook As Workbook, backupWorkbook As Workbook)
        If targetWorkbook Is Nothing OrElse backupWorkbook Is Nothing Then
            Return
        End If

        Dim sheetCount As Integer = 0
        Try
            ' Worksheets rather than Sheets is used, so chart sheets are not part of the
            ' contents-only restore.
            sheetCount = backupWorkbook.Worksheets.Count
        Catch
            sheetCount = 0
        End Try
        If sheetCount <= 0 Then
            Throw New InvalidOperationException("撤回快照中未包含可恢复的工作表。")
        End If

        For sheetIndex As Integer = 1 To sheetCount
            Dim backupSheet As Worksheet = Nothing
            Try
                backupSheet = TryCast(backupWorkbook.Worksheets(sheetIndex), Worksheet)
            Catch
                backupSheet = Nothing
            End Try
            If backupSheet Is Nothing Then
                Continue For
            End If

            ' A backup sheet with no counterpart is logged and skipped, so the remaining sheets
            ' are still restored.
            Dim targetSheet As Worksheet = FindMatchingWorksheet(targetWorkbook, backupSheet, sheetIndex)
            If targetSheet Is Nothing Then
                LogUndoLine("skip silent undo for missing worksheet: index=" & sheetIndex.ToString())
                Continue For
            End If

            RestoreWorksheetContents(targetSheet, backupSheet)
        Next
    End Sub

    ''' <summary>
    ''' Matching tries the code name first, then the tab name, then the same 1-based position. A
    ''' sheet renamed since the snapshot is therefore still found through its code name.
    ''' </summary>
    Private Shared Function FindMatchingWorksheet(targetWorkbook As Workbook, backupSheet As Worksheet, sheetIndex As Integer) As Worksheet
        If targetWorkbook Is Nothing OrElse backupSheet Is Nothing Then
            Return Nothing
        End If

        Dim backupCodeName As String = GetWorksheetCodeName(backupSheet)
        If Not String.IsNullOrWhiteSpace(backupCodeName) Then
            Dim matchedByCodeName As Worksheet = FindWorksheetByCodeName(targetWorkbook, backupCodeName)
            If matchedByCodeName IsNot Nothing Then
                Return matchedByCodeName
            End If
        End If

        Dim backupName As String = GetWorksheetName(backupSheet)
        If Not String.IsNullOrWhiteSpace(backupName) Then
            Try
                Dim matchedByName As Worksheet = TryCast(targetWorkbook.Worksheets(backupName), Worksheet)
                If matchedByName IsNot Nothing Then
                    Return matchedByName
                End If
            Catch
            End Try
        End If

        Try
            Return TryCast(targetWorkbook.Worksheets(sheetIndex), Worksheet)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function FindWorksheetByCodeName(workbook As Workbook, codeName As String) As Worksheet
        If workbook Is Nothing OrElse String.IsNullOrWhiteSpace(codeName) Then
            Return Nothing
        End If

        Try
            For Each worksheetItem As Object In workbook.Worksheets
                Dim worksheet As Worksheet = TryCast(worksheetItem, Worksheet)
                If worksheet Is Nothing Then
                    Continue For
                End If

                ' The comparison is ordinal and case-insensitive; the first worksheet that matches
                ' wins.
                If String.Equals(GetWorksheetCodeName(worksheet), codeName, StringComparison.OrdinalIgnoreCase) Then
                    Return worksheet
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Sub RestoreWorksheetContents(targetSheet As Worksheet, backupSheet As Worksheet)
        If targetSheet Is Nothing OrElse backupSheet Is Nothing Then
            Return
        End If

        Dim targetBounds As WorksheetContentBounds = GetWorksheetContentBounds(targetSheet)
        Dim backupBounds As WorksheetContentBounds = GetWorksheetContentBounds(backupSheet)
        If targetBounds Is Nothing AndAlso backupBounds Is Nothing Then
            Return
        End If

        ' Starting at Integer.MaxValue and 0 lets Min and Max take the union of whichever bounds
        ' exist. Example: target rows 2 to 20 and columns 1 to 5, with backup rows 1 to 10 and
        ' columns 1 to 8. The cleared block is then rows 1 to 20 by columns 1 to 8.
        Dim clearFirstRow As Integer = Integer.MaxValue
        Dim clearFirstColumn As Integer = Integer.MaxValue
        Dim clearLastRow As Integer = 0
        Dim clearLastColumn As Integer = 0

        If targetBounds IsNot Nothing Then
            clearFirstRow = Math.Min(clearFirstRow, targetBounds.FirstRow)
            clearFirstColumn = Math.Min(clearFirstColumn, targetBounds.FirstColumn)
            clearLastRow = Math.Max(clearLastRow, targetBounds.LastRow)
            clearLastColumn = Math.Max(clearLastColumn, targetBounds.LastColumn)
        End If

        If backupBounds IsNot Nothing Then
            clearFirstRow = Math.Min(clearFirstRow, backupBounds.FirstRow)
            clearFirstColumn = Math.Min(clearFirstColumn, backupBounds.FirstColumn)
            clearLastRow = Math.Max(clearLastRow, backupBounds.LastRow)
            clearLastColumn = Math.Max(clearLastColumn, backupBounds.LastColumn)
        End If

        ' Catches the case where neither bounds object raised the maxima above 0, so no cell
        ' rectangle would be valid.
        If clearLastRow <= 0 OrElse clearLastColumn <= 0 Then
            Return
        End If

        Try
            ' ClearContents removes values and formulas but leaves formatting, so cells outside
            ' the backup's area end up empty with their formats intact.
            targetSheet.Range(
                targetSheet.Cells(clearFirstRow, clearFirstColumn),
                targetSheet.Cells(clearLastRow, clearLastColumn)).ClearContents()
        Catch ex As Exception
            Throw New InvalidOperationException("静默撤销清空内容失败：" & ex.Message, ex)
        End Try

        ' Without backup bounds, the backup sheet had no content, and clearing alone finishes the
        ' restore.
        If backupBounds Is Nothing Then
            Return
        End If

        Try
            Dim sourceRange As Range = backupSheet.Range(
                backupSheet.Cells(backupBounds.FirstRow, backupBounds.FirstColumn),
                backupSheet.Cells(backupBounds.LastRow, backupBounds.LastColumn))
            ' The target block uses the backup's own coordinates, so cells land at the same
            ' addresses they had in the snapshot.
            Dim targetRange As Range = targetSheet.Range(
                targetSheet.Cells(backupBounds.FirstRow, backupBounds.FirstColumn),
                targetSheet.Cells(backupBounds.LastRow, backupBounds.LastColumn))

            Try
                ' Copying the formula array keeps live formulas. If that assignment fails, values
                ' alone are copied, losing formulas but keeping results.
                targetRange.Formula = sourceRange.Formula
            Catch
                targetRange.Value2 = sourceRange.Value2
            End Try
        Catch ex As Exception
            Throw New InvalidOperationException("静默撤销恢复内容失败：" & ex.Message, ex)
        End Try
    End Sub
End Class
