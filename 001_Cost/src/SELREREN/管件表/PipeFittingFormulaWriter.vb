' Rewrites every cell of the current Excel selection as a rounded formula that multiplies the
' cell's formula or number by a coefficient, looked up through formulaKey in
' PipeFittingTableCatalog. ApplySelection walks the selection's areas and each area's cells
' through the two iterator helpers. It counts the cells and hands each one to
' WriteCellWithMultiplier, which resolves merges, checks protection, builds "=ROUND((base)*m,2)"
' and writes it through TrySetCellFormula. Almost every COM access sits in a Try, so a failing
' read falls back to a neutral default. Problems reach the caller only through the shared
' PipeFittingWriteResult, whose LastError keeps the latest message.
Imports System.Globalization

Namespace SELREREN.管件表
Public NotInheritable Class PipeFittingFormulaWriter
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Never throws for expected problems. A missing app, an unknown key or a selection that is not
    ''' a Range returns at once, with LastError set and every counter at zero.
    ''' </summary>
    Public Shared Function ApplySelection(app As Microsoft.Office.Interop.Excel.Application, formulaKey As String) As PipeFittingWriteResult
        Dim result As New PipeFittingWriteResult()
        If app Is Nothing Then
            result.LastError = "未获取到 Excel 引用，请关闭窗口后重新打开。"
            Return result
        End If

        Dim multiplier As Double = 0R
        If Not PipeFittingTableCatalog.TryGetFormulaMultiplier(formulaKey, multiplier) Then
            result.LastError = "未找到对应的管件系数。"
            Return result
        End If

        Dim selectionObj As Object = Nothing
        Try
            ' A failing Selection read leaves selectionObj as Nothing, and the Range check below
            ' then reports that nothing is selected.
            selectionObj = app.Selection
        Catch
        End Try

        Dim selectionRange = TryCast(selectionObj, Microsoft.Office.Interop.Excel.Range)
        If selectionRange Is Nothing Then
            result.LastError = "请先在 Excel 中选中一个单元格（可多选）。"
            Return result
        End If

        For Each area As Microsoft.Office.Interop.Excel.Range In EnumerateAreasSafe(selectionRange)
            For Each cell As Microsoft.Office.Interop.Excel.Range In EnumerateCellsSafe(area)
                If cell Is Nothing Then Continue For
                result.TotalCells += 1

                ' The cell is classified before the write, so FailedCandidateCells counts only
                ' cells that looked numeric or held a formula but could not be written. Text cells
                ' that fail are counted in TotalCells only.
                Dim isCandidate = CellLooksNumericOrFormula(cell)
                If isCandidate Then
                    result.CandidateCells += 1
                End If

                ' The write is tried on every cell, not just on candidates. AnyWritten becomes
                ' True as soon as a single cell succeeds.
                If WriteCellWithMultiplier(cell, multiplier, result) Then
                    result.AnyWritten = True
                ElseIf isCandidate Then
                    result.FailedCandidateCells += 1
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns True only when a new formula was set. The base comes from the cell's existing
    ''' formula, or failing that from its numeric value or displayed text. When none of these exist,
    ''' the cell is left unchanged.
    ''' </summary>
    Private Shared Function WriteCellWithMultiplier(cell As Microsoft.Office.Interop.Excel.Range, multiplier As Double, result As PipeFittingWriteResult) As Boolean
        If cell Is Nothing Then Return False

        Dim targetCell As Microsoft.Office.Interop.Excel.Range = cell

        Try
            Dim isMerged = False
            Try
                isMerged = CBool(targetCell.MergeCells)
            Catch
                isMerged = False
            End Try

            ' Only the top-left cell of a merge area is read and written; the other cells of the
            ' area are skipped so the merge is changed once.
            If isMerged Then
                Dim mergeArea As Microsoft.Office.Interop.Excel.Range = Nothing
                Try
                    mergeArea = targetCell.MergeArea
                Catch
                    mergeArea = Nothing
                End Try

                If mergeArea IsNot Nothing Then
                    Dim anchorCell As Microsoft.Office.Interop.Excel.Range = Nothing
                    Try
                        anchorCell = TryCast(mergeArea.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
                    Catch
                        anchorCell = Nothing
                    End Try

                    If anchorCell IsNot Nothing Then
                        ' If the selection covers part of a merged area but not its top-left cell,
                        ' no cell of that merge is written.
                        If anchorCell.Row <> cell.Row OrElse anchorCell.Column <> cell.Column Then Return False
                        targetCell = anchorCell
                    End If
                End If
            End If
        Catch
        End Try

        ' A locked cell on a protected sheet is refused with a message. If the protection state
        ' cannot be read, the sheet is treated as unprotected and the write error, if any, comes
        ' from TrySetCellFormula instead.
        Try
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Try
                ws = targetCell.Worksheet
            Catch
                ws = Nothing
            End Try

            Dim isSheetProtected = False
            Try
                If ws IsNot Nothing Then
                    isSheetProtected = ws.ProtectContents
                End If
            Catch
                isSheetProtected = False
            End Try

            If isSheetProtected Then
                Dim isLocked = False
                Try
                    isLocked = CBool(targetCell.Locked)
                Catch
                    isLocked = False
                End Try

                If isLocked Then
                    result.LastError = "工作表受保护且目标单元格已锁定。"
                    Return False
                End If
            End If
        Catch
        End Try

        ' Invariant culture keeps "." as the decimal separator in every locale (1.05, never
        ' "1,05"), because the text is written through Formula.
        Dim multiplierText = multiplier.ToString(CultureInfo.InvariantCulture)
        Dim baseFormula As String = ""

        Dim hasFormula = False
        Try
            hasFormula = CBool(targetCell.HasFormula)
        Catch
            hasFormula = False
        End Try

        If hasFormula Then
            Dim formulaText As String = ""
            Try
                formulaText = If(targetCell.Formula, "").ToString()
            Catch
                formulaText = ""
            End Try

            ' Falls back to FormulaLocal when Formula comes back empty.
            If String.IsNullOrWhiteSpace(formulaText) Then
                Try
                    formulaText = If(targetCell.FormulaLocal, "").ToString()
                Catch
                    formulaText = ""
                End Try
            End If

            ' Drops the leading "=" so the formula can be wrapped, so "=A1+B1" becomes "A1+B1".
            If Not String.IsNullOrWhiteSpace(formulaText) AndAlso formulaText.StartsWith("=") Then
                formulaText = formulaText.Substring(1)
            End If

            If Not String.IsNullOrWhiteSpace(formulaText) Then
                baseFormula = formulaText
            End If
        End If

        ' The non-formula path reads Value2 first and then the displayed Text. The number found is
        ' rewritten in invariant form, so a cell holding 12.5 becomes the base "12.5".
        If String.IsNullOrWhiteSpace(baseFormula) Then
            Dim value2 As Object = Nothing
            Try
                value2 = targetCell.Value2
            Catch
                value2 = Nothing
            End Try

            Dim numericValue As Double = 0R
            If Not TryParseDouble(value2, numericValue) Then
                Dim text As Object = Nothing
                Try
                    text = targetCell.Text
                Catch
                    text = Nothing
                End Try
                If Not TryParseDouble(text, numericValue) Then
                    Return False
                End If
            End If

            baseFormula = numericValue.ToString(CultureInfo.InvariantCulture)
        End If

        If String.IsNullOrWhiteSpace(baseFormula) Then
            Return False
        End If

        ' The parentheses keep precedence intact. Base "A1+B1" with multiplier 1.2 gives
        ' "=ROUND((A1+B1)*1.2,2)". Running this again on the same cell wraps that formula once
        ' more, so the multiplier is applied twice.
        Dim finalFormula = "=ROUND((" & baseFormula & ")*" & multiplierText & ",2)"
        Return TrySetCellFormula(targetCell, finalFormula, result)
    End Function

    ''' <summary>
    ''' Tries Formula first and then FormulaLocal. Each failed attempt overwrites LastError with its
    ''' exception message, and the method returns False only when both attempts fail.
    ''' </summary>
    Private Shared Function TrySetCellFormula(cell As Microsoft.Office.Interop.Excel.Range, formula As String, result As PipeFittingWriteResult) As Boolean
        If cell Is Nothing Then Return False

        Try
            cell.Formula = formula
            Return True
        Catch ex As Exception
            result.LastError = ex.Message
        End Try

        Try
            cell.FormulaLocal = formula
            Return True
        Catch ex As Exception
            result.LastError = ex.Message
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Used for counting only. A cell is a candidate if it has a formula, if its Value2 is numeric,
    ''' or if its displayed text parses as a number, which is the same order of sources the writer
    ''' uses.
    ''' </summary>
    Private Shared Function CellLooksNumericOrFormula(cell As Microsoft.Office.Interop.Excel.Range) As Boolean
        If cell Is Nothing Then Return False

        Dim hasForm = False
        Try
            hasForm = CBool(cell.HasFormula)
        Catch
            hasForm = False
        End Try
        If hasForm Then Return True

        Dim numericValue As Double = 0R

        Dim v2 As Object = Nothing
        Try
            v2 = cell.Value2
        Catch
            v2 = Nothing
        End Try
        If TryParseDouble(v2, numericValue) Then
            Return True
        End If

        Dim textValue As Object = Nothing
        Try
            textValue = cell.Text
        Catch
            textValue = Nothing
        End Try
        Return TryParseDouble(textValue, numericValue)
    End Function

    ''' <summary>
    ''' Boxed numeric types are converted directly, and Excel's Value2 reports both numbers and
    ''' dates as Double. Any other value is trimmed and parsed with NumberStyles.Any, first in
    ''' invariant culture and then in the current culture, so "1,234.5" parses as 1234.5.
    ''' </summary>
    Private Shared Function TryParseDouble(value As Object, ByRef parsedValue As Double) As Boolean
        parsedValue = 0R
        If value Is Nothing Then Return False

        Try
            If TypeOf value Is Double Then
                parsedValue = CDbl(value)
                Return True
            ElseIf TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse TypeOf value Is Integer OrElse TypeOf value Is Long Then
                parsedValue = Convert.ToDouble(value)
                Return True
            End If
        Catch
        End Try

        Dim s As String = ""
        Try
            s = value.ToString().Trim()
        Catch
            s = ""
        End Try
        If String.IsNullOrWhiteSpace(s) Then Return False

        Return Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, parsedValue) _
            OrElse Double.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, parsedValue)
    End Function

    ''' <summary>
    ''' Yields each area of a multi-area selection, indexed from 1. If Areas cannot be read or
    ''' reports no areas, the whole range is yielded once instead.
    ''' </summary>
    Private Shared Iterator Function EnumerateAreasSafe(rng As Microsoft.Office.Interop.Excel.Range) As IEnumerable(Of Microsoft.Office.Interop.Excel.Range)
        If rng Is Nothing Then Exit Function

        Dim areas As Microsoft.Office.Interop.Excel.Areas = Nothing
        Try
            areas = rng.Areas
        Catch
            areas = Nothing
        End Try

        If areas Is Nothing Then
            Yield rng
            Exit Function
        End If

        Dim areaCount As Integer = 0
        Try
            areaCount = areas.Count
        Catch
            areaCount = 0
        End Try

        If areaCount <= 0 Then
            Yield rng
            Exit Function
        End If

        For i = 1 To areaCount
            Dim area As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                area = areas.Item(i)
            Catch
                area = Nothing
            End Try

            If area Is Nothing Then Continue For
            Yield area
        Next
    End Function

    ''' <summary>
    ''' Walks the range row by row, left to right. Each cell inside a merged area comes out
    ''' separately, which is why the writer checks for the top-left cell. If the size cannot be
    ''' read, only the top-left cell is yielded.
    ''' </summary>
    Private Shared Iterator Function EnumerateCellsSafe(rng As Microsoft.Office.Interop.Excel.Range) As IEnumerable(Of Microsoft.Office.Interop.Excel.Range)
        If rng Is Nothing Then Exit Function

        Dim rowCount = 0
        Dim colCount = 0
        Try
            rowCount = rng.Rows.Count
            colCount = rng.Columns.Count
        Catch
            rowCount = 0
            colCount = 0
        End Try

        If rowCount <= 0 OrElse colCount <= 0 Then
            Dim anchor As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                anchor = TryCast(rng.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
            Catch
                anchor = Nothing
            End Try
            If anchor IsNot Nothing Then Yield anchor
            Exit Function
        End If

        For r = 1 To rowCount
            For c = 1 To colCount
                Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
                Try
                    cell = TryCast(rng.Cells(r, c), Microsoft.Office.Interop.Excel.Range)
                Catch
                    cell = Nothing
                End Try
                If cell Is Nothing Then Continue For
                Yield cell
            Next
        Next
    End Function
End Class
End Namespace
