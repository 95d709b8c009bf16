' Copies prices between two open Excel worksheets by matching rows of a target sheet to rows of a
' source sheet on a normalised key built from chosen match columns, then copying mapped source
' columns into the target columns. Callers first list and open sheets and read column options.
' They then build a per-cell preview or a per-row item preview, resolve conflicting source
' duplicates through the options' DuplicateSourceRowChoices, and finally call Execute, which
' writes only the preview rows marked 待写入. The class keeps no state of its own; everything travels
' in the options and result objects. Most Excel COM reads are wrapped so that a failing read
' yields an empty or zero value instead of an exception.
Imports System.Globalization
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SELREREN.价格同步
    ''' <summary>
    ''' 价格同步用例：读取、匹配、预览和写入集中在这里。
    ''' </summary>
    Public NotInheritable Class PriceSyncUseCase
        ''' <summary>
        ''' Every comment written by Execute starts with this header, and
        ''' UpsertDuplicateValueComment searches for it and replaces the text from it onward as the
        ''' previous duplicate list. If the header text changes, comments already in workbooks will
        ''' no longer be recognised, and new lists will be appended after them instead of replacing
        ''' them.
        ''' </summary>
        Private Const DuplicateValueCommentHeader As String = "该项存在多个值："

        ''' <summary>
        ''' The private constructor stops instances from being created; every member is Shared, and
        ''' callers pass the Excel application and options on each call.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Walks every open workbook and each of its worksheets in index order and returns one
        ''' reference per sheet, holding the workbook name, full path and sheet name;
        ''' ResolveWorksheet later uses that shape to find the sheet again. Each COM read sits in
        ''' its own Try, so a workbook or sheet whose properties cannot be read is skipped or gets
        ''' an empty name, and the rest of the list is still built. A null application returns an
        ''' empty list.
        ''' </summary>
        Public Shared Function GetOpenWorksheets(app As Excel.Application) As List(Of PriceSyncSheetRef)
            Dim result As New List(Of PriceSyncSheetRef)()
            If app Is Nothing Then Return result

            Dim workbookCount As Integer = 0
            Try
                workbookCount = app.Workbooks.Count
            Catch
                workbookCount = 0
            End Try

            ' Excel collections are 1-based, so indexes run from 1 to Count inclusive.
            For wbIndex As Integer = 1 To workbookCount
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = app.Workbooks(wbIndex)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim workbookName As String = ""
                Dim workbookFullName As String = ""
                Try
                    workbookName = If(wb.Name, "")
                Catch
                    workbookName = ""
                End Try
                Try
                    workbookFullName = If(wb.FullName, "")
                Catch
                    workbookFullName = ""
                End Try

                Dim sheetCount As Integer = 0
                Try
                    sheetCount = wb.Worksheets.Count
                Catch
                    sheetCount = 0
                End Try

                For sheetIndex As Integer = 1 To sheetCount
                    Dim ws As Excel.Worksheet = Nothing
                    Try
                        ' TryCast is used instead of a direct cast, so an item that is not a
                        ' Worksheet becomes Nothing and is skipped.
                        ws = TryCast(wb.Worksheets(sheetIndex), Excel.Worksheet)
                    Catch
                        ws = Nothing
                    End Try
                    If ws Is Nothing Then Continue For

                    Dim worksheetName As String = ""
                    Try
                        worksheetName = If(ws.Name, "")
                    Catch
                        worksheetName = ""
                    End Try
                    ' ResolveWorksheet looks sheets up by name, so a sheet without a readable name
                    ' could not be found again and is left out.
                    If worksheetName.Length = 0 Then Continue For

                    result.Add(New PriceSyncSheetRef() With {
                        .WorkbookName = workbookName,
                        .WorkbookFullName = workbookFullName,
                        .WorksheetName = worksheetName
                    })
                Next
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the workbook for the given file, reusing one already open at the same full path.
        ''' The checks run in this order: empty path, missing file, already open by full path,
        ''' another workbook open under the same file name, then open. A workbook that was already
        ''' open is returned after the read-only check and is never closed here.
        ''' </summary>
        Public Shared Function OpenWorkbook(app As Excel.Application, workbookFullName As String, openReadOnly As Boolean) As Excel.Workbook
            If app Is Nothing Then Throw New InvalidOperationException("无法获取 Excel 应用程序。")
            If String.IsNullOrWhiteSpace(workbookFullName) Then
                Throw New ArgumentException("工作簿路径不能为空。", NameOf(workbookFullName))
            End If

            ' Normalising to a full path lets FindOpenWorkbookByFullName compare against
            ' Workbook.FullName, whatever relative segments the caller's string contains.
            Dim fullPath As String = IO.Path.GetFullPath(workbookFullName)
            If Not IO.File.Exists(fullPath) Then
                Throw New IO.FileNotFoundException("未找到所选工作簿。", fullPath)
            End If

            ' An already open copy is used directly, so no second instance of the file is opened,
            ' and edits in that copy are what later reads see.
            Dim existing As Excel.Workbook = FindOpenWorkbookByFullName(app, fullPath)
            If existing IsNot Nothing Then
                EnsureWorkbookCanBeTarget(existing, openReadOnly)
                Return existing
            End If

            ' A workbook with the same file name from a different folder is rejected up front.
            ' ResolveWorksheet falls back to matching by name alone when a reference has no full
            ' path, and Workbooks indexing by name would be ambiguous.
            Dim workbookName As String = IO.Path.GetFileName(fullPath)
            If FindOpenWorkbookByName(app, workbookName) IsNot Nothing Then
                Throw New InvalidOperationException("Excel 已打开另一个同名工作簿 [" & workbookName & "]。请先关闭或重命名其中一个文件后再加载。")
            End If

            ' The Workbooks.Open arguments are positional. UpdateLinks 0 leaves external links
            ' un-updated, the third argument carries the read-only request,
            ' IgnoreReadOnlyRecommended is True so the read-only-recommended prompt is skipped,
            ' and AddToMru False keeps the file off the recent list.
            Dim wb As Excel.Workbook = app.Workbooks.Open(
                fullPath, 0, openReadOnly, Type.Missing, Type.Missing, Type.Missing, True, Type.Missing, Type.Missing,
                Type.Missing, Type.Missing, Type.Missing, False, Type.Missing, Type.Missing)
            ' If a freshly opened workbook is read-only when write access was requested, it is
            ' closed without saving before the exception is rethrown, so the failed attempt leaves
            ' no extra workbook open. A failure to close is ignored so that the original exception
            ' still surfaces.
            Try
                EnsureWorkbookCanBeTarget(wb, openReadOnly)
                Return wb
            Catch
                Try
                    wb.Close(SaveChanges:=False)
                Catch
                End Try
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds one option per column, from 1 up to the right-most column with any content, so
        ''' the list has no gaps even where a column is empty. Header text is read only when
        ''' headerRow is positive; with the default of 0 every HeaderText stays empty and only the
        ''' letter identifies the column. An unresolved sheet or an empty sheet returns an empty
        ''' list.
        ''' </summary>
        Public Shared Function GetColumnOptions(app As Excel.Application, sheetRef As PriceSyncSheetRef, Optional headerRow As Integer = 0) As List(Of PriceSyncColumnOption)
            Dim result As New List(Of PriceSyncColumnOption)()
            Dim ws As Excel.Worksheet = ResolveWorksheet(app, sheetRef)
            If ws Is Nothing Then Return result

            Dim lastUsedColumn As Integer = GetLastUsedColumn(ws)
            If lastUsedColumn <= 0 Then Return result

            For colIndex As Integer = 1 To lastUsedColumn
                Dim headerText As String = ""
                If headerRow > 0 Then
                    Try
                        ' If the cell cannot be cast, the TryCast yields Nothing and the Value2
                        ' access throws; the Catch turns that into an empty header.
                        Dim v As Object = TryCast(ws.Cells(headerRow, colIndex), Excel.Range).Value2
                        If v IsNot Nothing Then
                            headerText = Convert.ToString(v).Trim()
                        End If
                    Catch
                        headerText = ""
                    End Try
                End If

                result.Add(New PriceSyncColumnOption() With {
                    .ColumnIndex = colIndex,
                    .ColumnLetter = ColumnIndexToLetter(colIndex),
                    .HeaderText = headerText
                })
            Next
            Return result
        End Function

        ''' <summary>
        ''' Builds the per-cell preview that Execute consumes. After validating the options and
        ''' resolving the sheets, it indexes the source by match key and walks each target data row.
        ''' Rows with a blank key are ignored and not counted. Rows whose key has unresolved
        ''' conflicting duplicates get one 重复跳过 entry, and rows without a source match get one 未匹配
        ''' entry. Matched rows get one entry per write column. Counters are kept on the result and
        ''' summarised into Message at the end.
        ''' </summary>
        Public Shared Function BuildPreview(app As Excel.Application, options As PriceSyncOptions) As PriceSyncPreviewResult
            Dim result As New PriceSyncPreviewResult()
            Dim validationMessage As String = ValidateOptions(options)
            If validationMessage.Length > 0 Then
                result.Message = validationMessage
                Return result
            End If

            Dim sourceSheet As Excel.Worksheet = ResolveWorksheet(app, options.SourceSheet)
            Dim targetSheet As Excel.Worksheet = ResolveWorksheet(app, options.TargetSheet)
            If sourceSheet Is Nothing Then
                result.Message = "未找到源工作表。"
                Return result
            End If
            If targetSheet Is Nothing Then
                result.Message = "未找到目标工作表。"
                Return result
            End If

            ' The last used row comes from a Find over formulas, so a sheet with no content gives
            ' 0 and fails the start-row check below with a message, not an empty loop.
            Dim sourceLastRow As Integer = GetLastUsedRow(sourceSheet)
            Dim targetLastRow As Integer = GetLastUsedRow(targetSheet)
            If sourceLastRow < options.SourceDataStartRow Then
                result.Message = "源表没有可读取的数据行。"
                Return result
            End If
            If targetLastRow < options.TargetDataStartRow Then
                result.Message = "目标表没有可同步的数据行。"
                Return result
            End If

            ' A header row of 0 or less means no headers; the empty map then makes AddWritePreview
            ' set TargetHeader to an empty string.
            Dim sourceHeaders As Dictionary(Of Integer, String) = If(options.SourceHeaderRow > 0, ReadHeaderMap(sourceSheet, options.SourceHeaderRow), New Dictionary(Of Integer, String)())
            Dim targetHeaders As Dictionary(Of Integer, String) = If(options.TargetHeaderRow > 0, ReadHeaderMap(targetSheet, options.TargetHeaderRow), New Dictionary(Of Integer, String)())
            ' Both structures follow ResolveSourceRowForKey, so every key that has source rows
            ' lands in exactly one of them. It goes into the index when one row can be chosen and
            ' into the duplicate set when it cannot. Example: rows 5 and 9 with prices 10 and 12
            ' and no stored choice put the key in the set; a stored choice of 9 puts it in the
            ' index mapped to 9.
            Dim sourceIndex As Dictionary(Of String, Integer) = BuildSourceIndex(sourceSheet, options, sourceLastRow)
            Dim duplicateKeys As HashSet(Of String) = BuildDuplicateKeySet(sourceSheet, options, sourceLastRow)

            For targetRow As Integer = options.TargetDataStartRow To targetLastRow
                Try
                    ' Errors from AddInExecutionGuard.Pulse are swallowed, so the loop continues
                    ' whatever it does; the same per-row call appears in every row loop of this
                    ' class.
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                Dim key As String = BuildKey(targetSheet, targetRow, options.MatchColumns, False, options)
                ' A blank key means every match column in the row is empty after normalisation;
                ' such rows do not count toward TargetRowCount.
                If key.Length = 0 Then Continue For

                result.TargetRowCount += 1
                ' The duplicate test must come before the index lookup. A conflicting key is
                ' absent from sourceIndex, so testing the index first would report it as
                ' unmatched.
                If duplicateKeys.Contains(key) Then
                    result.DuplicateTargetRows += 1
                    AddRowLevelPreview(result, "重复跳过", targetRow, 0, key, "源表存在重复匹配键，无法唯一确定价格来源。请增加编码、规格、单位等匹配列，确保匹配键唯一。")
                    Continue For
                End If

                Dim sourceRow As Integer = 0
                If Not sourceIndex.TryGetValue(key, sourceRow) Then
                    result.UnmatchedTargetRows += 1
                    AddRowLevelPreview(result, "未匹配", targetRow, 0, key, "源表未找到相同匹配键。请检查数据起始行、匹配列和空格/隐藏字符。")
                    Continue For
                End If

                ' Each write column produces its own entry with its own status. A matched row with
                ' three write columns adds three entries.
                result.MatchedTargetRows += 1
                For Each mapping As PriceSyncColumnMapping In options.WriteColumns
                    AddWritePreview(result, sourceSheet, targetSheet, sourceRow, targetRow, key, mapping, sourceHeaders, targetHeaders, options)
                Next
            Next

            result.Message = BuildPreviewMessage(result)
            Return result
        End Function

        ''' <summary>
        ''' Returns one group per match key that occurs on more than one source row and whose rows
        ''' disagree on at least one write-column value. Groups with identical write values are left
        ''' out because any of their rows gives the same result. Choices are listed in source row
        ''' order with their summary text. Groups are returned even when DuplicateSourceRowChoices
        ''' already holds a choice for the key. Invalid options or an unresolved or empty source
        ''' return an empty list.
        ''' </summary>
        Public Shared Function GetSourceDuplicateConflicts(app As Excel.Application, options As PriceSyncOptions) As List(Of PriceSyncDuplicateGroup)
            Dim result As New List(Of PriceSyncDuplicateGroup)()
            If ValidateOptions(options).Length > 0 Then Return result

            Dim sourceSheet As Excel.Worksheet = ResolveWorksheet(app, options.SourceSheet)
            If sourceSheet Is Nothing Then Return result

            Dim sourceLastRow As Integer = GetLastUsedRow(sourceSheet)
            If sourceLastRow < options.SourceDataStartRow Then Return result

            Dim keyRows As Dictionary(Of String, List(Of Integer)) = BuildSourceKeyRows(sourceSheet, options, sourceLastRow)
            For Each pair As KeyValuePair(Of String, List(Of Integer)) In keyRows
                ' The row-count test runs first, so the comparison, which reads every write cell
                ' of every row, only runs for real duplicates.
                If pair.Value.Count <= 1 OrElse Not AreDuplicateRowsConflicting(sourceSheet, options, pair.Value) Then Continue For

                Dim group As New PriceSyncDuplicateGroup() With {
                    .MatchKey = pair.Key,
                    .DisplayKey = FormatMatchKeyForDisplay(pair.Key)
                }

                For Each sourceRow As Integer In pair.Value
                    group.Choices.Add(New PriceSyncDuplicateChoice() With {
                        .SourceRow = sourceRow,
                        .ValueText = BuildSourceWriteValueSummary(sourceSheet, sourceRow, options)
                    })
                Next

                result.Add(group)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Builds one preview item per target row for display, unlike BuildPreview's one entry per
        ''' cell. Each item carries the text of displayTargetColumnIndex from the target row, source
        ''' and target value lists aligned with WriteColumns, and the candidate rows for conflicting
        ''' duplicates. Items whose conflict has no valid stored choice are marked 待选择 and counted
        ''' in UnresolvedChoiceCount. Execute does not consume this result.
        ''' </summary>
        Public Shared Function BuildItemPreview(app As Excel.Application, options As PriceSyncOptions, displayTargetColumnIndex As Integer) As PriceSyncItemPreviewResult
            Dim result As New PriceSyncItemPreviewResult()
            Dim validationMessage As String = ValidateOptions(options)
            If validationMessage.Length > 0 Then
                result.Message = validationMessage
                Return result
            End If
            If displayTargetColumnIndex <= 0 Then
                result.Message = "请选择预览中要显示的目标匹配列。"
                Return result
            End If

            Dim sourceSheet As Excel.Worksheet = ResolveWorksheet(app, options.SourceSheet)
            Dim targetSheet As Excel.Worksheet = ResolveWorksheet(app, options.TargetSheet)
            If sourceSheet Is Nothing Then
                result.Message = "未找到源工作表。"
                Return result
            End If
            If targetSheet Is Nothing Then
                result.Message = "未找到目标工作表。"
                Return result
            End If

            Dim sourceLastRow As Integer = GetLastUsedRow(sourceSheet)
            Dim targetLastRow As Integer = GetLastUsedRow(targetSheet)
            If sourceLastRow < options.SourceDataStartRow Then
                result.Message = "源表没有可读取的数据行。"
                Return result
            End If
            If targetLastRow < options.TargetDataStartRow Then
                result.Message = "目标表没有可同步的数据行。"
                Return result
            End If

            Dim sourceKeyRows As Dictionary(Of String, List(Of Integer)) = BuildSourceKeyRows(sourceSheet, options, sourceLastRow)
            ' Item rows show no header text, so one empty map is shared by every call to
            ' PopulateSelectedItemPreview.
            Dim emptyHeaders As New Dictionary(Of Integer, String)()

            For targetRow As Integer = options.TargetDataStartRow To targetLastRow
                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                Dim key As String = BuildKey(targetSheet, targetRow, options.MatchColumns, False, options)
                If key.Length = 0 Then Continue For

                Dim item As New PriceSyncItemPreviewRow() With {
                    .TargetRow = targetRow,
                    .MatchKey = key,
                    .MatchDisplayText = ReadCellText(targetSheet, targetRow, displayTargetColumnIndex)
                }

                Dim sourceRows As List(Of Integer) = Nothing
                ' Unmatched items still get one empty source and one empty target entry per write
                ' column, so every item's lists have the same length as WriteColumns.
                If Not sourceKeyRows.TryGetValue(key, sourceRows) OrElse sourceRows Is Nothing OrElse sourceRows.Count = 0 Then
                    item.Status = "未匹配"
                    item.Message = "源表未找到相同匹配项。"
                    AddBlankSourceAndTargetValues(item, options)
                    result.Rows.Add(item)
                    Continue For
                End If

                ' Conflict and selection are independent. After the user picks a row, the key
                ' still conflicts, so the item keeps RequiresSourceChoice and its choices while
                ' also showing the chosen row's values. Example: rows 5 and 9 with prices 10 and
                ' 12 and a stored choice of 9 give hasConflict True and selectedSourceRow 9;
                ' identical prices give False and row 5.
                Dim hasConflict As Boolean = sourceRows.Count > 1 AndAlso AreDuplicateRowsConflicting(sourceSheet, options, sourceRows)
                Dim selectedSourceRow As Integer = ResolveSourceRowForKey(sourceSheet, options, key, sourceRows)
                If hasConflict Then
                    item.RequiresSourceChoice = True
                    For Each sourceRow As Integer In sourceRows
                        item.DuplicateChoices.Add(New PriceSyncDuplicateChoice() With {
                            .SourceRow = sourceRow,
                            .ValueText = BuildSourceWriteValueSummary(sourceSheet, sourceRow, options)
                        })
                    Next
                End If

                ' A selected row of 0 means conflicting duplicates with no valid stored choice.
                ' The item is still added so the user can choose, but its value lists stay blank.
                If selectedSourceRow <= 0 Then
                    item.Status = "待选择"
                    item.Message = "源表有 " & sourceRows.Count.ToString(CultureInfo.InvariantCulture) & " 个不同数据，请选择本次写入使用的数据。"
                    AddBlankSourceAndTargetValues(item, options)
                    result.UnresolvedChoiceCount += 1
                Else
                    item.SelectedSourceRow = selectedSourceRow
                    PopulateSelectedItemPreview(item, sourceSheet, targetSheet, selectedSourceRow, targetRow, key, options, emptyHeaders)
                End If

                result.Rows.Add(item)
            Next

            result.Message = "预览项 " & result.Rows.Count.ToString(CultureInfo.InvariantCulture) & "，待选择 " & result.UnresolvedChoiceCount.ToString(CultureInfo.InvariantCulture) & "。"
            Return result
        End Function

        ''' <summary>
        ''' Writes the preview rows whose status is 待写入 into the target sheet. When preview is
        ''' Nothing, a fresh preview is built from the options; otherwise the given rows are used as
        ''' they are, including their stored target row and column indexes, so the target sheet
        ''' should keep its layout between the preview and this call. The target workbook must be
        ''' writable. Cells whose source duplicates were resolved by a stored choice also receive a
        ''' comment listing all candidate values.
        ''' </summary>
        Public Shared Function Execute(app As Excel.Application, options As PriceSyncOptions, preview As PriceSyncPreviewResult) As PriceSyncExecutionResult
            Dim result As New PriceSyncExecutionResult()
            If app Is Nothing Then
                result.Message = "无法获取 Excel 应用程序。"
                Return result
            End If

            Dim actualPreview As PriceSyncPreviewResult = If(preview, BuildPreview(app, options))
            ' Only 待写入 rows are written. A preview with nothing to change returns here, before any
            ' Excel setting is touched.
            Dim writableRows As List(Of PriceSyncPreviewRow) = actualPreview.Rows.FindAll(
                Function(row) String.Equals(row.Status, "待写入", StringComparison.OrdinalIgnoreCase))
            If writableRows.Count = 0 Then
                result.Message = "没有需要写入的单元格。"
                Return result
            End If

            Dim targetSheet As Excel.Worksheet = ResolveWorksheet(app, options.TargetSheet)
            If targetSheet Is Nothing Then
                result.Message = "未找到目标工作表。"
                Return result
            End If

            Try
                ' A worksheet's Parent is its workbook. Passing False forces the read-only check,
                ' and its exception is turned into the result message instead of propagating.
                EnsureWorkbookCanBeTarget(TryCast(targetSheet.Parent, Excel.Workbook), False)
            Catch ex As Exception
                result.Message = ex.Message
                Return result
            End Try

            Dim sourceSheet As Excel.Worksheet = ResolveWorksheet(app, options.SourceSheet)
            ' Comments are computed from the source before any cell is written. An unresolved
            ' source sheet gives an empty map, and the writes then proceed without comments.
            Dim duplicateValueCommentsByKey As Dictionary(Of String, Dictionary(Of Integer, String)) = BuildDuplicateValueComments(sourceSheet, options)
            AddInExecutionGuard.RunWithoutUndo("价格同步", Sub()
                                                   Dim writtenCount As Integer = 0
                                                   Dim taggedCellCount As Integer = 0
                                                   Dim tagFailureCount As Integer = 0
                                                   ' These defaults are used if the current settings
                                                   ' cannot be read; the Finally block restores
                                                   ' whatever these variables hold.
                                                   Dim screenUpdating As Boolean = True
                                                   Dim enableEvents As Boolean = True
                                                   Dim calculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                                                   Try
                                                       Try
                                                           screenUpdating = app.ScreenUpdating
                                                       Catch
                                                       End Try
                                                       Try
                                                           enableEvents = app.EnableEvents
                                                       Catch
                                                       End Try
                                                       Try
                                                           calculation = app.Calculation
                                                       Catch
                                                       End Try
                                                       ' Screen updating, events and automatic calculation
                                                       ' are switched off during the writes, so Excel does
                                                       ' not redraw, raise events or recalculate after each
                                                       ' cell. Each switch has its own Try, so one failing
                                                       ' setting does not block the others.
                                                       Try
                                                           app.ScreenUpdating = False
                                                       Catch
                                                       End Try
                                                       Try
                                                           app.EnableEvents = False
                                                       Catch
                                                       End Try
                                                       Try
                                                           app.Calculation = Excel.XlCalculation.xlCalculationManual
                                                       Catch
                                                       End Try

                                                       ' Cells are written in the order of the preview's
                                                       ' Rows list, which BuildPreview fills by target row
                                                       ' and then by write column.
                                                       For Each row As PriceSyncPreviewRow In writableRows
                                                           Try
                                                               AddInExecutionGuard.Pulse()
                                                           Catch
                                                           End Try
                                                           Dim targetCell As Excel.Range = Nothing
                                                           Try
                                                               targetCell = TryCast(targetSheet.Cells(row.TargetRow, row.TargetColumnIndex), Excel.Range)
                                                           Catch
                                                               targetCell = Nothing
                                                           End Try
                                                           If targetCell Is Nothing Then Continue For

                                                           ' NewFormulaText is non-blank only when
                                                           ' PreserveFormulaCells was on and the source held a
                                                           ' formula. The formula string is assigned unchanged,
                                                           ' so its references are not shifted to the target
                                                           ' position. Otherwise the raw Value2 captured during
                                                           ' the preview is written, so numbers stay numeric
                                                           ' instead of becoming their display text.
                                                           If Not String.IsNullOrWhiteSpace(row.NewFormulaText) Then
                                                               targetCell.Formula = row.NewFormulaText
                                                           Else
                                                               targetCell.Value2 = row.NewValue
                                                           End If
                                                           ' writtenCount counts assignments. An exception from
                                                           ' an assignment is not caught here; it leaves
                                                           ' through the Finally, which restores the settings,
                                                           ' and Success is never set.
                                                           writtenCount += 1

                                                           ' The lookup uses both the match key and the target
                                                           ' column, so only cells of write columns whose
                                                           ' candidate values actually differ receive a
                                                           ' comment.
                                                           Dim duplicateValueComment As String = GetDuplicateValueComment(duplicateValueCommentsByKey, row.MatchKey, row.TargetColumnIndex)
                                                           If duplicateValueComment.Length > 0 Then
                                                               ' A comment failure is counted instead of thrown, so
                                                               ' the value already written stays and the remaining
                                                               ' rows are still processed.
                                                               Try
                                                                   UpsertDuplicateValueComment(targetCell, duplicateValueComment)
                                                                   taggedCellCount += 1
                                                               Catch
                                                                   tagFailureCount += 1
                                                               End Try
                                                           End If
                                                       Next
                                                   Finally
                                                       ' The captured settings are restored even when a
                                                       ' write throws, so Excel is not left with screen
                                                       ' updating, events or automatic calculation off.
                                                       Try
                                                           app.ScreenUpdating = screenUpdating
                                                       Catch
                                                       End Try
                                                       Try
                                                           app.EnableEvents = enableEvents
                                                       Catch
                                                       End Try
                                                       Try
                                                           app.Calculation = calculation
                                                       Catch
                                                       End Try
                                                   End Try

                                                   result.Success = True
                                                   result.WrittenCount = writtenCount
                                                   result.TaggedCellCount = taggedCellCount
                                                   result.TagFailureCount = tagFailureCount
                                                   result.Message = "价格同步完成，写入 " & writtenCount.ToString(CultureInfo.InvariantCulture) & " 个单元格。"
                                                   If taggedCellCount > 0 Then
                                                       result.Message &= "已为 " & taggedCellCount.ToString(CultureInfo.InvariantCulture) & " 个多值单元格添加批注。"
                                                   End If
                                                   If tagFailureCount > 0 Then
                                                       result.Message &= "有 " & tagFailureCount.ToString(CultureInfo.InvariantCulture) & " 个多值批注添加失败。"
                                                   End If
                                               End Sub)
            ' If the delegate ended without setting Success and left no message, a generic message
            ' is supplied so the caller always has text to show.
            If Not result.Success AndAlso result.Message.Length = 0 Then
                result.Message = "价格同步未完成，请查看 Excel 状态或重试。"
            End If
            Return result
        End Function

        Private Shared Function BuildDuplicateValueComments(sourceSheet As Excel.Worksheet, options As PriceSyncOptions) As Dictionary(Of String, Dictionary(Of Integer, String))
            Dim result As New Dictionary(Of String, Dictionary(Of Integer, String))(StringComparer.OrdinalIgnoreCase)
            If sourceSheet Is Nothing OrElse options Is Nothing OrElse options.DuplicateSourceRowChoices Is Nothing OrElse options.DuplicateSourceRowChoices.Count = 0 Then Return result

            Dim sourceLastRow As Integer = GetLastUsedRow(sourceSheet)
            If sourceLastRow < options.SourceDataStartRow Then Return result

            Dim duplicateGroups As Dictionary(Of String, List(Of Integer)) = BuildSourceKeyRows(sourceSheet, options, sourceLastRow)
            For Each pair As KeyValuePair(Of String, Integer) In options.DuplicateSourceRowChoices
                Dim sourceRows As List(Of Integer) = Nothing
                If Not duplicateGroups.TryGetValue(pair.Key, sourceRows) OrElse sourceRows Is Nothing OrElse sourceRows.Count <= 1 Then Continue For
                ' A stored choice whose row is no longer in the key's group is skipped.
                ' ResolveSourceRowForKey ignores such a choice too, so the key was not written
                ' from it.
                If Not sourceRows.Contains(pair.Value) OrElse Not AreDuplicateRowsConflicting(sourceSheet, options, sourceRows) Then Continue For

                Dim commentsByTargetColumn As New Dictionary(Of Integer, String)()
                For Each mapping In options.WriteColumns
                    Dim orderedValues As New List(Of String)()
                    ' The set is ordinal, so texts that differ only in case count as different
                    ' values, unlike the case-insensitive key comparison.
                    Dim seenValues As New HashSet(Of String)(StringComparer.Ordinal)
                    For Each sourceRow As Integer In sourceRows
                        Dim valueText As String = ReadDuplicateCandidateValue(sourceSheet, sourceRow, mapping.SourceColumnIndex)
                        If seenValues.Add(valueText) Then
                            orderedValues.Add(valueText)
                        End If
                    Next

                    If orderedValues.Count > 1 Then
                        ' vbLf is the line break Excel uses inside cell and comment text, so each
                        ' candidate appears on its own line.
                        commentsByTargetColumn(mapping.TargetColumnIndex) = DuplicateValueCommentHeader & vbLf & String.Join(vbLf, orderedValues.ToArray())
                    End If
                Next

                If commentsByTargetColumn.Count > 0 Then
                    result(pair.Key) = commentsByTargetColumn
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns （空白） for an empty, missing or unreadable cell, so a blank candidate shows as a
        ''' visible entry instead of an empty line in the comment.
        ''' </summary>
        Private Shared Function ReadDuplicateCandidateValue(sourceSheet As Excel.Worksheet, sourceRow As Integer, sourceColumn As Integer) As String
            Try
                Dim cell As Excel.Range = TryCast(sourceSheet.Cells(sourceRow, sourceColumn), Excel.Range)
                If cell Is Nothing Then Return "（空白）"

                Dim valueText As String = ValueToText(cell.Value2)
                Return If(valueText.Length = 0, "（空白）", valueText)
            Catch
                Return "（空白）"
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty string when the key, its entry or the column entry is missing; Execute
        ''' reads an empty string as "no comment for this cell".
        ''' </summary>
        Private Shared Function GetDuplicateValueComment(commentsByKey As Dictionary(Of String, Dictionary(Of Integer, String)), matchKey As String, targetColumn As Integer) As String
            If commentsByKey Is Nothing OrElse String.IsNullOrEmpty(matchKey) Then Return ""

            Dim commentsByTargetColumn As Dictionary(Of Integer, String) = Nothing
            If Not commentsByKey.TryGetValue(matchKey, commentsByTargetColumn) OrElse commentsByTargetColumn Is Nothing Then
                Return ""
            End If

            Dim comment As String = ""
            If commentsByTargetColumn.TryGetValue(targetColumn, comment) Then
                Return If(comment, "")
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Adds a comment when the cell has none. Otherwise it keeps the existing text before the
        ''' first occurrence of the header, trimmed, and appends the new list after a blank line. A
        ''' repeated sync therefore replaces the earlier list instead of stacking another. Example:
        ''' "checked", blank line, header, 10, 12 updated with 10 and 15 becomes "checked", blank
        ''' line, header, 10, 15. Any text after the header is dropped along with the old list.
        ''' </summary>
        Private Shared Sub UpsertDuplicateValueComment(targetCell As Excel.Range, duplicateValueComment As String)
            If targetCell Is Nothing OrElse String.IsNullOrWhiteSpace(duplicateValueComment) Then Return

            Dim existingComment As Excel.Comment = Nothing
            Try
                existingComment = targetCell.Comment
            Catch
                existingComment = Nothing
            End Try

            If existingComment Is Nothing Then
                targetCell.AddComment(duplicateValueComment)
                Return
            End If

            Dim baseText As String = ""
            Try
                baseText = If(existingComment.Text(), "")
            Catch
                baseText = ""
            End Try

            Dim headerIndex As Integer = baseText.IndexOf(DuplicateValueCommentHeader, StringComparison.Ordinal)
            If headerIndex >= 0 Then
                baseText = baseText.Substring(0, headerIndex).TrimEnd()
            End If

            Dim mergedText As String = duplicateValueComment
            If baseText.Length > 0 Then
                mergedText = baseText & vbLf & vbLf & duplicateValueComment
            End If
            existingComment.Text(mergedText)
        End Sub

        ''' <summary>
        ''' Writes a preview into a new sheet appended after the last sheet of the active workbook,
        ''' one row per entry under an eight-column header, then formats and activates it. It stops
        ''' for a null or empty preview, when there is no active workbook, or when adding or naming
        ''' the sheet fails. Formatting errors are ignored because the data is already in place.
        ''' </summary>
        Public Shared Sub ExportPreviewReport(app As Excel.Application, preview As PriceSyncPreviewResult)
            If app Is Nothing OrElse preview Is Nothing OrElse preview.Rows.Count = 0 Then Return

            Dim wb As Excel.Workbook = Nothing
            Try
                wb = app.ActiveWorkbook
            Catch
                wb = Nothing
            End Try
            If wb Is Nothing Then Return

            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = TryCast(wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)
                ws.Name = BuildUniqueSheetName(wb, "价格同步报告")
            Catch
                Return
            End Try

            ws.Cells(1, 1).Value2 = "状态"
            ws.Cells(1, 2).Value2 = "目标行"
            ws.Cells(1, 3).Value2 = "源行"
            ws.Cells(1, 4).Value2 = "匹配键"
            ws.Cells(1, 5).Value2 = "目标列"
            ws.Cells(1, 6).Value2 = "原值"
            ws.Cells(1, 7).Value2 = "新值"
            ws.Cells(1, 8).Value2 = "说明"

            For i As Integer = 0 To preview.Rows.Count - 1
                Dim row As PriceSyncPreviewRow = preview.Rows(i)
                ' Data starts under the header, so preview index 0 lands on Excel row 2.
                Dim excelRow As Integer = i + 2
                ws.Cells(excelRow, 1).Value2 = row.Status
                ws.Cells(excelRow, 2).Value2 = row.TargetRow
                ' Row-level entries such as 重复跳过 and 未匹配 carry SourceRow 0, which is written as an
                ' empty cell instead of 0.
                ws.Cells(excelRow, 3).Value2 = If(row.SourceRow > 0, row.SourceRow.ToString(CultureInfo.InvariantCulture), "")
                ws.Cells(excelRow, 4).Value2 = FormatMatchKeyForDisplay(row.MatchKey)
                ws.Cells(excelRow, 5).Value2 = row.TargetColumnLetter & " " & row.TargetHeader
                ws.Cells(excelRow, 6).Value2 = row.OldValueText
                ws.Cells(excelRow, 7).Value2 = row.NewValueText
                ws.Cells(excelRow, 8).Value2 = row.Message
            Next

            Try
                Dim headerRange As Excel.Range = ws.Range("A1:H1")
                headerRange.Font.Bold = True
                headerRange.Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(248, 248, 248))
                ws.Columns.AutoFit()
                ws.Activate()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Finds a worksheet from a reference. The workbook is matched by full path when the
        ''' reference has one, otherwise by name, both case-insensitively. The first matching
        ''' workbook decides: if it lacks the named sheet, Nothing is returned without trying other
        ''' workbooks. A null application or reference also returns Nothing.
        ''' </summary>
        Friend Shared Function ResolveWorksheet(app As Excel.Application, sheetRef As PriceSyncSheetRef) As Excel.Worksheet
            If app Is Nothing OrElse sheetRef Is Nothing Then Return Nothing

            Dim workbookCount As Integer = 0
            Try
                workbookCount = app.Workbooks.Count
            Catch
                workbookCount = 0
            End Try

            For wbIndex As Integer = 1 To workbookCount
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = app.Workbooks(wbIndex)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim workbookName As String = ""
                Dim workbookFullName As String = ""
                Try
                    workbookName = If(wb.Name, "")
                Catch
                    workbookName = ""
                End Try
                Try
                    workbookFullName = If(wb.FullName, "")
                Catch
                    workbookFullName = ""
                End Try

                Dim matchesWorkbook As Boolean
                If Not String.IsNullOrWhiteSpace(sheetRef.WorkbookFullName) Then
                    matchesWorkbook = String.Equals(workbookFullName, sheetRef.WorkbookFullName, StringComparison.OrdinalIgnoreCase)
                Else
                    matchesWorkbook = String.Equals(workbookName, sheetRef.WorkbookName, StringComparison.OrdinalIgnoreCase)
                End If
                If matchesWorkbook Then
                    Try
                        Return TryCast(wb.Worksheets(sheetRef.WorksheetName), Excel.Worksheet)
                    Catch
                        Return Nothing
                    End Try
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Scans the open workbooks and returns the first whose FullName equals the given path,
        ''' ignoring case, or Nothing.
        ''' </summary>
        Private Shared Function FindOpenWorkbookByFullName(app As Excel.Application, workbookFullName As String) As Excel.Workbook
            If app Is Nothing OrElse String.IsNullOrWhiteSpace(workbookFullName) Then Return Nothing

            Dim workbookCount As Integer = 0
            Try
                workbookCount = app.Workbooks.Count
            Catch
                workbookCount = 0
            End Try

            For wbIndex As Integer = 1 To workbookCount
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = app.Workbooks(wbIndex)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim currentFullName As String = ""
                Try
                    currentFullName = If(wb.FullName, "")
                Catch
                    currentFullName = ""
                End Try
                If String.Equals(currentFullName, workbookFullName, StringComparison.OrdinalIgnoreCase) Then
                    Return wb
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Scans by Name instead of path. OpenWorkbook calls it only after the full-path search
        ''' failed, so a hit means the same file name is open from another folder.
        ''' </summary>
        Private Shared Function FindOpenWorkbookByName(app As Excel.Application, workbookName As String) As Excel.Workbook
            If app Is Nothing OrElse String.IsNullOrWhiteSpace(workbookName) Then Return Nothing

            Dim workbookCount As Integer = 0
            Try
                workbookCount = app.Workbooks.Count
            Catch
                workbookCount = 0
            End Try

            For wbIndex As Integer = 1 To workbookCount
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = app.Workbooks(wbIndex)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim currentName As String = ""
                Try
                    currentName = If(wb.Name, "")
                Catch
                    currentName = ""
                End Try
                If String.Equals(currentName, workbookName, StringComparison.OrdinalIgnoreCase) Then
                    Return wb
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Throws when there is no workbook and, unless read-only access was requested, when the
        ''' workbook is read-only. A failure to read the ReadOnly flag counts as read-only, so an
        ''' uncertain workbook is refused as a write target.
        ''' </summary>
        Private Shared Sub EnsureWorkbookCanBeTarget(workbook As Excel.Workbook, requestedReadOnly As Boolean)
            If workbook Is Nothing Then Throw New InvalidOperationException("工作簿打开失败。")
            If requestedReadOnly Then Return

            Dim isReadOnly As Boolean = False
            Try
                isReadOnly = workbook.[ReadOnly]
            Catch
                isReadOnly = True
            End Try

            If isReadOnly Then
                Throw New InvalidOperationException("目标工作簿以只读方式打开，无法写入。请检查文件占用或写入权限。")
            End If
        End Sub

        ''' <summary>
        ''' Converts a 1-based column index to letters in bijective base 26. Example 28: (28-1) mod
        ''' 26 = 1 gives B, then floor((28-1)/26) = 1 gives A, so the result is AB. For 26, modulo
        ''' 25 gives Z and floor(1/26) = 0 ends the loop. Zero or a negative index gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function ColumnIndexToLetter(columnIndex As Integer) As String
            If columnIndex <= 0 Then Return ""

            Dim n As Integer = columnIndex
            Dim s As String = ""
            While n > 0
                Dim modulo As Integer = (n - 1) Mod 26
                s = Convert.ToChar(AscW("A"c) + modulo).ToString() & s
                ' Subtracting the digit before dividing removes it; Floor then discards the 1/26
                ' remainder left by the 1-based offset.
                n = CInt(Math.Floor((n - modulo) / 26.0R))
            End While
            Return s
        End Function

        ''' <summary>
        ''' Returns the first problem as user-facing text, or an empty string when the options are
        ''' usable. Callers test Length &gt; 0, so the method must never return Nothing.
        ''' </summary>
        Private Shared Function ValidateOptions(options As PriceSyncOptions) As String
            If options Is Nothing Then Return "请先完成同步设置。"
            If options.SourceSheet Is Nothing Then Return "请选择源工作表。"
            If options.TargetSheet Is Nothing Then Return "请选择目标工作表。"
            If options.SourceDataStartRow <= 0 Then Return "源表数据起始行必须大于 0。"
            If options.TargetDataStartRow <= 0 Then Return "目标表数据起始行必须大于 0。"
            If options.MatchColumns Is Nothing OrElse options.MatchColumns.Count = 0 Then Return "请至少设置一组匹配列。"
            If options.WriteColumns Is Nothing OrElse options.WriteColumns.Count = 0 Then Return "请至少设置一组回填列。"
            Return ""
        End Function

        ''' <summary>
        ''' Maps each source key to the single row that supplies its values, as chosen by
        ''' ResolveSourceRowForKey. Keys with unresolved conflicts are left out and appear in
        ''' BuildDuplicateKeySet instead.
        ''' </summary>
        Private Shared Function BuildSourceIndex(sourceSheet As Excel.Worksheet, options As PriceSyncOptions, sourceLastRow As Integer) As Dictionary(Of String, Integer)
            Dim result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim keyRows As Dictionary(Of String, List(Of Integer)) = BuildSourceKeyRows(sourceSheet, options, sourceLastRow)
            For Each pair As KeyValuePair(Of String, List(Of Integer)) In keyRows
                Dim selectedRow As Integer = ResolveSourceRowForKey(sourceSheet, options, pair.Key, pair.Value)
                If selectedRow > 0 Then
                    result(pair.Key) = selectedRow
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Collects keys that have several source rows, disagreeing write values and no valid
        ''' stored choice. Identical duplicates are not added because ResolveSourceRowForKey returns
        ''' their first row.
        ''' </summary>
        Private Shared Function BuildDuplicateKeySet(sourceSheet As Excel.Worksheet, options As PriceSyncOptions, sourceLastRow As Integer) As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim keyRows As Dictionary(Of String, List(Of Integer)) = BuildSourceKeyRows(sourceSheet, options, sourceLastRow)
            For Each pair As KeyValuePair(Of String, List(Of Integer)) In keyRows
                If pair.Value.Count > 1 Then
                    If ResolveSourceRowForKey(sourceSheet, options, pair.Key, pair.Value) <= 0 Then
                        result.Add(pair.Key)
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Groups source data rows by normalised match key, skipping rows whose key is blank.
        ''' Because the scan runs top to bottom, each list is in ascending row order, and the "first
        ''' row" picked elsewhere is the topmost.
        ''' </summary>
        Private Shared Function BuildSourceKeyRows(sourceSheet As Excel.Worksheet, options As PriceSyncOptions, sourceLastRow As Integer) As Dictionary(Of String, List(Of Integer))
            Dim result As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
            For sourceRow As Integer = options.SourceDataStartRow To sourceLastRow
                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                ' True reads each mapping's source column. The target side reads the same mappings
                ' with False, so both sheets use the same column pairs and the same normalisation.
                Dim key As String = BuildKey(sourceSheet, sourceRow, options.MatchColumns, True, options)
                If key.Length = 0 Then Continue For

                Dim rows As List(Of Integer) = Nothing
                If Not result.TryGetValue(key, rows) Then
                    rows = New List(Of Integer)()
                    result.Add(key, rows)
                End If
                rows.Add(sourceRow)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Picks the source row for a key: the only row when there is one; the stored choice when
        ''' it is still among the rows; the first row when all duplicates share identical write
        ''' values; otherwise 0, meaning unresolved. Example: rows 4 and 8 with prices 10 and 12 and
        ''' no choice give 0, a choice of 8 gives 8, and a choice of 6 is ignored, so the result is
        ''' again 0.
        ''' </summary>
        Private Shared Function ResolveSourceRowForKey(sourceSheet As Excel.Worksheet, options As PriceSyncOptions, key As String, sourceRows As List(Of Integer)) As Integer
            If sourceRows Is Nothing OrElse sourceRows.Count = 0 Then Return 0
            If sourceRows.Count = 1 Then Return sourceRows(0)

            Dim selectedRow As Integer = 0
            If options IsNot Nothing AndAlso options.DuplicateSourceRowChoices IsNot Nothing AndAlso options.DuplicateSourceRowChoices.TryGetValue(key, selectedRow) Then
                If sourceRows.Contains(selectedRow) Then
                    Return selectedRow
                End If
            End If

            If Not AreDuplicateRowsConflicting(sourceSheet, options, sourceRows) Then
                Return sourceRows(0)
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Rows conflict when any row's write-value summary differs ordinally from the first row's.
        ''' Only write columns are compared, so rows that differ elsewhere but carry the same prices
        ''' are treated as interchangeable.
        ''' </summary>
        Private Shared Function AreDuplicateRowsConflicting(sourceSheet As Excel.Worksheet, options As PriceSyncOptions, sourceRows As List(Of Integer)) As Boolean
            If sourceRows Is Nothing OrElse sourceRows.Count <= 1 Then Return False

            Dim firstSummary As String = BuildSourceWriteValueSummary(sourceSheet, sourceRows(0), options)
            For i As Integer = 1 To sourceRows.Count - 1
                If Not String.Equals(firstSummary, BuildSourceWriteValueSummary(sourceSheet, sourceRows(i), options), StringComparison.Ordinal) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Produces text such as "C=10；D=12.5" from each write column's source letter and value,
        ''' joined by a full-width semicolon. The same text serves as the conflict comparison and as
        ''' the label shown for each duplicate choice. Values use the current culture, so the text
        ''' follows the machine's number format. An unreadable cell contributes an empty value.
        ''' </summary>
        Private Shared Function BuildSourceWriteValueSummary(sourceSheet As Excel.Worksheet, sourceRow As Integer, options As PriceSyncOptions) As String
            If sourceSheet Is Nothing OrElse options Is Nothing OrElse options.WriteColumns Is Nothing Then Return ""

            Dim values As New List(Of String)()
            For Each mapping In options.WriteColumns
                Dim rawValue As Object = Nothing
                Try
                    Dim sourceCell As Excel.Range = TryCast(sourceSheet.Cells(sourceRow, mapping.SourceColumnIndex), Excel.Range)
                    If sourceCell IsNot Nothing Then
                        rawValue = sourceCell.Value2
                    End If
                Catch
                    rawValue = Nothing
                End Try
                values.Add(ColumnIndexToLetter(mapping.SourceColumnIndex) & "=" & ValueToText(rawValue))
            Next

            Return String.Join("；", values.ToArray())
        End Function

        ''' <summary>
        ''' Joins the normalised text of each mapping's column with ChrW(30), so the parts stay
        ''' distinct: "A" plus "BC" and "AB" plus "C" give different keys. The key is blank only
        ''' when every part is empty. A row with only some parts empty still gets a key, and the
        ''' empty parts must match too.
        ''' </summary>
        Private Shared Function BuildKey(sheet As Excel.Worksheet, rowIndex As Integer, mappings As List(Of PriceSyncColumnMapping), useSourceColumns As Boolean, options As PriceSyncOptions) As String
            Dim parts As New List(Of String)()
            For Each mapping As PriceSyncColumnMapping In mappings
                Dim columnIndex As Integer = If(useSourceColumns, mapping.SourceColumnIndex, mapping.TargetColumnIndex)
                Dim part As String = NormalizeKeyPart(ReadCellText(sheet, rowIndex, columnIndex), options)
                parts.Add(part)
            Next
            Dim joined As String = String.Join(ChrW(30), parts.ToArray())
            If joined.Replace(ChrW(30), "").Length = 0 Then
                Return ""
            End If
            Return joined
        End Function

        ''' <summary>
        ''' Compares one source cell with one target cell and appends an entry with its status. The
        ''' checks run in order: a blank source is skipped when SkipBlankSourceValues is on; formula
        ''' texts are compared when PreserveFormulaCells is on and the source holds a formula;
        ''' otherwise the value text is compared with the target's formula or value text. Example:
        ''' source 12.5 against a target formula =B2*2 evaluating to 12.5 compares "12.5" with
        ''' "=B2*2", so the status is 待写入.
        ''' </summary>
        Private Shared Sub AddWritePreview(result As PriceSyncPreviewResult, sourceSheet As Excel.Worksheet, targetSheet As Excel.Worksheet, sourceRow As Integer, targetRow As Integer, key As String, mapping As PriceSyncColumnMapping, sourceHeaders As Dictionary(Of Integer, String), targetHeaders As Dictionary(Of Integer, String), options As PriceSyncOptions)
            Dim rawValue As Object = Nothing
            Dim sourceHasFormula As Boolean = False
            Dim sourceFormula As String = ""
            Dim targetValue As Object = Nothing
            Dim targetFormula As String = ""
            ' Any COM failure on the source side, including a cell that cannot be cast, leaves the
            ' value and formula empty, so the entry is treated as a blank source.
            Try
                Dim sourceCell As Excel.Range = TryCast(sourceSheet.Cells(sourceRow, mapping.SourceColumnIndex), Excel.Range)
                rawValue = sourceCell.Value2
                sourceHasFormula = CBool(sourceCell.HasFormula)
                If sourceHasFormula Then
                    sourceFormula = Convert.ToString(sourceCell.Formula, CultureInfo.InvariantCulture)
                End If
            Catch
                rawValue = Nothing
                sourceHasFormula = False
                sourceFormula = ""
            End Try

            Try
                Dim targetCell As Excel.Range = TryCast(targetSheet.Cells(targetRow, mapping.TargetColumnIndex), Excel.Range)
                If targetCell IsNot Nothing Then
                    targetValue = targetCell.Value2
                    If CBool(targetCell.HasFormula) Then
                        targetFormula = Convert.ToString(targetCell.Formula, CultureInfo.InvariantCulture)
                    End If
                End If
            Catch
                targetValue = Nothing
                targetFormula = ""
            End Try

            ' The blank check tests newText, the value's display form, even when a formula is
            ' kept, so a source formula whose result is empty still counts as blank.
            Dim newText As String = ValueToText(rawValue)
            Dim newFormulaText As String = If(sourceHasFormula AndAlso options.PreserveFormulaCells, sourceFormula, "")
            Dim compareNewText As String = If(newFormulaText.Length > 0, newFormulaText, newText)
            ' The target side prefers formula text, so a target formula never equals a plain
            ' source value, even when its result matches.
            Dim oldText As String = If(targetFormula.Length > 0, targetFormula, ValueToText(targetValue))
            Dim status As String = "待写入"
            Dim message As String = "将写入目标单元格。"

            If options.SkipBlankSourceValues AndAlso newText.Trim().Length = 0 Then
                status = "空值跳过"
                message = "源单元格为空，按设置跳过。"
                result.BlankSkippedCount += 1
            ElseIf options.PreserveFormulaCells AndAlso sourceHasFormula Then
                If String.Equals(newFormulaText, targetFormula, StringComparison.Ordinal) Then
                    status = "无需写入"
                    message = "目标公式与源公式一致。"
                    result.UnchangedCount += 1
                Else
                    message = "源单元格为公式，将保留原公式写入目标单元格。"
                    result.WriteCellCount += 1
                End If
            ElseIf String.Equals(compareNewText, oldText, StringComparison.Ordinal) Then
                status = "无需写入"
                message = "目标值与源值一致。"
                result.UnchangedCount += 1
            Else
                result.WriteCellCount += 1
            End If

            ' NewValue keeps the raw Value2 for Execute. NewValueText holds the formula when one
            ' is preserved, so reports and item views show the formula, not its result.
            result.Rows.Add(New PriceSyncPreviewRow() With {
                .Status = status,
                .TargetRow = targetRow,
                .SourceRow = sourceRow,
                .MatchKey = key,
                .TargetColumnIndex = mapping.TargetColumnIndex,
                .TargetColumnLetter = ColumnIndexToLetter(mapping.TargetColumnIndex),
                .TargetHeader = If(targetHeaders.ContainsKey(mapping.TargetColumnIndex), targetHeaders(mapping.TargetColumnIndex), ""),
                .OldValueText = oldText,
                .NewValueText = compareNewText,
                .NewValue = rawValue,
                .NewFormulaText = newFormulaText,
                .Message = message
            })
        End Sub

        ''' <summary>
        ''' Adds one empty entry per write column to both lists, keeping them aligned with
        ''' WriteColumns.
        ''' </summary>
        Private Shared Sub AddBlankSourceAndTargetValues(item As PriceSyncItemPreviewRow, options As PriceSyncOptions)
            For Each unused In options.WriteColumns
                item.SourceValues.Add("")
                item.TargetValues.Add("")
            Next
        End Sub

        ''' <summary>
        ''' Reuses AddWritePreview on a throwaway result so the item view applies the same rules as
        ''' BuildPreview, reading back the entry just appended for each mapping. Per-column messages
        ''' are joined as "C→D：message". The item is 待写入 if any column would be written, otherwise
        ''' 已跳过 if any column was a blank skip, otherwise 无需写入.
        ''' </summary>
        Private Shared Sub PopulateSelectedItemPreview(item As PriceSyncItemPreviewRow, sourceSheet As Excel.Worksheet, targetSheet As Excel.Worksheet, sourceRow As Integer, targetRow As Integer, key As String, options As PriceSyncOptions, emptyHeaders As Dictionary(Of Integer, String))
            Dim tempResult As New PriceSyncPreviewResult()
            Dim fragments As New List(Of String)()
            Dim hasWriteCandidate As Boolean = False
            Dim hasSkipped As Boolean = False

            For Each mapping In options.WriteColumns
                AddWritePreview(tempResult, sourceSheet, targetSheet, sourceRow, targetRow, key, mapping, emptyHeaders, emptyHeaders, options)
                Dim row As PriceSyncPreviewRow = tempResult.Rows(tempResult.Rows.Count - 1)
                item.SourceValues.Add(row.NewValueText)
                item.TargetValues.Add(row.OldValueText)
                fragments.Add(ColumnIndexToLetter(mapping.SourceColumnIndex) & "→" & ColumnIndexToLetter(mapping.TargetColumnIndex) & "：" & row.Message)
                If String.Equals(row.Status, "待写入", StringComparison.OrdinalIgnoreCase) Then
                    hasWriteCandidate = True
                ElseIf row.Status.EndsWith("跳过", StringComparison.OrdinalIgnoreCase) Then
                    hasSkipped = True
                End If
            Next

            If hasWriteCandidate Then
                item.Status = "待写入"
            ElseIf hasSkipped Then
                item.Status = "已跳过"
            Else
                item.Status = "无需写入"
            End If
            item.Message = String.Join("；", fragments.ToArray())
        End Sub

        Private Shared Sub AddRowLevelPreview(result As PriceSyncPreviewResult, status As String, targetRow As Integer, sourceRow As Integer, key As String, message As String)
            result.Rows.Add(New PriceSyncPreviewRow() With {
                .Status = status,
                .TargetRow = targetRow,
                .SourceRow = sourceRow,
                .MatchKey = key,
                .Message = message
            })
        End Sub

        ''' <summary>
        ''' Reads header text for every column up to the right-most used column. Columns outside
        ''' that range have no entry, which AddWritePreview treats as an empty header.
        ''' </summary>
        Private Shared Function ReadHeaderMap(sheet As Excel.Worksheet, headerRow As Integer) As Dictionary(Of Integer, String)
            Dim result As New Dictionary(Of Integer, String)()
            Dim lastColumn As Integer = GetLastUsedColumn(sheet)
            For colIndex As Integer = 1 To lastColumn
                result(colIndex) = ReadCellText(sheet, headerRow, colIndex)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns trimmed text, or an empty string for non-positive indexes, empty cells and COM
        ''' failures, so callers never check for null. Convert.ToString without a culture formats
        ''' numbers with the current culture.
        ''' </summary>
        Private Shared Function ReadCellText(sheet As Excel.Worksheet, rowIndex As Integer, colIndex As Integer) As String
            If sheet Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then Return ""
            Try
                Dim v As Object = TryCast(sheet.Cells(rowIndex, colIndex), Excel.Range).Value2
                If v Is Nothing Then Return ""
                Return Convert.ToString(v).Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Normalises one key part: trim, then optional NFKC normalisation (full-width ＡＢ１ becomes
        ''' AB1), then optional removal of all whitespace including inner spaces, then invariant
        ''' upper-casing. Example with both options on: " ａｂ 1２ " becomes "AB12". Source and target
        ''' parts pass through the same steps, so only the options decide which keys are equal.
        ''' </summary>
        Private Shared Function NormalizeKeyPart(value As String, options As PriceSyncOptions) As String
            Dim result As String = If(value, "").Trim()
            If options IsNot Nothing AndAlso options.NormalizeFullHalfWidth Then
                result = result.Normalize(NormalizationForm.FormKC)
            End If
            If options IsNot Nothing AndAlso options.IgnoreInnerWhitespace Then
                Dim sb As New StringBuilder()
                For Each ch As Char In result
                    If Not Char.IsWhiteSpace(ch) Then sb.Append(ch)
                Next
                result = sb.ToString()
            End If
            Return result.ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Used for display only; stored MatchKey values keep the separator because every
        ''' dictionary is keyed on that form.
        ''' </summary>
        Private Shared Function FormatMatchKeyForDisplay(matchKey As String) As String
            Return If(matchKey, "").Replace(ChrW(30), " | ")
        End Function

        Private Shared Function BuildFormulaLiteralFromValue(value As Object) As String
            If value Is Nothing Then Return "="""""

            Try
                If TypeOf value Is Boolean Then
                    Return If(CBool(value), "=TRUE()", "=FALSE()")
                End If

                If TypeOf value Is Date Then
                    Dim d As Date = CDate(value)
                    Return "=DATE(" &
                           d.Year.ToString(CultureInfo.InvariantCulture) & "," &
                           d.Month.ToString(CultureInfo.InvariantCulture) & "," &
                           d.Day.ToString(CultureInfo.InvariantCulture) & ")+TIME(" &
                           d.Hour.ToString(CultureInfo.InvariantCulture) & "," &
                           d.Minute.ToString(CultureInfo.InvariantCulture) & "," &
                           d.Second.ToString(CultureInfo.InvariantCulture) & ")"
                End If

                If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse
                   TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse
                   TypeOf value Is Byte Then
                    Dim n As Double = Convert.ToDouble(value, CultureInfo.InvariantCulture)
                    If Double.IsNaN(n) OrElse Double.IsInfinity(n) Then Return ""
                    Dim invariantText As String = n.ToString("R", CultureInfo.InvariantCulture)
                    Return "=" & invariantText
                End If

                Dim text As String = Convert.ToString(value, CultureInfo.CurrentCulture)
                If text Is Nothing Then text = ""
                Return "=""" & text.Replace("""", """""") & """"
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Formats with the current culture, so 12.5 may read "12,5" where a decimal comma is set.
        ''' Every comparison within one run uses the same culture, so results stay consistent.
        ''' </summary>
        Private Shared Function ValueToText(value As Object) As String
            If value Is Nothing Then Return ""
            Try
                Return Convert.ToString(value, CultureInfo.CurrentCulture)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' A backwards Find for "*" over formulas, searching by rows, returns the bottom-most cell
        ''' holding a value or formula, so cells with formatting only are not counted. An empty
        ''' sheet or a failure returns 0.
        ''' </summary>
        Private Shared Function GetLastUsedRow(sheet As Excel.Worksheet) As Integer
            If sheet Is Nothing Then Return 0
            Try
                Dim cell As Excel.Range = sheet.Cells.Find("*", LookIn:=Excel.XlFindLookIn.xlFormulas, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If cell Is Nothing Then Return 0
                Return cell.Row
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The same search by columns returns the right-most column with content in any row.
        ''' </summary>
        Private Shared Function GetLastUsedColumn(sheet As Excel.Worksheet) As Integer
            If sheet Is Nothing Then Return 0
            Try
                Dim cell As Excel.Range = sheet.Cells.Find("*", LookIn:=Excel.XlFindLookIn.xlFormulas, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If cell Is Nothing Then Return 0
                Return cell.Column
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Summarises the preview counters for the user. UnchangedCount is not included, so 无需写入
        ''' cells appear only in the row list.
        ''' </summary>
        Private Shared Function BuildPreviewMessage(result As PriceSyncPreviewResult) As String
            Return "目标行 " & result.TargetRowCount.ToString(CultureInfo.InvariantCulture) &
                   "，匹配 " & result.MatchedTargetRows.ToString(CultureInfo.InvariantCulture) &
                   "，未匹配 " & result.UnmatchedTargetRows.ToString(CultureInfo.InvariantCulture) &
                   "，重复跳过 " & result.DuplicateTargetRows.ToString(CultureInfo.InvariantCulture) &
                   "，待写入 " & result.WriteCellCount.ToString(CultureInfo.InvariantCulture) &
                   "，空值跳过 " & result.BlankSkippedCount.ToString(CultureInfo.InvariantCulture) & "。"
        End Function

        ''' <summary>
        ''' Tries the base name first, then _2, _3 and so on, since i is incremented before its
        ''' first use. Example: with 价格同步报告 and 价格同步报告_2 present, the result is 价格同步报告_3.
        ''' </summary>
        Private Shared Function BuildUniqueSheetName(wb As Excel.Workbook, baseName As String) As String
            Dim name As String = If(baseName, "价格同步报告")
            Dim candidate As String = name
            Dim i As Integer = 1
            While SheetExists(wb, candidate)
                i += 1
                candidate = name & "_" & i.ToString(CultureInfo.InvariantCulture)
            End While
            Return candidate
        End Function

        ''' <summary>
        ''' The Worksheets indexer throws for an unknown name; the Catch reports that as not
        ''' existing.
        ''' </summary>
        Private Shared Function SheetExists(wb As Excel.Workbook, sheetName As String) As Boolean
            If wb Is Nothing OrElse String.IsNullOrWhiteSpace(sheetName) Then Return False
            Try
                Return wb.Worksheets(sheetName) IsNot Nothing
            Catch
                Return False
            End Try
        End Function
    End Class
End Namespace
