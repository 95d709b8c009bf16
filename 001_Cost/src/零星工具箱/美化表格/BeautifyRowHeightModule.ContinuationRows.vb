' Grows and splits worksheet rows so that wrapped text in the given data columns stays visible
' when printed. The first pass measures each vertically merged area once and spreads any missing
' height evenly over that area's rows. The split pass targets rows already at 409 points that
' still overflow. It inserts continuation rows beneath them, merges their data cells down across
' the new span and records each split. Each insertion shifts later row numbers, so the split pass
' takes lastRow ByRef and updates the lineage and inserted-row trackers after every single
' insertion. Smaller helpers read widths and heights in points, convert font heights, and pick
' text split positions.
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格

    Partial Public Class BeautifyRowHeightModule

        ''' <summary>
        ''' Visits every data cell of every row that has data, but handles only merges spanning more
        ''' than one row, each exactly once. The top-left cell gives the needed height, which is
        ''' compared with the summed heights of the rows under the merge. Example: a three-row merge
        ''' needs 60 points while its rows total 45, so each row is given 20. A 15-point row becomes
        ''' 20, and a 25-point row is left alone.
        ''' </summary>
        Private Shared Sub ApplyMergedPrintSafeRowHeightCompensation(ByVal ws As Excel.Worksheet, ByVal firstRow As Integer, ByVal lastRow As Integer, ByVal firstCol As Integer, ByVal lastCol As Integer, ByVal dataColumns As IList(Of Integer), ByRef stats As OverflowProcessingStats)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then Exit Sub

            ' Two cells of the same merge, or the same merge reached again from a later row, build
            ' the same key, so its height is computed only once.
            Dim preparedMergeKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' The 1x1 bitmap exists only to supply a Graphics object, whose DPI and text
            ' measurement the height helpers rely on.
            Using bitmap As New Bitmap(1, 1)
                Using graphics As Graphics = Graphics.FromImage(bitmap)
                    For actualRowIndex As Integer = firstRow To lastRow
                        ' Rows with no data in the listed columns are skipped entirely, even if
                        ' they hold merged cells.
                        If Not RowHasDataInColumns(ws, actualRowIndex, dataColumns) Then Continue For

                        For Each columnIndex As Integer In dataColumns
                            Dim cell As Excel.Range = Nothing

                            Try
                                cell = TryCast(ws.Cells(actualRowIndex, columnIndex), Excel.Range)
                            Catch
                                cell = Nothing
                            End Try
                            If cell Is Nothing Then Continue For

                            Dim mergeArea As Excel.Range = Nothing
                            Try
                                If Not Convert.ToBoolean(cell.MergeCells) Then Continue For
                                mergeArea = cell.MergeArea
                            Catch
                                mergeArea = Nothing
                            End Try
                            ' Single-row merges are left out here; only areas covering several
                            ' rows can have height shared across rows.
                            If mergeArea Is Nothing OrElse mergeArea.Rows.Count <= 1 Then Continue For

                            Dim mergeKey As String = $"{mergeArea.Row}:{mergeArea.Column}:{mergeArea.Rows.Count}:{mergeArea.Columns.Count}"
                            If preparedMergeKeys.Contains(mergeKey) Then Continue For
                            ' The key is stored before the range check, so a merge anchored
                            ' outside the range is rejected once and then skipped quickly on later
                            ' visits.
                            preparedMergeKeys.Add(mergeKey)

                            Try
                                ' A merge that starts above firstRow or below lastRow is not
                                ' adjusted, even when one of its cells was reached from a row
                                ' inside the range. If its geometry cannot be read, the error is
                                ' ignored and processing continues.
                                If mergeArea.Row < firstRow OrElse mergeArea.Row > lastRow Then Continue For
                                If mergeArea.Column > lastCol OrElse mergeArea.Column + mergeArea.Columns.Count - 1 < firstCol Then Continue For
                            Catch
                            End Try

                            Dim topLeft As Excel.Range = Nothing
                            Try
                                topLeft = TryCast(mergeArea.Cells(1, 1), Excel.Range)
                            Catch
                                topLeft = Nothing
                            End Try
                            If topLeft Is Nothing Then Continue For

                            Dim safeHeightPoints As Double = GetPrintSafeRequiredRowHeightPoints(topLeft, graphics)
                            If safeHeightPoints <= 0 Then Continue For

                            Dim mergedRowCount As Integer = 1
                            Try
                                mergedRowCount = Math.Max(1, mergeArea.Rows.Count)
                            Catch
                                mergedRowCount = 1
                            End Try

                            ' A row whose height cannot be read adds nothing, so the measured
                            ' shortfall can only look larger, never smaller.
                            Dim mergedHeightPoints As Double = 0
                            For offset As Integer = 0 To mergedRowCount - 1
                                Try
                                    mergedHeightPoints += CDbl(ws.Rows(mergeArea.Row + offset).RowHeight)
                                Catch
                                End Try
                            Next

                            ' The 0.25-point tolerance ignores rounding noise, and
                            ' HasPrintVisibleHeightShortfall must also confirm the gap before any
                            ' row changes.
                            If safeHeightPoints <= mergedHeightPoints + 0.25R Then Continue For
                            If Not HasPrintVisibleHeightShortfall(safeHeightPoints, mergedHeightPoints) Then Continue For

                            ' The share per row is capped at MaximumExcelRowHeightPoints, so a
                            ' very tall need can leave the merge still short.
                            Dim targetRowHeight As Double = Math.Min(MaximumExcelRowHeightPoints, safeHeightPoints / mergedRowCount)

                            For offset As Integer = 0 To mergedRowCount - 1
                                Try
                                    Dim targetRow As Excel.Range = TryCast(ws.Rows(mergeArea.Row + offset), Excel.Range)
                                    If targetRow Is Nothing Then Continue For

                                    Dim currentRowHeight As Double = CDbl(targetRow.RowHeight)
                                    ' Rows are only ever raised, never lowered. The counter is
                                    ' increased once for each row actually changed.
                                    If targetRowHeight > currentRowHeight + 0.25R Then
                                        targetRow.RowHeight = targetRowHeight
                                        stats.PrintSafeAdjustedRowCount += 1
                                    End If
                                Catch
                                End Try
                            Next
                        Next
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Returns the width of the whole merge area for a merged cell, otherwise the cell's own
        ''' width. A null cell or a failed read gives 0. Example: a merge over three 50-point
        ''' columns gives 150.
        ''' </summary>
        Private Shared Function GetEffectiveCellWidthPoints(ByVal cell As Excel.Range) As Double
            If cell Is Nothing Then
                Return 0.0R
            End If

            Try
                If Convert.ToBoolean(cell.MergeCells) Then
                    Dim mergeArea As Excel.Range = cell.MergeArea
                    If mergeArea IsNot Nothing Then
                        Return CDbl(mergeArea.Width)
                    End If
                End If
            Catch
            End Try

            Try
                Return CDbl(cell.Width)
            Catch
                Return 0.0R
            End Try
        End Function

        ''' <summary>
        ''' Prefers the height of the entire row and falls back to the cell's own RowHeight. It
        ''' returns 0 when both reads fail.
        ''' </summary>
        Private Shared Function GetCurrentRowHeightPoints(ByVal cell As Excel.Range) As Double
            If cell Is Nothing Then
                Return 0.0R
            End If

            Try
                Dim entireRow As Excel.Range = cell.EntireRow
                If entireRow IsNot Nothing Then
                    Return CDbl(entireRow.RowHeight)
                End If
            Catch
            End Try

            Try
                Return CDbl(cell.RowHeight)
            Catch
                Return 0.0R
            End Try
        End Function

        ''' <summary>
        ''' Converts the font's line height from pixels to points as pixels × 72 / DpiY. Example: 20
        ''' pixels at 96 DPI gives 15 points. A missing font or graphics, or a failed measurement,
        ''' yields MinimumSafeTextHeightPoints.
        ''' </summary>
        Private Shared Function GetSingleLineTextHeightPoints(ByVal textFont As Font, ByVal graphics As Graphics) As Double
            If textFont Is Nothing OrElse graphics Is Nothing Then
                Return MinimumSafeTextHeightPoints
            End If

            Try
                Return textFont.GetHeight(graphics) * 72.0R / CDbl(graphics.DpiY)
            Catch
                Return MinimumSafeTextHeightPoints
            End Try
        End Function

        ''' <summary>
        ''' True only for a cell merged across columns within a single row. Any failure while
        ''' reading the merge counts as not merged.
        ''' </summary>
        Private Shared Function IsSingleRowMergedCell(ByVal cell As Excel.Range) As Boolean
            If cell Is Nothing Then
                Return False
            End If

            Try
                If Not Convert.ToBoolean(cell.MergeCells) Then
                    Return False
                End If
            Catch
                Return False
            End Try

            Try
                Dim mergeArea As Excel.Range = cell.MergeArea
                Return mergeArea IsNot Nothing AndAlso mergeArea.Rows.Count = 1
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Excel rows cannot exceed 409 points, so a row at that height cannot grow further and can
        ''' only be split. A failed read reports false.
        ''' </summary>
        Private Shared Function IsRowAtHeightLimit(ByVal ws As Excel.Worksheet, ByVal rowIndex As Integer) As Boolean
            If ws Is Nothing OrElse rowIndex <= 0 Then Return False

            Try
                Return CDbl(ws.Rows(rowIndex).RowHeight) >= 409.0R
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Walks rows by hand because inserted rows move everything below them. For each row that
        ''' has data and sits at the height limit, it asks TryBuildOverflowMergeInstruction for an
        ''' instruction per data column. The largest required span decides how many rows to add:
        ''' span minus one rows are inserted below, all data columns are merged down across the
        ''' span, and one split record is added per instruction.
        ''' </summary>
        Private Shared Sub SplitRowsThatStillOverflowAtMaximumHeight(ByVal ws As Excel.Worksheet, ByVal firstRow As Integer, ByRef lastRow As Integer, ByVal firstCol As Integer, ByVal lastCol As Integer, ByVal dataColumns As IList(Of Integer), ByVal safeDelta As Double, ByVal app As Excel.Application, ByVal progress As BeautifyProgressDialog, ByRef stats As OverflowProcessingStats, ByVal splitRecords As IList(Of BeautifyRowHeightSplitRecord), ByVal lineageTracker As OverflowLineageTracker, ByVal insertedRowTracker As OverflowInsertedRowTracker)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then Exit Sub

            Dim actualRowIndex As Integer = firstRow
            Dim processedCount As Integer = 0

            ' lastRow is re-read on every pass because it grows as rows are inserted.
            While actualRowIndex <= lastRow
                If Not RowHasDataInColumns(ws, actualRowIndex, dataColumns) OrElse Not IsRowAtHeightLimit(ws, actualRowIndex) Then
                    actualRowIndex += 1
                    Continue While
                End If

                Dim fallbackMerges As New List(Of OverflowMergeInstruction)()
                ' This key set is shared by every column of the current row and handed to the
                ' instruction builder. It is rebuilt for each row.
                Dim fallbackMergeKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each columnIndex As Integer In dataColumns
                    Dim cell As Excel.Range = Nothing
                    Try
                        cell = TryCast(ws.Cells(actualRowIndex, columnIndex), Excel.Range)
                    Catch
                        cell = Nothing
                    End Try
                    If cell Is Nothing Then Continue For

                    Dim instruction As New OverflowMergeInstruction()
                    Dim evaluation As OverflowCellEvaluation = OverflowCellEvaluation.None
                    If TryBuildOverflowMergeInstruction(cell, safeDelta, instruction, evaluation, fallbackMergeKeys, True) Then fallbackMerges.Add(instruction)
                Next

                If fallbackMerges.Count > 0 Then
                    ' Example: instructions needing spans 2 and 4 give a span of 4, so three rows
                    ' are inserted and rows r through r+3 form the logical row.
                    Dim rowsToAdd As Integer = GetRequiredRowSpan(fallbackMerges)
                    Dim insertedCount As Integer = InsertContinuationRows(ws, actualRowIndex, rowsToAdd - 1, lineageTracker, insertedRowTracker, GetInsertedRowAnchorColumnForMerge(fallbackMerges))
                    stats.InsertedRowCount += insertedCount
                    ' Extending lastRow both keeps this loop covering the rows pushed downward
                    ' and, because it is ByRef, reports the new end to the caller.
                    lastRow += insertedCount

                    ' InsertContinuationRows either inserts every requested row or throws, so the
                    ' block being merged exists here.
                    MergeLogicalRowCells(ws, actualRowIndex, dataColumns, rowsToAdd)

                    For Each instruction As OverflowMergeInstruction In fallbackMerges
                        AddSplitRecord(splitRecords, CreateMergeRecord(ws, actualRowIndex, actualRowIndex + insertedCount, instruction))
                        stats.SplitCellCount += 1
                    Next
                End If

                processedCount += 1
                ' processedCount counts only rows that reached the limit check, not every row
                ' scanned. Progress is reported every fifth such row at a fixed 82 percent, and
                ' failures in status updates are ignored.
                If processedCount Mod 5 = 0 Then
                    Try
                        If app IsNot Nothing Then
                            app.StatusBar = $"增加行高：正在复检最大行高溢出，第 {processedCount} 行..."
                        End If
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus($"正在复检最大行高溢出... 已检查 {processedCount} 行", 82)
                        Catch
                        End Try
                    End If

                    Try
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try
                End If

                If fallbackMerges.Count > 0 Then
                    ' Jumping past the whole span keeps the newly inserted continuation rows from
                    ' being examined again. With a span of 4, the index moves from r to r+4.
                    actualRowIndex += Math.Max(1, GetRequiredRowSpan(fallbackMerges))
                Else
                    actualRowIndex += 1
                End If
            End While
        End Sub

        ''' <summary>
        ''' Binary search for the longest prefix, between 1 and length−1 characters, whose wrapped
        ''' height fits within safeHeightPixels. This assumes height never shrinks as the prefix
        ''' grows. It returns 0 for text shorter than two characters or when even one character is
        ''' too tall. Example with 100 characters: 50 fits, so it tries 75; 75 overflows, so it
        ''' tries 62; and so on until low passes high.
        ''' </summary>
        Private Shared Function FindMaxFittingSplitIndex(ByVal text As String, ByVal textFont As Font, ByVal availableWidthPixels As Integer, ByVal safeHeightPixels As Integer) As Integer
            If String.IsNullOrEmpty(text) OrElse text.Length <= 1 OrElse textFont Is Nothing Then
                Return 0
            End If

            Dim low As Integer = 1
            Dim high As Integer = text.Length - 1
            Dim bestIndex As Integer = 0

            While low <= high
                Dim mid As Integer = (low + high) \ 2
                Dim prefix As String = text.Substring(0, mid)

                If MeasureWrappedTextHeightPixels(prefix, textFont, availableWidthPixels) <= safeHeightPixels Then
                    bestIndex = mid
                    low = mid + 1
                Else
                    high = mid - 1
                End If
            End While

            Return bestIndex
        End Function

        ''' <summary>
        ''' First clamps the index to 1 through length−1 and moves it back by one if it would fall
        ''' between CR and LF. It then scans backward up to SplitBoundarySearchWindow positions for
        ''' a spot just after whitespace or a preferred character. Example: for "abc, def" with 6
        ''' proposed, position 5 follows the space, so the first piece is "abc, ". If no break
        ''' character is found, the clamped index is returned.
        ''' </summary>
        Private Shared Function RefineSplitIndex(ByVal text As String, ByVal proposedIndex As Integer) As Integer
            If String.IsNullOrEmpty(text) Then Return 0

            Dim normalizedIndex As Integer = Math.Max(1, Math.Min(text.Length - 1, proposedIndex))
            If normalizedIndex > 0 AndAlso normalizedIndex < text.Length AndAlso text(normalizedIndex - 1) = ChrW(13) AndAlso text(normalizedIndex) = ChrW(10) Then
                normalizedIndex -= 1
            End If

            Dim searchStart As Integer = Math.Max(1, normalizedIndex - SplitBoundarySearchWindow)
            For probe As Integer = normalizedIndex To searchStart Step -1
                If probe <= 0 OrElse probe >= text.Length Then Continue For

                Dim ch As Char = text(probe - 1)
                If Char.IsWhiteSpace(ch) OrElse IsPreferredSplitCharacter(ch) Then
                    Return probe
                End If
            Next

            Return normalizedIndex
        End Function

        ''' <summary>
        ''' Closing brackets and trailing punctuation in both ASCII and full-width forms. Splitting
        ''' after them keeps the mark with the text it ends.
        ''' </summary>
        Private Shared Function IsPreferredSplitCharacter(ByVal ch As Char) As Boolean
            Select Case ch
                Case "!"c, ")"c, ","c, "-"c, "."c, "/"c, ":"c, ";"c, ">"c, "?"c, "\"c, "]"c, "、"c, "。"c, "》"c, "】"c, "！"c, "）"c, "，"c, "："c, "；"c, "？"c
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Inserts one row directly beneath the source row. It first addresses the row as "n:n" and
        ''' falls back to the numeric index. Formatting is copied from above when possible, with a
        ''' plain insert as the retry. If both attempts fail, it throws an InvalidOperationException
        ''' carrying the first error's message. Invalid arguments also throw, and callers here do
        ''' not catch it.
        ''' </summary>
        Private Shared Sub InsertContinuationRow(ByVal ws As Excel.Worksheet, ByVal sourceRowIndex As Integer)
            If ws Is Nothing OrElse sourceRowIndex <= 0 Then
                Throw New InvalidOperationException("无法插入溢出行。")
            End If

            Dim insertRowIndex As Integer = sourceRowIndex + 1
            Dim insertRow As Excel.Range = Nothing

            Try
                insertRow = TryCast(ws.Rows(insertRowIndex.ToString() & ":" & insertRowIndex.ToString()), Excel.Range)
            Catch
                insertRow = Nothing
            End Try

            If insertRow Is Nothing Then
                Try
                    insertRow = TryCast(ws.Rows(insertRowIndex), Excel.Range)
                Catch
                    insertRow = Nothing
                End Try
            End If

            If insertRow Is Nothing Then
                Throw New InvalidOperationException("无法定位溢出行。")
            End If

            Try
                insertRow.Insert(Excel.XlInsertShiftDirection.xlShiftDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
            Catch ex As Exception
                Try
                    insertRow.Insert(Excel.XlInsertShiftDirection.xlShiftDown)
                Catch innerEx As Exception
                    Throw New InvalidOperationException("插入溢出行失败：" & ex.Message)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Inserts the rows one at a time, each beneath the previous one, so they stack in order.
        ''' Example: source row 10 with 3 rows inserts at 11, then 12, then 13. Both trackers are
        ''' shifted from the new row downward before that row is registered, so the registration
        ''' itself is not shifted. A rowsToAdd of 0 or less inserts nothing.
        ''' </summary>
        Private Shared Function InsertContinuationRows(ByVal ws As Excel.Worksheet, ByVal sourceRowIndex As Integer, ByVal rowsToAdd As Integer, ByVal lineageTracker As OverflowLineageTracker, ByVal insertedRowTracker As OverflowInsertedRowTracker, ByVal anchorColumn As Integer) As Integer
            If ws Is Nothing OrElse sourceRowIndex <= 0 OrElse rowsToAdd <= 0 Then Return 0

            Dim insertedCount As Integer = 0
            For offset As Integer = 1 To rowsToAdd
                Dim insertAt As Integer = sourceRowIndex + insertedCount
                InsertContinuationRow(ws, insertAt)

                Dim insertedRowIndex As Integer = insertAt + 1
                If lineageTracker IsNot Nothing Then
                    lineageTracker.ShiftRowsDown(insertedRowIndex)
                End If

                If insertedRowTracker IsNot Nothing Then
                    insertedRowTracker.ShiftRowsDown(insertedRowIndex)
                    insertedRowTracker.RegisterInsertedRow(insertedRowIndex, anchorColumn)
                End If

                insertedCount += 1
            Next

            Return insertedCount
        End Function

        ''' <summary>
        ''' Takes the largest RequiredRowSpan among the instructions, never less than 1. An empty or
        ''' null list gives 1.
        ''' </summary>
        Private Shared Function GetRequiredRowSpan(ByVal rowMerges As IList(Of OverflowMergeInstruction)) As Integer
            If rowMerges Is Nothing OrElse rowMerges.Count = 0 Then Return 1

            Dim requiredSpan As Integer = 1
            For Each instruction As OverflowMergeInstruction In rowMerges
                If instruction.RequiredRowSpan > requiredSpan Then
                    requiredSpan = instruction.RequiredRowSpan
                End If
            Next

            Return Math.Max(1, requiredSpan)
        End Function

        ''' <summary>
        ''' Merges each data column vertically from the top row through topRowIndex+rowSpan−1. If
        ''' the top cell already belongs to a horizontal merge, the block is widened to that merge's
        ''' columns so it is kept. The key set makes sure such a merge is rebuilt only once even
        ''' when several of its columns are listed. Existing merges are cleared first, then the
        ''' block is merged with wrapping, vertical centering and shrink-to-fit turned off. Each
        ''' step's failure is ignored on its own.
        ''' </summary>
        Private Shared Sub MergeLogicalRowCells(ByVal ws As Excel.Worksheet, ByVal topRowIndex As Integer, ByVal dataColumns As IList(Of Integer), ByVal rowSpan As Integer)
            If ws Is Nothing OrElse topRowIndex <= 0 OrElse rowSpan <= 1 OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then Exit Sub

            Dim bottomRowIndex As Integer = topRowIndex + rowSpan - 1
            Dim mergedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each columnIndex As Integer In dataColumns
                If columnIndex <= 0 Then Continue For

                Dim topCell As Excel.Range = Nothing
                Try
                    topCell = TryCast(ws.Cells(topRowIndex, columnIndex), Excel.Range)
                Catch
                    topCell = Nothing
                End Try
                If topCell Is Nothing Then Continue For

                Dim resolvedLeftColumn As Integer = columnIndex
                Dim resolvedRightColumn As Integer = columnIndex
                Try
                    If Convert.ToBoolean(topCell.MergeCells) Then
                        Dim existingMerge As Excel.Range = topCell.MergeArea
                        If existingMerge IsNot Nothing Then
                            resolvedLeftColumn = existingMerge.Column
                            resolvedRightColumn = existingMerge.Column + existingMerge.Columns.Count - 1
                            Dim existingKey As String = $"{existingMerge.Row}:{existingMerge.Column}:{existingMerge.Rows.Count}:{existingMerge.Columns.Count}"
                            If mergedKeys.Contains(existingKey) Then Continue For
                            mergedKeys.Add(existingKey)
                        End If
                    End If
                Catch
                    ' If the existing merge cannot be read, only the single column is merged.
                    resolvedLeftColumn = columnIndex
                    resolvedRightColumn = columnIndex
                End Try

                Try
                    Dim mergeRange As Excel.Range = ws.Range(ws.Cells(topRowIndex, resolvedLeftColumn), ws.Cells(bottomRowIndex, resolvedRightColumn))
                    If mergeRange Is Nothing Then Continue For

                    Try
                        mergeRange.UnMerge()
                    Catch
                    End Try

                    Try
                        mergeRange.Merge(Type.Missing)
                    Catch
                    End Try

                    Try
                        mergeRange.WrapText = True
                    Catch
                    End Try

                    Try
                        mergeRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch
                    End Try

                    Try
                        mergeRange.ShrinkToFit = False
                    Catch
                    End Try
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Divides safeDelta by the tallest vertical merge found in the row's data columns, so the
        ''' extra height spread over those rows adds up to safeDelta. Example: 12 points with a
        ''' merge spanning three rows gives 4 points per row. Without such a merge, the full delta
        ''' is returned. Cells that cannot be read are ignored.
        ''' </summary>
        Private Shared Function GetDistributedRowHeightDelta(ByVal ws As Excel.Worksheet, ByVal rowIndex As Integer, ByVal dataColumns As IList(Of Integer), ByVal safeDelta As Double) As Double
            If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 OrElse safeDelta <= 0 Then
                Return 0.0R
            End If

            Dim maxSpan As Integer = 1

            For Each columnIndex As Integer In dataColumns
                Dim cell As Excel.Range = Nothing

                Try
                    cell = TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range)
                    If cell Is Nothing OrElse Not Convert.ToBoolean(cell.MergeCells) Then Continue For

                    Dim mergeArea As Excel.Range = cell.MergeArea
                    If mergeArea Is Nothing OrElse mergeArea.Rows.Count <= 1 Then Continue For
                    maxSpan = Math.Max(maxSpan, mergeArea.Rows.Count)
                Catch
                End Try
            Next

            If maxSpan <= 1 Then
                Return safeDelta
            End If

            Return safeDelta / maxSpan
        End Function

        ''' <summary>
        ''' Turns wrapping on, then writes the text as Value2, with null written as an empty string.
        ''' Invalid coordinates do nothing, and failures at either step are ignored.
        ''' </summary>
        Private Shared Sub WriteCellText(ByVal ws As Excel.Worksheet, ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal text As String)
            If ws Is Nothing OrElse rowIndex <= 0 OrElse columnIndex <= 0 Then Exit Sub

            Dim targetCell As Excel.Range = Nothing
            Try
                targetCell = TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range)
            Catch
                targetCell = Nothing
            End Try
            If targetCell Is Nothing Then Exit Sub

            Try
                targetCell.WrapText = True
            Catch
            End Try

            Try
                targetCell.Value2 = If(text, "")
            Catch
            End Try
        End Sub
    End Class

End Namespace
