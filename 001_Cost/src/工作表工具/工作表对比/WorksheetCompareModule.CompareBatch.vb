' Runs worksheet comparisons inside Excel, either over a batch of old/new sheet pairs or as a
' single price comparison, and reports progress through a dialog and messages. The batch path
' resolves each pair's worksheets, optionally cleans them, works out the data range, reads it into
' arrays, and aligns columns and then rows. It then writes a side-by-side report into a new,
' hidden workbook, highlights differences on the new sheet, or both. Excel's screen updating,
' events, calculation mode and alert settings are saved before the batch loop and restored in a
' Finally block. A list of temporary workbook names is passed to every EnsureWorksheetAvailable
' call and handed to CloseTempWorkbooks on both the success and failure paths.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

    ''' <summary>
    ''' Pairs are matched by list position, and each Tuple holds a workbook full name and a sheet
    ''' name. Only Math.Min of the two counts is compared, so with 3 old and 2 new selections the
    ''' third old entry is ignored.
    ''' </summary>
    Private Shared Sub ApplyCompareBatch(app As Microsoft.Office.Interop.Excel.Application,
        oldSelections As List(Of Tuple(Of String, String)),
        newSelections As List(Of Tuple(Of String, String)),
        outputToNewSheet As Boolean, highlightInPlace As Boolean,
        Optional opts As CompareOptions = Nothing)
        Dim progressForm As CompareProgressDialog = Nothing
        ' Shared by every EnsureWorksheetAvailable call in the loop and later given to
        ' CloseTempWorkbooks, so workbooks recorded here are closed once, after all pairs are
        ' done.
        Dim tempWbNames As New List(Of String)()
        Dim newWb As Workbook = Nothing
        Dim newWin As Window = Nothing
        ' Filled by OutputSideBySideReport for each reported pair; a non-empty list is what opens
        ' the batch task pane at the end.
        Dim batchResults As New List(Of CompareResultData)()
        ' One message per pair whose old or new worksheet could not be resolved; they are shown
        ' together after the run instead of stopping it.
        Dim skippedMessages As New List(Of String)()
        Try
            If app Is Nothing Then Return
            ' Cleared before the input checks, so even an early return on empty selections leaves
            ' no result from an earlier run in these shared fields.
            _lastCompareResultWorkbook = Nothing
            _lastCompareResultWorksheet = Nothing
            If oldSelections Is Nothing OrElse newSelections Is Nothing OrElse oldSelections.Count = 0 OrElse newSelections.Count = 0 Then Return
            If opts Is Nothing Then opts = New CompareOptions()
            Dim sourceWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim sourceWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            ' The active workbook and sheet are captured before a result workbook is added, so
            ' they can be reactivated afterwards and passed to EnsureWorksheetAvailable. Each read
            ' has its own Try, so a failure only leaves that value as Nothing.
            Try
                sourceWorkbook = CType(app, Microsoft.Office.Interop.Excel._Application).ActiveWorkbook
            Catch
            End Try
            Try
                sourceWorksheet = TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            Catch
            End Try
            progressForm = New CompareProgressDialog()
            ShowCompareProgress(progressForm)
            ' These defaults are what the Finally block writes back if reading the current setting
            ' fails, because each read is wrapped separately.
            Dim _prevScreenUpdating As Boolean = True, _prevEnableEvents As Boolean = True, _prevCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic, _prevDisplayAlerts As Boolean = True
            Try
                Try
                    _prevScreenUpdating = CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating
                Catch
                End Try
                Try
                    _prevEnableEvents = CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents
                Catch
                End Try
                Try
                    _prevCalculation = CType(app, Microsoft.Office.Interop.Excel._Application).Calculation
                Catch
                End Try
                Try
                    _prevDisplayAlerts = CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts
                Catch
                End Try
                ' Each setting is changed in its own Try, so one rejected assignment does not stop
                ' the others or the comparison.
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = XlCalculation.xlCalculationManual : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts = False : Catch : End Try
                If outputToNewSheet Then
                    Try
                        ' A failed Workbooks.Add leaves newWb as Nothing; the loop then skips
                        ' report output even though outputToNewSheet is True.
                        newWb = CType(app, Microsoft.Office.Interop.Excel._Application).Workbooks.Add()
                    Catch
                        newWb = Nothing
                    End Try
                    If newWb IsNot Nothing Then
                        Try
                            newWin = CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Windows(1)
                        Catch
                        End Try
                        If newWin IsNot Nothing Then
                            Try
                                ' The result window stays hidden while sheets are written and is
                                ' only made visible after cleanup at the end.
                                newWin.Visible = False
                            Catch
                            End Try
                        End If
                    End If
                    ' Workbooks.Add makes the new workbook active, so the original sheet is
                    ' reactivated, falling back to its workbook if no worksheet was captured.
                    If sourceWorksheet IsNot Nothing Then
                        Try
                            CType(sourceWorksheet, Microsoft.Office.Interop.Excel._Worksheet).Activate()
                        Catch
                        End Try
                    ElseIf sourceWorkbook IsNot Nothing Then
                        Try
                            CType(sourceWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()
                        Catch
                        End Try
                    End If
                End If
                Dim pairCount As Integer = Math.Min(oldSelections.Count, newSelections.Count)
                For i As Integer = 0 To pairCount - 1
                    ' Progress runs from 5 to at most 95 across the pairs, for example 4 pairs
                    ' give 5, 27, 50 and 72. Math.Max guards the division, though pairCount is at
                    ' least 1 here.
                    progressForm.UpdateStatus(String.Format("正在对比第{0}组...", i + 1), Math.Min(95, 5 + CInt(i * 90.0 / Math.Max(1, pairCount))))
                    AddInExecutionGuard.Pulse()
                    ' Per-pair values such as EffectiveSmartStructureCompare are written to the
                    ' object CloneCompareOptions returns, not to opts itself.
                    Dim itemOpts As CompareOptions = CloneCompareOptions(opts)
                    Dim oldWbFullName As String = oldSelections(i).Item1
                    Dim oldSheetName As String = oldSelections(i).Item2
                    Dim newWbFullName As String = newSelections(i).Item1
                    Dim newSheetName As String = newSelections(i).Item2
                    Dim oldWs As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, oldWbFullName, oldSheetName, tempWbNames, sourceWorkbook, sourceWorksheet)
                    Dim newWs As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, newWbFullName, newSheetName, tempWbNames, sourceWorkbook, sourceWorksheet)
                    ' A missing sheet on either side records a message with the 1-based pair
                    ' number and skips to the next pair without reading any data.
                    If oldWs Is Nothing OrElse newWs Is Nothing Then
                        skippedMessages.Add(BuildBatchMissingMessage(i + 1, oldWbFullName, oldSheetName, newWbFullName, newSheetName, oldWs Is Nothing, newWs Is Nothing))
                        Continue For
                    End If
                    ' Empty-column deletion and unmerging change the sheets before range
                    ' detection, so the range read below reflects them. The Boolean argument marks
                    ' the old side (True) or the new side (False).
                    If itemOpts.DeleteEmptyColumnsBeforeCompare Then
                        DeleteEmptyColumnsInSelectedRange(oldWs, True, itemOpts)
                        DeleteEmptyColumnsInSelectedRange(newWs, False, itemOpts)
                    End If
                    If itemOpts.UnmergeMergedRowsBeforeCompare Then
                        UnmergeMergedRowsInSelectedRange(oldWs, True, itemOpts)
                        UnmergeMergedRowsInSelectedRange(newWs, False, itemOpts)
                    End If

                    Dim oldHeaderRow As Long = 0, oldStartCol As Long = 0, oldLastRow As Long = 0, oldLastCol As Long = 0
                    ' An explicit range is used only when header row, start column and end column
                    ' are all positive; then only the last row is searched for. Otherwise
                    ' GetUsedDataRange supplies all four values.
                    If itemOpts.OldStartCol > 0 AndAlso itemOpts.OldEndCol > 0 AndAlso itemOpts.OldHeaderRow > 0 Then
                        oldHeaderRow = itemOpts.OldHeaderRow : oldStartCol = itemOpts.OldStartCol : oldLastCol = itemOpts.OldEndCol
                        oldLastRow = FindLastRowInRange(oldWs, oldHeaderRow, oldStartCol, oldLastCol)
                    Else
                        GetUsedDataRange(oldWs, oldHeaderRow, oldStartCol, oldLastRow, oldLastCol)
                    End If

                    Dim newHeaderRow As Long = 0, newStartCol As Long = 0, newLastRow As Long = 0, newLastCol As Long = 0
                    If itemOpts.NewStartCol > 0 AndAlso itemOpts.NewEndCol > 0 AndAlso itemOpts.NewHeaderRow > 0 Then
                        newHeaderRow = itemOpts.NewHeaderRow : newStartCol = itemOpts.NewStartCol : newLastCol = itemOpts.NewEndCol
                        newLastRow = FindLastRowInRange(newWs, newHeaderRow, newStartCol, newLastCol)
                    Else
                        GetUsedDataRange(newWs, newHeaderRow, newStartCol, newLastRow, newLastCol)
                    End If

                    Dim oldData As Object(,) = ReadSheetData(oldWs, oldHeaderRow, oldStartCol, oldLastRow, oldLastCol)
                    Dim newData As Object(,) = ReadSheetData(newWs, newHeaderRow, newStartCol, newLastRow, newLastCol)
                    ' From here the Last variables hold counts relative to the header row and
                    ' start column, not sheet positions. For example, header row 3 and last row 10
                    ' give 8 rows including the header, and columns 2 to 6 give 5 columns.
                    oldLastRow = oldLastRow - oldHeaderRow + 1 : oldLastCol = oldLastCol - oldStartCol + 1
                    newLastRow = newLastRow - newHeaderRow + 1 : newLastCol = newLastCol - newStartCol + 1
                    ' Smart structure comparison needs both the option and the helper judging both
                    ' arrays as structured; the outcome is stored on itemOpts for the alignment
                    ' and output calls.
                    Dim effectiveSmartStructureCompare As Boolean = itemOpts.SmartStructureCompare AndAlso WorksheetCompareSmartStructureHelper.AreBothStructuredWorksheets(oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol))
                    itemOpts.EffectiveSmartStructureCompare = effectiveSmartStructureCompare

                    ' These start empty so that the alignment calls always receive sets, even when
                    ' smart structure comparison is off.
                    Dim continuationRows As New HashSet(Of Integer)()
                    Dim newContinuationRows As New HashSet(Of Integer)()
                    Dim oldParentRowIndices As New HashSet(Of Integer)()
                    Dim newParentRowIndices As New HashSet(Of Integer)()
                    If effectiveSmartStructureCompare Then
                        ' The logical views replace both data arrays. Continuation rows come
                        ' straight from each view, while the parent-row sets are built from the
                        ' values of its ContinuationParentRows map.
                        Dim oldCmpView As WorksheetLogicalComparisonView = WorksheetCompareSmartStructureHelper.BuildLogicalComparisonView(oldData, CInt(oldLastRow), CInt(oldLastCol))
                        Dim newCmpView As WorksheetLogicalComparisonView = WorksheetCompareSmartStructureHelper.BuildLogicalComparisonView(newData, CInt(newLastRow), CInt(newLastCol))
                        oldData = oldCmpView.Data : newData = newCmpView.Data
                        continuationRows = oldCmpView.ContinuationRows : newContinuationRows = newCmpView.ContinuationRows
                        oldParentRowIndices = New HashSet(Of Integer)(oldCmpView.ContinuationParentRows.Values) : newParentRowIndices = New HashSet(Of Integer)(newCmpView.ContinuationParentRows.Values)
                    End If
                    ' Column alignment is computed once and reused by the hash-based row
                    ' alignment, the report and the highlighting.
                    Dim colAlign As List(Of AlignedCol) = AlignColumns(oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol), effectiveSmartStructureCompare)
                    ' The key column is a sheet column number checked against each side's own
                    ' span. Start column 2 with 5 columns gives the bounds 2 and 6.
                    Dim oldKeyColRel1 As Integer = GetRelativeColumnIndex(itemOpts.KeyColumnIndex, oldStartCol, oldStartCol + oldLastCol - 1)
                    Dim newKeyColRel1 As Integer = GetRelativeColumnIndex(itemOpts.KeyColumnIndex, newStartCol, newStartCol + newLastCol - 1)
                    Dim rowAlign As List(Of AlignedRow)
                    ' Key alignment is used only when a key column is set and both relative
                    ' indexes are positive; otherwise rows are aligned by hashing, which also uses
                    ' the column alignment and the parent-row sets.
                    If itemOpts.KeyColumnIndex > 0 AndAlso oldKeyColRel1 > 0 AndAlso newKeyColRel1 > 0 Then
                        rowAlign = AlignRowsByKey(oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol), oldKeyColRel1, newKeyColRel1, itemOpts, continuationRows, newContinuationRows)
                    Else
                        rowAlign = AlignRowsByHash(oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol), colAlign, itemOpts, continuationRows, newContinuationRows, oldParentRowIndices, newParentRowIndices)
                    End If
                    ' Empty-row filtering runs after alignment, on the aligned list, rather than
                    ' on the source data.
                    If itemOpts.IgnoreEmptyRows Then
                        rowAlign = FilterEmptyRows(rowAlign, oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol))
                    End If

                    ' Each pair gets its own report sheet named with its 1-based pair number, and
                    ' results are appended to batchResults.
                    If outputToNewSheet AndAlso newWb IsNot Nothing Then
                        OutputSideBySideReport(app, progressForm, oldSheetName, newSheetName,
                                   oldData, newData, CInt(oldLastRow), CInt(oldLastCol), CInt(newLastRow), CInt(newLastCol),
                                   rowAlign, colAlign, itemOpts, newWb, String.Format("对比结果表{0}", i + 1), False, batchResults)
                    End If
                    ' Highlighting writes to the new worksheet; the header row and start column
                    ' let the relative alignment positions map back to sheet cells.
                    If highlightInPlace Then
                        HighlightDiffsInPlace(newWs, oldData, newData, CInt(oldLastRow), CInt(oldLastCol),
                           CInt(newLastRow), CInt(newLastCol), rowAlign, colAlign, CInt(newHeaderRow), CInt(newStartCol), itemOpts)
                    End If
                Next
            Finally
                ' Restoring in Finally puts the saved settings back even when a pair throws,
                ' before the outer Catch reports the error.
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = _prevScreenUpdating : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = _prevEnableEvents : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = _prevCalculation : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts = _prevDisplayAlerts : Catch : End Try
            End Try
            ' The final status stays on screen for 300 ms before the dialog is closed.
            progressForm.UpdateStatus("处理完成", 100) : AddInExecutionGuard.Pulse() : Thread.Sleep(300)
            If progressForm IsNot Nothing Then progressForm.Close()
            progressForm = Nothing
            If outputToNewSheet AndAlso newWb IsNot Nothing Then
                Try
                    ' Sheets are walked from last to first because deleting one shifts the indexes
                    ' of those after it.
                    For i As Integer = CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Worksheets.Count To 1 Step -1
                        Dim wsx As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                        Try : wsx = TryCast(CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Worksheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet) : Catch : wsx = Nothing : End Try
                        If wsx IsNot Nothing Then
                            Dim shName As String = ""
                            Try : shName = CType(wsx, Microsoft.Office.Interop.Excel._Worksheet).Name
                            Catch : shName = ""
                            End Try
                            If String.IsNullOrEmpty(shName) Then shName = ""
                            ' Only sheets whose name starts with "Sheet", ignoring case, are
                            ' candidates, and only if their used range is a single cell with no
                            ' value; this removes blank sheets left from Workbooks.Add while
                            ' keeping the report sheets.
                            If shName.StartsWith("Sheet", StringComparison.OrdinalIgnoreCase) Then
                                Try
                                    Dim rng As Microsoft.Office.Interop.Excel.Range = CType(wsx, Microsoft.Office.Interop.Excel._Worksheet).UsedRange
                                    If rng IsNot Nothing AndAlso rng.Rows.Count = 1 AndAlso rng.Columns.Count = 1 Then
                                        Dim v As Object = Nothing
                                        Try
                                            v = rng.Value2
                                        Catch
                                            v = Nothing
                                        End Try
                                        ' A Value2 that cannot be read is treated as empty, so
                                        ' such a sheet is deleted as well.
                                        If v Is Nothing OrElse String.IsNullOrEmpty(v.ToString()) Then
                                            CType(wsx, Microsoft.Office.Interop.Excel._Worksheet).Delete()
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    Next
                Catch
                End Try
                Try
                    ' The window is fetched again and made visible only after the report sheets
                    ' are complete and the blank ones removed.
                    newWin = CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Windows(1)
                Catch
                End Try
                If newWin IsNot Nothing Then
                    Try
                        newWin.Visible = True
                    Catch
                    End Try
                End If
                Try
                    CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Activate()
                Catch
                End Try
            End If
            If batchResults.Count > 0 Then
                ShowCompareTaskPaneBatch(app, batchResults)
            End If
            ' The result page is activated whenever new-sheet output was requested, even if
            ' workbook creation failed.
            If outputToNewSheet Then ActivateCompareResultPage()
            If skippedMessages.Count > 0 Then
                ' All skipped pairs appear in one warning, separated by blank lines.
                ShowTopMostMessage("以下批量对比项未执行：" & vbCrLf & vbCrLf & String.Join(vbCrLf & vbCrLf, skippedMessages.ToArray()), "工作表对比", MessageBoxIcon.Exclamation)
            End If
            ' Temporary workbooks are closed last, after the report workbook, task pane and
            ' messages have been handled.
            CloseTempWorkbooks(app, tempWbNames)
        Catch ex As Exception
            ' On any failure the dialog is closed, temporary workbooks are closed and a hidden
            ' result window is made visible again before the error is shown.
            Try
                If progressForm IsNot Nothing Then progressForm.Close()
            Catch
            End Try
            CloseTempWorkbooks(app, tempWbNames)
            Try
                If newWb IsNot Nothing Then CType(newWb, Microsoft.Office.Interop.Excel._Workbook).Windows(1).Visible = True
            Catch
            End Try
            ShowTopMostMessage(String.Format("工作表对比失败：{0}", ex.Message), "错误", MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' 旧表 vs 新表 价格对比
    ''' </summary>
    Private Shared Sub ApplyPriceCompare(
            app As Microsoft.Office.Interop.Excel.Application,
            oldWbFullName As String,
            oldSheetName As String,
            newWbFullName As String,
            newSheetName As String,
            highlightInPlace As Boolean,
            Optional opts As CompareOptions = Nothing)
        ' Held outside the Try so the Catch block can close the dialog if it is open.
        Dim progressForm As CompareProgressDialog = Nothing
        Dim tempWbNames As New List(Of String)()
        Try
            If app Is Nothing Then Return
            If opts Is Nothing Then opts = New CompareOptions()
            ' Any existing compare task pane is cleaned up before the run starts.
            CleanupCompareTaskPane()
            Dim sourceWorkbook As Workbook = Nothing
            Dim sourceWorksheet As Worksheet = Nothing
            Try
                sourceWorkbook = CType(app, Microsoft.Office.Interop.Excel._Application).ActiveWorkbook
            Catch
            End Try
            Try
                sourceWorksheet = TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).ActiveSheet, Worksheet)
            Catch
            End Try
            progressForm = New CompareProgressDialog() : ShowCompareProgress(progressForm)
            progressForm.UpdateStatus("正在获取工作表...", 5) : AddInExecutionGuard.Pulse()
            ' Both sheets are resolved before either is checked. A missing old sheet is reported
            ' first, and each early exit closes the dialog and temporary workbooks before showing
            ' its message.
            Dim oldWs As Worksheet = EnsureWorksheetAvailable(app, oldWbFullName, oldSheetName, tempWbNames, sourceWorkbook, sourceWorksheet)
            Dim newWs As Worksheet = EnsureWorksheetAvailable(app, newWbFullName, newSheetName, tempWbNames, sourceWorkbook, sourceWorksheet)
            If oldWs Is Nothing Then
                If progressForm IsNot Nothing Then progressForm.Close()
                CloseTempWorkbooks(app, tempWbNames) : ShowTopMostMessage(BuildWorksheetMissingMessage("旧表", oldWbFullName, oldSheetName), "价格对比", MessageBoxIcon.Exclamation) : Return
            End If
            If newWs Is Nothing Then
                If progressForm IsNot Nothing Then progressForm.Close()
                CloseTempWorkbooks(app, tempWbNames) : ShowTopMostMessage(BuildWorksheetMissingMessage("新表", newWbFullName, newSheetName), "价格对比", MessageBoxIcon.Exclamation) : Return
            End If
            ' Both counters start at 0 and are filled by ExecutePriceComparePair for the summary
            ' message.
            Dim diffCount As Integer = 0, unmatchedCount As Integer = 0
            ' In a single-line If every colon-separated statement belongs to Then, so the status
            ' update, Pulse and both deletions run only when the option is set.
            If opts.DeleteEmptyColumnsBeforeCompare Then progressForm.UpdateStatus("正在清理选区内空列...", 11) : AddInExecutionGuard.Pulse() : DeleteEmptyColumnsInSelectedRange(oldWs, True, opts) : DeleteEmptyColumnsInSelectedRange(newWs, False, opts)
            If opts.UnmergeMergedRowsBeforeCompare Then progressForm.UpdateStatus("正在取消选区行合并单元格...", 12) : AddInExecutionGuard.Pulse() : UnmergeMergedRowsInSelectedRange(oldWs, True, opts) : UnmergeMergedRowsInSelectedRange(newWs, False, opts)
            ' The price comparison itself, including any in-place highlighting, is done by
            ' ExecutePriceComparePair, which also receives the dialog for progress updates.
            ExecutePriceComparePair(oldWs, newWs, highlightInPlace, opts, progressForm, diffCount, unmatchedCount)
            progressForm.UpdateStatus("处理完成", 100) : AddInExecutionGuard.Pulse() : Thread.Sleep(300)
            If progressForm IsNot Nothing Then progressForm.Close()
            progressForm = Nothing
            ' Temporary workbooks are closed before the summary appears, so they are gone by the
            ' time the user reads the counts.
            CloseTempWorkbooks(app, tempWbNames)
            ShowTopMostMessage(String.Format("价格对比完成：{0} -> {1}", oldSheetName, newSheetName) & vbCrLf &
                                   String.Format("  价格差异：{0} 项", diffCount) & vbCrLf &
                                   String.Format("  新表未匹配：{0} 项", unmatchedCount),
                                   "价格对比", MessageBoxIcon.Information)
        Catch ex As Exception
            ' The failure path mirrors the success cleanup: close the dialog if open, close
            ' temporary workbooks, then show the error text.
            Try
                If progressForm IsNot Nothing Then progressForm.Close()
            Catch
            End Try
            CloseTempWorkbooks(app, tempWbNames)
            ShowTopMostMessage(String.Format("价格对比失败：{0}", ex.Message), "错误", MessageBoxIcon.Error)
        End Try
    End Sub

End Class
End Namespace
