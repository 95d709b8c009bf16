' Builds a three-sheet Excel template from the definitions returned by
' ParameterFormulaStore.GetEffectiveDefinitions, and turns such a workbook back into custom
' formula definitions. Export writes an instruction sheet, a definition sheet with one row per
' formula, and an interval sheet with one row per interval that repeats its formula's category and
' name. Import reads the definition sheet first and finds its header row by recognised titles, so
' column order and extra rows above the header do not matter. It then links interval rows to
' definitions by category and name. ImportTemplate saves only after ReadDefinitionsFromTemplate
' returns, so a failed read never reaches SaveCustomDefinitions.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Namespace SELREREN.参数提取
    Public NotInheritable Class ParameterFormulaTemplateService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The sheet and column titles written here are among those BuildFormulaHeaderMap and
        ''' BuildIntervalHeaderMap recognise. Each ColumnWidths list has one entry per header
        ''' column, nine and six.
        ''' </summary>
        Public Shared Sub ExportTemplate(savePath As String)
            Dim instructionSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet() With {.Name = "导入说明"}
            instructionSheet.BoldRowIndexes.Add(1)
            instructionSheet.Rows.Add(CreateRow("参数提取公式库导入说明"))
            instructionSheet.Rows.Add(CreateRow(""))
            instructionSheet.Rows.Add(CreateRow("1. 只修改【公式定义】和【区间明细】工作表，不要删除首行表头。"))
            instructionSheet.Rows.Add(CreateRow("2. 类别填写：主材、劳务；公式类型填写：直接公式、区间公式。"))
            instructionSheet.Rows.Add(CreateRow("3. 公式可使用 P1/P2/P3 或 参数1/参数2/参数3；主材公式还可使用 铜价、加工费。"))
            instructionSheet.Rows.Add(CreateRow("4. 劳务区间公式的指标公式可填写 周长、面积、展开面积、投影面积，也可填写自定义表达式。"))
            instructionSheet.Rows.Add(CreateRow("5. 指标公式为 面积 且缺少 P3 时，可按【参数3策略】回退到投影面积。"))
            instructionSheet.Rows.Add(CreateRow("6. 导入后会覆盖当前保存的自定义公式；导出的内置公式也可改名后作为自定义公式导入。"))
            instructionSheet.ColumnWidths.Add(96)

            Dim definitionSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet() With {.Name = "公式定义"}
            definitionSheet.BoldRowIndexes.Add(1)
            ' 是否内置 is written for information only: BuildFormulaHeaderMap has no case for it, and
            ' import always sets IsBuiltIn to False.
            definitionSheet.Rows.Add(CreateRow("类别", "公式名称", "公式类型", "结果公式", "指标公式", "参数3策略", "是否启用", "是否内置", "备注"))
            definitionSheet.ColumnWidths.AddRange(New Double() {10, 24, 12, 42, 24, 24, 10, 10, 36})

            Dim intervalSheet = New OpenXmlWorkbookTableHelper.WorkbookSheet() With {.Name = "区间明细"}
            intervalSheet.BoldRowIndexes.Add(1)
            intervalSheet.Rows.Add(CreateRow("类别", "公式名称", "下限不含", "上限含", "价格", "备注"))
            intervalSheet.ColumnWidths.AddRange(New Double() {10, 24, 12, 12, 12, 30})

            ' Both booleans are written as 是 or 否, which ParseBoolean reads back as True and
            ' False.
            For Each definition In ParameterFormulaStore.GetEffectiveDefinitions()
                definitionSheet.Rows.Add(CreateRow(
                    definition.Category,
                    definition.Name,
                    definition.Kind,
                    definition.ResultFormula,
                    definition.MetricFormula,
                    definition.MissingP3Mode,
                    If(definition.Enabled, "是", "否"),
                    If(definition.IsBuiltIn, "是", "否"),
                    definition.Remark))

                ' A Nothing Intervals list and Nothing entries are skipped. Category and name are
                ' repeated on each interval row because that pair is how import attaches the
                ' interval to its definition.
                If definition.Intervals IsNot Nothing Then
                    For Each interval In definition.Intervals
                        If interval Is Nothing Then Continue For
                        intervalSheet.Rows.Add(CreateRow(
                            definition.Category,
                            definition.Name,
                            FormatNumber(interval.MinExclusive),
                            FormatNumber(interval.MaxInclusive),
                            FormatNumber(interval.Price),
                            interval.Remark))
                    Next
                End If
            Next

            OpenXmlWorkbookTableHelper.ExportWorkbook(savePath, New List(Of OpenXmlWorkbookTableHelper.WorkbookSheet)() From {
                instructionSheet,
                definitionSheet,
                intervalSheet
            })
        End Sub

        ''' <summary>
        ''' Any exception from reading, such as a missing header, a duplicate key or no valid
        ''' formula, reaches the caller before anything is saved. The counts describe the normalised
        ''' list, with a Nothing Intervals list counted as zero.
        ''' </summary>
        Public Shared Function ImportTemplate(filePath As String) As ParameterFormulaTemplateImportResult
            Dim definitions = ReadDefinitionsFromTemplate(filePath)
            ParameterFormulaStore.SaveCustomDefinitions(definitions)
            Return New ParameterFormulaTemplateImportResult() With {
                .FormulaCount = definitions.Count,
                .IntervalCount = definitions.Sum(Function(item) If(item.Intervals Is Nothing, 0, item.Intervals.Count))
            }
        End Function

        Public Shared Function ReadDefinitionsFromTemplate(filePath As String) As List(Of ParameterFormulaDefinition)
            Dim definitionTable = OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, "公式定义")
            ' The header is the first row that contains both a category title and a name title, so
            ' title or blank rows above it are tolerated.
            Dim definitionHeaderIndex = FindHeaderRow(definitionTable, AddressOf BuildFormulaHeaderMap, "category", "name")
            If definitionHeaderIndex < 0 Then
                Throw New Exception("未找到【公式定义】表头，请使用插件导出的公式库模板。")
            End If

            Dim definitionHeaderMap = BuildFormulaHeaderMap(definitionTable(definitionHeaderIndex))
            Dim definitions = New List(Of ParameterFormulaDefinition)()
            Dim definitionMap = New Dictionary(Of String, ParameterFormulaDefinition)(StringComparer.OrdinalIgnoreCase)

            For rowIndex = definitionHeaderIndex + 1 To definitionTable.Count - 1
                Dim row = definitionTable(rowIndex)
                If IsRowEmpty(row) Then Continue For

                ' Only the name is trimmed; category, kind and P3 mode go through the
                ' ParameterFormulaConstants normalisers, and formulas and remark are kept as read.
                ' A blank or missing 是否启用 cell means enabled.
                Dim definition = New ParameterFormulaDefinition() With {
                    .Category = ParameterFormulaConstants.NormalizeCategory(GetCell(row, definitionHeaderMap, "category")),
                    .Name = GetCell(row, definitionHeaderMap, "name").Trim(),
                    .Kind = ParameterFormulaConstants.NormalizeKind(GetCell(row, definitionHeaderMap, "kind")),
                    .ResultFormula = GetCell(row, definitionHeaderMap, "result"),
                    .MetricFormula = GetCell(row, definitionHeaderMap, "metric"),
                    .MissingP3Mode = ParameterFormulaConstants.NormalizeMissingP3Mode(GetCell(row, definitionHeaderMap, "missingp3")),
                    .Enabled = ParseBoolean(GetCell(row, definitionHeaderMap, "enabled"), True),
                    .IsBuiltIn = False,
                    .Remark = GetCell(row, definitionHeaderMap, "remark")
                }
                ' When normalisation leaves kind or P3 mode empty, they fall back to 直接公式 and
                ' 不使用参数3.
                If definition.Kind.Length = 0 Then definition.Kind = "直接公式"
                If definition.MissingP3Mode.Length = 0 Then definition.MissingP3Mode = "不使用参数3"

                Dim key = definition.GetKey()
                ' A second row with the same key, compared ignoring case, aborts the whole import
                ' instead of overwriting the first.
                If definitionMap.ContainsKey(key) Then
                    Throw New Exception("公式定义重复：" & definition.Category & " - " & definition.Name)
                End If

                definitionMap(key) = definition
                definitions.Add(definition)
            Next

            ' Any exception while reading the interval sheet, including a missing 区间明细 sheet, is
            ' swallowed. Definitions are kept with whatever intervals were added before the
            ' failure.
            Try
                Dim intervalTable = OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, "区间明细")
                Dim intervalHeaderIndex = FindHeaderRow(intervalTable, AddressOf BuildIntervalHeaderMap, "category", "name")
                If intervalHeaderIndex >= 0 Then
                    Dim intervalHeaderMap = BuildIntervalHeaderMap(intervalTable(intervalHeaderIndex))
                    For rowIndex = intervalHeaderIndex + 1 To intervalTable.Count - 1
                        Dim row = intervalTable(rowIndex)
                        If IsRowEmpty(row) Then Continue For

                        Dim category = ParameterFormulaConstants.NormalizeCategory(GetCell(row, intervalHeaderMap, "category"))
                        Dim name = GetCell(row, intervalHeaderMap, "name").Trim()
                        ' The lookup key is category, a null character and then name, so it
                        ' matches only when GetKey yields that form. Interval rows that match no
                        ' definition are dropped without error.
                        Dim mapKey = category & vbNullChar & name
                        If Not definitionMap.ContainsKey(mapKey) Then Continue For

                        ' The ordering and overlap of bounds are not checked here.
                        definitionMap(mapKey).Intervals.Add(New ParameterFormulaInterval() With {
                            .MinExclusive = ParseDouble(GetCell(row, intervalHeaderMap, "min")),
                            .MaxInclusive = ParseDouble(GetCell(row, intervalHeaderMap, "max")),
                            .Price = ParseDouble(GetCell(row, intervalHeaderMap, "price")),
                            .Remark = GetCell(row, intervalHeaderMap, "remark")
                        })
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Raises an error when NormalizeCustomDefinitions leaves nothing, for example when a
            ' header has no data rows under it.
            Dim effectiveDefinitions = ParameterFormulaStore.NormalizeCustomDefinitions(definitions)
            If effectiveDefinitions.Count = 0 Then
                Throw New Exception("模板中未读取到任何有效公式。")
            End If

            Return effectiveDefinitions
        End Function

        ''' <summary>
        ''' Applies the given map builder row by row from the top and returns the first index whose
        ''' map holds both keys. Returns -1 for a Nothing table or when no row qualifies.
        ''' </summary>
        Private Shared Function FindHeaderRow(table As List(Of List(Of String)), mapBuilder As Func(Of List(Of String), Dictionary(Of String, Integer)), requiredKey1 As String, requiredKey2 As String) As Integer
            If table Is Nothing Then Return -1

            For rowIndex = 0 To table.Count - 1
                Dim headerMap = mapBuilder(table(rowIndex))
                If headerMap.ContainsKey(requiredKey1) AndAlso headerMap.ContainsKey(requiredKey2) Then
                    Return rowIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Synonyms share one logical key, and if a key repeats, the rightmost column wins.
        ''' Matching is exact on normalised text: for example, "p3 策略：" becomes "P3策略" and hits the
        ''' missingp3 case.
        ''' </summary>
        Private Shared Function BuildFormulaHeaderMap(headerRow As List(Of String)) As Dictionary(Of String, Integer)
            Dim result = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If headerRow Is Nothing Then Return result

            For columnIndex = 0 To headerRow.Count - 1
                Dim title = NormalizeHeader(headerRow(columnIndex))
                Select Case title
                    Case "类别", "分类"
                        result("category") = columnIndex
                    Case "公式名称", "名称"
                        result("name") = columnIndex
                    Case "公式类型", "类型"
                        result("kind") = columnIndex
                    Case "结果公式", "计算公式", "公式"
                        result("result") = columnIndex
                    Case "指标公式", "指标", "匹配指标"
                        result("metric") = columnIndex
                    Case "参数3策略", "P3策略", "缺少参数3策略"
                        result("missingp3") = columnIndex
                    Case "是否启用", "启用"
                        result("enabled") = columnIndex
                    Case "备注", "说明"
                        result("remark") = columnIndex
                End Select
            Next

            Return result
        End Function

        ''' <summary>
        ''' FindHeaderRow requires only category and name here, so missing min, max or price columns
        ''' read as empty cells.
        ''' </summary>
        Private Shared Function BuildIntervalHeaderMap(headerRow As List(Of String)) As Dictionary(Of String, Integer)
            Dim result = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If headerRow Is Nothing Then Return result

            For columnIndex = 0 To headerRow.Count - 1
                Dim title = NormalizeHeader(headerRow(columnIndex))
                Select Case title
                    Case "类别", "分类"
                        result("category") = columnIndex
                    Case "公式名称", "名称"
                        result("name") = columnIndex
                    Case "下限不含", "下限", "最小值"
                        result("min") = columnIndex
                    Case "上限含", "上限", "最大值"
                        result("max") = columnIndex
                    Case "价格", "单价"
                        result("price") = columnIndex
                    Case "备注", "说明"
                        result("remark") = columnIndex
                End Select
            Next

            Return result
        End Function

        ''' <summary>
        ''' Drops spaces, tabs, both colon forms, hyphens and underscores, turns full-width
        ''' parentheses into ASCII and upper-cases invariantly, so "公式-名称" and "公式名称:" both become
        ''' "公式名称".
        ''' </summary>
        Private Shared Function NormalizeHeader(value As String) As String
            Return (If(value, "")).Trim().Replace(" ", "").Replace(vbTab, "").Replace("（", "(").Replace("）", ")").Replace(":", "").Replace("：", "").Replace("-", "").Replace("_", "").ToUpperInvariant()
        End Function

        Private Shared Function IsRowEmpty(row As List(Of String)) As Boolean
            If row Is Nothing Then Return True
            For Each item In row
                If Not String.IsNullOrWhiteSpace(item) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns an empty string, never Nothing, when the key has no column, the row is shorter
        ''' than that column, or the cell is Nothing. Other values are returned untrimmed.
        ''' </summary>
        Private Shared Function GetCell(row As List(Of String), headerMap As Dictionary(Of String, Integer), key As String) As String
            If row Is Nothing OrElse headerMap Is Nothing OrElse Not headerMap.ContainsKey(key) Then Return ""
            Dim columnIndex = headerMap(key)
            If columnIndex < 0 OrElse columnIndex >= row.Count Then Return ""
            Return If(row(columnIndex), "")
        End Function

        ''' <summary>
        ''' After trimming, only 1, true in any case, 是 and 启用 give True; 否, 0, yes or any other
        ''' non-blank text gives False.
        ''' </summary>
        Private Shared Function ParseBoolean(text As String, defaultValue As Boolean) As Boolean
            Dim value = (If(text, "")).Trim()
            If value.Length = 0 Then Return defaultValue
            Return value = "1" OrElse
                   value.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse
                   value = "是" OrElse
                   value = "启用"
        End Function

        ''' <summary>
        ''' The success flag of TryParseDouble is ignored; the result is whatever that call leaves
        ''' in result, which starts at 0.
        ''' </summary>
        Private Shared Function ParseDouble(text As String) As Double
            Dim result As Double = 0
            ParameterExtractEngine.TryParseDouble(If(text, ""), result)
            Return result
        End Function

        ''' <summary>
        ''' Uses the invariant culture with up to eight optional decimals: 3 gives "3", 12.5 gives
        ''' "12.5" and 0.123456789 gives "0.12345679".
        ''' </summary>
        Private Shared Function FormatNumber(value As Double) As String
            Return value.ToString("0.########", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function CreateRow(ParamArray values() As String) As List(Of String)
            Dim result = New List(Of String)
            If values IsNot Nothing Then
                result.AddRange(values)
            End If
            Return result
        End Function
    End Class
End Namespace
