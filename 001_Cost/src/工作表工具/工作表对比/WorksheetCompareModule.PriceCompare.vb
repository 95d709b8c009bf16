' Compares one price column between an old and a new worksheet and writes the result back into the
' new sheet. Each sheet is first read into a context: a block of cells whose row 1 is the header
' row, plus the positions of its key columns and its price column within that block. Row matching
' then pairs each new row with an old row that has the same composite key and sorts it as same,
' modified or unmatched, and only the modified and unmatched rows are kept as diff entries.
' Writing back puts an old-price column and a delta column right of the new price column, fills
' and colors them, and colors the new price cells. The file also holds a cleanup routine for
' temporary compare workbooks and a generic longest-common-subsequence aligner.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

#Region "价格对比视图常量"

#End Region

#Region "Phase 1: Build Context（构建上下文）"

    ''' <summary>
    ''' Returns Nothing with errorMessage set on any failure. In the returned context,
    ''' RelativePriceCol and RelativeKeyCols are 1-based indices into Data, counted from
    ''' DataFirstCol. Data row 1 is the header row.
    ''' </summary>
    Private Shared Function BuildPriceCompareContext(ws As Worksheet, isOld As Boolean, opts As CompareOptions, ByRef errorMessage As String) As PriceCompareContext
        errorMessage = ""
        If ws Is Nothing Then
            errorMessage = If(isOld, "旧表无效。", "新表无效。")
            Return Nothing
        End If

        Dim label As String = If(isOld, "旧表", "新表")
        Dim headerRow As Long = 0
        Dim selectedStartCol As Long = 0
        Dim selectedEndCol As Long = 0
        Dim dataLastRow As Long = 0
        ' The price column is an absolute sheet column number and must be positive, so it is
        ' checked before any range is resolved.
        Dim priceColAbsolute As Integer = If(isOld, opts.OldPriceColumnIndex, opts.NewPriceColumnIndex)
        If priceColAbsolute <= 0 Then
            errorMessage = $"{label} 参数无效"
            Return Nothing
        End If

        ' An explicit column range and header row are used only when all three option values for
        ' that side are positive. Otherwise GetUsedDataRange fills the header row, first column,
        ' last row and last column through its ByRef arguments.
        If isOld AndAlso opts.OldStartCol > 0 AndAlso opts.OldEndCol > 0 AndAlso opts.OldHeaderRow > 0 Then
            headerRow = opts.OldHeaderRow
            selectedStartCol = Math.Min(opts.OldStartCol, opts.OldEndCol)
            selectedEndCol = Math.Max(opts.OldStartCol, opts.OldEndCol)
            dataLastRow = FindLastRowInRange(ws, headerRow, selectedStartCol, selectedEndCol)
        ElseIf Not isOld AndAlso opts.NewStartCol > 0 AndAlso opts.NewEndCol > 0 AndAlso opts.NewHeaderRow > 0 Then
            headerRow = opts.NewHeaderRow
            selectedStartCol = Math.Min(opts.NewStartCol, opts.NewEndCol)
            selectedEndCol = Math.Max(opts.NewStartCol, opts.NewEndCol)
            dataLastRow = FindLastRowInRange(ws, headerRow, selectedStartCol, selectedEndCol)
        Else
            GetUsedDataRange(ws, headerRow, selectedStartCol, dataLastRow, selectedEndCol)
        End If

        If headerRow <= 0 OrElse selectedStartCol <= 0 OrElse selectedEndCol <= 0 Then
            errorMessage = $"{label} 参数无效"
            Return Nothing
        End If

        ' Only the new sheet is checked for helper columns (old price at price+1, delta at
        ' price+2). When they are present, they are kept out of the key columns below.
        Dim includeHelperColumns As Boolean = Not isOld AndAlso HasPriceCompareHelperColumns(ws, headerRow, priceColAbsolute)
        Dim adjustedStartCol As Long = AdjustPriceCompareSelectedColumn(selectedStartCol, priceColAbsolute, includeHelperColumns)
        Dim adjustedEndCol As Long = AdjustPriceCompareSelectedColumn(selectedEndCol, priceColAbsolute, includeHelperColumns)
        Dim dataFirstCol As Long = Math.Min(selectedStartCol, priceColAbsolute)
        dataFirstCol = Math.Min(adjustedStartCol, priceColAbsolute)
        ' The block is widened so it always contains the price column, even when that column lies
        ' outside the selection. For example, a selection of columns 2..4 with price column 7
        ' reads columns 2..7, and priceColIdx becomes 7-2+1 = 6.
        Dim dataLastCol As Long = Math.Max(adjustedEndCol, priceColAbsolute)
        ' The last row is measured again over the whole widened block, then clamped so the block
        ' holds at least the header row.
        Dim dataLastRowForRead As Long = FindLastRowInRange(ws, headerRow, dataFirstCol, dataLastCol)
        If dataLastRowForRead < headerRow Then dataLastRowForRead = headerRow

        Dim data(,) As Object = ReadSheetData(ws, headerRow, dataFirstCol, dataLastRowForRead, dataLastCol)
        If data Is Nothing Then
            errorMessage = $"{label} 参数无效"
            Return Nothing
        End If

        ' rowCount includes the header row, so data rows are indices 2..rowCount.
        Dim rowCount As Integer = CInt(dataLastRowForRead - headerRow + 1)
        Dim colCount As Integer = CInt(dataLastCol - dataFirstCol + 1)
        Dim priceColIdx As Integer = CInt(priceColAbsolute - dataFirstCol + 1)
        If priceColIdx < 1 OrElse priceColIdx > colCount Then
            errorMessage = $"{label} 参数无效"
            Return Nothing
        End If

        ' Every column in the adjusted range becomes a key column except the price column and,
        ' when helper columns exist, price+1 and price+2. For example, range 2..9 with price 5 and
        ' helpers gives absolute columns 2,3,4,8,9, which are relative 1,2,3,7,8 when the block
        ' starts at column 2.
        Dim relKeyCols As New List(Of Integer)()
        Dim i As Integer = CInt(adjustedStartCol)
        While i <= CInt(adjustedEndCol)
            If i <> priceColAbsolute AndAlso (Not includeHelperColumns OrElse (i <> priceColAbsolute + 1 AndAlso i <> priceColAbsolute + 2)) Then
                relKeyCols.Add(i - CInt(dataFirstCol) + 1)
            End If
            i += 1
        End While
        ' With no key column there is nothing to match rows on, so the context is rejected.
        If relKeyCols.Count = 0 Then
            errorMessage = $"{label} 参数无效"
            Return Nothing
        End If

        Return New PriceCompareContext() With {
            .Worksheet = ws,
            .HeaderRow = headerRow,
            .SelectedStartCol = selectedStartCol,
            .SelectedEndCol = selectedEndCol,
            .DataFirstCol = dataFirstCol,
            .DataLastCol = dataLastCol,
            .DataLastRow = dataLastRowForRead,
            .RowCount = rowCount,
            .ColCount = colCount,
            .PriceColAbsolute = priceColAbsolute,
            .RelativePriceCol = priceColIdx,
            .RelativeKeyCols = relKeyCols,
            .Data = data
        }
    End Function

#End Region

#Region "Phase 2: Compare Rows（逐行对比）"

    ''' <summary>
    ''' Old rows are queued per key in sheet order. Each new row dequeues the oldest unused old row
    ''' with the same key, so duplicates pair up in order: the third new row with key K takes the
    ''' third old row with key K. New rows left over once that queue is empty become unmatched. Old
    ''' rows that are never dequeued produce no result.
    ''' </summary>
    Private Shared Function BuildPriceCompareRowResults(oldCtx As PriceCompareContext, newCtx As PriceCompareContext, opts As CompareOptions) As List(Of PriceCompareRowResult)
        Dim results As New List(Of PriceCompareRowResult)()
        If oldCtx Is Nothing OrElse newCtx Is Nothing Then Return results

        Dim buckets As New Dictionary(Of String, Queue(Of Tuple(Of String, String)))(StringComparer.Ordinal)
        ' Row 1 of the block is the header, so data starts at index 2.
        Dim r As Integer = 2
        While r <= oldCtx.RowCount
            ' Empty rows are skipped only when opts is present and IgnoreEmptyRows is set; a
            ' Nothing opts keeps every row.
            If opts Is Nothing OrElse Not opts.IgnoreEmptyRows OrElse Not IsPriceCompareRowEmpty(oldCtx, r) Then
                Dim key As String = BuildPriceKey(oldCtx, r, opts)
                Dim keyDisplay As String = BuildPriceKeyDisplay(oldCtx, r)
                Dim oldPrice As String = GetCellString(oldCtx.Data, r, oldCtx.RelativePriceCol, oldCtx.RowCount, oldCtx.ColCount)
                If Not buckets.ContainsKey(key) Then
                    buckets(key) = New Queue(Of Tuple(Of String, String))()
                End If
                buckets(key).Enqueue(Tuple.Create(keyDisplay, oldPrice))
            End If
            r += 1
        End While

        r = 2
        While r <= newCtx.RowCount
            If opts Is Nothing OrElse Not opts.IgnoreEmptyRows OrElse Not IsPriceCompareRowEmpty(newCtx, r) Then
                Dim key As String = BuildPriceKey(newCtx, r, opts)
                Dim keyDisplay As String = BuildPriceKeyDisplay(newCtx, r)
                Dim newPrice As String = GetCellString(newCtx.Data, r, newCtx.RelativePriceCol, newCtx.RowCount, newCtx.ColCount)
                ' Block index r maps to sheet row HeaderRow + r - 1. For example, header row 3 and
                ' r = 2 give sheet row 4.
                Dim newSheetCellAddress As String = GetColLetter(newCtx.PriceColAbsolute) & (newCtx.HeaderRow + r - 1).ToString()

                Dim queued As Queue(Of Tuple(Of String, String)) = Nothing
                Dim oldEntry As Tuple(Of String, String) = Nothing
                If buckets.TryGetValue(key, queued) AndAlso queued IsNot Nothing AndAlso queued.Count > 0 Then
                    oldEntry = queued.Dequeue()
                End If

                ' Starts as "same", and the checks below may change it to unmatched or modified.
                Dim row As New PriceCompareRowResult() With {
                    .Category = "same",
                    .KeyDisplay = keyDisplay,
                    .OldPrice = "",
                    .NewPrice = newPrice,
                    .DeltaText = "",
                    .NewSheetCellAddress = newSheetCellAddress,
                    .NewSheetRowNumber = CInt(newCtx.HeaderRow + r - 1)
                }

                If oldEntry Is Nothing Then
                    row.Category = "unmatched"
                    row.DeltaText = PriceCompareUnmatchedText
                Else
                    ' Prefers the new row's key text and falls back to the old row's text only
                    ' when the new one is blank.
                    Dim effectiveKeyDisplay As String = If(String.IsNullOrWhiteSpace(keyDisplay), oldEntry.Item1, keyDisplay)
                    row.KeyDisplay = effectiveKeyDisplay
                    row.OldPrice = oldEntry.Item2
                    ' The delta text is filled for every matched row. The category comes
                    ' separately from CompareValues with the options, so the two are decided
                    ' independently.
                    row.DeltaText = BuildPriceDeltaText(oldEntry.Item2, newPrice)
                    If Not CompareValues(oldEntry.Item2, newPrice, opts) Then
                        row.Category = "modified"
                    End If
                End If

                results.Add(row)
            End If
            r += 1
        End While

        Return results
    End Function

    ''' <summary>
    ''' Keeps only modified and unmatched rows and adds a readable one-line description. Same rows
    ''' and Nothing entries are dropped.
    ''' </summary>
    Private Shared Function ConvertPriceRowResultsToDiffEntries(rowResults As List(Of PriceCompareRowResult)) As List(Of PriceCompareDiffEntry)
        Dim entries As New List(Of PriceCompareDiffEntry)()
        If rowResults Is Nothing Then Return entries

        For Each rowResult In rowResults
            If rowResult Is Nothing OrElse (rowResult.Category <> "modified" AndAlso rowResult.Category <> "unmatched") Then Continue For

            Dim description As String = ""
            If rowResult.Category = "unmatched" Then
                description = $"未找到匹配项：{rowResult.KeyDisplay}"
            Else
                description = $"{rowResult.KeyDisplay}：{ToSingleLine(rowResult.OldPrice)} -> {ToSingleLine(rowResult.NewPrice)}"
            End If

            entries.Add(New PriceCompareDiffEntry() With {
                .Category = rowResult.Category,
                .KeyDisplay = rowResult.KeyDisplay,
                .OldPrice = rowResult.OldPrice,
                .NewPrice = rowResult.NewPrice,
                .DeltaText = rowResult.DeltaText,
                .NewSheetCellAddress = rowResult.NewSheetCellAddress,
                .Description = description
            })
        Next

        Return entries
    End Function

    ''' <summary>
    ''' A row counts as empty only if every key cell and the price cell read as empty strings. A
    ''' Nothing context counts as empty.
    ''' </summary>
    Private Shared Function IsPriceCompareRowEmpty(ctx As PriceCompareContext, rowIndex As Integer) As Boolean
        If ctx Is Nothing Then Return True
        For Each relColIndex In ctx.RelativeKeyCols
            If Not String.IsNullOrEmpty(GetCellString(ctx.Data, rowIndex, relColIndex, ctx.RowCount, ctx.ColCount)) Then
                Return False
            End If
        Next

        If ctx.RelativePriceCol > 0 AndAlso Not String.IsNullOrEmpty(GetCellString(ctx.Data, rowIndex, ctx.RelativePriceCol, ctx.RowCount, ctx.ColCount)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each normalized key cell is followed by ChrW(1), so ("ab","c") and ("a","bc") give different
    ''' keys, and empty cells still keep their position. Because of this, two sheets with different
    ''' numbers of key columns can never produce equal keys.
    ''' </summary>
    Private Shared Function BuildPriceKey(ctx As PriceCompareContext, rowIndex As Integer, opts As CompareOptions) As String
        If ctx Is Nothing Then Return ""

        Dim sb As New StringBuilder()
        For Each relColIndex In ctx.RelativeKeyCols
            sb.Append(NormalizeValue(GetCellString(ctx.Data, rowIndex, relColIndex, ctx.RowCount, ctx.ColCount), opts))
            sb.Append(ChrW(1))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds "header=value | header=value" from the header row (block row 1). Cells under a blank
    ''' header show the value alone. If every key cell is empty, it returns the placeholder text
    ''' instead.
    ''' </summary>
    Private Shared Function BuildPriceKeyDisplay(ctx As PriceCompareContext, rowIndex As Integer) As String
        If ctx Is Nothing Then Return ""

        Dim parts As New List(Of String)()
        Dim hasValue As Boolean = False
        For Each relColIndex In ctx.RelativeKeyCols
            Dim headerName As String = ToSingleLine(GetCellString(ctx.Data, 1, relColIndex, ctx.RowCount, ctx.ColCount))
            Dim cellValue As String = ToSingleLine(GetCellString(ctx.Data, rowIndex, relColIndex, ctx.RowCount, ctx.ColCount))
            If Not String.IsNullOrEmpty(cellValue) Then hasValue = True

            If String.IsNullOrEmpty(headerName) Then
                parts.Add(cellValue)
            Else
                parts.Add($"{headerName}={cellValue}")
            End If
        Next

        If Not hasValue Then Return "(空匹配键)"
        Dim display As String = String.Join(" | ", parts.ToArray())
        If String.IsNullOrWhiteSpace(display) Then display = "(空匹配键)"
        Return display
    End Function

    ''' <summary>
    ''' Returns new minus old, formatted with the invariant culture and up to 15 decimals. A
    ''' positive delta gets a leading "+", and a gap under 1e-10 shows as "0". For example, old
    ''' "1,200" and new "1250.5" give "+50.5". If either side does not parse, the result is an empty
    ''' string.
    ''' </summary>
    Private Shared Function BuildPriceDeltaText(oldPrice As String, newPrice As String) As String
        Dim oldValue As Double = 0
        Dim newValue As Double = 0
        If TryParsePriceNumber(oldPrice, oldValue) AndAlso TryParsePriceNumber(newPrice, newValue) Then
            Dim delta As Double = newValue - oldValue
            If Math.Abs(delta) < 0.0000000001 Then
                Return "0"
            ElseIf delta > 0 Then
                Return "+" & delta.ToString("0.###############", CultureInfo.InvariantCulture)
            Else
                Return delta.ToString("0.###############", CultureInfo.InvariantCulture)
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Every comma is removed before parsing, so it is always treated as a grouping mark and "1,5"
    ''' parses as 15. The invariant culture is tried first, then the current culture.
    ''' </summary>
    Private Shared Function TryParsePriceNumber(text As String, ByRef value As Double) As Boolean
        value = 0
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim normalized As String = text.Trim().Replace(",", "")
        If Double.TryParse(normalized, NumberStyles.Any, CultureInfo.InvariantCulture, value) Then Return True
        If Double.TryParse(normalized, NumberStyles.Any, CultureInfo.CurrentCulture, value) Then Return True
        Return False
    End Function

#End Region

#Region "Phase 3: Write To Sheet（写回工作表）"

    ''' <summary>
    ''' The order is required: Prepare finds or creates the helper columns and returns their
    ''' numbers, or 0 if insertion fails. Write then returns early on 0. Highlight colors the new
    ''' price cells even when no helper column could be made.
    ''' </summary>
    Private Shared Sub ApplyPriceCompareInPlace(newWs As Worksheet, newCtx As PriceCompareContext, rowResults As List(Of PriceCompareRowResult), diffEntries As List(Of PriceCompareDiffEntry))
        If newWs Is Nothing OrElse newCtx Is Nothing Then Return

        Dim oldPriceColAbsolute As Integer = 0
        Dim deltaColAbsolute As Integer = 0
        PreparePriceCompareColumns(newWs, newCtx, oldPriceColAbsolute, deltaColAbsolute)
        WritePriceCompareColumns(newWs, newCtx, rowResults, oldPriceColAbsolute, deltaColAbsolute)
        HighlightPriceDiffsInPlace(newWs, diffEntries, oldPriceColAbsolute, deltaColAbsolute)
    End Sub

    Private Shared Sub PreparePriceCompareColumns(newWs As Worksheet, newCtx As PriceCompareContext, ByRef oldPriceColAbsolute As Integer, ByRef deltaColAbsolute As Integer)
        If newWs Is Nothing OrElse newCtx Is Nothing Then Return

        ' The helper columns always sit directly right of the price column. If they are missing,
        ' two whole columns are inserted there, shifting later columns right. Any failure zeroes
        ' both numbers so the later steps skip writing.
        oldPriceColAbsolute = newCtx.PriceColAbsolute + 1
        deltaColAbsolute = newCtx.PriceColAbsolute + 2

        ' A sheet that already has helper columns from an earlier run reuses them, so running the
        ' compare again does not keep adding columns.
        If Not HasPriceCompareHelperColumns(newWs, newCtx.HeaderRow, newCtx.PriceColAbsolute) Then
            Try
                newWs.Range(newWs.Cells(1, oldPriceColAbsolute), newWs.Cells(1, deltaColAbsolute)).EntireColumn.Insert(XlInsertShiftDirection.xlShiftToRight)
            Catch
                oldPriceColAbsolute = 0
                deltaColAbsolute = 0
                Return
            End Try
        End If

        ' Header text and styling are best-effort; a failure here leaves the column numbers valid
        ' for writing.
        Try
            newWs.Cells(newCtx.HeaderRow, oldPriceColAbsolute).Value2 = PriceCompareOldPriceHeader
            newWs.Cells(newCtx.HeaderRow, deltaColAbsolute).Value2 = PriceCompareDeltaHeader
            With newWs.Range(newWs.Cells(newCtx.HeaderRow, oldPriceColAbsolute), newWs.Cells(newCtx.HeaderRow, deltaColAbsolute))
                .Font.Bold = True
                .Interior.Color = System.Drawing.ColorTranslator.ToOle(ColorHeader)
                .Font.Color = System.Drawing.ColorTranslator.ToOle(Color.White)
            End With
        Catch
        End Try
    End Sub

    Private Shared Sub WritePriceCompareColumns(newWs As Worksheet, newCtx As PriceCompareContext, rowResults As List(Of PriceCompareRowResult), oldPriceColAbsolute As Integer, deltaColAbsolute As Integer)
        If newWs Is Nothing OrElse newCtx Is Nothing OrElse oldPriceColAbsolute <= 0 OrElse deltaColAbsolute <= 0 Then Return

        Dim dataStartRow As Integer = CInt(newCtx.HeaderRow + 1)
        Dim dataEndRow As Integer = CInt(newCtx.DataLastRow)
        If dataEndRow < dataStartRow Then Return

        ' The clear area reaches the lower of the current data end and whatever already fills the
        ' helper columns, so values left by an earlier, longer run are removed too.
        Dim writeEndRow As Integer = CInt(Math.Max(newCtx.DataLastRow, FindLastRowInRange(newWs, newCtx.HeaderRow, oldPriceColAbsolute, deltaColAbsolute)))
        If writeEndRow < dataStartRow Then writeEndRow = dataEndRow

        Try
            With newWs.Range(newWs.Cells(dataStartRow, oldPriceColAbsolute), newWs.Cells(writeEndRow, deltaColAbsolute))
                .ClearContents()
                .Interior.Pattern = XlPattern.xlPatternNone
            End With
        Catch
        End Try

        ' Results are keyed by absolute sheet row. Rows with no result, such as skipped empty
        ' rows, get blank cells below.
        Dim resultMap As New Dictionary(Of Integer, PriceCompareRowResult)()
        If rowResults IsNot Nothing Then
            For Each rowResult In rowResults
                If rowResult Is Nothing OrElse rowResult.NewSheetRowNumber <= 0 Then Continue For
                resultMap(rowResult.NewSheetRowNumber) = rowResult
            Next
        End If

        Dim dataRowCount As Integer = dataEndRow - dataStartRow + 1
        ' The arrays are zero-based with a single column, so each helper column is written with
        ' one Value2 assignment instead of one call per cell.
        Dim oldPriceValues(dataRowCount - 1, 0) As Object
        Dim deltaValues(dataRowCount - 1, 0) As Object
        Dim modifiedAddresses As New List(Of String)()
        Dim modifiedDeltaAddresses As New List(Of String)()
        Dim unmatchedAddresses As New List(Of String)()
        Dim unmatchedDeltaAddresses As New List(Of String)()
        ' Cell addresses are collected per category so coloring can be done in batches after the
        ' values are written.
        For i As Integer = 0 To dataRowCount - 1
            Dim rowNumber As Integer = dataStartRow + i
            Dim rowResult As PriceCompareRowResult = Nothing
            If resultMap.TryGetValue(rowNumber, rowResult) AndAlso rowResult IsNot Nothing Then
                oldPriceValues(i, 0) = rowResult.OldPrice
                deltaValues(i, 0) = rowResult.DeltaText

                Dim oldPriceAddress As String = GetColLetter(oldPriceColAbsolute) & rowNumber.ToString()
                Dim deltaAddress As String = GetColLetter(deltaColAbsolute) & rowNumber.ToString()
                If rowResult.Category = "modified" Then
                    modifiedAddresses.Add(oldPriceAddress)
                    modifiedDeltaAddresses.Add(deltaAddress)
                ElseIf rowResult.Category = "unmatched" Then
                    unmatchedAddresses.Add(oldPriceAddress)
                    unmatchedDeltaAddresses.Add(deltaAddress)
                End If
            Else
                oldPriceValues(i, 0) = ""
                deltaValues(i, 0) = ""
            End If
        Next

        Try
            With newWs.Range(newWs.Cells(dataStartRow, oldPriceColAbsolute), newWs.Cells(dataEndRow, oldPriceColAbsolute))
                .Value2 = oldPriceValues
                .HorizontalAlignment = XlHAlign.xlHAlignRight
            End With
        Catch
        End Try

        Try
            With newWs.Range(newWs.Cells(dataStartRow, deltaColAbsolute), newWs.Cells(dataEndRow, deltaColAbsolute))
                .Value2 = deltaValues
                .HorizontalAlignment = XlHAlign.xlHAlignRight
            End With
        Catch
        End Try

        ' Modified rows and unmatched rows are colored in both helper columns, each group with its
        ' own color.
        BatchSetColor(newWs, modifiedAddresses, ColorModified)
        BatchSetColor(newWs, modifiedDeltaAddresses, ColorModified)
        BatchSetColor(newWs, unmatchedAddresses, ColorPriceMissing)
        BatchSetColor(newWs, unmatchedDeltaAddresses, ColorPriceMissing)

        Try
            newWs.Columns(oldPriceColAbsolute).AutoFit()
            newWs.Columns(deltaColAbsolute).AutoFit()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Colors the new price cell of each entry using the address stored in the row results. Any
    ''' category other than "unmatched" gets the modified color.
    ''' </summary>
    Private Shared Sub HighlightPriceDiffsInPlace(newWs As Worksheet, diffEntries As List(Of PriceCompareDiffEntry), Optional oldPriceColAbsolute As Integer = 0, Optional deltaColAbsolute As Integer = 0)
        If newWs Is Nothing OrElse diffEntries Is Nothing OrElse diffEntries.Count = 0 Then Return

        Dim modifiedAddresses As New List(Of String)()
        Dim unmatchedAddresses As New List(Of String)()
        For Each entry In diffEntries
            If entry Is Nothing OrElse String.IsNullOrEmpty(entry.NewSheetCellAddress) Then Continue For
            If entry.Category = "unmatched" Then
                unmatchedAddresses.Add(entry.NewSheetCellAddress)
            Else
                modifiedAddresses.Add(entry.NewSheetCellAddress)
            End If
        Next

        BatchSetColor(newWs, modifiedAddresses, ColorModified)
        BatchSetColor(newWs, unmatchedAddresses, ColorPriceMissing)
    End Sub

    ''' <summary>
    ''' For each path, this closes the open workbook whose FullName matches (ignoring case) without
    ''' saving, then deletes the file. Workbooks are walked from the last index down, and the search
    ''' stops at the first match. Each step catches its own errors, so one failure does not stop the
    ''' other paths.
    ''' </summary>
    Private Shared Sub CloseTempWorkbooks(app As Microsoft.Office.Interop.Excel.Application, tempPaths As List(Of String))
        If app Is Nothing OrElse tempPaths Is Nothing OrElse tempPaths.Count = 0 Then Return

        For Each tempPath In tempPaths
            If String.IsNullOrWhiteSpace(tempPath) Then Continue For
            Try
                Dim wbs As Workbooks = app.Workbooks
                For i As Integer = wbs.Count To 1 Step -1
                    Dim wb As Workbook = Nothing
                    Try
                        wb = wbs(i)
                    Catch
                    End Try
                    If wb Is Nothing Then Continue For
                    Dim wbPath As String = ""
                    Try
                        wbPath = If(wb.FullName, "")
                    Catch
                    End Try
                    If String.Equals(wbPath, tempPath, StringComparison.OrdinalIgnoreCase) Then
                        Try
                            wb.Close(False)
                        Catch
                        End Try
                        Exit For
                    End If
                Next
            Catch
            End Try

            Try
                ' Deletion happens only for paths under the compare cache folder, so a path
                ' outside it is closed but its file is kept.
                If IsCompareTempWorkbookPath(tempPath) AndAlso IO.File.Exists(tempPath) Then
                    IO.File.Delete(tempPath)
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Checks whether the full path starts with the full path of the "CostWorksheetCompare" folder
    ''' under the system temp directory. Blank or unresolvable paths return False.
    ''' </summary>
    Private Shared Function IsCompareTempWorkbookPath(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        Try
            Dim cacheDir As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetTempPath(), "CostWorksheetCompare"))
            Return IO.Path.GetFullPath(path).StartsWith(cacheDir, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aligns two hash lists by longest common subsequence. dp(i, j) holds the LCS length of the
    ''' first i old and first j new items. The factories receive zero-based indices and build the
    ''' caller's result items.
    ''' </summary>
    Private Shared Function AlignSequences(Of T)(oldHashes As List(Of String), newHashes As List(Of String), matchFactory As Func(Of Integer, Integer, T), deleteFactory As Func(Of Integer, T), addFactory As Func(Of Integer, T)) As List(Of T)
        Dim n As Integer = oldHashes.Count
        Dim m As Integer = newHashes.Count

        ' The dp table has (n+1)×(m+1) integers, so when either side exceeds 5000 items,
        ' SimpleAlign is used instead to keep memory bounded.
        Const MaxDpSize As Integer = 5000
        If n > MaxDpSize OrElse m > MaxDpSize Then
            Return SimpleAlign(Of T)(n, m, matchFactory, deleteFactory, addFactory)
        End If

        Dim dp(n, m) As Integer
        For i As Integer = 1 To n
            For j As Integer = 1 To m
                If String.Equals(oldHashes(i - 1), newHashes(j - 1), StringComparison.Ordinal) Then
                    dp(i, j) = dp(i - 1, j - 1) + 1
                Else
                    dp(i, j) = Math.Max(dp(i - 1, j), dp(i, j - 1))
                End If
            Next
        Next

        Dim result As New List(Of T)
        Dim ii As Integer = n
        Dim jj As Integer = m
        Dim stack As New Stack(Of T)
        ' Backtracking starts at the end and pushes steps onto a stack; popping it afterwards
        ' restores forward order. On a tie it prefers a delete over an add. For example, old
        ' [A,B,C] and new [A,C,D] give match A, delete B, match C, add D.
        While ii > 0 AndAlso jj > 0
            If String.Equals(oldHashes(ii - 1), newHashes(jj - 1), StringComparison.Ordinal) Then
                stack.Push(matchFactory(ii - 1, jj - 1))
                ii -= 1 : jj -= 1
            ElseIf dp(ii - 1, jj) >= dp(ii, jj - 1) Then
                stack.Push(deleteFactory(ii - 1))
                ii -= 1
            Else
                stack.Push(addFactory(jj - 1))
                jj -= 1
            End If
        End While

        ' Once one list is used up, the rest of the other list becomes plain deletes or adds.
        While ii > 0
            stack.Push(deleteFactory(ii - 1))
            ii -= 1
        End While
        While jj > 0
            stack.Push(addFactory(jj - 1))
            jj -= 1
        End While

        While stack.Count > 0
            result.Add(stack.Pop())
        End While

        Return result
    End Function

#End Region

End Class
End Namespace
