Imports Microsoft.Office.Interop
Imports System.Globalization

Namespace 零星工具箱.公式嵌套

    ''' <summary>
    ''' 公式嵌套用例层：负责模板解析、选区读取和执行编排。
    ''' </summary>
    Public NotInheritable Class FormulaNestingUseCase

        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is only ever used
        ''' through its static functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads Application.Selection and passes it to the Range overload. When the selection is
        ''' not a Range (for example a chart or shape is selected) or cannot be read, that overload
        ''' receives Nothing and returns an empty info object.
        ''' </summary>
        Public Shared Function ReadSelection(app As Excel.Application) As FormulaNestingSelectionInfo
            Dim selection As Object = Nothing
            Try
                If app IsNot Nothing Then
                    selection = app.Selection
                End If
            Catch
                selection = Nothing
            End Try

            Return ReadSelection(TryCast(selection, Excel.Range))
        End Function

        ''' <summary>
        ''' Fills a FormulaNestingSelectionInfo one property at a time. Each COM read sits in its
        ''' own Try, so a failure blanks only that field and never stops the rest. The workbook
        ''' names, sheet name and address recorded here are what TryResolveTargetRange later uses to
        ''' locate the range again.
        ''' </summary>
        Public Shared Function ReadSelection(target As Excel.Range) As FormulaNestingSelectionInfo
            Dim info As New FormulaNestingSelectionInfo()
            If target Is Nothing Then
                Return info
            End If

            Try
                info.SelectionAddress = target.Address(False, False)
            Catch
                info.SelectionAddress = ""
            End Try

            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = target.Worksheet
            Catch
                ws = Nothing
            End Try

            If ws IsNot Nothing Then
                Try
                    info.WorksheetName = If(ws.Name, "")
                Catch
                    info.WorksheetName = ""
                End Try

                Dim wb As Excel.Workbook = Nothing
                Try
                    ' A worksheet's Parent is its workbook. If it is anything else, TryCast leaves
                    ' wb as Nothing and both workbook name fields stay unset.
                    wb = TryCast(ws.Parent, Excel.Workbook)
                Catch
                    wb = Nothing
                End Try

                If wb IsNot Nothing Then
                    Try
                        info.WorkbookName = If(wb.Name, "")
                    Catch
                        info.WorkbookName = ""
                    End Try

                    Try
                        info.WorkbookFullName = If(wb.FullName, "")
                    Catch
                        info.WorkbookFullName = ""
                    End Try
                End If
            End If

            ' HasSelection depends only on the address, so a range whose sheet or workbook name
            ' could not be read still counts as a selection.
            info.HasSelection = Not String.IsNullOrWhiteSpace(info.SelectionAddress)
            ' For example, sheet "Sheet1" and address "A1:B3" give "Sheet1!A1:B3". When either
            ' part is blank, the other is returned alone.
            info.SelectionDisplayText = BuildSelectionDisplayText(info.WorksheetName, info.SelectionAddress)

            Try
                ' Any failure while reading the count or address here resets all three single-cell
                ' fields in the Catch.
                If target.Cells.Count = 1 Then
                    info.IsSingleCell = True
                    info.SingleCellAddress = target.Address(False, False)
                    info.SingleCellReferenceText = BuildSingleCellReferenceText(info.WorksheetName, info.SingleCellAddress)
                End If
            Catch
                info.IsSingleCell = False
                info.SingleCellAddress = ""
                info.SingleCellReferenceText = ""
            End Try

            Return info
        End Function

        ''' <summary>
        ''' Runs the whole operation in a fixed order: validate and normalize the template, resolve
        ''' the visible target cells, convert the template to R1C1, then change application settings
        ''' and process each visible area. Every validation happens before any application setting
        ''' is touched, so early failures leave Excel's state unchanged.
        ''' </summary>
        Public Shared Function Execute(app As Excel.Application, options As FormulaNestingOptions) As FormulaNestingExecutionResult
            Try
                If app Is Nothing Then
                    Return FormulaNestingExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", FormulaNestingMessageKind.Error)
                End If

                ' A Nothing options object falls back to default options, and everything below
                ' reads only from the clone.
                Dim safeOptions = If(options, New FormulaNestingOptions()).Clone()
                Dim templateText = If(safeOptions.TemplateText, "").Trim()
                Dim normalizedTemplate As String = ""
                Dim templateError As String = ""
                ' Template problems are reported as Information rather than Error, using the
                ' message text supplied by TryNormalizeTemplate.
                If Not FormulaNestingExpression.TryNormalizeTemplate(templateText, normalizedTemplate, templateError) Then
                    Return FormulaNestingExecutionResult.Fail(templateError, "公式嵌套", FormulaNestingMessageKind.Information)
                End If

                Dim visibleRange As Excel.Range = Nothing
                Dim targetError = TryResolveExecutionVisibleRange(app, safeOptions, visibleRange)
                If targetError IsNot Nothing Then
                    Return targetError
                End If

                ' The template is converted once per run, and the resulting R1C1 text is reused
                ' for every cell in every area.
                Dim templateR1C1 = ConvertTemplateToR1C1(app, normalizedTemplate)
                Dim operationText = If(safeOptions.Operation = FormulaNestingOperation.RemoveNesting, "减少嵌套", "增加嵌套")
                Dim statusBarBackup As Object = Nothing
                ' These are the fallback values if a setting cannot be read: screen updating and
                ' events on, calculation automatic. In that case they are what the Finally block
                ' restores.
                Dim screenUpdatingBackup As Boolean = True
                Dim enableEventsBackup As Boolean = True
                Dim calculationBackup As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic

                Try
                    Try
                        screenUpdatingBackup = app.ScreenUpdating
                    Catch
                    End Try
                    Try
                        enableEventsBackup = app.EnableEvents
                    Catch
                    End Try
                    Try
                        calculationBackup = app.Calculation
                    Catch
                    End Try
                    Try
                        statusBarBackup = app.StatusBar
                    Catch
                    End Try

                    ' Turning off screen updating, events and automatic calculation stops each
                    ' write from redrawing, firing event handlers or recalculating. Each change
                    ' has its own Try, so a setting Excel refuses does not stop the run.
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

                    Dim processed As Integer = 0
                    Dim skipped As Integer = 0
                    Dim visibleAreas As Excel.Areas = Nothing
                    Try
                        visibleAreas = visibleRange.Areas
                    Catch
                        visibleAreas = Nothing
                    End Try
                    ' This Return still passes through the Finally below, so the application
                    ' settings are restored on this early exit too.
                    If visibleAreas Is Nothing Then
                        Return FormulaNestingExecutionResult.Fail("无法获取可见区域。", "公式嵌套", FormulaNestingMessageKind.Warning)
                    End If

                    Dim visibleAreaCount As Integer = 0
                    Try
                        visibleAreaCount = visibleAreas.Count
                    Catch
                        visibleAreaCount = 0
                    End Try

                    ' Areas are handled one at a time because a visible-cells range is split into
                    ' rectangular blocks, and FormulaR1C1 arrays are read and written per block.
                    For areaIndex = 1 To visibleAreaCount
                        Try
                            ' Called once per area. Any exception is ignored so it cannot end the
                            ' loop.
                            AddInExecutionGuard.Pulse()
                        Catch
                        End Try

                        Dim area As Excel.Range = Nothing
                        Try
                            area = visibleAreas.Item(areaIndex)
                        Catch
                            area = Nothing
                        End Try
                        If area Is Nothing Then
                            Continue For
                        End If

                        ' A merged area is not written at all, and every one of its cells is
                        ' counted as skipped. An area that is only partly merged is not caught
                        ' here, because IsMergedRange reports False for it.
                        If IsMergedRange(area) Then
                            Try
                                skipped += area.Cells.Count
                            Catch
                            End Try
                            Continue For
                        End If

                        Try
                            ' Progress is shown as area index over area count, e.g. "增加嵌套处理中：3/7"
                            ' on the third of seven areas.
                            app.StatusBar = $"{operationText}处理中：{areaIndex}/{visibleAreaCount}"
                        Catch
                        End Try

                        ' processed and skipped are passed ByRef and accumulate across all areas.
                        ApplyAreaFormulaR1C1(area, templateR1C1, safeOptions.Operation, processed, skipped)
                    Next

                    Return FormulaNestingExecutionResult.Success(processed, skipped, $"{operationText}完成。成功：{processed}，跳过：{skipped}。", "公式嵌套")

                Finally
                    Try
                        app.ScreenUpdating = screenUpdatingBackup
                    Catch
                    End Try
                    Try
                        app.EnableEvents = enableEventsBackup
                    Catch
                    End Try
                    Try
                        app.Calculation = calculationBackup
                    Catch
                    End Try
                    Try
                        app.StatusBar = statusBarBackup
                    Catch
                    End Try
                End Try

            Catch ex As Exception
                ' Anything that escapes the inner blocks becomes an Error result carrying the
                ' exception message, instead of propagating to the caller.
                Return FormulaNestingExecutionResult.Fail("公式嵌套失败：" & ex.Message, "错误", FormulaNestingMessageKind.Error)
            End Try
        End Function


        ''' <summary>
        ''' Resolves the same visible range that Execute would process for the same options, without
        ''' changing any cell or application setting. On failure targetRange stays Nothing and the
        ''' same failure result Execute would give is returned.
        ''' </summary>
        Friend Shared Function TryCollectUndoTargetRange(app As Excel.Application, options As FormulaNestingOptions, ByRef targetRange As Excel.Range) As FormulaNestingExecutionResult
            targetRange = Nothing
            Dim visibleRange As Excel.Range = Nothing
            Dim targetError = TryResolveExecutionVisibleRange(app, If(options, New FormulaNestingOptions()).Clone(), visibleRange)
            If targetError IsNot Nothing Then
                Return targetError
            End If

            targetRange = visibleRange
            Return Nothing
        End Function

        ''' <summary>
        ''' Rebuilds the target range from the names and address stored in the options, not from the
        ''' live selection. Both the sheet name and the address are required. The workbook is
        ''' matched by full name first and then by name, and the address is applied to the matched
        ''' sheet. Returns Nothing on success, otherwise a failure result with a user message.
        ''' </summary>
        Private Shared Function TryResolveTargetRange(app As Excel.Application, options As FormulaNestingOptions, ByRef targetRange As Excel.Range) As FormulaNestingExecutionResult
            targetRange = Nothing
            Dim safeOptions = If(options, New FormulaNestingOptions())
            Dim targetSelectionAddress = If(safeOptions.TargetSelectionAddress, "").Trim()
            Dim targetWorksheetName = If(safeOptions.TargetWorksheetName, "").Trim()

            If String.IsNullOrWhiteSpace(targetSelectionAddress) OrElse String.IsNullOrWhiteSpace(targetWorksheetName) Then
                Return FormulaNestingExecutionResult.Fail("请先框选需要处理的目标区域。", "公式嵌套", FormulaNestingMessageKind.Information)
            End If

            Dim targetWorkbook = ResolveTargetWorkbook(app, safeOptions)
            If targetWorkbook Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("未找到目标工作簿，请重新框选目标区域。", "公式嵌套", FormulaNestingMessageKind.Warning)
            End If

            Dim targetWorksheet = ResolveTargetWorksheet(targetWorkbook, targetWorksheetName)
            If targetWorksheet Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("未找到目标工作表，请重新框选目标区域。", "公式嵌套", FormulaNestingMessageKind.Warning)
            End If

            Try
                ' Range throws for an address that does not parse. The Catch turns that into
                ' Nothing, which is reported as an unlocatable selection.
                targetRange = targetWorksheet.Range(targetSelectionAddress)
            Catch
                targetRange = Nothing
            End Try

            If targetRange Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("无法定位目标选区，请重新框选目标区域。", "公式嵌套", FormulaNestingMessageKind.Warning)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Chains three steps: TryResolveTargetRange, clipping to the sheet's data bounds, and
        ''' visible-cell filtering. The first step that fails supplies the returned failure result,
        ''' and visibleRange is set only when all three succeed.
        ''' </summary>
        Private Shared Function TryResolveExecutionVisibleRange(app As Excel.Application, options As FormulaNestingOptions, ByRef visibleRange As Excel.Range) As FormulaNestingExecutionResult
            visibleRange = Nothing
            If app Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", FormulaNestingMessageKind.Error)
            End If

            Dim safeOptions = If(options, New FormulaNestingOptions()).Clone()
            Dim targetRange As Excel.Range = Nothing
            Dim targetError = TryResolveTargetRange(app, safeOptions, targetRange)
            If targetError IsNot Nothing Then
                Return targetError
            End If

            If targetRange Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("无法定位目标选区，请重新框选目标区域。", "公式嵌套", FormulaNestingMessageKind.Warning)
            End If

            Dim effectiveTargetRange = targetRange
            Dim rangeError = TryResolveEffectiveRange(app, targetRange, effectiveTargetRange)
            If rangeError IsNot Nothing Then
                Return rangeError
            End If

            Try
                ' CountLarge is used because a whole-column or whole-sheet selection can hold more
                ' cells than Integer can. A single cell is checked by hand because SpecialCells
                ' called on one cell searches the sheet's whole used range instead of that cell.
                If CLng(effectiveTargetRange.Cells.CountLarge) = 1 Then
                    If Not CBool(effectiveTargetRange.EntireRow.Hidden) AndAlso Not CBool(effectiveTargetRange.EntireColumn.Hidden) Then
                        visibleRange = effectiveTargetRange
                    End If
                Else
                    ' SpecialCells throws when there are no visible cells. The Catch turns that
                    ' into Nothing, which produces the "no visible cells" message.
                    visibleRange = effectiveTargetRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
                End If
            Catch
                visibleRange = Nothing
            End Try

            If visibleRange Is Nothing Then
                Return FormulaNestingExecutionResult.Fail("当前目标选区没有可见单元格。", "公式嵌套", FormulaNestingMessageKind.Information)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Tries the saved full name (path plus file name) first, then falls back to the plain
        ''' name; both are compared case-insensitively and the first matching open workbook wins.
        ''' options must not be Nothing, which holds because both callers pass a coalesced object.
        ''' </summary>
        Private Shared Function ResolveTargetWorkbook(app As Excel.Application, options As FormulaNestingOptions) As Excel.Workbook
            If app Is Nothing Then
                Return Nothing
            End If

            Dim workbooks As Excel.Workbooks = Nothing
            Try
                workbooks = app.Workbooks
            Catch
                workbooks = Nothing
            End Try

            If workbooks Is Nothing Then
                Return Nothing
            End If

            Dim fullName = If(options.TargetWorkbookFullName, "").Trim()
            Dim workbookName = If(options.TargetWorkbookName, "").Trim()

            ' Matching on full name first tells apart two open workbooks that share a file name
            ' but sit in different folders.
            If fullName.Length > 0 Then
                For Each item As Object In workbooks
                    Dim workbook = TryCast(item, Excel.Workbook)
                    If workbook Is Nothing Then
                        Continue For
                    End If

                    Dim currentFullName As String = ""
                    Try
                        currentFullName = If(workbook.FullName, "")
                    Catch
                        currentFullName = ""
                    End Try

                    If String.Equals(fullName, currentFullName, StringComparison.OrdinalIgnoreCase) Then
                        Return workbook
                    End If
                Next
            End If

            If workbookName.Length > 0 Then
                For Each item As Object In workbooks
                    Dim workbook = TryCast(item, Excel.Workbook)
                    If workbook Is Nothing Then
                        Continue For
                    End If

                    Dim currentName As String = ""
                    Try
                        currentName = If(workbook.Name, "")
                    Catch
                        currentName = ""
                    End Try

                    If String.Equals(workbookName, currentName, StringComparison.OrdinalIgnoreCase) Then
                        Return workbook
                    End If
                Next
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' A linear, case-insensitive search over the workbook's worksheets. Items that are not
        ''' Worksheet objects are skipped by the TryCast.
        ''' </summary>
        Private Shared Function ResolveTargetWorksheet(workbook As Excel.Workbook, worksheetName As String) As Excel.Worksheet
            If workbook Is Nothing OrElse String.IsNullOrWhiteSpace(worksheetName) Then
                Return Nothing
            End If

            For Each item As Object In workbook.Worksheets
                Dim worksheet = TryCast(item, Excel.Worksheet)
                If worksheet Is Nothing Then
                    Continue For
                End If

                Dim currentName As String = ""
                Try
                    currentName = If(worksheet.Name, "")
                Catch
                    currentName = ""
                End Try

                If String.Equals(worksheetName, currentName, StringComparison.OrdinalIgnoreCase) Then
                    Return worksheet
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Shrinks the source range to the part inside A1 through the last used row and column, so
        ''' whole-row or whole-column selections do not walk empty cells. Example: source A:C with
        ''' data ending at row 100 and column E becomes A1:C100. If Intersect returns Nothing or
        ''' throws, the source range is kept unchanged. An empty sheet is the only failure.
        ''' </summary>
        Private Shared Function TryResolveEffectiveRange(app As Excel.Application, sourceRange As Excel.Range, ByRef effectiveRange As Excel.Range) As FormulaNestingExecutionResult
            effectiveRange = sourceRange
            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = sourceRange.Worksheet
            Catch
                ws = Nothing
            End Try
            ' Without a worksheet no bounds can be found, so the source range is returned as it
            ' is, with no error.
            If ws Is Nothing Then
                Return Nothing
            End If

            Dim lastRow As Long = 0
            Dim lastCol As Long = 0
            If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then
                Return FormulaNestingExecutionResult.Fail("工作表中没有数据。", "公式嵌套", FormulaNestingMessageKind.Information)
            End If

            Try
                Dim sheetRange = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
                Dim intersected = app.Intersect(sourceRange, sheetRange)
                If intersected IsNot Nothing Then
                    effectiveRange = intersected
                End If
            Catch
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the last used row and column separately, using a backward Find for "*" after A1
        ''' that wraps round to the bottom-right. Searching by rows gives the last row with content,
        ''' and searching by columns gives the last column. Looking in formulas means a cell holding
        ''' a formula counts even if it shows nothing. Returns False for an empty sheet or when Find
        ''' throws.
        ''' </summary>
        Private Shared Function TryGetWorksheetBounds(ws As Excel.Worksheet, ByRef lastRow As Long, ByRef lastCol As Long) As Boolean
            lastRow = 0
            lastCol = 0
            If ws Is Nothing Then Return False

            Try
                Dim lastCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If lastCell IsNot Nothing Then lastRow = lastCell.Row

                Dim lastColCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If lastColCell IsNot Nothing Then lastCol = lastColCell.Column
            Catch
                lastRow = 0
                lastCol = 0
            End Try

            Return lastRow > 0 AndAlso lastCol > 0
        End Function

        ''' <summary>
        ''' Processes one rectangular area. It prefers one bulk read of FormulaR1C1 and Value2
        ''' followed by one bulk write, and falls back to cell-by-cell writes when needed. Counts
        ''' are added to the ByRef processed and skipped totals.
        ''' </summary>
        Private Shared Function ApplyAreaFormulaR1C1(area As Excel.Range, templateExpression As String, operation As FormulaNestingOperation, ByRef processed As Integer, ByRef skipped As Integer) As Boolean
            If area Is Nothing Then
                Return False
            End If

            Dim rawFormula As Object = Nothing
            Dim originalValue As Object = Nothing
            Try
                rawFormula = area.FormulaR1C1
            Catch
                rawFormula = Nothing
            End Try
            Try
                originalValue = area.Value2
            Catch
                originalValue = Nothing
            End Try

            ' For a one-cell area, FormulaR1C1 returns a single value instead of a 2-D array, so
            ' that case is built and written directly.
            Dim arr = TryCast(rawFormula, Object(,))
            If arr Is Nothing Then
                Dim singleFormula As String = ""
                If Not TryBuildNewFormula(templateExpression, rawFormula, originalValue, operation, singleFormula) Then
                    skipped += 1
                    Return False
                End If

                Try
                    area.FormulaR1C1 = singleFormula
                    processed += 1
                    Return True
                Catch
                    skipped += 1
                    Return False
                End Try
            End If

            Dim rowCount As Integer = 0
            Dim colCount As Integer = 0
            Try
                rowCount = arr.GetLength(0)
                colCount = arr.GetLength(1)
            Catch
                Return False
            End Try

            ' firstDim and firstLowerBound hold the lower bounds of the row and column dimensions.
            ' With both at 1, loop index (0, 0) reads arr(1, 1).
            Dim firstDim As Integer = 0
            Dim firstLowerBound As Integer = 0
            Try
                firstDim = arr.GetLowerBound(0)
                firstLowerBound = arr.GetLowerBound(1)
            Catch
                firstDim = 0
                firstLowerBound = 0
            End Try

            ' Value2 supplies each cell's constant value. When it is not a 2-D array, the formula
            ' text is used as the value as well.
            Dim originalArr = TryCast(originalValue, Object(,))
            Dim outputArr(rowCount - 1, colCount - 1) As Object
            Dim changedCount As Integer = 0
            Dim skippedCount As Integer = 0
            Dim hasTextConstant As Boolean = False

            For i = 0 To rowCount - 1
                ' Pulses on row indexes 0, 200, 400 and so on, so long areas keep making the call.
                If i Mod 200 = 0 Then
                    Try
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try
                End If

                For j = 0 To colCount - 1
                    Dim raw = arr(i + firstDim, j + firstLowerBound)
                    Dim value = raw
                    If originalArr IsNot Nothing Then
                        Try
                            value = originalArr(i + originalArr.GetLowerBound(0), j + originalArr.GetLowerBound(1))
                        Catch
                            value = raw
                        End Try
                    End If

                    Dim newFormula As String = ""
                    If TryBuildNewFormula(templateExpression, raw, value, operation, newFormula) Then
                        outputArr(i, j) = newFormula
                        changedCount += 1
                    Else
                        ' When no new formula is built, the cell is written back as it was. A
                        ' formula cell keeps its raw formula text, and a constant keeps its Value2
                        ' value.
                        Dim keep As Object = value
                        Dim strRaw = TryCast(raw, String)
                        If strRaw IsNot Nothing AndAlso strRaw.Trim.StartsWith("=", StringComparison.Ordinal) Then
                            keep = raw
                        ElseIf TypeOf value Is String Then
                            ' A text constant written back through FormulaR1C1 would be parsed
                            ' again by Excel. Its presence therefore forces the per-cell path
                            ' below, which leaves unchanged cells untouched.
                            hasTextConstant = True
                        End If
                        outputArr(i, j) = keep
                        skippedCount += 1
                    End If
                Next
            Next

            ' If no cell changed, nothing is written back and every cell in the area is counted as
            ' skipped.
            If changedCount = 0 Then
                skipped += skippedCount
                Return True
            End If

            ' The bulk write covers the whole area in one call. If it throws, control drops to the
            ' per-cell loop, which rebuilds each cell and does its own counting, so nothing from
            ' the failed attempt is counted.
            If Not hasTextConstant Then
                Try
                    area.FormulaR1C1 = outputArr
                    processed += changedCount
                    skipped += skippedCount
                    Return True
                Catch
                End Try
            End If

            Dim cellCount As Integer = 0
            Try
                cellCount = area.Cells.Count
            Catch
                cellCount = 0
            End Try

            ' area.Cells(r) indexes the area's cells from 1 to the cell count. Merged cells are
            ' skipped one by one here.
            For r = 1 To cellCount
                ' r Mod 200 = 1 pulses on cells 1, 201, 401 and so on.
                If r Mod 200 = 1 Then
                    Try
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try
                End If

                Dim cell As Excel.Range = Nothing
                Try
                    cell = TryCast(area.Cells(r), Excel.Range)
                Catch
                    cell = Nothing
                End Try

                If cell Is Nothing OrElse IsMergedRange(cell) Then
                    skipped += 1
                    Continue For
                End If

                Dim formula As String = ""
                If TryBuildNewFormula(templateExpression, cell.FormulaR1C1, cell.Value2, operation, formula) Then
                    Try
                        cell.FormulaR1C1 = formula
                        processed += 1
                    Catch
                        skipped += 1
                    End Try
                Else
                    skipped += 1
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' MergeCells is True, False, or Null when only some cells are merged. CBool fails on Null,
        ''' so a partly merged range falls into the Catch and reports False.
        ''' </summary>
        Private Shared Function IsMergedRange(target As Excel.Range) As Boolean
            If target Is Nothing Then
                Return False
            End If

            Try
                Return CBool(target.MergeCells)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' For RemoveNesting, the result comes entirely from
        ''' FormulaNestingExpression.TryRemoveNesting applied to the R1C1 formula text, and it can
        ''' fail. For adding nesting it always succeeds: the cell's content is turned into an
        ''' expression and passed with the template to BuildNestedFormula.
        ''' </summary>
        Private Shared Function TryBuildNewFormula(templateExpression As String,
                                                    originalFormulaR1C1 As Object,
                                                    originalCellValue As Object,
                                                    operation As FormulaNestingOperation,
                                                    ByRef newFormula As String) As Boolean
            newFormula = ""

            If operation = FormulaNestingOperation.RemoveNesting Then
                Dim originalR1C1 = TryCast(originalFormulaR1C1, String)
                Return FormulaNestingExpression.TryRemoveNesting(templateExpression, originalR1C1, newFormula)
            End If

            Dim currentValue As Object = originalCellValue
            Dim currentFormulaText = TryCast(originalFormulaR1C1, String)
            ' A formula cell contributes its formula text, so the existing calculation is what
            ' gets nested. A constant contributes its value. A Nothing value falls back to the
            ' formula text; for example, an empty cell whose FormulaR1C1 is "" ends up as "0".
            If currentFormulaText IsNot Nothing AndAlso currentFormulaText.Trim.StartsWith("=", StringComparison.Ordinal) Then
                currentValue = originalFormulaR1C1
            ElseIf currentValue Is Nothing Then
                currentValue = originalFormulaR1C1
            End If

            Dim expression = ToFormulaExpression(currentValue)
            newFormula = FormulaNestingExpression.BuildNestedFormula(templateExpression, expression)
            Return True
        End Function

        ''' <summary>
        ''' Turns a cell's content into an expression that can sit inside a formula. Examples:
        ''' "=R1C1+1" gives R1C1+1, blank text gives 0, text abc gives "abc" in quotes, True gives
        ''' TRUE, and 1.5 gives 1.5.
        ''' </summary>
        Private Shared Function ToFormulaExpression(originalFormulaR1C1 As Object) As String
            If originalFormulaR1C1 Is Nothing Then
                Return "0"
            End If

            Dim textValue = TryCast(originalFormulaR1C1, String)
            If textValue IsNot Nothing Then
                Dim trimmed = textValue.Trim()
                If String.IsNullOrWhiteSpace(trimmed) Then
                    Return "0"
                End If

                If trimmed.StartsWith("=") Then
                    Return trimmed.Substring(1)
                End If

                Return QuoteExcelStringLiteral(trimmed)
            End If

            If TypeOf originalFormulaR1C1 Is Boolean Then
                Return If(CBool(originalFormulaR1C1), "TRUE", "FALSE")
            End If

            If TypeOf originalFormulaR1C1 Is Date Then
                Dim d As Date = CDate(originalFormulaR1C1)
                ' A date becomes a DATE(year,month,day) call, and any time of day is dropped.
                Return $"DATE({d.Year},{d.Month},{d.Day})"
            End If

            Try
                If IsNumeric(originalFormulaR1C1) Then
                    ' Invariant culture keeps a dot as the decimal separator, so a comma-decimal
                    ' locale does not produce text such as 1,5.
                    Return CDbl(originalFormulaR1C1).ToString(CultureInfo.InvariantCulture)
                End If
            Catch
            End Try

            Return QuoteExcelStringLiteral(originalFormulaR1C1.ToString())
        End Function


        ''' <summary>
        ''' Converts the A1 template to absolute R1C1 through Excel itself while protecting the
        ''' placeholder. {F} or {f} is swapped for the bottom-right cell, converted along with the
        ''' rest, and its R1C1 form is then swapped back to {F}. All other references in the
        ''' template come out absolute. If ConvertFormula throws, the template is returned
        ''' unconverted, still holding its original placeholder.
        ''' </summary>
        Private Shared Function ConvertTemplateToR1C1(app As Excel.Application, template As String) As String
            ' 说明：{F} 先换成最右下角（绝对定位），避免相对 A1 在导入时被平移。
            Dim sourceTemplate = ReplaceFPlaceholder(If(template, ""), "XFD1048576")
            ' ConvertFormula needs a leading "=", which is stripped again after conversion.
            If Not sourceTemplate.StartsWith("=") Then sourceTemplate = "=" & sourceTemplate

            Try
                sourceTemplate = CStr(app.ConvertFormula(sourceTemplate, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceType.xlAbsolute))
            Catch
                Return template
            End Try

            If sourceTemplate.StartsWith("=") Then sourceTemplate = sourceTemplate.Substring(1)

            ' 把最右下角替换回占位符，后续逐格替换时直接使用 R1C1 文本。
            Return sourceTemplate.Replace("R1048576C16384", "{F}")
        End Function

        ''' <summary>
        ''' Both spellings of the placeholder, {F} and {f}, are replaced with the same text.
        ''' </summary>
        Private Shared Function ReplaceFPlaceholder(templateText As String, replacement As String) As String
            Dim sourceText = If(templateText, "")
            Dim replaceText = If(replacement, "")
            Return sourceText.Replace("{F}", replaceText).Replace("{f}", replaceText)
        End Function

        ''' <summary>
        ''' Builds an unquoted label. Unlike BuildSingleCellReferenceText, it never quotes the sheet
        ''' name.
        ''' </summary>
        Private Shared Function BuildSelectionDisplayText(worksheetName As String, selectionAddress As String) As String
            Dim sheetName = If(worksheetName, "").Trim()
            Dim address = If(selectionAddress, "").Trim()

            If sheetName.Length = 0 AndAlso address.Length = 0 Then
                Return ""
            End If

            If sheetName.Length = 0 Then
                Return address
            End If

            If address.Length = 0 Then
                Return sheetName
            End If

            Return sheetName & "!" & address
        End Function

        ''' <summary>
        ''' Gives a formula-ready reference; for example, sheet It's and cell C5 give 'It''s'!C5. A
        ''' blank address gives "", and a blank sheet name gives just the address.
        ''' </summary>
        Private Shared Function BuildSingleCellReferenceText(worksheetName As String, cellAddress As String) As String
            Dim address = If(cellAddress, "").Trim()
            If address.Length = 0 Then
                Return ""
            End If

            Dim sheetName = If(worksheetName, "").Trim()
            If sheetName.Length = 0 Then
                Return address
            End If

            Return QuoteWorksheetReference(sheetName) & "!" & address
        End Function

        ''' <summary>
        ''' Always wraps the name in apostrophes, even when it would not need them, and doubles any
        ''' apostrophe inside it.
        ''' </summary>
        Private Shared Function QuoteWorksheetReference(worksheetName As String) As String
            Dim name = If(worksheetName, "")
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        ''' <summary>
        ''' Doubles embedded double quotes and wraps the result in quotes, so say "hi" becomes "say
        ''' ""hi""" as an Excel string literal.
        ''' </summary>
        Private Shared Function QuoteExcelStringLiteral(input As String) As String
            Dim s = If(input, "")
            Dim quote As String = """"
            s = s.Replace(quote, quote & quote)
            Return quote & s & quote
        End Function


        ''' <summary>
        ''' Lazily yields the cells of a possibly multi-area range, area by area, leaving out merged
        ''' areas and merged cells. If Areas cannot be read or has no items, the range is treated as
        ''' a single area.
        ''' </summary>
        Private Shared Iterator Function EnumerateWritableCells(targetRange As Excel.Range) As IEnumerable(Of Excel.Range)
            If targetRange Is Nothing Then
                Exit Function
            End If

            Dim visibleAreas As Excel.Areas = Nothing
            Try
                visibleAreas = targetRange.Areas
            Catch
                visibleAreas = Nothing
            End Try

            If visibleAreas Is Nothing OrElse visibleAreas.Count = 0 Then
                For Each cell As Excel.Range In EnumerateWritableCellsInArea(targetRange)
                    Yield cell
                Next
                Exit Function
            End If

            For Each area As Excel.Range In visibleAreas
                For Each cell As Excel.Range In EnumerateWritableCellsInArea(area)
                    Yield cell
                Next
            Next
        End Function

        ''' <summary>
        ''' An area that reports itself as merged yields nothing. Otherwise each cell is checked
        ''' individually, so merged cells inside a partly merged area are filtered out one at a
        ''' time.
        ''' </summary>
        Private Shared Iterator Function EnumerateWritableCellsInArea(area As Excel.Range) As IEnumerable(Of Excel.Range)
            If area Is Nothing OrElse IsMergedRange(area) Then
                Exit Function
            End If

            For Each c As Excel.Range In area.Cells
                If c Is Nothing Then Continue For
                If IsMergedRange(c) Then Continue For
                Yield c
            Next
        End Function

    End Class

End Namespace
