' Runs a one-click quantity extraction in Excel: the user picks worksheets from the active
' workbook, and each sheet is prepared by filling merged cells, detecting a header row and fixing
' a source range. Each sheet is then configured in its own dialog. Execute drives this wizard, and
' the back buttons of the sheet and preview dialogs edit its configured-sheet list and skipped
' count in place. BuildMergedResult merges rows by section plus pivot texts and splits quantities
' per category key, and InsertSectionRows adds section title rows. WriteMergedRowsToCostTemplate
' then writes the rows to the cost template, styles the active sheet and groups its rows.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.清单透视整理

Namespace 工作表工具.一键提量
    Friend NotInheritable Class OneClickQuantityUseCase
        ''' <summary>
        ''' Exact header text, compared ignoring case. It scores a flat 80 in header detection and
        ''' is looked up to fill the plan's CalculationProjectColumnIndex.
        ''' </summary>
        Private Const CalculationProjectHeader As String = "计算项目-楼层"

        ''' <summary>
        ''' Private constructor, so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Entry point of the command. Each stage ends the whole command with a message on cancel
        ''' or on an empty result. Unexpected exceptions are caught by the outer handler and shown
        ''' as an error dialog instead of propagating into Excel.
        ''' </summary>
        Public Shared Sub Execute()

            Try
                Dim app As Excel.Application = Globals.ThisAddIn.Application
                If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then
                    WinFormsDialogHelper.ShowTopMostMessage("请先打开需要提量的工作簿。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' Only Worksheet objects are offered; other sheet types fail the TryCast in
                ' CollectWorksheets and are left out.
                Dim allSheets = CollectWorksheets(app.ActiveWorkbook)
                If allSheets.Count = 0 Then
                    WinFormsDialogHelper.ShowTopMostMessage("当前工作簿没有可处理的工作表。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                ' The outer Do loop repeats worksheet selection when the user steps back past the
                ' first sheet dialog. skippedCount is reset on each pass, so it only counts sheets
                ' from the latest selection.
                Dim skippedCount As Integer = 0
                Dim configuredSheets As List(Of OneClickQuantityConfiguredSheet) = Nothing
                Do
                    Dim worksheets As List(Of Excel.Worksheet) = Nothing
                    Using dialog As New OneClickQuantityWorksheetSelectDialog(allSheets, TryCast(app.ActiveSheet, Excel.Worksheet))
                        If dialog.ShowDialog() <> DialogResult.OK OrElse dialog.SelectedWorksheets Is Nothing OrElse dialog.SelectedWorksheets.Count = 0 Then
                            Exit Sub
                        End If
                        worksheets = dialog.SelectedWorksheets
                    End Using

                    Dim sheetPlans = New List(Of OneClickQuantitySheetPlan)()
                    skippedCount = 0
                    For Each ws In worksheets
                        If ws Is Nothing Then
                            Continue For
                        End If

                        Dim plan As OneClickQuantitySheetPlan = Nothing
                        ' A failure while preparing one sheet is reported and counted as skipped,
                        ' and the remaining selected sheets are still prepared.
                        Try
                            plan = PrepareWorksheet(ws)
                        Catch ex As Exception
                            skippedCount += 1
                            WinFormsDialogHelper.ShowTopMostMessage("工作表「" & GetWorksheetName(ws) & "」预处理失败：" & ex.Message, "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Continue For
                        End Try

                        ' Plans without a source range or without header texts cannot be
                        ' configured and count as skipped without a message.
                        If plan Is Nothing OrElse plan.SourceRange Is Nothing OrElse plan.Headers.Count = 0 Then
                            skippedCount += 1
                            Continue For
                        End If

                        sheetPlans.Add(plan)
                    Next

                    If sheetPlans.Count = 0 Then
                        WinFormsDialogHelper.ShowTopMostMessage("没有可执行的一键提量配置。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    configuredSheets = New List(Of OneClickQuantityConfiguredSheet)()
                    Dim i As Integer = 0
                    ' skippedIndices remembers which plan indices were skipped in this pass, so
                    ' stepping back and skipping the same sheet again does not count it twice.
                    Dim skippedIndices As New HashSet(Of Integer)()
                    Dim goBackToSheetSelection As Boolean = False
                    While i < sheetPlans.Count
                        Dim plan = sheetPlans(i)
                        Using dialog As New OneClickQuantitySheetDialog(plan)
                            Dim sheetResult = dialog.ShowDialog()

                            ' Back from the first sheet returns to worksheet selection. Otherwise
                            ' the index steps back by one, and the configurations for that plan
                            ' and any later plans are dropped so they are rebuilt going forward.
                            ' Example: with plans 0 and 1 configured and the dialog for plan 2
                            ' open, back sets i to 1 and removes the entry for plan 1.
                            If sheetResult = DialogResult.Retry AndAlso dialog.BackRequested Then
                                If i <= 0 Then
                                    goBackToSheetSelection = True
                                    Exit While
                                End If
                                i -= 1
                                If configuredSheets.Count > 0 Then
                                    configuredSheets.RemoveAll(Function(c) sheetPlans.IndexOf(c.Plan) >= i)
                                End If
                                Continue While
                            End If

                            ' Cancel, a missing options object or options marked Cancelled skip
                            ' this sheet, and the wizard still moves on to the next one.
                            If sheetResult <> DialogResult.OK OrElse dialog.ResultOptions Is Nothing OrElse dialog.ResultOptions.Cancelled Then
                                If skippedIndices.Add(i) Then
                                    skippedCount += 1
                                End If
                                i += 1
                                Continue While
                            End If

                            ' Configuring a sheet that was skipped earlier in this pass undoes its
                            ' skip count. Stale entries for this or later plans are removed before
                            ' adding, so configuredSheets stays ordered by plan index with one
                            ' entry per plan.
                            If skippedIndices.Remove(i) Then
                                skippedCount -= 1
                            End If
                            If configuredSheets.Count > 0 Then
                                configuredSheets.RemoveAll(Function(c) sheetPlans.IndexOf(c.Plan) >= i)
                            End If

                            configuredSheets.Add(New OneClickQuantityConfiguredSheet() With {
                                .Plan = plan,
                                .Options = dialog.ResultOptions
                            })
                            i += 1
                        End Using
                    End While

                    ' Only the back-from-first-sheet case loops to the selection dialog again; a
                    ' normally finished pass leaves the Do loop.
                    If Not goBackToSheetSelection Then
                        Exit Do
                    End If
                Loop While True

                If configuredSheets.Count = 0 Then
                    WinFormsDialogHelper.ShowTopMostMessage("没有可执行的一键提量配置。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                Dim mergedResult As OneClickQuantityMergedResult = Nothing
                ' Merge, preview and optional re-editing repeat until the preview is confirmed.
                ' Every back step from the preview rebuilds the merged result from the updated
                ' configurations.
                Do
                    Try
                        mergedResult = BuildMergedResult(configuredSheets)
                    Catch ex As InvalidOperationException
                        WinFormsDialogHelper.ShowTopMostMessage(ex.Message, "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try

                    If mergedResult Is Nothing OrElse mergedResult.Rows.Count = 0 Then
                        WinFormsDialogHelper.ShowTopMostMessage("没有提取到可写入成本模板的数据。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    Using previewDialog As New OneClickQuantityPreviewDialog(mergedResult.Rows)
                        Dim previewResult = previewDialog.ShowDialog()

                        ' Back from the preview reopens the dialog of the last configured sheet.
                        ' Further backs walk toward earlier sheets and park each popped sheet,
                        ' with its old options, in pendingSheets. On OK the re-edited sheet is
                        ' appended and the parked sheets follow it, so the original order is kept.
                        ' Backing past the first configured sheet, or cancelling, ends the
                        ' command.
                        If previewResult = DialogResult.Retry AndAlso previewDialog.BackRequested Then
                            If configuredSheets.Count = 0 Then
                                Exit Sub
                            End If
                            ' backPlan is taken out of configuredSheets before its dialog opens,
                            ' so it can be added back with the new options.
                            Dim backPlan = configuredSheets(configuredSheets.Count - 1)
                            configuredSheets.RemoveAt(configuredSheets.Count - 1)
                            Dim pendingSheets As New List(Of OneClickQuantityConfiguredSheet)()

                            Dim stillEditing As Boolean = True
                            While stillEditing
                                Dim redoPlan As OneClickQuantitySheetPlan = backPlan.Plan
                                Using sheetDialog As New OneClickQuantitySheetDialog(redoPlan)
                                    Dim redoResult = sheetDialog.ShowDialog()
                                    If redoResult = DialogResult.Retry AndAlso sheetDialog.BackRequested Then
                                        If configuredSheets.Count = 0 Then
                                            Exit Sub
                                        End If
                                        ' Inserting at the front keeps pendingSheets in configured
                                        ' order. Example: with [A, B, C], two backs leave
                                        ' configured [A], backPlan B and pending [C]; OK then
                                        ' rebuilds [A, B', C].
                                        pendingSheets.Insert(0, backPlan)
                                        backPlan = configuredSheets(configuredSheets.Count - 1)
                                        configuredSheets.RemoveAt(configuredSheets.Count - 1)
                                        Continue While
                                    End If
                                    If redoResult <> DialogResult.OK OrElse sheetDialog.ResultOptions Is Nothing OrElse sheetDialog.ResultOptions.Cancelled Then
                                        Exit Sub
                                    End If
                                    configuredSheets.Add(New OneClickQuantityConfiguredSheet() With {
                                        .Plan = backPlan.Plan,
                                        .Options = sheetDialog.ResultOptions
                                    })
                                    configuredSheets.AddRange(pendingSheets)
                                    stillEditing = False
                                End Using
                            End While
                            Continue Do
                        End If

                        ' Only an OK result with Confirmed set goes on to writing. Anything else
                        ' ends the command before the cost template is touched.
                        If previewResult <> DialogResult.OK OrElse Not previewDialog.Confirmed Then
                            Exit Sub
                        End If
                        Exit Do
                    End Using
                Loop While True

                ' Writing happens once, after confirmation. The summary's row count comes from
                ' mergedResult.Rows, which by now also holds the inserted section title rows.
                WriteMergedRowsToCostTemplate(app, mergedResult)

                WinFormsDialogHelper.ShowTopMostMessage("一键提量完成。" & vbCrLf &
                    "已配置：" & configuredSheets.Count.ToString() & " 张表" & vbCrLf &
                    "已写入：" & mergedResult.Rows.Count.ToString() & " 行" & vbCrLf &
                    "已跳过：" & skippedCount.ToString() & " 张表",
                    "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                WinFormsDialogHelper.ShowTopMostMessage("一键提量失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Reads each configured sheet's source range as an array whose row 1 is the header row.
        ''' Data rows that share the same section name and the same pivot-column texts are merged
        ''' into one row. Quantities are summed into each merged row's total and, when a category
        ''' key exists, into its per-key totals. The result also records the category keys in
        ''' first-seen order, with their area parts and their sums before merging.
        ''' </summary>
        Private Shared Function BuildMergedResult(configuredSheets As List(Of OneClickQuantityConfiguredSheet)) As OneClickQuantityMergedResult
            Dim mergedResult As New OneClickQuantityMergedResult()
            Dim mergedRowsByKey As New Dictionary(Of String, OneClickQuantityMergedRow)(StringComparer.Ordinal)
            Dim unitSet As New HashSet(Of String)(StringComparer.Ordinal)
            ' Computed across all sheets before reading any rows, so a sheet without category
            ' columns still gets a category key when some other sheet has one.
            Dim hasAnyCategoryColumn As Boolean = HasConfiguredCategoryColumn(configuredSheets)

            For Each configuredSheet In configuredSheets
                If configuredSheet Is Nothing OrElse configuredSheet.Plan Is Nothing OrElse configuredSheet.Options Is Nothing Then
                    Continue For
                End If

                Dim plan = configuredSheet.Plan
                Dim options = configuredSheet.Options
                Dim values = ReadRangeValues(plan.SourceRange)
                If values Is Nothing Then
                    Continue For
                End If

                Dim rowCount As Integer = values.GetLength(0)
                Dim colCount As Integer = values.GetLength(1)
                ' Array row 1 is the header row, so data starts at row 2 even when the configured
                ' start row is smaller. ReadRangeValues returns 1-based bounds, so rowCount is
                ' also the last index.
                For rowIndex As Integer = Math.Max(2, options.StartRowIndex) To rowCount
                    If IsSourceDataRowEmpty(values, rowIndex, options, colCount) Then
                        Continue For
                    End If

                    Dim sectionName As String = ""
                    Dim categoryName As String = ""
                    Dim categoryKey As String = ""
                    Dim hasCategoryColumn As Boolean = options.CategoryColumnIndex > 0 AndAlso options.CategoryColumnIndex <= colCount
                    Dim hasAreaColumn As Boolean = options.AreaColumnIndex > 0 AndAlso options.AreaColumnIndex <= colCount
                    ' With a category column, rows whose category is blank are dropped even if
                    ' they carry a quantity. The section is the area text when present, otherwise
                    ' the sheet name. Example: area "A" and category "B" give section "A" and key
                    ' "A" + ChrW(1) + "B". A blank area gives the sheet name as section and the
                    ' key ChrW(1) + "B".
                    If hasCategoryColumn Then
                        categoryName = SafeToString(values(rowIndex, options.CategoryColumnIndex))
                        If String.IsNullOrWhiteSpace(categoryName) Then
                            Continue For
                        End If
                        Dim areaNameTemp As String = If(hasAreaColumn,
                            SafeToString(values(rowIndex, options.AreaColumnIndex)),
                            "")
                        sectionName = If(hasAreaColumn AndAlso Not String.IsNullOrWhiteSpace(areaNameTemp), areaNameTemp, GetFallbackSectionName(plan))
                        categoryKey = BuildAreaCategoryKey(categoryName, areaNameTemp, hasAreaColumn)
                    Else
                        ' Without a category column on this sheet, the sheet name is the section.
                        ' When any sheet uses categories, the sheet name also becomes the category
                        ' key, so the sheet gets its own quantity column with no area part.
                        sectionName = GetFallbackSectionName(plan)
                        If hasAnyCategoryColumn Then
                            categoryName = sectionName
                            categoryKey = categoryName
                        End If
                    End If

                    Dim headerTexts As New List(Of String)()
                    ' Pivot texts are taken in configured order, and indices that are zero or past
                    ' the array width are ignored. The first text becomes the item name, and the
                    ' rest are joined with "；" into the feature text.
                    For Each columnIndex In options.PivotColumnIndices
                        If columnIndex <= 0 OrElse columnIndex > colCount Then
                            Continue For
                        End If
                        headerTexts.Add(SafeToString(values(rowIndex, columnIndex)))
                    Next

                    Dim itemName = If(headerTexts.Count > 0, headerTexts(0), "")
                    Dim featureText = If(headerTexts.Count > 1, String.Join("；", headerTexts.GetRange(1, headerTexts.Count - 1)), "")
                    Dim itemUnit = FindUnitText(plan.Headers, values, rowIndex, options)
                    ' Empty or non-numeric quantity cells count as 0 through SafeToDouble.
                    Dim quantity = SafeToDouble(values(rowIndex, options.QuantityColumnIndex))

                    ' PrePivotSum adds the quantity of every row that was not skipped, including
                    ' rows with an empty key; the per-key sums only include rows that have a key.
                    ' Keys are listed in first-seen order, and that order fixes the order of
                    ' quantity columns in the template.
                    mergedResult.PrePivotSum += quantity
                    If categoryKey.Length > 0 Then
                        If unitSet.Add(categoryKey) Then
                            mergedResult.UnitNames.Add(categoryKey)
                            mergedResult.UnitParentNames.Add(GetCategoryKeyArea(categoryKey))
                        End If
                        If Not mergedResult.UnitPrePivotSums.ContainsKey(categoryKey) Then
                            mergedResult.UnitPrePivotSums(categoryKey) = 0
                        End If
                        mergedResult.UnitPrePivotSums(categoryKey) += quantity
                    End If

                    ' vbNullChar separates the parts, so moving text between adjacent parts does
                    ' not produce the same key: section "1" with item "23" differs from section
                    ' "12" with item "3". Example: two rows in one section with equal pivot texts
                    ' and quantities 3 and 4.5 become one row of 7.5.
                    Dim rowKey As String = sectionName & vbNullChar & String.Join(vbNullChar, headerTexts)
                    Dim mergedRow As OneClickQuantityMergedRow = Nothing
                    If Not mergedRowsByKey.TryGetValue(rowKey, mergedRow) Then
                        ' The first matching source row fixes the sheet name, sheet row, key,
                        ' item, feature and unit text; later matches only add quantity. Rows of
                        ' different categories merge when section and texts match, so UnitName
                        ' keeps the first key while UnitQuantities holds each key's share.
                        ' Example: header on sheet row 3 and array row 2 give SourceRowIndex 4.
                        mergedRow = New OneClickQuantityMergedRow() With {
                            .SourceSheetName = plan.WorksheetName,
                            .SourceRowIndex = plan.HeaderRow + rowIndex - 1,
                            .SectionName = sectionName,
                            .UnitName = categoryKey,
                            .ItemName = itemName,
                            .FeatureText = featureText,
                            .UnitText = itemUnit,
                            .Quantity = 0,
                            .RowType = "分项工程"
                        }
                        mergedRowsByKey(rowKey) = mergedRow
                        mergedResult.Rows.Add(mergedRow)
                    End If

                    mergedRow.Quantity += quantity
                    If categoryKey.Length > 0 Then
                        If Not mergedRow.UnitQuantities.ContainsKey(categoryKey) Then
                            mergedRow.UnitQuantities(categoryKey) = 0
                        End If
                        mergedRow.UnitQuantities(categoryKey) += quantity
                    End If
                Next
            Next

            ' Title rows are added only after all sheets are merged, so from here on Rows mixes
            ' title rows and detail rows.
            InsertSectionRows(mergedResult.Rows)
            Return mergedResult
        End Function

        ''' <summary>
        ''' Returns True when any configured sheet sets a category or area column index above zero.
        ''' The index is not compared with the sheet's width here.
        ''' </summary>
        Private Shared Function HasConfiguredCategoryColumn(configuredSheets As List(Of OneClickQuantityConfiguredSheet)) As Boolean
            If configuredSheets Is Nothing Then
                Return False
            End If

            For Each configuredSheet In configuredSheets
                If configuredSheet Is Nothing OrElse configuredSheet.Options Is Nothing Then
                    Continue For
                End If

                If configuredSheet.Options.CategoryColumnIndex > 0 OrElse configuredSheet.Options.AreaColumnIndex > 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Builds a category key. Without an area column it is just the trimmed category name. With
        ''' one, it is the trimmed area, then ChrW(1), then the trimmed category; GetCategoryKeyArea
        ''' and GetCategoryKeyUnit split that again.
        ''' </summary>
        Private Shared Function BuildAreaCategoryKey(unitName As String, areaName As String, hasAreaColumn As Boolean) As String
            Dim cleanUnit As String = (If(unitName, "")).Trim()
            If Not hasAreaColumn Then
                Return cleanUnit
            End If
            Dim cleanArea As String = (If(areaName, "")).Trim()
            Return cleanArea & ChrW(1) & cleanUnit
        End Function

        ''' <summary>
        ''' Returns the area part of a key, meaning the text before the first ChrW(1), or an empty
        ''' string when there is no separator. Example: "A" + ChrW(1) + "B" gives "A", and plain "B"
        ''' gives "".
        ''' </summary>
        Private Shared Function GetCategoryKeyArea(categoryKey As String) As String
            If categoryKey Is Nothing Then
                Return ""
            End If
            Dim sep As Integer = categoryKey.IndexOf(ChrW(1))
            If sep < 0 Then
                Return ""
            End If
            Return categoryKey.Substring(0, sep)
        End Function

        ''' <summary>
        ''' Returns the category part of a key, meaning the text after the first ChrW(1), or the
        ''' whole key when there is no separator.
        ''' </summary>
        Private Shared Function GetCategoryKeyUnit(categoryKey As String) As String
            If categoryKey Is Nothing Then
                Return ""
            End If
            Dim sep As Integer = categoryKey.IndexOf(ChrW(1))
            If sep < 0 Then
                Return categoryKey
            End If
            Return categoryKey.Substring(sep + 1)
        End Function

        ''' <summary>
        ''' Gives the section name to use when there is no area text: the trimmed sheet name, or the
        ''' fixed text "未分部工程" when the plan is missing or its name is blank.
        ''' </summary>
        Private Shared Function GetFallbackSectionName(plan As OneClickQuantitySheetPlan) As String
            Dim sheetName As String = (If(If(plan IsNot Nothing, plan.WorksheetName, ""), "")).Trim()
            If sheetName.Length > 0 Then
                Return sheetName
            End If

            Return "未分部工程"
        End Function

        ''' <summary>
        ''' Rebuilds the list with a "分部工程" title row placed before the first row of each distinct
        ''' section name, in order of first appearance. A later row of a section already seen stays
        ''' where it is and gets no second title. Null entries are dropped. The list is refilled in
        ''' place, so the caller's reference sees the new rows.
        ''' </summary>
        Private Shared Sub InsertSectionRows(rows As List(Of OneClickQuantityMergedRow))
            If rows Is Nothing OrElse rows.Count = 0 Then
                Exit Sub
            End If

            Dim resultRows As New List(Of OneClickQuantityMergedRow)()
            Dim processedSections As New HashSet(Of String)(StringComparer.Ordinal)
            For Each row In rows
                If row Is Nothing Then
                    Continue For
                End If

                If processedSections.Add(row.SectionName) Then
                    ' 插入分部工程标题行
                    resultRows.Add(New OneClickQuantityMergedRow() With {
                        .SourceSheetName = row.SourceSheetName,
                        .SectionName = row.SectionName,
                        .ItemName = row.SectionName,
                        .RowType = "分部工程"
                    })
                End If

                resultRows.Add(row)
            Next

            rows.Clear()
            rows.AddRange(resultRows)
        End Sub

        ''' <summary>
        ''' Flattens the rows into a 0-based array with four fixed columns (code, name, feature,
        ''' unit). One quantity column follows per category key, or a single column when there are
        ''' no keys. It then calls BillPivotUseCase.WriteToCostTemplate and styles the active sheet.
        ''' Quantities are written as invariant-culture G15 strings.
        ''' </summary>
        Private Shared Sub WriteMergedRowsToCostTemplate(app As Excel.Application, mergedResult As OneClickQuantityMergedResult)
            If app Is Nothing OrElse mergedResult Is Nothing OrElse mergedResult.Rows Is Nothing OrElse mergedResult.Rows.Count = 0 Then
                Exit Sub
            End If
            Dim dataRows As New List(Of OneClickQuantityMergedRow)()
            For Each row In mergedResult.Rows
                If row Is Nothing Then
                    Continue For
                End If

                dataRows.Add(row)
            Next

            If dataRows.Count = 0 Then
                Exit Sub
            End If
            Dim sourceUnits As List(Of String) = mergedResult.UnitNames
            If sourceUnits Is Nothing Then
                sourceUnits = New List(Of String)()
            End If

            ' At least one quantity column is always reserved. Example: two keys give
            ' pivotColCount 2, so the second dimension has upper bound 5, which means six columns.
            Dim pivotColCount = Math.Max(1, sourceUnits.Count)
            Dim dataValues(dataRows.Count - 1, 3 + pivotColCount) As Object
            For i As Integer = 0 To dataRows.Count - 1
                Dim row = dataRows(i)
                ' Title rows carry only their name in the second column, and every other cell is
                ' blank.
                If IsHierarchyTitleRow(row.RowType) Then
                    dataValues(i, 0) = ""
                    dataValues(i, 1) = If(String.IsNullOrWhiteSpace(row.ItemName), row.SectionName, row.ItemName)
                    dataValues(i, 2) = ""
                    dataValues(i, 3) = ""
                    For c As Integer = 0 To pivotColCount - 1
                        dataValues(i, 4 + c) = ""
                    Next
                Else
                    dataValues(i, 0) = row.ProjectCode
                    dataValues(i, 1) = row.ItemName
                    dataValues(i, 2) = row.FeatureText
                    dataValues(i, 3) = row.UnitText
                    ' Per-key quantities follow the order of UnitNames, so each array column lines
                    ' up with unitNameDisplay and unitPrePivotSums. A row with no share of a key
                    ' gets 0.
                    If sourceUnits.Count = 0 Then
                        dataValues(i, 4) = row.Quantity.ToString("G15", CultureInfo.InvariantCulture)
                    Else
                        For u As Integer = 0 To sourceUnits.Count - 1
                            Dim unitQuantity = 0.0
                            If row.UnitQuantities IsNot Nothing AndAlso row.UnitQuantities.ContainsKey(sourceUnits(u)) Then
                                unitQuantity = row.UnitQuantities(sourceUnits(u))
                            End If
                            dataValues(i, 4 + u) = unitQuantity.ToString("G15", CultureInfo.InvariantCulture)
                        Next
                    End If
                End If
            Next

            ' The progress dialog is shown modeless, and DoEvents lets it paint before the long
            ' write. The Finally block closes and disposes it even when writing fails.
            Dim progressDialog As New PivotProgressDialog()
            Try
            progressDialog.Show()
            progressDialog.Activate()
            progressDialog.UpdateStatus("正在写入成本模板...", 20)
            Application.DoEvents()

            ' Builds one sum per quantity column, taken before merging: the overall sum when there
            ' are no keys, otherwise each key's sum in UnitNames order, with 0 for a missing
            ' entry.
            Dim unitPrePivotSums As New List(Of Double)()
            If sourceUnits.Count = 0 Then
                unitPrePivotSums.Add(mergedResult.PrePivotSum)
            Else
                For Each unitKey In sourceUnits
                    unitPrePivotSums.Add(
                        If(mergedResult.UnitPrePivotSums.ContainsKey(unitKey),
                           mergedResult.UnitPrePivotSums(unitKey), 0.0))
                Next
            End If

            ' Column captions are the category part of each key, with "(空)" when that part is
            ' blank. Area parts are passed as parent captions only when at least one of them is
            ' non-blank. Example: keys "A" + ChrW(1) + "B" and "C" give captions B and C with
            ' parents "A" and "".
            Dim unitNameDisplay As New List(Of String)()
            Dim unitParentDisplay As New List(Of String)()
            Dim hasAnyParent As Boolean = False
            For Each unitKey In sourceUnits
                unitNameDisplay.Add(If(String.IsNullOrWhiteSpace(GetCategoryKeyUnit(unitKey)), "(空)", GetCategoryKeyUnit(unitKey)))
                Dim areaName As String = GetCategoryKeyArea(unitKey)
                unitParentDisplay.Add(areaName)
                If Not String.IsNullOrWhiteSpace(areaName) Then hasAnyParent = True
            Next

            Dim coreHeaders As New List(Of String) From {"项目编码", "项目名称", "项目特征", "单位"}
            BillPivotUseCase.WriteToCostTemplate(
                app,
                dataValues,
                dataRows.Count,
                4 + pivotColCount,
                unitNameDisplay,
                unitPrePivotSums,
                progressDialog,
                True,
                coreHeaders,
                Nothing,
                Nothing,
                If(hasAnyParent, unitParentDisplay, Nothing))

            ' Styling is applied to whichever sheet is active after the write, and only when it is
            ' a worksheet.
            Dim targetSheet = TryCast(app.ActiveSheet, Excel.Worksheet)
            If targetSheet IsNot Nothing Then
                progressDialog.UpdateStatus("正在设置分部工程格式...", 92)
                ApplyMergedHierarchyStyle(targetSheet, dataRows)
            End If

            progressDialog.UpdateStatus("一键提量完成！", 100)
            Application.DoEvents()
            System.Threading.Thread.Sleep(200)
            Finally
                progressDialog.Close()
                progressDialog.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Maps list row idx to sheet row 5 + idx, so the list must match the written rows in order
        ''' and count. Title rows get a fill colour and their cells from column 5 onward cleared.
        ''' "分部工程" titles also get a running number 1, 2, … in column A. Each run of detail rows
        ''' between titles becomes one outline group. Example: [S1, d, d, S2, d] groups rows 6–7 and
        ''' row 9.
        ''' </summary>
        Private Shared Sub ApplyMergedHierarchyStyle(ws As Excel.Worksheet, rows As List(Of OneClickQuantityMergedRow))
            If ws Is Nothing OrElse rows Is Nothing Then
                Exit Sub
            End If

            Dim detailGroupStartRow As Integer = 0
            Dim integerSectionNoCounter As Integer = 0

            Try
                ' Putting summary rows above makes each title row sit above its collapsible group.
                ' Errors in any single styling step are ignored so the remaining steps still run.
                ws.Outline.SummaryRow = Excel.XlSummaryRow.xlSummaryAbove
            Catch
            End Try

            For idx As Integer = 0 To rows.Count - 1
                Dim excelRow As Integer = 5 + idx
                Dim rType As String = If(rows(idx).RowType, "分项工程")
                If IsHierarchyTitleRow(rType) Then
                    ' A title row closes the open detail group, which runs up to the row just
                    ' above it.
                    If detailGroupStartRow > 0 AndAlso excelRow - 1 >= detailGroupStartRow Then
                        Try
                            ws.Range(ws.Rows(detailGroupStartRow), ws.Rows(excelRow - 1)).Group()
                        Catch
                        End Try
                    End If
                    detailGroupStartRow = 0

                    Try
                        Dim titleRowRange = TryCast(ws.Rows(excelRow), Excel.Range)
                        If titleRowRange IsNot Nothing Then
                            titleRowRange.Interior.Color = If(rType = "分部工程",
                                RGB(198, 239, 206),
                                RGB(222, 247, 225))
                        End If
                    Catch
                    End Try

                    Try
                        Dim usedColCount As Integer = ws.UsedRange.Columns.Count
                        If usedColCount >= 5 Then
                            ws.Range(ws.Cells(excelRow, 5), ws.Cells(excelRow, usedColCount)).ClearContents()
                        End If
                    Catch
                    End Try

                    If rType = "分部工程" Then
                        integerSectionNoCounter += 1
                        Try
                            ws.Cells(excelRow, 1).Value2 = integerSectionNoCounter
                        Catch
                        End Try
                    End If

                ElseIf detailGroupStartRow = 0 Then
                    detailGroupStartRow = excelRow
                End If
            Next

            ' The last run of detail rows has no following title, so it is grouped here up to the
            ' last data row.
            If detailGroupStartRow > 0 Then
                Dim lastDataRow As Integer = 5 + rows.Count - 1
                If lastDataRow >= detailGroupStartRow Then
                    Try
                        ws.Range(ws.Rows(detailGroupStartRow), ws.Rows(lastDataRow)).Group()
                    Catch
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Both "分部工程" and "子分部工程" count as title rows; any other type, including Nothing, is a
        ''' detail row.
        ''' </summary>
        Private Shared Function IsHierarchyTitleRow(rowType As String) As Boolean
            Return String.Equals(rowType, "分部工程", StringComparison.Ordinal) OrElse
                String.Equals(rowType, "子分部工程", StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Collects the workbook's worksheets in workbook order. An error while enumerating returns
        ''' the sheets gathered so far instead of failing.
        ''' </summary>
        Private Shared Function CollectWorksheets(workbook As Excel.Workbook) As List(Of Excel.Worksheet)
            Dim worksheets As New List(Of Excel.Worksheet)()
            If workbook Is Nothing Then
                Return worksheets
            End If

            Try
                For Each item In workbook.Worksheets
                    Dim ws = TryCast(item, Excel.Worksheet)
                    If ws IsNot Nothing Then
                        worksheets.Add(ws)
                    End If
                Next
            Catch
            End Try

            Return worksheets
        End Function

        ''' <summary>
        ''' Returns the range's Value2 as a 1-based 2D array. A single-cell range yields a scalar,
        ''' so it is wrapped in a 1×1 array with lower bounds 1 to keep indexing the same as for
        ''' larger ranges. Any error returns Nothing, and BuildMergedResult then skips that sheet.
        ''' </summary>
        Private Shared Function ReadRangeValues(sourceRange As Excel.Range) As Object(,)
            If sourceRange Is Nothing Then
                Return Nothing
            End If

            Try
                Dim rawValue = sourceRange.Value2
                Dim value = TryCast(rawValue, Object(,))
                If value IsNot Nothing Then
                    Return value
                End If

                Dim singleValue = CType(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}), Object(,))
                singleValue(1, 1) = rawValue
                Return singleValue
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A row counts as empty only when the category, area, quantity and every pivot cell are
        ''' all blank; the first non-blank cell returns False. Category, area and pivot indices that
        ''' are zero or past the array width are ignored.
        ''' </summary>
        Private Shared Function IsSourceDataRowEmpty(values As Object(,), rowIndex As Integer, options As OneClickQuantitySheetOptions, colCount As Integer) As Boolean
            If values Is Nothing OrElse options Is Nothing Then
                Return True
            End If

            ' 名称列为空（有列时检查，无列则跳过）
            If options.CategoryColumnIndex > 0 AndAlso
                options.CategoryColumnIndex <= colCount AndAlso
                Not String.IsNullOrWhiteSpace(SafeToString(values(rowIndex, options.CategoryColumnIndex))) Then
                Return False
            End If

            ' 区域列（无列则跳过）
            If options.AreaColumnIndex > 0 AndAlso
                options.AreaColumnIndex <= colCount AndAlso
                Not String.IsNullOrWhiteSpace(SafeToString(values(rowIndex, options.AreaColumnIndex))) Then
                Return False
            End If

            ' 工程量列为空
            If Not String.IsNullOrWhiteSpace(SafeToString(values(rowIndex, options.QuantityColumnIndex))) Then
                Return False
            End If

            ' 透视列全部为空
            For Each pivotColIndex In options.PivotColumnIndices
                If pivotColIndex > 0 AndAlso
                    pivotColIndex <= colCount AndAlso
                    Not String.IsNullOrWhiteSpace(SafeToString(values(rowIndex, pivotColIndex))) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Finds the item's unit by header text. It takes the first header containing "单位" or "计量"
        ''' that is not a unit-project, calculation-item or floor header and is not already the
        ''' category, area, quantity or a pivot column. Header index i maps to array column i + 1,
        ''' because both start at the range's first column. Returns "" when no header fits.
        ''' </summary>
        Private Shared Function FindUnitText(headers As List(Of String), values As Object(,), rowIndex As Integer, options As OneClickQuantitySheetOptions) As String
            If headers Is Nothing OrElse values Is Nothing OrElse options Is Nothing Then
                Return ""
            End If

            For columnIndex As Integer = 0 To headers.Count - 1
                Dim header = (If(headers(columnIndex), "")).Trim()
                ' These headers also contain the matched words ("单位工程" includes "单位"), so they are
                ' excluded first.
                If header.IndexOf("单位工程", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    header.IndexOf("计算项目", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    header.IndexOf("楼层", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Continue For
                End If
                If header.IndexOf("单位", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    header.IndexOf("计量", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim absCol = columnIndex + 1
                    If absCol <> options.CategoryColumnIndex AndAlso
                        absCol <> options.AreaColumnIndex AndAlso
                        absCol <> options.QuantityColumnIndex AndAlso
                        Not options.PivotColumnIndices.Contains(absCol) Then
                        Return SafeToString(values(rowIndex, absCol))
                    End If
                End If
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Converts a cell value to trimmed text. Character 12288 is first replaced by an ordinary
        ''' space so that trimming removes it as well. Nothing, or a failing ToString, gives "".
        ''' </summary>
        Private Shared Function SafeToString(value As Object) As String
            If value Is Nothing Then
                Return ""
            End If
            Try
                Return value.ToString().Replace(ChrW(12288), " "c).Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Boxed numeric types convert directly. Other values go through their text, which is
        ''' parsed with the invariant culture first and then the current culture; NumberStyles.Any
        ''' allows thousands separators, signs and currency symbols. Blank or unparsable text counts
        ''' as 0. Example: "1,234.5" parses as 1234.5 under the invariant culture.
        ''' </summary>
        Private Shared Function SafeToDouble(value As Object) As Double
            If value Is Nothing Then
                Return 0
            End If
            If TypeOf value Is Double Then
                Return CDbl(value)
            End If
            If TypeOf value Is Integer Then
                Return CInt(value)
            End If
            If TypeOf value Is Long Then
                Return CLng(value)
            End If
            If TypeOf value Is Decimal Then
                Return Convert.ToDouble(CDec(value))
            End If
            If TypeOf value Is Single Then
                Return CSng(value)
            End If

            Dim text = SafeToString(value)
            If text.Length = 0 Then
                Return 0
            End If
            Dim parsed As Double = 0
            If Double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then
                Return parsed
            End If
            If Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
                Return parsed
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Prepares one sheet: fills merged cells, picks the header row within the used range,
        ''' reads header texts across the used columns, and spans the source range from the header
        ''' row to the last used row. Returns Nothing when no used range or no headers are found.
        ''' SourceRange can still be Nothing if building it fails, and Execute counts that sheet as
        ''' skipped.
        ''' </summary>
        Private Shared Function PrepareWorksheet(worksheet As Excel.Worksheet) As OneClickQuantitySheetPlan
            If worksheet Is Nothing Then
                Return Nothing
            End If

            Dim usedRange As Excel.Range = Nothing
            Try
                usedRange = worksheet.UsedRange
            Catch
                usedRange = Nothing
            End Try

            If usedRange Is Nothing Then
                Return Nothing
            End If

            ' Unmerging runs before header detection and before the range is read, so merged
            ' header and data cells hold their value in every cell. This changes the user's
            ' worksheet.
            FillAndUnmergeUsedRange(usedRange)

            ' The used range need not start at A1, so lastRow and lastColumn are absolute sheet
            ' coordinates built from its start position and size.
            Dim firstRow As Integer = usedRange.Row
            Dim firstColumn As Integer = usedRange.Column
            Dim usedRows As Integer = usedRange.Rows.Count
            Dim usedColumns As Integer = usedRange.Columns.Count
            Dim lastRow As Integer = firstRow + usedRows - 1
            Dim lastColumn As Integer = firstColumn + usedColumns - 1
            Dim headerRow As Integer = FindHeaderRow(worksheet, firstRow, lastRow, firstColumn, lastColumn)
            If headerRow <= 0 Then
                Return Nothing
            End If

            Dim headers = ReadHeaders(worksheet, headerRow, firstColumn, lastColumn)
            If headers.Count = 0 Then
                Return Nothing
            End If

            Dim calculationProjectColumnIndex As Integer = FindHeaderIndex(headers, CalculationProjectHeader)
            Dim sourceRange As Excel.Range = Nothing
            Try
                sourceRange = worksheet.Range(worksheet.Cells(headerRow, firstColumn), worksheet.Cells(lastRow, lastColumn))
            Catch
                sourceRange = Nothing
            End Try

            Return New OneClickQuantitySheetPlan() With {
                .Worksheet = worksheet,
                .WorksheetName = GetWorksheetName(worksheet),
                .SourceRange = sourceRange,
                .HeaderRow = headerRow,
                .FirstColumn = firstColumn,
                .LastRow = lastRow,
                .LastColumn = lastColumn,
                .Headers = headers,
                .CalculationProjectColumnIndex = calculationProjectColumnIndex
            }
        End Function

        ''' <summary>
        ''' Unmerges every merged area inside the used range and writes the area's top-left value
        ''' into all of its cells.
        ''' </summary>
        Private Shared Sub FillAndUnmergeUsedRange(usedRange As Excel.Range)
            If usedRange Is Nothing Then
                Return
            End If

            Dim hasMerged As Boolean = False
            Try
                ' MergeCells returns True, False, or a non-Boolean value when cells are mixed.
                ' Anything other than Boolean False is treated as containing merges, so the
                ' cell-by-cell scan runs.
                Dim mergeState As Object = usedRange.MergeCells
                hasMerged = Not (TypeOf mergeState Is Boolean AndAlso Not CBool(mergeState))
            Catch
                hasMerged = False
            End Try

            If Not hasMerged Then
                Return
            End If

            ' 缓存已处理的合并区域地址，避免对同一区域重复处理
            Dim processedAddresses As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each item In usedRange.Cells
                Dim cell = TryCast(item, Excel.Range)
                If cell Is Nothing Then
                    Continue For
                End If

                Dim isMerged As Boolean = False
                Try
                    isMerged = CBool(cell.MergeCells)
                Catch
                    isMerged = False
                End Try
                If Not isMerged Then
                    Continue For
                End If

                Dim mergeArea As Excel.Range = Nothing
                Try
                    mergeArea = cell.MergeArea
                Catch
                    mergeArea = Nothing
                End Try

                If mergeArea Is Nothing Then
                    Continue For
                End If

                ' 用合并区域地址去重，避免对同一区域重复执行 UnMerge
                Dim areaKey As String = ""
                Try
                    areaKey = mergeArea.Address(False, False, Excel.XlReferenceStyle.xlA1)
                Catch
                    ' When the address cannot be read, a fresh GUID becomes the key, so the area
                    ' is still processed rather than treated as a duplicate.
                    areaKey = Guid.NewGuid().ToString("N")
                End Try

                If Not processedAddresses.Add(areaKey) Then
                    Continue For
                End If

                ' 只读合并区域的第一个单元格的值（向下向右填充的源值），
                ' 避免遍历整个合并区域的每个子单元格
                Dim fillValue As Object = Nothing
                Try
                    fillValue = mergeArea.Cells(1, 1).Value2
                Catch
                    fillValue = Nothing
                End Try

                Try
                    mergeArea.UnMerge()
                    ' 将填充值写入原合并区域的全部单元格
                    mergeArea.Value2 = fillValue
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Scores up to 21 rows from the top of the used range and returns the best one. Each row's
        ''' score is the keyword scores of its non-blank cells plus twice its count of distinct
        ''' texts, capped at 12. Rows with fewer than two non-blank or two distinct texts are
        ''' ignored, ties keep the earlier row, and if no row qualifies the first used row is
        ''' returned. Example: "工程量", "名称", "单位" score 80 + 25 + 20 + 6 = 131.
        ''' </summary>
        Private Shared Function FindHeaderRow(worksheet As Excel.Worksheet, firstRow As Integer, lastRow As Integer, firstColumn As Integer, lastColumn As Integer) As Integer
            Dim maxScanRow As Integer = Math.Min(lastRow, firstRow + 20)

            Dim bestHeaderRow As Integer = 0
            Dim bestScore As Integer = -1
            For r As Integer = firstRow To maxScanRow
                Dim nonEmptyCount As Integer = 0
                Dim keywordScore As Integer = 0
                Dim uniqueTexts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For c As Integer = firstColumn To lastColumn
                    Dim text = GetCellText(worksheet, r, c)
                    If String.IsNullOrWhiteSpace(text) Then
                        Continue For
                    End If

                    nonEmptyCount += 1
                    uniqueTexts.Add(text)
                    keywordScore += ScoreHeaderCandidate(text)
                Next

                If nonEmptyCount < 2 OrElse uniqueTexts.Count < 2 Then
                    Continue For
                End If

                keywordScore += Math.Min(uniqueTexts.Count * 2, 12)

                If keywordScore > bestScore Then
                    bestScore = keywordScore
                    bestHeaderRow = r
                End If
            Next

            If bestHeaderRow > 0 Then
                Return bestHeaderRow
            End If

            Return firstRow
        End Function

        ''' <summary>
        ''' An exact match of one of the three key headers scores a flat 80. Otherwise every
        ''' contained keyword adds its weight, so texts with several keywords add up. Example:
        ''' "单位工程" scores 45 + 20 = 65, because it also contains "单位".
        ''' </summary>
        Private Shared Function ScoreHeaderCandidate(headerText As String) As Integer
            Dim text = (If(headerText, "")).Trim()
            If text.Length = 0 Then
                Return 0
            End If

            If String.Equals(text, CalculationProjectHeader, StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(text, "长度合计(m)", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(text, "工程量", StringComparison.OrdinalIgnoreCase) Then
                Return 80
            End If

            Dim score As Integer = 0
            If text.IndexOf("规格", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 35
            If text.IndexOf("名称", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 25
            If text.IndexOf("项目", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 20
            If text.IndexOf("数量", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 35
            If text.IndexOf("工程量", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 45
            If text.IndexOf("长度", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 35
            If text.IndexOf("单位工程", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 45
            If text.IndexOf("楼层", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 30
            If text.IndexOf("单位", StringComparison.OrdinalIgnoreCase) >= 0 Then score += 20
            Return score
        End Function

        ''' <summary>
        ''' Adds one entry per used column, blanks included, so list index i corresponds to sheet
        ''' column firstColumn + i.
        ''' </summary>
        Private Shared Function ReadHeaders(worksheet As Excel.Worksheet, headerRow As Integer, firstColumn As Integer, lastColumn As Integer) As List(Of String)
            Dim result As New List(Of String)()
            For columnIndex As Integer = firstColumn To lastColumn
                result.Add(GetCellText(worksheet, headerRow, columnIndex))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the 1-based position of the first header equal to headerName after trimming,
        ''' ignoring case, or 0 when there is none.
        ''' </summary>
        Private Shared Function FindHeaderIndex(headers As List(Of String), headerName As String) As Integer
            If headers Is Nothing Then
                Return 0
            End If

            For i As Integer = 0 To headers.Count - 1
                If String.Equals((If(headers(i), "")).Trim(), headerName, StringComparison.OrdinalIgnoreCase) Then
                    Return i + 1
                End If
            Next

            Return 0
        End Function

        Private Shared Sub CleanCalculationProjectFloorColumn(worksheet As Excel.Worksheet, firstDataRow As Integer, lastRow As Integer, absoluteColumn As Integer)
            If worksheet Is Nothing OrElse firstDataRow > lastRow OrElse absoluteColumn <= 0 Then
                Exit Sub
            End If

            For rowIndex As Integer = firstDataRow To lastRow
                Dim targetCell As Excel.Range = Nothing
                Try
                    targetCell = TryCast(worksheet.Cells(rowIndex, absoluteColumn), Excel.Range)
                Catch
                    targetCell = Nothing
                End Try

                If targetCell Is Nothing Then
                    Continue For
                End If

                Dim rawText As String = ""
                Try
                    Dim raw = targetCell.Value2
                    If raw IsNot Nothing Then
                        rawText = raw.ToString()
                    End If
                Catch
                End Try

                If String.IsNullOrWhiteSpace(rawText) Then
                    Continue For
                End If

                Dim cleanedFloor As String = ExtractFloorText(rawText)
                If Not String.Equals(rawText, cleanedFloor, StringComparison.Ordinal) Then
                    Try
                        targetCell.Value2 = cleanedFloor
                    Catch
                    End Try
                End If
            Next
        End Sub

        Private Shared Function ExtractFloorText(rawText As String) As String
            Dim text = (If(rawText, "")).Trim()
            If text.Length = 0 Then
                Return ""
            End If

            Dim parts = text.Split("-"c)
            If parts.Length >= 2 Then
                text = String.Join("-", parts, 1, parts.Length - 1)
            End If

            text = text.Replace("辅助层", "")
            While text.Contains("--")
                text = text.Replace("--", "-")
            End While

            Return text.Trim(" "c, "-"c)
        End Function

        ''' <summary>
        ''' Returns the trimmed Value2 text of one cell, or "" when the value is Nothing or the cell
        ''' cannot be read.
        ''' </summary>
        Private Shared Function GetCellText(worksheet As Excel.Worksheet, rowIndex As Integer, columnIndex As Integer) As String
            Try
                Dim targetCell = TryCast(worksheet.Cells(rowIndex, columnIndex), Excel.Range)
                If targetCell Is Nothing Then
                    Return ""
                End If

                Dim value = targetCell.Value2
                If value Is Nothing Then
                    Return ""
                End If

                Return value.ToString().Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the sheet name, or "" when it is Nothing or cannot be read.
        ''' </summary>
        Private Shared Function GetWorksheetName(worksheet As Excel.Worksheet) As String
            Try
                Return If(worksheet.Name, "")
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
