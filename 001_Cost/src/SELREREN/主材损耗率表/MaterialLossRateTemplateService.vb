' Exports a two-sheet workbook and imports its data sheet back as catalog sections that replace
' the saved ones. The first sheet holds fixed instructions. The second holds a header row followed
' by every current catalog row, each prefixed with its section title. On import, the header row is
' found wherever it sits by mapping normalized header text to logical keys. The rows below it are
' then walked, and a blank section cell inherits the last section seen. Both file directions go
' through OpenXmlWorkbookTableHelper, and the catalog data comes from and goes back to
' MaterialLossRateCatalog.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace SELREREN.主材损耗率表
Public NotInheritable Class MaterialLossRateTemplateService
    Private Sub New()
    End Sub

    Public Shared Sub ExportTemplate(savePath As String)
        Dim sheets As New List(Of OpenXmlWorkbookTableHelper.WorkbookSheet)()

        Dim guideSheet As New OpenXmlWorkbookTableHelper.WorkbookSheet() With {.Name = "导入说明"}
        guideSheet.BoldRowIndexes.Add(1)
        guideSheet.Rows.Add(CreateRow("主材损耗率表导入说明"))
        guideSheet.Rows.Add(CreateRow(""))
        guideSheet.Rows.Add(CreateRow("1. 只修改【模板数据】工作表，不要删除首行表头。"))
        guideSheet.Rows.Add(CreateRow("2. 必填列：分区、工程项目名称；单位和备注可按需要调整。"))
        guideSheet.Rows.Add(CreateRow("3. 损耗率留空时，界面中会保留斜线写入能力。"))
        guideSheet.Rows.Add(CreateRow("4. 导入后会覆盖当前已经保存的自定义主材损耗率数据。"))
        guideSheet.Rows.Add(CreateRow("5. 下载模板时会带出当前界面中的最新数据，便于直接增改。"))
        ' The guide sheet has one column, so a single wide width fits the instruction sentences.
        guideSheet.ColumnWidths.Add(72)

        Dim dataSheet As New OpenXmlWorkbookTableHelper.WorkbookSheet() With {.Name = "模板数据"}
        dataSheet.BoldRowIndexes.Add(1)
        ' These header texts are among those BuildHeaderMap recognizes, so an exported file can be
        ' re-imported without editing its header.
        dataSheet.Rows.Add(CreateRow("分区", "工程项目名称", "单位", "损耗率", "备注"))
        dataSheet.ColumnWidths.Add(18)
        dataSheet.ColumnWidths.Add(34)
        dataSheet.ColumnWidths.Add(10)
        dataSheet.ColumnWidths.Add(12)
        dataSheet.ColumnWidths.Add(22)

        ' Sections and rows are written in catalog order, and RateText goes out as stored text, so
        ' a blank rate stays a blank cell.
        For Each section As MaterialLossRateSection In MaterialLossRateCatalog.GetSections()
            For Each row As MaterialLossRateRow In section.Rows
                dataSheet.Rows.Add(CreateRow(section.Title, row.ProjectName, row.UnitName, row.RateText, row.Remark))
            Next
        Next

        sheets.Add(guideSheet)
        sheets.Add(dataSheet)
        OpenXmlWorkbookTableHelper.ExportWorkbook(savePath, sheets)
    End Sub

    Public Shared Function ImportTemplate(filePath As String) As MaterialLossRateTemplateImportResult
        Dim table = OpenXmlWorkbookTableHelper.ReadWorksheetTable(filePath, "模板数据")
        ' The header does not have to be the first row, and any rows above it are ignored.
        Dim headerRowIndex = FindHeaderRow(table)
        If headerRowIndex < 0 Then
            Throw New Exception("未找到模板表头，请使用插件导出的【模板数据】工作表。")
        End If

        Dim headerMap = BuildHeaderMap(table(headerRowIndex))
        If Not headerMap.ContainsKey("section") OrElse Not headerMap.ContainsKey("project") Then
            Throw New Exception("模板缺少必要列：分区、工程项目名称。")
        End If

        Dim sections As New List(Of MaterialLossRateSection)()
        ' Lookup ignores case, so titles differing only in letter case merge into one section. A
        ' section that reappears later in the sheet gets its rows appended to its first
        ' occurrence, which keeps first-seen order in sections.
        Dim sectionMap As New Dictionary(Of String, MaterialLossRateSection)(StringComparer.OrdinalIgnoreCase)
        Dim currentSectionName As String = ""

        For rowIndex = headerRowIndex + 1 To table.Count - 1
            Dim row = table(rowIndex)
            If IsRowEmpty(row) Then Continue For

            Dim sectionName = GetCell(row, headerMap, "section").Trim()
            Dim projectName = GetCell(row, headerMap, "project").Trim()
            Dim unitName = GetCell(row, headerMap, "unit").Trim()
            Dim rateText = GetCell(row, headerMap, "rate").Trim()
            Dim remark = GetCell(row, headerMap, "remark").Trim()

            ' Example: rows ("A", "x") then ("", "y") put y under A. Rows that come before any
            ' section name are dropped.
            If sectionName.Length = 0 Then sectionName = currentSectionName
            If sectionName.Length = 0 Then Continue For
            currentSectionName = sectionName

            ' A row with a section but no project name still updates currentSectionName, so it
            ' works as a group heading.
            If projectName.Length = 0 Then Continue For

            Dim section As MaterialLossRateSection = Nothing
            If Not sectionMap.TryGetValue(sectionName, section) Then
                section = New MaterialLossRateSection() With {.Title = sectionName}
                sectionMap(sectionName) = section
                sections.Add(section)
            End If

            section.Rows.Add(New MaterialLossRateRow() With {
                .ProjectName = projectName,
                .UnitName = unitName,
                .RateText = rateText,
                .Remark = remark
            })
        Next

        ' The exception is thrown before saving, so an empty or unusable sheet leaves the stored
        ' data untouched.
        If sections.Count = 0 Then
            Throw New Exception("模板中未读取到任何有效数据。")
        End If

        MaterialLossRateCatalog.SaveImportedSections(sections)

        Return New MaterialLossRateTemplateImportResult() With {
            .SectionCount = sections.Count,
            .RowCount = sections.Sum(Function(item) item.Rows.Count)
        }
    End Function

    ''' <summary>
    ''' Returns the index of the first row that maps both required keys, or -1 when there is none or
    ''' the table is Nothing.
    ''' </summary>
    Private Shared Function FindHeaderRow(table As List(Of List(Of String))) As Integer
        If table Is Nothing Then Return -1

        For i = 0 To table.Count - 1
            Dim headerMap = BuildHeaderMap(table(i))
            If headerMap.ContainsKey("section") AndAlso headerMap.ContainsKey("project") Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' If two columns map to the same key, the later column wins because the assignment overwrites
    ''' the earlier index.
    ''' </summary>
    Private Shared Function BuildHeaderMap(headerRow As List(Of String)) As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If headerRow Is Nothing Then Return result

        For i = 0 To headerRow.Count - 1
            Select Case NormalizeHeader(headerRow(i))
                Case "分区", "分类", "专业分区", "工程分区"
                    result("section") = i
                Case "工程项目名称", "项目名称", "材料名称"
                    result("project") = i
                Case "单位"
                    result("unit") = i
                ' Headers are upper-cased before matching, so "f" and "损耗率f" also land here.
                Case "损耗率", "损耗率F", "F"
                    result("rate") = i
                Case "备注", "说明"
                    result("remark") = i
            End Select
        Next

        Return result
    End Function

    Private Shared Function NormalizeHeader(value As String) As String
        ' Example: "工程_项目：名称" loses the underscore and full-width colon and becomes "工程项目名称",
        ' which then matches the project header.
        Return If(value, "").Trim().Replace(" ", "").Replace(vbTab, "").Replace("（", "(").Replace("）", ")").Replace(":", "").Replace("：", "").Replace("-", "").Replace("_", "").ToUpperInvariant()
    End Function

    Private Shared Function IsRowEmpty(row As List(Of String)) As Boolean
        If row Is Nothing Then Return True
        For Each cell In row
            If Not String.IsNullOrWhiteSpace(cell) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A missing column or a short row yields an empty string, so the optional unit, rate and
    ''' remark columns never cause a failure.
    ''' </summary>
    Private Shared Function GetCell(row As List(Of String), headerMap As Dictionary(Of String, Integer), key As String) As String
        If row Is Nothing OrElse headerMap Is Nothing OrElse Not headerMap.ContainsKey(key) Then Return ""

        Dim index = headerMap(key)
        If index < 0 OrElse index >= row.Count Then Return ""

        Return If(row(index), "")
    End Function

    Private Shared Function CreateRow(ParamArray values As String()) As List(Of String)
        Dim result As New List(Of String)()
        If values IsNot Nothing Then result.AddRange(values)
        Return result
    End Function
End Class

End Namespace
