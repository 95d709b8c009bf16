' Rounds the numbers in the current Excel selection, removes ROUND wrappers from formulas again,
' and lists the cells either pass would touch. Execute and ExecuteCancelRound both get their
' target from TryResolveExecutionRange, which clips the selection to the sheet's used block. They
' then pause screen updating, events and automatic calculation, walk each area and cell, and
' restore those settings in a Finally block. The collect functions resolve the range the same way
' and apply the same per-cell filters (ShouldProcessCell, ShouldCancelRoundCell), but they only
' gather cells. Formula mode wraps values or formulas in ROUND, value mode overwrites cells with
' rounded constants, and cancelling parses formula text to unwrap ROUND calls.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop
Imports System.Text
Imports System.Linq
Namespace 零星工具箱.一键round


''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class RoundUseCase
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lists the cells a rounding pass with the same options would select, without changing
    ''' anything. It resolves the range as Execute does and applies the same ShouldProcessCell
    ''' filter through EnumerateProcessableCells. Returns Nothing on success; otherwise it returns
    ''' the resolution failure and targetCells stays empty.
    ''' </summary>
    Friend Shared Function TryCollectUndoTargetCells(app As Excel.Application, options As RoundOptions, ByRef targetCells As List(Of Excel.Range)) As RoundExecutionResult
        targetCells = New List(Of Excel.Range)()

        ' A null options argument falls back to a fresh RoundOptions; Digits and UseFormulaMode
        ' are read from the result of Clone().
        Dim currentOptions As RoundOptions = If(options, New RoundOptions()).Clone()
        Dim executionRange As Excel.Range = Nothing
        Dim failure As RoundExecutionResult = TryResolveExecutionRange(app, executionRange)
        If failure IsNot Nothing Then
            Return failure
        End If

        For Each cell As Excel.Range In EnumerateProcessableCells(executionRange, currentOptions.Digits, currentOptions.UseFormulaMode)
            If Not cell Is Nothing Then
                targetCells.Add(cell)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the cells ExecuteCancelRound would rewrite: those whose formula holds a ROUND call
    ''' that TryStripRoundFunctionsFromFormula can unwrap. It uses the same return convention as
    ''' TryCollectUndoTargetCells.
    ''' </summary>
    Friend Shared Function TryCollectCancelRoundUndoTargetCells(app As Excel.Application, ByRef targetCells As List(Of Excel.Range)) As RoundExecutionResult
        targetCells = New List(Of Excel.Range)()

        Dim targetRange As Excel.Range = Nothing
        Dim failure As RoundExecutionResult = TryResolveExecutionRange(app, targetRange)
        If failure IsNot Nothing Then
            Return failure
        End If

        For Each cell As Excel.Range In EnumerateCancelRoundTargetCells(targetRange)
            If Not cell Is Nothing Then
                targetCells.Add(cell)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Rounds each qualifying cell of the resolved selection and reports the outcome as a result
    ''' object instead of throwing. A null app or a failed range resolution returns that failure,
    ''' and any exception from the pass becomes a Fail carrying its message. Cells already written
    ''' before an exception stay changed.
    ''' </summary>
    Public Shared Function Execute(app As Excel.Application, options As RoundOptions) As RoundExecutionResult
        Try
            If app Is Nothing Then
                Return RoundExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", RoundExecutionMessageKind.Error)
            End If

            Dim currentOptions As RoundOptions = If(options, New RoundOptions()).Clone()
            Dim targetRange As Excel.Range = Nothing
            Dim failure As RoundExecutionResult = TryResolveExecutionRange(app, targetRange)
            If failure IsNot Nothing Then
                Return failure
            End If

            ' Defaults used if reading a setting fails, so the Finally block still has values to
            ' restore.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic

            Try
                ' Each read and write is guarded on its own, so one property that refuses doesn't
                ' stop the others from being saved or changed.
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

                ' Manual calculation keeps Excel from recalculating after each cell write, and
                ' disabled events stop worksheet change handlers from firing per cell.
                Try
                    app.Calculation = Excel.XlCalculation.xlCalculationManual
                Catch
                End Try

                ' Math.Round throws for Digits outside 0 to 15. Where that happens inside
                ' ShouldProcessCell (value mode), the exception ends the pass in the outer Catch.
                ApplyRoundOnRange(targetRange, currentOptions.Digits, currentOptions.UseFormulaMode)
            Finally
                ' Restores the saved settings even if the pass threw, before the exception reaches
                ' the outer Catch.
                Try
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

            Return RoundExecutionResult.Success()
        Catch ex As Exception
            Return RoundExecutionResult.Fail("一键round失败：" & ex.Message, "错误", RoundExecutionMessageKind.Error)
        End Try
    End Function


    ''' <summary>
    ''' Counterpart of Execute for removing ROUND wrappers: same guards and same save and restore of
    ''' application settings, but the work is done by ApplyCancelRoundOnRange.
    ''' </summary>
    Public Shared Function ExecuteCancelRound(app As Excel.Application) As RoundExecutionResult
        Try
            If app Is Nothing Then
                Return RoundExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", RoundExecutionMessageKind.Error)
            End If

            Dim targetRange As Excel.Range = Nothing
            Dim failure As RoundExecutionResult = TryResolveExecutionRange(app, targetRange)
            If failure IsNot Nothing Then
                Return failure
            End If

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

                ApplyCancelRoundOnRange(targetRange)
            Finally
                Try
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

            Return RoundExecutionResult.Success()
        Catch ex As Exception
            Return RoundExecutionResult.Fail("取消 round 失败：" & ex.Message, "错误", RoundExecutionMessageKind.Error)
        End Try
    End Function

    ''' <summary>
    ''' Reads the selection and requires it to be a Range; a selected chart or shape makes the cast
    ''' return Nothing and gives an information-level failure. The range is then clipped to the used
    ''' block via TryResolveTargetRange. On success targetRange is set and Nothing is returned; on
    ''' failure targetRange stays Nothing.
    ''' </summary>
    Friend Shared Function TryResolveExecutionRange(app As Excel.Application, ByRef targetRange As Excel.Range) As RoundExecutionResult
        targetRange = Nothing
        If app Is Nothing Then
            Return RoundExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", RoundExecutionMessageKind.Error)
        End If

        Dim selectionObject As Object = Nothing
        ' A Selection read that throws is treated like a non-range selection.
        Try
            selectionObject = app.Selection
        Catch
        End Try

        Dim selectionRange As Excel.Range = TryCast(selectionObject, Excel.Range)
        If selectionRange Is Nothing Then
            Return RoundExecutionResult.Fail("请先选择一个单元格区域。", "一键round", RoundExecutionMessageKind.Information)
        End If

        Dim resolvedTarget As Excel.Range = selectionRange
        Dim failure As RoundExecutionResult = TryResolveTargetRange(app, selectionRange, resolvedTarget)
        If failure IsNot Nothing Then
            Return failure
        End If

        targetRange = resolvedTarget
        Return Nothing
    End Function


    ''' <summary>
    ''' Narrows sourceRange to the rectangle from A1 to the last used row and column, so selecting
    ''' whole columns doesn't walk every empty cell. Example: selecting columns A:C with data ending
    ''' at row 50 and column B gives A1:B50. If the worksheet can't be read, or the intersection is
    ''' empty or throws, targetRange stays the original selection. Only a sheet with no content at
    ''' all is a failure.
    ''' </summary>
    Private Shared Function TryResolveTargetRange(app As Excel.Application, sourceRange As Excel.Range, ByRef targetRange As Excel.Range) As RoundExecutionResult
        targetRange = sourceRange

        Dim worksheet As Excel.Worksheet = Nothing
        Try
            worksheet = sourceRange.Worksheet
        Catch
            worksheet = Nothing
        End Try

        If worksheet Is Nothing Then
            Return Nothing
        End If

        Dim lastRow As Long = 0
        Dim lastCol As Long = 0
        If Not TryGetWorksheetBounds(worksheet, lastRow, lastCol) Then
            Return RoundExecutionResult.Fail("工作表中没有数据。", "一键round", RoundExecutionMessageKind.Information)
        End If

        Try
            ' Anchored at A1, so the block includes any leading empty rows and columns.
            Dim usedRange As Excel.Range = worksheet.Range(worksheet.Cells(1, 1), worksheet.Cells(lastRow, lastCol))
            ' Intersect's COM signature takes thirty arguments; the optional ones not used here
            ' are passed as Type.Missing.
            Dim intersected As Excel.Range = app.Intersect(sourceRange, usedRange, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
            If Not intersected Is Nothing Then
                targetRange = intersected
            End If
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the bounds with two wildcard Find calls that search backwards from A1 and so wrap to
    ''' the end of the sheet. Searching by rows gives the greatest used row, and searching by
    ''' columns gives the greatest used column. LookIn xlFormulas counts cells holding formulas even
    ''' when they display nothing. Returns False on an empty sheet or when Find throws, with both
    ''' bounds reset to 0.
    ''' </summary>
    Private Shared Function TryGetWorksheetBounds(ws As Excel.Worksheet, ByRef lastRow As Long, ByRef lastCol As Long) As Boolean
        lastRow = 0
        lastCol = 0

        If ws Is Nothing Then
            Return False
        End If

        Try
            Dim rowCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            If Not rowCell Is Nothing Then
                lastRow = rowCell.Row
            End If

            Dim colCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            If Not colCell Is Nothing Then
                lastCol = colCell.Column
            End If
        Catch
            lastRow = 0
            lastCol = 0
        End Try

        Return (lastRow > 0 AndAlso lastCol > 0)
    End Function


    ''' <summary>
    ''' Processes each area of a possibly non-contiguous selection separately; if Areas can't be
    ''' read or is empty, the range is treated as one block.
    ''' </summary>
    Private Shared Sub ApplyRoundOnRange(targetRange As Excel.Range, digits As Integer, useFormulaMode As Boolean)
        If targetRange Is Nothing Then Exit Sub

        Dim areas As Excel.Areas = Nothing
        Try
            areas = targetRange.Areas
        Catch
            areas = Nothing
        End Try

        If areas Is Nothing OrElse areas.Count = 0 Then
            ProcessArea(targetRange, digits, useFormulaMode)
            Exit Sub
        End If

        For Each area As Excel.Range In areas
            ProcessArea(area, digits, useFormulaMode)
        Next
    End Sub

    ''' <summary>
    ''' ShouldProcessCell decides eligibility, then the numeric value is read again for the write;
    ''' cells without a numeric value are skipped in both modes.
    ''' </summary>
    Private Shared Sub ProcessArea(area As Excel.Range, digits As Integer, useFormulaMode As Boolean)
        If area Is Nothing Then Exit Sub
        For Each cell As Excel.Range In area.Cells
            Dim numericValue As Double

            If Not ShouldProcessCell(cell, digits, useFormulaMode) Then
                Continue For
            End If

            If Not TryGetNumericValue(cell, numericValue) Then
                Continue For
            End If

            If useFormulaMode Then
                ApplyFormulaMode(cell, numericValue, digits)
            Else
                ApplyValueMode(cell, numericValue, digits)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Same area splitting as ApplyRoundOnRange, applied to ROUND removal.
    ''' </summary>
    Private Shared Sub ApplyCancelRoundOnRange(targetRange As Excel.Range)
        If targetRange Is Nothing Then Exit Sub

        Dim areas As Excel.Areas = Nothing
        Try
            areas = targetRange.Areas
        Catch
            areas = Nothing
        End Try

        If areas Is Nothing OrElse areas.Count = 0 Then
            CancelRoundInArea(targetRange)
            Exit Sub
        End If

        For Each area As Excel.Range In areas
            CancelRoundInArea(area)
        Next
    End Sub

    ''' <summary>
    ''' Only cells whose formula actually changes are written; a failed write leaves that cell as it
    ''' was and the loop moves on.
    ''' </summary>
    Private Shared Sub CancelRoundInArea(area As Excel.Range)
        If area Is Nothing Then Exit Sub
        For Each cell As Excel.Range In area.Cells
            Dim strippedFormula As String = ""

            If Not TryBuildFormulaWithoutRound(cell, strippedFormula) Then
                Continue For
            End If

            Try
                cell.Formula = strippedFormula
            Catch
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Filter for the enumeration path; builds the stripped formula only to learn whether one
    ''' exists.
    ''' </summary>
    Private Shared Function ShouldCancelRoundCell(cell As Excel.Range) As Boolean
        Dim strippedFormula As String = ""
        Return TryBuildFormulaWithoutRound(cell, strippedFormula)
    End Function

    ''' <summary>
    ''' Constant cells are rejected before parsing, so a text constant beginning with "=" is never
    ''' rewritten.
    ''' </summary>
    Private Shared Function TryBuildFormulaWithoutRound(cell As Excel.Range, ByRef strippedFormula As String) As Boolean
        strippedFormula = ""

        If Not CellHasFormula(cell) Then
            Return False
        End If

        Return TryStripRoundFunctionsFromFormula(GetCellFormulaText(cell), strippedFormula)
    End Function

    ''' <summary>
    ''' Removes each ROUND(x, n) wrapper in a formula and keeps x; for example
    ''' "=ROUND(SUM(A1:A3),2)" becomes "=SUM(A1:A3)". Returns False for empty text, text without a
    ''' leading "=", or a formula with no strippable ROUND call. In those cases strippedFormula
    ''' holds the trimmed input rather than a rewrite.
    ''' </summary>
    Friend Shared Function TryStripRoundFunctionsFromFormula(formula As String, ByRef strippedFormula As String) As Boolean
        strippedFormula = If(formula, "").Trim()

        If String.IsNullOrWhiteSpace(strippedFormula) OrElse Not strippedFormula.StartsWith("=") Then
            Return False
        End If

        Dim originalExpression As String = strippedFormula.Substring(1)
        Dim changed As Boolean = False
        Dim strippedExpression As String = StripRoundCalls(originalExpression, changed)
        If Not changed Then
            Return False
        End If

        strippedFormula = "=" & strippedExpression
        ' Compared with the untrimmed input, so the result is True whenever the rewritten text
        ' differs from what was passed in.
        Return Not String.Equals(formula, strippedFormula, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' A single left-to-right scan copies text to output and replaces each ROUND call with its
    ''' first argument. changed is only ever set to True here, so the caller must start it at False.
    ''' Nested calls are handled by recursing on the kept argument. For example,
    ''' "ROUND(ROUND(A1,2)*3,1)" keeps "ROUND(A1,2)*3", whose inner call becomes "(A1)*3"; the outer
    ''' call spans the whole text, so the result is "(A1)*3".
    ''' </summary>
    Private Shared Function StripRoundCalls(text As String, ByRef changed As Boolean) As String
        If String.IsNullOrEmpty(text) Then
            Return If(text, "")
        End If

        Dim output As New StringBuilder()
        Dim index As Integer = 0

        While index < text.Length
            ' String literals are copied verbatim, so text such as ROUND( inside quotes is never
            ' touched.
            If text(index) = """"c Then
                Dim literalEnd As Integer = FindStringLiteralEnd(text, index)
                output.Append(text.Substring(index, literalEnd - index + 1))
                index = literalEnd + 1
                Continue While
            End If

            Dim openParenIndex As Integer = -1

            If IsRoundCallAt(text, index, openParenIndex) Then
                Dim closeParenIndex As Integer = FindMatchingParen(text, openParenIndex)
                ' An unbalanced call falls through and is copied one character at a time.
                If closeParenIndex >= 0 Then
                    Dim innerText As String = text.Substring(openParenIndex + 1, closeParenIndex - openParenIndex - 1)
                    Dim arguments As List(Of String) = SplitTopLevelArguments(innerText)
                    ' A ROUND with fewer than two top-level arguments is left as written; scanning
                    ' then continues inside it, so ROUND calls nested within are still unwrapped.
                    If arguments.Count >= 2 Then
                        Dim nestedChanged As Boolean = False
                        ' Only the first argument survives and the digits argument is dropped;
                        ' nestedChanged isn't needed because this call already counts as a change.
                        Dim strippedExpression As String = StripRoundCalls(arguments(0).Trim(), nestedChanged)
                        changed = True

                        Dim replacement As String = strippedExpression
                        ' Parentheses keep precedence when the call is part of a larger
                        ' expression: "ROUND(A1+B1,2)*2" becomes "(A1+B1)*2", not "A1+B1*2". A
                        ' call that forms the whole expression needs none.
                        If Not IsWholeExpressionCall(text, index, closeParenIndex) Then
                            replacement = "(" & replacement & ")"
                        End If

                        output.Append(replacement)
                        index = closeParenIndex + 1
                        Continue While
                    End If
                End If
            End If

            output.Append(text(index))
            index += 1
        End While

        Return output.ToString()
    End Function

    ''' <summary>
    ''' Matches ROUND in any letter case at startIndex, with no identifier character before it and
    ''' only optional whitespace before "(". The preceding-character check rejects MROUND and dotted
    ''' names, and the "(" check rejects ROUNDUP and ROUNDDOWN. On success openParenIndex points at
    ''' the "(".
    ''' </summary>
    Private Shared Function IsRoundCallAt(text As String, startIndex As Integer, ByRef openParenIndex As Integer) As Boolean
        openParenIndex = -1

        If startIndex < 0 OrElse startIndex + 5 > text.Length Then
            Return False
        End If

        If startIndex > 0 AndAlso IsFormulaIdentifierChar(text(startIndex - 1)) Then
            Return False
        End If

        If Not String.Equals(text.Substring(startIndex, 5), "ROUND", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim index As Integer = startIndex + 5
        While index < text.Length AndAlso Char.IsWhiteSpace(text(index))
            index += 1
        End While

        If index >= text.Length OrElse text(index) <> "("c Then
            Return False
        End If

        openParenIndex = index
        Return True
    End Function

    ''' <summary>
    ''' Counts only round brackets and skips string literals. Returns the index of the bracket that
    ''' brings depth back to zero, or -1 if the text ends first. Starting at openParenIndex makes
    ''' the first step depth 1.
    ''' </summary>
    Private Shared Function FindMatchingParen(text As String, openParenIndex As Integer) As Integer
        Dim depth As Integer = 0
        Dim index As Integer = openParenIndex

        While index < text.Length
            If text(index) = """"c Then
                index = FindStringLiteralEnd(text, index) + 1
                Continue While
            End If

            If text(index) = "("c Then
                depth += 1
            ElseIf text(index) = ")"c Then
                depth -= 1
                If depth = 0 Then
                    Return index
                End If
            End If

            index += 1
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Splits on commas or semicolons that lie outside any (), [] or {} and outside string
    ''' literals; a stray closer never drives depth below zero. At least one item is always
    ''' returned: "" yields one empty item, "A1,2" yields "A1" and "2", and "SUM(A1,B1),2" yields
    ''' "SUM(A1,B1)" and "2".
    ''' </summary>
    Private Shared Function SplitTopLevelArguments(text As String) As List(Of String)
        Dim results As New List(Of String)()
        Dim start As Integer = 0
        Dim depth As Integer = 0
        Dim index As Integer = 0

        While index < text.Length
            If text(index) = """"c Then
                index = FindStringLiteralEnd(text, index) + 1
                Continue While
            End If

            Select Case text(index)
                Case "("c, "["c, "{"c
                    depth += 1
                Case ")"c, "]"c, "}"c
                    If depth > 0 Then
                        depth -= 1
                    End If
                Case ","c, ";"c
                    If depth = 0 Then
                        results.Add(text.Substring(start, index - start))
                        start = index + 1
                    End If
            End Select

            index += 1
        End While

        results.Add(text.Substring(start))
        Return results
    End Function

    ''' <summary>
    ''' Returns the index of the closing quote of the literal opened at quoteIndex, treating a
    ''' doubled quote as an escaped quote inside it. For an unterminated literal it returns the last
    ''' index, so callers copy or skip the rest of the text.
    ''' </summary>
    Private Shared Function FindStringLiteralEnd(text As String, quoteIndex As Integer) As Integer
        Dim index As Integer = quoteIndex + 1

        While index < text.Length
            If text(index) = """"c Then
                If index + 1 < text.Length AndAlso text(index + 1) = """"c Then
                    index += 2
                    Continue While
                End If

                Return index
            End If

            index += 1
        End While

        Return text.Length - 1
    End Function

    ''' <summary>
    ''' True when the call from callStartIndex to callEndIndex covers the whole text apart from
    ''' leading and trailing whitespace.
    ''' </summary>
    Private Shared Function IsWholeExpressionCall(text As String, callStartIndex As Integer, callEndIndex As Integer) As Boolean
        Dim firstIndex As Integer = 0
        While firstIndex < text.Length AndAlso Char.IsWhiteSpace(text(firstIndex))
            firstIndex += 1
        End While

        Dim lastIndex As Integer = text.Length - 1
        While lastIndex >= 0 AndAlso Char.IsWhiteSpace(text(lastIndex))
            lastIndex -= 1
        End While

        Return firstIndex = callStartIndex AndAlso lastIndex = callEndIndex
    End Function

    ''' <summary>
    ''' Characters that can come before a function name as part of a longer identifier; used to tell
    ''' ROUND apart from names that end in ROUND.
    ''' </summary>
    Private Shared Function IsFormulaIdentifierChar(value As Char) As Boolean
        Return Char.IsLetterOrDigit(value) OrElse value = "_"c OrElse value = "."c
    End Function
    ''' <summary>
    ''' Decides whether a cell is a rounding candidate, for both the rounding pass and
    ''' TryCollectUndoTargetCells; non-numeric cells never qualify. In formula mode constants always
    ''' qualify, and formulas qualify unless they already start with "=ROUND(". In value mode
    ''' formulas always qualify, and constants only if rounding moves them by at least 1e-7: 3.14159
    ''' with digits 2 qualifies, 3.14 does not.
    ''' </summary>
    Private Shared Function ShouldProcessCell(cell As Excel.Range, digits As Integer, useFormulaMode As Boolean) As Boolean
        Dim numericValue As Double = 0
        If Not TryGetNumericValue(cell, numericValue) Then
            Return False
        End If

        Dim hasFormula As Boolean = CellHasFormula(cell)
        If useFormulaMode Then
            If Not hasFormula Then
                Return True
            End If
            Dim formulaText As String = GetCellFormulaText(cell)
            If formulaText.StartsWith("=ROUND(", StringComparison.OrdinalIgnoreCase) Then
                Return False
            Else
                Return True
            End If
        End If

        If hasFormula Then
            Return True
        End If

        Return Not AreNumericValuesEquivalent(Math.Round(numericValue, digits, MidpointRounding.AwayFromZero), numericValue)
    End Function


    ''' <summary>
    ''' Reads Value2 and accepts numeric types directly, so dates, which Value2 returns as Doubles,
    ''' count as numbers. Other values are turned into text and parsed first with the current
    ''' culture, then with the invariant culture. NumberStyles.Any also admits grouping separators,
    ''' currency symbols and parenthesised negatives.
    ''' </summary>
    Private Shared Function TryGetNumericValue(cell As Excel.Range, ByRef numericValue As Double) As Boolean
        numericValue = 0

        If cell Is Nothing Then
            Return False
        End If

        Dim objValue As Object = Nothing
        Try
            objValue = cell.Value2
        Catch
            objValue = Nothing
        End Try

        If objValue Is Nothing Then
            Return False
        End If

        ' Value2 returns error values such as #DIV/0! as Integer codes, not numbers.
        If TypeOf objValue Is Integer Then
            Return False
        End If

        If TypeOf objValue Is Double OrElse TypeOf objValue Is Single OrElse TypeOf objValue Is Decimal OrElse TypeOf objValue Is Integer OrElse TypeOf objValue Is Long OrElse TypeOf objValue Is Short Then
            Try
                numericValue = CDbl(objValue)
                Return True
            Catch
                Return False
            End Try
        End If

        Dim text As String = ""
        Try
            text = objValue.ToString().Trim()
        Catch
            text = ""
        End Try

        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Return Double.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, numericValue) OrElse
               Double.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, numericValue)
    End Function

    ''' <summary>
    ''' Wraps the cell in ROUND: "=A1*B1" with digits 2 becomes "=ROUND(A1*B1,2)", and an existing
    ''' "=ROUND(" formula is left alone. A constant is first rounded in .NET and written as a
    ''' literal, so 3.14159 becomes "=ROUND(3.14,2)". The invariant culture keeps "." as the decimal
    ''' mark, which the Formula property expects. Any failure leaves the cell unchanged.
    ''' </summary>
    Private Shared Sub ApplyFormulaMode(cell As Excel.Range, numericValue As Double, digits As Integer)
        Try
            Dim hasFormula As Boolean = CellHasFormula(cell)
            Dim currentFormula As String = If(hasFormula, GetCellFormulaText(cell), "")

            If hasFormula AndAlso currentFormula.StartsWith("=") Then
                If currentFormula.StartsWith("=ROUND(", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
                Dim innerExpression As String = currentFormula.Substring(1)
                cell.Formula = String.Format("=ROUND({0},{1})", innerExpression, digits)
            Else
                Dim roundedValue As Double = Math.Round(numericValue, digits, MidpointRounding.AwayFromZero)
                cell.Formula = String.Format(Globalization.CultureInfo.InvariantCulture, "=ROUND({0},{1})", roundedValue, digits)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the cell with its rounded constant, which also discards any formula. Midpoints
    ''' round away from zero, as Excel's ROUND does, so 0.125 with digits 2 becomes 0.13. An
    ''' already-rounded constant is not rewritten, and failures are swallowed per cell.
    ''' </summary>
    Private Shared Sub ApplyValueMode(cell As Excel.Range, numericValue As Double, digits As Integer)
        Try
            If Not CellHasFormula(cell) AndAlso AreNumericValuesEquivalent(Math.Round(numericValue, digits, MidpointRounding.AwayFromZero), numericValue) Then
                Return
            End If

            Dim roundedValue As Double = Math.Round(numericValue, digits, MidpointRounding.AwayFromZero)
            cell.Value2 = roundedValue
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Any failure reading HasFormula counts as no formula.
    ''' </summary>
    Private Shared Function CellHasFormula(cell As Excel.Range) As Boolean
        If cell Is Nothing Then
            Return False
        End If

        Try
            Return CBool(cell.HasFormula)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed Formula text, which for a constant is its value as text; returns empty
    ''' text for a null cell or a failed read.
    ''' </summary>
    Private Shared Function GetCellFormulaText(cell As Excel.Range) As String
        If cell Is Nothing Then
            Return ""
        End If

        Try
            Return If(cell.Formula, "").ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Absolute tolerance of 1e-7, so tiny binary floating-point differences don't count as a
    ''' change.
    ''' </summary>
    Private Shared Function AreNumericValuesEquivalent(left As Double, right As Double) As Boolean
        Return Math.Abs(left - right) < 0.0000001
    End Function

    ''' <summary>
    ''' Lazy counterpart of ApplyCancelRoundOnRange that yields the cells it would rewrite instead
    ''' of writing them; nothing runs until the caller enumerates.
    ''' </summary>
    Private Shared Iterator Function EnumerateCancelRoundTargetCells(targetRange As Excel.Range) As IEnumerable(Of Excel.Range)
        If targetRange Is Nothing Then
            Exit Function
        End If

        Dim areas As Excel.Areas = Nothing
        Try
            areas = targetRange.Areas
        Catch
            areas = Nothing
        End Try

        If areas Is Nothing OrElse areas.Count = 0 Then
            For Each cell As Excel.Range In EnumerateCancelRoundTargetCellsInArea(targetRange)
                Yield cell
            Next
            Exit Function
        End If

        For Each area As Excel.Range In areas
            For Each cell As Excel.Range In EnumerateCancelRoundTargetCellsInArea(area)
                Yield cell
            Next
        Next
    End Function

    Private Shared Iterator Function EnumerateCancelRoundTargetCellsInArea(area As Excel.Range) As IEnumerable(Of Excel.Range)
        If area Is Nothing Then
            Exit Function
        End If

        For Each cell As Excel.Range In area.Cells
            If Not ShouldCancelRoundCell(cell) Then
                Continue For
            End If

            Yield cell
        Next
    End Function

    ''' <summary>
    ''' Yields the area's cells that pass ShouldProcessCell, in the order area.Cells enumerates
    ''' them.
    ''' </summary>
    Private Shared Iterator Function EnumerateProcessableCellsInArea(area As Excel.Range, digits As Integer, useFormulaMode As Boolean) As IEnumerable(Of Excel.Range)
        If area Is Nothing Then
            Exit Function
        End If

        For Each cell As Excel.Range In area.Cells
            If Not ShouldProcessCell(cell, digits, useFormulaMode) Then
                Continue For
            End If

            Yield cell
        Next
    End Function

    ''' <summary>
    ''' Lazy counterpart of the area walk in ApplyRoundOnRange, yielding the cells the rounding pass
    ''' would consider.
    ''' </summary>
    Private Shared Iterator Function EnumerateProcessableCells(targetRange As Excel.Range, digits As Integer, useFormulaMode As Boolean) As IEnumerable(Of Excel.Range)
        If targetRange Is Nothing Then
            Exit Function
        End If

        Dim areas As Excel.Areas = Nothing
        Try
            areas = targetRange.Areas
        Catch
            areas = Nothing
        End Try

        If areas Is Nothing OrElse areas.Count = 0 Then
            For Each cell As Excel.Range In EnumerateProcessableCellsInArea(targetRange, digits, useFormulaMode)
                Yield cell
            Next
            Exit Function
        End If

        For Each area As Excel.Range In areas
            For Each cell As Excel.Range In EnumerateProcessableCellsInArea(area, digits, useFormulaMode)
                Yield cell
            Next
        Next
    End Function
End Class
End Namespace
