' Lays out pivot results on a worksheet: styles, numbers and outlines hierarchy rows, and writes a
' result array to a new sheet. ApplyHierarchyOutline walks a running row cursor through the
' segments, so the segment, item and sub-segment counts must match the row order already on the
' sheet. WriteToNewSheet turns Excel's screen updating, events and recalculation off, adds and
' names a sheet, and writes the array, with summed columns as numbers and all other columns as
' text. It then overlays formulas, merges header cells, adds an autofilter and appends three check
' rows comparing pre-pivot totals with SUM formulas. The number helpers supply the Chinese and
' Roman labels.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Cost.遍历底层代码.ExcelTraversal
Imports Microsoft.Office.Interop

Namespace 工作表工具.清单透视整理
    Partial Class BillPivotUseCase

#Region "分级大纲"

        ''' <summary>
        ''' Layout per segment: an optional section row if SectionRow &gt;= 0, then one row per
        ''' item, then each sub-segment's header row followed by its item rows. Example:
        ''' dataStartRow 1, headerRowCount 2, one segment with a section row, 2 items and one
        ''' sub-segment of 3 items gives section "一" on row 3, items 1–2 on rows 4–5, sub-header "Ⅰ"
        ''' on row 6 and items 1–3 on rows 7–9. Rows 4–9 are grouped, then rows 7–9 are grouped
        ''' inside them.
        ''' </summary>
        Private Shared Sub ApplyHierarchyOutline(ws As Excel.Worksheet, dataStartRow As Integer, headerRowCount As Integer, segments As List(Of HierarchySegment), Optional seqCol As Integer = 0)
            If ws Is Nothing OrElse segments Is Nothing OrElse segments.Count = 0 Then Return
            Try
                ' Putting summary rows above and summary columns on the left makes each unindented
                ' section or sub-header row act as the collapse row for the details below it. A
                ' failure is ignored so the layout still proceeds.
                ws.Outline.SummaryRow = Excel.XlSummaryRow.xlSummaryAbove
                ws.Outline.SummaryColumn = Excel.XlSummaryColumn.xlSummaryOnLeft
            Catch
            End Try

            ' Section rows get a stronger green and sub-section rows a paler one; RGB packs the
            ' three channels into the integer that Interior.Color takes.
            Dim sectionColor = RGB(198, 239, 206)
            Dim subSectionColor = RGB(222, 247, 225)

            '清除公式的列范围：序号列之后（至少从第2列起）到最后使用列
            Dim groupCol = Math.Max(2, seqCol + 1)
            ' The right edge of the used range bounds the per-row formula clearing, so columns
            ' outside the used range are never scanned.
            Dim lastCol = GetWorksheetLastUsedColumn(ws)

            ' 用于记录子目明细行的范围，在所有分部处理完后再分组
            Dim groupRanges As New List(Of (First As Integer, Last As Integer))()

            ' The body starts on the first row after the header block that begins at dataStartRow.
            Dim currentRow = dataStartRow + headerRowCount
            Dim sectionCount = 0

            For Each seg In segments
                '一：分部部分
                If seg.SectionRow >= 0 Then
                    ' Only segments that own a section row are counted, so Chinese numerals stay
                    ' consecutive even when some segments have no section row.
                    sectionCount += 1
                    '分部行设色（浅绿）
                    Try
                        Dim secRng = TryCast(ws.Rows(currentRow), Excel.Range)
                        If secRng IsNot Nothing Then secRng.Interior.Color = sectionColor
                    Catch
                    End Try
                    '序号为"一、二、三..."
                    If seqCol > 0 Then
                        Try
                            ws.Cells(currentRow, seqCol).Value2 = ToChineseSectionNumber(sectionCount)
                        Catch
                        End Try
                    End If
                    '清除分部行公式单元格（分部名称无需公式值）
                    ClearFormulaCellsInWorksheetRow(ws, currentRow, groupCol, lastCol)
                    currentRow += 1
                End If

                '记录分部内容起始行
                Dim itemStartRow = currentRow

                ' Reset for each segment, so Roman sub-section labels restart at Ⅰ within every
                ' section.
                Dim subSectionCount = 0
                '二：分项工程（序号为1、2、3...）
                Dim itemCount = seg.ItemOrder.Count
                If itemCount > 0 Then
                    If seqCol > 0 Then
                        For itemIdx = 0 To itemCount - 1
                            Try
                                ' Item rows directly under a segment are numbered from 1 within
                                ' that segment, and each row is written on its own so one failed
                                ' cell does not stop the rest.
                                ws.Cells(currentRow + itemIdx, seqCol).Value2 = itemIdx + 1
                            Catch
                            End Try
                        Next
                    End If
                    currentRow += itemCount
                End If

                '三：分项工程子目
                For Each subName In seg.SubSegmentOrder
                    ' Every name in SubSegmentOrder must be a key of SubSegmentMap; this lookup
                    ' sits outside any Try, so a missing key ends the whole method.
                    Dim subSeg = seg.SubSegmentMap(subName)

                    subSectionCount += 1
                    '子目行设色
                    Try
                        Dim subRng = TryCast(ws.Rows(currentRow), Excel.Range)
                        If subRng IsNot Nothing Then subRng.Interior.Color = subSectionColor
                    Catch
                    End Try
                    If seqCol > 0 Then
                        Try
                            ws.Cells(currentRow, seqCol).Value2 = ToRomanSectionNumber(subSectionCount)
                        Catch
                        End Try
                    End If
                    '清除子目行公式单元格（子目名称无需公式值）
                    ClearFormulaCellsInWorksheetRow(ws, currentRow, groupCol, lastCol)
                    currentRow += 1

                    '子目明细行：序号为1、2、3...，并记录分组范围
                    Dim subAllItemCount = subSeg.ItemOrder.Count
                    If subAllItemCount > 0 Then
                        If seqCol > 0 Then
                            For subItemIdx = 0 To subAllItemCount - 1
                                Try
                                    ws.Cells(currentRow + subItemIdx, seqCol).Value2 = subItemIdx + 1
                                Catch
                                End Try
                            Next
                        End If
                        ' Detail ranges are only recorded here and grouped after the segment loop,
                        ' once each section's body is grouped, so they become a deeper outline
                        ' level inside it.
                        groupRanges.Add((currentRow, currentRow + subAllItemCount - 1))
                        currentRow += subAllItemCount
                    End If
                Next

                ' 分部内所有行分组
                Dim groupLastRow = currentRow - 1
                ' The section row is left out, so it stays visible as the summary above its group.
                ' A segment with no items and no sub-segments gives groupLastRow < itemStartRow
                ' and is not grouped.
                If groupLastRow >= itemStartRow Then
                    Try
                        ws.Range(ws.Rows(itemStartRow), ws.Rows(groupLastRow)).Group()
                    Catch
                    End Try
                End If
            Next

            ' ===== 子目明细行分组 =====
            For Each range In groupRanges
                Try
                    ws.Range(ws.Rows(range.First), ws.Rows(range.Last)).Group()
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' UsedRange need not start at column A, so its start column is added to its width: a used
        ''' range of C:F gives 3 + 4 - 1 = 6. Returns 1 when there is no sheet or the range cannot
        ''' be read.
        ''' </summary>
        Private Shared Function GetWorksheetLastUsedColumn(ws As Excel.Worksheet) As Integer
            If ws Is Nothing Then Return 1
            Try
                Dim used = ws.UsedRange
                If used IsNot Nothing Then
                    Return Math.Max(1, used.Column + used.Columns.Count - 1)
                End If
            Catch
            End Try
            Return 1
        End Function

        ''' <summary>
        ''' Only cells holding formulas are emptied; constant text such as the section name stays.
        ''' Invalid rows or an empty column span return at once, and each cell is handled on its own
        ''' so one failure only skips that cell.
        ''' </summary>
        Private Shared Sub ClearFormulaCellsInWorksheetRow(ws As Excel.Worksheet, rowIndex As Integer, firstColumn As Integer, lastColumn As Integer)
            If ws Is Nothing OrElse rowIndex <= 0 OrElse lastColumn < firstColumn Then Return

            For colIndex = firstColumn To lastColumn
                Try
                    Dim cell = TryCast(ws.Cells(rowIndex, colIndex), Excel.Range)
                    If cell Is Nothing Then Continue For

                    Dim hasFormula = False
                    Try
                        ' If HasFormula cannot be read or converted, the cell is treated as having
                        ' no formula and left untouched.
                        hasFormula = CBool(cell.HasFormula)
                    Catch
                        hasFormula = False
                    End Try

                    If hasFormula Then
                        cell.ClearContents()
                    End If
                Catch
                End Try
            Next
        End Sub

#End Region

#Region "序号生成"

        '将阿拉伯数字转为中国汉字数字（如1->一, 2->二, ..., 10->十, 11->十一）
        Private Shared Function ToChineseSectionNumber(number As Integer) As String
            ' Zero and negatives give an empty string, and numbers of 100 or more fall back to
            ' invariant digits. Between 20 and 99 the tens digit is prefixed and a zero ones digit
            ' is dropped: 25 gives t=2, o=5 and "二十五", while 30 gives "三十".
            If number <= 0 Then Return ""
            Dim cn As String() = {"", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
            If number < 10 Then Return cn(number)
            If number = 10 Then Return "十"
            ' In 11–19 the leading "一" is omitted, so 15 becomes "十五", not "一十五".
            If number < 20 Then Return "十" & cn(number Mod 10)
            If number < 100 Then
                Dim t = number \ 10
                Dim o = number Mod 10
                Return cn(t) & "十" & If(o > 0, cn(o), "")
            End If
            Return number.ToString(CultureInfo.InvariantCulture)
        End Function

        '将阿拉伯数字转为罗马数字（如1->Ⅰ, 2->Ⅱ, ...）
        Private Shared Function ToRomanSectionNumber(number As Integer) As String
            ' The table covers 1–20, with single-glyph forms up to Ⅻ and composed forms for 13–20.
            ' Anything outside 1–20 is returned as invariant digits.
            Dim roman As String() = {"", "Ⅰ", "Ⅱ", "Ⅲ", "Ⅳ", "Ⅴ", "Ⅵ", "Ⅶ", "Ⅷ", "Ⅸ", "Ⅹ",
                                     "Ⅺ", "Ⅻ", "ⅩⅢ", "ⅩⅣ", "ⅩⅤ", "ⅩⅥ", "ⅩⅦ", "ⅩⅧ", "ⅩⅨ", "ⅩⅩ"}
            If number > 0 AndAlso number < roman.Length Then Return roman(number)
            Return number.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>安全获取标记的行类型，区分"分项工程"与"分项工程子目"</summary>
        Private Shared Function GetRowType(rowTypes As Dictionary(Of Integer, String), r As Integer) As String
            ' Any row missing from the map, or a null map, counts as "分项工程", so only rows
            ' explicitly marked as something else are treated differently.
            If rowTypes Is Nothing Then Return "分项工程"
            Dim t As String = Nothing
            If rowTypes.TryGetValue(r, t) Then Return t
            Return "分项工程"
        End Function

        '将结果数据写入新工作表（工程量类列写入数值型，其他列写入文本格式）
        Private Shared Sub WriteToNewSheet(app As Excel.Application, output As Object(,), dataRows As Integer, colCount As Integer, prePivotSumMap As Dictionary(Of Integer, Double), sumCols As List(Of Integer), progressForm As PivotProgressDialog, Optional headerRowCount As Integer = 0, Optional headerGroups As List(Of HeaderMergeGroup) = Nothing)
            ' These defaults apply only if a setting cannot be read; the Finally block restores
            ' whatever value is held here.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic

            Try
                Try
                    oldScreenUpdating = app.ScreenUpdating
                Catch
                End Try
                Try
                    oldEnableEvents = app.EnableEvents
                Catch
                End Try
                Try
                    oldCalculation = app.Calculation
                Catch
                End Try

                Try
                    app.ScreenUpdating = False
                Catch
                End Try
                Try
                    app.EnableEvents = False
                Catch
                End Try
                Try
                    app.Calculation = Excel.XlCalculation.xlCalculationManual
                Catch
                End Try

                progressForm.UpdateStatus("正在创建工作表...", 50)
                AddInExecutionGuard.Pulse()
                Dim wb As Excel.Workbook = app.ActiveWorkbook
                ' Leaving early here still runs the Finally block, so the application settings are
                ' restored even when no sheet is created.
                If wb Is Nothing Then Return

                Dim newSheet As Excel.Worksheet = Nothing
                Try
                    ' The new sheet is appended after the last sheet; if it cannot be added, the
                    ' method stops with nothing written.
                    newSheet = TryCast(wb.Worksheets.Add(After:=wb.Sheets(wb.Sheets.Count)), Excel.Worksheet)
                Catch
                    newSheet = Nothing
                End Try
                If newSheet Is Nothing Then Return

                '命名：透视结果（重名则递增）
                Try
                    Dim baseName = "透视结果"
                    Dim sheetName = baseName
                    Dim n = 1
                    Dim found = True
                    ' After every clash, the suffix is increased and all sheets are rescanned, so
                    ' the first free name wins. If "透视结果" and "透视结果_2" exist, the name tried is
                    ' _2, then _3. If renaming fails, the sheet keeps the name Excel gave it.
                    While found
                        found = False
                        For Each existing As Excel.Worksheet In wb.Worksheets
                            If existing.Name = sheetName Then
                                found = True
                                n += 1
                                sheetName = baseName & "_" & n.ToString()
                                Exit For
                            End If
                        Next
                    End While
                    newSheet.Name = sheetName
                Catch
                End Try

                '写入数据
                progressForm.UpdateStatus("正在写入数据...", 60)
                AddInExecutionGuard.Pulse()

                '汇总列集合（这些列写为数值）
                Dim sumColSet As New HashSet(Of Integer)()
                If sumCols IsNot Nothing Then
                    For Each sc In sumCols
                        sumColSet.Add(sc)
                    Next
                End If

                '预设非汇总数据列为文本格式，防止数字/日期被Excel自动识别
                For idx = 1 To colCount
                    If Not sumColSet.Contains(idx) Then
                        Try
                            newSheet.Range(newSheet.Cells(1, idx), newSheet.Cells(dataRows, idx)).NumberFormat = "@"
                        Catch
                        End Try
                    End If
                Next

                ' 汇总列的数字写为数值，其他写为文本
                Dim strArr(dataRows - 1, colCount - 1) As Object
                ' output is 0-based, and cell (r, c) lands on sheet row r+1, column c+1. Null
                ' values become empty strings. In summed columns, text that parses with
                ' NumberStyles.Any under invariant culture becomes a Double, so "1,234.5" becomes
                ' 1234.5, while unparsable text is kept as is.
                For r = 0 To dataRows - 1
                    For c = 0 To colCount - 1
                        Dim val = UnwrapFormulaValue(output(r, c))
                        If val Is Nothing Then
                            strArr(r, c) = ""
                        ElseIf sumColSet.Contains(c + 1) Then
                            '汇总列：写为数值，使"工程量合计"等可直接参与公式运算
                            Dim dNum As Double = 0
                            If Double.TryParse(val.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, dNum) Then
                                strArr(r, c) = dNum
                            Else
                                strArr(r, c) = val.ToString()
                            End If
                        Else
                            strArr(r, c) = val.ToString()
                        End If
                    Next
                Next

                Dim dataRng As Excel.Range = Nothing
                Try
                    dataRng = newSheet.Range(newSheet.Cells(1, 1), newSheet.Cells(dataRows, colCount))
                Catch
                    dataRng = Nothing
                End Try
                If dataRng IsNot Nothing Then
                    '先整体写入值，再对公式单元格写入公式
                    Try
                        ' A single bulk Value2 assignment writes plain values, and formula cells
                        ' are then overlaid on top. If either step throws, the fallback below
                        ' rewrites every cell one by one, using FormulaR1C1 for formula entries
                        ' and the prepared value otherwise.
                        dataRng.Value2 = strArr
                        ApplyFormulaValues(newSheet, output, 1, 1, dataRows, colCount, 0)
                    Catch
                        ' 逐单元格降级写入
                        For rr = 0 To dataRows - 1
                            For cc = 0 To colCount - 1
                                Try
                                    Dim cellR1C1 = TryCast(newSheet.Cells(rr + 1, cc + 1), Excel.Range)
                                    If cellR1C1 IsNot Nothing Then
                                        Dim formula = TryCast(output(rr, cc), FormulaValue)
                                        If formula IsNot Nothing Then
                                            cellR1C1.FormulaR1C1 = formula.FormulaR1C1
                                        Else
                                            cellR1C1.Value2 = strArr(rr, cc)
                                        End If
                                    End If
                                Catch
                                End Try
                            Next
                        Next
                    End Try
                End If

                ' 表头合并单元格
                ApplyHeaderMergeGroups(newSheet, headerGroups, headerRowCount)

                ' 多行表头时，从最后一行表头起设置自动筛选
                Try
                    ' With two or more header rows the filter is anchored on the last header row,
                    ' so its buttons sit just above the data. With fewer header rows no filter is
                    ' added.
                    If headerRowCount >= 2 Then
                        newSheet.Range(newSheet.Cells(headerRowCount, 1), newSheet.Cells(dataRows, colCount)).AutoFilter(Field:=1)
                    End If
                Catch
                End Try

                '写入汇总行：透视前工程量合计、透视后工程量合计、差值
                progressForm.UpdateStatus("正在写入汇总公式...", 80)
                AddInExecutionGuard.Pulse()
                ' The three check rows sit directly below the data, with labels in column 2: for
                ' dataRows 50 they are rows 51, 52 and 53.
                Dim preSumRow = dataRows + 1
                Dim postSumRow = dataRows + 2
                Dim diffSumRow = dataRows + 3

                Try
                    Dim preSumRng = TryCast(newSheet.Cells(preSumRow, 2), Excel.Range)
                    If preSumRng IsNot Nothing Then
                        preSumRng.NumberFormat = "@"
                        preSumRng.Value2 = "透视前工程量合计"
                    End If
                Catch
                End Try
                Try
                    Dim postSumRng = TryCast(newSheet.Cells(postSumRow, 2), Excel.Range)
                    If postSumRng IsNot Nothing Then
                        postSumRng.NumberFormat = "@"
                        postSumRng.Value2 = "透视后工程量合计"
                    End If
                Catch
                End Try
                Try
                    Dim diffSumRng = TryCast(newSheet.Cells(diffSumRow, 2), Excel.Range)
                    If diffSumRng IsNot Nothing Then
                        diffSumRng.NumberFormat = "@"
                        diffSumRng.Value2 = "差值校验（=0则无误）"
                    End If
                Catch
                End Try

                ' SUM starts on the first row after the header, or row 1 with no header. For
                ' column 5, headerRowCount 2 and dataRows 50 the formula is "=SUM(E3:E50)".
                Dim firstSumResultRow As Integer = Math.Max(1, headerRowCount + 1)
                For Each sc In If(sumCols, New List(Of Integer)())
                    Dim colLetter = GetColumnLetter(sc)
                    Dim formula As String = $"=SUM({colLetter}{firstSumResultRow}:{colLetter}{dataRows})"
                    ' prePivotSumMap must not be null. The pre-pivot total is written as a
                    ' constant, and a difference row is only added for columns that have one.
                    If prePivotSumMap.ContainsKey(sc) Then
                        '透视前汇总
                        Try
                            Dim preSumCell = TryCast(newSheet.Cells(preSumRow, sc), Excel.Range)
                            If preSumCell IsNot Nothing Then
                                preSumCell.Value2 = prePivotSumMap(sc)
                            End If
                        Catch
                        End Try
                    End If
                    '透视后汇总
                    Try
                        Dim postSumCell = TryCast(newSheet.Cells(postSumRow, sc), Excel.Range)
                        If postSumCell IsNot Nothing Then
                            postSumCell.Formula = formula
                        End If
                    Catch
                    End Try
                    '差值校验
                    If prePivotSumMap.ContainsKey(sc) Then
                        Try
                            Dim diffSumCell = TryCast(newSheet.Cells(diffSumRow, sc), Excel.Range)
                            If diffSumCell IsNot Nothing Then
                                ' The cell is pre-total minus post-total, for example "=E51-E52",
                                ' so 0 means the pivot kept the column's total.
                                Dim diffFormula As String = $"={colLetter}{preSumRow}-{colLetter}{postSumRow}"
                                diffSumCell.Formula = diffFormula
                            End If
                        Catch
                        End Try
                    End If
                Next

                progressForm.UpdateStatus("正在完成...", 92)
                AddInExecutionGuard.Pulse()
                Try
                    ' Text wrapping is set before the autofit calls so row heights are sized for
                    ' the wrapped text.
                    newSheet.Cells.WrapText = True
                    newSheet.Cells.EntireColumn.AutoFit()
                    newSheet.Cells.EntireRow.AutoFit()
                Catch
                End Try
                Try
                    newSheet.Activate()
                Catch
                End Try
            Finally
                Try
                    ' Restores each setting captured at the start, on every exit path, each in its
                    ' own Try so one failure does not block the others.
                    app.ScreenUpdating = oldScreenUpdating
                Catch
                End Try
                Try
                    app.EnableEvents = oldEnableEvents
                Catch
                End Try
                Try
                    app.Calculation = oldCalculation
                Catch
                End Try
            End Try
        End Sub

#End Region

    End Class
End Namespace
