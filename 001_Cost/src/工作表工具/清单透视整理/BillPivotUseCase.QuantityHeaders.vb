' Builds the quantity headers and values for the pivoted bill preview and lays out its header
' rows. Quantities are summed per item and per category key, where a key is either a unit name or
' an area and a unit joined by ChrW(1); the Build and Get key helpers must agree on that
' separator. An output cell wraps its text in FormulaValue when it keeps a source formula, and
' ApplyFormulaValues writes those formulas after the values are placed. Header layout is computed
' as column spans first and then merged and styled on the sheet.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.一键提量

Namespace 工作表工具.清单透视整理
Partial Public Class BillPivotUseCase
    ''' <summary>
    ''' An inclusive, 1-based column span in header row 1. A span of one column is styled but never
    ''' merged.
    ''' </summary>
    Private Class HeaderMergeGroup
#Region "属性"
        Public ReadOnly Property FirstColumn As Integer
        Public ReadOnly Property LastColumn As Integer
#End Region

#Region "方法"
        Public Sub New(firstColumn As Integer, lastColumn As Integer)
            Me.FirstColumn = firstColumn
            Me.LastColumn = lastColumn
        End Sub
#End Region

    End Class

#Region "方法"
    ''' <summary>
    ''' Drops zero, negative and repeated columns and keeps first-occurrence order. For example, {3,
    ''' 0, 5, 3, -1, 2} gives {3, 5, 2}, and Nothing gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeColumnList(columns As List(Of Integer)) As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim seen As New HashSet(Of Integer)

        If columns Is Nothing Then
            Return result
        End If

        For Each col In columns
            If col <= 0 OrElse seen.Contains(col) Then Continue For
            seen.Add(col)
            result.Add(col)
        Next

        Return result
    End Function

    ''' <summary>
    ''' 按源清单行号重排预览用的公式数组，保留公式原文。
    ''' </summary>
    Private Shared Function RebuildPreviewFormulas(
        formulas As Object(,),
        sourceRows As Integer(),
        colCount As Integer) As Object(,)
        ' Index 0 of sourceRows is skipped by the loop, so a length of 1 or less means there are
        ' no data rows and the original array is returned as it is.
        If sourceRows Is Nothing OrElse sourceRows.Length <= 1 OrElse colCount <= 0 Then Return formulas

        ' Row 0 and column 0 stay Nothing, so the rebuilt array keeps the 1-based layout of Excel
        ' value arrays.
        Dim rebuilt(sourceRows.Length - 1, colCount) As Object
        For i = 1 To sourceRows.Length - 1
            Dim sourceRow = sourceRows(i)
            ' A non-positive source row leaves that preview row empty.
            If sourceRow <= 0 OrElse formulas Is Nothing Then Continue For

            ' When a source index is out of range, the exception is swallowed. Columns copied
            ' before the failure stay filled and the rest of the row stays Nothing.
            Try
                For c = 1 To colCount
                    rebuilt(i, c) = formulas(sourceRow, c)
                Next
            Catch
            End Try
        Next

        Return rebuilt
    End Function

    ''' <summary>
    ''' Header text is chosen in this order: colHeaders(c) when c is inside that array, then row 1
    ''' of values, then "工程量" followed by the column number. For example, column 7 with no text
    ''' anywhere becomes "工程量7".
    ''' </summary>
    Private Shared Function BuildQuantityHeaders(values As Object(,), quantityCols As List(Of Integer), Optional colHeaders As String() = Nothing) As List(Of String)
        Dim headers As New List(Of String)
        If quantityCols Is Nothing Then Return headers

        For Each c In quantityCols
            Dim h = ""
            If colHeaders IsNot Nothing AndAlso c >= 0 AndAlso c < colHeaders.Length Then
                h = (colHeaders(c) & "").Trim()
            End If

            If String.IsNullOrWhiteSpace(h) AndAlso values IsNot Nothing Then
                Try
                    ' Row 1 of values is read as the header row. An index outside the array is
                    ' ignored and falls through to the generated name.
                    Dim v = values(1, c)
                    If v IsNot Nothing Then h = v.ToString().Trim()
                Catch
                End Try
            End If

            If String.IsNullOrWhiteSpace(h) Then h = "工程量" & c.ToString(System.Globalization.CultureInfo.InvariantCulture)
            headers.Add(h)
        Next

        Return headers
    End Function

    ''' <summary>
    ''' Adds this row's quantity columns into target(categoryName). The inner dictionary and zero
    ''' entries are created on first use, so repeated calls for one category accumulate.
    ''' </summary>
    Private Shared Sub AddCategoryQuantity(target As Dictionary(Of String, Dictionary(Of Integer, Double)), categoryName As String, values As Object(,), rowIndex As Integer, quantityCols As List(Of Integer))
        If target Is Nothing OrElse values Is Nothing OrElse quantityCols Is Nothing Then Return
        If Not target.ContainsKey(categoryName) Then target(categoryName) = New Dictionary(Of Integer, Double)

        Dim quantityDict = target(categoryName)
        For Each c In quantityCols
            If Not quantityDict.ContainsKey(c) Then quantityDict(c) = 0.0
            quantityDict(c) += SafeToDouble(values(rowIndex, c))
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 for any missing category or column, so callers can read combinations that never
    ''' received quantities.
    ''' </summary>
    Private Shared Function GetCategoryQuantity(source As Dictionary(Of String, Dictionary(Of Integer, Double)), categoryName As String, quantityCol As Integer) As Double
        If source Is Nothing OrElse Not source.ContainsKey(categoryName) Then Return 0.0
        Dim quantityDict = source(categoryName)
        If quantityDict Is Nothing OrElse Not quantityDict.ContainsKey(quantityCol) Then Return 0.0
        Return quantityDict(quantityCol)
    End Function

    ''' <summary>
    ''' A column index of 0 or less means that column is not used. hasArea follows areaCol &gt; 0,
    ''' so sheets without an area column get plain unit keys.
    ''' </summary>
    Private Shared Function BuildAreaCategoryKey(values As Object(,), rowIndex As Integer, categoryCol As Integer, areaCol As Integer) As String
        Dim categoryText As String = If(categoryCol > 0, SafeToString(values(rowIndex, categoryCol)).Trim(), "")
        Return BuildAreaCategoryKey(If(areaCol > 0, SafeToString(values(rowIndex, areaCol)).Trim(), ""), categoryText, areaCol > 0)
    End Function

    ''' <summary>
    ''' With an area, (" ", "B", True) gives "(无标段/区域)" + ChrW(1) + "B". Without an area, only the
    ''' trimmed unit text is returned, with no separator.
    ''' </summary>
    Private Shared Function BuildAreaCategoryKey(areaName As String, unitName As String, hasArea As Boolean) As String
        areaName = (areaName & "").Trim()
        unitName = (unitName & "").Trim()
        If Not hasArea Then Return unitName
        If String.IsNullOrWhiteSpace(areaName) Then areaName = "(无标段/区域)"
        Return areaName & ChrW(1) & unitName
    End Function

    ''' <summary>
    ''' A key without the separator has no area, which matches unit-only keys built when hasArea is
    ''' False.
    ''' </summary>
    Private Shared Function GetCategoryKeyArea(categoryKey As String) As String
        If categoryKey Is Nothing Then Return ""
        Dim index = categoryKey.IndexOf(ChrW(1))
        If index < 0 Then Return ""
        Return categoryKey.Substring(0, index)
    End Function

    ''' <summary>
    ''' A key without the separator is treated as the unit name in full.
    ''' </summary>
    Private Shared Function GetCategoryKeyUnit(categoryKey As String) As String
        If categoryKey Is Nothing Then Return ""
        Dim index = categoryKey.IndexOf(ChrW(1))
        If index < 0 Then Return categoryKey
        Return categoryKey.Substring(index + 1)
    End Function

    ''' <summary>
    ''' Text for the upper header row. With both area and unit it is the area. With area only it
    ''' falls back to the unit, then to the area placeholder. Otherwise it is the unit or "(空)".
    ''' </summary>
    Private Shared Function GetCategoryHeaderParentText(categoryKey As String, hasArea As Boolean, hasUnit As Boolean) As String
        Dim areaName = GetCategoryKeyArea(categoryKey).Trim()
        Dim unitName = GetCategoryKeyUnit(categoryKey).Trim()

        If hasArea AndAlso hasUnit Then
            Return If(Not String.IsNullOrWhiteSpace(areaName), areaName, "(无标段/区域)")
        End If

        If hasArea Then
            Return If(Not String.IsNullOrWhiteSpace(areaName), areaName, If(Not String.IsNullOrWhiteSpace(unitName), unitName, "(无标段/区域)"))
        End If

        Return If(Not String.IsNullOrWhiteSpace(unitName), unitName, "(空)")
    End Function

    ''' <summary>
    ''' With both area and unit, the leaf names the unit and perhaps the quantity. Otherwise it is
    ''' only the quantity header, defaulting to "工程量".
    ''' </summary>
    Private Shared Function GetCategoryHeaderLeafText(categoryKey As String, quantityHeader As String, quantityColumnCount As Integer, hasArea As Boolean, hasUnit As Boolean) As String
        If hasArea AndAlso hasUnit Then Return BuildCategoryLeafHeader(categoryKey, quantityHeader, quantityColumnCount)

        Dim header = (quantityHeader & "").Trim()
        Return If(String.IsNullOrWhiteSpace(header), "工程量", header)
    End Function

    ''' <summary>
    ''' For the key "A" + ChrW(1) + "B" with header "Qty": 2 quantity columns give "B-Qty", and 1
    ''' column gives just "B". A blank unit falls back to the area text, then to "(空)".
    ''' </summary>
    Private Shared Function BuildCategoryLeafHeader(categoryKey As String, quantityHeader As String, quantityColumnCount As Integer) As String
        Dim unitName = GetCategoryKeyUnit(categoryKey)
        If String.IsNullOrWhiteSpace(unitName) Then unitName = GetCategoryKeyArea(categoryKey)
        If String.IsNullOrWhiteSpace(unitName) Then unitName = "(空)"

        If quantityColumnCount <= 1 Then Return unitName

        Dim header = (quantityHeader & "").Trim()
        Return If(String.IsNullOrWhiteSpace(header), unitName, unitName & "-" & header)
    End Function

    ''' <summary>
    ''' 单行来源的工程量保留原始公式，合并多行的工程量输出汇总值。
    ''' </summary>
    Private Shared Function BuildQuantityOutputValue(
        sumValue As Double,
        formulas As Object(,),
        sourceRow As Integer,
        quantityCol As Integer,
        mergeCount As Integer) As Object
        Dim numberText = FormatQuantity(sumValue)
        ' Any merge count other than 1 (several rows, or none) yields only the formatted sum.
        If mergeCount <> 1 Then Return numberText

        Dim formula = GetFormulaText(formulas, sourceRow, quantityCol)
        ' Only text starting with "=" counts as a formula. Constants in the formula array fall
        ' back to the formatted number.
        If String.IsNullOrWhiteSpace(formula) OrElse Not formula.StartsWith("=", StringComparison.Ordinal) Then
            Return numberText
        End If
        Return New FormulaValue(numberText, formula)
    End Function

    ''' <summary>
    ''' Returns "" for a missing array, non-positive indexes, an out-of-range index or a Nothing
    ''' cell.
    ''' </summary>
    Private Shared Function GetFormulaText(formulas As Object(,), rowIndex As Integer, columnIndex As Integer) As String
        If formulas Is Nothing OrElse rowIndex <= 0 OrElse columnIndex <= 0 Then Return ""
        Try
            Dim value = formulas(rowIndex, columnIndex)
            Return If(value Is Nothing, "", value.ToString())
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lets plain values and FormulaValue cells be handled alike wherever the displayed value is
    ''' needed.
    ''' </summary>
    Private Shared Function UnwrapFormulaValue(value As Object) As Object
        Dim formula = TryCast(value, FormulaValue)
        Return If(formula Is Nothing, value, formula.Value)
    End Function

    ''' <summary>
    ''' output is 0-based. Reading starts at column sourceColOffset, so output(r, sourceColOffset +
    ''' c) lands in sheet cell (firstRow + r, firstCol + c).
    ''' </summary>
    Private Shared Sub ApplyFormulaValues(ws As Worksheet, output As Object(,), firstRow As Integer, firstCol As Integer, rowCount As Integer, colCount As Integer, Optional sourceColOffset As Integer = 0)
        If ws Is Nothing OrElse output Is Nothing Then Return

        For r = 0 To rowCount - 1
            For c = 0 To colCount - 1
                Dim formula = TryCast(output(r, sourceColOffset + c), FormulaValue)
                ' Cells without a formula keep the value already written. A failure on one cell
                ' does not stop the others.
                If formula Is Nothing OrElse String.IsNullOrWhiteSpace(formula.FormulaR1C1) Then Continue For

                Try
                    Dim target = TryCast(ws.Cells(firstRow + r, firstCol + c), Range)
                    If target IsNot Nothing Then target.FormulaR1C1 = formula.FormulaR1C1
                Catch
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Kept columns get one group each. Category i then spans keep + i*n + 1 to keep + (i+1)*n,
    ''' followed by an optional total span. For example, keep=2, 3 categories and n=2 give {1}, {2},
    ''' 3–4, 5–6, 7–8, with the total at 9–10.
    ''' </summary>
    Private Shared Function BuildCategoryHeaderGroups(keepColCount As Integer, categoryOrder As List(Of String), quantityColumnCount As Integer, includeTotalGroup As Boolean) As List(Of HeaderMergeGroup)
        Dim groups As New List(Of HeaderMergeGroup)
        ' With no quantity columns, there are no groups at all, not even for the kept columns.
        If quantityColumnCount <= 0 Then Return groups

        If keepColCount > 0 Then
            For c = 1 To keepColCount
                groups.Add(New HeaderMergeGroup(c, c))
            Next
        End If

        If categoryOrder IsNot Nothing Then
            For i = 0 To categoryOrder.Count - 1
                Dim firstCol = keepColCount + i * quantityColumnCount + 1
                groups.Add(New HeaderMergeGroup(firstCol, firstCol + quantityColumnCount - 1))
            Next
        End If

        If includeTotalGroup Then
            Dim categoryCount = If(categoryOrder Is Nothing, 0, categoryOrder.Count)
            Dim totalFirstCol = keepColCount + categoryCount * quantityColumnCount + 1
            groups.Add(New HeaderMergeGroup(totalFirstCol, totalFirstCol + quantityColumnCount - 1))
        End If

        Return groups
    End Function

    Private Shared Sub ApplyHeaderMergeGroups(ws As Worksheet, headerGroups As List(Of HeaderMergeGroup), headerRowCount As Integer)
        ' Merging needs at least two header rows. A single header row is left as it is.
        If ws Is Nothing OrElse headerGroups Is Nothing OrElse headerGroups.Count = 0 OrElse headerRowCount < 2 Then Return

        For Each group In headerGroups
            If group.FirstColumn <= 0 OrElse group.LastColumn < group.FirstColumn Then Continue For

            Try
                Dim rng As Range = ws.Range(ws.Cells(1, group.FirstColumn), ws.Cells(1, group.LastColumn))
                If group.LastColumn > group.FirstColumn Then rng.Merge()
                rng.HorizontalAlignment = XlHAlign.xlHAlignCenter
                rng.VerticalAlignment = XlVAlign.xlVAlignCenter
                rng.Font.Bold = True
            Catch
            End Try
        Next

        Try
            ' The second pass styles every header row up to the sheet's last used column, which
            ' includes columns not covered by any group.
            Dim maxCol = GetWorksheetLastUsedColumn(ws)
            Dim rng As Range = ws.Range(ws.Cells(1, 1), ws.Cells(headerRowCount, maxCol))
            rng.HorizontalAlignment = XlHAlign.xlHAlignCenter
            rng.VerticalAlignment = XlVAlign.xlVAlignCenter
            rng.Font.Bold = True
            rng.WrapText = True
            rng.Borders.LineStyle = XlLineStyle.xlContinuous
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Pairs the displayed text with the formula to write later. A Nothing formula becomes "",
    ''' which ApplyFormulaValues then skips.
    ''' </summary>
    Private Class FormulaValue
        Public ReadOnly Property Value As Object
        Public ReadOnly Property FormulaR1C1 As String

        Public Sub New(value As Object, formulaR1C1 As String)
            Me.Value = value
            Me.FormulaR1C1 = If(formulaR1C1, "")
        End Sub
    End Class

#Region "预览表头分组"
    ''' <summary>
    ''' Accumulates preview items under one section row. Items are keyed by string, with first-seen
    ''' order kept in ItemOrder, and nested sub-segments are found through SubSegmentOrder and
    ''' SubSegmentMap.
    ''' </summary>
    Private Class HierarchySegment
        Public SectionRow As Integer
        Public ItemOrder As New List(Of String)
        Public ItemData As New Dictionary(Of String, Object())
        Public ItemQty As New Dictionary(Of String, Dictionary(Of Integer, Double))
        Public ItemCategoryQty As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Double)))
        Public ItemSourceRow As New Dictionary(Of String, Integer)
        Public ItemMergeCount As New Dictionary(Of String, Integer)
        Public SubSegmentOrder As New List(Of String)
        Public SubSegmentMap As New Dictionary(Of String, HierarchySubSegment)

        Public Sub New(sectionRow As Integer)
            Me.SectionRow = sectionRow
        End Sub

        ''' <summary>
        ''' The first call for a key fixes its row data and source row. Later calls only add to the
        ''' count and the sums, so ItemSourceRow stays at the first row. A merge count of 1 is what
        ''' lets BuildQuantityOutputValue keep that row's formula.
        ''' </summary>
        Public Sub AddItem(key As String, rowData As Object(), values As Object(,), formulas As Object(,), rowIndex As Integer, quantityCols As List(Of Integer), Optional catVal As String = "")
            If Not ItemData.ContainsKey(key) Then
                ItemOrder.Add(key)
                ItemData(key) = rowData
                ItemQty(key) = New Dictionary(Of Integer, Double)()
                ItemCategoryQty(key) = New Dictionary(Of String, Dictionary(Of Integer, Double))()
                ItemSourceRow(key) = rowIndex
                ItemMergeCount(key) = 0
            End If

            ItemMergeCount(key) += 1

            For Each c In quantityCols
                If Not ItemQty(key).ContainsKey(c) Then ItemQty(key)(c) = 0.0
                ItemQty(key)(c) += SafeToDouble(values(rowIndex, c))
            Next
            ' An empty category value adds to the item totals but to no category.
            If Not String.IsNullOrEmpty(catVal) Then
                AddCategoryQuantity(ItemCategoryQty(key), catVal, values, rowIndex, quantityCols)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Same per-item accumulation as HierarchySegment, one level lower under a sub-section row,
    ''' with no further nesting.
    ''' </summary>
    Private Class HierarchySubSegment
        Public SubSectionRow As Integer
        Public ItemOrder As New List(Of String)
        Public ItemData As New Dictionary(Of String, Object())
        Public ItemQty As New Dictionary(Of String, Dictionary(Of Integer, Double))
        Public ItemCategoryQty As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Double)))
        Public ItemSourceRow As New Dictionary(Of String, Integer)
        Public ItemMergeCount As New Dictionary(Of String, Integer)

        Public Sub New(subSectionRow As Integer)
            Me.SubSectionRow = subSectionRow
        End Sub

        Public Sub AddItem(key As String, rowData As Object(), values As Object(,), formulas As Object(,), rowIndex As Integer, quantityCols As List(Of Integer), Optional catVal As String = "")
            If Not ItemData.ContainsKey(key) Then
                ItemOrder.Add(key)
                ItemData(key) = rowData
                ItemQty(key) = New Dictionary(Of Integer, Double)()
                ItemCategoryQty(key) = New Dictionary(Of String, Dictionary(Of Integer, Double))()
                ItemSourceRow(key) = rowIndex
                ItemMergeCount(key) = 0
            End If

            ItemMergeCount(key) += 1

            For Each c In quantityCols
                If Not ItemQty(key).ContainsKey(c) Then ItemQty(key)(c) = 0.0
                ItemQty(key)(c) += SafeToDouble(values(rowIndex, c))
            Next
            If Not String.IsNullOrEmpty(catVal) Then
                AddCategoryQuantity(ItemCategoryQty(key), catVal, values, rowIndex, quantityCols)
            End If
        End Sub
    End Class
#End Region

End Class

Public Class BillPivotModule
    ''' <summary>
    ''' Public entry point that simply forwards to BillPivotUseCase.Execute.
    ''' </summary>
    Public Shared Sub Execute()
        BillPivotUseCase.Execute()
    End Sub
End Class
End Namespace
