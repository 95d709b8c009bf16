' Groups the bill item rows of a selected Excel range by their pivot-column values while keeping
' their section and sub-section hierarchy, optionally splitting quantities into per-area/unit
' column blocks, and writes the result either to the cost template or to a new worksheet.
' ApplyPivotWithHierarchy drives the whole flow. It totals the source quantities, derives a
' category key for each item row from the surrounding area and unit rows, and builds
' HierarchySegment objects in source order. It then lays those segments out as a new-sheet array
' with header rows and, if the cost template is chosen, again as an array without header rows. The
' helper functions decide which source columns are output, which column shows section names, and
' what text section rows carry. After writing, ApplyHierarchyOutline receives the same segment
' list, and a final message compares the quantity total before and after grouping.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Cost.工作表工具.仿真工程量
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.清单透视整理
    Partial Public Class BillPivotUseCase
        ''' <summary>
        ''' Row and column indices into values and formulas are 1-based: loops run 1 to rowCount and
        ''' 1 to colCount. rowTypes maps source row numbers to type labels, and rows missing from it
        ''' are skipped in every pass. areaCol, categoryCol and sectionCol count as absent unless
        ''' they are greater than 0, since every use tests &gt; 0. pivotCols must hold at least one
        ''' column, because its first entry seeds the 序号 column.
        ''' </summary>
        Private Shared Sub ApplyPivotWithHierarchy(
            app As Excel.Application,
            sel As Excel.Range,
            values(,) As Object, formulas(,) As Object,
            rowCount As Integer, colCount As Integer,
            pivotCols As List(Of Integer),
            quantityCols As List(Of Integer),
            categoryCol As Integer,
            sectionCol As Integer,
            rowTypes As Dictionary(Of Integer, String),
            colHeaders As String(),
            progressForm As PivotProgressDialog,
            previewOutputColumns As List(Of BillPivotPreviewDialog.PreviewOutputColumn),
            Optional areaCol As Integer = -1,
            Optional previewHierarchyDisplayTargetCol As Integer = -1)

            ' Headers, the lookup set, the step-1 totals and every output position below work on
            ' this normalized list, so it replaces the argument before anything else reads it.
            quantityCols = NormalizeColumnList(quantityCols)

            ' quantityHeaders is read by position in parallel with quantityCols (index qtyIndex or
            ' qc). It feeds the leaf and 合计 header rows and the cost-template fallback headers.
            Dim quantityHeaders = BuildQuantityHeaders(values, quantityCols, colHeaders)

            Dim quantityColSet As New HashSet(Of Integer)(quantityCols)

            ResolveSharedHierarchyColumn(areaCol, categoryCol, sectionCol)
            ' Stays -1 until step 3 picks a column; GetHierarchyDisplayValue ignores a
            ' non-positive target.
            Dim hierarchyDisplayTargetCol As Integer = -1

            ' ---- 第1步：汇总所有分项工程的工程量 ----
            progressForm.UpdateStatus("正在分析层级结构...", 15)
            AddInExecutionGuard.Pulse()

            ' Pre-grouping total per quantity column, counting only rows typed 分项工程. Each key is
            ' seeded with 0 so later lookups by column never miss. Example: quantity columns 6 and
            ' 7, item rows holding (2, 1) and (3.5, 0) give {6: 5.5, 7: 1} and totalBefore 6.5.
            ' These values feed the final check and the expected totals handed to both writers for
            ' plain and 合计 quantity columns.
            Dim beforeQty As New Dictionary(Of Integer, Double)
            For Each qc In quantityCols
                beforeQty(qc) = 0.0
            Next

            For i = 1 To rowCount
                If rowTypes.ContainsKey(i) Then
                    If GetRowType(rowTypes, i) = "分项工程" Then
                        For Each qc In quantityCols
                            beforeQty(qc) += SafeToDouble(values(i, qc))
                        Next
                    End If
                End If
            Next

            Dim totalBefore As Double = beforeQty.Values.Sum()

            ' ---- 第2步：按分部工程分组分项工程 ----
            progressForm.UpdateStatus("正在分组处理...", 25)
            AddInExecutionGuard.Pulse()

            ' First pass over the rows: categoryKeys collects distinct non-empty keys in
            ' first-seen order, which fixes the left-to-right order of the per-category column
            ' blocks. rowCategoryKey stores the key of each item row for the per-category totals
            ' computed later.
            Dim categoryKeys As New List(Of String)()
            Dim rowCategoryKey As New Dictionary(Of Integer, String)()
            ' Category splitting happens only when an area or unit column is given. Otherwise
            ' categoryKeys stays empty, so the output has no category blocks and a single header
            ' row.
            Dim useAreaCategoryKey As Boolean = areaCol > 0 OrElse categoryCol > 0
            If useAreaCategoryKey Then
                Dim seenCategories As New HashSet(Of String)()
                Dim currentArea As String = ""
                Dim currentCategory As String = ""
                For i = 1 To rowCount
                    If Not rowTypes.ContainsKey(i) Then Continue For
                    Dim rowType As String = GetRowType(rowTypes, i)
                    ' An area row starts a new context and clears the unit, so a unit read under
                    ' one area never carries into the next area.
                    If rowType = "标段/区域" Then
                        currentArea = If(areaCol > 0, SafeToString(values(i, areaCol)).Trim(), "")
                        currentCategory = ""
                    ElseIf rowType = "单位工程" Then
                        currentCategory = If(categoryCol > 0, SafeToString(values(i, categoryCol)).Trim(), "")
                    ElseIf rowType <> "分部工程" AndAlso rowType <> "子分部工程" Then
                        Dim effectiveCategory As String = ""
                        If categoryCol > 0 Then
                            ' The active unit row's text wins. The item's own cell in the unit
                            ' column is used only when no unit context is set.
                            effectiveCategory = If(String.IsNullOrWhiteSpace(currentCategory), SafeToString(values(i, categoryCol)).Trim(), currentCategory)
                        End If
                        Dim effectiveArea As String = If(areaCol > 0, currentArea, "")
                        ' The item's own area cell is used only when no area row is active and the
                        ' area column is not also the unit column, so a shared column is never
                        ' read as both area and unit on one row. Example: with areaCol =
                        ' categoryCol = 2, column 2 of the item supplies only the category.
                        If areaCol > 0 AndAlso String.IsNullOrWhiteSpace(effectiveArea) AndAlso areaCol <> categoryCol Then
                            effectiveArea = SafeToString(values(i, areaCol)).Trim()
                        End If
                        Dim hasArea As Boolean = areaCol > 0 AndAlso Not String.IsNullOrWhiteSpace(effectiveArea)
                        ' The combined key is later passed to GetCategoryKeyArea and
                        ' GetCategoryKeyUnit to build the header texts of its column block.
                        Dim categoryKey As String = BuildAreaCategoryKey(effectiveArea, effectiveCategory, hasArea)
                        rowCategoryKey(i) = categoryKey
                        ' An empty key is still stored in rowCategoryKey but gets no column block
                        ' of its own.
                        If Not String.IsNullOrEmpty(categoryKey) AndAlso Not seenCategories.Contains(categoryKey) Then
                            seenCategories.Add(categoryKey)
                            categoryKeys.Add(categoryKey)
                        End If
                    End If
                Next
            End If

            ' Second pass, building the tree. sections is keyed by section text, not by position.
            ' A section name that reappears later, even under another area or unit row, therefore
            ' reuses the first segment and its SectionRow. sectionOrder keeps the order of first
            ' appearance.
            Dim sections As New Dictionary(Of String, HierarchySegment)()
            Dim sectionOrder As New List(Of String)()
            Dim currentSectionKey As String = Nothing
            Dim currentSubSectionKey As String = Nothing
            Dim currentAreaText As String = ""
            Dim currentCategoryText As String = ""

            For i = 1 To rowCount
                If Not rowTypes.ContainsKey(i) Then Continue For

                Select Case GetRowType(rowTypes, i)
                    Case "标段/区域"
                        ' Area text falls back from the area column to the unit column, then to
                        ' the section column, then to column 1. It is read only by the fallback
                        ' key computation below.
                        Dim areaHeaderCol = If(areaCol > 0,
                        areaCol,
                        If(categoryCol > 0,
                            categoryCol,
                            If(sectionCol > 0, sectionCol, 1)))
                        currentAreaText = SafeToString(values(i, areaHeaderCol)).Trim()
                        currentCategoryText = ""
                        ' Clearing the section and sub-section context means items that follow an
                        ' area or unit row, before any new section row, go to the virtual segment.
                        currentSectionKey = Nothing
                        currentSubSectionKey = Nothing
                    Case "单位工程"
                        ' 单位行只更新当前单位工程上下文，不单独创建新的真实节。
                        If categoryCol > 0 Then
                            currentCategoryText = SafeToString(values(i, categoryCol)).Trim()
                        End If
                        currentSectionKey = Nothing
                        currentSubSectionKey = Nothing
                    Case "分部工程"
                        Dim sectionVal = If(sectionCol > 0, values(i, sectionCol), Nothing)
                        Dim secKey As String = If(sectionVal?.ToString().Trim(), "")
                        ' A blank section cell gets a row-numbered key, so blank-named sections
                        ' are never combined with each other. Example: a blank section at row 15
                        ' becomes "__section_15".
                        If String.IsNullOrEmpty(secKey) Then
                            secKey = "__section_" & i.ToString()
                        End If
                        If Not sections.ContainsKey(secKey) Then
                            sections(secKey) = New HierarchySegment(i)
                            sectionOrder.Add(secKey)
                        End If
                        currentSectionKey = secKey
                        currentSubSectionKey = Nothing
                    Case "子分部工程"
                        ' A sub-section with no current section attaches to a virtual
                        ' "__no_section__" segment with SectionRow -1. That segment is inserted at
                        ' the front of sectionOrder, so it is written before every real section
                        ' wherever its rows sit in the source.
                        If String.IsNullOrEmpty(currentSectionKey) Then
                            If Not sections.ContainsKey("__no_section__") Then
                                sections("__no_section__") = New HierarchySegment(-1)
                                sectionOrder.Insert(0, "__no_section__")
                            End If
                            currentSectionKey = "__no_section__"
                        End If

                        Dim subSectionVal = If(sectionCol > 0, values(i, sectionCol), Nothing)
                        Dim subSectionText As String = If(subSectionVal?.ToString().Trim(), "")
                        ' Blank sub-section names get row-numbered keys in the same way.
                        ' Sub-section keys are unique only within their parent, so a repeated name
                        ' under the same section reuses the first sub-segment.
                        If String.IsNullOrEmpty(subSectionText) Then
                            subSectionText = "__subsec_" & i.ToString()
                        End If

                        Dim parentSection = sections(currentSectionKey)
                        If Not parentSection.SubSegmentMap.ContainsKey(subSectionText) Then
                            parentSection.SubSegmentMap(subSectionText) = New HierarchySubSegment(i)
                            parentSection.SubSegmentOrder.Add(subSectionText)
                        End If
                        currentSubSectionKey = subSectionText
                    Case Else
                        ' 分项工程

                        ' 如果遇到分项工程但还没有分部工程（currentSectionKey=Nothing），
                        ' 自动创建一个虚拟分部工程
                        If String.IsNullOrEmpty(currentSectionKey) Then
                            ' Same virtual-segment rule as for sub-sections: an item with no
                            ' current section joins "__no_section__", created once and kept first
                            ' in the order.
                            If Not sections.ContainsKey("__no_section__") Then
                                sections("__no_section__") = New HierarchySegment(-1)
                                sectionOrder.Insert(0, "__no_section__")
                            End If
                            currentSectionKey = "__no_section__"
                        End If

                        ' 构建分组键
                        Dim rowValues As New List(Of String)
                        For Each pc In pivotCols
                            rowValues.Add(SafeToString(values(i, pc)))
                        Next
                        ' The pivot-column texts are joined with a null character, so different
                        ' splits of the same characters stay distinct. For example, "AB"+"C" and
                        ' "A"+"BC" give two different keys.
                        Dim key As String = String.Join(vbNullChar, rowValues)

                        ' 构建行数据
                        Dim rowData(colCount - 1) As Object
                        For c = 1 To colCount
                            rowData(c - 1) = values(i, c)
                        Next

                        Dim categoryKey As String = ""
                        ' When splitting by category, the first-pass key is reused. The block
                        ' below recomputes a key from this pass's context only for an item row
                        ' that the first pass left without one, and that context's area text comes
                        ' from the fallback column chain above.
                        If useAreaCategoryKey AndAlso Not rowCategoryKey.TryGetValue(i, categoryKey) Then
                            Dim effectiveCategory As String = ""
                            If categoryCol > 0 Then
                                effectiveCategory = If(String.IsNullOrWhiteSpace(currentCategoryText), SafeToString(values(i, categoryCol)).Trim(), currentCategoryText)
                            End If

                            Dim effectiveArea As String = If(areaCol > 0, currentAreaText, "")
                            If areaCol > 0 AndAlso String.IsNullOrWhiteSpace(effectiveArea) AndAlso areaCol <> categoryCol Then
                                effectiveArea = SafeToString(values(i, areaCol)).Trim()
                            End If

                            Dim hasArea As Boolean = areaCol > 0 AndAlso Not String.IsNullOrWhiteSpace(effectiveArea)
                            categoryKey = BuildAreaCategoryKey(effectiveArea, effectiveCategory, hasArea)
                            rowCategoryKey(i) = categoryKey
                        End If

                        Dim parentSection = sections(currentSectionKey)
                        ' An item goes into the current sub-section when one is active, otherwise
                        ' directly under the section. A sub-section stays active until the next
                        ' section, unit or area row, so items that follow a sub-section never
                        ' return to the section's direct list.
                        If Not String.IsNullOrEmpty(currentSubSectionKey) Then
                            parentSection.SubSegmentMap(currentSubSectionKey).AddItem(key, rowData, values, formulas, i, quantityCols, categoryKey)
                        Else
                            parentSection.AddItem(key, rowData, values, formulas, i, quantityCols, categoryKey)
                        End If
                End Select
            Next

            Dim sectionList As New List(Of HierarchySegment)()
            For Each secKey In sectionOrder
                sectionList.Add(sections(secKey))
            Next

            ' 统计总行数和总分项数
            Dim totalItems As Integer = 0
            Dim totalRows As Integer = 0
            For Each secInfo In sectionList
                If secInfo.SectionRow >= 0 Then totalRows += 1
                totalRows += secInfo.ItemOrder.Count
                totalItems += secInfo.ItemOrder.Count
                For Each subSecKey In secInfo.SubSegmentOrder
                    Dim subSegment = secInfo.SubSegmentMap(subSecKey)
                    totalRows += 1
                    totalRows += subSegment.ItemOrder.Count
                    totalItems += subSegment.ItemOrder.Count
                Next
            Next

            ' Stops before any dialog or sheet output when the tree holds no rows at all.
            If totalRows = 0 Then
                progressForm.Close()
                ShowTopMostMessage("处理后没有有效数据行，请检查行类型分配是否正确。",
                           "清单同类项合并", MessageBoxIcon.Warning)
                Return
            End If

            ' ---- 第3步：生成输出数据 ----
            progressForm.UpdateStatus("正在生成输出数据...", 35)
            AddInExecutionGuard.Pulse()

            Dim categoryCount As Integer = categoryKeys.Count
            ' One column per category per quantity column. Example: 3 category keys × 2 quantity
            ' columns = 6 columns.
            Dim categoryQtyColCount As Integer = categoryCount * quantityCols.Count

            Dim previewHierarchyColumnsForSegment = BuildHierarchyPreviewOutputColumns(previewOutputColumns, colCount, colHeaders,
                                                                       categoryCol, areaCol)
            ' A display column chosen in the preview wins. Otherwise it is resolved from the
            ' preview-derived columns.
            hierarchyDisplayTargetCol = If(previewHierarchyDisplayTargetCol > 0,
                                       previewHierarchyDisplayTargetCol,
                                       ResolveHierarchyDisplayTargetColumn(colCount, pivotCols, quantityCols, colHeaders,
                                                                           areaCol, categoryCol, sectionCol, previewHierarchyColumnsForSegment))
            Dim previewNonHierarchySharedColumnsForSegment As New List(Of BillPivotPreviewDialog.PreviewOutputColumn)()
            For Each col In previewHierarchyColumnsForSegment
                ' Static columns drop any column that serves two hierarchy roles, unless it is the
                ' display target. They also drop the unit column unless it is also a pivot or
                ' section column.
                If IsSharedHierarchyColumn(col.SourceColumnIndex, areaCol, categoryCol, sectionCol) AndAlso col.SourceColumnIndex <> hierarchyDisplayTargetCol Then Continue For
                If categoryCol > 0 AndAlso col.SourceColumnIndex = categoryCol AndAlso
               Not pivotCols.Contains(col.SourceColumnIndex) AndAlso
               col.SourceColumnIndex <> sectionCol Then
                    Continue For
                End If
                previewNonHierarchySharedColumnsForSegment.Add(col)
            Next

            Dim outputStaticColumns As New List(Of BillPivotPreviewDialog.PreviewOutputColumn)()
            For Each col In previewNonHierarchySharedColumnsForSegment
                ' With categories, quantity columns leave the static part, and their values appear
                ' only in the category blocks and 合计 columns. Without categories they stay at
                ' their preview position.
                If categoryCount > 0 AndAlso quantityColSet.Contains(col.SourceColumnIndex) Then Continue For
                outputStaticColumns.Add(col)
            Next
            ' The new sheet starts with a 序号 column, which ApplyHierarchyOutline numbers (seqCol 1);
            ' the cells read for it here are overwritten there. The cost template has its own.
            outputStaticColumns.Insert(0, New BillPivotPreviewDialog.PreviewOutputColumn() With {.SourceColumnIndex = pivotCols(0), .HeaderText = "序号"})
            Dim staticColCount As Integer = outputStaticColumns.Count
            Dim totalSummaryQtyColCount As Integer = If(categoryCount > 0, quantityCols.Count, 0)
            ' Example: 5 static columns (including 序号), 3 categories and 2 quantity columns give 5
            ' + 6 + 2 = 13 columns and 2 header rows.
            Dim afterTotalCols As Integer = staticColCount + categoryQtyColCount + totalSummaryQtyColCount
            Dim afterHeaderRows As Integer = If(categoryCount > 0, 2, 1)

            ' afterData is 0-based. Rows 0 to afterHeaderRows - 1 are headers, and data starts at
            ' index afterHeaderRows.
            Dim afterData(totalRows + afterHeaderRows - 1, afterTotalCols - 1) As Object

            ' 表头
            Dim dataRowOffset As Integer = afterHeaderRows
            ' With two header rows, each static header is written on both rows, so the column has
            ' text in each.
            For c = 0 To staticColCount - 1
                afterData(0, c) = outputStaticColumns(c).HeaderText
                If afterHeaderRows >= 2 Then afterData(1, c) = outputStaticColumns(c).HeaderText
            Next
            If categoryCount > 0 Then
                For catIndex = 0 To categoryCount - 1
                    For qtyIndex = 0 To quantityCols.Count - 1
                        ' These flags tell whether the key's area and unit parts are non-blank,
                        ' and the header builders receive them.
                        Dim hasTwoSidePrefix As Boolean = Not String.IsNullOrWhiteSpace(GetCategoryKeyArea(categoryKeys(catIndex)))
                        Dim hasUnitPrefix As Boolean = Not String.IsNullOrWhiteSpace(GetCategoryKeyUnit(categoryKeys(catIndex)))
                        ' Category block layout: the column index is staticColCount + catIndex ×
                        ' quantity count + qtyIndex. Example: 5 static columns, 2 quantity
                        ' columns, category 1 and quantity 0 give index 7.
                        afterData(0, staticColCount + catIndex * quantityCols.Count + qtyIndex) = GetCategoryHeaderParentText(categoryKeys(catIndex), hasTwoSidePrefix, hasUnitPrefix)
                        afterData(1, staticColCount + catIndex * quantityCols.Count + qtyIndex) =
                        GetCategoryHeaderLeafText(categoryKeys(catIndex), quantityHeaders(qtyIndex), quantityCols.Count, hasTwoSidePrefix, hasUnitPrefix)
                    Next
                Next
                ' After all category blocks comes one 合计 column per quantity column, with 合计 on
                ' the first header row and the quantity header on the second.
                For qtyIndex = 0 To quantityCols.Count - 1
                    afterData(0, staticColCount + categoryQtyColCount + qtyIndex) = "合计"
                    afterData(1, staticColCount + categoryQtyColCount + qtyIndex) = quantityHeaders(qtyIndex)
                Next
            End If

            ' 写入层级数据（含分节行）
            Dim afterRow As Integer = dataRowOffset
            Dim afterTotalQty As Double = 0.0

            For Each secInfo In sectionList
                ' 分部节行
                If secInfo.SectionRow >= 0 Then
                    For c = 0 To staticColCount - 1
                        afterData(afterRow, c) = GetHierarchyDisplayValue(values, secInfo.SectionRow,
                                                             outputStaticColumns(c).SourceColumnIndex,
                                                             rowTypes, areaCol, categoryCol, sectionCol, hierarchyDisplayTargetCol)
                    Next
                    afterRow += 1
                End If

                ' 直接归属于分部工程的分项工程
                For Each key In secInfo.ItemOrder
                    Dim data = secInfo.ItemData(key)
                    Dim qtys = secInfo.ItemQty(key)

                    ' afterTotalQty adds every quantity column of each output item, the same way
                    ' totalBefore sums all quantity columns.
                    afterTotalQty += qtys.Values.Sum()

                    For c = 0 To staticColCount - 1
                        Dim col = outputStaticColumns(c).SourceColumnIndex
                        ' Quantity cells go through BuildQuantityOutputValue together with the
                        ' item's source row and merge count. Other cells take the stored row copy.
                        ' The 序号 column reads pivotCols(0) here and is renumbered later.
                        If quantityColSet.Contains(col) Then
                            Dim qty = If(qtys.ContainsKey(col), qtys(col), 0.0)
                            afterData(afterRow, c) = BuildQuantityOutputValue(qty, formulas, secInfo.ItemSourceRow(key), col, secInfo.ItemMergeCount(key))
                        Else
                            afterData(afterRow, c) = data(col - 1)
                        End If
                    Next

                    For i = 0 To categoryCount - 1
                        Dim catQtys = secInfo.ItemCategoryQty(key)
                        For qc = 0 To quantityCols.Count - 1
                            ' Category cells pass only through FormatQuantity, without the source
                            ' row or merge count that the plain quantity cells use.
                            Dim q = GetCategoryQuantity(catQtys, categoryKeys(i), quantityCols(qc))
                            afterData(afterRow, staticColCount + i * quantityCols.Count + qc) = FormatQuantity(q)
                        Next
                    Next

                    ' 合计 columns exist only with categories, and each takes the item's overall
                    ' quantity for that column.
                    If categoryCount > 0 Then
                        For qc = 0 To quantityCols.Count - 1
                            Dim sourceCol = quantityCols(qc)
                            Dim q = If(qtys.ContainsKey(sourceCol), qtys(sourceCol), 0.0)
                            afterData(afterRow, staticColCount + categoryQtyColCount + qc) = BuildQuantityOutputValue(q, formulas, secInfo.ItemSourceRow(key), sourceCol, secInfo.ItemMergeCount(key))
                        Next
                    End If

                    afterRow += 1
                Next

                For Each subSecKey In secInfo.SubSegmentOrder
                    Dim subSegment = secInfo.SubSegmentMap(subSecKey)

                    ' A sub-section header row is read from SubSectionRow, which always holds a
                    ' real source row number.
                    For c = 0 To staticColCount - 1
                        afterData(afterRow, c) = GetHierarchyDisplayValue(values,
                                                          subSegment.SubSectionRow,
                                                          outputStaticColumns(c).SourceColumnIndex,
                                                          rowTypes, areaCol, categoryCol, sectionCol, hierarchyDisplayTargetCol)
                    Next
                    afterRow += 1

                    For Each key In subSegment.ItemOrder
                        Dim data = subSegment.ItemData(key)
                        Dim qtys = subSegment.ItemQty(key)

                        ' Sub-section items add to the same running total as direct items.
                        afterTotalQty += qtys.Values.Sum()

                        For c = 0 To staticColCount - 1
                            Dim col = outputStaticColumns(c).SourceColumnIndex
                            If quantityColSet.Contains(col) Then
                                Dim qty = If(qtys.ContainsKey(col), qtys(col), 0.0)
                                afterData(afterRow, c) = BuildQuantityOutputValue(qty, formulas, subSegment.ItemSourceRow(key), col, subSegment.ItemMergeCount(key))
                            Else
                                afterData(afterRow, c) = data(col - 1)
                            End If
                        Next

                        For i = 0 To categoryCount - 1
                            Dim catQtys = subSegment.ItemCategoryQty(key)
                            For qc = 0 To quantityCols.Count - 1
                                Dim q = GetCategoryQuantity(catQtys, categoryKeys(i), quantityCols(qc))
                                afterData(afterRow, staticColCount + i * quantityCols.Count + qc) = FormatQuantity(q)
                            Next
                        Next

                        If categoryCount > 0 Then
                            For qc = 0 To quantityCols.Count - 1
                                Dim sourceCol = quantityCols(qc)
                                Dim q = If(qtys.ContainsKey(sourceCol), qtys(sourceCol), 0.0)
                                afterData(afterRow, staticColCount + categoryQtyColCount + qc) = BuildQuantityOutputValue(q, formulas, subSegment.ItemSourceRow(key), sourceCol, subSegment.ItemMergeCount(key))
                            Next
                        End If

                        afterRow += 1
                    Next
                Next
            Next

            progressForm.UpdateStatus("请选择写入方式...", 45)
            AddInExecutionGuard.Pulse()

            Dim writeChoice As DialogResult
            ' The loop lets the flow come back to this question: a Retry from WriteToCostTemplate
            ' continues the loop and asks again.
            Do
                writeChoice = ShowOwnedQuestion(progressForm,
                                                    "请选择写入方式：" & vbCrLf &
                                                    "是（Yes）：写入成本模板" & vbCrLf &
                                                    "否（No）：新建表写入",
                                                    "清单同类项合并", MessageBoxIcon.Question)
                ' Retry here leaves the method at once with _pivotFlowReturned set and nothing
                ' written. The progress dialog is not closed on this path.
                If writeChoice = DialogResult.Retry Then
                    _pivotFlowReturned = True
                    Return
                End If

                ' Any result other than Yes or Retry breaks out of the loop and leads to the
                ' new-sheet branch.
                If writeChoice <> DialogResult.Yes Then
                    Exit Do
                End If

                progressForm.UpdateStatus("正在准备成本模板数据...", 50)
                AddInExecutionGuard.Pulse()

                ' The template uses the same filtered preview list as the new sheet but pulls
                ' quantity columns out, so they always follow the static columns. No 序号 column is
                ' inserted here.
                Dim costOutputColumnsForSegment As New List(Of BillPivotPreviewDialog.PreviewOutputColumn)()
                Dim costQuantitySourceColsForSegment As New List(Of Integer)()
                Dim costQuantityHeadersForSegment As New List(Of String)()
                Dim costQuantitySourceColSetForSegment As New HashSet(Of Integer)()

                For Each col In previewNonHierarchySharedColumnsForSegment
                    Dim sourceCol = col.SourceColumnIndex

                    ' Each quantity column is taken once, with its preview header, in preview
                    ' order.
                    If quantityColSet.Contains(sourceCol) Then
                        If Not costQuantitySourceColSetForSegment.Contains(sourceCol) Then
                            costQuantitySourceColSetForSegment.Add(sourceCol)
                            costQuantitySourceColsForSegment.Add(sourceCol)
                            costQuantityHeadersForSegment.Add(col.HeaderText)
                        End If
                        Continue For
                    End If

                    If IsSharedHierarchyColumn(sourceCol, areaCol, categoryCol, sectionCol) AndAlso sourceCol <> hierarchyDisplayTargetCol Then Continue For
                    ' The area column is also left out unless it doubles as a pivot, section or
                    ' unit column.
                    If areaCol > 0 AndAlso sourceCol = areaCol AndAlso
               Not pivotCols.Contains(sourceCol) AndAlso
               sourceCol <> sectionCol AndAlso
               sourceCol <> categoryCol Then
                        Continue For
                    End If

                    costOutputColumnsForSegment.Add(col)
                Next

                ' When the preview holds no quantity column, all quantity columns are used with
                ' the headers built in step 0.
                If costQuantitySourceColsForSegment.Count = 0 Then
                    For qc = 0 To quantityCols.Count - 1
                        costQuantitySourceColsForSegment.Add(quantityCols(qc))
                        costQuantityHeadersForSegment.Add(quantityHeaders(qc))
                    Next
                End If

                ' A header still equal to its default "列N" (compared ignoring case) becomes blank
                ' in the first three template columns and stays "列N" after them. Example: column 4
                ' still named "列4" at template position 0 gives "", and at position 5 gives "列4".
                Dim costHeaderNamesForSegment As New List(Of String)()
                For Each col In costOutputColumnsForSegment
                    Dim defaultHeaderName = "列" & col.SourceColumnIndex.ToString(CultureInfo.InvariantCulture)
                    Dim previewHeaderName = If(col.HeaderText, "").Trim()
                    If String.Equals(previewHeaderName, defaultHeaderName, StringComparison.OrdinalIgnoreCase) Then
                        costHeaderNamesForSegment.Add(If(costHeaderNamesForSegment.Count < 3, "", defaultHeaderName))
                    Else
                        costHeaderNamesForSegment.Add(previewHeaderName)
                    End If
                Next

                ' Without categories the template gets one column per quantity column. With them
                ' it gets categories × quantity columns and no 合计 block. Example: 3 × 2 gives 6
                ' columns.
                Dim costQtyTotalColsForSegment As Integer = If(categoryCount > 0, categoryCount * costQuantitySourceColsForSegment.Count, costQuantitySourceColsForSegment.Count)
                Dim costTotalColsForSegment As Integer = costOutputColumnsForSegment.Count + costQtyTotalColsForSegment
                ' costData has no header rows: row 0 is the first hierarchy row, and its totalRows
                ' rows are filled in the same order as afterData.
                Dim costDataForSegment(totalRows - 1, costTotalColsForSegment - 1) As Object
                Dim costDataRowForSegment = 0

                For Each secInfo In sectionList
                    If secInfo.SectionRow >= 0 Then
                        For c = 0 To costOutputColumnsForSegment.Count - 1
                            costDataForSegment(costDataRowForSegment, c) = GetHierarchyDisplayValue(values, secInfo.SectionRow,
                                                                                    costOutputColumnsForSegment(c).SourceColumnIndex,
                                                                                    rowTypes, areaCol, categoryCol, sectionCol, hierarchyDisplayTargetCol)
                        Next
                        costDataRowForSegment += 1
                    End If

                    For Each key In secInfo.ItemOrder
                        Dim rowData = secInfo.ItemData(key)

                        For c = 0 To costOutputColumnsForSegment.Count - 1
                            ' Item static cells come straight from the row copy. Quantity columns
                            ' were excluded from costOutputColumnsForSegment, so no quantity
                            ' handling is needed here.
                            costDataForSegment(costDataRowForSegment, c) = rowData(costOutputColumnsForSegment(c).SourceColumnIndex - 1)
                        Next

                        ' Mirrors the new-sheet layout. Without categories each quantity goes
                        ' through BuildQuantityOutputValue. With categories each cell is
                        ' FormatQuantity at offset static count + catIndex × quantity count + qc.
                        If categoryCount = 0 Then
                            Dim qtys = secInfo.ItemQty(key)
                            For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                                Dim sourceCol = costQuantitySourceColsForSegment(qc)
                                Dim q = If(qtys.ContainsKey(sourceCol), qtys(sourceCol), 0.0)
                                costDataForSegment(costDataRowForSegment, costOutputColumnsForSegment.Count + qc) = BuildQuantityOutputValue(q, formulas, secInfo.ItemSourceRow(key), sourceCol, secInfo.ItemMergeCount(key))
                            Next
                        Else
                            Dim catQtys = secInfo.ItemCategoryQty(key)
                            For catIndex = 0 To categoryCount - 1
                                For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                                    Dim q = GetCategoryQuantity(catQtys, categoryKeys(catIndex), costQuantitySourceColsForSegment(qc))
                                    costDataForSegment(costDataRowForSegment, costOutputColumnsForSegment.Count + catIndex * costQuantitySourceColsForSegment.Count + qc) = FormatQuantity(q)
                                Next
                            Next
                        End If

                        costDataRowForSegment += 1
                    Next

                    For Each subSecKey In secInfo.SubSegmentOrder
                        Dim subSegment = secInfo.SubSegmentMap(subSecKey)

                        For c = 0 To costOutputColumnsForSegment.Count - 1
                            costDataForSegment(costDataRowForSegment, c) = GetHierarchyDisplayValue(values,
                                                                                    subSegment.SubSectionRow,
                                                                                    costOutputColumnsForSegment(c).SourceColumnIndex,
                                                                                    rowTypes, areaCol, categoryCol, sectionCol, hierarchyDisplayTargetCol)
                        Next
                        costDataRowForSegment += 1

                        For Each key In subSegment.ItemOrder
                            Dim rowData = subSegment.ItemData(key)

                            For c = 0 To costOutputColumnsForSegment.Count - 1
                                costDataForSegment(costDataRowForSegment, c) = rowData(costOutputColumnsForSegment(c).SourceColumnIndex - 1)
                            Next

                            If categoryCount = 0 Then
                                Dim qtys = subSegment.ItemQty(key)
                                For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                                    Dim sourceCol = costQuantitySourceColsForSegment(qc)
                                    Dim q = If(qtys.ContainsKey(sourceCol), qtys(sourceCol), 0.0)
                                    costDataForSegment(costDataRowForSegment, costOutputColumnsForSegment.Count + qc) = BuildQuantityOutputValue(q, formulas, subSegment.ItemSourceRow(key), sourceCol, subSegment.ItemMergeCount(key))
                                Next
                            Else
                                Dim catQtys = subSegment.ItemCategoryQty(key)
                                For catIndex = 0 To categoryCount - 1
                                    For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                                        Dim q = GetCategoryQuantity(catQtys, categoryKeys(catIndex), costQuantitySourceColsForSegment(qc))
                                        costDataForSegment(costDataRowForSegment, costOutputColumnsForSegment.Count + catIndex * costQuantitySourceColsForSegment.Count + qc) = FormatQuantity(q)
                                    Next
                                Next
                            End If

                            costDataRowForSegment += 1
                        Next
                    Next
                Next

                Dim costHeadersForSegment As New List(Of String)()
                Dim costDirectSegmentsForSegment As New List(Of Double)()
                ' Without categories, the expected totals are the step-1 beforeQty values, in the
                ' same order as the headers.
                If categoryCount = 0 Then
                    For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                        costHeadersForSegment.Add(costQuantityHeadersForSegment(qc))
                        costDirectSegmentsForSegment.Add(beforeQty(costQuantitySourceColsForSegment(qc)))
                    Next
                    Dim directTemplateChoice = WriteToCostTemplate(app, costDataForSegment, totalRows, costTotalColsForSegment,
                                            costHeadersForSegment, costDirectSegmentsForSegment, progressForm,
                                            False, costHeaderNamesForSegment, Nothing, Nothing, Nothing)
                    ' Retry asks the write question again. Any other result except OK sets
                    ' _pivotFlowReturned and returns. OK leaves the loop.
                    If directTemplateChoice = DialogResult.Retry Then
                        Continue Do
                    End If

                    If directTemplateChoice <> DialogResult.OK Then
                        _pivotFlowReturned = True
                        Return
                    End If

                    Exit Do
                End If

                For catIndex = 0 To categoryCount - 1
                    For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                        costHeadersForSegment.Add(BuildCategoryLeafHeader(categoryKeys(catIndex),
                                                     costQuantityHeadersForSegment(qc),
                                                     costQuantitySourceColsForSegment.Count))
                        ' Each expected category total is recomputed from the source rows. It sums
                        ' every typed row that is not one of the four hierarchy types and whose
                        ' first-pass key equals this category. Example: key K in quantity column
                        ' 6, with rows 10 and 12 holding 3 and 2.5, gives 5.5.
                        Dim categorySectionQty As Double = 0.0
                        For r = 1 To rowCount
                            If Not rowTypes.ContainsKey(r) Then Continue For
                            Dim rt = GetRowType(rowTypes, r)
                            If rt = "标段/区域" OrElse rt = "单位工程" OrElse rt = "分部工程" OrElse rt = "子分部工程" Then Continue For
                            Dim keyOfRow As String = ""
                            If useAreaCategoryKey Then rowCategoryKey.TryGetValue(r, keyOfRow)
                            If keyOfRow = categoryKeys(catIndex) Then
                                categorySectionQty += SafeToDouble(values(r, costQuantitySourceColsForSegment(qc)))
                            End If
                        Next
                        costDirectSegmentsForSegment.Add(categorySectionQty)
                    Next
                Next

                ' The parent header of each template quantity column is the area part of its key,
                ' repeated once per quantity column. The list is passed only when at least one
                ' entry is non-blank, otherwise Nothing.
                Dim costParentHeadersForSegment As New List(Of String)()
                For catIndex = 0 To categoryCount - 1
                    For qc = 0 To costQuantitySourceColsForSegment.Count - 1
                        costParentHeadersForSegment.Add(GetCategoryKeyArea(categoryKeys(catIndex)))
                    Next
                Next

                Dim costTemplateChoice = WriteToCostTemplate(app, costDataForSegment, totalRows, costTotalColsForSegment,
                                            costHeadersForSegment, costDirectSegmentsForSegment, progressForm,
                                            False, costHeaderNamesForSegment, Nothing, Nothing,
                                            If(costParentHeadersForSegment.Any(Function(parentName) Not String.IsNullOrWhiteSpace(parentName)),
                                               costParentHeadersForSegment,
                                               Nothing))
                If costTemplateChoice = DialogResult.Retry Then
                    Continue Do
                End If

                If costTemplateChoice <> DialogResult.OK Then
                    _pivotFlowReturned = True
                    Return
                End If

                Exit Do
            Loop

            ' writeChoice is Yes here only after the template write returned OK, because every
            ' other template result continues the loop or returns.
            If writeChoice = DialogResult.Yes Then
                Dim costAppliedSheet = TryCast(app.ActiveSheet, Excel.Worksheet)
                If costAppliedSheet IsNot Nothing Then
                    progressForm.UpdateStatus("正在设置分部工程分组格式...", 92)
                    AddInExecutionGuard.Pulse()
                    ' The outline is applied to whichever sheet is active after writing. The
                    ' template call passes 5 and 0 where the new-sheet call passes 1 and the
                    ' header-row count. Both calls rely on sectionList being in the same order the
                    ' rows were written.
                    ApplyHierarchyOutline(costAppliedSheet, 5, 0, sectionList, 1)
                End If
            Else
                ' ---- 第5步：写入新工作表（保留层级结构） ----
                Dim afterDirectSegments As New List(Of Integer)()
                Dim afterDirectSegmentQty As New Dictionary(Of Integer, Double)()
                For i = 0 To staticColCount - 1
                    Dim col = outputStaticColumns(i).SourceColumnIndex
                    ' Static quantity columns remain only when there are no categories. They
                    ' expect the step-1 beforeQty value of their source column.
                    If quantityColSet.Contains(col) Then
                        Dim outCol = i + 1
                        afterDirectSegments.Add(outCol)
                        afterDirectSegmentQty(outCol) = beforeQty(col)
                    End If
                Next

                For catIndex = 0 To categoryCount - 1
                    For qc = 0 To quantityCols.Count - 1
                        ' Example: 5 static columns, 2 quantity columns, category 1 and qc 0 give
                        ' 5 + 2 + 0 + 1 = output column 8.
                        Dim outCol = staticColCount + catIndex * quantityCols.Count + qc + 1
                        afterDirectSegments.Add(outCol)
                        Dim categorySectionQty As Double = 0.0
                        For r = 1 To rowCount
                            If Not rowTypes.ContainsKey(r) Then Continue For
                            Dim rowType = GetRowType(rowTypes, r)
                            If rowType = "标段/区域" OrElse rowType = "单位工程" OrElse rowType = "分部工程" OrElse rowType = "子分部工程" Then Continue For
                            Dim keyOfRow As String = ""
                            If useAreaCategoryKey Then rowCategoryKey.TryGetValue(r, keyOfRow)
                            If keyOfRow = categoryKeys(catIndex) Then
                                categorySectionQty += SafeToDouble(values(r, quantityCols(qc)))
                            End If
                        Next
                        afterDirectSegmentQty(outCol) = categorySectionQty
                    Next
                Next

                If categoryCount > 0 Then
                    For qc = 0 To quantityCols.Count - 1
                        ' 合计 columns expect the full beforeQty total of their quantity column.
                        Dim outCol = staticColCount + categoryQtyColCount + qc + 1
                        afterDirectSegments.Add(outCol)
                        afterDirectSegmentQty(outCol) = beforeQty(quantityCols(qc))
                    Next
                End If

                Dim afterHeaderGroups As List(Of HeaderMergeGroup) = Nothing
                ' Only a two-row header gets merge groups for the category blocks. A single-row
                ' header passes Nothing.
                If afterHeaderRows >= 2 Then
                    afterHeaderGroups = BuildCategoryHeaderGroups(staticColCount, categoryKeys, quantityCols.Count, True)
                End If
                WriteToNewSheet(app, afterData, totalRows + afterHeaderRows, afterTotalCols,
                                afterDirectSegmentQty, afterDirectSegments, progressForm, afterHeaderRows, afterHeaderGroups)

                ' 设置分部工程分组格式
                Dim afterAppliedSheet = TryCast(app.ActiveSheet, Excel.Worksheet)
                If afterAppliedSheet IsNot Nothing Then
                    progressForm.UpdateStatus("正在设置分部工程分组格式...", 92)
                    AddInExecutionGuard.Pulse()
                    ' The outline starts below the header rows of the new sheet, using the same
                    ' segment order that filled afterData.
                    ApplyHierarchyOutline(afterAppliedSheet, 1, afterHeaderRows, sectionList, 1)
                End If
            End If

            progressForm.UpdateStatus("透视整理完成。", 100)
            AddInExecutionGuard.Pulse()
            ' Blocks the thread for 300 ms after the 100% status, before the dialog is hidden.
            System.Threading.Thread.Sleep(300)

            ' Only real sections are counted, so the virtual segment does not raise the reported
            ' section count.
            Dim sectionCount = 0
            For Each secInfo In sectionList
                If secInfo.SectionRow >= 0 Then
                    sectionCount += 1
                End If
            Next

            Dim writeDest As String = If(writeChoice = DialogResult.Yes, "成本模板", "新工作表")
            Dim msg As String = $"同类项合并完成（层级模式），结果已写入{writeDest}。" & vbCrLf &
                   $"分部工程节数：{sectionCount}" & vbCrLf &
                   $"合并后分项行数：{totalItems}" & vbCrLf &
                   $"合并前工程量合计：{FormatQuantity(totalBefore)}" & vbCrLf &
                   $"合并后工程量合计：{FormatQuantity(afterTotalQty)}"

            ' The 0.0001 tolerance absorbs floating-point rounding. For example, 120.5 against
            ' 120.49995 passes. totalBefore counts only 分项工程 rows, while afterTotalQty adds
            ' whatever quantities the segments hold.
            If Math.Abs(totalBefore - afterTotalQty) < 0.0001 Then
                msg &= vbCrLf & "校验通过：合并前后工程量一致。"
            Else
                msg &= vbCrLf & "警告：合并前后工程量不一致，请检查数据！"
            End If

            HideProgressBeforeMessage(progressForm)
            CloseCurrentDialog()
            ShowTopMostMessage(msg, "清单同类项合并", MessageBoxIcon.Information)
        End Sub

        ''' <summary>
        ''' 返回同时承担标段/区域、单位工程、分部工程中两种以上角色的列；没有则返回 -1。
        ''' </summary>
        Private Shared Function ResolveSharedHierarchyColumn(areaCol As Integer, categoryCol As Integer, sectionCol As Integer) As Integer
            ' Each pair of roles is tested in turn. When all three columns are equal, the first
            ' test already returns areaCol.
            If areaCol > 0 AndAlso categoryCol > 0 AndAlso areaCol = categoryCol Then Return areaCol
            If areaCol > 0 AndAlso sectionCol > 0 AndAlso areaCol = sectionCol Then Return areaCol
            If categoryCol > 0 AndAlso sectionCol > 0 AndAlso categoryCol = sectionCol Then Return categoryCol
            Return -1
        End Function

        ''' <summary>
        ''' Counts how many of the three roles the column fills, ignoring absent roles. Example:
        ''' area 2, unit 2 and section 4 make column 2 shared (2 hits), while column 4 is not (1
        ''' hit). A non-positive column is never shared.
        ''' </summary>
        Private Shared Function IsSharedHierarchyColumn(col As Integer, areaCol As Integer, categoryCol As Integer, sectionCol As Integer) As Boolean
            If col <= 0 Then Return False
            Dim hits As Integer = 0
            If areaCol > 0 AndAlso col = areaCol Then hits += 1
            If categoryCol > 0 AndAlso col = categoryCol Then hits += 1
            If sectionCol > 0 AndAlso col = sectionCol Then hits += 1
            Return hits > 1
        End Function

        ''' <summary>
        ''' colHeaders is indexed directly with col, with no offset. An out-of-range index or a
        ''' blank entry gives "列N". Example: column 7 with no header gives "列7".
        ''' </summary>
        Private Shared Function ResolveColumnHeader(colHeaders As String(), col As Integer) As String
            Dim header As String = ""
            If colHeaders IsNot Nothing AndAlso col >= 0 AndAlso col < colHeaders.Length Then header = If(colHeaders(col), "").Trim()
            If String.IsNullOrWhiteSpace(header) Then header = "列" & col.ToString(CultureInfo.InvariantCulture)
            Return header
        End Function

        ''' <summary>
        ''' 预览确认的输出列（按显示顺序），未改名的“列N”取清单表头；单位工程列、标段/区域列不在其中时补在最前面（预览中共用列不显示）。
        ''' 没有预览列时按源列顺序输出全部列。
        ''' </summary>
        Private Shared Function BuildHierarchyPreviewOutputColumns(previewOutputColumns As List(Of BillPivotPreviewDialog.PreviewOutputColumn),
                                                                   colCount As Integer, colHeaders As String(),
                                                                   categoryCol As Integer, areaCol As Integer) As List(Of BillPivotPreviewDialog.PreviewOutputColumn)
            Dim result As New List(Of BillPivotPreviewDialog.PreviewOutputColumn)()
            Dim seen As New HashSet(Of Integer)()
            If previewOutputColumns IsNot Nothing AndAlso previewOutputColumns.Count > 0 Then
                ' Preview columns are taken in DisplayIndex order. Entries outside 1..colCount, or
                ' repeating a source column already seen (seen.Add returns False), are dropped.
                For Each col In previewOutputColumns.OrderBy(Function(c) c.DisplayIndex)
                    If col.SourceColumnIndex <= 0 OrElse col.SourceColumnIndex > colCount OrElse Not seen.Add(col.SourceColumnIndex) Then Continue For
                    ' An unrenamed default header "列N" is replaced with the sheet header. This
                    ' comparison is case-sensitive, unlike the template header check.
                    If String.Equals(If(col.HeaderText, "").Trim(), "列" & col.SourceColumnIndex.ToString(CultureInfo.InvariantCulture)) Then col.HeaderText = ResolveColumnHeader(colHeaders, col.SourceColumnIndex)
                    result.Add(col)
                Next
            Else
                ' Without preview columns, every source column 1..colCount is output under its
                ' sheet header.
                For c = 1 To colCount
                    seen.Add(c)
                    result.Add(New BillPivotPreviewDialog.PreviewOutputColumn() With {.SourceColumnIndex = c, .HeaderText = ResolveColumnHeader(colHeaders, c)})
                Next
            End If
            ' The unit column is inserted first and the area column next, each at position 0, so
            ' when both are missing the area column ends up in front. Example: unit 4 and area 2
            ' both absent make the list start with 2, 4.
            For Each roleCol In {categoryCol, areaCol}
                If roleCol <= 0 OrElse roleCol > colCount OrElse seen.Contains(roleCol) Then Continue For
                seen.Add(roleCol)
                result.Insert(0, New BillPivotPreviewDialog.PreviewOutputColumn() With {.SourceColumnIndex = roleCol, .HeaderText = ResolveColumnHeader(colHeaders, roleCol)})
            Next
            ' DisplayIndex is renumbered 1..n, so it matches the final order including inserted
            ' columns.
            For i = 0 To result.Count - 1
                result(i).DisplayIndex = i + 1
            Next
            Return result
        End Function

        ''' <summary>
        ''' 层级名称显示列：表头含“项目名称”的列优先，其次第 3 列，再次第一个非共用、非工程量列；都没有时返回 -1。
        ''' </summary>
        Private Shared Function ResolveHierarchyDisplayTargetColumn(colCount As Integer, pivotCols As List(Of Integer), quantityCols As List(Of Integer),
                                                                    colHeaders As String(), areaCol As Integer, categoryCol As Integer, sectionCol As Integer,
                                                                    columns As List(Of BillPivotPreviewDialog.PreviewOutputColumn)) As Integer
            If columns Is Nothing OrElse columns.Count = 0 Then Return -1
            Dim quantityLookup As New HashSet(Of Integer)(If(quantityCols, New List(Of Integer)()).Where(Function(q) q > 0))
            ' Candidates keep the preview order and exclude out-of-range, shared hierarchy and
            ' quantity columns. Example: candidates [2, 3, 5] where column 5's header contains
            ' 项目名称 return 5 even though 3 is present.
            Dim candidates = columns.Select(Function(c) c.SourceColumnIndex).
                Where(Function(ci) ci > 0 AndAlso ci <= colCount AndAlso Not IsSharedHierarchyColumn(ci, areaCol, categoryCol, sectionCol) AndAlso Not quantityLookup.Contains(ci)).ToList()
            For Each ci In candidates
                If ResolveColumnHeader(colHeaders, ci).IndexOf("项目名称", StringComparison.OrdinalIgnoreCase) >= 0 Then Return ci
            Next
            If candidates.Contains(3) Then Return 3
            Return If(candidates.Count > 0, candidates(0), -1)
        End Function

        ''' <summary>
        ''' 分部/子分部行在层级显示列中显示分部工程列的文字，其余单元格取本列原值。
        ''' </summary>
        Private Shared Function GetHierarchyDisplayValue(values(,) As Object, row As Integer, sourceCol As Integer, rowTypes As Dictionary(Of Integer, String),
                                                         areaCol As Integer, categoryCol As Integer, sectionCol As Integer, displayTargetCol As Integer) As Object
            ' Bounds are checked against the array's own bounds, so 1-based Excel arrays work. An
            ' out-of-range row or column yields Nothing instead of an exception.
            If values Is Nothing OrElse row < values.GetLowerBound(0) OrElse row > values.GetUpperBound(0) Then Return Nothing
            Dim rowType = GetRowType(rowTypes, row)
            Dim readCol = sourceCol
            ' Only a section or sub-section row, only in the display column, and only when a
            ' section column exists, reads the section column instead. Example: display column 3,
            ' section column 2 and a 分部工程 row read column 2.
            If sectionCol > 0 AndAlso displayTargetCol > 0 AndAlso sourceCol = displayTargetCol AndAlso
               (rowType = "分部工程" OrElse rowType = "子分部工程") Then
                readCol = sectionCol
            End If
            If readCol < values.GetLowerBound(1) OrElse readCol > values.GetUpperBound(1) Then Return Nothing
            Return values(row, readCol)
        End Function

        ''' <summary>
        ''' 成本模板保留列（1-based 源列）：透视列在前，再补两个附加列（小于等于 0 时忽略）；工程量列另行追加，不在其中。
        ''' </summary>
        Private Shared Function BuildTemplateKeepColumns(pivotCols As List(Of Integer), quantityCols As List(Of Integer), extraCol1 As Integer, extraCol2 As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)()
            Dim quantitySet As New HashSet(Of Integer)(If(quantityCols, New List(Of Integer)()))
            ' Nothing lists count as empty. Non-positive, quantity and repeated columns are
            ' skipped while first-seen order is kept. Example: pivot [2, 3], quantity [3, 6] and
            ' extras 5 and 2 give [2, 5].
            For Each c In If(pivotCols, New List(Of Integer)()).Concat({extraCol1, extraCol2})
                If c > 0 AndAlso Not quantitySet.Contains(c) AndAlso Not result.Contains(c) Then result.Add(c)
            Next
            Return result
        End Function

    End Class

End Namespace
