' Finds formulas whose structure differs from the prevailing formula in their column. Scan reads
' the R1C1 formula array and rewrites each formula's absolute row and column numbers as offsets
' from the cell's sheet position through NormalizeR1C1. It counts each rewritten text per column
' and reports rare variants once one pattern clearly dominates. Sheet positions come from
' context.Range, so the array is taken to start at that range's top-left cell.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel

Public Class OutlierFormulaRule
    Implements IAuditRule

    ''' <summary>
    ''' Matches an absolute row such as "R5C". Relative rows are written "R[-1]C" and are left
    ''' untouched.
    ''' </summary>
    Private Shared ReadOnly AbsRowPattern As New Regex("R(\d+)C", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches an absolute column such as "C3". The lookahead rejects a match followed by "[" or a
    ''' digit, so the digit run cannot be cut short and a relative "C[2]" is skipped.
    ''' </summary>
    Private Shared ReadOnly AbsColPattern As New Regex("C(\d+)(?![[\d])", RegexOptions.Compiled)

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "同列公式离群"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "Medium"
        End Get
    End Property

    Public Property Enabled As Boolean = True Implements IAuditRule.Enabled

    ''' <summary>将 R1C1 公式中的绝对行号/列号转为相对偏移，使不同行可比较</summary>
    Private Shared Function NormalizeR1C1(formula As String, cellRow As Integer, cellCol As Integer) As String
        ' Rows are rewritten first. At sheet row 10, column 3, "=R5C3*2" becomes "=R[-5]C3*2". The
        ' column pass then turns "C3" into "C", giving "=R[-5]C*2".
        Dim result = AbsRowPattern.Replace(formula, Function(m)
                                                        Dim targetRow = Integer.Parse(m.Groups(1).Value)
                                                        Dim delta = targetRow - cellRow
                                                        If delta = 0 Then Return "RC"
                                                        Return "R[" & delta & "]C"
                                                    End Function)

        result = AbsColPattern.Replace(result, Function(m)
                                                   Dim targetCol = Integer.Parse(m.Groups(1).Value)
                                                   Dim delta = targetCol - cellCol
                                                   If delta = 0 Then Return "C"
                                                   Return "C[" & delta & "]"
                                               End Function)

        Return result
    End Function

    Public Sub Scan(context As AuditScanContext) Implements IAuditRule.Scan
        Dim r1c1Array = context.FormulaR1C1
        If r1c1Array Is Nothing Then Return

        Dim rowCount = r1c1Array.GetLength(0)
        Dim colCount = r1c1Array.GetLength(1)

        ' 获取当前块在工作表中的起始行号（1-based）
        Dim sheetTopRow As Integer = 0
        Dim sheetLeftCol As Integer = 0
        ' If either position cannot be read, the whole scan ends, since every offset would depend
        ' on it.
        Try
            sheetTopRow = context.Range.Row
        Catch
            Return
        End Try
        Try
            sheetLeftCol = context.Range.Column
        Catch
            Return
        End Try

        For c = 1 To colCount
            ' 第一遍：统计每种归一化后的 R1C1 公式出现次数
            Dim formulaCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            ' 记录每个行索引对应的归一化 R1C1
            Dim rowNormalized As New Dictionary(Of Integer, String)()

            For r = 1 To rowCount
                Dim r1c1 = If(r1c1Array(r, c), "").ToString()
                If String.IsNullOrWhiteSpace(r1c1) OrElse Not r1c1.StartsWith("=") Then Continue For

                ' Array indices start at 1, hence the -1 when converting to sheet row and column.
                Dim absoluteRow = sheetTopRow + r - 1
                Dim absoluteCol = sheetLeftCol + c - 1
                Dim normalized = NormalizeR1C1(r1c1, absoluteRow, absoluteCol)

                ' Only formula rows get an entry, which lets the second pass skip blanks and
                ' constants.
                rowNormalized(r) = normalized
                Dim currentCount As Integer = 0
                If Not formulaCounts.TryGetValue(normalized, currentCount) Then currentCount = 0
                formulaCounts(normalized) = currentCount + 1
            Next

            ' 第二遍：找出多数公式，标记不一致的行
            ' 只有当列内公式模式 > 1 种时才有意义（单一模式不可能有离群）
            If formulaCounts.Count <= 1 Then Continue For

            ' 找到最常见的公式
            Dim dominantFormula As String = Nothing
            Dim dominantCount As Integer = 0
            Dim totalFormulaRows As Integer = 0

            ' The comparison is a strict >, so on a tie the pattern reached first in enumeration
            ' stays dominant.
            For Each kvp In formulaCounts
                totalFormulaRows += kvp.Value
                If kvp.Value > dominantCount Then
                    dominantCount = kvp.Value
                    dominantFormula = kvp.Key
                End If
            Next

            ' 多数公式必须足够多，否则不报（公式行至少 6 行且多数公式至少 5 行）
            If totalFormulaRows < 6 OrElse dominantFormula Is Nothing OrElse dominantCount < 5 Then Continue For

            ' Seven formula rows with six of one pattern report the odd row. Five of one pattern
            ' and three of another report nothing, because a pattern seen more than twice is never
            ' flagged.
            For r = 1 To rowCount
                Dim normalized As String = Nothing
                If rowNormalized.TryGetValue(r, normalized) Then
                    ' 只有当前行出现次数 <= 2 且不是最多数公式时才报
                    Dim cellCount As Integer = 0
                    If formulaCounts.TryGetValue(normalized, cellCount) AndAlso cellCount <= 2 Then
                        If Not String.Equals(normalized, dominantFormula, StringComparison.Ordinal) Then
                            ' The detail shows the dominant pattern in normalized form but the
                            ' current formula as stored, so absolute references look different in
                            ' the two lines.
                            Dim currentR1C1 = If(r1c1Array(r, c), "").ToString()
                            context.AddIssue(
                                DefaultSeverity,
                                Name,
                                context.GetCellFromArray(r, c),
                                "该单元格公式结构与同列大多数不一致，疑似错链",
                                "多数模式(R1C1): " & dominantFormula & vbCrLf &
                                "当前(R1C1): " & currentR1C1,
                                False,
                                Nothing,
                                Nothing
                            )
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function

End Class
