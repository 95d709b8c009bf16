' Exports and imports the Chinese–English term workbook. Export writes an instruction sheet plus a
' data sheet whose header row is followed by the pairs currently loaded from the store. Import
' reads that data sheet back and finds the header row by its Chinese and English columns. It
' validates every non-blank row, collapses duplicate Chinese terms so the last row wins, and hands
' the result to the store. Any invalid row throws a message with its row number before the store
' is called, so a bad file imports nothing.
Imports Cost.零星工具箱.通用
Imports System.Globalization

Namespace 零星工具箱.翻译
Public NotInheritable Class TranslateTermTemplateService
    Private Const DataSheetName As String = "中英词库"

    Private Sub New()
    End Sub

    Public Shared Sub ExportTemplate(savePath As String)
        If String.IsNullOrWhiteSpace(savePath) Then
            Throw New ArgumentException("未指定模板保存路径。", "savePath")
        End If

        Dim instructionsSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet()
        instructionsSheet.Name = "导入说明"
        instructionsSheet.BoldRowIndexes.Add(1)
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("中英专业词库导入说明"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow(""))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("1. 仅修改【中英词库】工作表，不要删除第一行表头。"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("2. 必填列：中文、英文；同一个中文术语重复时，以最后一行为准。"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("3. 优先级范围为 1-1000，数值越大越优先；留空时使用 100。"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("4. 启用列支持：是/否、1/0、true/false；留空时默认启用。"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("5. 导入采用新增或更新方式，不会删除模板中未出现的现有术语。"))
        instructionsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("6. 每条记录会自动用于中文→英文及英文→中文两个翻译方向。"))
        instructionsSheet.ColumnWidths.Add(78.0)

        Dim termsSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet()
        termsSheet.Name = DataSheetName
        termsSheet.BoldRowIndexes.Add(1)
        ' These header texts are aliases that BuildHeaderMap recognises, so an exported file can
        ' be imported again unchanged.
        termsSheet.Rows.Add(TranslateTermTemplateService.CreateRow("中文", "英文", "分类", "优先级", "启用"))
        termsSheet.ColumnWidths.Add(30.0)
        termsSheet.ColumnWidths.Add(42.0)
        termsSheet.ColumnWidths.Add(18.0)
        termsSheet.ColumnWidths.Add(12.0)
        termsSheet.ColumnWidths.Add(10.0)

        For Each item As TranslateTerm In TranslateTermStore.LoadChineseEnglishPairs()
            ' Priority is written with the invariant culture and enabled as 是/否, matching what
            ' ImportTemplate's parser and ParseEnabled accept.
            termsSheet.Rows.Add(TranslateTermTemplateService.CreateRow(item.SourceText, item.TargetText, item.Category, item.Priority.ToString(CultureInfo.InvariantCulture), If(item.IsEnabled, "是", "否")))
        Next

        OpenXmlWorkbookTableHelper.ExportWorkbook(savePath, New OpenXmlWorkbookTableHelper.WorkbookSheet() {instructionsSheet, termsSheet})
    End Sub

    Public Shared Function ImportTemplate(filePath As String) As TranslateTermImportResult
        Dim table = OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, New String() {DataSheetName})
        Dim headerRow = TranslateTermTemplateService.FindHeaderRow(table)
        If headerRow < 0 Then
            Throw New InvalidOperationException("未找到词库表头，请使用插件下载的模板并保留【中文】和【英文】列。")
        End If
        Dim invariantCulture As CultureInfo = CultureInfo.InvariantCulture

        Dim columnIndexMap = TranslateTermTemplateService.BuildHeaderMap(table(headerRow))
        Dim termsByChinese As Dictionary(Of String, TranslateTerm) = New Dictionary(Of String, TranslateTerm)(StringComparer.OrdinalIgnoreCase)

        ' Row numbers in messages are i + 1, so table index 0 is reported as row 1.
        For i = headerRow + 1 To table.Count - 1
            Dim row = table(i)
            If Not TranslateTermTemplateService.IsRowEmpty(row) Then
                Dim chineseText As String = TranslateTermTemplateService.GetCell(row, columnIndexMap, "chinese").Trim()
                Dim englishText As String = TranslateTermTemplateService.GetCell(row, columnIndexMap, "english").Trim()
                If chineseText.Length = 0 Then
                    Throw New InvalidOperationException("第 " & (i + 1).ToString() & " 行未填写中文术语。")
                End If

                If englishText.Length = 0 Then
                    Throw New InvalidOperationException("第 " & (i + 1).ToString() & " 行未填写英文术语。")
                End If

                Dim priority As Integer = 100
                Dim priorityText As String = TranslateTermTemplateService.GetCell(row, columnIndexMap, "priority").Trim()
                ' A blank priority keeps 100. Text that is not an integer, or that falls outside
                ' 1–1000, throws; for example "1500" or "高" fails, while "" gives 100.
                If priorityText.Length > 0 AndAlso (Not Integer.TryParse(priorityText, NumberStyles.Integer, invariantCulture, priority) OrElse priority < 1 OrElse priority > 1000) Then
                    Throw New InvalidOperationException("第 " & (i + 1).ToString() & " 行优先级无效，请填写 1-1000 的整数。")
                End If

                Dim isEnabled As Boolean = TranslateTermTemplateService.ParseEnabled(TranslateTermTemplateService.GetCell(row, columnIndexMap, "enabled"), i + 1)
                ' Assigning by key replaces earlier rows with the same Chinese text, ignoring
                ' case. If rows 3 and 7 both hold 钢筋, only row 7 is imported.
                termsByChinese(chineseText) = New TranslateTerm With {
                    .SourceText = chineseText,
                    .TargetText = englishText,
                    .SourceLanguage = "zh",
                    .TargetLanguage = "en",
                    .Category = TranslateTermTemplateService.GetCell(row, columnIndexMap, "category").Trim(),
                    .Priority = priority,
                    .IsEnabled = isEnabled
                }
            End If
        Next i

        ' Reached when every row after the header is blank.
        If termsByChinese.Count = 0 Then
            Throw New InvalidOperationException("词库模板中没有可导入的术语。")
        End If

        Return TranslateTermStore.ImportChineseEnglishPairs(termsByChinese.Values.ToList())
    End Function

    ''' <summary>
    ''' Returns the first row that has both a Chinese and an English alias, so title rows above the
    ''' header are skipped. Returns -1 when there is no such row.
    ''' </summary>
    Private Shared Function FindHeaderRow(table As List(Of List(Of String))) As Integer
        If table Is Nothing Then
            Return -1
        End If

        For i = 0 To table.Count - 1
            Dim headerMap = TranslateTermTemplateService.BuildHeaderMap(table(i))
            If headerMap.ContainsKey("chinese") AndAlso headerMap.ContainsKey("english") Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Unknown headers are ignored. If an alias appears in two columns, the later assignment wins,
    ''' so the rightmost column is used.
    ''' </summary>
    Private Shared Function BuildHeaderMap(row As List(Of String)) As Dictionary(Of String, Integer)
        Dim result As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If row Is Nothing Then
            Return result
        End If

        For i = 0 To row.Count - 1
            Select Case TranslateTermTemplateService.NormalizeHeader(row(i))
                Case "中文", "中文术语", "源中文"
                    result("chinese") = i
                Case "英文", "英文术语", "目标英文"
                    result("english") = i
                Case "分类", "专业分类", "类别"
                    result("category") = i
                Case "优先级", "优先顺序"
                    result("priority") = i
                Case "启用", "是否启用", "状态"
                    result("enabled") = i
                Case Else
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' A blank value means enabled. The text is lower-cased first, so "TRUE" is accepted. Any value
    ''' not listed throws with the given row number.
    ''' </summary>
    Private Shared Function ParseEnabled(value As String, excelRowNumber As Integer) As Boolean
        Dim text As String = (If(value, "")).Trim().ToLowerInvariant()
        If text.Length = 0 OrElse text = "是" OrElse text = "1" OrElse text = "true" OrElse text = "启用" Then
            Return True
        End If

        If text = "否" OrElse text = "0" OrElse text = "false" OrElse text = "禁用" Then
            Return False
        End If

        Throw New InvalidOperationException("第 " & excelRowNumber.ToString() & " 行启用状态无效，请填写是/否。")
    End Function

    ''' <summary>
    ''' Removes spaces, tabs and both colon widths, so "中文：" or " 中 文 " still match the alias "中文".
    ''' </summary>
    Private Shared Function NormalizeHeader(value As String) As String
        Return (If(value, "")).Trim().Replace(" ", "").Replace(ChrW(9), "").Replace("：", "").Replace(":", "")
    End Function

    Private Shared Function IsRowEmpty(row As List(Of String)) As Boolean
        If row Is Nothing Then
            Return True
        End If

        For Each cell As String In row
            If Not String.IsNullOrWhiteSpace(cell) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns "" for a missing column or a row shorter than the mapped index. This lets category,
    ''' priority and enabled be absent, and lets callers Trim the result without a null check.
    ''' </summary>
    Private Shared Function GetCell(row As List(Of String), map As Dictionary(Of String, Integer), key As String) As String
        If row Is Nothing OrElse map Is Nothing OrElse Not map.ContainsKey(key) Then
            Return ""
        End If

        Dim columnIndex As Integer = map(key)
        If columnIndex < 0 OrElse columnIndex >= row.Count Then
            Return ""
        End If

        Return If(row(columnIndex), "")
    End Function

    Private Shared Function CreateRow(ParamArray values As String()) As List(Of String)
        ' A null array yields an empty row instead of throwing.
        Return New List(Of String)(If(values, New String(-1) {}))
    End Function
End Class
End Namespace
