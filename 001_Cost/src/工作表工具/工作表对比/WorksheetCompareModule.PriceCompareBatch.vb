' Runs a price comparison over several pairs of worksheet selections in Excel through COM interop,
' matching old and new sides by list position. ApplyPriceCompareBatch saves and mutes Excel's
' screen, event, calculation and alert settings, then handles each pair in turn:
' EnsureWorksheetAvailable finds the sheets, opening closed workbooks hidden when needed. Each
' pair gets its own copy of the options, which the optional empty-column deletion and merge-undo
' steps rewrite so column indices follow the shifted cells. ExecutePriceComparePair then counts
' differences and can mark the new sheet. Settings are restored, temporary workbooks are closed,
' and a summary is shown.
Imports Microsoft.Office.Interop.Excel
Imports System.IO
Imports System.Windows.Forms

Namespace 工作表工具.工作表对比
    Partial Public Class WorksheetCompareModule

        ' 价格对比辅助列常量

        ''' <summary>
        ''' 批量执行价格对比（每组一对选区，共享同一组选项）
        ''' </summary>
        Private Shared Sub ApplyPriceCompareBatch(app As Microsoft.Office.Interop.Excel.Application,
                                          oldSelections As List(Of Tuple(Of String, String)),
                                          newSelections As List(Of Tuple(Of String, String)),
                                          highlightInPlace As Boolean,
                                          Optional opts As CompareOptions = Nothing)
            ' Declared outside the Try so the Catch block can still close the dialog when any
            ' later step throws.
            Dim progressForm As CompareProgressDialog = Nothing
            ' Collects full paths of workbooks that EnsureWorksheetAvailable had to open from
            ' disk; CloseTempWorkbooks receives the list on both the success path and the failure
            ' path.
            Dim tempOpenedWorkbooks As New List(Of String)()
            ' One entry per pair whose old or new sheet could not be found; these are shown after
            ' the summary instead of stopping the batch.
            Dim skippedExecutionMessages As New List(Of String)()
            Try
                ' Null or empty input returns without showing any progress or message.
                If app Is Nothing Then Return
                If oldSelections Is Nothing OrElse newSelections Is Nothing Then Return
                If oldSelections.Count = 0 OrElse newSelections.Count = 0 Then Return

                If opts Is Nothing Then opts = New CompareOptions()

                CleanupCompareTaskPane()

                ' Captured so EnsureWorksheetAvailable can switch back to the user's sheet after
                ' opening a hidden workbook; each read has its own Try, so either value may stay
                ' Nothing without losing the other.
                Dim originalActiveWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
                Dim originalActiveWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                Try
                    originalActiveWb = app.ActiveWorkbook
                Catch
                End Try
                Try
                    ' TryCast leaves Nothing when the active sheet is not a Worksheet, such as a
                    ' chart sheet, and the workbook is then reactivated instead.
                    originalActiveWs = TryCast(app.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
                Catch
                End Try

                progressForm = New CompareProgressDialog()
                ShowCompareProgress(progressForm)

                ' These defaults are what the Finally block writes back if reading the real
                ' setting fails.
                Dim previousScreenUpdating As Boolean = True
                Dim previousEnableEvents As Boolean = True
                Dim previousCalculation As Microsoft.Office.Interop.Excel.XlCalculation = XlCalculation.xlCalculationAutomatic
                Dim previousDisplayAlerts As Boolean = True

                Dim totalChangedCount As Integer = 0
                Dim totalUnmatchedCount As Integer = 0

                Try
                    ' Each read and each write sits in its own Try, so one property that Excel
                    ' refuses does not stop the others from being saved or set.
                    Try : previousScreenUpdating = CBool(app.ScreenUpdating) : Catch : End Try
                    Try : previousEnableEvents = CBool(app.EnableEvents) : Catch : End Try
                    Try : previousCalculation = app.Calculation : Catch : End Try
                    Try : previousDisplayAlerts = CBool(app.DisplayAlerts) : Catch : End Try

                    ' Drawing, events, automatic recalculation and alerts are all off during the
                    ' batch; the Finally block restores them even when a pair throws.
                    Try : app.ScreenUpdating = False : Catch : End Try
                    Try : app.EnableEvents = False : Catch : End Try
                    Try : app.Calculation = XlCalculation.xlCalculationManual : Catch : End Try
                    Try : app.DisplayAlerts = False : Catch : End Try

                    ' Pairs are matched by index and surplus entries in the longer list are
                    ' ignored; for example, 3 old and 2 new selections give 2 groups.
                    Dim groupCount As Integer = Math.Min(oldSelections.Count, newSelections.Count)
                    For i As Integer = 0 To groupCount - 1
                        ' Progress runs from 5 up to at most 95 by 90/groupCount per group; with 4
                        ' groups, i = 1 gives 5 + CInt(22.5) = 27 because CInt rounds halves to
                        ' even.
                        progressForm.UpdateStatus($"正在执行价格对比第{i + 1}组...", Math.Min(95, 5 + CInt(i * 90.0 / Math.Max(1, groupCount))))
                        AddInExecutionGuard.Pulse()

                        ' A fresh copy per pair is needed because the preprocessing steps rewrite
                        ' column indices and end columns; sharing one object would carry one
                        ' pair's shifts into the next pair.
                        Dim selectedOpts As CompareOptions = CloneCompareOptions(opts)
                        Dim oldSel As String = oldSelections(i).Item1
                        Dim oldSheetName As String = oldSelections(i).Item2
                        Dim newSel As String = newSelections(i).Item1
                        Dim newSheetName As String = newSelections(i).Item2

                        ' Item1 is passed as the workbook full name and Item2 as the sheet name.
                        Dim oldWs As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, oldSel, oldSheetName, tempOpenedWorkbooks, originalActiveWb, originalActiveWs)
                        Dim newWs As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, newSel, newSheetName, tempOpenedWorkbooks, originalActiveWb, originalActiveWs)

                        ' A missing sheet on either side records a message naming which side
                        ' failed and moves on to the next pair.
                        If oldWs Is Nothing OrElse newWs Is Nothing Then
                            skippedExecutionMessages.Add(BuildBatchMissingMessage(i + 1, oldSel, oldSheetName, newSel, newSheetName, oldWs Is Nothing, newWs Is Nothing))
                            Continue For
                        End If

                        ' Empty columns are removed before merges are undone, so the unmerge step
                        ' reads the already reduced end columns from selectedOpts.
                        If selectedOpts.DeleteEmptyColumnsBeforeCompare Then
                            DeleteEmptyColumnsInSelectedRange(oldWs, True, selectedOpts)
                            DeleteEmptyColumnsInSelectedRange(newWs, False, selectedOpts)
                        End If

                        If selectedOpts.UnmergeMergedRowsBeforeCompare Then
                            UnmergeMergedRowsInSelectedRange(oldWs, True, selectedOpts)
                            UnmergeMergedRowsInSelectedRange(newWs, False, selectedOpts)
                        End If

                        Dim changedCount As Integer = 0
                        Dim unmatchedCount As Integer = 0
                        ' Counts return through ByRef; an exception here leaves the loop for the
                        ' outer Catch, so later pairs are not run, while the Finally still
                        ' restores settings.
                        ExecutePriceComparePair(oldWs, newWs, highlightInPlace, selectedOpts, progressForm, changedCount, unmatchedCount)
                        totalChangedCount += changedCount
                        totalUnmatchedCount += unmatchedCount
                    Next
                Finally
                    Try : app.ScreenUpdating = previousScreenUpdating : Catch : End Try
                    Try : app.EnableEvents = previousEnableEvents : Catch : End Try
                    Try : app.Calculation = previousCalculation : Catch : End Try
                    Try : app.DisplayAlerts = previousDisplayAlerts : Catch : End Try
                End Try

                ' The 300 ms pause keeps the final status visible before the dialog closes.
                progressForm.UpdateStatus("处理完成", 100)
                AddInExecutionGuard.Pulse()
                System.Threading.Thread.Sleep(300)
                If progressForm IsNot Nothing Then progressForm.Close()
                progressForm = Nothing

                ' Temporary workbooks are closed before any message box appears.
                CloseTempWorkbooks(app, tempOpenedWorkbooks)

                ' The group count in the summary includes pairs that were skipped; those are
                ' listed in the following warning.
                ShowTopMostMessage(
                    $"批量价格对比完成，共 {Math.Min(oldSelections.Count, newSelections.Count)} 组" & vbCrLf &
                    $"  价格差异：{totalChangedCount} 项" & vbCrLf &
                    $"  新表未匹配：{totalUnmatchedCount} 项",
                    "价格对比",
                    MessageBoxIcon.Information)
                If skippedExecutionMessages.Count > 0 Then
                    ShowTopMostMessage("以下批量价格对比项未执行：" & vbCrLf & vbCrLf _
                                       & String.Join(vbCrLf & vbCrLf, skippedExecutionMessages.ToArray()), "价格对比", MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                ' On failure, Excel settings have already been restored by the inner Finally; this
                ' path closes the dialog and temporary workbooks and reports only the exception
                ' message.
                Try
                    If progressForm IsNot Nothing Then progressForm.Close()
                Catch
                End Try
                CloseTempWorkbooks(app, tempOpenedWorkbooks)
                ShowTopMostMessage($"价格对比失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Field-by-field copy; any CompareOptions property not listed here falls back to its
        ''' default in the per-pair copy, and Nothing yields a default instance.
        ''' </summary>
        Private Shared Function CloneCompareOptions(source As CompareOptions) As CompareOptions
            If source Is Nothing Then Return New CompareOptions()

            Return New CompareOptions() With {
                .IgnoreTrimSpaces = source.IgnoreTrimSpaces,
                .IgnoreCase = source.IgnoreCase,
                .IgnoreNumPrecision = source.IgnoreNumPrecision,
                .IgnoreEmptyRows = source.IgnoreEmptyRows,
                .SmartStructureCompare = source.SmartStructureCompare,
                .EffectiveSmartStructureCompare = source.EffectiveSmartStructureCompare,
                .CompareMode = source.CompareMode,
                .KeyColumnIndex = source.KeyColumnIndex,
                .OldPriceColumnIndex = source.OldPriceColumnIndex,
                .NewPriceColumnIndex = source.NewPriceColumnIndex,
                .OldStartCol = source.OldStartCol,
                .OldEndCol = source.OldEndCol,
                .OldHeaderRow = source.OldHeaderRow,
                .NewStartCol = source.NewStartCol,
                .NewEndCol = source.NewEndCol,
                .NewHeaderRow = source.NewHeaderRow,
                .DeleteEmptyColumnsBeforeCompare = source.DeleteEmptyColumnsBeforeCompare,
                .UnmergeMergedRowsBeforeCompare = source.UnmergeMergedRowsBeforeCompare
            }
        End Function

        ''' <summary>
        ''' 执行比较前的空列删除（只处理当前选择的列范围）
        ''' </summary>
        ''' <param name="ws">工作表</param>
        ''' <param name="isOldSide">是否为旧表</param>
        ''' <param name="opts">比较选项</param>
        Private Shared Sub DeleteEmptyColumnsInSelectedRange(ws As Worksheet, isOldSide As Boolean, opts As CompareOptions)
            ' Removes columns inside the selection whose header and data cells are all blank, then
            ' updates the key, price and end column indices in opts so they still point at the
            ' same data.
            If ws Is Nothing OrElse opts Is Nothing Then Return

            ' The old-side or new-side column range and header row are picked by isOldSide; an
            ' unset or inverted range makes the method do nothing.
            Dim startCol As Integer = If(isOldSide, opts.OldStartCol, opts.NewStartCol)
            Dim endCol As Integer = If(isOldSide, opts.OldEndCol, opts.NewEndCol)
            Dim headerRow As Integer = If(isOldSide, opts.OldHeaderRow, opts.NewHeaderRow)

            ' 检查选择范围是否有效
            If startCol <= 0 OrElse endCol <= 0 OrElse endCol < startCol OrElse headerRow <= 0 Then Return

            ' 找到结束行（确定包括表头在内有多少行要检查）
            Dim lastRow As Long = FindLastRowInRange(ws, headerRow, startCol, endCol)
            ' The header row is always checked even when no data rows are found.
            If lastRow < headerRow Then lastRow = headerRow

            ' 从右向左遍历选择的列，批量删除无内容的列
            ' 记录每次删除的列号，便于后续调整列索引
            Dim deletedColumns As New List(Of Integer)()

            ' Scanning right to left means a deletion only shifts columns already visited, so
            ' every index stored in deletedColumns is a position from before any deletion.
            For col As Integer = endCol To startCol Step -1
                ' 检查该列是否在表头和数据行都无内容
                If ColumnHasNoData(ws, headerRow, CInt(lastRow), col) Then
                    ' Only rows headerRow through lastRow are deleted and shifted left, so cells
                    ' above the header or below the data in that column stay where they were.
                    Try
                        ' 删除该列
                        ws.Range(ws.Cells(headerRow, col), ws.Cells(lastRow, col)).Delete(XlDeleteShiftDirection.xlShiftToLeft)
                        deletedColumns.Add(col)
                    Catch
                        ' 删除失败时继续
                    End Try
                End If
            Next

            ' 删除列后，调整相关列索引（因为后续列左移）
            If deletedColumns.Count > 0 Then
                ' Ascending order matches what ShiftColumnIndexAfterDeletes is documented to
                ' receive.
                deletedColumns.Sort() ' 升序

                ' 调整关键列索引
                opts.KeyColumnIndex = ShiftColumnIndexAfterDeletes(opts.KeyColumnIndex, deletedColumns)

                ' 更新范围结束列
                If isOldSide Then
                    ' The end column shrinks by the number of deleted columns but never below the
                    ' start; start 2, end 6, deleted {3, 5} gives end 4.
                    opts.OldEndCol = Math.Max(opts.OldStartCol, opts.OldEndCol - deletedColumns.Count)
                    opts.OldPriceColumnIndex = ShiftColumnIndexAfterDeletes(opts.OldPriceColumnIndex, deletedColumns)
                Else
                    opts.NewEndCol = Math.Max(opts.NewStartCol, opts.NewEndCol - deletedColumns.Count)
                    opts.NewPriceColumnIndex = ShiftColumnIndexAfterDeletes(opts.NewPriceColumnIndex, deletedColumns)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Undoes merged blocks that touch the selected area, leaving the block's former value only
        ''' in its top-left cell and the other cells empty.
        ''' </summary>
        Private Shared Sub UnmergeMergedRowsInSelectedRange(ws As Worksheet, isOldSide As Boolean, opts As CompareOptions)
            If ws Is Nothing OrElse opts Is Nothing Then Return

            Dim startCol As Integer = If(isOldSide, opts.OldStartCol, opts.NewStartCol)
            Dim endCol As Integer = If(isOldSide, opts.OldEndCol, opts.NewEndCol)
            Dim headerRow As Integer = If(isOldSide, opts.OldHeaderRow, opts.NewHeaderRow)
            If startCol <= 0 OrElse endCol <= 0 OrElse endCol < startCol OrElse headerRow <= 0 Then Return

            Dim lastRow As Long = FindLastRowInRange(ws, headerRow, startCol, endCol)
            If lastRow < headerRow Then lastRow = headerRow

            ' The area spans the header row to the last data row across the selected columns; a
            ' merged block that extends beyond it is still unmerged in full, because MergeArea
            ' returns the whole block.
            Dim selectionRange As Microsoft.Office.Interop.Excel.Range = ws.Range(ws.Cells(headerRow, startCol), ws.Cells(lastRow, endCol))
            Dim mergedRanges As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                ' Every cell of the range is visited below, and only merged cells are handled.
                mergedRanges = selectionRange
            Catch
                Exit Sub
            End Try
            If mergedRanges Is Nothing Then Exit Sub

            ' Every cell of a merged block is visited in the range. Keying on the
            ' merge area's address makes each block get handled once.
            Dim processed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each cell As Microsoft.Office.Interop.Excel.Range In mergedRanges
                Try
                    ' Cells that are not merged are skipped.
                    If Not CBool(cell.MergeCells) Then Continue For
                    Dim merged As Microsoft.Office.Interop.Excel.Range = cell.MergeArea
                    Dim key As String = merged.Address(ReferenceStyle:=XlReferenceStyle.xlA1, External:=False)
                    If Not processed.Add(key) Then Continue For

                    ' The top-left value is read before UnMerge; clearing the whole block and
                    ' writing back only that value leaves it in the top-left cell, as a value
                    ' rather than a formula, since Value2 is written.
                    Dim topValue As Object = Nothing
                    Try
                        topValue = merged.Cells(1, 1).Value2
                    Catch
                        topValue = Nothing
                    End Try

                    ' An error on one block is swallowed by the outer Catch and the loop goes on
                    ' with the next cell.
                    merged.UnMerge()
                    Try : merged.ClearContents() : Catch : End Try
                    Try : merged.Cells(1, 1).Value2 = topValue : Catch : End Try
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' 删除列后，调整列索引（因为后续列左移）
        ''' </summary>
        ''' <param name="columnIndex">原列索引</param>
        ''' <param name="deletedColumns">已删除的列号列表（升序）</param>
        Private Shared Function ShiftColumnIndexAfterDeletes(columnIndex As Integer, deletedColumns As List(Of Integer)) As Integer
            ' Zero or negative means the index is unset, and it is returned unchanged.
            If columnIndex <= 0 OrElse deletedColumns Is Nothing OrElse deletedColumns.Count = 0 Then
                Return columnIndex
            End If

            Dim adjustedIndex As Integer = columnIndex
            For Each deletedCol As Integer In deletedColumns
                ' A column that was itself deleted maps to 0; for example, with deletions {3, 5},
                ' index 5 returns 0 and index 7 returns 5.
                If deletedCol = columnIndex Then
                    Return 0 ' 列已删除
                End If
                If deletedCol < columnIndex Then
                    adjustedIndex -= 1 ' 该列左移
                End If
            Next

            Return adjustedIndex
        End Function

        ''' <summary>
        ''' 检查列在指定范围内是否都没有数据
        ''' </summary>
        Private Shared Function ColumnHasNoData(ws As Worksheet, startRow As Integer, endRow As Integer, col As Integer) As Boolean
            ' Invalid arguments count as empty.
            If ws Is Nothing OrElse startRow < 1 OrElse endRow < startRow OrElse col < 1 Then Return True

            Try
                ' Value2 of a multi-cell range is a 2-D array, but a single cell returns a scalar,
                ' hence the two branches.
                Dim values = ws.Range(ws.Cells(startRow, col), ws.Cells(endRow, col)).Value2
                If TypeOf values Is System.Object(,) Then
                    Dim arr = DirectCast(values, System.Object(,))
                    For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                        For j As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                            Dim cellVal = arr(i, j)
                            ' Whitespace-only text counts as empty, so a column holding just
                            ' spaces and blanks would be deleted.
                            If cellVal IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellVal.ToString()) Then
                                Return False
                            End If
                        Next
                    Next
                    Return True
                Else
                    If values Is Nothing Then Return True
                    Return String.IsNullOrWhiteSpace(values.ToString())
                End If
            Catch
                ' If reading fails the column is reported as having data, so it is kept.
                Return False
            End Try
        End Function
        ''' <summary>
        ''' 执行单对工作表的价格对比
        ''' </summary>
        Private Shared Sub ExecutePriceComparePair(oldWs As Worksheet, newWs As Worksheet, highlightInPlace As Boolean, opts As CompareOptions, progressForm As CompareProgressDialog, ByRef changedCount As Integer, ByRef unmatchedCount As Integer)
            If oldWs Is Nothing OrElse newWs Is Nothing Then Return

            ' 步骤6
            If progressForm IsNot Nothing Then
                progressForm.UpdateStatus("正在读取价格对比数据...", 20)
                AddInExecutionGuard.Pulse()
            End If

            ' errorMsg is filled by BuildPriceCompareContext when it returns Nothing; the
            ' exception thrown here ends the whole batch through the caller's Catch.
            Dim errorMsg As String = ""
            Dim oldCtx As PriceCompareContext = BuildPriceCompareContext(oldWs, True, opts, errorMsg)
            If oldCtx Is Nothing Then Throw New System.Exception(errorMsg)

            Dim newCtx As PriceCompareContext = BuildPriceCompareContext(newWs, False, opts, errorMsg)
            If newCtx Is Nothing Then Throw New System.Exception(errorMsg)

            ' Both sides must yield the same number of key columns, or the pair is rejected as
            ' invalid.
            If oldCtx.RelativeKeyCols.Count <> newCtx.RelativeKeyCols.Count Then Throw New System.Exception("参数无效")

            ' 步骤7
            If progressForm IsNot Nothing Then
                AddInExecutionGuard.Pulse()
            End If

            Dim rowResults As List(Of PriceCompareRowResult) = BuildPriceCompareRowResults(oldCtx, newCtx, opts)

            Dim diffEntries As List(Of PriceCompareDiffEntry) = ConvertPriceRowResultsToDiffEntries(rowResults)
            ' Only entries categorised "unmatched" or "modified" are counted; Nothing entries and
            ' any other category are ignored.
            changedCount = 0
            unmatchedCount = 0
            For Each entry As PriceCompareDiffEntry In diffEntries
                If entry Is Nothing Then Continue For
                If entry.Category = "unmatched" Then
                    unmatchedCount += 1
                ElseIf entry.Category = "modified" Then
                    changedCount += 1
                End If
            Next

            ' Only the new sheet is changed, and only when highlightInPlace is set; otherwise the
            ' pair contributes counts alone.
            If highlightInPlace Then
                ' 步骤8
                If progressForm IsNot Nothing Then
                    progressForm.UpdateStatus("正在标记新表差异...", 70)
                    AddInExecutionGuard.Pulse()
                End If

                ApplyPriceCompareInPlace(newWs, newCtx, rowResults, diffEntries)
            End If
        End Sub

        ''' <summary>
        ''' 工作表激活时加载对比结果到任务窗格（模块级Handler，避免重复注册）
        ''' </summary>
        Private Shared Sub OnSheetActivateForCompare(sh As Object)
            ' Loads stored results into the task pane when a sheet whose name is a key in the
            ' lookup becomes active; errors are swallowed so the event handler never throws back
            ' into Excel.
            Try
                If _compareResultLookup Is Nothing OrElse _compareTaskPaneControl Is Nothing Then Return
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = TryCast(sh, Microsoft.Office.Interop.Excel.Worksheet)
                If ws Is Nothing Then Return
                ' The lookup is keyed by sheet name only, so same-named sheets in different
                ' workbooks would load the same result.
                If _compareResultLookup.ContainsKey(ws.Name) Then
                    _compareTaskPaneControl.LoadResult(_sheetActivateApp, _compareResultLookup(ws.Name))
                End If
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' 检测价格对比辅助列是否已存在（价格列右侧两列表头分别为"旧表价格"和"差额"则返回true）
        ''' </summary>
        Private Shared Function HasPriceCompareHelperColumns(ws As Worksheet, headerRow As Long, priceColAbsolute As Integer) As Boolean
            ' Looks one and two columns right of the price column for the two helper headers; both
            ' must match after ToSingleLine, ignoring case.
            If ws Is Nothing OrElse headerRow <= 0 OrElse priceColAbsolute <= 0 Then Return False
            Try
                Dim oldPriceHeaderText As String = ""
                Dim deltaHeaderText As String = ""
                ' A cell that cannot be read or converted counts as an empty header, which makes
                ' the check return False.
                Try : oldPriceHeaderText = ToSingleLine(CStr(ws.Cells(headerRow, priceColAbsolute + 1).Value2)) : Catch : oldPriceHeaderText = "" : End Try
                Try : deltaHeaderText = ToSingleLine(CStr(ws.Cells(headerRow, priceColAbsolute + 2).Value2)) : Catch : deltaHeaderText = "" : End Try
                Return String.Equals(oldPriceHeaderText, PriceCompareOldPriceHeader, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(deltaHeaderText, PriceCompareDeltaHeader, StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 若辅助列已存在，将价格列右侧的选择列向右偏移（因为旧表价格+差额列已插入在价格列右侧）
        ''' </summary>
        Private Shared Function AdjustPriceCompareSelectedColumn(selectedCol As Long, priceColAbsolute As Integer, hasHelperColumns As Boolean) As Long
            ' With helper columns present, only columns right of the price column move two places;
            ' price column 5 and selected column 7 give 9, while column 5 itself stays 5.
            If Not hasHelperColumns Then Return selectedCol
            If selectedCol > priceColAbsolute Then Return selectedCol + 2
            Return selectedCol
        End Function

        ''' <summary>
        ''' Returns the named sheet from an already open workbook when possible, otherwise opens the
        ''' file, hides its window, gives focus back to the user's original sheet and records the
        ''' path for later closing.
        ''' </summary>
        Private Shared Function EnsureWorksheetAvailable(app As Microsoft.Office.Interop.Excel.Application, wbFullName As String, sheetName As String, tempOpenedWorkbooks As List(Of String), originalActiveWb As Microsoft.Office.Interop.Excel.Workbook, originalActiveWs As Microsoft.Office.Interop.Excel.Worksheet) As Microsoft.Office.Interop.Excel.Worksheet
            If app Is Nothing Then Return Nothing

            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = GetWorksheet(app, wbFullName, sheetName)
            If ws IsNot Nothing Then Return ws

            ' A blank or nonexistent path returns Nothing, which makes the caller record a skip
            ' message.
            If String.IsNullOrWhiteSpace(wbFullName) OrElse Not File.Exists(wbFullName) Then Return Nothing

            Try
                Dim openedFullPath As String = ""
                Dim opened As Microsoft.Office.Interop.Excel.Workbook = OpenWorkbookForCompare(app, wbFullName, openedFullPath)
                If opened IsNot Nothing Then
                    Try
                        Dim openedWin As Microsoft.Office.Interop.Excel.Window = Nothing
                        Try
                            ' Windows is 1-based, so this is the first window of the opened
                            ' workbook.
                            openedWin = opened.Windows(1)
                        Catch
                            openedWin = Nothing
                        End Try
                        If openedWin IsNot Nothing Then
                            Try : openedWin.Visible = False : Catch : End Try
                        End If
                    Catch
                    End Try

                    ' Focus is handed back to the user's original sheet, or failing that their
                    ' workbook, after opening the file.
                    Try
                        If originalActiveWs IsNot Nothing Then
                            originalActiveWs.Activate()
                        ElseIf originalActiveWb IsNot Nothing Then
                            originalActiveWb.Activate()
                        End If
                    Catch
                    End Try
                End If
                ' The path is recorded whenever OpenWorkbookForCompare reports one, so the
                ' workbook is closed with the others at the end.
                If tempOpenedWorkbooks IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(openedFullPath) Then
                    tempOpenedWorkbooks.Add(openedFullPath)
                End If
                Return GetWorksheetFromWorkbook(opened, sheetName)
            Catch
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
