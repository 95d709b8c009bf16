' Runs AI cost estimation over the bill rows of an Excel worksheet. It picks the sheet to read,
' matches each row against quota data, writes any match back into the configured columns and
' reports progress row by row. Execute first gets the worksheet and rows from
' ResolveWorksheetAndRows. Before any write, it registers every writeback cell and the name cell
' with the add-in undo support, so the run can be undone as one feature step. Each row then passes
' a pause/cancel check, an optional skip test, QuotaMatchPipeline.Match and
' CostTemplateWriter.Write, with PipelineTracer logging each stage when enabled.
Imports Microsoft.Office.Interop.Excel
Imports Cost.知识库.AI成本测算.Diagnostics
Imports System.Reflection
Imports System.Threading

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' Has only shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class AiCostEstimateExecutor
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns one RowMatchResult per bill row, in reader order, and this includes skipped
        ''' rows. progressCallback gets the 1-based position, the total and that row's result; for
        ''' example, (3, 10, item) arrives after the third of ten rows. Cancellation throws
        ''' OperationCanceledException out of this method, and cells written before that point stay
        ''' written.
        ''' </summary>
        Public Shared Function Execute(app As Application,
                                       settings As AiMatchSettings,
                                       progressCallback As Action(Of Integer, Integer, RowMatchResult),
                                       Optional pauseGate As ManualResetEventSlim = Nothing,
                                       Optional cancellationToken As CancellationToken = Nothing,
                                       Optional skipAlreadyEstimated As Boolean = True,
                                       Optional uiInvoke As Action(Of Action) = Nothing) As List(Of RowMatchResult)
            If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
            If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

            ' Can activate a different sheet, or throw InvalidOperationException when no usable
            ' sheet is found, before anything is captured or written.
            Dim readSelection = ResolveWorksheetAndRows(app, settings)
            Dim ws As Worksheet = readSelection.Worksheet
            Dim readResult = readSelection.ReadResult
            ' The reader can return adjusted settings. If it does, they drive matching, writeback
            ' and the skip test; if not, the caller's settings are used.
            Dim matchSettings As AiMatchSettings = If(readResult Is Nothing,
                                                      settings,
                                                      If(readResult.EffectiveSettings, settings))
            ' Null rows become an empty list, so the loop runs zero times and an empty result
            ' comes back.
            Dim billRows As List(Of BillRow) = If(readResult Is Nothing OrElse readResult.Rows Is Nothing,
                                                  New List(Of BillRow)(),
                                                  readResult.Rows)
            Dim writeSessionCapture As AddInUndoSupport.UndoCaptureContext = Nothing
            Try
                ' Targets are collected and snapshotted before the loop, so values and formats are
                ' recorded before any cell changes.
                Dim undoTargets As List(Of Range) = CollectWritebackUndoTargets(ws, billRows, matchSettings)
                If undoTargets.Count > 0 Then
                    writeSessionCapture = AddInUndoSupport.BeginRangeFeatureExecution(
                        "AI 成本测算",
                        undoTargets,
                        AddInUndoSupport.LightweightUndoCaptureMode.ValuesAndFormats)
                End If
            Catch
                ' If collecting targets or starting the capture throws, the run continues without
                ' an undo session.
                writeSessionCapture = Nothing
            End Try
            Dim results As New List(Of RowMatchResult)()
            Dim anyWritten As Boolean = False
            ' Computed once. An empty list turns the skip test off for every row.
            Dim writebackColumnIndexes As List(Of Integer) = CollectWritebackColumnIndexes(matchSettings)
            Try
                For i As Integer = 0 To billRows.Count - 1
                    ' Wait blocks while the gate is reset (paused) and returns once it is set.
                    ' Passing the token lets a cancel end a pause.
                    If pauseGate IsNot Nothing Then
                        Try
                            pauseGate.Wait(cancellationToken)
                        Catch ex As OperationCanceledException
                            Throw
                        End Try
                    End If
                    ' Covers callers that pass no pause gate, so cancellation is still checked
                    ' once per row.
                    If cancellationToken.IsCancellationRequested Then
                        cancellationToken.ThrowIfCancellationRequested()
                    End If

                    Dim bill As BillRow = billRows(i)

                    ' 跳过检查：任一回填目标列已有内容即视为已测算过
                    If skipAlreadyEstimated AndAlso writebackColumnIndexes.Count > 0 AndAlso
                       RowAlreadyEstimated(ws, bill.RowIndex, writebackColumnIndexes) Then
                        ' A skipped row has no MatchResult and is neither traced nor written. The
                        ' callback still fires, so progress reaches the total.
                        Dim skippedItem As New RowMatchResult() With {
                        .RowIndex = bill.RowIndex,
                        .BillRow = bill,
                        .MatchResult = Nothing,
                        .IsSkipped = True,
                        .SkippedReason = "跳过：该行的回填目标列已有值（之前已测算过）"
                    }
                        results.Add(skippedItem)
                        progressCallback?.Invoke(i + 1, billRows.Count, skippedItem)
                        Continue For
                    End If

                    PipelineTracer.CurrentRowIndex = bill.RowIndex
                    If PipelineTracer.IsEnabled Then
                        PipelineTracer.Log(bill.RowIndex, "Row", "开始匹配 / " & bill.Name, BuildBillDump(bill))
                    End If

                    Dim mr As QuotaMatchResult
                    ' A matching exception becomes a failure result, so one bad row does not stop
                    ' the others. This Log call is not gated on IsEnabled.
                    Try
                        mr = QuotaMatchPipeline.Match(bill, matchSettings)
                    Catch ex As Exception
                        mr = QuotaMatchResult.Failure("匹配异常：" & ex.Message)
                        PipelineTracer.Log(bill.RowIndex, "Error", ex.GetType().Name & ": " & ex.Message, If(ex.StackTrace, ""))
                    End Try

                    Dim item As New RowMatchResult() With {
                    .RowIndex = bill.RowIndex,
                    .BillRow = bill,
                    .MatchResult = mr
                }
                    results.Add(item)

                    If PipelineTracer.IsEnabled Then
                        PipelineTracer.Log(bill.RowIndex, "Decision", BuildDecisionSummary(mr), BuildDecisionDetail(mr))
                    End If

                    ' 写回
                    If mr IsNot Nothing AndAlso mr.BestCandidate IsNot Nothing Then
                        ' Only rows with a best candidate are written. Write returns the number of
                        ' cells it filled and adds its reasons for leaving cells alone to
                        ' item.SkipReasons.
                        Try
                            Dim wrote = CostTemplateWriter.Write(ws, bill.RowIndex, mr, matchSettings, item.SkipReasons)
                            item.WrittenCount = wrote
                            ' anyWritten decides whether the undo session is completed in Finally.
                            If wrote > 0 Then anyWritten = True
                            If PipelineTracer.IsEnabled Then
                                PipelineTracer.Log(bill.RowIndex, "Writeback", "回填 " & wrote.ToString() & " 个单元格",
                                    If(item.SkipReasons Is Nothing OrElse item.SkipReasons.Count = 0,
                                       "(无跳过原因)",
                                       String.Join(Environment.NewLine, item.SkipReasons)))
                            End If
                        Catch ex As Exception
                            ' A write exception is recorded on the row instead of being rethrown,
                            ' so later rows still run.
                            item.SkipReasons.Add("整行回填异常：" & ex.Message)
                            PipelineTracer.Log(bill.RowIndex, "Error", "回填异常：" & ex.Message, If(ex.StackTrace, ""))
                        End Try
                    End If

                    ' Called after writeback, so the reported item already carries WrittenCount
                    ' and any skip reasons.
                    progressCallback?.Invoke(i + 1, billRows.Count, item)
                Next
            Finally
                If writeSessionCapture IsNot Nothing Then
                    ' An error while closing the undo session is swallowed. It therefore cannot
                    ' replace the returned results or a cancellation exception already in flight.
                    Try
                        ' The undo session is completed only when at least one cell was written.
                        ' Cancellation and match failures still reach this Finally, so anything
                        ' already written stays undoable.
                        ' The undo support keeps its request window on the thread that records
                        ' the first step, so a caller on a pool thread records it through uiInvoke.
                        If anyWritten AndAlso uiInvoke IsNot Nothing Then
                            uiInvoke(Sub() AddInUndoSupport.CompleteFeatureExecution(writeSessionCapture))
                        ElseIf anyWritten Then
                            AddInUndoSupport.CompleteFeatureExecution(writeSessionCapture)
                        End If
                    Catch
                    End Try
                End If
            End Try
            Return results
        End Function

        ''' <summary>
        ''' Uses the active sheet when it yields at least one row. Otherwise it scans the other
        ''' worksheets in app.Worksheets and keeps each one that has rows and passes
        ''' IsFallbackCostTemplateCandidate. With exactly one candidate, that sheet is activated and
        ''' used. Two or more candidates throw a message listing them, and none rethrows the active
        ''' sheet's diagnostic.
        ''' </summary>
        Private Shared Function ResolveWorksheetAndRows(app As Application, settings As AiMatchSettings) As WorksheetReadSelection
            Dim activeWs = TryCast(app.ActiveSheet, Worksheet)
            If activeWs Is Nothing Then Throw New InvalidOperationException("没有活动工作表。")

            Dim activeReadResult = CostTemplateReader.ReadBillRowsWithDiagnostics(activeWs, settings)
            If activeReadResult IsNot Nothing AndAlso activeReadResult.Rows IsNot Nothing AndAlso activeReadResult.Rows.Count > 0 Then
                Return New WorksheetReadSelection() With {
                    .Worksheet = activeWs,
                    .ReadResult = activeReadResult
                }
            End If

            Dim candidates As New List(Of WorksheetReadSelection)()
            ' If enumerating or reading throws, the scan stops quietly and keeps the candidates
            ' found so far.
            Try
                For Each wsObj As Object In app.Worksheets
                    Dim ws = TryCast(wsObj, Worksheet)
                    If ws Is Nothing OrElse IsSameWorksheet(ws, activeWs) Then Continue For

                    Dim readResult = CostTemplateReader.ReadBillRowsWithDiagnostics(ws, settings)
                    If readResult Is Nothing OrElse readResult.Rows Is Nothing OrElse readResult.Rows.Count = 0 Then Continue For
                    If Not IsFallbackCostTemplateCandidate(ws, settings) Then Continue For
                    candidates.Add(New WorksheetReadSelection() With {
                        .Worksheet = ws,
                        .ReadResult = readResult
                    })
                Next
            Catch
            End Try

            If candidates.Count = 1 Then
                ' If activation fails, the error is ignored and the selection still refers to the
                ' candidate sheet.
                Try
                    candidates(0).Worksheet.Activate()
                Catch
                End Try
                Return candidates(0)
            End If

            If candidates.Count > 1 Then
                Throw New InvalidOperationException(BuildMultipleCandidateDiagnostic(activeWs, activeReadResult, candidates))
            End If

            ' The message is empty when the active read returned nothing.
            Throw New InvalidOperationException(If(activeReadResult Is Nothing, "", activeReadResult.DiagnosticMessage))
        End Function

        ''' <summary>
        ''' Explains why the active sheet was not used, adds its diagnostic when there is one, then
        ''' lists each candidate as "- name：N 行" so the user can switch sheets.
        ''' </summary>
        Private Shared Function BuildMultipleCandidateDiagnostic(
                activeWs As Worksheet,
                activeRead As CostTemplateReader.CostTemplateReadResult,
                candidates As List(Of WorksheetReadSelection)) As String
            Dim sb As New System.Text.StringBuilder()
            sb.Append("当前激活工作表【").Append(GetWorksheetName(activeWs)).Append("】未读取到可测算的成本清单数据。")
            If Not activeRead Is Nothing AndAlso
               Not String.IsNullOrWhiteSpace(activeRead.DiagnosticMessage) Then
                sb.AppendLine().Append(activeRead.DiagnosticMessage)
            End If
            sb.AppendLine().Append("在当前工作簿中检测到多个可能的成本模板数据表，请先切换到要测算的工作表后再运行：")
            For Each candidate In candidates
                If candidate Is Nothing OrElse candidate.Worksheet Is Nothing OrElse candidate.ReadResult Is Nothing Then Continue For
                Dim rowCount = If(candidate.ReadResult.Rows Is Nothing, 0, candidate.ReadResult.Rows.Count)
                sb.AppendLine().Append("- ").Append(GetWorksheetName(candidate.Worksheet)).Append("：").Append(rowCount).Append(" 行")
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Compares by reference first, then by index within the same parent workbook. A False from
        ''' that check is final. The case-insensitive name comparison runs only when reading those
        ''' COM properties throws.
        ''' </summary>
        Private Shared Function IsSameWorksheet(left As Worksheet, right As Worksheet) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            If ReferenceEquals(left, right) Then Return True
            Try
                Return CType(left, _Worksheet).Index = CType(right, _Worksheet).Index AndAlso
                       ReferenceEquals(CType(left, _Worksheet).Parent, CType(right, _Worksheet).Parent)
            Catch
            End Try
            Try
                Return String.Equals(CType(left, _Worksheet).Name, CType(right, _Worksheet).Name, StringComparison.OrdinalIgnoreCase)
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the trimmed name, or an empty string when the name is null or the COM call
        ''' fails.
        ''' </summary>
        Private Shared Function GetWorksheetName(ws As Worksheet) As String
            Try
                Return If(CType(ws, _Worksheet).Name, "").Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Needs a detected name column and at least three non-empty letters among the six layout
        ''' columns. Name, unit and quantity give 3 and pass; name and spec alone give 2 and fail.
        ''' The name column counts toward the three.
        ''' </summary>
        Private Shared Function IsFallbackCostTemplateCandidate(ws As Worksheet, settings As AiMatchSettings) As Boolean
            Dim layout = CostTemplateReader.TryDetectLayout(ws, settings)
            If layout Is Nothing OrElse Not layout.HasNameColumn Then Return False

            Dim hitCount = 0
            If layout.NameColumnLetter.Length > 0 Then hitCount += 1
            If layout.FeatureColumnLetter.Length > 0 Then hitCount += 1
            If layout.UnitColumnLetter.Length > 0 Then hitCount += 1
            If layout.QuantityColumnLetter.Length > 0 Then hitCount += 1
            If layout.BrandColumnLetter.Length > 0 Then hitCount += 1
            If layout.SpecColumnLetter.Length > 0 Then hitCount += 1
            Return hitCount >= 3
        End Function

        ''' <summary>
        ''' Converts each complete writeback mapping to a column index. Non-positive indexes are
        ''' dropped, and mappings that share a target letter produce one entry.
        ''' </summary>
        Private Shared Function CollectWritebackColumnIndexes(settings As AiMatchSettings) As List(Of Integer)
            Dim result As New List(Of Integer)()
            If settings Is Nothing Then Return result
            For Each m In settings.ResolveWritebackMappings()
                If m Is Nothing OrElse Not m.IsComplete() Then Continue For
                Dim idx = CostTemplateReader.ColumnLetterToIndex(m.TargetColumnLetter)
                If idx > 0 AndAlso Not result.Contains(idx) Then
                    result.Add(idx)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' 检查工作表指定行的回填目标列是否已有值。任一目标列非空即视为该行已测算过。
        ''' </summary>
        Private Shared Function RowAlreadyEstimated(ws As Worksheet, rowIndex As Integer, cols As List(Of Integer)) As Boolean
            ' Null values and whitespace-only text count as empty. A cell that throws when read is
            ' skipped, so it cannot mark the row as estimated.
            If ws Is Nothing OrElse cols Is Nothing Then Return False
            For Each colIdx In cols
                Try
                    Dim c = TryCast(CType(ws, _Worksheet).Cells(rowIndex, colIdx), Range)
                    If c Is Nothing Then Continue For

                    ' Type.Missing fills the optional value-type argument of Range.Value.
                    Dim v = c.Value(Type.Missing)
                    If v Is Nothing Then Continue For
                    If Not String.IsNullOrWhiteSpace(v.ToString()) Then
                        Return True
                    End If
                Catch
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' Builds one single-cell Range for each bill row and each column. For example, 10 rows
        ''' with 2 writeback columns plus the name column give 30 ranges. Cells that fail to resolve
        ''' are left out.
        ''' </summary>
        Private Shared Function CollectWritebackUndoTargets(ws As Worksheet,
                                                            billRows As List(Of BillRow),
                                                            settings As AiMatchSettings) As List(Of Range)
            Dim targets As New List(Of Range)()
            If ws Is Nothing OrElse billRows Is Nothing OrElse billRows.Count = 0 Then Return targets

            Dim writeColumns As List(Of Integer) = CollectWritebackColumnIndexes(settings)

            ' Adds the settings' name column to the captured set unless it is already a writeback
            ' column.
            Dim nameColumnIndex = CostTemplateReader.ColumnLetterToIndex(settings.NameColumnLetter)
            If nameColumnIndex > 0 AndAlso Not writeColumns.Contains(nameColumnIndex) Then
                writeColumns.Add(nameColumnIndex)
            End If
            ' With no columns to capture, the list stays empty and Execute starts no undo session.
            If writeColumns.Count = 0 Then Return targets

            For Each bill In billRows
                For Each colIdx In writeColumns
                    Try
                        Dim target = TryCast(CType(ws, _Worksheet).Cells(bill.RowIndex, colIdx), Range)
                        If target IsNot Nothing Then targets.Add(target)
                    Catch
                    End Try
                Next
            Next

            Return targets
        End Function

        ''' <summary>
        ''' Trace text for one row, one field per line. A null row gives "(null)", and the trailing
        ''' newline is trimmed.
        ''' </summary>
        Private Shared Function BuildBillDump(row As BillRow) As String
            If row Is Nothing Then Return "(null)"
            Dim sb As New System.Text.StringBuilder()
            sb.Append("RowIndex=").AppendLine(row.RowIndex.ToString())
            sb.Append("Name=").AppendLine(If(row.Name, ""))
            sb.Append("Feature=").AppendLine(If(row.Feature, ""))
            sb.Append("Spec=").AppendLine(If(row.Spec, ""))
            sb.Append("Unit=").AppendLine(If(row.Unit, ""))
            sb.Append("Brand=").AppendLine(If(row.Brand, ""))
            sb.Append("Description=").AppendLine(If(row.Description, ""))
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' One-line trace summary. Confidence is rounded to two decimals: 0.8567 with a cached hit
        ''' gives "命中 conf=0.86 (cache) / Name [Spec]". A failure gives the error text.
        ''' </summary>
        Private Shared Function BuildDecisionSummary(mr As QuotaMatchResult) As String
            If mr Is Nothing Then Return "(无结果)"
            If mr.IsSuccess AndAlso mr.BestCandidate IsNot Nothing Then
                Dim name = mr.BestCandidate.Name
                If Not String.IsNullOrWhiteSpace(mr.BestCandidate.Spec) Then name &= " [" & mr.BestCandidate.Spec & "]"
                Return "命中 conf=" & mr.Confidence.ToString("0.00") & If(mr.IsFromCache, " (cache)", "") & " / " & name
            End If
            Return "未命中：" & mr.ErrorMessage
        End Function

        ''' <summary>
        ''' Multi-line trace detail. Confidence has three decimals here, and the candidate, reason
        ''' and error sections appear only when present.
        ''' </summary>
        Private Shared Function BuildDecisionDetail(mr As QuotaMatchResult) As String
            If mr Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder()
            sb.Append("IsSuccess=").AppendLine(mr.IsSuccess.ToString())
            sb.Append("IsFromCache=").AppendLine(mr.IsFromCache.ToString())
            sb.Append("NeedsManualReview=").AppendLine(mr.NeedsManualReview.ToString())
            sb.Append("Confidence=").AppendLine(mr.Confidence.ToString("0.000"))
            If mr.BestCandidate IsNot Nothing Then
                sb.AppendLine("BestCandidate:")
                sb.Append("  Name=").AppendLine(If(mr.BestCandidate.Name, ""))
                sb.Append("  Spec=").AppendLine(If(mr.BestCandidate.Spec, ""))
                sb.Append("  Unit=").AppendLine(If(mr.BestCandidate.Unit, ""))
                sb.Append("  MaterialPrice=").AppendLine(If(mr.BestCandidate.MaterialPrice, ""))
            End If
            If Not String.IsNullOrEmpty(mr.Reason) Then
                sb.AppendLine("Reason:")
                sb.AppendLine(mr.Reason)
            End If
            If Not String.IsNullOrEmpty(mr.ErrorMessage) Then
                sb.AppendLine("Error:")
                sb.AppendLine(mr.ErrorMessage)
            End If
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' Pairs a worksheet with the rows read from it, so the chosen sheet and its data travel
        ''' together.
        ''' </summary>
        Private NotInheritable Class WorksheetReadSelection
            Public Property Worksheet As Worksheet
            Public Property ReadResult As CostTemplateReader.CostTemplateReadResult
        End Class
    End Class
End Namespace
