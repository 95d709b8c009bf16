' Builds and reads back an Excel template for the pipe fitting table. ExportTemplate writes two
' sheets: an instruction sheet, and a data sheet filled from PipeFittingTableCatalog sections with
' one line per section row. ImportTemplate reads that data sheet and finds the header row by
' matching known column aliases. It then maps columns to internal keys, groups rows into sections
' by title and passes the result to PipeFittingTableCatalog.SaveImportedSections. Because columns
' are found by header text, column order in the imported file does not matter.
Namespace SELREREN.管件表
    Public NotInheritable Class PipeFittingTableTemplateService
        ''' <summary>
        ''' The private constructor blocks instances, since every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub ExportTemplate(savePath As String)
            Dim instructionSheet As New OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "导入说明"}
            instructionSheet.BoldRowIndexes.Add(1)
            instructionSheet.Rows.Add(CreateRow("管件表导入说明"))
            ' CreateRow("") yields a one-cell row holding an empty string, which serves as a blank
            ' spacer line between the title and the numbered notes.
            instructionSheet.Rows.Add(CreateRow(""))
            instructionSheet.Rows.Add(CreateRow("1. 只修改【模板数据】工作表，不要删除首行表头。"))
            instructionSheet.Rows.Add(CreateRow("2. 必填列：专业分区、管材。"))
            instructionSheet.Rows.Add(CreateRow("3. 【写回系数】建议保留；留空时系统会尝试从规则文字自动推导。"))
            instructionSheet.Rows.Add(CreateRow("4. 导入后会覆盖当前已经保存的自定义管件表数据。"))
            instructionSheet.Rows.Add(CreateRow("5. 下载模板时会带出当前界面中的最新数据，便于直接增改。"))
            ' Only one width is added, so it applies to the first column, which holds all the
            ' instruction text.
            instructionSheet.ColumnWidths.Add(72)

            Dim dataSheet As New OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "模板数据"}
            dataSheet.BoldRowIndexes.Add(1)
            ' Each of these header texts is one of the aliases BuildHeaderMap accepts. An exported
            ' file can therefore be imported again without renaming any column.
            dataSheet.Rows.Add(CreateRow("专业分区", "管材", "劳务划分", "管件甲供材记号", "写回系数"))
            dataSheet.ColumnWidths.Add(18)
            dataSheet.ColumnWidths.Add(20)
            dataSheet.ColumnWidths.Add(24)
            dataSheet.ColumnWidths.Add(24)
            dataSheet.ColumnWidths.Add(12)

            ' Rows come out in catalog section order. Import rebuilds sections in first-seen
            ' order, so a round trip keeps that order.
            For Each section In PipeFittingTableCatalog.GetSections()
                For Each row In section.Rows
                    dataSheet.Rows.Add(CreateRow(
                        section.Title,
                        row.MaterialName,
                        row.LaborDivision,
                        row.SupplyRule,
                        PipeFittingTableCatalog.GetFormulaMultiplierText(row)))
                Next
            Next

            OpenXmlWorkbookTableHelper.ExportWorkbook(savePath, New List(Of OpenXmlWorkbookTableHelper.WorkbookSheet) From {
                instructionSheet,
                dataSheet
            })
        End Sub

        Public Shared Function ImportTemplate(filePath As String) As PipeFittingTemplateImportResult
            ' The header is not assumed to be the first row. FindHeaderRow scans for it, so title
            ' rows above the header are tolerated.
            Dim table = OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, "模板数据")
            Dim headerRowIndex = FindHeaderRow(table)
            If headerRowIndex < 0 Then
                Throw New Exception("未找到模板表头，请使用插件导出的【模板数据】工作表。")
            End If

            Dim headerMap = BuildHeaderMap(table(headerRowIndex))
            If Not headerMap.ContainsKey("section") OrElse Not headerMap.ContainsKey("material") Then
                Throw New Exception("模板缺少必要列：专业分区、管材。")
            End If

            Dim sections As New List(Of PipeFittingTableSection)()
            ' The case-insensitive lookup merges rows whose titles differ only in letter case into
            ' one section, which keeps the first-seen spelling. Rows with the same title merge
            ' even when they are not adjacent.
            Dim sectionMap As New Dictionary(Of String, PipeFittingTableSection)(StringComparer.OrdinalIgnoreCase)

            For rowIndex = headerRowIndex + 1 To table.Count - 1
                Dim row = table(rowIndex)
                ' Fully blank rows are skipped, so trailing empty lines in the sheet do not
                ' trigger the required-column errors below.
                If IsRowEmpty(row) Then Continue For

                Dim sectionTitle = GetCell(row, headerMap, "section").Trim()
                Dim materialName = GetCell(row, headerMap, "material").Trim()
                Dim laborDivision = GetCell(row, headerMap, "labor").Trim()
                Dim supplyRule = GetCell(row, headerMap, "supply").Trim()
                ' The multiplier stays raw text and may be empty. It is not parsed or checked
                ' here.
                Dim formulaMultiplierText = GetCell(row, headerMap, "multiplier").Trim()

                ' The reported number is rowIndex + 1, a one-based position in the read table. For
                ' example, the first data row under a header at index 0 is reported as 2.
                If sectionTitle.Length = 0 Then Throw New Exception("第 " & (rowIndex + 1).ToString() & " 行未填写专业分区。")
                If materialName.Length = 0 Then Throw New Exception("第 " & (rowIndex + 1).ToString() & " 行未填写管材。")

                Dim section As PipeFittingTableSection = Nothing
                If Not sectionMap.TryGetValue(sectionTitle, section) Then
                    section = New PipeFittingTableSection With {.Title = sectionTitle}
                    sectionMap(sectionTitle) = section
                    sections.Add(section)
                End If

                section.Rows.Add(New PipeFittingTableRow With {
                    .MaterialName = materialName,
                    .LaborDivision = laborDivision,
                    .SupplyRule = supplyRule,
                    .FormulaMultiplierText = formulaMultiplierText
                })
            Next

            ' A sheet with a header but no data rows fails here, before anything is saved.
            If sections.Count = 0 Then Throw New Exception("模板中未读取到任何有效数据。")

            ' Saving happens only after every row has passed validation. A single bad row
            ' therefore throws before this point and leaves nothing saved.
            PipeFittingTableCatalog.SaveImportedSections(sections)
            Return New PipeFittingTemplateImportResult With {
                .SectionCount = sections.Count,
                .RowCount = sections.Sum(Function(item) item.Rows.Count)
            }
        End Function

        Private Shared Function FindHeaderRow(table As List(Of List(Of String))) As Integer
            If table Is Nothing Then Return -1
            For i = 0 To table.Count - 1
                ' The first row that contains both a section alias and a material alias wins.
                Dim headerMap = BuildHeaderMap(table(i))
                If headerMap.ContainsKey("section") AndAlso headerMap.ContainsKey("material") Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Private Shared Function BuildHeaderMap(headerRow As List(Of String)) As Dictionary(Of String, Integer)
            Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If headerRow Is Nothing Then Return map

            For i = 0 To headerRow.Count - 1
                Dim header = NormalizeHeader(headerRow(i))
                ' If two columns normalize to aliases of the same key, the later column's index
                ' overwrites the earlier one.
                Select Case header
                    Case "专业分区", "分区", "分类", "工程分区", "专业"
                        map("section") = i
                    Case "管材", "材料", "材料名称", "管材名称"
                        map("material") = i
                    Case "劳务划分", "劳务", "劳务说明"
                        map("labor") = i
                    Case "管件甲供材记号", "甲供材记号", "供应规则", "甲供材规则", "管件甲供材规则"
                        map("supply") = i
                    Case "写回系数", "写入系数", "公式系数", "写回倍率", "写回乘数"
                        map("multiplier") = i
                End Select
            Next

            Return map
        End Function

        Private Shared Function NormalizeHeader(value As String) As String
            ' Spaces, tabs, colons, hyphens and underscores are stripped, and full-width
            ' parentheses become ASCII ones. For example, " 专业 分区：" becomes "专业分区" and still
            ' matches.
            Return If(value, "").Trim().Replace(" ", "").Replace(vbTab, "").Replace("（", "(").Replace("）", ")").Replace(":", "").Replace("：", "").Replace("-", "").Replace("_", "").ToUpperInvariant()
        End Function

        Private Shared Function IsRowEmpty(row As List(Of String)) As Boolean
            If row Is Nothing Then Return True
            For Each item In row
                If Not String.IsNullOrWhiteSpace(item) Then Return False
            Next
            Return True
        End Function

        Private Shared Function GetCell(row As List(Of String), headerMap As Dictionary(Of String, Integer), key As String) As String
            If row Is Nothing OrElse headerMap Is Nothing OrElse Not headerMap.ContainsKey(key) Then Return ""
            Dim index = headerMap(key)
            ' Rows shorter than the mapped column return an empty string rather than throwing.
            If index < 0 OrElse index >= row.Count Then Return ""
            Return If(row(index), "")
        End Function

        Private Shared Function CreateRow(ParamArray values() As String) As List(Of String)
            Dim row As New List(Of String)()
            ' Null values give an empty row instead of an exception.
            If values IsNot Nothing Then
                row.AddRange(values)
            End If
            Return row
        End Function
    End Class
End Namespace
