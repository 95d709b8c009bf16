' Proposes new sheet names from each sheet's "工程名称" cell and keeps them valid and unique within a
' workbook. TryExtractProposedSheetName drives the pipeline: it finds the cell text, cuts out the
' part after the colon and optional delimiter, then sanitizes the result. Each failing stage
' leaves an empty proposal and its own status text. EnsureUniqueSheetName checks a desired name
' against every sheet in the workbook through WorksheetNameExists and adds " (n)" suffixes until
' the name is free. The model classes carry a rule, per-sheet preview rows and result counters,
' and they normalize null strings to empty.
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.批量重命名
''' <summary>
''' 批量重命名规则数据模型
''' </summary>
Public Class BatchRenameRule
    Public Property RuleType As BatchRenameRuleType
    Public Property Delimiter As String

    Public Sub New(ruleType As BatchRenameRuleType, delimiter As String)
        Me.RuleType = ruleType
        ' A null delimiter becomes empty, which turns off delimiter trimming in
        ' TryExtractNameFromText.
        Me.Delimiter = If(delimiter, "")
    End Sub
End Class

''' <summary>
''' 预览项（一个工作表的预期重命名）
''' </summary>
Public Class BatchRenamePreviewItem
    Public Property SheetName As String
    Public Property ProposedName As String
    Public Property StatusText As String
    Public Property SourceText As String

    Public Sub New()
    End Sub

    Public Sub New(sheetName As String, proposedName As String, statusText As String, sourceText As String)
        Me.SheetName = If(sheetName, "")
        Me.ProposedName = If(proposedName, "")
        Me.StatusText = If(statusText, "")
        Me.SourceText = If(sourceText, "")
    End Sub
End Class

''' <summary>
''' 批量重命名执行结果
''' </summary>
Public Class BatchRenameResult
    Public Property RenamedCount As Integer
    Public Property SkippedCount As Integer
    Public Property FailedCount As Integer
    Public ReadOnly Property Messages As List(Of String)

    Public Sub New()
        ' The read-only property is set through its backing field, so Messages is never Nothing on
        ' a new result.
        _Messages = New List(Of String)()
    End Sub
End Class

Public NotInheritable Class BatchRenameService
    ''' <summary>
    ''' The private constructor blocks instantiation; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' 获取指定工作表中第一个包含工程名称文本的单元格，并返回完整的单元格文本
    ''' 先扫描第2行，再搜索整个工作表
    ''' </summary>
    Public Shared Function TryGetFirstEngineeringNameText(ws As Microsoft.Office.Interop.Excel.Worksheet, ByRef cellText As String) As Boolean
        ' Cleared first so that every False return leaves the caller with an empty string.
        cellText = ""
        If ws Is Nothing Then Return False

        Dim foundText As String = ""

        ' 策略1：扫描第2行的第1到200列
        Try
            ' Cells that fail to read are treated as empty, and only columns 1 to 200 of row 2 are
            ' checked before falling back to Find.
            For colIndex As Integer = 1 To 200
                Dim val As Object = Nothing
                Try
                    val = ws.Cells(2, colIndex).Value2
                Catch
                End Try
                If val Is Nothing Then
                    Continue For
                End If
                foundText = val.ToString().Trim()
                ' A cell holding "工程名称" without any colon is passed over and scanning continues.
                If Not String.IsNullOrWhiteSpace(foundText) AndAlso ContainsEngineeringName(foundText) Then
                    cellText = foundText
                    Return True
                End If
            Next
        Catch
        End Try

        ' 策略2：如果在第2行前200列没找到，则把整张工作表搜索一遍
        Dim findRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            ' Searches values for a partial, case-insensitive match, row by row, after A1, so A1
            ' itself is reached only when the search wraps around.
            findRange = ws.Cells.Find(What:="工程名称", After:=ws.Cells(1, 1), LookIn:=Microsoft.Office.Interop.Excel.XlFindLookIn.xlValues, LookAt:=Microsoft.Office.Interop.Excel.XlLookAt.xlPart, SearchOrder:=Microsoft.Office.Interop.Excel.XlSearchOrder.xlByRows, SearchDirection:=Microsoft.Office.Interop.Excel.XlSearchDirection.xlNext, MatchCase:=False)
        Catch
        End Try

        If findRange IsNot Nothing Then
            Dim firstAddress As String = ""
            Try
                ' The first hit's address marks where FindNext cycles back, which ends the loop.
                firstAddress = findRange.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
            Catch
            End Try
            Dim maxIter As Integer = 0
            Do
                maxIter += 1
                ' A hard cap on iterations so the loop cannot run forever even if the wrap address
                ' is never matched.
                If maxIter > 5000 Then Exit Do

                Dim fval As Object = Nothing
                Try
                    fval = findRange.Value2
                Catch
                End Try
                If fval IsNot Nothing Then
                    Dim ftext As String = fval.ToString().Trim()
                    If ContainsEngineeringName(ftext) Then
                        cellText = ftext
                        Return True
                    End If
                End If

                Dim nextRange As Microsoft.Office.Interop.Excel.Range = Nothing
                Try
                    nextRange = ws.Cells.FindNext(findRange)
                Catch
                End Try

                findRange = nextRange
                If findRange Is Nothing Then Exit Do

                Dim addr As String = ""
                Try
                    addr = findRange.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
                Catch
                End Try
                ' If the first address could not be read, only the first hit is examined.
                If String.IsNullOrWhiteSpace(firstAddress) OrElse String.Equals(addr, firstAddress, StringComparison.OrdinalIgnoreCase) Then
                    Exit Do
                End If
            Loop
        End If

        Return False
    End Function

    ''' <summary>判断文本是否包含“工程名称”且其后面有冒号分隔符（中文或英文）</summary>
    Private Shared Function ContainsEngineeringName(text As String) As Boolean
        ' Example: "工程名称：某大厦" passes, while a bare "工程名称" fails because it has no colon.
        If String.IsNullOrWhiteSpace(text) Then Return False

        ' 必须包含“工程名称”
        If text.IndexOf("工程名称", StringComparison.OrdinalIgnoreCase) < 0 Then Return False

        ' 必须也要有一个冒号，不仅是一个光秃秃的“工程名称”
        If text.IndexOf(":", StringComparison.OrdinalIgnoreCase) < 0 AndAlso text.IndexOf("：", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' sourceText is filled as soon as a cell is found, so a "解析失败" or "提取结果为空" row still shows the
    ''' text that was used.
    ''' </summary>
    Public Shared Function TryExtractProposedSheetName(ws As Microsoft.Office.Interop.Excel.Worksheet, rule As BatchRenameRule, ByRef proposedName As String, ByRef sourceText As String, ByRef statusText As String) As Boolean
        proposedName = ""
        sourceText = ""
        statusText = ""

        If ws Is Nothing Then
            statusText = "工作表无效"
            Return False
        End If

        Dim cellValue As String = ""

        If Not TryGetFirstEngineeringNameText(ws, cellValue) Then
            statusText = "未找到工程名称"
            Return False
        End If

        sourceText = cellValue

        Dim extracted As String = ""
        If Not TryExtractNameFromText(cellValue, rule, extracted) Then
            statusText = "解析失败"
            Return False
        End If

        ' Sanitizing can empty a non-empty extraction; for example, "???" becomes "", which is
        ' reported separately from a parse failure.
        extracted = SanitizeSheetName(extracted)
        If String.IsNullOrWhiteSpace(extracted) Then
            statusText = "提取结果为空"
            Return False
        End If

        proposedName = extracted
        statusText = "可重命名"
        Return True
    End Function

    Public Shared Function TryExtractNameFromText(text As String, rule As BatchRenameRule, ByRef extracted As String) As Boolean
        extracted = ""
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        ' The full-width colon wins even when an ASCII colon appears earlier: "A:B：C" yields "C".
        Dim colonIndex As Integer = text.IndexOf("：", StringComparison.OrdinalIgnoreCase)
        If colonIndex < 0 Then
            colonIndex = text.IndexOf(":", StringComparison.OrdinalIgnoreCase)
        End If

        If colonIndex < 0 Then
            Return False
        End If

        Dim after As String = ""
        Try
            after = text.Substring(colonIndex + 1)
        Catch
            Return False
        End Try

        after = If(after, "").Trim()
        If after.Length = 0 Then
            Return False
        End If

        Dim delimiter As String = ""
        If rule IsNot Nothing Then
            delimiter = If(rule.Delimiter, "")
        End If
        delimiter = If(delimiter, "")

        If delimiter.Length > 0 Then
            Dim matchIndex As Integer = GetDelimiterMatchIndex(after, rule, delimiter)
            ' A delimiter found only at the very end is ignored. For example, with "-", "XX项目-一标段"
            ' becomes "一标段", but "XX项目-" stays whole.
            If matchIndex >= 0 AndAlso matchIndex + delimiter.Length < after.Length Then
                after = after.Substring(matchIndex + delimiter.Length)
            End If
        End If

        Dim cleaned As String = after
        ' The delimiter is applied before this cut, so it may match on a later line of a
        ' multi-line cell; only the first line of what remains is kept.
        Dim newlineIndex As Integer = cleaned.IndexOfAny(New Char() {ChrW(13), ChrW(10)})
        If newlineIndex >= 0 Then
            cleaned = cleaned.Substring(0, newlineIndex)
        End If

        extracted = cleaned.Trim()
        Return extracted.Length > 0
    End Function

    Private Shared Function GetDelimiterMatchIndex(text As String, rule As BatchRenameRule, delimiter As String) As Integer
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(delimiter) Then
            Return -1
        End If

        Dim requireFirst As Boolean = False
        Try
            If rule IsNot Nothing Then
                ' The SiWeiEr rule splits at the first occurrence of the delimiter; every other
                ' rule splits at the last.
                requireFirst = (rule.RuleType = BatchRenameRuleType.SiWeiEr)
            End If
        Catch
        End Try

        Try
            If requireFirst Then
                Return text.IndexOf(delimiter, StringComparison.Ordinal)
            End If

            Return text.LastIndexOf(delimiter, StringComparison.Ordinal)
        Catch
            Return -1
        End Try
    End Function

    Public Shared Function SanitizeSheetName(name As String) As String
        If name Is Nothing Then Return ""
        Dim s As String = name.Trim()
        If s.Length = 0 Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In s
            Select Case ch
                ' These characters are not allowed in Excel sheet names, and characters below code
                ' 32 are dropped as well.
                Case ":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c
                    Continue For
            End Select

            Dim code As Integer = AscW(ch)
            If code >= 32 Then
                sb.Append(ch)
            End If
        Next

        s = sb.ToString().Trim()
        If s.Length = 0 Then Return ""

        ' Excel limits sheet names to 31 characters, so longer results are truncated rather than
        ' rejected.
        If s.Length > 31 Then
            s = s.Substring(0, 31)
        End If

        Return s
    End Function

    ''' <summary>
    ''' ignoreName lets a sheet keep its own current name without counting as a collision with
    ''' itself.
    ''' </summary>
    Public Shared Function EnsureUniqueSheetName(wb As Microsoft.Office.Interop.Excel.Workbook, desiredName As String, Optional ignoreName As String = Nothing) As String
        Dim baseName As String = If(desiredName, "").Trim()
        If baseName.Length = 0 Then
            baseName = "Sheet"
        End If

        baseName = SanitizeSheetName(baseName)
        ' Input made only of forbidden characters sanitizes to empty and also falls back to
        ' "Sheet".
        If baseName.Length = 0 Then baseName = "Sheet"

        If Not WorksheetNameExists(wb, baseName, ignoreName) Then
            Return baseName
        End If

        Dim i As Integer = 2
        Do While i <= 999
            Dim suffix As String = " (" & i.ToString() & ")"
            ' The base is shortened so that the base plus suffix fits in 31 characters. For
            ' example, " (2)" leaves 27 characters and " (100)" leaves 25.
            Dim maxBaseLen As Integer = 31 - suffix.Length

            Dim candidateBase As String = baseName
            If candidateBase.Length > maxBaseLen Then
                candidateBase = candidateBase.Substring(0, Math.Max(0, maxBaseLen))
            End If

            Dim candidate As String = candidateBase & suffix
            candidate = candidate.Trim()
            If candidate.Length > 31 Then
                candidate = candidate.Substring(0, 31)
            End If

            If Not WorksheetNameExists(wb, candidate, ignoreName) Then
                Return candidate
            End If

            i += 1
        Loop

        ' Reached only when every suffix from (2) to (999) is already taken; the base name is then
        ' returned without a suffix.
        Return baseName.Substring(0, Math.Min(31, baseName.Length))
    End Function

    Private Shared Function WorksheetNameExists(wb As Microsoft.Office.Interop.Excel.Workbook, name As String, ignoreName As String) As Boolean
        ' A missing workbook or a blank name counts as not existing.
        If wb Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(name) Then Return False

        ' If enumerating the sheets fails, the name is reported as free. Comparison ignores case
        ' because Excel treats sheet names that way.
        Try
            For Each obj As Object In wb.Sheets
                If obj Is Nothing Then Continue For
                Dim wsName As String = ""
                Try
                    ' Chart sheets share the name space with worksheets, so every sheet's name is read.
                    wsName = CStr(CallByName(obj, "Name", CallType.Get))
                Catch
                    wsName = ""
                End Try
                If String.IsNullOrWhiteSpace(wsName) Then Continue For
                If Not String.IsNullOrWhiteSpace(ignoreName) AndAlso String.Equals(wsName, ignoreName, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                If String.Equals(wsName, name, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function
End Class
End Namespace
