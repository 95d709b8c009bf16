' Builds cell-level undo snapshots in two ways. A range snapshot takes the target cells directly:
' merged cells collapse to their top-left cell, and duplicates are dropped per worksheet. A
' silent-undo snapshot opens each item's backup file and diffs every backup sheet against its
' matching live sheet, preferring a separate hidden Excel instance. Both paths fill the same tree:
' WorkbookBackupItem holds WorksheetUndoRecord, which holds CellUndoRecord. Differing cells get
' backup values and formats, and live sheets with no backup counterpart get ClearContents records.
' The hidden instance is disposed in a Finally block, and the no-jitter wrapper restores the main
' application's UI state afterwards.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Collections.Generic
Imports System.Reflection
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class AddInUndoSupport
    ''' <summary>
    ''' Returns True only when at least one differing cell was recorded. Each item's records are
    ''' rebuilt from its backup file, in the hidden instance when one could be created and otherwise
    ''' in the add-in's own Excel application. A False result means there is nothing to restore.
    ''' </summary>
    Private Shared Function PrepareSnapshotForSilentUndo(ByVal snapshot As WorkbookUndoSnapshot) As Boolean
        If snapshot Is Nothing OrElse snapshot.Backups Is Nothing Then
            Return False
        End If

        Dim app As Excel.Application = GetExcelApp()
        If app Is Nothing Then
            Return False
        End If

        Dim comparisonApp As Excel.Application = Nothing
        Dim activeApp As Excel.Application = app
        Dim changedCells As Integer = 0
        Try
            comparisonApp = TryCreateUndoComparisonApp()
            If comparisonApp IsNot Nothing Then
                activeApp = comparisonApp
            End If

            For Each item As WorkbookBackupItem In snapshot.Backups
                If item Is Nothing Then
                    Continue For
                End If

                ' Clearing first keeps a repeated preparation of the same snapshot from appending
                ' a second copy of every record.
                item.WorksheetUndoRecords.Clear()
                BuildWorkbookUndoRecords(activeApp, item)
                For Each workbookRecord As WorksheetUndoRecord In item.WorksheetUndoRecords
                    If workbookRecord Is Nothing OrElse workbookRecord.Cells Is Nothing Then
                        Continue For
                    End If

                    changedCells += workbookRecord.Cells.Count
                Next
            Next
        Finally
            ' Runs even when diffing throws, so the hidden Excel process is quit before the
            ' exception propagates. In that case the summary line below is not logged.
            DisposeUndoComparisonApp(comparisonApp)
        End Try

        LogUndoLine("prepared silent undo snapshot [" & snapshot.FeatureName & "] changedCells=" & changedCells.ToString() & ".")
        ' For example, two items whose records hold 3 and 0 cells give changedCells = 3 and a
        ' result of True. If every item is 0, the result is False.
        Return changedCells > 0
    End Function

    ''' <summary>
    ''' Starts a new, separate Excel instance through COM and returns Nothing if that fails, which
    ''' makes the caller fall back to the main application. Each setting is wrapped on its own, so
    ''' one property that fails to set does not discard an instance that is otherwise usable.
    ''' </summary>
    Private Shared Function TryCreateUndoComparisonApp() As Excel.Application
        Dim comparisonApp As Excel.Application = Nothing
        Try
            comparisonApp = New Excel.Application()
        Catch ex As Exception
            LogUndoLine("create hidden comparison app failed: " & ex.Message)
            comparisonApp = Nothing
        End Try

        If comparisonApp Is Nothing Then
            Return Nothing
        End If

        Try
            comparisonApp.Visible = False
        Catch
        End Try

        Try
            comparisonApp.ScreenUpdating = False
        Catch
        End Try

        Try
            ' With events, alerts and link-update prompts off, opening a backup in this instance
            ' runs no workbook event handlers and shows no dialogs that would block the silent
            ' diff.
            comparisonApp.EnableEvents = False
        Catch
        End Try

        Try
            comparisonApp.DisplayAlerts = False
        Catch
        End Try

        Try
            comparisonApp.UserControl = False
        Catch
        End Try

        Try
            comparisonApp.AskToUpdateLinks = False
        Catch
        End Try
        Return comparisonApp
    End Function

    ''' <summary>
    ''' Tears down the hidden instance: every open workbook is closed without saving, then COM
    ''' references are released and Quit is called so the process has no open books or live
    ''' references holding it. Every step swallows its own errors, so teardown continues past any
    ''' failure.
    ''' </summary>
    Private Shared Sub DisposeUndoComparisonApp(ByVal comparisonApp As Excel.Application)
        If comparisonApp Is Nothing Then
            Return
        End If

        Try
            Dim books As Excel.Workbooks = Nothing
            Try
                books = comparisonApp.Workbooks
            Catch
                books = Nothing
            End Try

            If books IsNot Nothing Then
                Dim bookIndex As Integer
                ' Walks backwards because closing a book shrinks the collection. With 3 books the
                ' order is 3, 2, 1, so no index that is still to be visited gets shifted.
                For bookIndex = books.Count To 1 Step -1
                    Try
                        Dim book As Excel.Workbook = books.Item(bookIndex)
                        If book Is Nothing Then
                            Continue For
                        End If
                        Try
                            book.Close(False, Missing.Value, Missing.Value)
                        Finally
                            ' Released in Finally, so the reference is dropped even when Close
                            ' throws.
                            Marshal.ReleaseComObject(book)
                        End Try
                    Catch
                    End Try
                Next
                Try
                    Marshal.ReleaseComObject(books)
                Catch
                End Try
            End If
        Catch
        End Try

        Try
            comparisonApp.Quit()
        Catch
        End Try

        Try
            Marshal.ReleaseComObject(comparisonApp)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Captures the main application's UI state, runs the silent preparation, and restores that
    ''' state in Finally. The state therefore comes back even when preparation throws, and the
    ''' Boolean result passes through unchanged.
    ''' </summary>
    Private Shared Function PrepareSnapshotForUndoWithoutUiJitter(ByVal snapshot As WorkbookUndoSnapshot) As Boolean
        Dim app As Excel.Application = GetExcelApp()
        Dim uiState As SnapshotPreparationUiState = CaptureSnapshotPreparationUiState(app)
        Try
            Return PrepareSnapshotForSilentUndo(snapshot)
        Finally
            RestoreSnapshotPreparationUiState(app, uiState)
        End Try
    End Function

    ''' <summary>
    ''' Snapshots explicit target cells with no backup file involved. Each cell is normalized and
    ''' resolved to its worksheet, workbook and position. Cells whose sheet, workbook, row or column
    ''' cannot be read are skipped without error. The method throws when targetCells is Nothing or
    ''' when no usable cell remains.
    ''' </summary>
    Private Shared Function CreateRangeSnapshot(ByVal featureName As String, ByVal targetCells As IEnumerable(Of Excel.Range), ByVal captureMode As LightweightUndoCaptureMode) As WorkbookUndoSnapshot
        If targetCells Is Nothing Then
            Throw New InvalidOperationException("未找到可用于撤回的目标单元格。")
        End If

        Dim snapshot As New WorkbookUndoSnapshot() With {
            .SnapshotId = Guid.NewGuid().ToString("N"),
            .FeatureName = featureName,
            .ForceFullWorkbookRestore = False,
            .CreatedAt = DateTime.Now
        }
        ' Duplicates are tracked per worksheet record, using "row:column" keys. For example, every
        ' cell of a merged A1:B2 normalizes to A1, so only one record with key "1:1" is created.
        Dim seen As New Dictionary(Of WorksheetUndoRecord, HashSet(Of String))()
        Dim cell As Excel.Range
        For Each cell In targetCells
            Dim normalized As Excel.Range = NormalizeUndoTargetCell(cell)
            If normalized Is Nothing Then
                Continue For
            End If

            Dim sheet As Excel.Worksheet = Nothing
            Try
                sheet = normalized.Worksheet
            Catch
                sheet = Nothing
            End Try
            If sheet Is Nothing Then
                Continue For
            End If

            Dim workbook As Excel.Workbook = Nothing
            Try
                workbook = TryCast(sheet.Parent, Excel.Workbook)
            Catch
                workbook = Nothing
            End Try
            If workbook Is Nothing Then
                Continue For
            End If

            Dim row As Integer = 0
            Dim column As Integer = 0
            Try
                row = normalized.Row
            Catch
                row = 0
            End Try
            Try
                column = normalized.Column
            Catch
                column = 0
            End Try
            ' A failed Row or Column read leaves 0, so such cells are filtered out here rather
            ' than recorded at an invalid position.
            If row <= 0 OrElse column <= 0 Then
                Continue For
            End If

            Dim item As WorkbookBackupItem = FindOrCreateRangeSnapshotWorkbookItem(snapshot, workbook)
            Dim worksheetRecord As WorksheetUndoRecord = FindOrCreateRangeSnapshotWorksheetRecord(item, sheet)
            Dim rowSet As HashSet(Of String) = Nothing
            If Not seen.TryGetValue(worksheetRecord, rowSet) Then
                rowSet = New HashSet(Of String)(StringComparer.Ordinal)
                seen(worksheetRecord) = rowSet
            End If

            Dim key As String = row.ToString() & ":" & column.ToString()
            If Not rowSet.Add(key) Then
                Continue For
            End If

            ' Each cell is captured in the caller's mode at the moment the snapshot is taken,
            ' before the feature modifies anything.
            worksheetRecord.Cells.Add(CreateCellUndoRecord(sheet, row, column, captureMode))
        Next

        Dim changedCells As Integer = CountSnapshotUndoCells(snapshot)
        ' An empty snapshot is rejected with an exception, for example when every target was
        ' Nothing or lay on a sheet whose workbook could not be read.
        If changedCells <= 0 Then
            Throw New InvalidOperationException("当前操作未识别到可撤回的目标单元格。")
        End If

        LogUndoLine("prepared lightweight undo snapshot [" & featureName & "] changedCells=" & changedCells.ToString() & ".")
        Return snapshot
    End Function

    ''' <summary>
    ''' Wraps the single cell in a one-element array and always captures values and formats. If
    ''' targetCell is Nothing, normalization drops it, the count is 0, and CreateRangeSnapshot
    ''' throws.
    ''' </summary>
    Private Shared Function CreateSingleCellSnapshot(ByVal featureName As String, ByVal targetCell As Excel.Range) As WorkbookUndoSnapshot
        Return CreateRangeSnapshot(featureName, New Excel.Range() {targetCell}, LightweightUndoCaptureMode.ValuesAndFormats)
    End Function

    ''' <summary>
    ''' Sums Cells.Count over every item and worksheet record, skipping null links at each level. It
    ''' returns 0 for a null snapshot or a null Backups list.
    ''' </summary>
    Private Shared Function CountSnapshotUndoCells(ByVal snapshot As WorkbookUndoSnapshot) As Integer
        If snapshot Is Nothing OrElse snapshot.Backups Is Nothing Then
            Return 0
        End If

        Dim count As Integer = 0
        For Each item As WorkbookBackupItem In snapshot.Backups
            If item Is Nothing OrElse item.WorksheetUndoRecords Is Nothing Then
                Continue For
            End If

            For Each worksheetRecord As WorksheetUndoRecord In item.WorksheetUndoRecords
                If worksheetRecord Is Nothing OrElse worksheetRecord.Cells Is Nothing Then
                    Continue For
                End If
                count += worksheetRecord.Cells.Count
            Next
        Next
        Return count
    End Function

    ''' <summary>
    ''' Matches an existing item by COM identity through IsSameComObject, not by name, so two open
    ''' workbooks with equal names stay separate. A new item stores the workbook's name and its
    ''' active sheet name as they are at creation time.
    ''' </summary>
    Private Shared Function FindOrCreateRangeSnapshotWorkbookItem(ByVal snapshot As WorkbookUndoSnapshot, ByVal workbook As Excel.Workbook) As WorkbookBackupItem
        If snapshot Is Nothing OrElse workbook Is Nothing Then
            Return Nothing
        End If

        For Each item As WorkbookBackupItem In snapshot.Backups
            If item Is Nothing Then
                Continue For
            End If
            If IsSameComObject(item.SourceWorkbook, workbook) Then
                Return item
            End If
        Next

        Dim result As New WorkbookBackupItem() With {
            .SourceWorkbook = workbook,
            .WorkbookName = GetWorkbookName(workbook),
            .ActiveSheetName = GetActiveSheetName(workbook)
        }
        snapshot.Backups.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Reuses the first existing record that matches this sheet, checking records in list order. A
    ''' record matches on code name (case-insensitive) when the live sheet has a non-blank code
    ''' name, or on the pair of index and name. If nothing matches, a new record is appended.
    ''' </summary>
    Private Shared Function FindOrCreateRangeSnapshotWorksheetRecord(ByVal item As WorkbookBackupItem, ByVal sheet As Excel.Worksheet) As WorksheetUndoRecord
        If item Is Nothing OrElse sheet Is Nothing Then
            Return Nothing
        End If

        Dim sheetIndex As Integer = GetWorksheetIndex(sheet, 0)
        Dim sheetName As String = GetWorksheetName(sheet)
        Dim sheetCodeName As String = GetWorksheetCodeName(sheet)
        If item.WorksheetUndoRecords IsNot Nothing Then
            For Each record As WorksheetUndoRecord In item.WorksheetUndoRecords
                If record Is Nothing Then
                    Continue For
                End If
                If Not String.IsNullOrWhiteSpace(sheetCodeName) AndAlso String.Equals(record.SheetCodeName, sheetCodeName, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
                If record.SheetIndex = sheetIndex AndAlso String.Equals(record.SheetName, sheetName, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            Next
        End If

        Dim result As WorksheetUndoRecord = CreateWorksheetUndoRecord(sheet, sheetIndex)
        item.WorksheetUndoRecords.Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Linear scan of the record's cells for an exact row and column match. It returns False for a
    ''' null record or a null cell list.
    ''' </summary>
    Private Shared Function HasUndoCellRecord(ByVal record As WorksheetUndoRecord,
                                              ByVal row As Integer,
                                              ByVal column As Integer) As Boolean
        If record Is Nothing OrElse record.Cells Is Nothing Then
            Return False
        End If

        For Each cell As CellUndoRecord In record.Cells
            If cell IsNot Nothing AndAlso cell.Row = row AndAlso cell.Column = column Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Maps a cell inside a merged area to that area's top-left cell. For example, B2 inside a
    ''' merge of A1:C3 becomes A1, so every cell of one merge yields the same undo key. Any failed
    ''' read leaves the original cell unchanged.
    ''' </summary>
    Private Shared Function NormalizeUndoTargetCell(ByVal cell As Excel.Range) As Excel.Range
        If cell Is Nothing Then
            Return Nothing
        End If

        Dim result As Excel.Range = cell
        Try
            Dim isMerged As Boolean = False
            Try
                isMerged = CBool(result.MergeCells)
            Catch
                isMerged = False
            End Try

            If isMerged Then
                Dim mergeArea As Excel.Range = Nothing
                Try
                    mergeArea = result.MergeArea
                Catch
                    mergeArea = Nothing
                End Try

                If mergeArea IsNot Nothing Then
                    Dim firstCell As Excel.Range = Nothing
                    Try
                        firstCell = TryCast(mergeArea.Cells(1, 1), Excel.Range)
                    Catch
                        firstCell = Nothing
                    End Try

                    If firstCell IsNot Nothing Then
                        result = firstCell
                    End If
                End If
            End If
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Diffs the item's backup file against its live workbook. If the backup path is blank or the
    ''' file is absent, nothing is added. Each backup sheet is matched to a live sheet and compared.
    ''' Backup sheets without a live match are only logged, so deleted sheets are not recreated.
    ''' Live sheets left unmatched get records that clear their non-blank cells.
    ''' </summary>
    Private Shared Sub BuildWorkbookUndoRecords(ByVal app As Excel.Application, ByVal item As WorkbookBackupItem)
        If app Is Nothing OrElse item Is Nothing OrElse item.SourceWorkbook Is Nothing Then
            Return
        End If
        If String.IsNullOrWhiteSpace(item.BackupFilePath) OrElse Not File.Exists(item.BackupFilePath) Then
            Return
        End If

        Dim backupWorkbook As Excel.Workbook = Nothing
        Dim matchedSheets As New List(Of Excel.Worksheet)()
        Try
            ' The arguments are UpdateLinks 0 (no external link refresh), ReadOnly True, and
            ' AddToMru False, so opening the backup neither alters the file nor adds it to the
            ' recent-files list.
            backupWorkbook = app.Workbooks.Open(item.BackupFilePath, 0, True, AddToMru:=False)
            Try
                If backupWorkbook.Windows.Count > 0 Then
                    backupWorkbook.Windows(1).Visible = False
                End If
            Catch
            End Try

            Dim backupCount As Integer = 0
            Try
                backupCount = backupWorkbook.Worksheets.Count
            Catch
                backupCount = 0
            End Try
            Dim sheetIndex As Integer
            For sheetIndex = 1 To backupCount
                Dim backupSheet As Excel.Worksheet = Nothing
                Try
                    backupSheet = TryCast(backupWorkbook.Worksheets(sheetIndex), Excel.Worksheet)
                Catch
                    backupSheet = Nothing
                End Try
                If backupSheet Is Nothing Then
                    Continue For
                End If

                Dim targetSheet As Excel.Worksheet = FindMatchingWorksheet(item.SourceWorkbook, backupSheet, sheetIndex)
                If targetSheet Is Nothing Then
                    LogUndoLine("silent undo cannot match deleted worksheet: index=" & sheetIndex.ToString())
                    Continue For
                End If

                matchedSheets.Add(targetSheet)
                ' Cell values are captured from backupSheet here, while the backup workbook is
                ' still open. The Finally block below closes it only after every sheet has been
                ' processed.
                Dim record As WorksheetUndoRecord = BuildWorksheetUndoRecord(targetSheet, backupSheet, sheetIndex)
                If record IsNot Nothing AndAlso record.Cells.Count > 0 Then
                    item.WorksheetUndoRecords.Add(record)
                End If
            Next
        Finally
            If backupWorkbook IsNot Nothing Then
                Try
                    ' Closed without saving, whether or not diffing completed.
                    backupWorkbook.Close(False)
                Catch
                End Try
            End If
        End Try

        Try
            ' Any error while walking the live sheets is swallowed. Clear records added before the
            ' failure stay in the item.
            For Each sheetObject As Object In item.SourceWorkbook.Worksheets
                Dim sheet As Excel.Worksheet = TryCast(sheetObject, Excel.Worksheet)
                If sheet Is Nothing OrElse WasWorksheetMatched(matchedSheets, sheet) Then
                    Continue For
                End If
                Dim clearRecord As WorksheetUndoRecord = BuildWorksheetClearUndoRecord(sheet)
                If clearRecord IsNot Nothing AndAlso clearRecord.Cells.Count > 0 Then
                    item.WorksheetUndoRecords.Add(clearRecord)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Compares the two sheets over the bounds built from both sides' content, so cells that are
    ''' filled on only one side are still visited. Each differing cell is captured from the backup
    ''' with values and formats. The method returns Nothing when neither sheet has content or when
    ''' no cell differs.
    ''' </summary>
    Private Shared Function BuildWorksheetUndoRecord(ByVal targetSheet As Excel.Worksheet,
                                                     ByVal backupSheet As Excel.Worksheet,
                                                     ByVal sheetIndex As Integer) As WorksheetUndoRecord
        If targetSheet Is Nothing OrElse backupSheet Is Nothing Then
            Return Nothing
        End If

        Dim targetBounds As WorksheetContentBounds = GetWorksheetContentBounds(targetSheet)
        Dim backupBounds As WorksheetContentBounds = GetWorksheetContentBounds(backupSheet)
        If targetBounds Is Nothing AndAlso backupBounds Is Nothing Then
            Return Nothing
        End If

        Dim unionBounds As WorksheetContentBounds = BuildUnionBounds(targetBounds, backupBounds)
        If unionBounds Is Nothing Then
            Return Nothing
        End If

        ' For example, union bounds of rows 1 to 20 and columns 1 to 4 give 20 × 4 = 80 cells to
        ' compare.
        Dim rowCount As Integer = unionBounds.LastRow - unionBounds.FirstRow + 1
        Dim columnCount As Integer = unionBounds.LastColumn - unionBounds.FirstColumn + 1
        If rowCount <= 0 OrElse columnCount <= 0 Then
            Return Nothing
        End If

        Dim targetValues As Object = ReadFormulaBlock(targetSheet,
                                                      unionBounds.FirstRow,
                                                      unionBounds.FirstColumn,
                                                      unionBounds.LastRow,
                                                      unionBounds.LastColumn)
        Dim backupValues As Object = ReadFormulaBlock(backupSheet,
                                                      unionBounds.FirstRow,
                                                      unionBounds.FirstColumn,
                                                      unionBounds.LastRow,
                                                      unionBounds.LastColumn)
        Dim result As WorksheetUndoRecord = CreateWorksheetUndoRecord(targetSheet, sheetIndex)
        Dim rowOffset As Integer
        For rowOffset = 1 To rowCount
            Dim columnOffset As Integer
            For columnOffset = 1 To columnCount
                Dim targetValue As Object = GetMatrixValue(targetValues, rowOffset, columnOffset)
                Dim backupValue As Object = GetMatrixValue(backupValues, rowOffset, columnOffset)
                ' Offsets are 1-based within the block. With FirstRow 5, offset 1 maps to sheet
                ' row 5 and offset 3 maps to row 7.
                Dim rowIndex As Integer = unionBounds.FirstRow + rowOffset - 1
                Dim columnIndex As Integer = unionBounds.FirstColumn + columnOffset - 1
                If AreWorksheetCellsEquivalent(targetSheet,
                                               backupSheet,
                                               rowIndex,
                                               columnIndex,
                                               targetValue,
                                               backupValue) Then
                    Continue For
                End If
                result.Cells.Add(CreateCellUndoRecord(backupSheet,
                                                      rowIndex,
                                                      columnIndex,
                                                      LightweightUndoCaptureMode.ValuesAndFormats))
            Next
        Next
        If result.Cells.Count = 0 Then
            Return Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Handles a live sheet that has no counterpart in the backup. Every non-blank cell inside its
    ''' content bounds gets a ClearContents record, which carries no captured value. A sheet with no
    ''' content bounds, or with only blank cells, yields Nothing.
    ''' </summary>
    Private Shared Function BuildWorksheetClearUndoRecord(ByVal targetSheet As Excel.Worksheet) As WorksheetUndoRecord
        If targetSheet Is Nothing Then
            Return Nothing
        End If

        Dim targetBounds As WorksheetContentBounds = GetWorksheetContentBounds(targetSheet)
        If targetBounds Is Nothing Then
            Return Nothing
        End If

        Dim targetValues As Object = ReadFormulaBlock(targetSheet,
                                                      targetBounds.FirstRow,
                                                      targetBounds.FirstColumn,
                                                      targetBounds.LastRow,
                                                      targetBounds.LastColumn)
        Dim rowCount As Integer = targetBounds.LastRow - targetBounds.FirstRow + 1
        Dim columnCount As Integer = targetBounds.LastColumn - targetBounds.FirstColumn + 1

        Dim result As WorksheetUndoRecord = CreateWorksheetUndoRecord(targetSheet, GetWorksheetIndex(targetSheet, 0))
        Dim rowOffset As Integer
        For rowOffset = 1 To rowCount
            Dim columnOffset As Integer
            For columnOffset = 1 To columnCount
                Dim cellValue As Object = GetMatrixValue(targetValues, rowOffset, columnOffset)
                If IsBlankCellContent(cellValue) Then
                    Continue For
                End If
                result.Cells.Add(New CellUndoRecord() With {
                    .Row = targetBounds.FirstRow + rowOffset - 1,
                    .Column = targetBounds.FirstColumn + columnOffset - 1,
                    .RestoreKind = CellUndoRestoreKind.ClearContents
                })
            Next
        Next
        If result.Cells.Count = 0 Then
            Return Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds an empty record that identifies the sheet by index, name and code name, the same
    ''' three fields the find-or-create lookup matches on. BuildWorksheetUndoRecord passes the
    ''' backup's 1-based sheet position as fallbackSheetIndex, while the other callers pass 0.
    ''' </summary>
    Private Shared Function CreateWorksheetUndoRecord(ByVal targetSheet As Excel.Worksheet,
                                                     ByVal fallbackSheetIndex As Integer) As WorksheetUndoRecord
        Return New WorksheetUndoRecord() With {
            .SheetIndex = GetWorksheetIndex(targetSheet, fallbackSheetIndex),
            .SheetName = GetWorksheetName(targetSheet),
            .SheetCodeName = GetWorksheetCodeName(targetSheet)
        }
    End Function

    ''' <summary>
    ''' Builds a structural undo record holding the source workbook, the sheet identity (index with
    ''' fallback 0, name, code name) and the three row positions exactly as passed in.
    ''' </summary>
    Private Shared Function CreateQuotaStructuralUndoRecord(ByVal sourceWorkbook As Excel.Workbook,
                                                            ByVal targetSheet As Excel.Worksheet,
                                                            ByVal parentRow As Integer,
                                                            ByVal insertedRow As Integer,
                                                            ByVal previousLastChildRow As Integer) As QuotaStructuralUndoRecord
        Return New QuotaStructuralUndoRecord() With {
            .SourceWorkbook = sourceWorkbook,
            .SheetIndex = GetWorksheetIndex(targetSheet, 0),
            .SheetName = GetWorksheetName(targetSheet),
            .SheetCodeName = GetWorksheetCodeName(targetSheet),
            .ParentRow = parentRow,
            .InsertedRow = insertedRow,
            .PreviousLastChildRow = previousLastChildRow
        }
    End Function

End Class
