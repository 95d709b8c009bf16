' Undoes the add-in's last operation by writing a stored workbook snapshot back into Excel, and
' throws that snapshot away when workbook open, new, close or save events make it stale.
' ProcessQueuedUndoRequest takes a queued request and runs UndoSnapshot through
' AddInExecutionGuard. UndoSnapshot quiets Excel, picks one of three restore paths (quota
' structural records, full reload from backup files, or per-cell records), removes the snapshot,
' and then puts Excel's settings back. A shared suspend counter, raised for the whole undo, stops
' the invalidation handlers from clearing snapshots while an undo is applying one. Cell records
' that sit next to each other in one row are written as one array, with a cell-by-cell fallback if
' that fails.
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport

    ''' <summary>
    ''' Deletes the snapshot's folder tree recursively. A null snapshot or a blank path returns at
    ''' once, and any IO error is swallowed, so a locked file leaves the folder behind instead of
    ''' failing the caller.
    ''' </summary>
    Private Shared Sub CleanupSnapshot(snapshot As WorkbookUndoSnapshot)
        If snapshot Is Nothing OrElse String.IsNullOrWhiteSpace(snapshot.RootDirectory) Then
            Return
        End If

        Try
            If Directory.Exists(snapshot.RootDirectory) Then
                Directory.Delete(snapshot.RootDirectory, True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The open, new, close and save handlers ignore their arguments and only invalidate. The
    ''' reason text is used for logging and nothing else.
    ''' </summary>
    Private Shared Sub OnWorkbookOpen(workbook As Excel.Workbook)
        InvalidateUndoSnapshot("workbook opened")
    End Sub

    Private Shared Sub OnNewWorkbook(workbook As Excel.Workbook)
        InvalidateUndoSnapshot("new workbook created")
    End Sub

    ''' <summary>
    ''' cancel is never set, so the close always goes ahead.
    ''' </summary>
    Private Shared Sub OnWorkbookBeforeClose(workbook As Excel.Workbook, ByRef cancel As Boolean)
        InvalidateUndoSnapshot("workbook closing")
    End Sub

    Private Shared Sub OnWorkbookBeforeSave(workbook As Excel.Workbook, saveAsUi As Boolean, ByRef cancel As Boolean)
        InvalidateUndoSnapshot("workbook saving")
    End Sub

    Private Shared Sub InvalidateUndoSnapshot(Optional reason As String = "")
        ' Does nothing while the guard reports busy or an undo has raised the suspend count.
        ' Opening a backup workbook or closing new workbooks during an undo raises the same kinds
        ' of Excel events, and without this check they could clear the snapshot while it is being
        ' applied.
        If AddInExecutionGuard.IsBusy() OrElse IsInvalidationSuspended() Then
            Return
        End If

        ' With no snapshot there is nothing to clear, so no log line is written.
        If GetUndoSnapshot() Is Nothing Then
            Return
        End If

        ' If() only replaces Nothing; the default empty reason is logged as an empty string.
        LogUndoLine("invalidate undo snapshot: " & If(reason, "unknown"))
        ClearUndoSnapshots()
    End Sub

    Private Shared Function IsInvalidationSuspended() As Boolean
        ' CompareExchange with 0 and 0 is an atomic read: it writes 0 only when the value is
        ' already 0, so the counter never changes.
        Return Threading.Interlocked.CompareExchange(_invalidationSuspendCount, 0, 0) > 0
    End Function

    ''' <summary>
    ''' This is a counter, not a flag, so nested suspends need the same number of resumes before
    ''' invalidation works again.
    ''' </summary>
    Private Shared Sub SuspendInvalidation()
        Threading.Interlocked.Increment(_invalidationSuspendCount)
    End Sub

    Private Shared Sub ResumeInvalidation()
        ' Keeps the counter at zero or above when a resume has no matching suspend.
        If Threading.Interlocked.CompareExchange(_invalidationSuspendCount, 0, 0) > 0 Then
            Threading.Interlocked.Decrement(_invalidationSuspendCount)
        End If
    End Sub

    Private Shared Sub ProcessQueuedUndoRequest()
        ' Exchange reads the pending request and resets it to 0 in one atomic step, so each queued
        ' request is handled at most once.
        Dim request = CType(Threading.Interlocked.Exchange(_queuedUndoRequest, 0), UndoRequestKind)
        ' Only a Snapshot request with a live snapshot is acted on. Because the queue was already
        ' cleared, a request that arrives while the guard is busy is dropped, not kept for later.
        If request = UndoRequestKind.Snapshot AndAlso GetUndoSnapshot() IsNot Nothing AndAlso Not AddInExecutionGuard.IsBusy() Then
            AddInExecutionGuard.RunWithoutUndo("撤回上一次插件操作", AddressOf UndoLastSnapshot)
        End If
    End Sub

    Private Shared Sub UndoLastSnapshot()
        ' Reads whichever snapshot is current at call time; UndoSnapshot returns quietly if there
        ' is none.
        UndoSnapshot(GetUndoSnapshot())
    End Sub

    Private Shared Sub UndoSnapshot(snapshot As WorkbookUndoSnapshot, Optional appOverride As Excel.Application = Nothing)
        If snapshot Is Nothing Then
            Return
        End If

        ' A caller can pass the Application to use; otherwise it comes from GetExcelApp, and if
        ' neither gives one the undo throws.
        Dim app = appOverride
        If app Is Nothing Then
            app = GetExcelApp()
        End If
        If app Is Nothing Then
            Throw New InvalidOperationException("未能连接到 Excel。")
        End If

        ' Suspends before any Excel setting is changed. The outer Finally resumes even when a
        ' restore step throws.
        SuspendInvalidation()
        Try
            ' These defaults only matter if reading a setting fails. Each changed flag is set
            ' after the read succeeds and before the write, so Finally writes back only values
            ' that were actually read.
            Dim originalScreenUpdating As Boolean = True
            Dim originalEnableEvents As Boolean = True
            Dim originalDisplayAlerts As Boolean = True
            Dim originalCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
            Dim screenUpdatingChanged As Boolean = False
            Dim eventsChanged As Boolean = False
            Dim alertsChanged As Boolean = False
            Dim calculationChanged As Boolean = False

            ' Each setting has its own Try, so one property Excel refuses does not stop the others
            ' from being changed.
            Try
                originalScreenUpdating = app.ScreenUpdating
                screenUpdatingChanged = True
                app.ScreenUpdating = False
            Catch
            End Try

            Try
                originalEnableEvents = app.EnableEvents
                eventsChanged = True
                app.EnableEvents = False
            Catch
            End Try

            Try
                originalDisplayAlerts = app.DisplayAlerts
                alertsChanged = True
                app.DisplayAlerts = False
            Catch
            End Try

            ' Manual calculation stops every formula or value written below from setting off a
            ' recalculation.
            Try
                originalCalculation = app.Calculation
                calculationChanged = True
                app.Calculation = Excel.XlCalculation.xlCalculationManual
            Catch
            End Try

            Try
                ' Only one path runs, in this order: quota structural records first, then a full
                ' workbook reload, then per-cell records.
                If HasQuotaStructuralUndo(snapshot) Then
                    ApplyQuotaStructuralUndoSnapshot(snapshot)
                ElseIf snapshot.ForceFullWorkbookRestore Then
                    ' A full restore reloads every backup, then closes workbooks listed as
                    ' created, then restores which workbook was active.
                    For Each backupItem In snapshot.Backups
                        RestoreWorkbookFromBackup(app, backupItem)
                    Next
                    CloseNewWorkbooks(app, snapshot)
                    RestoreWorkbookActivation(snapshot)
                Else
                    For Each backupItem In snapshot.Backups
                        ApplyWorkbookUndoRecords(backupItem)
                    Next
                End If

                ' The snapshot is removed only after the restore succeeds. If a step throws, the
                ' settings are still restored in Finally, the snapshot stays in place and the
                ' exception reaches the caller.
                RemoveUndoSnapshot(snapshot)
                LogUndoLine("undo completed. fullRestore=" & snapshot.ForceFullWorkbookRestore.ToString() & ".")
            Finally
                ' Settings are put back in the reverse order of the changes, each in its own Try.
                If calculationChanged Then
                    Try
                        app.Calculation = originalCalculation
                    Catch
                    End Try
                End If
                If alertsChanged Then
                    Try
                        app.DisplayAlerts = originalDisplayAlerts
                    Catch
                    End Try
                End If
                If eventsChanged Then
                    Try
                        app.EnableEvents = originalEnableEvents
                    Catch
                    End Try
                End If
                If screenUpdatingChanged Then
                    Try
                        app.ScreenUpdating = originalScreenUpdating
                    Catch
                    End Try
                End If
            End Try
        Finally
            ResumeInvalidation()
        End Try
    End Sub

    Private Shared Sub RestoreWorkbookFromBackup(app As Excel.Application, item As WorkbookBackupItem)
        If app Is Nothing OrElse item Is Nothing Then
            Return
        End If
        If item.SourceWorkbook Is Nothing Then
            ' A vanished target or a missing backup file throws instead of being skipped. This
            ' ends the restore loop in UndoSnapshot with the snapshot still kept.
            Throw New InvalidOperationException("目标工作簿已不可用，无法执行撤回。")
        End If
        If String.IsNullOrWhiteSpace(item.BackupFilePath) OrElse Not File.Exists(item.BackupFilePath) Then
            Throw New FileNotFoundException("未找到撤回快照文件。", item.BackupFilePath)
        End If

        Dim backupWorkbook As Excel.Workbook = Nothing
        Try
            ' The second and third arguments are UpdateLinks 0 (links are not updated) and
            ' ReadOnly True, and AddToMru False keeps the backup off the recent-files list.
            backupWorkbook = app.Workbooks.Open(item.BackupFilePath, 0, True, AddToMru:=False)
            Try
                If backupWorkbook.Windows.Count > 0 Then
                    ' Hides the backup's window so it does not flash up on screen while its sheets
                    ' are copied.
                    backupWorkbook.Windows(1).Visible = False
                End If
            Catch
            End Try
            ' Sheets are replaced first and defined names after, both taken from the backup into
            ' the source workbook.
            ReplaceWorkbookSheets(item.SourceWorkbook, backupWorkbook)
            RestoreWorkbookNames(item.SourceWorkbook, backupWorkbook)
        Finally
            ' The backup is always closed without saving, including when the copy fails.
            If backupWorkbook IsNot Nothing Then
                Try
                    backupWorkbook.Close(False)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Shared Sub ApplyWorkbookUndoRecords(item As WorkbookBackupItem)
        If item Is Nothing OrElse item.SourceWorkbook Is Nothing Then
            Return
        End If
        If item.WorksheetUndoRecords Is Nothing OrElse item.WorksheetUndoRecords.Count = 0 Then
            Return
        End If

        ' Worksheet records are applied in list order; null or empty records are skipped.
        For Each worksheetRecord In item.WorksheetUndoRecords
            If worksheetRecord Is Nothing OrElse worksheetRecord.Cells Is Nothing OrElse worksheetRecord.Cells.Count = 0 Then
                Continue For
            End If

            Dim targetSheet = FindUndoTargetWorksheet(item.SourceWorkbook, worksheetRecord)
            If targetSheet Is Nothing Then
                ' If() falls back to SheetName only when SheetCodeName is Nothing, so an empty
                ' code name is logged as empty.
                LogUndoLine("skip undo for missing worksheet: " & If(worksheetRecord.SheetCodeName, worksheetRecord.SheetName))
                Continue For
            End If

            ApplyWorksheetUndoRecord(targetSheet, worksheetRecord)
        Next
    End Sub

    ''' <summary>
    ''' Looks up the sheet by code name, then by tab name, then by 1-based position, and returns the
    ''' first match or Nothing.
    ''' </summary>
    Private Shared Function FindUndoTargetWorksheet(workbook As Excel.Workbook, worksheetRecord As WorksheetUndoRecord) As Excel.Worksheet
        If workbook Is Nothing OrElse worksheetRecord Is Nothing Then
            Return Nothing
        End If

        If Not String.IsNullOrWhiteSpace(worksheetRecord.SheetCodeName) Then
            Dim byCodeName = FindWorksheetByCodeName(workbook, worksheetRecord.SheetCodeName)
            If byCodeName IsNot Nothing Then
                Return byCodeName
            End If
        End If

        If Not String.IsNullOrWhiteSpace(worksheetRecord.SheetName) Then
            Try
                ' Worksheets(name) throws for an unknown name; the Catch lets the search go on to
                ' the index.
                Dim byIndex = TryCast(workbook.Worksheets(worksheetRecord.SheetName), Excel.Worksheet)
                If byIndex IsNot Nothing Then
                    Return byIndex
                End If
            Catch
            End Try
        End If

        If worksheetRecord.SheetIndex > 0 Then
            Try
                ' An index past the last sheet throws and gives Nothing.
                Return TryCast(workbook.Worksheets(worksheetRecord.SheetIndex), Excel.Worksheet)
            Catch
                Return Nothing
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same search order as FindUndoTargetWorksheet, with the workbook taken from the quota record
    ''' itself.
    ''' </summary>
    Private Shared Function FindQuotaUndoTargetWorksheet(record As QuotaStructuralUndoRecord) As Excel.Worksheet
        If record Is Nothing OrElse record.SourceWorkbook Is Nothing Then
            Return Nothing
        End If

        Dim workbook = record.SourceWorkbook

        If Not String.IsNullOrWhiteSpace(record.SheetCodeName) Then
            Dim byCodeName = FindWorksheetByCodeName(workbook, record.SheetCodeName)
            If byCodeName IsNot Nothing Then
                Return byCodeName
            End If
        End If

        If Not String.IsNullOrWhiteSpace(record.SheetName) Then
            Try
                Dim byIndex = TryCast(workbook.Worksheets(record.SheetName), Excel.Worksheet)
                If byIndex IsNot Nothing Then
                    Return byIndex
                End If
            Catch
            End Try
        End If

        If record.SheetIndex > 0 Then
            Try
                Return TryCast(workbook.Worksheets(record.SheetIndex), Excel.Worksheet)
            Catch
                Return Nothing
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the cell list and collects each run of records that CanBatchUndoCellRecords chains
    ''' together. For example, records at (5,2), (5,3), (5,4), (6,2) of one kind become a batch of
    ''' indexes 0..2 and then a single write for (6,2).
    ''' </summary>
    Private Shared Sub ApplyWorksheetUndoRecord(targetSheet As Excel.Worksheet, worksheetRecord As WorksheetUndoRecord)
        If targetSheet Is Nothing OrElse worksheetRecord Is Nothing OrElse worksheetRecord.Cells Is Nothing Then
            Return
        End If

        Dim index = 0
        While index < worksheetRecord.Cells.Count
            Dim cellRecord = worksheetRecord.Cells(index)
            ' A null entry is skipped here, and a null next record ends a run, because
            ' CanBatchUndoCellRecords returns False for it.
            If cellRecord Is Nothing Then
                index += 1
                Continue While
            End If

            Dim groupEndIndex = index
            While groupEndIndex + 1 < worksheetRecord.Cells.Count
                Dim nextRecord = worksheetRecord.Cells(groupEndIndex + 1)
                If Not CanBatchUndoCellRecords(worksheetRecord.Cells(groupEndIndex), nextRecord) Then
                    Exit While
                End If
                groupEndIndex += 1
            End While

            If groupEndIndex > index Then
                ApplyUndoCellRecordBatch(targetSheet, worksheetRecord.Cells, index, groupEndIndex)
            Else
                ApplyUndoCellRecord(targetSheet, cellRecord)
            End If
            ' Jumps past the whole run just applied, so each record is written once.
            index = groupEndIndex + 1
        End While
    End Sub

    ''' <summary>
    ''' Two records chain only if they have the same restore kind and the same row, and the second
    ''' is exactly one column to the right. Records in descending column order therefore never
    ''' batch.
    ''' </summary>
    Private Shared Function CanBatchUndoCellRecords(previousRecord As CellUndoRecord, nextRecord As CellUndoRecord) As Boolean
        If previousRecord Is Nothing OrElse nextRecord Is Nothing Then
            Return False
        End If

        If previousRecord.RestoreKind <> nextRecord.RestoreKind Then
            Return False
        End If

        If previousRecord.Row <> nextRecord.Row Then
            Return False
        End If

        If nextRecord.Column <> previousRecord.Column + 1 Then
            Return False
        End If

        Return True
    End Function

    Private Shared Sub ApplyUndoCellRecordBatch(targetSheet As Excel.Worksheet, cellRecords As List(Of CellUndoRecord), startIndex As Integer, endIndex As Integer)
        If targetSheet Is Nothing OrElse cellRecords Is Nothing OrElse startIndex < 0 OrElse endIndex < startIndex OrElse endIndex >= cellRecords.Count Then
            Return
        End If

        Dim firstRecord = cellRecords(startIndex)
        Dim lastRecord = cellRecords(endIndex)
        If firstRecord Is Nothing OrElse lastRecord Is Nothing Then
            Return
        End If

        Dim firstCell As Excel.Range = Nothing
        Dim lastCell As Excel.Range = Nothing
        Dim batchRange As Excel.Range = Nothing
        Try
            firstCell = TryCast(targetSheet.Cells(firstRecord.Row, firstRecord.Column), Excel.Range)
            lastCell = TryCast(targetSheet.Cells(lastRecord.Row, lastRecord.Column), Excel.Range)
            If firstCell Is Nothing OrElse lastCell Is Nothing Then
                ' These throws only route control to the Catch below, which falls back to writing
                ' cell by cell.
                Throw New InvalidOperationException()
            End If

            batchRange = targetSheet.Range(firstCell, lastCell)
            If batchRange Is Nothing Then
                Throw New InvalidOperationException()
            End If

            ' The run's column count equals the range width because its records are consecutive
            ' columns in one row. For example, indexes 3..5 give 3 columns and a 1-by-3 array
            ' (0,0)..(0,2).
            Dim columnCount = endIndex - startIndex + 1
            Select Case firstRecord.RestoreKind
                Case CellUndoRestoreKind.Formula
                    Dim formulaData(0, columnCount - 1) As Object
                    For index As Integer = 0 To columnCount - 1
                        formulaData(0, index) = cellRecords(startIndex + index).FormulaText
                    Next
                    batchRange.Formula = formulaData
                Case CellUndoRestoreKind.Value
                    Dim valueData(0, columnCount - 1) As Object
                    For index As Integer = 0 To columnCount - 1
                        valueData(0, index) = cellRecords(startIndex + index).Value2
                    Next
                    batchRange.Value2 = valueData
                ' Any other kind clears the contents of the whole run.
                Case Else
                    batchRange.ClearContents()
            End Select

            ' Formats are applied per cell after the contents, because each record has its own
            ' format snapshot.
            For index As Integer = startIndex To endIndex
                ApplyCellFormatSnapshot(GetWorksheetCell(targetSheet, cellRecords(index).Row, cellRecords(index).Column), cellRecords(index).FormatSnapshot)
            Next
        Catch
            For index As Integer = startIndex To endIndex
                ApplyUndoCellRecord(targetSheet, cellRecords(index))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Each content write swallows its own error, so the format snapshot is still applied when the
    ''' write fails.
    ''' </summary>
    Private Shared Sub ApplyUndoCellRecord(targetSheet As Excel.Worksheet, cellRecord As CellUndoRecord)
        If targetSheet Is Nothing OrElse cellRecord Is Nothing Then
            Return
        End If

        Dim targetCell = GetWorksheetCell(targetSheet, cellRecord.Row, cellRecord.Column)
        If targetCell Is Nothing Then
            Return
        End If

        Select Case cellRecord.RestoreKind
            Case CellUndoRestoreKind.Formula
                Try
                    targetCell.Formula = cellRecord.FormulaText
                Catch
                End Try
            Case CellUndoRestoreKind.Value
                Try
                    targetCell.Value2 = cellRecord.Value2
                Catch
                End Try
            Case Else
                Try
                    targetCell.ClearContents()
                Catch
                End Try
        End Select

        ApplyCellFormatSnapshot(targetCell, cellRecord.FormatSnapshot)
    End Sub

    Private Shared Sub DeleteWorksheetRowForUndo(targetSheet As Excel.Worksheet, rowIndex As Integer)
        If targetSheet Is Nothing OrElse rowIndex <= 0 Then
            Return
        End If

        Dim rowRange As Excel.Range = Nothing
        Try
            ' Addresses the whole row as "r:r"; for example, row 7 gives "7:7". A lookup failure
            ' leaves nothing to delete.
            rowRange = TryCast(targetSheet.Rows(rowIndex.ToString() & ":" & rowIndex.ToString()), Excel.Range)
        Catch
            rowRange = Nothing
        End Try

        If rowRange Is Nothing Then
            Return
        End If

        Try
            ' Tries deleting with rows shifting up, and falls back to a plain Delete if Excel
            ' rejects the explicit direction.
            rowRange.Delete(Excel.XlDeleteShiftDirection.xlShiftUp)
        Catch
            Try
                rowRange.Delete()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Groups the child rows under their parent, with the summary row set above so the outline
    ''' button sits on the parent row. For example, parent 10 and last child 14 group rows 11:14; a
    ''' last child at or above the parent does nothing.
    ''' </summary>
    Private Shared Sub ApplyQuotaGroupingForUndo(targetSheet As Excel.Worksheet, parentRow As Integer, lastChildRow As Integer)
        If targetSheet Is Nothing OrElse parentRow <= 0 OrElse lastChildRow <= parentRow Then
            Return
        End If

        Try
            targetSheet.Outline.SummaryRow = Excel.XlSummaryRow.xlSummaryAbove
        Catch
        End Try

        Dim childStartRow = parentRow + 1
        If lastChildRow < childStartRow Then
            Return
        End If

        ' Removes deeper outline levels first so that grouping again does not stack one more level
        ' on top of the old ones.
        ClearQuotaGroupingForUndo(targetSheet, parentRow, childStartRow, lastChildRow)
        Try
            targetSheet.Rows(childStartRow.ToString() & ":" & lastChildRow.ToString()).Group()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ungroups the range one level at a time until no row in it has a deeper outline level than
    ''' the parent, with at most 8 passes. For example, parent at level 1 and children at level 3
    ''' take two passes. A failed Ungroup stops the loop.
    ''' </summary>
    Private Shared Sub ClearQuotaGroupingForUndo(targetSheet As Excel.Worksheet, parentRow As Integer, groupStartRow As Integer, groupEndRow As Integer)
        If targetSheet Is Nothing OrElse parentRow <= 0 OrElse groupStartRow <= 0 OrElse groupEndRow < groupStartRow Then
            Return
        End If

        Dim targetLevel = GetWorksheetRowOutlineLevelForUndo(targetSheet, parentRow)
        Dim attempt = 1
        Do
            If GetWorksheetMaxRowOutlineLevelForUndo(targetSheet, groupStartRow, groupEndRow) <= targetLevel Then
                Exit Do
            End If

            Try
                targetSheet.Rows(groupStartRow.ToString() & ":" & groupEndRow.ToString()).Ungroup()
            Catch
                Exit Do
            End Try
            attempt += 1
        Loop While attempt <= 8
    End Sub

    Private Shared Function GetWorksheetMaxRowOutlineLevelForUndo(targetSheet As Excel.Worksheet, startRow As Integer, endRow As Integer) As Integer
        If targetSheet Is Nothing OrElse startRow <= 0 OrElse endRow < startRow Then
            Return 1
        End If

        ' Starts at 1, the level of an ungrouped row, so an empty or invalid range reports 1.
        Dim maxLevel = 1
        For rowIndex = startRow To endRow
            Dim rowLevel = GetWorksheetRowOutlineLevelForUndo(targetSheet, rowIndex)
            If rowLevel > maxLevel Then
                maxLevel = rowLevel
            End If
        Next
        Return maxLevel
    End Function

    Private Shared Function GetWorksheetRowOutlineLevelForUndo(targetSheet As Excel.Worksheet, rowIndex As Integer) As Integer
        If targetSheet Is Nothing OrElse rowIndex <= 0 Then
            Return 1
        End If

        Try
            Dim rowRange = TryCast(targetSheet.Rows(rowIndex), Excel.Range)
            If rowRange IsNot Nothing Then
                ' OutlineLevel is converted with CInt; any error, or a missing row, falls through
                ' to 1.
                Return CInt(rowRange.OutlineLevel)
            End If
        Catch
        End Try

        Return 1
    End Function

End Class
