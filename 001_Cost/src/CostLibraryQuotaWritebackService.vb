' Inserts one new quota child row below a parent row in a worksheet's row outline. It fills the
' row with mapped values, links its quantity and material-loss cells to the parent by formula,
' shades it, and regroups all of the parent's children as a single outline level. Execute first
' validates its inputs, the selection and the sheet. It then resolves the parent from the selected
' row's outline level, finds the end of the parent's contiguous child block and inserts directly
' after it. Screen updating, events and calculation mode are switched off during the edit and
' restored in Finally, but only those whose original value was read successfully. If a step after
' the insertion throws, RollbackInsertedRow removes the row and rebuilds the earlier grouping; on
' success an undo entry is registered.
Imports Microsoft.Office.Interop.Excel

Public NotInheritable Class CostLibraryQuotaWritebackService
    ''' <summary>
    ''' Passed as the feature name when the structural undo entry is registered.
    ''' </summary>
    Private Const FeatureName As String = "知识库-定额模式写回"
    ''' <summary>
    ''' Excel row outlines go at most eight levels deep, so a parent already at level 8 cannot get a
    ''' deeper child group. The same value bounds the ungroup passes in ClearChildGrouping.
    ''' </summary>
    Private Const MaximumOutlineLevel As Integer = 8

    ''' <summary>
    ''' The class holds only shared members, and the private constructor keeps it from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every rejected precondition returns a Fail result carrying a message and a caption instead
    ''' of throwing. Both column indices are 1-based worksheet columns.
    ''' </summary>
    Public Shared Function Execute(app As Application, selection As Range,
                                   values As IEnumerable(Of CostLibraryQuotaWritebackValue),
                                   quantityColumnIndex As Integer,
                                   materialLossColumnIndex As Integer) As CostLibraryQuotaWritebackResult
        If app Is Nothing Then Return CostLibraryQuotaWritebackResult.Fail("未能获取 Excel 应用程序。", "错误")
        If selection Is Nothing Then Return CostLibraryQuotaWritebackResult.Fail("请先在 Excel 中选中父项行或该父项下的任一子项行。", "定额模式")

        ' A null sequence counts as empty. Null entries and entries with a column index of zero or
        ' less are dropped, and the first remaining entry's column is the one selected at the end.
        Dim writableValues = If(values, Enumerable.Empty(Of CostLibraryQuotaWritebackValue)()) _
            .Where(Function(value) value IsNot Nothing AndAlso value.ColumnIndex > 0) _
            .ToList()
        If writableValues.Count = 0 Then Return CostLibraryQuotaWritebackResult.Fail("请先在知识库设置中至少配置一个有效的字段映射。", "定额模式")

        Dim areaCount = 1
        ' If Areas cannot be read, areaCount stays at 1 and the check passes. An unreadable row
        ' count below stays at 0 and fails instead.
        Try : areaCount = selection.Areas.Count : Catch : End Try
        If areaCount <> 1 Then Return CostLibraryQuotaWritebackResult.Fail("定额模式不支持多区域选择，请只选中父项或子项所在的一行。", "定额模式")

        Dim rowCount = 0L
        Try : rowCount = selection.Rows.Count : Catch : End Try
        If rowCount <> 1L Then Return CostLibraryQuotaWritebackResult.Fail("定额模式一次只能根据一行定位父项，请只选中父项或子项所在的一行。", "定额模式")

        Dim worksheet As Worksheet = Nothing
        Try : worksheet = selection.Worksheet : Catch : End Try
        If worksheet Is Nothing Then Return CostLibraryQuotaWritebackResult.Fail("当前选区不属于 Excel 工作表。", "定额模式")

        Dim maximumColumn = 0
        ' When the sheet width cannot be read, the standard Excel grid width of 16384 columns is
        ' assumed.
        Try : maximumColumn = worksheet.Columns.Count : Catch : maximumColumn = 16384 : End Try
        If quantityColumnIndex <= 0 OrElse quantityColumnIndex > maximumColumn Then
            Return CostLibraryQuotaWritebackResult.Fail("请先在知识库设置中指定有效的工程量列。", "定额模式")
        End If
        If materialLossColumnIndex <= 0 OrElse materialLossColumnIndex > maximumColumn Then
            Return CostLibraryQuotaWritebackResult.Fail("请先在知识库设置中指定有效的材料损耗列。", "定额模式")
        End If
        ' Both columns receive a parent-reference formula, so sharing one column would leave only
        ' the material-loss formula.
        If materialLossColumnIndex = quantityColumnIndex Then
            Return CostLibraryQuotaWritebackResult.Fail("工程量列和材料损耗列不能是同一列。", "定额模式")
        End If

        Dim worksheetProtected = False
        Try : worksheetProtected = worksheet.ProtectContents : Catch : End Try
        ' Row insertion is refused on a sheet whose contents are protected, so this is checked
        ' before anything is changed.
        If worksheetProtected Then Return CostLibraryQuotaWritebackResult.Fail("当前工作表已保护，无法插入定额子项。请先取消工作表保护。", "定额模式")

        Dim selectedRow = 0
        Dim maximumRow = 0
        Try : selectedRow = selection.Row : Catch : End Try
        Try : maximumRow = worksheet.Rows.Count : Catch : maximumRow = 1048576 : End Try
        If selectedRow <= 0 OrElse maximumRow <= 0 Then Return CostLibraryQuotaWritebackResult.Fail("无法确定当前选中的 Excel 行。", "定额模式")

        ' The parent keeps its original level throughout, and the verification after grouping
        ' compares against this value.
        Dim parentRow = ResolveParentRow(worksheet, selectedRow, maximumRow)
        Dim parentOutlineLevel = GetRowOutlineLevel(worksheet, parentRow)
        If parentOutlineLevel >= MaximumOutlineLevel Then
            Return CostLibraryQuotaWritebackResult.Fail("当前父项已达到 Excel 支持的最大分组层级，无法再建立定额子项组。", "定额模式")
        End If

        Dim previousLastChildRow = FindLastChildRow(worksheet, parentRow, parentOutlineLevel, maximumRow)
        ' With no existing children, FindLastChildRow returns the parent row, so the new row goes
        ' directly under it.
        Dim insertRow = previousLastChildRow + 1
        ' This fails when the child block already reaches the last sheet row, because
        ' FindLastChildRow then returns maximumRow.
        If insertRow <= parentRow OrElse insertRow > maximumRow Then
            Return CostLibraryQuotaWritebackResult.Fail("父项下方已没有可插入的工作表行。", "定额模式")
        End If
        ' Inserting shifts every row below down by one, so content in the sheet's final row would
        ' be pushed off the grid.
        If WorksheetLastRowContainsData(worksheet, maximumRow) Then
            Return CostLibraryQuotaWritebackResult.Fail("工作表最后一行已有数据，继续插入会导致数据超出工作表范围。", "定额模式")
        End If

        Dim screenUpdating = True
        Dim enableEvents = True
        Dim calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Dim screenUpdatingAlreadyCaptured = False
        Dim enableEventsAlreadyCaptured = False
        Dim calculationAlreadyCaptured = False
        ' Set only after InsertWorksheetRow succeeds, so a failure before that point never deletes
        ' an unrelated row in rollback.
        Dim rowInserted = False

        Try
            Try
                screenUpdating = app.ScreenUpdating
                screenUpdatingAlreadyCaptured = True
            Catch
            End Try
            Try
                enableEvents = app.EnableEvents
                enableEventsAlreadyCaptured = True
            Catch
            End Try
            Try
                calculation = app.Calculation
                calculationAlreadyCaptured = True
            Catch
            End Try
            Try : app.ScreenUpdating = False : Catch : End Try
            Try : app.EnableEvents = False : Catch : End Try
            ' Manual calculation and disabled events stop every cell write below from triggering
            ' recalculation or workbook event handlers.
            Try : app.Calculation = XlCalculation.xlCalculationManual : Catch : End Try

            InsertWorksheetRow(worksheet, insertRow)
            rowInserted = True

            For Each value As CostLibraryQuotaWritebackValue In writableValues
                ' Entries are written in order, so a later entry with the same column overwrites
                ' an earlier one. A mapped value in the quantity or material-loss column is
                ' replaced by the formulas that follow.
                Dim cell = TryCast(worksheet.Cells(insertRow, value.ColumnIndex), Range)
                If cell Is Nothing Then Throw New InvalidOperationException($"无法定位映射列 {value.ColumnIndex}。")
                cell.Value2 = value.Value
            Next

            ApplyParentQuantityFormula(worksheet, parentRow, insertRow, quantityColumnIndex)
            ApplyParentReferenceFormula(worksheet, parentRow, insertRow, materialLossColumnIndex, "材料损耗")
            ApplyQuotaRowBackground(worksheet, insertRow, writableValues, quantityColumnIndex, materialLossColumnIndex)
            ' The group spans from the row under the parent to the new row, so existing children
            ' and the new row are grouped together.
            ApplySingleLevelGrouping(worksheet, parentRow, insertRow)

            Dim updatedParentLevel = GetRowOutlineLevel(worksheet, parentRow)
            Dim insertedRowLevel = GetRowOutlineLevel(worksheet, insertRow)
            Dim maximumChildLevel = GetMaximumOutlineLevel(worksheet, parentRow + 1, insertRow)
            ' The result must be exactly one level below an unchanged parent. For example, with
            ' the parent at level 1, the new row must be at level 2 and no child may be deeper
            ' than 2.
            If updatedParentLevel <> parentOutlineLevel OrElse insertedRowLevel <> parentOutlineLevel + 1 OrElse maximumChildLevel <> parentOutlineLevel + 1 Then
                Throw New InvalidOperationException("Excel 未能建立单层定额子项组。")
            End If

            Try
                worksheet.Cells(insertRow, writableValues(0).ColumnIndex).Select()
            Catch
            End Try
            Try
                ' A failure to register undo does not undo the insertion or fail the operation.
                AddInUndoSupport.RegisterQuotaStructuralUndo(FeatureName, worksheet, parentRow, insertRow, previousLastChildRow)
            Catch
            End Try
            rowInserted = False
            Return CostLibraryQuotaWritebackResult.Success(parentRow, insertRow, previousLastChildRow)
        Catch ex As Exception
            ' Only reached once the row exists; the returned message includes the exception text.
            If rowInserted Then RollbackInsertedRow(worksheet, parentRow, insertRow, previousLastChildRow)
            Return CostLibraryQuotaWritebackResult.Fail("新增定额子项失败：" & ex.Message, "错误")
        Finally
            Try
                ' Settings are restored in the reverse of the order in which they were switched
                ' off.
                If calculationAlreadyCaptured Then app.Calculation = calculation
            Catch
            End Try
            Try
                If enableEventsAlreadyCaptured Then app.EnableEvents = enableEvents
            Catch
            End Try
            Try
                If screenUpdatingAlreadyCaptured Then app.ScreenUpdating = screenUpdating
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The selected row is the parent if the next row is deeper, or if it sits at level 1.
    ''' Otherwise the method walks up to the nearest shallower row. Example: row 10 at level 1 and
    ''' rows 11 to 13 at level 2; selecting 12 skips 11 and returns 10.
    ''' </summary>
    Private Shared Function ResolveParentRow(worksheet As Worksheet, selectedRow As Integer, maximumRow As Integer) As Integer
        Dim selectedLevel = GetRowOutlineLevel(worksheet, selectedRow)
        If selectedRow < maximumRow AndAlso GetRowOutlineLevel(worksheet, selectedRow + 1) > selectedLevel Then Return selectedRow
        If selectedLevel <= 1 Then Return selectedRow

        Dim candidateRow = selectedRow - 1
        While candidateRow > 0 AndAlso GetRowOutlineLevel(worksheet, candidateRow) >= selectedLevel
            candidateRow -= 1
        End While
        If candidateRow > 0 AndAlso GetRowOutlineLevel(worksheet, candidateRow) < selectedLevel Then Return candidateRow
        ' Reached when no shallower row exists above, so the selected row is used as the parent.
        Return selectedRow
    End Function

    Private Shared Function FindLastChildRow(worksheet As Worksheet, parentRow As Integer,
                                             parentOutlineLevel As Integer,
                                             maximumRow As Integer) As Integer
        ' A row directly below that is not deeper than the parent means there are no children, and
        ' the parent row itself is returned.
        Dim firstChildRow = parentRow + 1
        If firstChildRow > maximumRow OrElse GetRowOutlineLevel(worksheet, firstChildRow) <= parentOutlineLevel Then
            Return parentRow
        End If

        Dim lastChildRow = firstChildRow
        Dim firstNonChildRow = maximumRow + 1
        Dim [step] As Long = 1
        ' The children form one unbroken block of rows deeper than the parent. Rows are probed one
        ' by one from firstChildRow+1, and the first row that is not deeper ends the block, even
        ' when deeper rows of a sibling follow it. Example: with the first child at row 11 and a
        ' sibling at row 14, rows 12, 13 and 14 are probed and row 13 is the last child.
        While firstChildRow + [step] <= maximumRow
            Dim candidateRow = CInt(firstChildRow + [step])
            If GetRowOutlineLevel(worksheet, candidateRow) > parentOutlineLevel Then
                lastChildRow = candidateRow
                [step] += 1
            Else
                firstNonChildRow = candidateRow
                Exit While
            End If
        End While
        ' If the scan ran to the end of the sheet and the last row is still a child, maximumRow is
        ' returned, which makes Execute reject the insertion.
        If firstNonChildRow = maximumRow + 1 AndAlso GetRowOutlineLevel(worksheet, maximumRow) > parentOutlineLevel Then
            Return maximumRow
        End If

        Dim searchStart = lastChildRow + 1
        Dim searchEnd = Math.Min(maximumRow, firstNonChildRow - 1)
        While searchStart <= searchEnd
            Dim middleRow = searchStart + (searchEnd - searchStart) \ 2
            If GetRowOutlineLevel(worksheet, middleRow) > parentOutlineLevel Then
                lastChildRow = middleRow
                searchStart = middleRow + 1
            Else
                searchEnd = middleRow - 1
            End If
        End While
        Return lastChildRow
    End Function

    Private Shared Sub InsertWorksheetRow(worksheet As Worksheet, rowIndex As Integer)
        ' The row is addressed as "n:n", and inserting there pushes the existing row n down.
        Dim rowRange = TryCast(worksheet.Rows(rowIndex.ToString() & ":" & rowIndex.ToString(), Type.Missing), Range)
        If rowRange Is Nothing Then Throw New InvalidOperationException($"无法定位第 {rowIndex} 行的插入位置。")
        Try
            ' Formatting is copied from the row above, which is the last child or the parent. If
            ' that call throws, the insert is retried without a format origin.
            rowRange.Insert(XlInsertShiftDirection.xlShiftDown, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
        Catch
            rowRange.Insert(XlInsertShiftDirection.xlShiftDown, Type.Missing)
        End Try
    End Sub

    Private Shared Sub ApplyParentQuantityFormula(worksheet As Worksheet, parentRow As Integer,
                                                  childRow As Integer, quantityColumnIndex As Integer)
        ApplyParentReferenceFormula(worksheet, parentRow, childRow, quantityColumnIndex, "工程量")
    End Sub

    Private Shared Sub ApplyParentReferenceFormula(worksheet As Worksheet, parentRow As Integer,
                                                   childRow As Integer, columnIndex As Integer,
                                                   fieldLabel As String)
        Dim parentCell = TryCast(worksheet.Cells(parentRow, columnIndex), Range)
        Dim childCell = TryCast(worksheet.Cells(childRow, columnIndex), Range)
        If parentCell Is Nothing OrElse childCell Is Nothing Then
            Throw New InvalidOperationException($"无法定位父项或子项的{fieldLabel}单元格。")
        End If
        ' The address is absolute A1 without a sheet name; for parent row 10 in column 5 the child
        ' gets =$E$10.
        Dim parentAddress = parentCell.Address(True, True, XlReferenceStyle.xlA1, False)
        If String.IsNullOrWhiteSpace(parentAddress) Then
            Throw New InvalidOperationException($"无法生成父项{fieldLabel}引用公式。")
        End If
        childCell.Formula = "=" & parentAddress
    End Sub

    Private Shared Sub ApplyQuotaRowBackground(worksheet As Worksheet, rowIndex As Integer,
                                               values As IEnumerable(Of CostLibraryQuotaWritebackValue),
                                               quantityColumnIndex As Integer,
                                               materialLossColumnIndex As Integer)
        ' The fill width is the widest of the quantity column, the material-loss column, any
        ' mapped column and the used range's last column, clamped to 1 through 26. Example:
        ' columns 5 and 7, a mapped column 30 and a used range ending at 12 give 30, which is
        ' clamped to 26 (A to Z).
        Dim colorColumnCount = Math.Max(quantityColumnIndex, materialLossColumnIndex)
        If values IsNot Nothing Then
            For Each value In values
                If value IsNot Nothing Then colorColumnCount = Math.Max(colorColumnCount, value.ColumnIndex)
            Next
        End If
        Try
            Dim usedRange = worksheet.UsedRange
            If usedRange IsNot Nothing Then
                Dim usedLastColumn = usedRange.Column + usedRange.Columns.Count - 1
                colorColumnCount = Math.Max(colorColumnCount, Math.Min(26, usedLastColumn))
            End If
        Catch
        End Try
        colorColumnCount = Math.Max(1, Math.Min(26, colorColumnCount))

        Dim firstCell = TryCast(worksheet.Cells(rowIndex, 1), Range)
        Dim lastCell = TryCast(worksheet.Cells(rowIndex, colorColumnCount), Range)
        If firstCell Is Nothing OrElse lastCell Is Nothing Then
            Throw New InvalidOperationException("无法定位定额子项行的着色范围。")
        End If
        Dim fillRange = worksheet.Range(firstCell, lastCell)
        If fillRange Is Nothing Then Throw New InvalidOperationException("无法创建定额子项行的着色范围。")
        fillRange.Interior.Pattern = XlPattern.xlPatternSolid
        ' The light blue colour is converted to an OLE colour because Interior.Color takes that
        ' form rather than a .NET Color.
        fillRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(221, 235, 247))
    End Sub

    Private Shared Sub ApplySingleLevelGrouping(worksheet As Worksheet, parentRow As Integer, lastChildRow As Integer)
        If lastChildRow <= parentRow Then Return

        Try
            ' With the summary row above, the parent row directly over the group acts as the
            ' group's summary row.
            worksheet.Outline.SummaryRow = XlSummaryRow.xlSummaryAbove
        Catch ex As Exception
            Throw New InvalidOperationException("无法将分组汇总行设置在子项上方。", ex)
        End Try
        ' Existing nesting is flattened first so that the single Group call leaves every child
        ' exactly one level below the parent.
        ClearChildGrouping(worksheet, parentRow, parentRow + 1, lastChildRow)

        Dim rowRange = TryCast(worksheet.Rows((parentRow + 1).ToString() & ":" & lastChildRow.ToString(), Type.Missing), Range)
        If rowRange Is Nothing Then Throw New InvalidOperationException("无法定位定额子项范围。")
        rowRange.Group(Type.Missing, Type.Missing, Type.Missing, Type.Missing)
    End Sub

    Private Shared Sub ClearChildGrouping(worksheet As Worksheet, parentRow As Integer,
                                          firstChildRow As Integer, lastChildRow As Integer)
        ' Each Ungroup pass lowers the rows by one level until none is deeper than the parent.
        ' Example: a parent at level 1 with children at level 3 takes two passes to bring the
        ' children back to level 1.
        Dim parentOutlineLevel = GetRowOutlineLevel(worksheet, parentRow)
        For iteration = 1 To MaximumOutlineLevel
            If GetMaximumOutlineLevel(worksheet, firstChildRow, lastChildRow) <= parentOutlineLevel Then Return
            Dim rowRange = TryCast(worksheet.Rows(firstChildRow.ToString() & ":" & lastChildRow.ToString(), Type.Missing), Range)
            If rowRange Is Nothing Then Throw New InvalidOperationException("无法定位现有定额子项范围。")
            rowRange.Ungroup()
        Next
        ' Still deeper after MaximumOutlineLevel passes means the grouping could not be flattened,
        ' which is reported as an error.
        If GetMaximumOutlineLevel(worksheet, firstChildRow, lastChildRow) > parentOutlineLevel Then
            Throw New InvalidOperationException("现有子项包含无法清除的嵌套分组。")
        End If
    End Sub

    Private Shared Sub RollbackInsertedRow(worksheet As Worksheet, parentRow As Integer,
                                           insertedRow As Integer, previousLastChildRow As Integer)
        ' Every rollback step swallows its own failure, so a later step still runs when an earlier
        ' one fails.
        Try : ClearChildGrouping(worksheet, parentRow, parentRow + 1, Math.Max(insertedRow, previousLastChildRow)) : Catch : End Try
        Try
            Dim rowRange = TryCast(worksheet.Rows(insertedRow.ToString() & ":" & insertedRow.ToString(), Type.Missing), Range)
            If rowRange IsNot Nothing Then rowRange.Delete(XlDeleteShiftDirection.xlShiftUp)
        Catch
        End Try
        ' The earlier child block is regrouped only if it existed before the insertion.
        If previousLastChildRow > parentRow Then
            Try : ApplySingleLevelGrouping(worksheet, parentRow, previousLastChildRow) : Catch : End Try
        End If
    End Sub

    Private Shared Function GetMaximumOutlineLevel(worksheet As Worksheet, firstRow As Integer, lastRow As Integer) As Integer
        ' The level starts at 1, so an empty range with firstRow greater than lastRow reports
        ' level 1.
        Dim maximumLevel = 1
        For rowIndex = firstRow To lastRow
            maximumLevel = Math.Max(maximumLevel, GetRowOutlineLevel(worksheet, rowIndex))
        Next
        Return maximumLevel
    End Function

    Private Shared Function GetRowOutlineLevel(worksheet As Worksheet, rowIndex As Integer) As Integer
        ' A missing sheet, a non-positive row or an unreadable level all count as level 1, the
        ' ungrouped base level, and every outline walk in the class relies on this.
        If worksheet Is Nothing OrElse rowIndex <= 0 Then Return 1
        Try
            Dim rowRange = TryCast(worksheet.Rows(rowIndex, Type.Missing), Range)
            If rowRange IsNot Nothing Then Return Math.Max(1, CInt(rowRange.OutlineLevel))
        Catch
        End Try
        Return 1
    End Function

    Private Shared Function WorksheetLastRowContainsData(worksheet As Worksheet, maximumRow As Integer) As Boolean
        Try
            ' Searching for "*" backwards by rows returns the last non-empty cell, including cells
            ' with formulas. On an empty sheet Find returns Nothing, and the method returns False.
            Dim lastCell = worksheet.Cells.Find(
                What:="*",
                After:=Type.Missing,
                LookIn:=XlFindLookIn.xlFormulas,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByRows,
                SearchDirection:=XlSearchDirection.xlPrevious,
                MatchCase:=False,
                MatchByte:=Type.Missing,
                SearchFormat:=Type.Missing)
            Return lastCell IsNot Nothing AndAlso lastCell.Row >= maximumRow
        Catch
            ' A failed search counts as no data in the last row, so the insertion is allowed to
            ' proceed.
            Return False
        End Try
    End Function
End Class
