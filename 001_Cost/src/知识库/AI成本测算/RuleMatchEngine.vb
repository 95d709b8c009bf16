' Screens one bill row against a pool of quota candidates with a fixed table of product families,
' before any AI scoring runs. TryPrecheck first has ResolveFamily pick the first family whose bill
' keywords match and which keeps at least one candidate after node-path and name filters. It then
' parses the bill's spec for that family's metric through SpecConstraintEngine and checks each
' candidate's spec constraint against it. The counts of parsed, satisfied and violated candidates
' decide between a unique match, a failure, a narrowed pool, or the family's candidates alone. The
' only shared state is the read-only family table, built once by the shared constructor.
Imports System.Text
Imports Cost.知识库.AI成本测算.Diagnostics

Namespace 知识库.AI成本测算
''' <summary>
''' 规则匹配引擎：第一版仅支持“高价值、窄口径”的规则预筛与唯一命中。
'''
''' 目标：
'''   - 把已经沉淀下来的高频规则，前移到 AI 之前执行；
'''   - 对明显不满足的候选，直接过滤掉，缩小 AI 候选池；
'''   - 对唯一明显命中的场景，直接给出结果，减少不必要的 AI 调用。
'''
''' 边界：
'''   - 当前只支持少量 family；
'''   - 不直接使用 LLM；
'''   - 只基于：规格约束筛选 + 能力档位表 + 当前 family 专属语义筛选。
''' </summary>
Friend NotInheritable Class RuleMatchEngine
    ''' <summary>规则预筛结果。</summary>
    Friend Class RulePrecheckResult
        ''' <summary>本轮规则预筛的结论类型。</summary>
        Public Property Outcome As RulePrecheckOutcome = RulePrecheckOutcome.NoDecision

        ''' <summary>
        ''' 若 Outcome = UniqueMatch，则这里给出可直接采用的唯一命中结果。
        ''' </summary>
        Public Property MatchResult As QuotaMatchResult

        ''' <summary>
        ''' 若 Outcome = FilteredCandidates，则表示规则已对候选池完成缩小。
        ''' </summary>
        Public Property CandidatePool As New List(Of QuotaCandidate)

        ''' <summary>调试摘要。</summary>
        Public Property Summary As String = ""
    End Class

    ''' <summary>规则预筛的结论类型。</summary>
    Friend Enum RulePrecheckOutcome
        ''' <summary>
        ''' Default outcome; TryPrecheck returns it unchanged when input is missing or empty or when
        ''' no family resolves, leaving CandidatePool empty and Summary blank.
        ''' </summary>
        NoDecision
        UniqueMatch
        FilteredCandidates
        ''' <summary>
        ''' Returned only when every family candidate was parsed and every one was violated;
        ''' MatchResult then holds a failed result flagged for manual review, with the family
        ''' candidates attached.
        ''' </summary>
        Failure
    End Enum

    ''' <summary>
    ''' One row of the family table. An empty keyword array places no demand in that direction, and
    ''' a blank NodeKeyword switches off the node-path filter.
    ''' </summary>
    Private NotInheritable Class FamilyDefinition
        ''' <summary>family 标识。</summary>
        Public Property Key As String = ""

        ''' <summary>候选节点路径中必须包含的关键词。</summary>
        Public Property NodeKeyword As String = "暖通工程"

        ''' <summary>必须出现在清单语义中的关键词。</summary>
        Public Property BillMustContain As String() = New String() {}

        ''' <summary>清单语义中若出现则视为冲突的关键词。</summary>
        Public Property BillMustNotContain As String() = New String() {}

        ''' <summary>必须出现在候选名称中的关键词。</summary>
        Public Property CandidateMustContain As String() = New String() {}

        ''' <summary>候选名称中若出现则排除的关键词。</summary>
        Public Property CandidateMustNotContain As String() = New String() {}

        ''' <summary>用于规格档位判定的关键指标类型。</summary>
        Public Property MetricType As FamilyMetricType = FamilyMetricType.Unknown
    End Class

    ''' <summary>
    ''' Pairs the first definition that resolved with the candidates that passed its node and name
    ''' filters; ResolveFamily only builds one when that list is non-empty.
    ''' </summary>
    Private NotInheritable Class FamilyResolution
        ''' <summary>命中的定义。</summary>
        Public Property Definition As FamilyDefinition

        ''' <summary>基于定义与候选池提取出的候选集合。</summary>
        Public Property Candidates As New List(Of QuotaCandidate)
    End Class

    ''' <summary>
    ''' Read-only after the shared constructor, and its order is significant because ResolveFamily
    ''' stops at the first definition that yields candidates.
    ''' </summary>
    Private ReadOnly Shared _definitions As IReadOnlyList(Of FamilyDefinition)

    Shared Sub New()
        ' Order encodes precedence: the purification louvre entry comes before the plain louvre
        ' entry, and the outdoor stainless pipe entry before the plain one. If a specific entry's
        ' bill words match but no candidate passes its filters, the loop falls through to later
        ' entries, which is why the plain louvre and plain stainless pipe entries exclude the
        ' specific words in the bill text itself. Families without a NodeKeyword take the default
        ' node keyword.
        Dim definitions As New List(Of FamilyDefinition) From {
            New FamilyDefinition With {
                .Key = "净化单层百叶风口",
                .BillMustContain = {"净化", "百叶", "风口"},
                .CandidateMustContain = {"净化", "百叶", "风口"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "百叶风口",
                .BillMustContain = {"百叶", "风口"},
                .BillMustNotContain = {"净化", "防雨"},
                .CandidateMustContain = {"百叶风口"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "70℃常开防火阀",
                .BillMustContain = {"防火阀", "常开"},
                .CandidateMustContain = {"防火阀", "常开"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "手动对开多叶调节阀",
                .BillMustContain = {"手动", "对开", "调节阀"},
                .CandidateMustContain = {"手动", "对开", "调节阀"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "风路止回风阀",
                .BillMustContain = {"止回风阀"},
                .CandidateMustContain = {"止回风阀"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "电动密闭阀",
                .BillMustContain = {"电动", "密闭阀"},
                .CandidateMustContain = {"电动", "密闭阀"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "机械定风量调节阀",
                .BillMustContain = {"机械", "定风量", "调节阀"},
                .CandidateMustContain = {"机械", "定风量", "调节阀"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "电动双位定风量阀",
                .BillMustContain = {"电动", "双位", "定风量"},
                .CandidateMustContain = {"电动", "双位", "定风量"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "防雨百叶",
                .BillMustContain = {"防雨", "百叶"},
                .CandidateMustContain = {"防雨", "百叶"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "散流器",
                .BillMustContain = {"散流器"},
                .CandidateMustContain = {"散流器"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "抽屉式防虫网",
                .BillMustContain = {"防虫网"},
                .CandidateMustContain = {"防虫网"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "微穿孔消声器",
                .BillMustContain = {"微穿孔", "消声器"},
                .CandidateMustContain = {"微穿孔", "消声器"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "消声弯头",
                .BillMustContain = {"消声", "弯头"},
                .CandidateMustContain = {"消声", "弯头"},
                .MetricType = FamilyMetricType.Perimeter
            },
            New FamilyDefinition With {
                .Key = "离心式排风机",
                .BillMustContain = {"离心", "排风机"},
                .CandidateMustContain = {"离心", "排风机"},
                .MetricType = FamilyMetricType.Airflow
            },
            New FamilyDefinition With {
                .Key = "离心式排风箱",
                .BillMustContain = {"离心", "排风箱"},
                .CandidateMustContain = {"离心", "排风箱"},
                .MetricType = FamilyMetricType.Airflow
            },
            New FamilyDefinition With {
                .Key = "比例积分电动二通阀",
                .BillMustContain = {"比例", "积分", "电动", "二通阀"},
                .CandidateMustContain = {"比例积分电动二通阀"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "比例积分电动三通阀",
                .BillMustContain = {"比例", "积分", "电动", "三通阀"},
                .CandidateMustContain = {"比例积分电动三通阀"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "蒸汽用无缝钢管",
                .BillMustContain = {"蒸汽", "无缝钢管"},
                .CandidateMustContain = {"蒸汽用无缝钢管"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "医用脱脂无缝铜管",
                .NodeKeyword = "医气工程",
                .BillMustContain = {"医用", "脱脂", "铜管"},
                .CandidateMustContain = {"医用脱脂无缝铜管"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "医用脱脂无缝不锈钢管（室外）",
                .NodeKeyword = "医气工程",
                .BillMustContain = {"医用", "脱脂", "不锈钢管", "室外"},
                .CandidateMustContain = {"医用脱脂无缝不锈钢管", "室外"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "医用脱脂无缝不锈钢管",
                .NodeKeyword = "医气工程",
                .BillMustContain = {"医用", "脱脂", "不锈钢管"},
                .BillMustNotContain = {"室外"},
                .CandidateMustContain = {"医用脱脂无缝不锈钢管"},
                .CandidateMustNotContain = {"室外"},
                .MetricType = FamilyMetricType.Diameter
            },
            New FamilyDefinition With {
                .Key = "医用不锈钢球阀/铜球阀",
                .NodeKeyword = "医气工程",
                .BillMustContain = {"医用", "球阀"},
                .CandidateMustContain = {"医用", "球阀"},
                .MetricType = FamilyMetricType.Diameter
            }
        }

        ' Wrapping the list keeps callers from adding or reordering entries after start-up.
        _definitions = definitions.AsReadOnly()
    End Sub

    ''' <summary>
    ''' Private and empty, so the class is never instantiated and is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' 对单条清单尝试执行规则预筛。
    '''
    ''' 返回结果语义：
    '''   1. UniqueMatch：规则找到唯一命中候选，可直接结束当前清单；
    '''   2. FilteredCandidates：规则仅过滤了候选池，需要继续 AI / 评分；
    '''   3. NoDecision：规则未命中，继续原流程。
    ''' </summary>
    Public Shared Function TryPrecheck(ByVal billRow As BillRow, ByVal pool As List(Of QuotaCandidate)) As RulePrecheckResult
        Dim result As New RulePrecheckResult()
        ' An empty pool can never resolve a family, so it returns the default NoDecision result
        ' straight away.
        If billRow Is Nothing OrElse pool Is Nothing OrElse pool.Count = 0 Then
            Return result
        End If

        Dim resolution = ResolveFamily(billRow, pool)
        ' ResolveFamily returns Nothing rather than an empty resolution, but each part is still
        ' checked so that any gap ends as NoDecision.
        If resolution Is Nothing OrElse resolution.Definition Is Nothing OrElse
           resolution.Candidates Is Nothing OrElse resolution.Candidates.Count = 0 Then
            Return result
        End If

        ' Set before spec parsing so every later FilteredCandidates path that does not replace it
        ' still hands back at least the family subset.
        result.CandidatePool = resolution.Candidates

        ' Spec text comes first and Feature follows on its own line; either may be missing.
        Dim spec As String = BuildSpecInput(billRow)
        Dim contextKind = GetContextKind(resolution.Definition.MetricType)
        ' The bill spec is parsed in the context chosen by the family's metric, so identical text
        ' may give different values for a pipe family and a duct-accessory family.
        Dim billValues = SpecConstraintEngine.ParseBillSpec(spec, contextKind)
        ' Without the key metric no candidate can be ranked, so the pool is only narrowed to the
        ' family and no constraints are logged.
        If Not HasRequiredMetric(billValues, resolution.Definition.MetricType) Then
            result.Outcome = RulePrecheckOutcome.FilteredCandidates
            result.Summary = "规则预筛：识别到 family，但未能解析出关键规格，仅做候选缩池。"
            LogRule($"规则预筛：识别到 {resolution.Definition.Key}，候选缩池至 {resolution.Candidates.Count} 条",
                    BuildResolutionDetail(resolution, billValues, Nothing, Nothing))
            Return result
        End If

        ' Both lists are filled in candidate order, so index i in constraints and evaluations
        ' always refers to resolution.Candidates(i); the unique-match reason and the detail log
        ' depend on that alignment.
        Dim constraints As New List(Of SpecConstraintEngine.SpecConstraint)(resolution.Candidates.Count)
        Dim evaluations As New List(Of SpecConstraintEngine.EvaluationResult)(resolution.Candidates.Count)
        Dim parsedCount As Integer = 0
        Dim matchedCandidates As New List(Of QuotaCandidate)()
        Dim violatedCount As Integer = 0

        For Each candidate In resolution.Candidates
            Dim constraint = SpecConstraintEngine.ParseConstraint(candidate.Spec)
            Dim evaluation = SpecConstraintEngine.Evaluate(billValues, constraint)
            constraints.Add(constraint)
            evaluations.Add(evaluation)

            ' A Nothing constraint or evaluation counts as neither parsed, satisfied nor violated,
            ' so it blocks both the unique-match and the all-violated outcomes.
            If constraint IsNot Nothing AndAlso constraint.IsParsed Then parsedCount += 1
            If evaluation IsNot Nothing AndAlso evaluation.IsSatisfied Then matchedCandidates.Add(candidate)
            If evaluation IsNot Nothing AndAlso evaluation.IsViolated Then violatedCount += 1
        Next

        ' 唯一命中：所有候选都已解析，且只有一条满足规格档位。
        If parsedCount = resolution.Candidates.Count AndAlso matchedCandidates.Count = 1 Then
            ' Example: four candidates, all parsed, only the third satisfied, so that candidate
            ' becomes the direct answer.
            Dim bestCandidate = matchedCandidates(0)
            ' The index is taken by reference from the same list the candidate came from, so it
            ' locates the matching entry in constraints.
            Dim index = FindCandidateIndex(resolution.Candidates, bestCandidate)
            Dim reason As String = $"规则命中：{resolution.Definition.Key} 按 {BuildMetricExplain(billValues, resolution.Definition.MetricType)} 唯一匹配候选规格『{constraints(index).Display}』。"

            result.Outcome = RulePrecheckOutcome.UniqueMatch
            ' Confidence is fixed at 0.98 for every rule hit, and Candidates carries the whole
            ' family list, not only the single match.
            result.MatchResult = New QuotaMatchResult() With {
                .IsSuccess = True,
                .BestCandidate = bestCandidate,
                .Confidence = 0.98,
                .Reason = reason,
                .Candidates = resolution.Candidates,
                .NeedsManualReview = False
            }
            result.Summary = reason
            LogRule($"规则直命中：{resolution.Definition.Key} → {bestCandidate.Name}", BuildResolutionDetail(resolution, billValues, constraints, evaluations))
            Return result
        End If

        ' 无候选命中：同 family 下所有候选都已解析，且都被规格档位排除。
        If parsedCount = resolution.Candidates.Count AndAlso matchedCandidates.Count = 0 AndAlso violatedCount = resolution.Candidates.Count Then
            Dim reason As String = $"规则未命中任何规格档位：{resolution.Definition.Key} 按 {BuildMetricExplain(billValues, resolution.Definition.MetricType)} 与当前候选规格均不匹配。"
            result.Outcome = RulePrecheckOutcome.Failure
            ' Failure builds the failed result; the family candidates and the manual-review flag
            ' are then set on it so a reviewer can see what was rejected.
            result.MatchResult = QuotaMatchResult.Failure(reason)
            result.MatchResult.Candidates = resolution.Candidates
            result.MatchResult.NeedsManualReview = True
            result.Summary = reason
            LogRule("规则判定：全部候选均违反规格档位", BuildResolutionDetail(resolution, billValues, constraints, evaluations))
            Return result
        End If

        ' Reached when some candidates satisfy but the unique-match test failed. Example: five
        ' candidates, four parsed, two satisfied gives a pool of two; all five parsed with three
        ' satisfied gives a pool of three.
        If matchedCandidates.Count > 0 Then
            result.CandidatePool = matchedCandidates
            result.Outcome = RulePrecheckOutcome.FilteredCandidates
            result.Summary = $"规则预筛：命中 {matchedCandidates.Count} 条规格档位，缩小 AI 候选集。"
            LogRule($"规则预筛：识别到 {resolution.Definition.Key}，命中 {matchedCandidates.Count} 条规格档位",
                    BuildResolutionDetail(resolution, billValues, constraints, evaluations))
            Return result
        End If

        ' Reached when nothing satisfies but not every candidate is parsed and violated, for
        ' instance one candidate whose spec could not be parsed; the pool stays at the whole
        ' family.
        result.Outcome = RulePrecheckOutcome.FilteredCandidates
        result.Summary = "规则预筛：识别到 family，但当前仅适合做候选缩池。"
        LogRule($"规则预筛：识别到 {resolution.Definition.Key}，候选缩池至 {resolution.Candidates.Count} 条",
                BuildResolutionDetail(resolution, billValues, constraints, evaluations))
        Return result
    End Function

    Private Shared Function ResolveFamily(ByVal billRow As BillRow, ByVal pool As List(Of QuotaCandidate)) As FamilyResolution
        ' Name, feature and spec are joined with spaces, then normalized, which strips those
        ' spaces, so a keyword can match across field boundaries.
        Dim billText As String = NormalizeText($"{billRow.Name} {billRow.Feature} {billRow.Spec}")
        ' Only whitespace or punctuation in all three fields gives empty text and no family.
        If billText.Length = 0 Then Return Nothing

        For Each definition In _definitions
            If Not MatchesDefinition(billText, definition.BillMustContain, definition.BillMustNotContain) Then
                Continue For
            End If

            Dim matchedCandidates As New List(Of QuotaCandidate)()
            For Each candidate In pool
                If candidate Is Nothing Then Continue For
                ' The node path is compared raw and case-insensitively, not through NormalizeText.
                If Not String.IsNullOrWhiteSpace(definition.NodeKeyword) Then
                    If If(candidate.NodePath, "").IndexOf(definition.NodeKeyword, StringComparison.OrdinalIgnoreCase) < 0 Then
                        Continue For
                    End If
                End If

                ' Nothing names become empty text, which MatchesDefinition always rejects, so such
                ' candidates are dropped.
                If MatchesDefinition(NormalizeText(If(candidate.Name, "")), definition.CandidateMustContain, definition.CandidateMustNotContain) Then
                    matchedCandidates.Add(candidate)
                End If
            Next

            ' A family whose bill words match but which keeps no candidate does not stop the
            ' search; the next definition is tried.
            If matchedCandidates.Count > 0 Then
                Return New FamilyResolution() With {
                    .Definition = definition,
                    .Candidates = matchedCandidates
                }
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Tokens are normalized the same way as the text, so a key word written with brackets or
    ''' spaces still matches. Empty tokens are ignored, and with no required words any non-empty
    ''' text matches. Matching is plain substring, so a bill reading 防雨百叶风口 contains every word the plain
    ''' louvre entry requires; only that entry's excluded words keep it out.
    ''' </summary>
    Private Shared Function MatchesDefinition(ByVal text As String, ByVal mustContain() As String, ByVal mustNotContain() As String) As Boolean
        ' Blank text fails even when both keyword lists are empty.
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim normalized As String = NormalizeText(text)
        If normalized.Length = 0 Then Return False

        If mustContain IsNot Nothing Then
            For Each token In mustContain
                Dim normalizedToken = NormalizeText(token)
                If normalizedToken.Length = 0 Then Continue For
                ' Both sides are already lowercased, so an ordinal comparison is enough to ignore
                ' Latin case.
                If normalized.IndexOf(normalizedToken, StringComparison.Ordinal) < 0 Then
                    Return False
                End If
            Next
        End If

        If mustNotContain IsNot Nothing Then
            For Each token In mustNotContain
                Dim normalizedToken = NormalizeText(token)
                If normalizedToken.Length = 0 Then Continue For
                If normalized.IndexOf(normalizedToken, StringComparison.Ordinal) >= 0 Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes whitespace and a fixed set of brackets, dashes, slashes, commas, colons and periods
    ''' in both full-width and half-width forms, then lowercases. Example: "百叶风口（单层） 400*200"
    ''' becomes "百叶风口单层400*200"; characters outside the list, such as * and ℃, are kept.
    ''' </summary>
    Private Shared Function NormalizeText(ByVal text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Dim sb As New StringBuilder(text.Length)
        For Each ch In text
            If Char.IsWhiteSpace(ch) Then Continue For
            Select Case ch
                Case "（"c, "）"c, "("c, ")"c,
                     "-"c, "－"c, "_"c, "/"c, "／"c, ","c, "，"c,
                     "："c, ":"c, "【"c, "】"c, "["c, "]"c,
                     "."c, "。"c
                    Continue For
            End Select
            sb.Append(Char.ToLowerInvariant(ch))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns an empty string when both fields are blank, which ParseBillSpec then receives as its
    ''' input.
    ''' </summary>
    Private Shared Function BuildSpecInput(ByVal billRow As BillRow) As String
        If billRow Is Nothing Then Return ""

        Dim sb As New StringBuilder()
        If Not String.IsNullOrWhiteSpace(billRow.Spec) Then
            sb.Append(billRow.Spec.Trim())
        End If
        If Not String.IsNullOrWhiteSpace(billRow.Feature) Then
            If sb.Length > 0 Then sb.AppendLine()
            sb.Append(billRow.Feature.Trim())
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Decides whether the parsed bill carries the one value the family's metric needs; Unknown, or
    ''' any unparsed result, counts as missing.
    ''' </summary>
    Private Shared Function HasRequiredMetric(ByVal values As SpecConstraintEngine.BillSpecValues, ByVal metricType As FamilyMetricType) As Boolean
        If values Is Nothing OrElse Not values.IsParsed Then Return False

        Select Case metricType
            Case FamilyMetricType.Perimeter
                Return values.Perimeter.HasValue
            Case FamilyMetricType.Airflow
                ' Airflow has no dedicated property, so it is looked up in the Params dictionary
                ' under the key "airflow".
                Return values.Params IsNot Nothing AndAlso values.Params.ContainsKey("airflow")
            Case FamilyMetricType.Diameter
                Return values.Diameter.HasValue
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Airflow families map to the Unknown context, so their bill spec is parsed without an HVAC or
    ''' pipe context.
    ''' </summary>
    Private Shared Function GetContextKind(ByVal metricType As FamilyMetricType) As SpecConstraintEngine.SpecContextKind
        Select Case metricType
            Case FamilyMetricType.Perimeter
                Return SpecConstraintEngine.SpecContextKind.HvacCrossSection
            Case FamilyMetricType.Diameter
                Return SpecConstraintEngine.SpecContextKind.Pipe
            Case Else
                Return SpecConstraintEngine.SpecContextKind.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Gives a short label for logs and reasons. Example: a perimeter of 1200 gives "周长=1200mm" and
    ''' 1200.456 gives "周长=1200.46mm", since "0.##" keeps up to two decimals and drops trailing
    ''' zeros.
    ''' </summary>
    Private Shared Function BuildMetricExplain(ByVal values As SpecConstraintEngine.BillSpecValues, ByVal metricType As FamilyMetricType) As String
        If values Is Nothing Then Return "未识别规格"

        Select Case metricType
            Case FamilyMetricType.Perimeter
                If values.Perimeter.HasValue Then
                    Return "周长=" & values.Perimeter.Value.ToString("0.##") & "mm"
                End If
            Case FamilyMetricType.Airflow
                Dim airflow As Double = 0
                If values.Params IsNot Nothing AndAlso values.Params.TryGetValue("airflow", airflow) Then
                    Return "风量=" & airflow.ToString("0.##") & "m³/h"
                End If
        End Select

        ' Diameter families, and families whose metric is absent, fall back to the parser's own
        ' Explain text, or the placeholder when that is Nothing.
        Return If(values.Explain, "未识别规格")
    End Function

    ''' <summary>
    ''' Builds the trace detail: family key, bill metric and explain text, then one numbered block
    ''' per candidate. Constraint and verdict lines appear only when those lists were passed,
    ''' aligned by index.
    ''' </summary>
    Private Shared Function BuildResolutionDetail(ByVal resolution As FamilyResolution,
                                                  ByVal billValues As SpecConstraintEngine.BillSpecValues,
                                                  ByVal constraints As List(Of SpecConstraintEngine.SpecConstraint),
                                                  ByVal evaluations As List(Of SpecConstraintEngine.EvaluationResult)) As String
        Dim sb As New System.Text.StringBuilder()
        Dim familyKey As String = ""
        If resolution IsNot Nothing AndAlso resolution.Definition IsNot Nothing Then
            familyKey = If(resolution.Definition.Key, "")
        End If

        sb.Append("Family=").AppendLine(familyKey)
        sb.Append("BillMetric=").AppendLine(BuildMetricExplain(billValues, If(resolution Is Nothing OrElse resolution.Definition Is Nothing, FamilyMetricType.Unknown, resolution.Definition.MetricType)))
        sb.Append("BillExplain=").AppendLine(If(If(billValues Is Nothing, Nothing, billValues.Explain), ""))

        If resolution Is Nothing OrElse resolution.Candidates Is Nothing Then Return sb.ToString().TrimEnd()

        sb.AppendLine("Candidates:")
        For i As Integer = 0 To resolution.Candidates.Count - 1
            Dim candidate = resolution.Candidates(i)
            ' Candidates here come from ResolveFamily, which skips Nothing entries, so candidate
            ' is dereferenced without a check.
            sb.Append("  ").Append(i + 1).Append(". ").Append(If(candidate.Name, ""))
            If Not String.IsNullOrWhiteSpace(candidate.Spec) Then
                ' CRLF is replaced before bare LF so a Windows line break yields one separator and
                ' not two.
                sb.Append(" | ").Append(candidate.Spec.Replace(vbCrLf, " / ").Replace(vbLf, " / "))
            End If
            sb.AppendLine()

            If constraints IsNot Nothing AndAlso i < constraints.Count Then
                Dim constraint = constraints(i)
                If constraint IsNot Nothing AndAlso constraint.IsParsed Then
                    sb.Append("     约束: ").AppendLine(constraint.Display)
                Else
                    sb.AppendLine("     约束: (未识别)")
                End If
            End If

            If evaluations IsNot Nothing AndAlso i < evaluations.Count Then
                Dim evaluation = evaluations(i)
                If evaluation IsNot Nothing Then
                    sb.Append("     判定: ").Append(evaluation.Verdict)
                    If Not String.IsNullOrWhiteSpace(evaluation.Detail) Then
                        sb.Append(" | ").Append(evaluation.Detail)
                    End If
                    sb.AppendLine()
                End If
            End If
        Next

        ' TrimEnd removes the newline left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Uses reference equality, so two candidates with equal field values are still told apart; the
    ''' result is -1 when the target is absent or either argument is Nothing.
    ''' </summary>
    Private Shared Function FindCandidateIndex(ByVal candidates As List(Of QuotaCandidate), ByVal target As QuotaCandidate) As Integer
        If candidates Is Nothing OrElse target Is Nothing Then Return -1
        For i As Integer = 0 To candidates.Count - 1
            If ReferenceEquals(candidates(i), target) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Writes under the "Spec" category only while PipelineTracer is enabled; callers still build
    ''' the detail string beforehand.
    ''' </summary>
    Private Shared Sub LogRule(ByVal summary As String, ByVal detail As String)
        If Not PipelineTracer.IsEnabled Then Return
        PipelineTracer.LogCurrent("Spec", summary, detail)
    End Sub

    ''' <summary>
    ''' Selects the parse context, the required-metric check and the wording of the metric label for
    ''' a family.
    ''' </summary>
    Private Enum FamilyMetricType
        Unknown
        Perimeter
        Airflow
        Diameter
    End Enum

End Class
End Namespace
