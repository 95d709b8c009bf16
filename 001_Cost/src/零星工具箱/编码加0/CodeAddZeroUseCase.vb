' Puts a "0" in front of code-like values in the selected cells of the active Excel sheet and
' stores each result as text. Execute gets its target from TryResolveExecutionRange, which takes
' the selection and trims it to the sheet's data rectangle found by TryGetWorksheetBounds. It then
' walks the cells with screen updating, events and recalculation switched off, restoring them
' afterwards, and ShouldAddLeadingZero decides for each cell. TryCollectUndoTargetRange runs the
' same range resolution without writing anything. Failures come back as CodeAddZeroExecutionResult
' values, not exceptions.
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Linq

Namespace 零星工具箱.编码加0
Public NotInheritable Class CodeAddZeroUseCase

    Private Sub New()
    End Sub

    Public Shared Function ReadSelection(ByVal app As Microsoft.Office.Interop.Excel.Application) As CodeAddZeroSelectionInfo
        Return CodeAddZeroExcelSelectionHelper.ReadSelectionInfo(app)
    End Function

    Public Shared Function ReadSelection(ByVal target As Microsoft.Office.Interop.Excel.Range) As CodeAddZeroSelectionInfo
        Return CodeAddZeroExcelSelectionHelper.CreateSelectionInfo(target)
    End Function

    ''' <summary>
    ''' Resolves the range Execute would modify without changing any cell. On success it returns
    ''' Nothing and sets targetRange; on failure it returns the failure result and leaves
    ''' targetRange as Nothing.
    ''' </summary>
    Friend Shared Function TryCollectUndoTargetRange(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                                     ByRef targetRange As Microsoft.Office.Interop.Excel.Range) As CodeAddZeroExecutionResult
        targetRange = Nothing

        Dim workingRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim failResult = TryResolveExecutionRange(app, workingRange)
        If failResult IsNot Nothing Then Return failResult

        targetRange = workingRange
        Return Nothing
    End Function

    Public Shared Function Execute(ByVal app As Microsoft.Office.Interop.Excel.Application) As CodeAddZeroExecutionResult
        Try
            If app Is Nothing Then
                Return CodeAddZeroExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", CodeAddZeroMessageKind.Error)
            End If

            Dim targetRange As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim failResult = TryResolveExecutionRange(app, targetRange)
            If failResult IsNot Nothing Then Return failResult

            ' These defaults are used if reading the current settings fails, so the Finally block
            ' then restores screen updating, events and automatic calculation.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As Microsoft.Office.Interop.Excel.XlCalculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
            Dim writeFailed As Boolean = False

            Try
                ' Each setting is read and changed in its own Try, so one refused property stops
                ' neither the others nor the run.
                Try : oldScreenUpdating = CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating : Catch : End Try
                Try : oldEnableEvents = CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents : Catch : End Try
                Try : oldCalculation = CType(app, Microsoft.Office.Interop.Excel._Application).Calculation : Catch : End Try

                ' Turning these off avoids a redraw, event handlers and a recalculation for every
                ' cell written.
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual : Catch : End Try

                For Each cell As Microsoft.Office.Interop.Excel.Range In targetRange.Cells
                    Dim t As String = ""
                    ' Text is the displayed string, so the cell's number format shapes what gets
                    ' prefixed.
                    Try : t = If(cell.Text, "").ToString() : Catch : t = "" : End Try
                    If String.IsNullOrWhiteSpace(t) Then Continue For

                    t = t.Trim()

                    ' A value too wide for its column is displayed as "#" marks, not its real text.
                    Dim rawValue As Object = Nothing : Try : rawValue = cell.Value2 : Catch : End Try
                    ' A cell is skipped only when its text is all "#" and its stored value is not
                    ' a string, so a string that is literally "###" is still processed.
                    If t.Trim("#"c).Length = 0 AndAlso Not TypeOf rawValue Is String Then Continue For

                    ' For example, "123" becomes the text "0123", while "0123" and "B7" are left
                    ' as they are.
                    If ShouldAddLeadingZero(t) Then
                        ' The text format is set before the value so Excel keeps "0123" as text
                        ' instead of turning it back into the number 123.
                        Try : cell.NumberFormat = "@" : Catch : writeFailed = True : End Try
                        ' Per-cell failures are recorded so the run does not report success.
                        Try : cell.Value2 = "0" & t : Catch : writeFailed = True : End Try
                    End If
                Next
            Finally
                ' Restored in Finally, so an exception in the loop still returns Excel to its
                ' earlier settings.
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = oldScreenUpdating : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = oldEnableEvents : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = oldCalculation : Catch : End Try
            End Try

            ' Reported only after the settings are restored; cells written before a failure keep
            ' their new values.
            If writeFailed Then
                Return CodeAddZeroExecutionResult.Fail("部分单元格写入失败，请检查工作表是否受保护。", "错误", CodeAddZeroMessageKind.Error)
            End If

            Return CodeAddZeroExecutionResult.Success()

        Catch ex As Exception
            Return CodeAddZeroExecutionResult.Fail("编码+0失败：" & ex.Message, "错误", CodeAddZeroMessageKind.Error)
        End Try
    End Function

    Friend Shared Function ShouldAddLeadingZero(ByVal text As String) As Boolean
        ' Leading and trailing spaces are ignored, and empty or blank text never gets a zero.
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim normalized As String = text.Trim()
        If normalized.StartsWith("0", StringComparison.Ordinal) Then Return False

        Return Not StartsWithAsciiLetter(normalized)
    End Function

    Private Shared Function StartsWithAsciiLetter(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        ' Only ASCII A to Z and a to z count. Digits, symbols and letters of other scripts return
        ' False here, so ShouldAddLeadingZero accepts them.
        Dim firstChar As Integer = AscW(text(0))
        Return (firstChar >= AscW("A"c) AndAlso firstChar <= AscW("Z"c)) OrElse
               (firstChar >= AscW("a"c) AndAlso firstChar <= AscW("z"c))
    End Function

    Private Shared Function TryResolveExecutionRange(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                                     ByRef effectiveRange As Microsoft.Office.Interop.Excel.Range) As CodeAddZeroExecutionResult
        effectiveRange = Nothing

        If app Is Nothing Then
            Return CodeAddZeroExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", CodeAddZeroMessageKind.Error)
        End If

        ' A failed Selection read leaves Nothing, which leads to the same message as a selection
        ' that is not a Range.
        Dim activeSelection As Object = Nothing
        Try
            activeSelection = CType(app, Microsoft.Office.Interop.Excel._Application).Selection
        Catch
        End Try

        Dim rng As Microsoft.Office.Interop.Excel.Range = TryCast(activeSelection, Microsoft.Office.Interop.Excel.Range)
        If rng Is Nothing Then
            Return CodeAddZeroExecutionResult.Fail("请先选择一个单元格区域。", "编码+0", CodeAddZeroMessageKind.Information)
        End If

        effectiveRange = rng
        Return TryResolveEffectiveRange(app, rng, effectiveRange)
    End Function

    Private Shared Function TryResolveEffectiveRange(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                                     ByVal sourceRange As Microsoft.Office.Interop.Excel.Range,
                                                     ByRef effectiveRange As Microsoft.Office.Interop.Excel.Range) As CodeAddZeroExecutionResult
        ' The selection itself is used when the worksheet cannot be read or no overlap with the
        ' data is found.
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
        ' An empty sheet fails here whatever the selection, so nothing is written on a blank
        ' sheet.
        If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then
            Return CodeAddZeroExecutionResult.Fail("工作表中没有数据。", "编码+0", CodeAddZeroMessageKind.Information)
        End If

        Dim embeddedTableRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            ' For example, if values reach row 3 and column E, the data range is A1:E3, and
            ' selecting all of column C narrows to C1:C3. This keeps Execute from walking every
            ' empty cell of the column.
            Dim dataRange As Microsoft.Office.Interop.Excel.Range = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
            embeddedTableRange = app.Intersect(sourceRange, dataRange)
        Catch
            embeddedTableRange = Nothing
        End Try

        ' Intersect returns Nothing when the selection lies wholly outside the data rectangle, and
        ' then the whole selection is kept.
        If embeddedTableRange IsNot Nothing Then
            effectiveRange = embeddedTableRange
        End If

        Return Nothing
    End Function

    Private Shared Function TryGetWorksheetBounds(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                                  ByRef lastRow As Long,
                                                  ByRef lastCol As Long) As Boolean
        lastRow = 0
        lastCol = 0

        If ws Is Nothing Then Return False

        Try
            ' Searching backwards from A1 wraps to the end of the sheet, so the first match by
            ' rows is the last row holding any value.
            Dim cellLast As Microsoft.Office.Interop.Excel.Range = ws.Cells.Find("*", ws.Cells(1, 1),
                                                           Microsoft.Office.Interop.Excel.XlFindLookIn.xlValues,
                                                           Microsoft.Office.Interop.Excel.XlLookAt.xlPart,
                                                           Microsoft.Office.Interop.Excel.XlSearchOrder.xlByRows,
                                                           Microsoft.Office.Interop.Excel.XlSearchDirection.xlPrevious)
            If cellLast IsNot Nothing Then lastRow = cellLast.Row

            ' The same search by columns gives the rightmost used column, which may lie in a
            ' different row from lastRow.
            Dim c As Microsoft.Office.Interop.Excel.Range = ws.Cells.Find("*", ws.Cells(1, 1),
                                                           Microsoft.Office.Interop.Excel.XlFindLookIn.xlValues,
                                                           Microsoft.Office.Interop.Excel.XlLookAt.xlPart,
                                                           Microsoft.Office.Interop.Excel.XlSearchOrder.xlByColumns,
                                                           Microsoft.Office.Interop.Excel.XlSearchDirection.xlPrevious)
            If c IsNot Nothing Then lastCol = c.Column
        Catch
            lastRow = 0 : lastCol = 0
        End Try

        ' Both bounds must be found; after any failure they are reset to zero and the sheet counts
        ' as empty.
        Return (lastRow > 0 AndAlso lastCol > 0)
    End Function

End Class
End Namespace
