' Flags formula cells whose text still holds literal numbers once quoted strings and cell
' references are stripped. Scan reads the context's A1 formula array cell by cell, cleans each
' body with regex replacements, matches leftover digits with NumberInFormulaPattern, and filters
' them through SafeNumbers and a comma-argument exception. Each cell with at least one leftover
' number yields one issue, marked as not auto-fixable.
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel

Public Class HardcodedNumberRule
    Implements IAuditRule

    ''' <summary>
    ''' Exact-text whitelist compared ordinally, so "1.0" or "01" does not count as "1".
    ''' </summary>
    Private Shared ReadOnly SafeNumbers As New HashSet(Of String)(StringComparer.Ordinal) From {
        "0", "1", "2", "3", "10", "100", "1000", "1000000"
    }

    ''' <summary>
    ''' A match cannot begin right after a letter or "$". The captured text never carries a sign, so
    ''' "-5" is read as "5".
    ''' </summary>
    Private Shared ReadOnly NumberInFormulaPattern As New Regex("(?<![A-Za-z$])(\d+\.?\d*)", RegexOptions.Compiled)

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "硬编码数字"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "Medium"
        End Get
    End Property

    Public Property Enabled As Boolean = True Implements IAuditRule.Enabled

    Public Sub Scan(context As AuditScanContext) Implements IAuditRule.Scan
        Dim formulaA1 = context.FormulaA1
        If formulaA1 Is Nothing Then Return

        Dim rowCount = formulaA1.GetLength(0)
        Dim colCount = formulaA1.GetLength(1)

        For r = 1 To rowCount
            For c = 1 To colCount
                Dim formula = If(formulaA1(r, c), "").ToString()
                If String.IsNullOrWhiteSpace(formula) OrElse Not formula.StartsWith("=") Then Continue For

                Dim body = formula.Substring(1)
                ' Quoted text goes first, so digits inside string literals such as "Q3" are never
                ' reported.
                body = Regex.Replace(body, """[^""]*""", "")
                ' Drops single-cell references with an optional sheet prefix, quoted with doubled
                ' apostrophes or bare and possibly CJK, so row numbers in refs like Sheet1!$B$12
                ' are not counted.
                body = Regex.Replace(body, "('(?:[^']|'')+'!|[A-Za-z0-9_.\u4e00-\u9fff]+!)?[$]?[A-Z]{1,3}[$]?\d+", "", RegexOptions.IgnoreCase)
                body = Regex.Replace(body, "[$]?[A-Z]{1,3}[$]?\d+:[$]?[A-Z]{1,3}[$]?\d+", "", RegexOptions.IgnoreCase)

                Dim matches = NumberInFormulaPattern.Matches(body)
                Dim suspiciousNumbers As New List(Of String)

                For Each m As Match In matches
                    Dim numberText = m.Value
                    If SafeNumbers.Contains(numberText) Then Continue For

                    Dim matchIndex = m.Index
                    ' "ROUND(B2,4)" leaves "ROUND(,4)". The 4 is a whole number of at most 10
                    ' after a comma, so it is skipped, while "1.5" or "12" in that spot is still
                    ' reported.
                    If matchIndex > 0 AndAlso body(matchIndex - 1) = ","c Then
                        Dim parsedNumber As Double = 0
                        If Double.TryParse(numberText, parsedNumber) AndAlso parsedNumber >= -10 AndAlso parsedNumber <= 10 AndAlso Math.Floor(parsedNumber) = parsedNumber Then
                            Continue For
                        End If
                    End If

                    suspiciousNumbers.Add(numberText)
                Next

                ' "=B2*1.17+C2*1.17" leaves "*1.17+*1.17", so the single issue lists "1.17, 1.17"
                ' because duplicates are not merged.
                If suspiciousNumbers.Count > 0 Then
                    context.AddIssue(
                        DefaultSeverity,
                        Name,
                        context.GetCellFromArray(r, c),
                        "公式中包含硬编码数字: " & String.Join(", ", suspiciousNumbers),
                        "建议将硬编码数字改为单元格引用，便于审计和维护" & vbCrLf &
                        "原公式: " & formula,
                        False,
                        Nothing,
                        Nothing
                    )
                End If
            Next
        Next
    End Sub

    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function

End Class
