' Builds a new cost-template worksheet from a pivoted 2D result array: it asks for a specialty
' name, adds a sheet after the last one, and fills it through the shared template generator. It
' then resizes the description and quantity column blocks to fit the data and rebuilds the price
' headers and row formulas. Data, sequence numbers and check rows comparing pre-pivot totals with
' post-pivot SUMs are written next, followed by formatting, outline, filter and frozen panes.
' Excel screen, event, alert and calculation settings are suspended for the whole run and restored
' in the outer Finally. Almost every sheet operation has its own empty Catch, so one failed step
' does not stop the rest.
Imports System.Globalization
Imports Cost.SELREREN.成本模板
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.清单透视整理
Partial Public Class BillPivotUseCase

    ''' <summary>
    ''' 将透视结果写入"成本模板"工作表
    ''' </summary>
    Friend Shared Function WriteToCostTemplate(app As Excel.Application,
                                                output(,) As Object,
                                                dataRows As Integer,
                                                colCount As Integer,
                                                categoryNames As List(Of String),
                                                prePivotSums As List(Of Double),
                                                progressForm As PivotProgressDialog,
                                                Optional includeProjectCode As Boolean = False,
                                                Optional baseColumnHeaders As List(Of String) = Nothing,
                                                Optional categoryGroupNames As List(Of String) = Nothing,
                                                Optional quantityColumnHeaders As List(Of String) = Nothing,
                                                Optional categoryParentNames As List(Of String) = Nothing) As DialogResult
        ' The name is collected before any Excel setting is changed, so a cancelled dialog returns
        ' its own result and leaves the application untouched.
        Dim professionalName As String = ""
        Dim dialogResult = ShowProfessionalNameDialog(progressForm, professionalName)
        If dialogResult <> DialogResult.OK Then Return dialogResult
        ' A blank entry falls back to a placeholder; this name becomes the sheet name and the
        ' merged title in row 1.
        If String.IsNullOrWhiteSpace(professionalName) Then professionalName = "***专业"

        ' These defaults are what the Finally block writes back if reading the matching property
        ' throws below.
        Dim previousScreenUpdating As Boolean = True
        Dim previousEnableEvents As Boolean = True
        Dim previousDisplayAlerts As Boolean = True
        Dim previousCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic

        Try
            ' Each property is read and then changed in its own Try, so one failing property does
            ' not stop the others from being saved or suppressed.
            Try : previousScreenUpdating = app.ScreenUpdating : Catch : End Try
            Try : previousEnableEvents = app.EnableEvents : Catch : End Try
            Try : previousDisplayAlerts = app.DisplayAlerts : Catch : End Try
            Try : previousCalculation = app.Calculation : Catch : End Try
            Try : app.ScreenUpdating = False : Catch : End Try
            Try : app.EnableEvents = False : Catch : End Try
            Try : app.DisplayAlerts = False : Catch : End Try
            Try : app.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

            progressForm.UpdateStatus("正在创建成本模板...", 45)
            AddInExecutionGuard.Pulse()

            ' With no active workbook the method returns Cancel; the outer Finally still restores
            ' the settings changed above.
            Dim wb As Excel.Workbook = app.ActiveWorkbook
            If wb Is Nothing Then Return DialogResult.Cancel

            Dim newSheet As Excel.Worksheet = Nothing
            Try
                ' The sheet is added after the current last sheet; a failed Add or a non-worksheet
                ' result ends the method with Cancel.
                newSheet = TryCast(wb.Worksheets.Add(After:=wb.Sheets(wb.Sheets.Count)), Excel.Worksheet)
            Catch
                newSheet = Nothing
            End Try
            If newSheet Is Nothing Then Return DialogResult.Cancel

            ' If the unique name cannot be applied, the sheet keeps Excel's default name and
            ' processing continues.
            Try : newSheet.Name = CostTemplateUseCase.BuildUniqueSheetName(app, professionalName) : Catch : End Try

            Dim templateProgress As New CostTemplateProgressDialog()
            ' The template progress dialog is shown owned by the pivot dialog, and falls back to
            ' an unowned window if that fails.
            Try
                templateProgress.Show(progressForm)
            Catch
                templateProgress.Show()
            End Try

            ' Close sits in a Finally so the dialog goes away even if template generation throws;
            ' that exception is not caught here and leaves the method after the settings are
            ' restored.
            Try
                CostTemplateUseCase.GenerateTemplate(newSheet, templateProgress, professionalName)
            Finally
                templateProgress.Close()
            End Try

            ' Inserting a new column B shifts the whole template one column right;
            ' descriptionStartColumn stays 2, so this column becomes the first description column
            ' that the output fills.
            If includeProjectCode Then
                Try
                    newSheet.Columns(2).Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftToRight)
                    newSheet.Range(newSheet.Cells(2, 2), newSheet.Cells(3, 2)).Merge()
                    newSheet.Cells(2, 2).Value2 = "项目编码"
                    newSheet.Columns(2).ColumnWidth = 12
                    newSheet.Range(newSheet.Cells(2, 2), newSheet.Cells(3, 2)).Font.Bold = True
                    newSheet.Range(newSheet.Cells(2, 2), newSheet.Cells(3, 2)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    newSheet.Range(newSheet.Cells(2, 2), newSheet.Cells(3, 2)).VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                Catch
                End Try

                Try
                    ' Row 4 columns A to E are merged again as the total label, widening that
                    ' label to cover the inserted column.
                    newSheet.Range(newSheet.Cells(4, 1), newSheet.Cells(4, 5)).UnMerge()
                    newSheet.Range(newSheet.Cells(4, 1), newSheet.Cells(4, 5)).Merge()
                    newSheet.Cells(4, 1).Value2 = "合计"
                Catch
                End Try
            End If

            progressForm.UpdateStatus("正在调整工程量列...", 55)
            AddInExecutionGuard.Pulse()
            ' The template holds four columns from the first quantity column up to the column at
            ' remarkColumn, which later becomes the row-total column.
            Const QuantityTemplateTailColumns As Integer = 4
            Const TemplateDescriptionStartColumn As Integer = 2
            ' amountColumn is the first quantity column: E in the plain template, F once the
            ' project-code column is inserted.
            Dim amountColumn As Integer = If(includeProjectCode, 6, 5)
            Dim remarkColumn As Integer = amountColumn + QuantityTemplateTailColumns
            Dim descriptionStartColumn As Integer = TemplateDescriptionStartColumn
            ' headerRow is used as the number of description columns between column 2 and
            ' amountColumn: 3 (B–D) or 4 (B–E).
            Dim headerRow As Integer = If(includeProjectCode, 4, 3)
            Dim quantitySumHeaderColumn As Integer = If(includeProjectCode, 3, 2)
            Dim categoryCount As Integer = If(categoryNames IsNot Nothing AndAlso categoryNames.Count > 0, categoryNames.Count, 0)
            ' Grouped layout needs both group names and per-group headers; if either list is
            ' missing or empty, the plain category count is used.
            Dim useGroupedCategories As Boolean = categoryGroupNames IsNot Nothing AndAlso categoryGroupNames.Count > 0 AndAlso
                                                  quantityColumnHeaders IsNot Nothing AndAlso quantityColumnHeaders.Count > 0
            Dim quantityColumnsPerGroup As Integer = If(useGroupedCategories, quantityColumnHeaders.Count, 0)
            Dim requiredQuantityColumns As Integer
            ' Example: 3 groups × 2 quantity headers gives 6 quantity columns; with no groups and
            ' 4 category names it gives 4; with neither it gives 1.
            If useGroupedCategories Then
                requiredQuantityColumns = categoryGroupNames.Count * quantityColumnsPerGroup
            ElseIf categoryCount > 0 Then
                requiredQuantityColumns = categoryCount
            Else
                requiredQuantityColumns = 1
            End If

            ' The trailing requiredQuantityColumns of each output row are quantities, and whatever
            ' comes before them is description; for example, colCount 10 with 6 quantities leaves
            ' 4.
            Dim availableExtraColumns As Integer = Math.Max(0, colCount - requiredQuantityColumns)

            ' More description columns than the template holds are made room for by inserting
            ' columns at amountColumn. Example: no project code, headerRow 3 and 5 available
            ' inserts 2 columns, giving amountColumn 7, remarkColumn 11 and headerRow 5. Fewer
            ' columns never remove template columns.
            If availableExtraColumns > headerRow Then
                Dim extraNeeded = availableExtraColumns - headerRow
                For i = 1 To extraNeeded
                    Try
                        newSheet.Columns(amountColumn).Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftToRight)
                    Catch
                    End Try
                Next
                amountColumn += extraNeeded
                remarkColumn += extraNeeded
                headerRow = availableExtraColumns
            End If

            ' templateGap is how many quantity columns must be added (positive) or removed
            ' (negative) against the template's four.
            Dim templateGap As Integer = requiredQuantityColumns - QuantityTemplateTailColumns

            Try
                ' The two header rows over the quantity block are unmerged before columns inside
                ' it are deleted or inserted.
                newSheet.Range(newSheet.Cells(2, amountColumn), newSheet.Cells(3, remarkColumn)).UnMerge()
            Catch
            End Try

            ' Deleting at the same index each time works because every deletion shifts the next
            ' column left. Example: 1 quantity column at E deletes F three times, which brings the
            ' former total column to F.
            If templateGap < 0 Then
                For i = 1 To Math.Abs(templateGap)
                    Dim deleteColIdx = amountColumn + requiredQuantityColumns
                    Try
                        newSheet.Columns(deleteColIdx).Delete()
                    Catch
                    End Try
                Next
            ElseIf templateGap > 0 Then
                ' Extra columns are inserted at remarkColumn, just before the total column, so
                ' that column ends up right after the last quantity column.
                For i = 1 To templateGap
                    Try
                        newSheet.Columns(remarkColumn).Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftToRight)
                    Catch
                    End Try
                Next
            End If

            ' The column after the quantity block carries the per-row quantity total and anchors
            ' the price block, the check-row totals and the frozen panes.
            Dim quantityStartColumn As Integer = amountColumn + requiredQuantityColumns

            progressForm.UpdateStatus("正在更新列表头...", 58)
            AddInExecutionGuard.Pulse()
            ' colEndIdx is the count of leading output columns before the quantities; when output
            ' is narrower than the template, fewer description columns are written than the
            ' template provides.
            Dim colEndIdx As Integer = colCount - requiredQuantityColumns
            Dim outputColsToWrite As Integer = Math.Min(colEndIdx, headerRow)
            ' The header routine gets the layout computed above; categoryCount > 0 is passed as a
            ' flag along with the name lists.
            ConfigureCostTemplateHeaders(newSheet,
                                         descriptionStartColumn,
                                         outputColsToWrite,
                                         baseColumnHeaders,
                                         amountColumn,
                                         quantityStartColumn,
                                         requiredQuantityColumns,
                                         useGroupedCategories,
                                         categoryGroupNames,
                                         quantityColumnsPerGroup,
                                         quantityColumnHeaders,
                                         categoryCount > 0,
                                         categoryNames,
                                         categoryParentNames)

            ' The price block starts just right of the total column: seven metric columns, then
            ' brand, spec and remark. Example: total in J(10) gives unit price K, loss rate L,
            ' material price M, other price N, material total O, other total P, total price Q,
            ' brand R, spec S, remark T.
            Dim unitPriceColAbs As Integer = quantityStartColumn + 1
            Dim metricsBlockLastColAbs As Integer = unitPriceColAbs + 7 - 1
            Dim unitPriceTaxColAbs As Integer = unitPriceColAbs
            Dim lossRateColAbs As Integer = unitPriceColAbs + 1
            Dim materialPriceColAbs As Integer = unitPriceColAbs + 2
            Dim otherPriceColAbs As Integer = unitPriceColAbs + 3
            Dim materialTotalColAbs As Integer = unitPriceColAbs + 4
            Dim otherTotalColAbs As Integer = unitPriceColAbs + 5
            Dim totalColAbs As Integer = metricsBlockLastColAbs
            Dim brandColAbs As Integer = metricsBlockLastColAbs + 1
            Dim specialPropColAbs As Integer = brandColAbs + 1
            Dim remarkHeaderColAbs As Integer = specialPropColAbs + 1
            Try
                ' The whole block is unmerged first because the column shifts above move the
                ' template's merges, and the merges are rebuilt at the computed positions.
                newSheet.Range(newSheet.Cells(2, unitPriceColAbs), newSheet.Cells(3, remarkHeaderColAbs)).UnMerge()
            Catch
            End Try
            Try
                newSheet.Range(newSheet.Cells(2, unitPriceColAbs), newSheet.Cells(2, metricsBlockLastColAbs)).Merge()
                newSheet.Cells(2, unitPriceColAbs).Value2 = "不含税金额（元）"
            Catch
            End Try
            Try
                newSheet.Range(newSheet.Cells(2, brandColAbs), newSheet.Cells(2, specialPropColAbs)).Merge()
                newSheet.Cells(2, brandColAbs).Value2 = "主材参数"
            Catch
            End Try
            Try
                newSheet.Range(newSheet.Cells(2, remarkHeaderColAbs), newSheet.Cells(3, remarkHeaderColAbs)).Merge()
                newSheet.Cells(2, remarkHeaderColAbs).Value2 = "备注"
            Catch
            End Try
            Try
                ' The letters in these subheaders match the formulas written below: A is the row
                ' quantity total, B unit price, C material price, D other price, E total price, F
                ' loss rate.
                newSheet.Cells(3, unitPriceTaxColAbs).Value2 = "全费用综合单价B=C*F+D"
                newSheet.Cells(3, lossRateColAbs).Value2 = "损耗率F"
                newSheet.Cells(3, materialPriceColAbs).Value2 = "其中：主材单价 C（含税）"
                newSheet.Cells(3, otherPriceColAbs).Value2 = "其中：其他费用单价 D"
                newSheet.Cells(3, materialTotalColAbs).Value2 = "主材合计A*F*C"
                newSheet.Cells(3, otherTotalColAbs).Value2 = "其他费用合计A*D"
                newSheet.Cells(3, totalColAbs).Value2 = "合价E=A*B"
                newSheet.Cells(3, brandColAbs).Value2 = "品牌"
                newSheet.Cells(3, specialPropColAbs).Value2 = "规格型号"
            Catch
            End Try

            Try
                With newSheet.Range(newSheet.Cells(2, unitPriceColAbs), newSheet.Cells(3, remarkHeaderColAbs))
                    .Interior.ThemeColor = Excel.XlThemeColor.xlThemeColorDark1
                    ' The tint darkens the theme's light background by about 15% for the header
                    ' band.
                    .Interior.TintAndShade = -0.149998474074526
                    .Font.Bold = True
                    .Font.Name = "微软雅黑"
                    .Font.Size = 9
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                End With
                newSheet.Cells(3, materialPriceColAbs).Font.Color = Excel.XlRgbColor.rgbRed
            Catch
            End Try

            progressForm.UpdateStatus("正在更新总计列公式...", 62)
            AddInExecutionGuard.Pulse()
            ' Rows 5 to 104 are treated as the template's prepared block; the formatting branch
            ' later styles rows past 104 or deletes unused rows up to 104. Example: 30 data rows
            ' gives 104, 150 rows gives 154.
            Dim lastOutRow As Integer = Math.Max(104, 5 + dataRows - 1)

            ' Example: quantities in E–G give the R1C1 row formula "=RC5+RC6+RC7" in the total
            ' column, filled from row 5 down to lastOutRow.
            Dim quantityColRefs As New List(Of String)
            For i = 0 To requiredQuantityColumns - 1
                quantityColRefs.Add("RC" & (amountColumn + i).ToString())
            Next
            Dim sumFormula = "=" & String.Join("+", quantityColRefs)
            Try
                Dim totalRange = newSheet.Range(
                    newSheet.Cells(5, quantityStartColumn),
                    newSheet.Cells(lastOutRow, quantityStartColumn))
                totalRange.FormulaR1C1 = sumFormula
            Catch
            End Try

            Try
                Dim unitPriceTaxRange = newSheet.Range(
                    newSheet.Cells(5, unitPriceTaxColAbs),
                    newSheet.Cells(lastOutRow, unitPriceTaxColAbs))
                ' B = C*F + D per row; with the layout example this becomes "=RC13*RC12+RC14".
                unitPriceTaxRange.FormulaR1C1 = "=RC" & materialPriceColAbs & "*RC" & lossRateColAbs & "+RC" & otherPriceColAbs
            Catch
            End Try

            Try
                Dim materialTotalRange = newSheet.Range(
                    newSheet.Cells(5, materialTotalColAbs),
                    newSheet.Cells(lastOutRow, materialTotalColAbs))
                ' Material total = A*F*C, using the row quantity total from the column after the
                ' quantity block.
                materialTotalRange.FormulaR1C1 = "=RC" & quantityStartColumn & "*RC" & lossRateColAbs & "*RC" & materialPriceColAbs
            Catch
            End Try

            Try
                Dim otherTotalRange = newSheet.Range(
                    newSheet.Cells(5, otherTotalColAbs),
                    newSheet.Cells(lastOutRow, otherTotalColAbs))
                otherTotalRange.FormulaR1C1 = "=RC" & quantityStartColumn & "*RC" & otherPriceColAbs
            Catch
            End Try

            Try
                Dim totalPriceRange = newSheet.Range(
                    newSheet.Cells(5, totalColAbs),
                    newSheet.Cells(lastOutRow, totalColAbs))
                ' Total price E = A*B, which uses the unit price computed in its own column on the
                ' same row.
                totalPriceRange.FormulaR1C1 = "=RC" & quantityStartColumn & "*RC" & unitPriceTaxColAbs
            Catch
            End Try

            Try
                Dim materialPriceRange = newSheet.Range(
                    newSheet.Cells(5, materialPriceColAbs),
                    newSheet.Cells(lastOutRow, materialPriceColAbs))
                materialPriceRange.Font.Bold = True
                materialPriceRange.Font.Color = Excel.XlRgbColor.rgbRed
            Catch
            End Try

            progressForm.UpdateStatus("正在写入透视数据...", 68)
            AddInExecutionGuard.Pulse()

            ' Description cells are unwrapped and turned into strings, with Nothing becoming an
            ' empty string, then written in one bulk Value2 assignment.
            If outputColsToWrite > 0 Then
                Dim descData(dataRows - 1, outputColsToWrite - 1) As Object
                For row = 0 To dataRows - 1
                    For col = 0 To outputColsToWrite - 1
                        Dim cellValue = UnwrapFormulaValue(output(row, col))
                        descData(row, col) = If(cellValue IsNot Nothing, cellValue.ToString(), "")
                    Next
                Next
                Try
                    Dim descRange = newSheet.Range(
                        newSheet.Cells(5, descriptionStartColumn),
                        newSheet.Cells(5 + dataRows - 1, descriptionStartColumn + outputColsToWrite - 1))
                    ' Text format is set before writing, so Excel stores values such as codes with
                    ' leading zeros as text instead of converting them to numbers.
                    descRange.NumberFormat = "@"
                    descRange.Value2 = descData
                Catch
                End Try
            End If

            If requiredQuantityColumns > 0 Then
                Dim qtyData(dataRows - 1, requiredQuantityColumns - 1) As Object
                For row = 0 To dataRows - 1
                    For i = 0 To requiredQuantityColumns - 1
                        ' Quantity column i reads output column colEndIdx + i, the tail of each
                        ' output row.
                        Dim colIdx As Integer = colEndIdx + i
                        If colIdx <= colCount - 1 Then
                            Dim cellValue = UnwrapFormulaValue(output(row, colIdx))
                            Dim numericValue As Double = 0R
                            ' Parsing uses the invariant culture with NumberStyles.Any, so "12.5"
                            ' gives 12.5 and "1,200" gives 1200; text that does not parse is
                            ' written as a string.
                            If cellValue IsNot Nothing AndAlso Double.TryParse(cellValue.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, numericValue) Then
                                qtyData(row, i) = numericValue
                            Else
                                qtyData(row, i) = If(cellValue IsNot Nothing, cellValue.ToString(), "")
                            End If
                        End If
                    Next
                Next
                Try
                    Dim qtyRange = newSheet.Range(
                        newSheet.Cells(5, amountColumn),
                        newSheet.Cells(5 + dataRows - 1, amountColumn + requiredQuantityColumns - 1))
                    qtyRange.Value2 = qtyData
                    ' This runs after the bulk write, so the bulk assignment does not overwrite
                    ' what it sets in the same range; it is skipped if the write throws.
                    ApplyFormulaValues(newSheet, output, 5, amountColumn, dataRows, requiredQuantityColumns, colEndIdx)
                Catch
                End Try
            End If

            progressForm.UpdateStatus("正在填充序号...", 75)
            AddInExecutionGuard.Pulse()
            ' Column A is numbered 1 to dataRows for the data rows.
            Dim seqData(dataRows - 1, 0) As Object
            For row = 0 To dataRows - 1
                seqData(row, 0) = row + 1
            Next
            Try
                Dim seqRange = newSheet.Range(
                    newSheet.Cells(5, 1),
                    newSheet.Cells(5 + dataRows - 1, 1))
                seqRange.Value2 = seqData
            Catch
            End Try

            progressForm.UpdateStatus("正在写入汇总行...", 78)
            AddInExecutionGuard.Pulse()
            ' Three check rows sit directly under the data. Example: 30 rows fill 5–34, so the
            ' pre-pivot sum is row 35, the post-pivot SUM row 36 and the difference row 37.
            Dim sumRowLocal As Integer = 5 + dataRows - 1
            Dim preSumRowLocal As Integer = sumRowLocal + 1
            Dim postSumRowLocal As Integer = sumRowLocal + 2
            Dim diffRowLocal As Integer = sumRowLocal + 3

            ' lastOutRow is extended when the check rows fall below row 104, which happens from 98
            ' data rows up.
            lastOutRow = Math.Max(lastOutRow, diffRowLocal)

            Try
                ' The check rows are cleared across the full width because the row formulas above
                ' were filled down to lastOutRow and may have landed in these rows.
                newSheet.Range(newSheet.Cells(preSumRowLocal, 1), newSheet.Cells(diffRowLocal, remarkHeaderColAbs)).ClearContents()
            Catch
            End Try
            Try
                newSheet.Cells(preSumRowLocal, quantitySumHeaderColumn).NumberFormat = "@"
                newSheet.Cells(preSumRowLocal, quantitySumHeaderColumn).Value2 = "合并前工程量合计"
            Catch
            End Try
            Try
                newSheet.Cells(postSumRowLocal, quantitySumHeaderColumn).NumberFormat = "@"
                newSheet.Cells(postSumRowLocal, quantitySumHeaderColumn).Value2 = "合并后工程量合计"
            Catch
            End Try
            Try
                newSheet.Cells(diffRowLocal, quantitySumHeaderColumn).NumberFormat = "@"
                newSheet.Cells(diffRowLocal, quantitySumHeaderColumn).Value2 = "差值校验（=0则无误）"
            Catch
            End Try
            For cIdx = 0 To requiredQuantityColumns - 1
                Dim colAbs As Integer = amountColumn + cIdx
                Dim colLetter As String = GetColumnLetter(colAbs)
                ' Pre-pivot sums are matched to quantity columns by index; a column without a
                ' matching entry keeps an empty pre-sum cell.
                If prePivotSums IsNot Nothing AndAlso cIdx < prePivotSums.Count Then
                    Try
                        newSheet.Cells(preSumRowLocal, colAbs).Value2 = prePivotSums(cIdx)
                    Catch
                    End Try
                End If

                Try
                    ' Example: column F with data ending at row 34 gives "=SUM(F5:F34)" and then
                    ' "=F35-F36", which is 0 when the pivot kept the total.
                    Dim postFormula As String = $"=SUM({colLetter}5:{colLetter}{sumRowLocal})"
                    newSheet.Cells(postSumRowLocal, colAbs).Formula = postFormula
                Catch
                End Try

                Try
                    Dim diffFormula As String = $"={colLetter}{preSumRowLocal}-{colLetter}{postSumRowLocal}"
                    newSheet.Cells(diffRowLocal, colAbs).Formula = diffFormula
                Catch
                End Try
            Next

            Dim totalColLetter As String = GetColumnLetter(quantityStartColumn)
            ' The pre-pivot grand total adds every entry of prePivotSums, even if the list holds
            ' more entries than there are quantity columns.
            If prePivotSums IsNot Nothing AndAlso prePivotSums.Count > 0 Then
                Dim preTotal As Double = 0
                For Each v In prePivotSums
                    preTotal += v
                Next
                Try
                    newSheet.Cells(preSumRowLocal, quantityStartColumn).Value2 = preTotal
                Catch
                End Try
            End If
            ' With no pre-pivot sums, the difference in this column equals minus the post-pivot
            ' total.
            Try
                newSheet.Cells(postSumRowLocal, quantityStartColumn).Formula = $"=SUM({totalColLetter}5:{totalColLetter}{sumRowLocal})"
            Catch
            End Try
            Try
                newSheet.Cells(diffRowLocal, quantityStartColumn).Formula = $"={totalColLetter}{preSumRowLocal}-{totalColLetter}{postSumRowLocal}"
            Catch
            End Try

            Try
                With newSheet.Range(newSheet.Cells(preSumRowLocal, 1), newSheet.Cells(diffRowLocal, remarkHeaderColAbs))
                    .Font.Name = "微软雅黑"
                    .Font.Size = 9
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                End With
            Catch
            End Try

            Dim unitTotalCol As String = GetColumnLetter(quantityStartColumn)
            Dim unitMaterialCol As String = GetColumnLetter(materialTotalColAbs)
            Dim unitOtherCol As String = GetColumnLetter(otherTotalColAbs)
            Dim unitTotalCostCol As String = GetColumnLetter(totalColAbs)
            Try
                ' Row 4 is the total row, with SUMs over the data rows only, so the check rows
                ' below are not counted.
                newSheet.Cells(4, quantityStartColumn).Formula = $"=SUM({unitTotalCol}5:{unitTotalCol}{sumRowLocal})"
            Catch
            End Try
            Try
                ' The unit price cell in the total row is left empty; only quantity and amount
                ' columns get totals.
                newSheet.Cells(4, unitPriceTaxColAbs).ClearContents()
            Catch
            End Try
            Try
                newSheet.Cells(4, materialTotalColAbs).Formula = $"=SUM({unitMaterialCol}5:{unitMaterialCol}{sumRowLocal})"
            Catch
            End Try
            Try
                newSheet.Cells(4, otherTotalColAbs).Formula = $"=SUM({unitOtherCol}5:{unitOtherCol}{sumRowLocal})"
            Catch
            End Try
            Try
                newSheet.Cells(4, totalColAbs).Formula = $"=SUM({unitTotalCostCol}5:{unitTotalCostCol}{sumRowLocal})"
            Catch
            End Try

            Try
                ' Description cells from column 2 up to the column before the quantities are
                ' left-aligned for the data rows.
                newSheet.Range(newSheet.Cells(5, descriptionStartColumn), newSheet.Cells(sumRowLocal, amountColumn - 1)).HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
            Catch
            End Try

            progressForm.UpdateStatus("正在整理格式...", 84)
            AddInExecutionGuard.Pulse()

            ' The remark column is the rightmost column of the table and bounds borders, the title
            ' merge and the filter range.
            Dim lastCol As Integer = remarkHeaderColAbs

            ' Rows past 104 lie outside the template's prepared block, so they get the same font,
            ' wrapping, row height, borders and red bold material price here.
            If lastOutRow > 104 Then
                Dim dataStart As Integer = 105
                Dim dataEnd As Integer = lastOutRow
                Try
                    With newSheet.Range(newSheet.Cells(dataStart, 1), newSheet.Cells(dataEnd, lastCol))
                        .Font.Name = "微软雅黑"
                        .Font.Size = 9
                        .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        .VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        .WrapText = True
                        newSheet.Range(dataStart & ":" & dataEnd).RowHeight = 40
                        .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        .Borders.Weight = Excel.XlBorderWeight.xlThin
                    End With
                Catch
                End Try

                Try
                    newSheet.Range(newSheet.Cells(dataStart, materialPriceColAbs), newSheet.Cells(dataEnd, materialPriceColAbs)).Font.Bold = True
                    newSheet.Range(newSheet.Cells(dataStart, materialPriceColAbs), newSheet.Cells(dataEnd, materialPriceColAbs)).Font.Color = Excel.XlRgbColor.rgbRed
                Catch
                End Try

                Try
                    ' Only data rows past 104 are left-aligned, so the check rows below the data
                    ' stay centred.
                    Dim dataEndForCategoryAlign As Integer = 5 + dataRows - 1
                    If dataEndForCategoryAlign > 104 Then
                        newSheet.Range(newSheet.Cells(105, descriptionStartColumn), newSheet.Cells(dataEndForCategoryAlign, amountColumn - 1)).HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                    End If
                Catch : End Try
            Else
                ' Otherwise the unused template rows between the difference row and 104 are
                ' deleted. Example: difference row 37 deletes rows 38–104 (67 rows) and lastOutRow
                ' becomes 37. lastOutRow changes only if the delete succeeds.
                Dim deleteStart As Integer = diffRowLocal + 1
                Dim deleteEnd As Integer = 104
                If deleteStart <= deleteEnd Then
                    Try
                        newSheet.Range(newSheet.Rows(deleteStart), newSheet.Rows(deleteEnd)).Delete(Excel.XlDeleteShiftDirection.xlShiftUp)
                        Dim deletedRowCount As Integer = deleteEnd - deleteStart + 1
                        lastOutRow -= deletedRowCount
                    Catch
                    End Try
                End If
            End If

            Try
                newSheet.Range(newSheet.Cells(1, 1), newSheet.Cells(lastOutRow, lastCol)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                newSheet.Range(newSheet.Cells(1, 1), newSheet.Cells(lastOutRow, lastCol)).Borders.Weight = Excel.XlBorderWeight.xlThin
            Catch
            End Try

            Try
                ' The title row is merged again across the final width, because column inserts and
                ' deletes change where the template's merge ends.
                newSheet.Range(newSheet.Cells(1, 1), newSheet.Cells(1, lastCol)).UnMerge()
                newSheet.Range(newSheet.Cells(1, 1), newSheet.Cells(1, lastCol)).Merge()
                newSheet.Cells(1, 1).Value2 = professionalName
            Catch
            End Try

            progressForm.UpdateStatus("正在更新分组和筛选...", 90)
            AddInExecutionGuard.Pulse()
            Try
                ' Column groups are expanded to level 8 before all outlines are cleared, so the
                ' grouping below starts from none.
                newSheet.Outline.ShowLevels(ColumnLevels:=8)
                newSheet.Cells.ClearOutline()
            Catch
            End Try

            ' Several quantity columns are grouped with the summary on the right, where the
            ' row-total column sits. A single column is not grouped.
            If requiredQuantityColumns > 1 Then
                Try
                    newSheet.Range(newSheet.Cells(1, amountColumn), newSheet.Cells(1, amountColumn + requiredQuantityColumns - 1)).EntireColumn.Group()
                    newSheet.Outline.SummaryColumn = Excel.XlSummaryColumn.xlSummaryOnRight
                Catch
                End Try
            End If

            Try
                If newSheet.AutoFilterMode Then newSheet.AutoFilterMode = False
            Catch
            End Try
            ' Any existing filter is removed first; the new filter uses row 3 as the header row
            ' and covers data and check rows down to lastOutRow.
            Try
                newSheet.Range(newSheet.Cells(3, 1), newSheet.Cells(lastOutRow, lastCol)).AutoFilter(Field:=1)
            Catch
            End Try

            Try
                ' Freezing uses the active window's selected cell, so selecting row 4 at the total
                ' column freezes the header rows and every column left of the totals.
                newSheet.Application.ActiveWindow.FreezePanes = False
                newSheet.Cells(4, quantityStartColumn).Select()
                newSheet.Application.ActiveWindow.FreezePanes = True
            Catch
            End Try

            Dim totalColumnsForWidth As Integer = quantityStartColumn
            ' The quantity columns and the total column right after them get a narrow uniform
            ' width.
            For colIdx = amountColumn To totalColumnsForWidth
                Try
                    newSheet.Columns(colIdx).ColumnWidth = 8.5
                Catch
                End Try
            Next

            progressForm.UpdateStatus("正在完成...", 96)
            AddInExecutionGuard.Pulse()
            Try
                ' B5 is the first description data cell.
                newSheet.Activate()
                newSheet.Range("B5").Select()
            Catch
            End Try

            Return DialogResult.OK
        Finally
            ' The Finally runs on every exit from the outer Try, including the early Cancel
            ' returns and exceptions, and puts back the values saved at the start.
            Try : app.ScreenUpdating = previousScreenUpdating : Catch : End Try
            Try : app.EnableEvents = previousEnableEvents : Catch : End Try
            Try : app.DisplayAlerts = previousDisplayAlerts : Catch : End Try
            Try : app.Calculation = previousCalculation : Catch : End Try
        End Try
    End Function

End Class
End Namespace
