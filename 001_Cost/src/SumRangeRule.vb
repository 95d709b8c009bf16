' Checks single-column SUM formulas for adjacent numeric rows their range leaves out, and can
' widen that range in place. Scan finds SUM cells in the A1 formula array, takes the summed range
' from Excel's DirectPrecedents, and walks the worksheet above and below it to build a suggested
' address. CanAutoFixSumRange sets the auto-fix flag at scan time by checking that the current
' address appears in the formula text. TryAutoFix later relies on that flag and on
' BuildFixedSumFormula, which swaps the old address for the suggested one by plain text
' replacement.
Imports Microsoft.Office.Interop.Excel

Public Class SumRangeRule
    Implements IAuditRule

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "合计范围疑似漏算"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "High"
        End Get
    End Property

    Public Property Enabled As Boolean = True Implements IAuditRule.Enabled

    ''' <summary>
    ''' For each single-column SUM, walks up and down that column from the referenced range. It
    ''' suggests widening the range over adjacent non-blank rows, stopping at a blank cell, another
    ''' SUM, the total's own row, or (walking up) a text cell.
    ''' </summary>
    Public Sub Scan(context As AuditScanContext) Implements IAuditRule.Scan
        Dim formulaA1 = context.FormulaA1
        If formulaA1 Is Nothing Then Return

        Dim rowCount = formulaA1.GetLength(0)
        Dim colCount = formulaA1.GetLength(1)

        For r = 1 To rowCount
            For c = 1 To colCount
                Dim formula = If(formulaA1(r, c), "").ToString()

                If String.IsNullOrWhiteSpace(formula) Then Continue For
                If Not formula.StartsWith("=") Then Continue For

                ' A plain substring test, so "SUM (" with a space qualifies and any formula
                ' containing a SUM call anywhere, such as "=SUM(B2:B5)*2", is processed.
                Dim upper = formula.ToUpperInvariant()

                ' 只扫 SUM 公式
                If Not (upper.Contains("SUM(") OrElse upper.Contains("SUM ")) Then
                    Continue For
                End If

                Dim cell = context.GetCellFromArray(r, c)
                If cell Is Nothing Then Continue For

                Dim refRange As Range = Nothing
                Try
                    ' DirectPrecedents raises an error when the cell has no precedents. The
                    ' swallowed error leaves refRange Nothing and the cell is skipped. Every
                    ' direct precedent counts here, not only the SUM argument.
                    refRange = cell.DirectPrecedents
                Catch
                End Try

                If refRange Is Nothing Then Continue For

                Dim refAddress As String = Nothing
                Try
                    ' Relative A1 text such as "B5:B10". It is later searched for in the formula,
                    ' so a formula written with "$B$5:$B$10" is not marked auto-fixable.
                    refAddress = refRange.Address(False, False, XlReferenceStyle.xlA1)
                Catch
                End Try

                Dim refTopRow As Integer = 0
                Dim refBottomRow As Integer = 0
                Dim refCol As Integer = 0

                Try
                    refTopRow = refRange.Row
                    refBottomRow = refRange.Row + refRange.Rows.Count - 1
                    refCol = refRange.Column
                Catch
                End Try

                ' Zeros here mean one of the reads above failed.
                If refTopRow <= 0 OrElse refBottomRow <= 0 OrElse refCol <= 0 Then Continue For

                ' 第一版先只管单列 SUM，不管横向求和
                Dim refColumnCount As Integer = 0
                Try
                    refColumnCount = refRange.Columns.Count
                Catch
                End Try

                ' Ranges wider than one column are skipped, so horizontal sums are never examined.
                If refColumnCount <> 1 Then Continue For

                ' 真正去源 Range 所在 sheet 上找
                Dim ws As Worksheet = Nothing
                Try
                    ws = cell.Worksheet
                Catch
                End Try

                If ws Is Nothing Then Continue For

                Dim sumRow As Integer = 0
                Try
                    ' If the row cannot be read, sumRow stays 0 and never equals a scanned row,
                    ' which are all at least 1.
                    sumRow = cell.Row
                Catch
                End Try

                ' ===============================
                ' 1) 向上找：检测 SUM 上方是否有遗漏数据行
                ' ===============================
                Dim desiredTopRow As Integer = refTopRow

                ' Row 1 is the upper limit. A zero counts as data; an empty, whitespace or
                ' text value stops the walk.
                For scanRow As Integer = refTopRow - 1 To 1 Step -1
                    ' 如果碰到合计行自身，停止
                    If scanRow = sumRow Then Exit For

                    Dim curVal As Object = Nothing
                    Try
                        ' Value2 gives numbers as Double and text as String, so the TypeOf String
                        ' test below separates headings from figures.
                        curVal = TryCast(CType(ws, _Worksheet).Cells(scanRow, refCol), Range)?.Value2
                    Catch
                    End Try

                    ' 如果上方空白/None/纯格式，停止
                    If curVal Is Nothing OrElse String.IsNullOrWhiteSpace(curVal.ToString()) Then Exit For
                    ' 上方是文本（如表头），停止
                    If TypeOf curVal Is String Then Exit For

                    Dim curFormula As String = ""
                    Try
                        curFormula = If(TryCast(CType(ws, _Worksheet).Cells(scanRow, refCol), Range)?.Formula, "").ToString()
                    Catch
                    End Try

                    ' 如果上方再遇到另一个 SUM 公式行，也停止
                    If curFormula.StartsWith("=") Then
                        Dim up = curFormula.ToUpperInvariant()
                        If up.Contains("SUM(") OrElse up.Contains("SUM ") Then Exit For
                    End If

                    ' 否则把这一行纳入建议范围
                    desiredTopRow = scanRow
                Next

                ' ===============================
                ' 2) 向下找：检测 SUM 下方是否有遗漏数据行
                ' ===============================
                Dim desiredBottomRow As Integer = refBottomRow

                ' The bound 1048576 is Excel's worksheet row limit. A text cell does not end this
                ' walk.
                For scanRow As Integer = refBottomRow + 1 To 1048576
                    ' 如果碰到合计行自身，停止
                    If scanRow = sumRow Then Exit For

                    Dim curVal As Object = Nothing
                    Try
                        curVal = TryCast(CType(ws, _Worksheet).Cells(scanRow, refCol), Range)?.Value2
                    Catch
                    End Try

                    ' 如果下方空白/None，停止
                    If curVal Is Nothing OrElse String.IsNullOrWhiteSpace(curVal.ToString()) Then Exit For

                    Dim curFormula As String = ""
                    Try
                        curFormula = If(TryCast(CType(ws, _Worksheet).Cells(scanRow, refCol), Range)?.Formula, "").ToString()
                    Catch
                    End Try

                    ' 如果下方遇到另一个 SUM 公式行，停止
                    If curFormula.StartsWith("=") Then
                        Dim up = curFormula.ToUpperInvariant()
                        If up.Contains("SUM(") OrElse up.Contains("SUM ") Then Exit For
                    End If

                    ' 否则纳入建议范围
                    desiredBottomRow = scanRow
                Next

                ' ===============================
                ' 3) 如果建议范围比当前范围更大，就报问题
                ' ===============================
                If desiredTopRow < refTopRow OrElse desiredBottomRow > refBottomRow Then
                    Dim suggestedRange As Range = Nothing
                    Try
                        ' A total in B12 holding =SUM(B5:B10), with B4 = 3 and B3 = "Item", gives
                        ' desiredTopRow 4. A blank B11 keeps the bottom at 10, so the suggestion
                        ' is B4:B10 with the head-only message.
                        suggestedRange = CType(ws, _Worksheet).Range(CType(ws, _Worksheet).Cells(desiredTopRow, refCol),
                                                                     CType(ws, _Worksheet).Cells(desiredBottomRow, refCol))
                    Catch
                    End Try

                    If suggestedRange IsNot Nothing Then
                        Dim suggestedAddress As String = ""
                        Try
                            suggestedAddress = suggestedRange.Address(False, False, XlReferenceStyle.xlA1)
                        Catch
                        End Try

                        Dim issueMessage As String = ""
                        If desiredTopRow < refTopRow AndAlso desiredBottomRow > refBottomRow Then
                            issueMessage = "SUM引用范围头部和尾部均有遗漏的明细行"
                        ElseIf desiredTopRow < refTopRow Then
                            issueMessage = "SUM引用范围头部有遗漏的明细行"
                        Else
                            issueMessage = "SUM引用范围尾部有遗漏的明细行"
                        End If

                        ' The auto-fix flag comes from CanAutoFixSumRange. TryAutoFix later works
                        ' from issue.SuggestedAddress and issue.CurrentRefAddress, so the
                        ' addresses passed here must be in relative A1 form.
                        context.AddIssue(
                            DefaultSeverity,
                            Name,
                            cell,
                            issueMessage,
                            "当前范围: " & refAddress & vbCrLf &
                            "建议范围: " & suggestedAddress,
                            CanAutoFixSumRange(cell, refAddress),
                            suggestedAddress,
                            refAddress
                        )
                    End If
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when the cell's formula text contains the current address, compared
    ''' ignoring case. A failed formula read, an empty formula or an empty address gives False.
    ''' </summary>
    Private Function CanAutoFixSumRange(cell As Range, currentRefAddress As String) As Boolean
        If cell Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(currentRefAddress) Then Return False

        Dim oldFormula As String = ""
        Try
            oldFormula = If(cell.Formula, "").ToString()
        Catch
        End Try

        If String.IsNullOrWhiteSpace(oldFormula) Then Return False
        If oldFormula.IndexOf(currentRefAddress, StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Return True
    End Function

    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        If issue Is Nothing OrElse excelApp Is Nothing Then Return False
        If Not issue.CanAutoFix OrElse String.IsNullOrWhiteSpace(issue.SuggestedAddress) Then Return False

        Try
            ' issue.Row and issue.Column are used as sheet coordinates on the worksheet the helper
            ' resolves.
            Dim ws = FormulaAuditExcelHelper.TryGetIssueWorksheet(excelApp, issue)
            If ws Is Nothing Then Return False

            Dim cell = TryCast(CType(ws, _Worksheet).Cells(issue.Row, issue.Column), Range)
            If cell Is Nothing Then Return False

            Dim oldFormula As String = ""
            Try
                ' The formula is read again at fix time, so any edits made after the scan are what
                ' gets rewritten.
                oldFormula = If(cell.Formula, "").ToString()
            Catch
            End Try

            If String.IsNullOrWhiteSpace(oldFormula) Then Return False

            Dim newFormula As String = BuildFixedSumFormula(oldFormula, issue.CurrentRefAddress, issue.SuggestedAddress)
            ' An empty result, including the no-change case, returns False without touching the
            ' cell.
            If String.IsNullOrWhiteSpace(newFormula) Then Return False

            cell.Formula = newFormula

            Try
                ' Recalculates only this cell so the widened total shows at once. A failure here
                ' still counts as a successful fix.
                cell.Calculate()
            Catch
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function BuildFixedSumFormula(oldFormula As String, currentRefAddress As String, suggestedAddress As String) As String
        If String.IsNullOrWhiteSpace(oldFormula) Then Return Nothing
        If String.IsNullOrWhiteSpace(currentRefAddress) Then Return Nothing
        If String.IsNullOrWhiteSpace(suggestedAddress) Then Return Nothing

        Dim newFormula As String = Nothing
        Try
            ' String.Replace is case-sensitive and replaces every occurrence, so "=SUM(B5:B10)"
            ' with B4:B10 suggested gives "=SUM(B4:B10)". A lowercase address passes the
            ' case-insensitive check in CanAutoFixSumRange but is not replaced here.
            newFormula = oldFormula.Replace(currentRefAddress, suggestedAddress)
        Catch
            Return Nothing
        End Try

        If String.IsNullOrWhiteSpace(newFormula) Then Return Nothing
        ' Unchanged text means the address was not found, so Nothing tells the caller there is
        ' nothing to write.
        If String.Equals(newFormula, oldFormula, StringComparison.Ordinal) Then Return Nothing

        Return newFormula
    End Function

End Class
