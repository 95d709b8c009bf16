' Translates the text cells of the current Excel selection through an AI client and writes the
' results back over the source cells, into the columns right of the selection, or onto a new
' worksheet. Execute drives the run: it reads the selection, trims it to the sheet's used area,
' collects translatable cells as items, resolves exact glossary matches, deduplicates the
' remaining texts, groups them into batches limited by count and length, and translates each
' batch, splitting it when a failure looks transient. A text-keyed cache shared by the glossary
' step and every batch then supplies each cell item's translation before writing. Excel screen
' updating, events and calculation mode are switched off for the run and restored in a Finally
' block. ReadSelectionSummary and TryCollectUndoTargetCells reuse the same selection and
' collection helpers without translating anything.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.翻译
''' <summary>
''' The private constructor leaves only the shared members usable, so the class holds no
''' per-instance state.
''' </summary>
Public NotInheritable Class TranslateUseCase
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Counts cells for display without calling the AI or creating a worksheet. The AddressText and
    ''' counts describe the trimmed range, not the raw selection.
    ''' </summary>
    Public Shared Function ReadSelectionSummary(ByVal app As Application, ByVal options As TranslateOptions) As TranslateSelectionSummary
        Dim summary As New TranslateSelectionSummary()
        Dim selection As Range = TryGetSelectionRange(app)
        If selection Is Nothing Then
            ' TryCast yields Nothing when the selection is not a Range, so only this message is
            ' set and the counts keep their defaults.
            summary.AddressText = "未选择单元格区域"
            Return summary
        End If

        ' Trimming means a whole-column selection counts only cells up to the last used row and
        ' column.
        selection = ResolveEffectiveRange(app, selection)

        summary.AddressText = GetRangeDisplayAddress(selection)

        Dim skipped As Integer = 0
        Dim items As List(Of TranslateSelectionItem) = CollectItems(selection, options, skipped, Nothing)
        summary.TextCellCount = items.Count
        summary.SkippedCellCount = skipped

        Try
            summary.TotalCellCount = Convert.ToInt32(selection.Cells.Count)
        Catch
            ' Reading or converting the count can throw for very large ranges. The fallback equals
            ' the number of cells CollectItems visited.
            summary.TotalCellCount = items.Count + skipped
        End Try

        Return summary
    End Function


    ''' <summary>
    ''' Lists the existing cells Execute would write to, so a caller can capture them before the
    ''' run. A Nothing result means no error; only a missing selection returns a failure.
    ''' </summary>
    Friend Shared Function TryCollectUndoTargetCells(ByVal app As Application, ByVal options As TranslateOptions, ByRef targetCells As List(Of Range)) As TranslateExecutionResult
        targetCells = New List(Of Range)()

        If options Is Nothing Then
            options = New TranslateOptions()
        End If

        ' New-worksheet mode writes only to a sheet created during Execute, so there are no
        ' existing target cells and the list stays empty.
        If options.WriteMode = TranslateWriteMode.NewWorksheet Then
            Return Nothing
        End If

        Dim selection As Range = TryGetSelectionRange(app)
        If selection Is Nothing Then
            Return TranslateExecutionResult.Fail("请先框选需要翻译的单元格区域。", "翻译")
        End If

        selection = ResolveEffectiveRange(app, selection)

        Dim skipped As Integer = 0
        Dim items As List(Of TranslateSelectionItem) = CollectItems(selection, options, skipped, app)
        For Each item As TranslateSelectionItem In items
            If item.TargetCell IsNot Nothing Then
                targetCells.Add(item.TargetCell)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Fail when the application or selection is missing. It returns an Information-kind
    ''' result with IsSuccess False when no cell holds text, and Canceled when progress requests it
    ''' between batches or between writes. Otherwise it returns Success with the success, skipped
    ''' and failed counts.
    ''' </summary>
    Public Shared Function Execute(ByVal app As Application, ByVal options As TranslateOptions, ByVal progress As ITranslateProgress) As TranslateExecutionResult
        If app Is Nothing Then
            Return TranslateExecutionResult.Fail("未能获取 Excel 应用程序。", "翻译")
        End If
        If options Is Nothing Then
            options = New TranslateOptions()
        End If

        Dim selection As Range = TryGetSelectionRange(app)
        If selection Is Nothing Then
            Return TranslateExecutionResult.Fail("请先框选需要翻译的单元格区域。", "翻译")
        End If

        selection = ResolveEffectiveRange(app, selection)

        ' This changes the caller's options object in place, so the clamped languages, batch size
        ' and timeout stay on it after the call.
        NormalizeOptions(options)
        Dim skipped As Integer = 0
        Dim items As List(Of TranslateSelectionItem) = CollectItems(selection, options, skipped, app)
        ' This check comes before CreateOutputWorksheet, so an empty selection neither writes
        ' anything nor adds a sheet.
        If items.Count = 0 Then
            Return New TranslateExecutionResult() With {.IsSuccess = False, .Caption = "翻译", .MessageKind = TranslateMessageKind.Information, .Message = "当前选区没有可翻译的文本单元格。"}
        End If

        Dim outputSheet As Worksheet = Nothing
        ' In this mode CollectItems left every TargetCell as Nothing. Targets can only be assigned
        ' once the output sheet exists.
        If options.WriteMode = TranslateWriteMode.NewWorksheet Then
            outputSheet = CreateOutputWorksheet(selection)
            AssignNewWorksheetTargets(selection, outputSheet, items)
        End If

        ' These defaults are what the Finally block restores if reading the current setting
        ' throws.
        Dim previousScreenUpdating As Boolean = True
        Dim previousEvents As Boolean = True
        Dim previousCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Dim successCount As Integer = 0
        Dim failedCount As Integer = 0
        ' Keys are exact source texts (ordinal, case-sensitive), so identical cell texts share one
        ' entry filled by either a glossary hit or a batch result.
        Dim cache As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim firstFailure As String = ""
        Dim termHitCount As Integer = 0
        ' The terms are loaded once per run and used both for exact matches and for the per-batch
        ' glossary hints.
        Dim activeTerms As List(Of TranslateTerm) = TranslateTermStore.LoadEnabledTerms(options.SourceLanguage, options.TargetLanguage)
        Try
            ' Each COM read and write sits in its own Try, so one failing property does not stop
            ' the others from being saved or set.
            Try
                previousScreenUpdating = app.ScreenUpdating
            Catch
            End Try
            Try
                previousEvents = app.EnableEvents
            Catch
            End Try
            Try
                previousCalculation = app.Calculation
            Catch
            End Try

            Try
                app.ScreenUpdating = False
            Catch
            End Try
            Try
                app.EnableEvents = False
            Catch
            End Try
            Try
                app.Calculation = XlCalculation.xlCalculationManual
            Catch
            End Try

            ' Exact glossary matches never reach the AI. Putting them in the cache makes
            ' BuildUniqueTranslationItems exclude them. termHitCount counts cells, so three cells
            ' with the same matched text add 3.
            For Each localItem As TranslateSelectionItem In items
                Dim localTerm As String = ""
                If TranslateTermService.TryTranslateExact(localItem.Text, activeTerms, localTerm) Then
                    localItem.Translation = localTerm
                    localItem.ErrorMessage = ""
                    If Not cache.ContainsKey(localItem.Text) Then
                        cache.Add(localItem.Text, localTerm)
                    End If
                    termHitCount += 1
                End If
            Next

            ' The unique items are new objects with Ids 1..n, separate from the cell items. Batch
            ' results land on them and in the cache, not directly on the cells.
            Dim uniqueItems As List(Of TranslateSelectionItem) = BuildUniqueTranslationItems(items, cache)
            Dim uniqueBatches As List(Of List(Of TranslateSelectionItem)) = BuildDynamicBatches(uniqueItems, options)
            Dim totalCells As Integer = items.Count
            Dim totalUniqueCount As Integer = uniqueItems.Count
            Dim processedUniqueCount As Integer = 0

            For batchIndex As Integer = 0 To uniqueBatches.Count - 1
                ' Returning here still runs the Finally block. No cell has been written yet,
                ' though in new-worksheet mode the output sheet already exists.
                If progress IsNot Nothing AndAlso progress.IsCancellationRequested Then
                    Return TranslateExecutionResult.Canceled(successCount, skipped, failedCount)
                End If

                Dim batch As List(Of TranslateSelectionItem) = uniqueBatches(batchIndex)

                If progress IsNot Nothing Then
                    ' Batch numbers are 1-based. Math.Max keeps the total at 1 when every text hit
                    ' the glossary and there are no batches.
                    progress.Report(successCount, totalCells, batchIndex + 1, Math.Max(1, uniqueBatches.Count), "正在等待 AI 返回")
                End If

                If batch.Count > 0 Then
                    TranslateBatchResilient(batch, options, cache, activeTerms, firstFailure)
                End If
                processedUniqueCount += batch.Count
            Next

            ' Copies results back by text. A cell whose text never reached the cache takes the
            ' error of the matching unique item, or the generic missing-result message.
            For Each item As TranslateSelectionItem In items
                If cache.ContainsKey(item.Text) Then
                    item.Translation = cache(item.Text)
                    item.ErrorMessage = ""
                ElseIf String.IsNullOrWhiteSpace(item.ErrorMessage) Then
                    item.ErrorMessage = FindRepresentativeError(uniqueItems, item.Text)
                End If
            Next

            If progress IsNot Nothing Then
                progress.Report(successCount, totalCells, Math.Max(1, uniqueBatches.Count), Math.Max(1, uniqueBatches.Count), "正在写回 Excel")
            End If

            ' Cancelling during this loop leaves the cells already written in place.
            For Each item As TranslateSelectionItem In items
                If progress IsNot Nothing AndAlso progress.IsCancellationRequested Then
                    Return TranslateExecutionResult.Canceled(successCount, skipped, failedCount)
                End If

                ' An item with no error but an empty translation, such as a cache entry holding an
                ' empty string, is counted as failed without setting a message.
                If String.IsNullOrEmpty(item.ErrorMessage) AndAlso Not String.IsNullOrEmpty(item.Translation) Then
                    If WriteTranslation(item, options) Then
                        successCount += 1
                    Else
                        item.ErrorMessage = "写回失败"
                        If String.IsNullOrWhiteSpace(firstFailure) Then firstFailure = item.ErrorMessage
                        failedCount += 1
                    End If
                Else
                    ' firstFailure keeps only the first non-blank message across the AI and write
                    ' phases.
                    If String.IsNullOrWhiteSpace(firstFailure) Then firstFailure = item.ErrorMessage
                    failedCount += 1
                End If

                If progress IsNot Nothing Then
                    progress.Report(successCount, totalCells, Math.Max(1, uniqueBatches.Count), Math.Max(1, uniqueBatches.Count), TruncateForStatus(item.Text))
                End If
            Next
        Finally
            ' Runs after normal completion, after either cancellation return, and when an
            ' exception escapes.
            Try
                app.ScreenUpdating = previousScreenUpdating
            Catch
            End Try
            Try
                app.EnableEvents = previousEvents
            Catch
            End Try
            Try
                app.Calculation = previousCalculation
            Catch
            End Try
        End Try

        ' This is reported as success even when some cells failed; failedCount and firstFailure
        ' carry those failures.
        Return TranslateExecutionResult.Success(successCount, skipped, failedCount, GetWriteModeText(options.WriteMode), firstFailure, termHitCount)
    End Function

    ''' <summary>
    ''' Translates one batch and fills the cache. When the AI call throws something
    ''' IsTransientAiFailure accepts and the batch has more than one item, the batch is halved and
    ''' each half is retried recursively. For example, 7 items split into 3 and 4, and the 3 into 1
    ''' and 2, until single items fail for good. Non-transient errors mark the whole batch with the
    ''' exception message.
    ''' </summary>
    Private Shared Sub TranslateBatchResilient(ByVal batch As List(Of TranslateSelectionItem), ByVal options As TranslateOptions, ByVal cache As Dictionary(Of String, String), ByVal allTerms As IList(Of TranslateTerm), ByRef firstFailure As String)
        If batch Is Nothing OrElse batch.Count = 0 Then Return
        Try
            ' Hints are rebuilt from the terms found in this batch's texts, so each half of a
            ' split gets its own hints.
            Dim termHints As String = TranslateTermService.BuildGlossaryPrompt(TranslateTermService.FindTermsInTexts(batch, allTerms, 60))
            Dim resultMap As Dictionary(Of String, String) = AiTranslateClient.TranslateBatch(batch, options, termHints)
            For Each item As TranslateSelectionItem In batch
                Dim resultText As String = Nothing
                ' Results are matched by the unique item Id. Split halves keep their original Ids,
                ' so the mapping still holds after recursion.
                If resultMap IsNot Nothing AndAlso resultMap.TryGetValue(item.Id, resultText) Then
                    item.Translation = If(resultText, "")
                    item.ErrorMessage = ""
                    ' The guard keeps the first result for a text if the cache already has it.
                    If cache IsNot Nothing AndAlso Not cache.ContainsKey(item.Text) Then
                        cache.Add(item.Text, item.Translation)
                    End If
                Else
                    ' A missing Id fails only that item; the rest of the batch keeps its results.
                    item.ErrorMessage = "返回结果缺失"
                    If String.IsNullOrWhiteSpace(firstFailure) Then firstFailure = item.ErrorMessage
                End If
            Next
        Catch ex As Exception
            If batch.Count > 1 AndAlso IsTransientAiFailure(ex) Then
                Dim leftCount As Integer = Math.Max(1, batch.Count \ 2)
                TranslateBatchResilient(batch.GetRange(0, leftCount), options, cache, allTerms, firstFailure)
                TranslateBatchResilient(batch.GetRange(leftCount, batch.Count - leftCount), options, cache, allTerms, firstFailure)
                Return
            End If

            For Each item As TranslateSelectionItem In batch
                item.ErrorMessage = ex.Message
            Next
            If String.IsNullOrWhiteSpace(firstFailure) Then
                firstFailure = ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Skips blank texts, texts already cached by the glossary, and repeats. For texts A, B, A, C
    ''' with B cached, the result is Id 1 for A and Id 2 for C. Ids come from result.Count, so they
    ''' are always contiguous.
    ''' </summary>
    Private Shared Function BuildUniqueTranslationItems(ByVal items As List(Of TranslateSelectionItem), ByVal cache As Dictionary(Of String, String)) As List(Of TranslateSelectionItem)
        Dim result As New List(Of TranslateSelectionItem)()
        Dim rowsByText As New Dictionary(Of String, TranslateSelectionItem)(StringComparer.Ordinal)
        If items Is Nothing Then Return result

        For Each item As TranslateSelectionItem In items
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Text) Then Continue For
            If cache IsNot Nothing AndAlso cache.ContainsKey(item.Text) Then Continue For
            If rowsByText.ContainsKey(item.Text) Then Continue For

            Dim uniqueItem As New TranslateSelectionItem() With {
                .Id = (result.Count + 1).ToString(CultureInfo.InvariantCulture),
                .Text = item.Text
            }
            rowsByText.Add(item.Text, uniqueItem)
            result.Add(uniqueItem)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Sizes batches from the average text length. For example, 10 texts totalling 100 characters
    ''' give an average of 10. With BatchSize 5 that yields up to 24 items and 900 characters per
    ''' batch. With BatchSize 20 it yields 20 items, because the short-text raise applies only when
    ''' BatchSize is 8 or less.
    ''' </summary>
    Private Shared Function BuildDynamicBatches(ByVal uniqueItems As List(Of TranslateSelectionItem), ByVal options As TranslateOptions) As List(Of List(Of TranslateSelectionItem))
        Dim result As New List(Of List(Of TranslateSelectionItem))()
        If uniqueItems Is Nothing OrElse uniqueItems.Count = 0 Then Return result

        Dim maxBatchSize As Integer = Math.Max(1, Math.Min(30, options.BatchSize))
        Dim totalChars As Integer = 0
        For Each uniqueItem As TranslateSelectionItem In uniqueItems
            totalChars += (If(uniqueItem.Text, "")).Length
        Next

        ' Math.Ceiling rounds up, so an average of 12.1 becomes 13 and falls into the next tier.
        Dim averageChars As Integer = CInt(Math.Ceiling(totalChars / CDbl(uniqueItems.Count)))
        Dim targetCount As Integer = maxBatchSize

        ' 短文本优先更大批次；长文本更容易超时，因此逐步收窄。
        If averageChars <= 12 AndAlso maxBatchSize <= 8 Then
            ' The configured size is raised here rather than capped. A small BatchSize with short
            ' texts still produces larger batches.
            targetCount = 24
        ElseIf averageChars <= 24 AndAlso maxBatchSize <= 8 Then
            targetCount = 16
        ElseIf averageChars > 300 Then
            targetCount = Math.Min(targetCount, 4)
        ElseIf averageChars > 120 Then
            targetCount = Math.Min(targetCount, 6)
        End If

        targetCount = Math.Max(1, Math.Min(30, targetCount))

        ' The character budget per batch grows with the average length, so long texts are limited
        ' by characters as well as by count.
        Dim targetChars As Integer
        If averageChars <= 12 Then
            targetChars = 900
        ElseIf averageChars <= 40 Then
            targetChars = 1200
        ElseIf averageChars <= 120 Then
            targetChars = 1600
        ElseIf averageChars <= 300 Then
            targetChars = 3200
        ElseIf averageChars <= 700 Then
            targetChars = 5200
        Else
            targetChars = 7000
        End If

        Dim currentBatch As New List(Of TranslateSelectionItem)()
        Dim currentChars As Integer = 0
        For Each uniqueItem As TranslateSelectionItem In uniqueItems
            Dim itemChars As Integer = (If(uniqueItem.Text, "")).Length
            ' An item is never split, and the first item of a batch is always taken. A single text
            ' longer than targetChars therefore forms its own batch. With a 900 budget, items of
            ' 400, 400 and 200 give [400, 400] then [200], since 1000 exceeds 900.
            If currentBatch.Count > 0 Then
                Dim exceedsCount As Boolean = currentBatch.Count >= targetCount
                Dim exceedsChars As Boolean = (currentChars + itemChars) > targetChars
                If exceedsCount OrElse exceedsChars Then
                    result.Add(currentBatch)
                    currentBatch = New List(Of TranslateSelectionItem)()
                    currentChars = 0
                End If
            End If

            currentBatch.Add(uniqueItem)
            currentChars += itemChars
        Next

        If currentBatch.Count > 0 Then
            result.Add(currentBatch)
        End If

        Return result
    End Function


    ''' <summary>
    ''' Finds the first unique item with the same text. If its error is blank, the generic
    ''' missing-result message is returned instead.
    ''' </summary>
    Private Shared Function FindRepresentativeError(ByVal uniqueItems As List(Of TranslateSelectionItem), ByVal text As String) As String
        If uniqueItems Is Nothing Then Return "返回结果缺失"
        For Each item As TranslateSelectionItem In uniqueItems
            If item IsNot Nothing AndAlso String.Equals(item.Text, text, StringComparison.Ordinal) Then
                If String.IsNullOrWhiteSpace(item.ErrorMessage) Then Exit For
                Return item.ErrorMessage
            End If
        Next
        Return "返回结果缺失"
    End Function

    ''' <summary>
    ''' Performs a case-insensitive substring search over ex.ToString(), which includes inner
    ''' exceptions and the stack trace. A status number appearing anywhere in that text therefore
    ''' counts as a match.
    ''' </summary>
    Private Shared Function IsTransientAiFailure(ByVal ex As Exception) As Boolean
        If ex Is Nothing Then Return False
        Dim text As String = ex.ToString()
        Return text.IndexOf("超时", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("timed out", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("temporarily", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("503", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("502", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse text.IndexOf("504", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Visits areas and then cells in Excel's enumeration order. Ids run on across areas and belong
    ''' to cell items, separate from the unique-item Ids. skipped counts every visited cell that is
    ''' not taken.
    ''' </summary>
    Private Shared Function CollectItems(ByVal sourceRange As Range, ByVal options As TranslateOptions, ByRef skipped As Integer, ByVal app As Application) As List(Of TranslateSelectionItem)
        Dim result As New List(Of TranslateSelectionItem)()
        skipped = 0
        If sourceRange Is Nothing Then Return result
        If options Is Nothing Then options = New TranslateOptions()

        Dim index As Integer = 1
        For Each area As Range In sourceRange.Areas
            For Each sourceCell As Range In area.Cells
                If Not IsCellTranslatable(sourceCell, options) Then
                    skipped += 1
                    Continue For
                End If

                Dim text As String = ReadCellText(sourceCell)
                ' This also catches a read that throws, since ReadCellText then returns an empty
                ' string.
                If String.IsNullOrWhiteSpace(text) Then
                    skipped += 1
                    Continue For
                End If

                Dim item As New TranslateSelectionItem() With {
                    .Id = index.ToString(CultureInfo.InvariantCulture),
                    .SourceCell = sourceCell,
                    .TargetCell = ResolveTargetCell(sourceCell, area, options, app),
                    .Text = text
                }
                result.Add(item)
                index += 1
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rejects formula cells only when SkipFormulaCells is set, as well as unreadable, empty and
    ''' error values. A failed HasFormula read does not reject the cell. Boolean values are not in
    ''' the numeric list, so they become "True" or "False" and stay translatable.
    ''' </summary>
    Private Shared Function IsCellTranslatable(ByVal cell As Range, ByVal options As TranslateOptions) As Boolean
        If cell Is Nothing Then Return False

        If options.SkipFormulaCells Then
            Try
                If CBool(cell.HasFormula) Then Return False
            Catch
            End Try
        End If

        Dim valueObj As Object = Nothing
        Try
            valueObj = cell.Value2
        Catch
            Return False
        End Try

        If valueObj Is Nothing Then Return False
        If TypeOf valueObj Is Microsoft.Office.Interop.Excel.Error Then Return False

        ' Numeric-looking strings are filtered only when this option is on; otherwise numbers are
        ' sent as text.
        If options.SkipNumbersDatesAndBlanks Then
            If TypeOf valueObj Is Double OrElse TypeOf valueObj Is Single OrElse TypeOf valueObj Is Decimal OrElse TypeOf valueObj Is Integer OrElse TypeOf valueObj Is Long OrElse TypeOf valueObj Is Short OrElse TypeOf valueObj Is DateTime Then
                Return False
            End If
        End If

        Dim text As String = Convert.ToString(valueObj)
        If String.IsNullOrWhiteSpace(text) Then Return False
        If options.SkipNumbersDatesAndBlanks AndAlso IsNumericOrDateLike(text) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' NumberStyles.Any accepts currency symbols, group separators and parentheses. Under a culture
    ''' using comma grouping, "(1,200)" is treated as a number and skipped.
    ''' </summary>
    Private Shared Function IsNumericOrDateLike(ByVal text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return True
        Dim value As String = text.Trim()

        Dim d As Double
        If Double.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return True

        Dim dt As DateTime
        If DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.None, dt) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns the raw Value2 string, not the displayed text, so no number format is applied.
    ''' </summary>
    Private Shared Function ReadCellText(ByVal cell As Range) As String
        Try
            Dim valueObj As Object = cell.Value2
            If valueObj Is Nothing Then Return ""
            Return Convert.ToString(valueObj)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The Else branch covers AdjacentRight and any other mode. It offsets by the area's column
    ''' count, so the layout is mirrored beside the area: in B2:D5, cell B2 maps to E2. If the
    ''' offset fails, the source cell itself becomes the target.
    ''' </summary>
    Private Shared Function ResolveTargetCell(ByVal cell As Range, ByVal area As Range, ByVal options As TranslateOptions, ByVal app As Application) As Range
        If options.WriteMode = TranslateWriteMode.Overwrite Then
            Return cell
        ElseIf options.WriteMode = TranslateWriteMode.NewWorksheet Then
            Return Nothing
        Else
            Try
                Return cell.Offset(0, area.Columns.Count)
            Catch
                Return cell
            End Try
        End If
    End Function

    ''' <summary>
    ''' Maps the top-left of the translatable cells, not of the selection, to A1 on the output
    ''' sheet. With minimum row 3 and column 2, source D7 (row 7, column 4) lands at row 5, column
    ''' 3, which is C5. The sourceRange parameter is used only in the null check.
    ''' </summary>
    Private Shared Sub AssignNewWorksheetTargets(ByVal sourceRange As Range, ByVal outputSheet As Worksheet, ByVal items As List(Of TranslateSelectionItem))
        If sourceRange Is Nothing OrElse outputSheet Is Nothing OrElse items Is Nothing Then Return

        Dim minRow As Integer = Integer.MaxValue
        Dim minCol As Integer = Integer.MaxValue
        For Each item As TranslateSelectionItem In items
            If item.SourceCell IsNot Nothing Then
                minRow = Math.Min(minRow, item.SourceCell.Row)
                minCol = Math.Min(minCol, item.SourceCell.Column)
            End If
        Next

        If minRow = Integer.MaxValue OrElse minCol = Integer.MaxValue Then Return

        For Each item As TranslateSelectionItem In items
            Try
                item.TargetCell = CType(outputSheet.Cells(item.SourceCell.Row - minRow + 1, item.SourceCell.Column - minCol + 1), Range)
            Catch
                item.TargetCell = Nothing
            End Try
        Next
    End Sub

    Private Shared Function CreateOutputWorksheet(ByVal sourceRange As Range) As Worksheet
        Dim sourceSheet As Worksheet = sourceRange.Worksheet
        Dim workbook As Workbook = CType(sourceSheet.Parent, Workbook)
        ' The new sheet is placed directly after the source sheet.
        Dim output As Worksheet = CType(workbook.Worksheets.Add(After:=sourceSheet), Worksheet)
        output.Name = BuildUniqueSheetName(workbook, sourceSheet.Name & "_翻译")
        Return output
    End Function

    ''' <summary>
    ''' Replaces characters Excel forbids in sheet names. It cuts the base to 25 characters and
    ''' appends _1, _2 and so on until the name is free, cutting the body again so the whole name
    ''' stays within Excel's 31-character limit.
    ''' </summary>
    Private Shared Function BuildUniqueSheetName(ByVal workbook As Workbook, ByVal baseName As String) As String
        Dim cleanName As String = If(baseName, "翻译")
        For Each ch As Char In {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
            cleanName = cleanName.Replace(ch, "_"c)
        Next

        If cleanName.Length > 25 Then cleanName = cleanName.Substring(0, 25)
        Dim candidate As String = cleanName
        Dim index As Integer = 1
        While SheetExists(workbook, candidate)
            Dim suffix As String = "_" & index.ToString()
            Dim body As String = cleanName
            If body.Length + suffix.Length > 31 Then body = body.Substring(0, 31 - suffix.Length)
            candidate = body & suffix
            index += 1
        End While
        Return candidate
    End Function

    Private Shared Function SheetExists(ByVal workbook As Workbook, ByVal sheetName As String) As Boolean
        Try
            For Each sheetObj As Worksheet In workbook.Worksheets
                ' The comparison ignores case, as Excel does for sheet names. If enumeration
                ' throws, the name is treated as free.
                If String.Equals(sheetObj.Name, sheetName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    Private Shared Function WriteTranslation(ByVal item As TranslateSelectionItem, ByVal options As TranslateOptions) As Boolean
        If item Is Nothing OrElse item.TargetCell Is Nothing Then Return False

        Try
            ' Setting the text format before the value makes Excel store the translation as typed,
            ' rather than converting strings like 0123 into numbers.
            item.TargetCell.NumberFormat = "@"
            item.TargetCell.Value2 = item.Translation
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Function TryGetSelectionRange(ByVal app As Application) As Range
        If app Is Nothing Then Return Nothing
        Try
            ' TryCast returns Nothing for non-Range selections such as shapes, and the Catch
            ' covers a failed COM read.
            Return TryCast(app.Selection, Range)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clips the selection to A1 through the last used row and column. Selecting column A with data
    ''' down to row 500 gives A1:A500. If the intersection is empty, or the sheet holds no data, the
    ''' original selection is returned unchanged.
    ''' </summary>
    Private Shared Function ResolveEffectiveRange(ByVal app As Application, ByVal sourceRange As Range) As Range
        If app Is Nothing OrElse sourceRange Is Nothing Then Return sourceRange

        Dim ws As Worksheet = Nothing
        Try
            ws = sourceRange.Worksheet
        Catch
            ws = Nothing
        End Try
        If ws Is Nothing Then Return sourceRange

        Dim lastRow As Long = 0
        Dim lastCol As Long = 0
        If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then Return sourceRange

        Try
            Dim used As Range = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastCol))
            Dim trimmed As Range = app.Intersect(sourceRange, used)
            If trimmed IsNot Nothing Then Return trimmed
        Catch
        End Try

        Return sourceRange
    End Function

    Private Shared Function TryGetWorksheetBounds(ByVal ws As Worksheet, ByRef lastRow As Long, ByRef lastCol As Long) As Boolean
        lastRow = 0
        lastCol = 0
        If ws Is Nothing Then Return False

        Try
            Dim cellsRange As Range = ws.Cells
            Dim firstCell As Range = CType(ws.Cells(1, 1), Range)
            ' A backward Find for "*" starting at A1 wraps to the last cell, so searching by rows
            ' yields the last used row and searching by columns the last used column. xlFormulas
            ' counts formula cells even when they show blanks, while cells with only formatting
            ' are ignored.
            Dim lastRowCell As Range = cellsRange.Find("*", firstCell, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious)
            If lastRowCell IsNot Nothing Then lastRow = CLng(lastRowCell.Row)
            Dim lastColCell As Range = cellsRange.Find("*", firstCell, XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)
            If lastColCell IsNot Nothing Then lastCol = CLng(lastColCell.Column)
        Catch
            lastRow = 0
            lastCol = 0
        End Try

        ' Both bounds must be found; otherwise the caller keeps the untrimmed selection.
        Return lastRow > 0 AndAlso lastCol > 0
    End Function

    Private Shared Function GetRangeDisplayAddress(ByVal targetRange As Range) As String
        If targetRange Is Nothing Then Return ""
        Try
            Dim ws As Worksheet = targetRange.Worksheet
            ' Passing False, False drops the $ signs, giving a form like Sheet1!A1:C10.
            Return If(ws Is Nothing, "", ws.Name & "!") & targetRange.Address(False, False)
        Catch
            Try
                Return targetRange.Address(False, False)
            Catch
                Return ""
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Only two languages are supported. Any source other than 英文 becomes 中文, and any target other
    ''' than 中文 becomes 英文. When both end up equal, for example 英文 and 英文, the target is flipped to
    ''' 中文. BatchSize is clamped to 1..30 and TimeoutSeconds to 10..300.
    ''' </summary>
    Private Shared Sub NormalizeOptions(ByVal options As TranslateOptions)
        options.SourceLanguage = If(String.Equals(options.SourceLanguage, "英文", StringComparison.OrdinalIgnoreCase), "英文", "中文")
        options.TargetLanguage = If(String.Equals(options.TargetLanguage, "中文", StringComparison.OrdinalIgnoreCase), "中文", "英文")
        If String.Equals(options.SourceLanguage, options.TargetLanguage, StringComparison.OrdinalIgnoreCase) Then
            options.TargetLanguage = If(options.SourceLanguage = "中文", "英文", "中文")
        End If
        options.BatchSize = Math.Max(1, Math.Min(30, options.BatchSize))
        options.TimeoutSeconds = Math.Max(10, Math.Min(300, options.TimeoutSeconds))
    End Sub

    Private Shared Function GetWriteModeText(ByVal writeMode As TranslateWriteMode) As String
        Select Case writeMode
            Case TranslateWriteMode.AdjacentRight
                Return "写入右侧相邻列"
            Case TranslateWriteMode.NewWorksheet
                Return "写入新工作表"
            ' Overwrite and any unrecognised mode share this label.
            Case Else
                Return "覆盖原单元格"
        End Select
    End Function

    ''' <summary>
    ''' Folds line breaks into spaces and keeps at most 36 characters, adding "..." when the text
    ''' was longer.
    ''' </summary>
    Private Shared Function TruncateForStatus(ByVal text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Dim oneLine As String = text.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If oneLine.Length <= 36 Then Return oneLine
        Return oneLine.Substring(0, 36) & "..."
    End Function
End Class
End Namespace
