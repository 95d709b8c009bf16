' Writes one QuotaMatchResult back into a single worksheet row, cell by cell, following the
' mappings resolved from AiMatchSettings. Each complete mapping with a valid column letter
' receives either a field of the best candidate or a remark built from the whole result. The
' method returns how many cells were written. A mapping that is skipped or rejected by Excel adds
' a reason to the optional list instead of throwing, and a result needing manual review gets its
' name cell highlighted after the writes.
Imports Microsoft.Office.Interop.Excel

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 把一个 QuotaMatchResult 按 settings.ResolveWritebackMappings() 写回到工作表。
    '''
    ''' 列位置由 WritebackFieldMapping 显式指定。用户可以任意组织回填字段，列也不必
    ''' 连续、不必从某列起——只要映射里写了就会写。
    '''
    ''' 映射约定：
    '''   - 普通映射按 SourceKey 从最佳候选定额读取字段值写入；
    '''   - 备注映射（IsRemark）→ 把匹配结果的审计信息拼成一句建议性的备注写入。
    '''
    ''' skipReasons（可选）：函数内部遇到任何"省略写入"情况（映射空 / 全部目标列未填 /
    ''' SourceKey 在候选里读不到值 / Excel 拒绝写入等）都会在这里追加一条人类可读
    ''' 的原因字符串，供调用方上报用户。
    ''' </summary>
    Friend NotInheritable Class CostTemplateWriter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' 把 result 写入 ws 的第 rowIndex 行。返回成功写入的单元格数量。skipReasons 不为 Nothing 时，
        ''' 所有预期内的写入跳过都会作为可读文案追加进去（如果返回值为 0，必读它！）。
        ''' </summary>
        Public Shared Function Write(ByVal ws As Worksheet,
                                     ByVal rowIndex As Integer,
                                     ByVal result As QuotaMatchResult,
                                     ByVal settings As AiMatchSettings,
                                     Optional ByVal skipReasons As List(Of String) = Nothing) As Integer
            ' Missing inputs return 0 without recording any reason, unlike the later early exits.
            If ws Is Nothing OrElse result Is Nothing OrElse settings Is Nothing Then Return 0

            Dim bestCandidate As QuotaCandidate = result.BestCandidate
            ' Without a best candidate, nothing is written and the review highlight is not applied;
            ' only a reason is recorded.
            If bestCandidate Is Nothing Then
                AppendReason(skipReasons, "无最佳候选定额 — 未回填")
                Return 0
            End If

            Dim mappings = settings.ResolveWritebackMappings()
            If mappings Is Nothing OrElse mappings.Count = 0 Then
                AppendReason(skipReasons, "『回填字段映射』为空 — 请在『设置…→6. 回填字段映射』添加至少一行（SourceKey + 目标列）")
                Return 0
            End If

            Dim written As Integer = 0
            Dim anyActiveMapping As Boolean = False

            For Each mapping As WritebackFieldMapping In mappings
                If mapping Is Nothing Then Continue For
                Dim desc As String = DescribeMapping(mapping)

                If Not mapping.IsComplete() Then
                    ' 未选目标列多为可预期场景，
                    ' 只有"填了 SourceKey 但目标列为空"才值得告警。
                    If Not String.IsNullOrWhiteSpace(mapping.SourceKey) AndAlso
                       String.IsNullOrWhiteSpace(mapping.TargetColumnLetter) Then
                        AppendReason(skipReasons, desc & ": 跳过 — 目标列字母为空")
                    End If
                    Continue For
                End If

                ' Set before the column letter is validated, so a mapping with an invalid letter
                ' still counts as active and suppresses the all-columns-empty message below.
                anyActiveMapping = True
                Dim colIndex As Integer = CostTemplateReader.ColumnLetterToIndex(mapping.TargetColumnLetter)
                If colIndex <= 0 Then
                    AppendReason(skipReasons, desc & ": 跳过 — 目标列字母 『" & mapping.TargetColumnLetter & "』 不合法")
                    Continue For
                End If

                Dim value As String
                ' Remark mappings ignore SourceKey. With a best candidate present, BuildRemark
                ' always returns non-empty text, so only candidate fields can reach the
                ' empty-value skip.
                If mapping.IsRemark() Then
                    value = BuildRemark(result)
                Else
                    value = bestCandidate.GetField(mapping.SourceKey)
                End If

                If String.IsNullOrEmpty(value) Then
                    AppendReason(skipReasons, desc & ": 跳过 — 候选定额字段『" & mapping.SourceKey & "』的值为空")
                    Continue For
                End If

                ' A rejected write is recorded and the loop continues, so one protected or merged
                ' cell does not stop the later mappings.
                Try
                    CType(ws, _Worksheet).Cells(rowIndex, colIndex).Value = value
                    written += 1
                Catch ex As Exception
                    AppendReason(skipReasons, desc & ": Excel 写入拒绝 — " & ex.Message & "（常见原因：合并单元格非左上角 / 工作表受保护 / 单元格已锁定）")
                End Try
            Next

            If Not anyActiveMapping Then
                AppendReason(skipReasons, "所有映射都未填『目标列』 — 请在『设置…→6. 回填字段映射』为需要回填的行选一个模板列")
            End If

            ' The highlight depends only on NeedsManualReview and a valid name column, so it is
            ' applied even when no cell was written. A failure here is swallowed without adding a
            ' reason.
            If result.NeedsManualReview Then
                Dim nameColIdx As Integer = CostTemplateReader.ColumnLetterToIndex(settings.NameColumnLetter)
                If nameColIdx >= 1 Then
                    Try
                        CType(CType(ws, _Worksheet).Cells(rowIndex, nameColIdx), Range).Interior.Color = RGB(255, 235, 156)
                    Catch
                    End Try
                End If
            End If

            Return written
        End Function

        Private Shared Sub AppendReason(ByVal list As List(Of String), ByVal msg As String)
            If list Is Nothing OrElse String.IsNullOrWhiteSpace(msg) Then Return
            list.Add(msg)
        End Sub

        ''' <summary>
        ''' Labels a mapping in reason messages as the target column followed by the key in
        ''' parentheses. A blank column or key shows "?", and remark mappings show a fixed label
        ''' instead of their key.
        ''' </summary>
        Private Shared Function DescribeMapping(ByVal mapping As WritebackFieldMapping) As String
            Dim target As String = If(String.IsNullOrWhiteSpace(mapping.TargetColumnLetter), "?", mapping.TargetColumnLetter)
            Dim key As String = If(mapping.IsRemark(), "AI审计备注",
                                   (If(String.IsNullOrWhiteSpace(mapping.SourceKey), "?", mapping.SourceKey)))
            Return target & "(" & key & ")"
        End Function

        ''' <summary>
        ''' Joins a status prefix, the confidence to two decimals, the candidate name, and the
        ''' optional source file and reason, separated by " | ". Example: a result needing review
        ''' with confidence 0.856 starts with the review prefix and shows 0.86. A blank SourceFile
        ''' or Reason drops that segment.
        ''' </summary>
        Private Shared Function BuildRemark(ByVal result As QuotaMatchResult) As String
            Dim best As QuotaCandidate = result.BestCandidate
            If best Is Nothing Then
                Return "AI未匹配: " & result.ErrorMessage
            End If

            Dim prefix = If(result.NeedsManualReview, "AI待复核", "AI匹配")
            Dim conf = result.Confidence.ToString("0.00")
            Dim srcTag = If(String.IsNullOrWhiteSpace(best.SourceFile), "", " | 来源:" & best.SourceFile)
            Dim reason = If(String.IsNullOrWhiteSpace(result.Reason), "", " | 理由:" & result.Reason)

            Return prefix & " 置信度:" & conf & " | 定额:" & best.Name & srcTag & reason
        End Function
    End Class
End Namespace
