' Renumbers bill codes in the first column of the selected Excel range. The selection is clipped
' to the sheet's used bounds and split into its areas, and each non-blank first-column cell is
' parsed by BillSortCodeParser. Valid codes are grouped by nine-digit prefix and ordered by old
' suffix, with bare nine-digit codes last, then rewritten in place as prefix plus 001, 002 and so
' on. Unparsable cells get a coloured fill instead. TryCollectUndoTargetCells walks the same
' selection, clipping and cell filter without writing anything, and results come back as
' BillSortExecutionResult values rather than exceptions.
Imports System.Drawing

Namespace 零星工具箱.清单排序
Public NotInheritable Class BillSortUseCase
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both overloads only forward to BillSortExcelSelectionHelper; this one starts from the
    ''' application, the next from a given range.
    ''' </summary>
    Public Shared Function ReadSelection(app As Microsoft.Office.Interop.Excel.Application) As BillSortSelectionInfo
        Return BillSortExcelSelectionHelper.ReadSelectionInfo(app)
    End Function

    Public Shared Function ReadSelection(target As Microsoft.Office.Interop.Excel.Range) As BillSortSelectionInfo
        Return BillSortExcelSelectionHelper.CreateSelectionInfo(target)
    End Function

    ''' <summary>
    ''' Returns Nothing on success with targetCells filled, or a failure result; targetCells is
    ''' always a new list, left empty on failure. It repeats Execute's selection read,
    ''' TryResolveEffectiveRange call and per-area walk, so the cells listed are exactly the
    ''' non-blank first-column cells ProcessArea will read, including those that will only get a
    ''' fill change.
    ''' </summary>
    Friend Shared Function TryCollectUndoTargetCells(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                                     ByRef targetCells As System.Collections.Generic.List(Of Microsoft.Office.Interop.Excel.Range)) As BillSortExecutionResult
        targetCells = New System.Collections.Generic.List(Of Microsoft.Office.Interop.Excel.Range)()

        If app Is Nothing Then
            Return BillSortExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", BillSortMessageKind.Error)
        End If

        Dim selectionObj As Object = Nothing
        Try
            selectionObj = app.Selection
        Catch
        End Try

        ' A selection that is not a cell range, such as a shape or chart, or a failed Selection
        ' read, leaves this Nothing and ends in the message below.
        Dim sourceRange As Microsoft.Office.Interop.Excel.Range = TryCast(selectionObj, Microsoft.Office.Interop.Excel.Range)
        If sourceRange Is Nothing Then
            Return BillSortExecutionResult.Fail("请先选择一个单元格区域。", "清单排序", BillSortMessageKind.Information)
        End If

        Dim effectiveRange As Microsoft.Office.Interop.Excel.Range = sourceRange
        Dim rangeFailure As BillSortExecutionResult = TryResolveEffectiveRange(app, sourceRange, effectiveRange)
        If rangeFailure IsNot Nothing Then
            Return rangeFailure
        End If

        Dim areas As Microsoft.Office.Interop.Excel.Areas = Nothing
        Try
            areas = effectiveRange.Areas
        Catch
            areas = Nothing
        End Try

        ' If Areas cannot be read, the whole effective range is treated as one block.
        If areas Is Nothing Then
            CollectAreaUndoTargetCells(effectiveRange, targetCells)
        Else
            For Each area As Microsoft.Office.Interop.Excel.Range In areas
                CollectAreaUndoTargetCells(area, targetCells)
            Next
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves the effective range, turns screen updating off, runs ProcessArea on each area while
    ''' both counters accumulate through ByRef, and reports them through Success. Any exception not
    ''' swallowed locally, notably a failed Value2 write rethrown by ProcessArea, reaches the outer
    ''' Catch as a Fail result; cells rewritten before the failure keep their new codes.
    ''' </summary>
    Public Shared Function Execute(app As Microsoft.Office.Interop.Excel.Application) As BillSortExecutionResult
        Try
            If app Is Nothing Then
                Return BillSortExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", BillSortMessageKind.Error)
            End If

            Dim selectionObj As Object = Nothing
            Try
                selectionObj = app.Selection
            Catch
            End Try

            Dim sourceRange As Microsoft.Office.Interop.Excel.Range = TryCast(selectionObj, Microsoft.Office.Interop.Excel.Range)
            If sourceRange Is Nothing Then
                Return BillSortExecutionResult.Fail("请先选择一个单元格区域。", "清单排序", BillSortMessageKind.Information)
            End If

            Dim effectiveRange As Microsoft.Office.Interop.Excel.Range = sourceRange
            Dim rangeFailure As BillSortExecutionResult = TryResolveEffectiveRange(app, sourceRange, effectiveRange)
            If rangeFailure IsNot Nothing Then
                Return rangeFailure
            End If

            Dim changedCount As Integer = 0
            Dim invalidCount As Integer = 0

            ' 处理前临时关闭屏幕刷新，降低在 Excel COM 内部的重绘消耗。
            Dim originalScreenUpdating As Boolean = True
            Try
                ' The user's setting is captured first so the Finally block restores it, falling
                ' back to True if it cannot be read.
                originalScreenUpdating = app.ScreenUpdating
            Catch
            End Try

            Try
                Try
                    app.ScreenUpdating = False
                Catch
                End Try

                ' 用 Areas 遍历每块非连续区域，并在内存中排序后写回。
                Dim areas As Microsoft.Office.Interop.Excel.Areas = Nothing
                Try
                    areas = effectiveRange.Areas
                Catch
                    areas = Nothing
                End Try

                If areas Is Nothing Then
                    ProcessArea(effectiveRange, changedCount, invalidCount)
                Else
                    For Each area As Microsoft.Office.Interop.Excel.Range In areas
                        ProcessArea(area, changedCount, invalidCount)
                    Next
                End If
            Finally
                ' 任一路径结束后都恢复屏幕刷新，避免影响后续 Excel 操作。
                Try
                    app.ScreenUpdating = originalScreenUpdating
                Catch
                End Try
            End Try

            Return BillSortExecutionResult.Success(changedCount, invalidCount)
        Catch ex As Exception
            Return BillSortExecutionResult.Fail("清单排序失败：" & ex.Message, "错误", BillSortMessageKind.Error)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same Text-and-Trim blank test as ProcessArea; columns other than the first are
    ''' never examined.
    ''' </summary>
    Private Shared Sub CollectAreaUndoTargetCells(ByVal area As Microsoft.Office.Interop.Excel.Range,
                                                  ByVal targetCells As System.Collections.Generic.List(Of Microsoft.Office.Interop.Excel.Range))
        If area Is Nothing OrElse targetCells Is Nothing Then Exit Sub

        Dim rowCount As Integer = 0
        Try
            rowCount = area.Rows.Count
        Catch
            Exit Sub
        End Try

        For rowIndex As Integer = 1 To rowCount
            Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                cell = TryCast(area.Cells(rowIndex, 1), Microsoft.Office.Interop.Excel.Range)
            Catch
                cell = Nothing
            End Try
            If cell Is Nothing Then Continue For

            Dim originalText As String = ""
            Try
                originalText = If(cell.Text, "").ToString().Trim()
            Catch
                originalText = ""
            End Try

            If Not String.IsNullOrWhiteSpace(originalText) Then
                targetCells.Add(cell)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renumbers one contiguous area in two passes: read and bucket column 1, then sort each bucket
    ''' and write new codes into the same cells, so rows never move and only suffixes change.
    ''' Example: rows 1 to 3 hold 010101001003, 010101001 and 010101001001; the sorted order is row
    ''' 3, row 1, row 2, so row 3 keeps 001, row 1 becomes 002, row 2 becomes 003, and changedCount
    ''' rises by 2.
    ''' </summary>
    Private Shared Sub ProcessArea(ByVal area As Microsoft.Office.Interop.Excel.Range,
                                   ByRef changedCount As Integer,
                                   ByRef invalidCount As Integer)
        If area Is Nothing Then Exit Sub
        Dim rowCount As Integer = 0
        Try
            rowCount = area.Rows.Count
        Catch
            Exit Sub
        End Try

        ' 按 9 位前缀分桶，只收集有效编码；顺序号用于老后三位相同时的稳定排序。
        Dim groups As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of BillRow))(System.StringComparer.OrdinalIgnoreCase)

        For rowIndex As Integer = 1 To rowCount
            Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                cell = TryCast(area.Cells(rowIndex, 1), Microsoft.Office.Interop.Excel.Range)
            Catch
                cell = Nothing
            End Try
            If cell Is Nothing Then Continue For

            Dim originalText As String = ""
            Try
                originalText = If(cell.Text, "").ToString().Trim()
            Catch
                originalText = ""
            End Try

            If String.IsNullOrWhiteSpace(originalText) Then Continue For

            Dim codeInfo As BillSortCodeInfo = Nothing
            ' An invalid code is counted and filled with a colour, which ColorTranslator.ToOle
            ' converts to Excel's format; its text is left untouched and it joins no group.
            If Not BillSortCodeParser.TryParse(originalText, codeInfo) Then
                invalidCount += 1
                Try
                    cell.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(255, 235, 238))
                Catch
                End Try
                Continue For
            End If

            ' Valid cells lose any fill, which also clears a mark left by an earlier run on a code
            ' since corrected.
            Try
                cell.Interior.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone
            Catch
            End Try

            If Not groups.ContainsKey(codeInfo.Prefix9) Then
                groups(codeInfo.Prefix9) = New System.Collections.Generic.List(Of BillRow)()
            End If
            groups(codeInfo.Prefix9).Add(New BillRow With {
                .Cell = cell,
                .Prefix9 = codeInfo.Prefix9,
                .OldSuffix = codeInfo.Suffix,
                .OrderKey = rowIndex
            })
        Next

        ' 对每个前缀组，先按三位数字排序；无后三位的老清单放到最后。然后按新后三位重新写回。
        For Each groupEntry As System.Collections.Generic.KeyValuePair(Of String, System.Collections.Generic.List(Of BillRow)) In groups
            Dim rows As System.Collections.Generic.List(Of BillRow) = groupEntry.Value
            rows.Sort(Function(leftRow As BillRow, rightRow As BillRow)
                          ' Missing suffixes map to Integer.MaxValue, so nine-digit codes sort
                          ' after every real suffix; equal old suffixes keep their top-to-bottom
                          ' order through OrderKey.
                          Dim leftSuffix As Integer = If(leftRow.OldSuffix.HasValue, leftRow.OldSuffix.Value, Integer.MaxValue)
                          Dim rightSuffix As Integer = If(rightRow.OldSuffix.HasValue, rightRow.OldSuffix.Value, Integer.MaxValue)
                          Dim compare As Integer = leftSuffix.CompareTo(rightSuffix)
                          If compare <> 0 Then Return compare
                          Return leftRow.OrderKey.CompareTo(rightRow.OrderKey)
                      End Function)

            Dim newSuffix As Integer = 1
            For Each currentRow As BillRow In rows
                Dim newCode As String = currentRow.Prefix9 & newSuffix.ToString("000")
                ' The text is reread just before writing, so changedCount counts only cells whose
                ' code really differs.
                Dim originalText As String = ""
                Try
                    originalText = If(currentRow.Cell.Text, "").ToString().Trim()
                Catch
                    originalText = ""
                End Try

                Try
                    ' Text format is applied first so Excel keeps the code as text, with its
                    ' leading zero, instead of converting it to a number.
                    currentRow.Cell.NumberFormat = "@"
                Catch
                End Try
                Try
                    ' A failed write is rethrown so Execute reports it rather than counting a cell
                    ' that was not updated.
                    currentRow.Cell.Value2 = newCode
                Catch
                    Throw
                End Try

                If Not String.Equals(originalText, newCode, StringComparison.OrdinalIgnoreCase) Then
                    changedCount += 1
                End If
                newSuffix += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clips the selection to the rectangle from A1 to the last used row and column, so a
    ''' whole-column selection only scans rows holding data. It fails only when the sheet is empty.
    ''' If the worksheet can't be read, or Intersect gives Nothing because the selection lies
    ''' outside the data, the selection is used unchanged. Example: data ending at D50 with column A
    ''' selected gives A1:A50.
    ''' </summary>
    Private Shared Function TryResolveEffectiveRange(app As Microsoft.Office.Interop.Excel.Application,
                                                     sourceRange As Microsoft.Office.Interop.Excel.Range,
                                                     ByRef effectiveRange As Microsoft.Office.Interop.Excel.Range) As BillSortExecutionResult
        effectiveRange = sourceRange

        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = sourceRange.Worksheet
        Catch
            ws = Nothing
        End Try
        If ws Is Nothing Then Return Nothing

        Dim lastRow As Long = 0
        Dim lastCol As Long = 0
        If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then
            Return BillSortExecutionResult.Fail("工作表中没有数据。", "清单排序", BillSortMessageKind.Information)
        End If

        Try
            Dim worksheetRange As Microsoft.Office.Interop.Excel.Range = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
            Dim intersected As Microsoft.Office.Interop.Excel.Range = app.Intersect(sourceRange, worksheetRange)
            If intersected IsNot Nothing Then
                effectiveRange = intersected
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches backwards from A1 for any content, which wraps to the sheet's end: by rows for the
    ''' last row, by columns for the last column. xlFormulas also counts formulas showing an empty
    ''' result. Returns True only when both are found, and a COM error resets both to zero. Example:
    ''' content only in B5 and D2 gives 5 and 4.
    ''' </summary>
    Private Shared Function TryGetWorksheetBounds(ws As Microsoft.Office.Interop.Excel.Worksheet,
                                                  ByRef lastRow As Long,
                                                  ByRef lastCol As Long) As Boolean
        lastRow = 0
        lastCol = 0
        If ws Is Nothing Then Return False

        Try
            Dim lastRowRange As Microsoft.Office.Interop.Excel.Range =
                ws.Cells.Find(What:="*",
                              After:=ws.Cells(1, 1),
                              LookIn:=Microsoft.Office.Interop.Excel.XlFindLookIn.xlFormulas,
                              LookAt:=Microsoft.Office.Interop.Excel.XlLookAt.xlPart,
                              SearchOrder:=Microsoft.Office.Interop.Excel.XlSearchOrder.xlByRows,
                              SearchDirection:=Microsoft.Office.Interop.Excel.XlSearchDirection.xlPrevious)
            If lastRowRange IsNot Nothing Then lastRow = lastRowRange.Row

            Dim lastColumnRange As Microsoft.Office.Interop.Excel.Range =
                ws.Cells.Find(What:="*",
                              After:=ws.Cells(1, 1),
                              LookIn:=Microsoft.Office.Interop.Excel.XlFindLookIn.xlFormulas,
                              LookAt:=Microsoft.Office.Interop.Excel.XlLookAt.xlPart,
                              SearchOrder:=Microsoft.Office.Interop.Excel.XlSearchOrder.xlByColumns,
                              SearchDirection:=Microsoft.Office.Interop.Excel.XlSearchDirection.xlPrevious)
            If lastColumnRange IsNot Nothing Then lastCol = lastColumnRange.Column
        Catch
            lastRow = 0
            lastCol = 0
        End Try

        Return lastRow > 0 AndAlso lastCol > 0
    End Function
End Class
End Namespace
