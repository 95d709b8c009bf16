' Applies formatting and text cleanup to the cells selected in an Excel sheet. Execute reads the
' application's selection, clips it to the sheet's used block, and passes the result to
' ApplyToResolvedRange. That method sets font, size, number format and alignment, then rewrites
' each constant cell's text through symbol, whitespace and digit conversion.
' TryCollectUndoTargetCells resolves the same range and lists its cells. ApplyToRange works on a
' range the caller supplies and skips the clipping step. The resolve helpers return Nothing on
' success, or a ready-made failure result for the caller to return.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.统一格式

    Public NotInheritable Class UnifyFormatUseCase
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A selection that is not a range (for example a shape or chart) becomes Nothing through
        ''' TryCast, so the range overload returns an info with HasSelection left unset.
        ''' </summary>
        Public Shared Function ReadSelection(app As Excel.Application) As UnifyFormatSelectionInfo
            Dim selection As Object = Nothing
            Try
                If app IsNot Nothing Then
                    selection = DirectCast(app, Excel._Application).Selection
                End If
            Catch
                selection = Nothing
            End Try

            ' Reading Selection can throw, for example when no workbook is open, so the error is
            ' swallowed and treated as no selection.
            Return ReadSelection(TryCast(selection, Excel.Range))
        End Function

        ''' <summary>
        ''' HasSelection is set as soon as a range exists, even if reading its address later fails
        ''' and leaves the address empty.
        ''' </summary>
        Public Shared Function ReadSelection(target As Excel.Range) As UnifyFormatSelectionInfo
            Dim result = New UnifyFormatSelectionInfo()
            If target Is Nothing Then
                Return result
            End If

            result.HasSelection = True
            Try
                ' The address is relative A1 style without dollar signs, so a selection reads as
                ' "B2:D5" rather than "$B$2:$D$5".
                result.SelectionAddress = target.Address(False, False, Excel.XlReferenceStyle.xlA1, Type.Missing, Type.Missing)
            Catch
                result.SelectionAddress = ""
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Resolves the range exactly as Execute does, so the listed cells match the cells Execute
        ''' will process. On success it returns Nothing and fills targetCells. On failure it returns
        ''' the failure result and targetCells stays an empty list, never Nothing.
        ''' </summary>
        Friend Shared Function TryCollectUndoTargetCells(
            app As Excel.Application,
            options As UnifyFormatOptions,
            ByRef targetCells As List(Of Excel.Range)) As UnifyFormatExecutionResult
            targetCells = New List(Of Excel.Range)()

            Dim effectiveRange As Excel.Range = Nothing
            Dim resolveResult = TryResolveExecutionRange(app, If(options, New UnifyFormatOptions).Clone(), effectiveRange)
            If resolveResult IsNot Nothing Then
                Return resolveResult
            End If

            ' Enumerating Cells walks every cell of every area, including empty ones. A clipped
            ' whole-column selection can therefore still yield many cells.
            For Each cell As Excel.Range In effectiveRange.Cells
                If cell IsNot Nothing Then
                    targetCells.Add(cell)
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The count in the success message is the number of cells whose text was rewritten. Cells
        ''' that only received font, number-format or alignment changes are not counted. Any
        ''' exception that escapes the helpers becomes a failure result carrying the exception
        ''' message.
        ''' </summary>
        Public Shared Function Execute(app As Excel.Application, options As UnifyFormatOptions) As UnifyFormatExecutionResult
            Try
                If app Is Nothing Then
                    Return UnifyFormatExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", UnifyFormatMessageKind.Error)
                End If

                Dim effectiveRange As Excel.Range = Nothing
                Dim resolveResult = TryResolveExecutionRange(app, If(options, New UnifyFormatOptions).Clone(), effectiveRange)
                If resolveResult IsNot Nothing Then
                    Return resolveResult
                End If

                Dim count = ApplyToResolvedRange(effectiveRange, options)
                Return UnifyFormatExecutionResult.Success(count, $"统一格式完成，共处理 {count} 个单元格。", "统一格式")
            Catch ex As Exception
                Return UnifyFormatExecutionResult.Fail("统一格式失败：" & ex.Message, "错误", UnifyFormatMessageKind.Error)
            End Try
        End Function

        ''' <summary>
        ''' Turns the current selection into the range to process. A selection that is missing or
        ''' not a range is reported as an information message, not an error.
        ''' </summary>
        Private Shared Function TryResolveExecutionRange(
            app As Excel.Application,
            options As UnifyFormatOptions,
            ByRef effectiveRange As Excel.Range) As UnifyFormatExecutionResult
            effectiveRange = Nothing
            If app Is Nothing Then
                Return UnifyFormatExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", UnifyFormatMessageKind.Error)
            End If

            Dim selection As Object = Nothing
            Try
                selection = DirectCast(app, Excel._Application).Selection
            Catch
                selection = Nothing
            End Try

            Dim sourceRange As Excel.Range = TryCast(selection, Excel.Range)
            If sourceRange Is Nothing Then
                Return UnifyFormatExecutionResult.Fail("请先选择一个单元格区域。", "统一格式", UnifyFormatMessageKind.Information)
            End If

            effectiveRange = sourceRange
            Return TryResolveEffectiveRange(app, sourceRange, effectiveRange)
        End Function

        ''' <summary>
        ''' Applies the options directly to the given range without clipping it to the sheet's used
        ''' bounds. The success result has empty message and caption, so it is suited to callers
        ''' that show their own feedback.
        ''' </summary>
        Public Shared Function ApplyToRange(targetRange As Excel.Range, options As UnifyFormatOptions) As UnifyFormatExecutionResult
            Try
                If targetRange Is Nothing Then
                    Return UnifyFormatExecutionResult.Fail("未选择要处理的单元格区域。", "统一格式", UnifyFormatMessageKind.Information)
                End If

                Return UnifyFormatExecutionResult.Success(ApplyToResolvedRange(targetRange, options), "", "")
            Catch ex As Exception
                Return UnifyFormatExecutionResult.Fail("统一格式失败：" & ex.Message, "错误", UnifyFormatMessageKind.Error)
            End Try
        End Function

        ''' <summary>
        ''' Narrows the source range to its intersection with the block from A1 to the last used row
        ''' and column. For example, selecting column A on a sheet whose data ends at row 50 becomes
        ''' A1:A50. If the sheet cannot be read, the intersection is empty, or the intersection
        ''' fails, the original range is kept and the call still succeeds. Only a sheet with no data
        ''' at all yields a failure.
        ''' </summary>
        Private Shared Function TryResolveEffectiveRange(
            app As Excel.Application,
            sourceRange As Excel.Range,
            ByRef effectiveRange As Excel.Range) As UnifyFormatExecutionResult
            effectiveRange = sourceRange

            Dim sourceSheet As Excel.Worksheet = Nothing
            Try
                sourceSheet = sourceRange.Worksheet
            Catch
                sourceSheet = Nothing
            End Try

            If sourceSheet Is Nothing Then
                Return Nothing
            End If

            Dim lastRow As Long = 0
            Dim lastCol As Long = 0
            If Not TryGetWorksheetBounds(sourceSheet, lastRow, lastCol) Then
                Return UnifyFormatExecutionResult.Fail("工作表中没有数据。", "统一格式", UnifyFormatMessageKind.Information)
            End If

            Try
                Dim worksheetRange = sourceSheet.Range(sourceSheet.Cells(1, 1), sourceSheet.Cells(lastRow, lastCol))
                Dim intersectRange = DirectCast(app, Excel._Application).Intersect(sourceRange, worksheetRange)
                If intersectRange IsNot Nothing Then
                    effectiveRange = intersectRange
                End If
            Catch
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Each Find searches backwards for "*" starting from A1, wraps to the sheet's end, and so
        ''' returns the last non-empty cell in that search order. The row and column are found
        ''' independently. Data ending at A100 plus a value in E3 gives bounds (100, 5). Because the
        ''' search looks in formulas, cells holding only formatting are not found.
        ''' </summary>
        Private Shared Function TryGetWorksheetBounds(ws As Excel.Worksheet, ByRef lastRow As Long, ByRef lastCol As Long) As Boolean
            lastRow = 0
            lastCol = 0

            If ws Is Nothing Then
                Return False
            End If

            Try
                Dim maxRowCell = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If maxRowCell IsNot Nothing Then
                    lastRow = maxRowCell.Row
                End If

                Dim maxColCell = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If maxColCell IsNot Nothing Then
                    lastCol = maxColCell.Column
                End If
            Catch
                lastRow = 0
                lastCol = 0
            End Try

            ' Both bounds must be positive, so an empty sheet or a failed search yields False.
            Return lastRow > 0 AndAlso lastCol > 0
        End Function

        ''' <summary>
        ''' Returns the number of cells whose value was rewritten. Options are cloned here as well,
        ''' so later changes to the caller's object cannot affect a run in progress.
        ''' </summary>
        Private Shared Function ApplyToResolvedRange(targetRange As Excel.Range, options As UnifyFormatOptions) As Integer
            If targetRange Is Nothing Then
                Return 0
            End If

            Dim effectiveOptions = If(options, New UnifyFormatOptions).Clone()
            Dim appInstance As Excel.Application = Nothing
            Try
                appInstance = targetRange.Application
            Catch
                appInstance = Nothing
            End Try

            ' These defaults are what gets restored if a property cannot be read, so a failed read
            ' leaves screen updating and events on and calculation automatic afterwards.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
            If appInstance IsNot Nothing Then
                Try
                    oldScreenUpdating = DirectCast(appInstance, Excel._Application).ScreenUpdating
                Catch
                End Try
                Try
                    oldEnableEvents = DirectCast(appInstance, Excel._Application).EnableEvents
                Catch
                End Try
                Try
                    oldCalculation = DirectCast(appInstance, Excel._Application).Calculation
                Catch
                End Try
            End If

            ' Each setting is switched in its own Try so one refusal does not stop the others. The
            ' Finally block restores all three even if processing throws.
            Dim modifiedCount As Integer = 0
            Try
                If appInstance IsNot Nothing Then
                    Try
                        DirectCast(appInstance, Excel._Application).ScreenUpdating = False
                    Catch
                    End Try
                    Try
                        DirectCast(appInstance, Excel._Application).EnableEvents = False
                    Catch
                    End Try
                    Try
                        DirectCast(appInstance, Excel._Application).Calculation = Excel.XlCalculation.xlCalculationManual
                    Catch
                    End Try
                End If

                Dim firstRow = targetRange.Row
                Dim firstCol = targetRange.Column
                Dim lastRow = firstRow + targetRange.Rows.Count - 1
                Dim lastCol = firstCol + targetRange.Columns.Count - 1
                Dim ws As Excel.Worksheet = Nothing
                Try
                    ws = targetRange.Worksheet
                Catch
                    ws = Nothing
                End Try

                If effectiveOptions.UnifyFont Then
                    Try
                        targetRange.Font.Name = effectiveOptions.FontName
                    Catch
                    End Try
                End If

                If effectiveOptions.UnifyFontSize Then
                    Try
                        targetRange.Font.Size = effectiveOptions.FontSize
                    Catch
                    End Try
                End If

                ' DecimalPlaces is clamped to 0..10. A value of 2 gives "0.00", and a value of -3
                ' gives "0". The format is applied to every cell in the range, including empty and
                ' text cells.
                If effectiveOptions.KeepDecimalPlaces Then
                    Try
                        Dim places = Math.Max(0, Math.Min(10, effectiveOptions.DecimalPlaces))
                        Dim numberFormat = If(places <= 0, "0", "0." & New String("0"c, places))
                        targetRange.NumberFormat = numberFormat
                    Catch
                    End Try
                End If

                ' Alignment runs per area because Row and Rows.Count of a multi-area range
                ' describe only its first area. Each block therefore gets its own header rows and
                ' column sampling.
                If effectiveOptions.SmartAlignment AndAlso ws IsNot Nothing Then
                    For Each area As Excel.Range In targetRange.Areas
                        ApplySmartAlignment(ws, area.Row, area.Row + area.Rows.Count - 1, area.Column, area.Column + area.Columns.Count - 1, effectiveOptions.HeaderRowCount)
                    Next
                End If

                ' Only non-empty constant cells are rewritten. Cells that cannot be read, have an
                ' empty value, or hold formulas are skipped, so formulas are never replaced by
                ' their displayed text.
                For Each cell As Excel.Range In targetRange.Cells
                    Dim cellValue As Object = Nothing
                    Try
                        cellValue = cell.Value2
                    Catch
                        Continue For
                    End Try

                    If cellValue Is Nothing Then
                        Continue For
                    End If

                    Dim text = cellValue.ToString()
                    If String.IsNullOrEmpty(text) Then
                        Continue For
                    End If

                    Dim hasFormula As Boolean = False
                    Try
                        hasFormula = CBool(cell.HasFormula)
                    Catch
                        hasFormula = False
                    End Try

                    If hasFormula Then
                        Continue For
                    End If

                    Dim originalText = text
                    ' Symbols are converted before whitespace cleanup and digit conversion. A cell
                    ' is written only when the combined result differs from the original, which
                    ' keeps the modified count accurate.
                    text = UnifySymbols(text, effectiveOptions.SymbolMode)
                    text = CleanInvisibleChars(text, effectiveOptions)

                    If effectiveOptions.UnifyDigitsToEnglish Then
                        text = UnifyDigitsToEnglish(text)
                    End If

                    If text <> originalText Then
                        Try
                            ' Text values are written with a prefix so Excel keeps them as text.
                            If TypeOf cellValue Is String AndAlso CStr(cell.NumberFormat) <> "@" Then
                                text = "'" & text
                            End If
                            cell.Value2 = text
                            modifiedCount += 1
                        Catch
                        End Try
                    End If
                Next
            Finally
                If appInstance IsNot Nothing Then
                    Try
                        DirectCast(appInstance, Excel._Application).ScreenUpdating = oldScreenUpdating
                    Catch
                    End Try
                    Try
                        DirectCast(appInstance, Excel._Application).EnableEvents = oldEnableEvents
                    Catch
                    End Try
                    Try
                        DirectCast(appInstance, Excel._Application).Calculation = oldCalculation
                    Catch
                    End Try
                End If
            End Try

            Return modifiedCount
        End Function

        ''' <summary>
        ''' Header rows are centred both ways. Each data column is right-aligned if its sampled
        ''' values look numeric, and left-aligned otherwise. With headerRowCount 1 and an area
        ''' spanning rows 1–20, row 1 is centred, rows 2–11 are sampled, and rows 2–20 receive the
        ''' column's alignment.
        ''' </summary>
        Private Shared Sub ApplySmartAlignment(
            ws As Excel.Worksheet,
            firstRow As Integer,
            lastRow As Integer,
            firstCol As Integer,
            lastCol As Integer,
            headerRowCount As Integer)
            Try
                If headerRowCount > 0 Then
                    ' Min keeps the header block inside the area when headerRowCount exceeds the
                    ' area's height.
                    Dim headerLastRow = Math.Min(firstRow + headerRowCount - 1, lastRow)
                    Dim headerRange = ws.Range(ws.Cells(firstRow, firstCol), ws.Cells(headerLastRow, lastCol))
                    Try
                        headerRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        headerRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch
                    End Try
                End If

                Dim dataStartRow = firstRow + headerRowCount
                ' When every row of the area is a header row there are no data rows to align.
                If dataStartRow > lastRow Then
                    Return
                End If

                For c = firstCol To lastCol
                    Try
                        Dim isNumericColumn = True
                        Dim sampleCount = 0
                        ' At most the first ten data rows are sampled. A column counts as numeric
                        ' only if every non-empty sample is numeric or matches the pattern, so
                        ' text like "1,234.5" or "-12%" counts as numeric.
                        For r = dataStartRow To Math.Min(dataStartRow + 9, lastRow)
                            Dim v As Object = Nothing
                            Try
                                v = ws.Cells(r, c).Value2
                            Catch
                                v = Nothing
                            End Try

                            If v IsNot Nothing Then
                                sampleCount += 1
                                If Not IsNumeric(v) AndAlso Not Regex.IsMatch(v.ToString().Trim(), "^-?[\d,\.]+%?$") Then
                                    isNumericColumn = False
                                    Exit For
                                End If
                            End If
                        Next

                        ' A column whose sampled rows are all empty is treated as text and
                        ' left-aligned.
                        If sampleCount = 0 Then
                            isNumericColumn = False
                        End If

                        Dim dataRange = ws.Range(ws.Cells(dataStartRow, c), ws.Cells(lastRow, c))
                        If isNumericColumn Then
                            dataRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
                        Else
                            dataRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                        End If

                        dataRange.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch
                    End Try
                Next
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' In ToEnglish mode, full-width punctuation and curly quotes become their ASCII
        ''' counterparts. Any other mode except None runs the mapping in reverse. The map is built
        ''' on every call.
        ''' </summary>
        Private Shared Function UnifySymbols(text As String, mode As SymbolUnifyMode) As String
            If mode = SymbolUnifyMode.None OrElse String.IsNullOrEmpty(text) Then
                Return text
            End If

            Dim symbolMap As New Dictionary(Of Char, Char) From {
                {"。"c, "."c},
                {"，"c, ","c},
                {"："c, ":"c},
                {"；"c, ";"c},
                {"（"c, "("c},
                {"）"c, ")"c},
                {"【"c, "["c},
                {"】"c, "]"c},
                {"｛"c, "{"c},
                {"｝"c, "}"c},
                {"！"c, "!"c},
                {"？"c, "?"c},
                {ChrW(&H2018), "'"c},
                {ChrW(&H2019), "'"c},
                {ChrW(&H201C), """"c},
                {ChrW(&H201D), """"c}
            }

            Dim result As New StringBuilder(text.Length)
            If mode = SymbolUnifyMode.ToEnglish Then
                For i = 0 To text.Length - 1
                    Dim currentChar = text(i)
                    Dim replacement As Char = ChrW(0)
                    If symbolMap.TryGetValue(currentChar, replacement) Then
                        result.Append(replacement)
                    Else
                        result.Append(currentChar)
                    End If
                Next
                Return result.ToString()
            End If

            ' Both curly single quotes map to the same ASCII quote, so only the first pair
            ' survives in the reverse map. The two assignments below then fix ASCII quotes to the
            ' opening curly forms, so every straight quote becomes an opening quote.
            Dim reverseMap As New Dictionary(Of Char, Char)()
            For Each kvp In symbolMap
                If Not reverseMap.ContainsKey(kvp.Value) Then
                    reverseMap.Add(kvp.Value, kvp.Key)
                End If
            Next

            reverseMap("'"c) = ChrW(&H2018)
            reverseMap(""""c) = ChrW(&H201C)

            For i = 0 To text.Length - 1
                Dim currentChar = text(i)
                ' In the reverse direction, dots and commas that belong to numbers are kept. "1.5"
                ' and "1,000" stay unchanged, while "a,b" becomes "a，b".
                If IsNumericSeparator(text, i, currentChar) Then
                    result.Append(currentChar)
                    Continue For
                End If

                Dim replacement As Char = ChrW(0)
                If reverseMap.TryGetValue(currentChar, replacement) Then
                    result.Append(replacement)
                Else
                    result.Append(currentChar)
                End If
            Next

            Return result.ToString()
        End Function

        ''' <summary>
        ''' A dot counts as a numeric separator with a digit on either side, covering "3." and ".5".
        ''' A comma needs digits on both sides, so "1,000" qualifies and "1, 2" does not.
        ''' </summary>
        Private Shared Function IsNumericSeparator(text As String, index As Integer, currentChar As Char) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            If currentChar <> "."c AndAlso currentChar <> ","c Then
                Return False
            End If

            Dim hasDigitBefore As Boolean = index > 0 AndAlso Char.IsDigit(text(index - 1))
            Dim hasDigitAfter As Boolean = index < text.Length - 1 AndAlso Char.IsDigit(text(index + 1))

            If currentChar = "."c Then
                Return hasDigitBefore OrElse hasDigitAfter
            End If

            Return hasDigitBefore AndAlso hasDigitAfter
        End Function

        Private Shared Function CleanInvisibleChars(text As String, options As UnifyFormatOptions) As String
            Dim result = If(text, "")
            Dim effectiveOptions = If(options, New UnifyFormatOptions)

            If effectiveOptions.RemoveAllSpaces Then
                result = result.Replace(" ", "").Replace("　", "")
            ElseIf effectiveOptions.TrimSpaces Then
                result = result.Trim(" "c, "　"c)
            End If

            If effectiveOptions.CleanLineBreaks Then
                result = result.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Full-width digits occupy a contiguous block like ASCII digits, so shifting by the
        ''' difference between the two zeros maps each one. For example, "１" becomes "1". Other
        ''' characters pass through unchanged.
        ''' </summary>
        Private Shared Function UnifyDigitsToEnglish(text As String) As String
            If String.IsNullOrEmpty(text) Then
                Return text
            End If

            Dim result As New StringBuilder(text.Length)
            For Each c As Char In text
                If c >= "０"c AndAlso c <= "９"c Then
                    result.Append(ChrW(AscW(c) - AscW("０"c) + AscW("0"c)))
                Else
                    result.Append(c)
                End If
            Next

            Return result.ToString()
        End Function

    End Class

End Namespace
