' Splits merged areas and long cell text at horizontal page breaks so that each printed or PDF
' page shows its own part of the content. It also sets row heights for those rows and reports
' progress while it works. On the merge path, ClearManualHorizontalPageBreaks and
' UnmergeRangesCrossingManualPageBreaks take the break rows inside a block.
' SplitMergedAreaByManualPageBreaks then cuts each crossing merge into one merge per page, shares
' the value out through BuildPageSegmentValues and SplitTextByPageSegmentCount, and re-merges each
' part in MergePageSegmentRange. On the text path, ApplyPrintVisiblePageSegments writes
' font-measured pieces into consecutive rows, and ApplyPrintVisibleLogicalRowHeights spreads the
' needed height over them. OverflowLineageTracker maps cell keys to root info, and ShiftRowsDown
' keeps those keys in step with inserted rows; nearly every COM call swallows its own errors so
' one failing cell does not stop the pass.
Imports System.Drawing
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格
    Partial Public Class BeautifyRowHeightModule

#Region "打印/PDF等比例缩放范围内增加行高"
        ''' <summary>
        ''' Removes manual breaks whose row is strictly below firstRow and no lower than lastRow,
        ''' because a break row is the first row of the next page. For example, with rows 5 to 40,
        ''' breaks at 6 and 40 are deleted, while breaks at 5 and 41 stay.
        ''' </summary>
        Private Shared Sub ClearManualHorizontalPageBreaks(ws As Worksheet, firstRow As Integer, lastRow As Integer)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow Then Exit Sub
            Try
                ' The loop runs from Count down to 1 because deleting a break renumbers the later
                ' items in HPageBreaks, and an upward loop would skip entries.
                For i As Integer = ws.HPageBreaks.Count To 1 Step -1
                    Dim pb As HPageBreak = Nothing
                    Try
                        pb = ws.HPageBreaks(i)
                    Catch
                        pb = Nothing
                    End Try
                    If pb Is Nothing Then Continue For
                    Dim pbRow As Integer = 0
                    Try
                        pbRow = pb.Location.Row
                    Catch
                        pbRow = 0
                    End Try
                    If pbRow <= firstRow OrElse pbRow > lastRow Then Continue For
                    Try
                        If pb.Type = XlPageBreak.xlPageBreakManual Then
                            pb.Delete()
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Collects break rows inside the block, then scans every cell and sends each merged area
        ''' that a break cuts through to SplitMergedAreaByManualPageBreaks. Break Type is not
        ''' checked here, so automatic breaks in HPageBreaks count as well.
        ''' </summary>
        Private Shared Sub UnmergeRangesCrossingManualPageBreaks(ws As Worksheet, firstRow As Integer, lastRow As Integer, firstCol As Integer, lastCol As Integer)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol Then Exit Sub

            Dim breakRows As New List(Of Integer)
            Try
                For bi As Integer = 1 To ws.HPageBreaks.Count
                    Dim pb As HPageBreak = Nothing
                    Try
                        pb = ws.HPageBreaks(bi)
                    Catch
                        pb = Nothing
                    End Try
                    If pb Is Nothing Then Continue For
                    Dim pbRow As Integer = 0
                    Try
                        pbRow = pb.Location.Row
                    Catch
                        pbRow = 0
                    End Try
                    ' This uses the same half-open window (firstRow, lastRow] as
                    ' ClearManualHorizontalPageBreaks, so a break sitting on firstRow is ignored.
                    If pbRow > firstRow AndAlso pbRow <= lastRow Then breakRows.Add(pbRow)
                Next
            Catch
            End Try
            ' Without a break inside the block there is nothing to split, so the cell scan is
            ' skipped.
            If breakRows.Count = 0 Then Exit Sub

            ' A merged area is met once for each of its cells, so its bounds key makes sure it is
            ' handled only once.
            Dim processedMergeKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For r As Integer = firstRow To lastRow
                For c As Integer = firstCol To lastCol
                    Try
                        Dim cell = TryCast(ws.Cells(r, c), Range)
                        If cell Is Nothing OrElse Not Convert.ToBoolean(cell.MergeCells) Then Continue For
                        Dim mergeArea = cell.MergeArea
                        If mergeArea Is Nothing Then Continue For
                        Dim mergeTopRow As Integer = mergeArea.Row
                        Dim mergeBottomRow As Integer = mergeArea.Row + mergeArea.Rows.Count - 1
                        Dim mergeLeftCol As Integer = mergeArea.Column
                        Dim mergeRightCol As Integer = mergeArea.Column + mergeArea.Columns.Count - 1
                        ' Merges that only partly overlap the block are still handled as a whole;
                        ' only areas lying fully outside it are skipped.
                        If mergeBottomRow <= firstRow OrElse mergeTopRow > lastRow Then Continue For
                        If mergeRightCol < firstCol OrElse mergeLeftCol > lastCol Then Continue For

                        ' For example, B3:D8 gives the key "3:2:8:4".
                        Dim mergeKey As String = $"{mergeTopRow}:{mergeLeftCol}:{mergeBottomRow}:{mergeRightCol}"
                        If processedMergeKeys.Contains(mergeKey) Then Continue For
                        processedMergeKeys.Add(mergeKey)

                        Dim crossesManualBreak As Boolean = False
                        For Each br As Integer In breakRows
                            ' A break crosses the merge only when it lies in (top, bottom]. With
                            ' rows 3 to 8, a break at 6 crosses, but a break at 3 (the merge
                            ' already starts a page) or at 9 does not.
                            If mergeTopRow < br AndAlso br <= mergeBottomRow Then
                                crossesManualBreak = True
                                Exit For
                            End If
                        Next
                        If Not crossesManualBreak Then Continue For
                        ' After the split, the new segment merges come up later in the scan under
                        ' new keys. No break lies strictly inside them, so they are left as they
                        ' are.
                        SplitMergedAreaByManualPageBreaks(ws, mergeArea, breakRows)
                    Catch
                    End Try
                Next
            Next
        End Sub

        ''' <summary>
        ''' Captures the bounds and the top-left value before UnMerge, then rebuilds the area as one
        ''' merge for each page segment.
        ''' </summary>
        Private Shared Sub SplitMergedAreaByManualPageBreaks(ws As Worksheet, mergeArea As Range, breakRows As IList(Of Integer))
            If ws Is Nothing OrElse mergeArea Is Nothing OrElse breakRows Is Nothing OrElse breakRows.Count = 0 Then Exit Sub
            Dim mergeTopRow As Integer = 0
            Dim mergeBottomRow As Integer = 0
            Dim mergeLeftCol As Integer = 0
            Dim mergeRightCol As Integer = 0
            Try
                mergeTopRow = mergeArea.Row
                mergeBottomRow = mergeArea.Row + mergeArea.Rows.Count - 1
                mergeLeftCol = mergeArea.Column
                mergeRightCol = mergeArea.Column + mergeArea.Columns.Count - 1
            Catch
                ' If the bounds cannot be read, it exits before unmerging, so the original merge
                ' stays whole.
                Exit Sub
            End Try

            Dim originalValue As Object = Nothing
            Try
                originalValue = (TryCast(mergeArea.Cells(1, 1), Range)).Value2
            Catch
                originalValue = Nothing
            End Try

            Try
                mergeArea.UnMerge()
            Catch
            End Try

            ' Relies on breakRows being in ascending order, and any break not above segmentStart
            ' is ignored. Example: rows 3 to 12 with breaks at 6 and 10 give (3,5), (6,9) and
            ' (10,12).
            Dim segmentRanges As New List(Of Tuple(Of Integer, Integer))
            Dim segmentStart As Integer = mergeTopRow
            For Each breakRow As Integer In breakRows
                If breakRow > segmentStart AndAlso breakRow <= mergeBottomRow Then
                    segmentRanges.Add(Tuple.Create(segmentStart, breakRow - 1))
                    segmentStart = breakRow
                End If
            Next
            ' The last segment runs from the final break (or the top row) down to the merge
            ' bottom.
            If segmentStart <= mergeBottomRow Then
                segmentRanges.Add(Tuple.Create(segmentStart, mergeBottomRow))
            End If

            ' A segment without a value gets Nothing, and MergePageSegmentRange then leaves its
            ' top-left cell untouched.
            Dim segmentValues As List(Of Object) = BuildPageSegmentValues(originalValue, segmentRanges.Count)
            For segIndex As Integer = 0 To segmentRanges.Count - 1
                Dim segValue As Object = Nothing
                If segIndex < segmentValues.Count Then segValue = segmentValues(segIndex)
                MergePageSegmentRange(ws, segmentRanges(segIndex).Item1, segmentRanges(segIndex).Item2, mergeLeftCol, mergeRightCol, segValue)
            Next
        End Sub

        ''' <summary>
        ''' Non-string values (numbers read through Value2, for example) and text that fails
        ''' IsPrintVisibleMeasurementCandidate stay whole in the first segment, and the other
        ''' segments get Nothing. Only candidate text is divided.
        ''' </summary>
        Private Shared Function BuildPageSegmentValues(originalValue As Object, segmentCount As Integer) As List(Of Object)
            Dim segmentValues As New List(Of Object)
            If segmentCount <= 0 Then Return segmentValues

            Dim text As String = TryCast(originalValue, String)
            If String.IsNullOrWhiteSpace(text) OrElse Not IsPrintVisibleMeasurementCandidate(text) Then
                For i As Integer = 0 To segmentCount - 1
                    segmentValues.Add(If(i = 0, originalValue, Nothing))
                Next
                Return segmentValues
            End If

            Dim lineSegments As List(Of String) = SplitTextByPageSegmentCount(text, segmentCount)
            For Each segmentText As String In lineSegments
                segmentValues.Add(segmentText)
            Next
            ' Padding uses "" rather than Nothing, so MergePageSegmentRange still writes these
            ' cells and clears any text left over.
            While segmentValues.Count < segmentCount
                segmentValues.Add("")
            End While
            Return segmentValues
        End Function

        ''' <summary>
        ''' When there are at least as many lines as segments, whole lines are handed out. Otherwise
        ''' the text is cut by character count, which may break inside a word.
        ''' </summary>
        Private Shared Function SplitTextByPageSegmentCount(text As String, segmentCount As Integer) As List(Of String)
            Dim result As New List(Of String)
            If segmentCount <= 0 Then Return result

            Dim normalizedText As String = NormalizePrintableText(text)
            If String.IsNullOrEmpty(normalizedText) Then
                For i As Integer = 1 To segmentCount
                    result.Add("")
                Next
                Return result
            End If

            Dim lines() As String = normalizedText.Split(New String() {ControlChars.Lf}, StringSplitOptions.None)
            If lines.Length >= segmentCount Then
                Dim lineCursor As Integer = 0
                For i As Integer = 0 To segmentCount - 1
                    Dim remainingLines As Integer = lines.Length - lineCursor
                    Dim remainingSegments As Integer = segmentCount - i
                    ' Each segment takes the ceiling of the remaining lines divided by the
                    ' remaining segments. Seven lines over three segments become 3, then
                    ' ceil(4/2)=2, then 2.
                    Dim lineCount As Integer = Math.Max(1, CInt(Math.Ceiling(remainingLines / CDbl(remainingSegments))))
                    Dim chunk As New List(Of String)
                    For j As Integer = 1 To lineCount
                        If lineCursor >= lines.Length Then Exit For
                        chunk.Add(lines(lineCursor))
                        lineCursor += 1
                    Next
                    result.Add(String.Join(ControlChars.Lf, chunk))
                Next
                Return result
            End If

            Dim cursor As Integer = 0
            For i As Integer = 0 To segmentCount - 1
                Dim remainingChars As Integer = normalizedText.Length - cursor
                Dim remainingSegments As Integer = segmentCount - i
                ' The last segment takes all the remaining characters. Ten characters over three
                ' segments give ceil(10/3)=4, then ceil(6/2)=3, then 3.
                Dim takeCount As Integer = If(remainingSegments <= 1, remainingChars, Math.Max(1, CInt(Math.Ceiling(remainingChars / CDbl(remainingSegments)))))
                ' This handles text shorter than the segment count. "ab" over three segments gives
                ' "a", "b" and "".
                If cursor >= normalizedText.Length Then
                    result.Add("")
                Else
                    takeCount = Math.Min(takeCount, normalizedText.Length - cursor)
                    result.Add(normalizedText.Substring(cursor, takeCount))
                    cursor += takeCount
                End If
            Next
            While result.Count < segmentCount
                result.Add("")
            End While
            Return result
        End Function

        ''' <summary>
        ''' Merges only when the range spans more than one cell, but wrap, no-shrink and vertical
        ''' centring are applied even to single cells. A value of Nothing leaves the cell content
        ''' alone.
        ''' </summary>
        Private Shared Sub MergePageSegmentRange(ws As Worksheet, topRow As Integer, bottomRow As Integer, leftCol As Integer, rightCol As Integer, originalValue As Object)
            If ws Is Nothing OrElse topRow <= 0 OrElse bottomRow < topRow OrElse leftCol <= 0 OrElse rightCol < leftCol Then Exit Sub
            Try
                Dim mergeRange As Range = ws.Range(ws.Cells(topRow, leftCol), ws.Cells(bottomRow, rightCol))
                If mergeRange Is Nothing Then Exit Sub

                If bottomRow > topRow OrElse rightCol > leftCol Then
                    Try
                        mergeRange.Merge()
                    Catch
                    End Try
                End If

                Try : mergeRange.WrapText = True : Catch : End Try
                Try : mergeRange.ShrinkToFit = False : Catch : End Try
                Try : mergeRange.VerticalAlignment = XlVAlign.xlVAlignCenter : Catch : End Try

                If originalValue IsNot Nothing Then
                    Try
                        Dim topLeftCell = TryCast(ws.Cells(topRow, leftCol), Range)
                        ' The top-left cell is written when it is blank or holds something other
                        ' than the segment's value, so a segment replaces the full original text.
                        If topLeftCell IsNot Nothing AndAlso (IsCellBlank(topLeftCell) OrElse Not Object.Equals(topLeftCell.Value2, originalValue)) Then
                            topLeftCell.Value2 = originalValue
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' A cell counts as blank when its Value2 is null, its text is only whitespace, or it
        ''' cannot be read.
        ''' </summary>
        Private Shared Function IsCellBlank(cell As Range) As Boolean
            If cell Is Nothing Then Return True
            Try
                Dim value As Object = cell.Value2
                If value Is Nothing Then Return True
                Return String.IsNullOrWhiteSpace(value.ToString())
            Catch
                Return True
            End Try
        End Function

        ''' <summary>
        ''' The tallest requirement among the row's instructions decides the span, so only the
        ''' maximum RequiredHeightPoints is passed on. When nothing positive is required, the
        ''' current span is kept, with a minimum of 1.
        ''' </summary>
        Private Shared Function GetRequiredRowSpanForCurrentCapacity(rowMerges As IList(Of OverflowMergeInstruction), safeDelta As Double, currentTotalHeight As Double, currentRowSpan As Integer) As Integer
            If rowMerges Is Nothing OrElse rowMerges.Count = 0 Then Return Math.Max(1, currentRowSpan)
            Dim requiredHeightPoints As Double = 0R
            For Each instruction As OverflowMergeInstruction In rowMerges
                If instruction.RequiredHeightPoints > requiredHeightPoints Then
                    requiredHeightPoints = instruction.RequiredHeightPoints
                End If
            Next
            If requiredHeightPoints <= 0R Then Return Math.Max(1, currentRowSpan)
            Return GetPrintVisibleRequiredRowSpan(requiredHeightPoints, safeDelta, currentTotalHeight, currentRowSpan)
        End Function

        ''' <summary>
        ''' There is a shortfall only when the required height goes past the current height plus a
        ''' tolerance. That tolerance is the larger of 2 points and the current height times
        ''' PrintVisibleExpansionToleranceRatio. A zero current height with any positive requirement
        ''' always counts as a shortfall.
        ''' </summary>
        Private Shared Function HasPrintVisibleHeightShortfall(requiredHeightPoints As Double, currentTotalHeight As Double) As Boolean
            If requiredHeightPoints <= 0R Then Return False
            If currentTotalHeight <= 0R Then Return True

            Dim toleranceHeight As Double = Math.Max(2R, currentTotalHeight * PrintVisibleExpansionToleranceRatio)
            Return requiredHeightPoints > (currentTotalHeight + toleranceHeight)
        End Function

        ''' <summary>
        ''' Returns an empty list when the column bounds are invalid, instead of raising an error.
        ''' </summary>
        Private Shared Function GetColumnIndexesInRange(firstCol As Integer, lastCol As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)
            If firstCol <= 0 OrElse lastCol < firstCol Then Return result
            For colNumber As Integer = firstCol To lastCol
                result.Add(colNumber)
            Next
            Return result
        End Function

        ''' <summary>
        ''' For each instruction, the text is split into rowSpan pieces, measured against the top
        ''' cell's font and width. Piece i goes into row topRowIndex+i of the same column.
        ''' Instructions without a column or without text are skipped.
        ''' </summary>
        Private Shared Sub ApplyPrintVisiblePageSegments(ws As Worksheet, topRowIndex As Integer, rowSpan As Integer, rowInstructions As IList(Of OverflowMergeInstruction), graphics As Graphics)
            If ws Is Nothing OrElse topRowIndex <= 0 OrElse rowSpan <= 0 OrElse rowInstructions Is Nothing OrElse rowInstructions.Count = 0 Then Exit Sub

            For Each instruction As OverflowMergeInstruction In rowInstructions
                If instruction.ColumnIndex <= 0 OrElse String.IsNullOrWhiteSpace(instruction.SourceText) Then Continue For
                Try
                    Dim sourceCell = TryCast(ws.Cells(topRowIndex, instruction.ColumnIndex), Range)
                    If sourceCell Is Nothing Then Continue For
                    Dim segments As List(Of String) = SplitPrintVisibleTextIntoSegments(sourceCell, instruction.SourceText, rowSpan, graphics)
                    For i As Integer = 0 To rowSpan - 1
                        Dim targetCell = TryCast(ws.Cells(topRowIndex + i, instruction.ColumnIndex), Range)
                        If targetCell Is Nothing Then Continue For
                        Try
                            ' Unmerging comes first so that each row holds its own piece; a cell
                            ' still inside a merged area cannot show separate text.
                            If Convert.ToBoolean(targetCell.MergeCells) Then targetCell.UnMerge()
                        Catch
                        End Try
                        Try : targetCell.WrapText = True : Catch : End Try
                        Try : targetCell.ShrinkToFit = False : Catch : End Try
                        Try : targetCell.VerticalAlignment = XlVAlign.xlVAlignCenter : Catch : End Try
                        Try
                            ' Rows beyond the pieces returned get "", which clears any old text in
                            ' them.
                            targetCell.Value2 = If(i < segments.Count, segments(i), "")
                        Catch
                        End Try
                    Next
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Every segment except the last gets the largest prefix that fits the target height, after
        ''' RefineSplitIndex adjusts the cut. The last segment takes whatever is left. Line breaks
        ''' at each cut are trimmed so that no piece starts or ends with an empty line.
        ''' </summary>
        Private Shared Function SplitPrintVisibleTextIntoSegments(sourceCell As Range, sourceText As String, segmentCount As Integer, graphics As Graphics) As List(Of String)
            Dim segments As New List(Of String)
            If segmentCount <= 0 Then Return segments

            Dim normalizedText As String = NormalizePrintableText(sourceText)
            If String.IsNullOrEmpty(normalizedText) Then
                For i As Integer = 1 To segmentCount
                    segments.Add("")
                Next
                Return segments
            End If

            Using textFont As System.Drawing.Font = CreateFontFromCell(sourceCell)
                Dim availableWidthPixels As Integer = GetPrintVisibleAvailableWidthPixels(sourceCell, graphics)
                Dim targetSegmentHeightPixels As Integer = GetPrintVisibleSegmentTargetHeightPixels(sourceCell, normalizedText, segmentCount, textFont, availableWidthPixels)
                Dim remaining As String = normalizedText
                For segmentIndex As Integer = 0 To segmentCount - 1
                    If segmentIndex = segmentCount - 1 OrElse String.IsNullOrEmpty(remaining) Then
                        segments.Add(remaining)
                        remaining = ""
                        Continue For
                    End If

                    Dim splitIndex As Integer = FindMaxFittingSplitIndex(remaining, textFont, availableWidthPixels, targetSegmentHeightPixels)
                    splitIndex = RefineSplitIndex(remaining, splitIndex)
                    ' A cut at 0 or at the full length would give an empty piece or leave nothing
                    ' for later rows, so the character-share fallback is used instead.
                    If splitIndex <= 0 OrElse splitIndex >= remaining.Length Then
                        splitIndex = GetFallbackPrintVisibleSegmentIndex(remaining, segmentCount - segmentIndex)
                    End If
                    segments.Add(remaining.Substring(0, splitIndex).TrimEnd(ControlChars.Lf, ControlChars.Cr))
                    remaining = remaining.Substring(splitIndex).TrimStart(ControlChars.Lf, ControlChars.Cr)
                Next
            End Using

            While segments.Count < segmentCount
                segments.Add("")
            End While
            Return segments
        End Function

        ''' <summary>
        ''' The target is the largest of three font heights, 2.5 line heights, and the wrapped text
        ''' height averaged per segment. Example: Height 16 and GetHeight 15.3 give max(48, 39) =
        ''' 48, and 300 pixels of wrapped text over 4 segments gives 75, so 75 is returned.
        ''' </summary>
        Private Shared Function GetPrintVisibleSegmentTargetHeightPixels(sourceCell As Range, text As String, segmentCount As Integer, textFont As System.Drawing.Font, availableWidthPixels As Integer) As Integer
            ' With no font, no usable width or no segments, the target falls back to one font
            ' height, or 16 pixels when there is no font.
            If textFont Is Nothing OrElse availableWidthPixels <= 1 OrElse segmentCount <= 0 Then Return Math.Max(1, If(textFont IsNot Nothing, textFont.Height, 16))

            Dim originalTextHeight As Integer = MeasureWrappedTextHeightPixels(text, textFont, availableWidthPixels)
            ' 打印扩行是为了保证每个分页段落截止前的主体内容可见，不是为了
            ' 让后续页为尾行预留完整一行高。因此这里使用“累计段高均摊后的
            ' 真实内容高度”来找切点，避免把测试字符导致的延展全部转成空白行。
            Dim averageTextHeightPerSegment As Integer = CInt(Math.Ceiling(originalTextHeight / CDbl(segmentCount)))
            Return Math.Max(Math.Max(textFont.Height * 3, CInt(Math.Ceiling(textFont.GetHeight() * 2.5))), averageTextHeightPerSegment)
        End Function

        ''' <summary>
        ''' Takes an even share of the text, clamped to between 1 and length-1. It then walks back
        ''' up to 80 characters looking for a line feed, a semicolon or a full stop and cuts just
        ''' after it; if none is found, the even share is used.
        ''' </summary>
        Private Shared Function GetFallbackPrintVisibleSegmentIndex(text As String, remainingSegments As Integer) As Integer
            If String.IsNullOrEmpty(text) Then Return 0
            If remainingSegments <= 1 Then Return text.Length

            Dim idealLength As Integer = Math.Max(1, Math.Min(text.Length - 1, CInt(Math.Ceiling(text.Length / CDbl(remainingSegments)))))
            ' Example: 100 characters with 3 segments left give an ideal of 34. If the character
            ' at 0-based index 29 is '。', the result is 30, so the first piece ends with that
            ' mark.
            For i As Integer = idealLength To Math.Max(1, idealLength - 80) Step -1
                Select Case text(i - 1)
                    Case ControlChars.Lf, "；"c, ";"c, "。"c
                        Return i
                End Select
            Next
            Return idealLength
        End Function

        ''' <summary>
        ''' Adds 6 points to the requirement and divides it evenly over the span, clamping each row
        ''' between 8 points and MaximumExcelRowHeightPoints. Rows are only raised, and only by more
        ''' than 1 point, unless forceDistribute also lets heights go down. Example: 90 points over
        ''' 3 rows gives 32 per row; a row at 31.5 stays as it is, while a row at 15 becomes 32.
        ''' </summary>
        Private Shared Function ApplyPrintVisibleLogicalRowHeights(ws As Worksheet, topRowIndex As Integer, rowSpan As Integer, requiredHeightPoints As Double, forceDistribute As Boolean) As Integer
            If ws Is Nothing OrElse topRowIndex <= 0 OrElse rowSpan <= 0 OrElse requiredHeightPoints <= 0R Then Return 0

            Dim changedRows As Integer = 0
            Dim requestedTotalHeight As Double = requiredHeightPoints + 6R
            Dim perRowHeight As Double = Math.Min(MaximumExcelRowHeightPoints, Math.Max(8R, requestedTotalHeight / Math.Max(1, rowSpan)))
            For i As Integer = 0 To rowSpan - 1
                Try
                    Dim rowRange = TryCast(ws.Rows(topRowIndex + i, Type.Missing), Range)
                    If rowRange Is Nothing Then Continue For
                    Dim currentHeight As Double = CDbl(rowRange.RowHeight)
                    If forceDistribute OrElse perRowHeight > currentHeight + 1R Then
                        rowRange.RowHeight = perRowHeight
                        changedRows += 1
                    End If
                Catch
                End Try
            Next
            ' Returns the number of rows whose height was written, so callers can tell whether
            ' anything changed.
            Return changedRows
        End Function

        ''' <summary>
        ''' Maps progress into the 82 to 90 percent band of the dialog. Example: 50 of 200 rows
        ''' gives 82 + 2 = 84. Clamping totalRows to at least 1 avoids dividing by zero, and all
        ''' errors are swallowed so that reporting never interrupts the work.
        ''' </summary>
        Private Shared Sub ReportPrintVisibleProgress(app As Excel.Application, progress As BeautifyProgressDialog, scannedRows As Integer, totalRows As Integer)
            Try
                If app IsNot Nothing Then app.StatusBar = $"增加行高：正在按打印/PDF可见内容扩展行，第 {scannedRows}/{Math.Max(1, totalRows)} 行..."
            Catch
            End Try
            If progress IsNot Nothing Then
                Try
                    Dim percent As Integer = 82 + Math.Min(8, CInt((scannedRows / CDbl(Math.Max(1, totalRows))) * 8R))
                    progress.UpdateStatus($"正在按打印/PDF可见内容扩展行... {scannedRows}/{Math.Max(1, totalRows)} 行", percent)
                Catch
                End Try
            End If
        End Sub
#End Region

        Private NotInheritable Partial Class OverflowLineageTracker
            ''' <summary>
            ''' Maps a cell key built by CreateCellKey to the root that the cell's overflow text
            ''' first came from, using a case-insensitive comparer.
            ''' </summary>
            Private ReadOnly _rootsByCell As Dictionary(Of String, OverflowRootInfo)

            Public Sub New()
                _rootsByCell = New Dictionary(Of String, OverflowRootInfo)(StringComparer.OrdinalIgnoreCase)
            End Sub

            ''' <summary>
            ''' After a row is inserted at insertRowIndex, entries at or below that row move down
            ''' one. No two keys can collide, because moved rows all land below insertRowIndex and
            ''' unmoved rows are all above it. Keys that TryParseCellKey rejects are dropped.
            ''' Example: roots at rows 4 and 7 with an insert at 5 end up at 4 and 8.
            ''' </summary>
            Public Sub ShiftRowsDown(insertRowIndex As Integer)
                If insertRowIndex <= 0 OrElse _rootsByCell.Count = 0 Then Exit Sub

                ' Since the keys change, the entries are rebuilt into a separate dictionary
                ' instead of being edited while the original is enumerated.
                Dim shiftedRoots As New Dictionary(Of String, OverflowRootInfo)(StringComparer.OrdinalIgnoreCase)
                For Each pair As KeyValuePair(Of String, OverflowRootInfo) In _rootsByCell
                    Dim rowIndex As Integer = 0
                    Dim columnIndex As Integer = 0
                    If TryParseCellKey(pair.Key, rowIndex, columnIndex) Then
                        If rowIndex >= insertRowIndex Then
                            rowIndex += 1
                        End If
                        shiftedRoots(CreateCellKey(rowIndex, columnIndex)) = pair.Value
                    End If
                Next

                _rootsByCell.Clear()
                For Each pair As KeyValuePair(Of String, OverflowRootInfo) In shiftedRoots
                    _rootsByCell(pair.Key) = pair.Value
                Next
            End Sub

            ''' <summary>
            ''' Registers both the source cell and the continuation cell under one root. If the
            ''' continuation is split again later, its root is found there, so every record in a
            ''' chain points back to the first source.
            ''' </summary>
            Public Function CreateRecord(ws As Worksheet, sourceRowIndex As Integer, continuationRowIndex As Integer, instruction As OverflowSplitInstruction) As BeautifyRowHeightSplitRecord
                Dim rootInfo As OverflowRootInfo = ResolveRootInfo(sourceRowIndex, instruction)
                RegisterCell(sourceRowIndex, instruction.ColumnIndex, rootInfo)
                RegisterCell(continuationRowIndex, instruction.ColumnIndex, rootInfo)
                Return CreateSplitRecordFromRoot(ws, rootInfo, continuationRowIndex, instruction)
            End Function

            ''' <summary>
            ''' A cell that is already registered reuses its stored root. Otherwise a new root is
            ''' built from the instruction's address, row, column and text.
            ''' </summary>
            Private Function ResolveRootInfo(sourceRowIndex As Integer, instruction As OverflowSplitInstruction) As OverflowRootInfo
                Dim cellKey As String = CreateCellKey(sourceRowIndex, instruction.ColumnIndex)
                If _rootsByCell.ContainsKey(cellKey) Then
                    Return _rootsByCell(cellKey)
                End If
                Return New OverflowRootInfo With {
                    .SourceAddress = instruction.SourceAddress,
                    .SourceRowIndex = sourceRowIndex,
                    .ColumnIndex = instruction.ColumnIndex,
                    .SourceText = instruction.SourceText
                }
            End Function
        End Class

    End Class
End Namespace
