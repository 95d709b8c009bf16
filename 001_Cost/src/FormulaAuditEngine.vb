' Runs a list of audit rules over Excel ranges and gathers what they find into a single issue
' list. It can then hand each auto-fixable issue back to the rule with the same name, and write
' all issues to a new report sheet. The default rules are built once and copied out on request.
' ScanRanges gives each range a fresh AuditScanContext, but every context shares the same issue
' list, and the running issue number is carried from one range to the next. Small helpers parse
' the delimited sheet-name rules and convert column letters to numbers.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Public NotInheritable Class FormulaAuditEngine

    ''' <summary>
    ''' Built once when the type is first used. Callers get list copies, but the rule objects inside
    ''' are shared between them.
    ''' </summary>
    Private Shared ReadOnly _defaultRules As List(Of IAuditRule) = CreateDefaultRules()

    Private Shared Function CreateDefaultRules() As List(Of IAuditRule)
        ' ScanRanges runs the rules on each range in the order they are added here.
        Dim rules As New List(Of IAuditRule)
        rules.Add(New RefErrorRule())
        rules.Add(New ValueErrorRule())
        rules.Add(New ExternalLinkRule())
        rules.Add(New SumRangeRule())
        rules.Add(New ColumnValueCheckRule("损耗率", "ColLossRate", True))
        rules.Add(New ColumnValueCheckRule("主材单价（含税）", "ColMaterialPrice", True))
        rules.Add(New ColumnValueCheckRule("其他费用单价", "ColOtherPrice", True))
        rules.Add(New ColumnValueCheckRule("主材合计", "ColMaterialTotal", True))
        rules.Add(New ColumnValueCheckRule("其他费用合计", "ColOtherTotal", True))
        rules.Add(New ColumnValueCheckRule("合价", "ColTotal", True))
        rules.Add(New ColumnValueCheckRule("品牌", "ColBrand", False))
        rules.Add(New UnitPriceConsistencyRule())
        rules.Add(New ColumnFormulaCheckRule(
            "全费用综合单价公式",
            "ColUnitPrice",
            {"ColLossRate", "ColMaterialPrice"},
            "损耗率*主材单价(含税)+其他费用单价",
            "ColOtherPrice"))
        rules.Add(New ColumnFormulaCheckRule(
            "主材合计公式",
            "ColMaterialTotal",
            {"ColTotalQty", "ColLossRate", "ColMaterialPrice"},
            "合计工程量*损耗率*主材单价",
            Nothing))
        rules.Add(New ColumnFormulaCheckRule(
            "其他费用合计公式",
            "ColOtherTotal",
            {"ColTotalQty", "ColOtherPrice"},
            "合计工程量*其他费用单价",
            Nothing))
        rules.Add(New ColumnFormulaCheckRule(
            "合价公式",
            "ColTotal",
            {"ColTotalQty", "ColUnitPrice"},
            "合计工程量*全费用综合单价",
            Nothing))
        Return rules
    End Function

    Public Shared Function GetDefaultRules() As List(Of IAuditRule)
        ' A new list, so adding, removing or reordering rules does not change the shared default
        ' set.
        Return New List(Of IAuditRule)(_defaultRules)
    End Function

    Public Shared Function ScanRanges(excelApp As Excel.Application, targetRanges As List(Of Excel.Range),
                                      rules As List(Of IAuditRule),
                                      totalSheetRules As List(Of String),
                                      progressCallback As Action(Of String),
                                      columnMapping As AuditColumnMapping) As List(Of FormulaAuditIssueRow)
        ' Passes no UI callback and forwards everything else to the full overload.
        Return ScanRanges(excelApp, targetRanges, rules, totalSheetRules, progressCallback, Nothing, columnMapping)
    End Function

    Public Shared Function ScanRanges(excelApp As Excel.Application, targetRanges As List(Of Excel.Range),
                                      rules As List(Of IAuditRule),
                                      totalSheetRules As List(Of String),
                                      Optional progressCallback As Action(Of String) = Nothing,
                                      Optional progressUiCallback As Action(Of String, Integer) = Nothing,
                                      Optional columnMapping As AuditColumnMapping = Nothing) As List(Of FormulaAuditIssueRow)
        Dim issues As New List(Of FormulaAuditIssueRow)()
        Dim issueIndex As Integer = 1
        Dim rangeStep As Integer = 0
        ' rangeStep counts only non-null ranges, while the total shown is targetRanges.Count, so a
        ' Nothing entry means the counter never reaches the total.
        For Each rng As Excel.Range In targetRanges
            If rng Is Nothing Then
                Continue For
            End If
            rangeStep += 1
            Dim wsName As String = ""
            Try
                ' If the worksheet or its name cannot be read, the name stays empty and scanning
                ' goes on.
                wsName = TryCast(rng.Worksheet, Excel._Worksheet)?.Name
                wsName = If(wsName, "")
            Catch
            End Try
            If progressCallback IsNot Nothing Then
                progressCallback("扫描中: " & wsName & " (" & rangeStep & "/" & targetRanges.Count & ")")
            End If
            If progressUiCallback IsNot Nothing Then
                ' Percent before scanning is (step−1)/count×95, clamped to 1–95. With 4 ranges,
                ' step 1 gives 0, which is raised to 1, and step 3 gives 47.5, which CInt rounds
                ' to 48.
                Dim uiPercent As Integer = CInt(Math.Min(95, Math.Max(1, ((rangeStep - 1) / CDbl(Math.Max(1, targetRanges.Count))) * 95)))
                progressUiCallback("Scanning " & wsName & " (" & rangeStep & "/" & targetRanges.Count & ")", uiPercent)
            End If

            Dim ctx As New AuditScanContext()
            ctx.ExcelApp = excelApp
            ctx.Range = rng
            ctx.Issues = issues
            ctx.IssueIndex = issueIndex
            ctx.TotalSheetRules = totalSheetRules
            ctx.ColumnMapping = columnMapping

            For Each rule As IAuditRule In rules
                If Not rule.Enabled Then
                    Continue For
                End If
                Try
                    ' The category is set on the shared context before each Scan. Value-check and
                    ' unit-price consistency rules get the data-check label, and every other rule
                    ' gets the formula-check label.
                    If TypeOf rule Is ColumnValueCheckRule OrElse TypeOf rule Is UnitPriceConsistencyRule Then
                        ctx.CategoryName = "数据检查"
                    Else
                        ctx.CategoryName = "公式体检"
                    End If
                    ' A failing rule is skipped, so the other rules and the remaining ranges still
                    ' run. Any issues it added to the shared list before failing are kept.
                    rule.Scan(ctx)
                Catch ex As Exception
                    ' Force continue: move to next rule.
                End Try
            Next
            ' Takes whatever number the rules left in the context, so issue numbers keep counting
            ' across ranges instead of restarting at 1.
            issueIndex = ctx.IssueIndex
            If progressUiCallback IsNot Nothing Then
                ' Percent after scanning is step/count×95, so the last range reports 95 and leaves
                ' the rest of the bar to the caller.
                Dim uiPercent As Integer = CInt(Math.Min(95, Math.Max(1, (rangeStep / CDbl(Math.Max(1, targetRanges.Count))) * 95)))
                progressUiCallback("Scanned " & wsName & " (" & rangeStep & "/" & targetRanges.Count & ")", uiPercent)
            End If
        Next
        Return issues
    End Function

    Public Shared Function AutoFix(excelApp As Excel.Application, issues As List(Of FormulaAuditIssueRow), rules As List(Of IAuditRule)) As Tuple(Of Integer, Integer)
        Dim fixedCount As Integer = 0
        Dim skippedCount As Integer = 0
        ' Names match case-insensitively. When two rules share a name, the first one in the list
        ' is used.
        Dim ruleMap As New Dictionary(Of String, IAuditRule)(StringComparer.OrdinalIgnoreCase)
        For Each rule As IAuditRule In rules
            If Not ruleMap.ContainsKey(rule.Name) Then
                ruleMap(rule.Name) = rule
            End If
        Next
        For Each item As FormulaAuditIssueRow In issues
            If item Is Nothing OrElse Not item.CanAutoFix Then
                Continue For
            End If
            Dim rule As IAuditRule = Nothing
            ' An issue whose rule is not in the given list counts as skipped. So does a fix that
            ' returns False or throws.
            If Not ruleMap.TryGetValue(item.RuleName, rule) Then
                skippedCount += 1
                Continue For
            End If
            Try
                If rule.TryAutoFix(item, excelApp) Then
                    fixedCount += 1
                Else
                    skippedCount += 1
                End If
            Catch ex As Exception
                skippedCount += 1
            End Try
        Next
        ' Item1 is the fixed count and Item2 the skipped count. Issues that are Nothing or not
        ' auto-fixable are counted in neither.
        Return Tuple.Create(fixedCount, skippedCount)
    End Function

    Public Shared Sub ExportReport(excelApp As Excel.Application, issues As List(Of FormulaAuditIssueRow))
        If excelApp Is Nothing OrElse issues Is Nothing OrElse issues.Count = 0 Then
            Return
        End If
        Dim book As Excel.Workbook = Nothing
        Try
            book = excelApp.ActiveWorkbook
        Catch
        End Try
        If book Is Nothing Then
            Return
        End If
        Dim sheet As Excel.Worksheet = Nothing
        Try
            ' Setting the name fails if a sheet with that name already exists. The catch then
            ' retries with an HHmmss time suffix. If Add itself failed, sheet stays Nothing and
            ' the method returns.
            sheet = TryCast(book.Worksheets.Add(), Excel.Worksheet)
            sheet.Name = "项目体检报告"
        Catch
            Try
                If sheet IsNot Nothing Then
                    ' If the suffixed name also fails, the sheet keeps the default name Excel gave
                    ' it.
                    sheet.Name = "项目体检报告_" & DateTime.Now.ToString("HHmmss")
                End If
            Catch ex As Exception
            End Try
        End Try
        If sheet Is Nothing Then
            Return
        End If

        Try
            sheet.Cells(1, 1).Value2 = "序号"
            sheet.Cells(1, 2).Value2 = "检查类别"
            sheet.Cells(1, 3).Value2 = "级别"
            sheet.Cells(1, 4).Value2 = "规则"
            sheet.Cells(1, 5).Value2 = "工作表"
            sheet.Cells(1, 6).Value2 = "单元格"
            sheet.Cells(1, 7).Value2 = "说明"
            sheet.Cells(1, 8).Value2 = "公式"
            sheet.Cells(1, 9).Value2 = "详情"
            sheet.Cells(1, 10).Value2 = "可修复"
            Try
                ' A1:J1 covers exactly the ten header cells written above.
                Dim hdr As Excel.Range = sheet.Range("A1:J1")
                hdr.Font.Bold = True
                hdr.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(248, 248, 248))
            Catch
            End Try

            For i As Integer = 0 To issues.Count - 1
                Dim item As FormulaAuditIssueRow = issues(i)
                ' Row 1 holds the header, so issue i goes on row i+2.
                Dim r As Integer = i + 2
                sheet.Cells(r, 1).Value2 = item.Index
                sheet.Cells(r, 2).Value2 = If(item.Category, "")
                sheet.Cells(r, 3).Value2 = item.Severity
                sheet.Cells(r, 4).Value2 = item.RuleName
                sheet.Cells(r, 5).Value2 = item.WorksheetName
                sheet.Cells(r, 6).Value2 = item.Address
                sheet.Cells(r, 7).Value2 = item.Summary
                ' The leading apostrophe makes Excel store the formula as literal text instead of
                ' evaluating it in the report.
                sheet.Cells(r, 8).Value2 = "'" & item.Formula
                sheet.Cells(r, 9).Value2 = item.Detail
                sheet.Cells(r, 10).Value2 = If(item.CanAutoFix, "是", "否")
                ' Rows with High severity are tinted across all ten columns.
                If String.Equals(item.Severity, "High", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        sheet.Range("A" & r & ":J" & r).Interior.Color = ColorTranslator.ToOle(Color.FromArgb(255, 235, 235))
                    Catch
                    End Try
                End If
            Next

            Try
                sheet.Columns.AutoFit()
            Catch
            End Try
            Try
                DirectCast(sheet, Excel._Worksheet).Activate()
            Catch
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive substring match. For example, the rule "total" matches "Sheet Total 2".
    ''' Empty rule entries are skipped, because IndexOf("") returns 0 and would match every sheet.
    ''' </summary>
    Public Shared Function IsTotalSheetName(sheetName As String, rules As List(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(sheetName) OrElse rules Is Nothing OrElse rules.Count = 0 Then
            Return False
        End If
        For Each r As String In rules
            If r.Length = 0 Then
                Continue For
            End If
            If sheetName.IndexOf(r, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function ParseRules(text As String) As List(Of String)
        Dim list As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then
            Return list
        End If
        ' Both ASCII and full-width commas and semicolons work as separators. For example, "A，
        ' B;;" gives ["A", "B"].
        Dim separators(3) As Char
        separators(0) = ","c
        separators(1) = "，"c
        separators(2) = ";"c
        separators(3) = "；"c
        Dim parts() As String = text.Split(separators, StringSplitOptions.RemoveEmptyEntries)
        For Each part As String In parts
            Dim p As String = part.Trim()
            If p.Length > 0 Then
                list.Add(p)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Counts in base 26 with no zero digit: "A"=1, "Z"=26, "AA"=27, "AB"=28. Blank input, or any
    ''' character outside A–Z after upper-casing, gives 0.
    ''' </summary>
    Public Shared Function ColumnLetterToIndex(letter As String) As Integer
        If String.IsNullOrWhiteSpace(letter) Then
            Return 0
        End If
        letter = letter.Trim().ToUpper()
        Dim idx As Integer = 0
        For Each ch As Char In letter
            If ch < "A"c OrElse ch > "Z"c Then
                Return 0
            End If
            idx = idx * 26 + (Asc(ch) - 65 + 1)
        Next
        Return idx
    End Function

End Class
