' Chooses the one quota candidate that best fits a bill item, or abstains. Rerank first handles a
' missing key, an empty list and a single candidate. It then merges the bill's spec and feature
' text, parses it with SpecConstraintEngine, and parses and evaluates each candidate's constraint
' into two lists kept index-parallel with the candidates. When every candidate is decidably
' violated, or exactly one is satisfied, it decides locally. Otherwise it builds prompts, posts
' them to the SiliconFlow chat completions API, extracts the reply text and reads a 1-based index,
' confidence and reasons from it by regex.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Cost.知识库.AI成本测算.Diagnostics

Namespace 知识库.AI成本测算

    ''' <summary>
    ''' 定额精排器：调用 SiliconFlow Chat Completions，从候选列表中挑最匹配的一条。
    ''' </summary>
    Friend NotInheritable Class SiliconFlowReranker
        Private Sub New()
        End Sub

        Private Const ApiEndpoint As String = "https://api.siliconflow.cn/v1/chat/completions"
        ''' <summary>
        ''' Request timeout in milliseconds passed to the shared API client; 30000 ms is 30 seconds.
        ''' </summary>
        Private Const TimeoutMs As Integer = 30000

        ''' <summary>
        ''' 兼容旧调用（只传清单描述字符串）。为获得最佳效果，请用新重载传 BillRow。
        ''' </summary>
        Public Shared Function Rerank(billDescription As String,
                                      candidates As List(Of QuotaCandidate),
                                      apiKey As String,
                                      modelName As String) As QuotaMatchResult
            ' Only Name is filled, so spec parsing below gets empty text and the context is
            ' inferred from the description alone; a null description becomes an empty name.
            Return Rerank(New BillRow With {.Name = If(billDescription, "")}, candidates, apiKey, modelName)
        End Function

        ''' <summary>
        ''' 精排定额候选项。规格约束会先由 <see cref="SpecConstraintEngine"/> 解析：
        '''   1) 所有候选均违反约束 → 直接弃权；
        '''   2) 唯一满足候选 → 直接命中；
        '''   3) 其余情况才注入 Prompt 并调用 LLM 综合决策。
        ''' </summary>
        Public Shared Function Rerank(billRow As BillRow,
                                      candidates As List(Of QuotaCandidate),
                                      apiKey As String,
                                      modelName As String) As QuotaMatchResult

            ' These checks run before any spec parsing, so a blank key fails even where a local
            ' short-circuit would have decided.
            If String.IsNullOrWhiteSpace(apiKey) Then
                Return QuotaMatchResult.Failure("未配置 API Key")
            End If
            If candidates Is Nothing OrElse candidates.Count = 0 Then
                Return QuotaMatchResult.Failure("无候选定额")
            End If
            ' A lone candidate is returned without spec evaluation or an API call, at a fixed 0.6
            ' confidence.
            If candidates.Count = 1 Then
                Return New QuotaMatchResult With {
                    .IsSuccess = True,
                    .BestCandidate = candidates(0),
                    .Confidence = 0.6,
                    .Reason = "仅一条候选"}
            End If

            ' ============================================================
            ' Phase A：本地规格约束引擎
            ' 先把清单真实物理量和候选规格约束逐一判定，可跳过 LLM。
            ' ============================================================
            Dim ctx As SpecConstraintEngine.SpecContextKind =
                SpecConstraintEngine.InferContext(If(billRow IsNot Nothing, billRow.Name, ""),
                                                  If(billRow IsNot Nothing, billRow.Feature, ""))
            ' Parsing input starts from Spec, with null treated as empty; Feature is appended on a
            ' new line, so Spec 500*320 plus Feature DN≤50 becomes one two-line string.
            Dim billSpecRaw As String = ""
            If billRow IsNot Nothing Then
                billSpecRaw = If(billRow.Spec, "")
                ' 兼容部分清单把"DN≤50"写在特征里
                If Not String.IsNullOrWhiteSpace(billRow.Feature) Then
                    If billSpecRaw.Length > 0 Then billSpecRaw &= vbCrLf
                    billSpecRaw &= billRow.Feature
                End If
            End If
            ' The parsed bill values feed both the local short-circuits and the user prompt, so a
            ' change in ParseBillSpec also changes what the model sees.
            Dim billValues = SpecConstraintEngine.ParseBillSpec(billSpecRaw, ctx)

            ' The trace detail is built only when tracing is on, because it formats every parsed
            ' quantity; absent quantities print as "-".
            If PipelineTracer.IsEnabled Then
                PipelineTracer.LogCurrent("Spec",
                    $"清单规格解析 ctx={ctx.ToString()}{If(billValues.IsParsed, " ✓", " ?")}",
                    $"Raw: {billSpecRaw}{vbCrLf}Context: {ctx.ToString()}{vbCrLf}IsParsed: {billValues.IsParsed}{vbCrLf}Explain: {billValues.Explain}{vbCrLf}Width={NullableToString(billValues.Width)} Height={NullableToString(billValues.Height)} Perimeter={NullableToString(billValues.Perimeter)} Area={NullableToString(billValues.Area)} Diameter={NullableToString(billValues.Diameter)} Thickness={NullableToString(billValues.Thickness)}")
            End If

            ' Both lists are filled in candidate order and must stay aligned by index, because
            ' later loops, BuildUserPrompt and DumpEvaluations read constraints(i) and
            ' evaluations(i) for candidates(i).
            Dim evaluations As New List(Of SpecConstraintEngine.EvaluationResult)(candidates.Count)
            Dim constraints As New List(Of SpecConstraintEngine.SpecConstraint)(candidates.Count)
            For Each cand In candidates
                Dim cst = SpecConstraintEngine.ParseConstraint(cand.Spec)
                constraints.Add(cst)
                evaluations.Add(SpecConstraintEngine.Evaluate(billValues, cst))
            Next

            If PipelineTracer.IsEnabled Then
                PipelineTracer.LogCurrent("Spec",
                    $"约束逐一判定（共 {candidates.Count.ToString()} 条）",
                    DumpEvaluations(candidates, constraints, evaluations))
            End If

            ' ------------------------------------------------------------
            ' 若全部可判定且全部违反 → 本地直接弃权
            ' 若唯一满足 → 直接命中
            ' ------------------------------------------------------------
            If billValues.IsParsed AndAlso candidates.Count > 0 Then
                ' Only candidates whose constraint parsed are counted, so a single unparsed
                ' candidate blocks both short-circuits below. candidates.Count > 0 always holds
                ' here, because empty lists returned earlier.
                Dim parsedCount As Integer = 0
                Dim violatedCount As Integer = 0
                For i As Integer = 0 To candidates.Count - 1
                    If constraints(i).IsParsed Then
                        parsedCount += 1
                        If evaluations(i).IsViolated Then
                            violatedCount += 1
                        End If
                    End If
                Next

                '全违反短路
                If parsedCount = candidates.Count AndAlso violatedCount = candidates.Count Then
                    ' Reached only when all N constraints parsed and all N evaluated as violated;
                    ' the failure message carries the bill's parsed explanation.
                    PipelineTracer.LogCurrent("Decision",
                        "全违反短路：所有候选均不满足规格约束（省 LLM 调用）",
                        $"Bill: {billValues.Explain}")
                    Return QuotaMatchResult.Failure(
                        $"规格档位均不匹配：清单 {billValues.Explain}；" &
                        "所有候选定额的规格约束均不满足，建议人工选择或检查定额库覆盖范围。")
                End If

                ' 唯一满足且其他候选均可判定且已知 → 直接命中
                If parsedCount = candidates.Count Then
                    ' Example with three parsed candidates: verdicts satisfied, violated, violated
                    ' give satisfiedCount 1 and violatedCount 2 = 3-1, so candidate 1 is returned.
                    ' Verdicts satisfied, violated, unknown give violatedCount 1, so the model
                    ' decides.
                    Dim satisfiedIdx As Integer = -1
                    Dim satisfiedCount As Integer = 0
                    For i As Integer = 0 To candidates.Count - 1
                        If evaluations(i).IsSatisfied Then
                            satisfiedIdx = i
                            satisfiedCount += 1
                        End If
                    Next
                    If satisfiedCount = 1 AndAlso violatedCount = candidates.Count - 1 Then
                        Dim best = candidates(satisfiedIdx)
                        Dim reason = $"本地约束短路：清单 {billValues.Explain} 在候选中唯一匹配『{constraints(satisfiedIdx).Display}』档位。"
                        PipelineTracer.LogCurrent("Decision",
                            $"唯一满足短路：命中候选 #{(satisfiedIdx + 1).ToString()} / {best.Name}（省 LLM 调用）",
                            reason)
                        ' A local rule match gets confidence 0.95, above the 0.6 given to a lone
                        ' candidate.
                        Return New QuotaMatchResult With {
                            .IsSuccess = True,
                            .BestCandidate = best,
                            .Confidence = 0.95,
                            .Reason = reason}
                    End If
                End If
            End If

            ' ============================================================
            ' Phase B：仅在存在歧义时才请求 LLM
            ' ============================================================
            Try
                ' Any exception from building prompts, the HTTP call or parsing is caught below
                ' and turned into a failure result, so this phase returns rather than throws.
                Dim systemPrompt = BuildSystemPrompt()
                Dim userPrompt = BuildUserPrompt(billRow, candidates, billValues, constraints, evaluations)
                Dim body = BuildRequestJson(modelName, systemPrompt, userPrompt)
                If PipelineTracer.IsEnabled Then
                    PipelineTracer.LogCurrent("Prompt", $"System Prompt（{systemPrompt.Length.ToString()} 字符）", systemPrompt)
                    PipelineTracer.LogCurrent("Prompt", $"User Prompt（{userPrompt.Length.ToString()} 字符）", userPrompt)
                End If

                ' The raw text is the whole API response body; ExtractContent reduces it to the
                ' model's own text before the regex parsing in ParseResponse.
                Dim raw = PostJson(apiKey, body)
                Dim content = ExtractContent(raw)
                If PipelineTracer.IsEnabled Then
                    PipelineTracer.LogCurrent("Response", $"LLM 响应（{content.Length.ToString()} 字符）", content)
                End If

                Return ParseResponse(content, candidates)
            Catch ex As Exception
                PipelineTracer.LogCurrent("Error", "API 调用失败：" & ex.Message, If(ex.StackTrace, ""))
                Return QuotaMatchResult.Failure("API调用失败：" & ex.Message)
            End Try
        End Function

        ' ----------------------------------------------------------------
        ' Prompt 构建
        ' ----------------------------------------------------------------
        Private Shared Function BuildSystemPrompt() As String
            ' The system prompt is fixed apart from the tool catalog text. It ends by requiring
            ' bare JSON with the keys analysis, index, confidence and reason; ParseResponse
            ' searches for those exact key names, so a key renamed here must also be renamed in
            ' its regexes.
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("你是建筑工程造价与定额专家。任务：从候选定额中选一条最匹配清单项的，或在所有候选都不合适时弃权。")
            sb.AppendLine()
            sb.AppendLine("== 分析步骤（必须严格按顺序思考）==")
            sb.AppendLine("1. 提取候选定额的『数值约束』：例如 『周长≤2200mm』『墙厚>240』『洞口面积0.5-1.5m²』『DN≤50』。记录：约束键（perimeter/thickness/area/diameter/height/...）、运算符（≤/≥/-/==）、阈值。")
            sb.AppendLine("2. 从清单的『规格』字段推导出可比物理量。若规格是 a*b 形式：")
            sb.AppendLine("   - 防火阀/排烟阀/风管/消声器：a,b 通常是断面宽×高 → 周长=(a+b)×2")
            sb.AppendLine("   - 门/窗/洞口：a,b 是洞口宽×高 → 面积=a×b，也可保留宽高独立比较")
            sb.AppendLine("   - 瓷砖/地砖/面砖：a,b 是长×宽 → 面积=a×b")
            sb.AppendLine("   - 管道/风管直径：DNxx / φxx / Φxx 形式直接取数值作为直径")
            sb.AppendLine("   - 板/楼板：可能是 长×宽×厚，取厚度字段")
            sb.AppendLine("   - 无法确定含义时：保留原数值并在 reason 里说明『规格含义不明』。")
            sb.AppendLine("3. 逐字段对齐：名称/工艺特征/规格约束/单位。只有规格约束『满足』（代入后为 True）的候选才能入选。")
            sb.AppendLine("   【通配例外】若候选规格为『各种规格 / 通用 / 不限 / 任意』等字样——这是定额库对大型机电设备（组合式空调机组、冷水机组、水泵机组等）的常见写法，表示单价与具体规格脱耦，此时规格轴一律视为满足，只需比对名称与工艺特征。")
            sb.AppendLine("4. 给出最终 index（若所有候选的规格约束都不满足 → 必须 index=0 弃权，不要强选一个）。")
            sb.AppendLine()
            sb.AppendLine("== 示例（请严格参考输出格式）==")
            sb.AppendLine("【清单】名称: 70℃防火阀 | 规格: 500*320 | 单位: 个")
            sb.AppendLine("【候选】1. 70°C常开防火阀 | 规格: 周长≤2200mm | 单位: 个")
            sb.AppendLine("        2. 70°C常开防火阀 | 规格: 周长3600-5400mm(含5400mm) | 单位: 个")
            sb.AppendLine("推理：")
            sb.AppendLine("  候选1 约束：perimeter ≤ 2200mm")
            sb.AppendLine("  候选2 约束：perimeter ∈ [3600, 5400]mm（含右端）")
            sb.AppendLine("  清单 500*320 是防火阀断面宽×高 → perimeter = (500+320)×2 = 1640mm")
            sb.AppendLine("  1640 ≤ 2200 ✓ 满足候选1；1640 ∉ [3600,5400] ✗ 违反候选2")
            sb.AppendLine("  → 选候选 1")
            sb.AppendLine()
            ' The catalog text returned by ToolRegistry sits between the worked example and the
            ' output format.
            sb.AppendLine(Tools.ToolRegistry.BuildPromptCatalog())
            sb.AppendLine()
            sb.AppendLine("== 输出格式（严格 JSON，不要任何多余文字/代码块标记）==")
            sb.AppendLine("{""analysis"":""逐步推理过程（提取约束→换算→对齐）"",")
            ' Index 0 is the abstain signal that ParseResponse checks for, together with a
            ' near-zero confidence.
            sb.AppendLine(" ""index"":候选序号从1开始；所有候选均不满足时填0,")
            sb.AppendLine(" ""confidence"":0到1的小数（0.9以上=名称特征规格全对齐；0.6~0.8=名称对齐但规格/单位存疑；0.5以下=勉强；0=弃权）,")
            sb.AppendLine(" ""reason"":""一句话给用户看的理由，用中文，提规格换算结论""}")
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' Candidates are numbered from 1 in list order, matching the 1-based index the model
        ''' returns. Each parsed constraint is followed by its local verdict, so the model can apply
        ''' the decision rules appended at the end.
        ''' </summary>
        Private Shared Function BuildUserPrompt(billRow As BillRow,
                                                candidates As List(Of QuotaCandidate),
                                                billValues As SpecConstraintEngine.BillSpecValues,
                                                constraints As List(Of SpecConstraintEngine.SpecConstraint),
                                                evaluations As List(Of SpecConstraintEngine.EvaluationResult)) As String
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("【清单项】")
            ' Null or whitespace fields are left out by AppendField, so a null billRow yields only
            ' the heading.
            AppendField(sb, "名称", If(billRow IsNot Nothing, billRow.Name, ""))
            AppendField(sb, "工艺特征", If(billRow IsNot Nothing, billRow.Feature, ""))
            AppendField(sb, "规格", If(billRow IsNot Nothing, billRow.Spec, ""))
            AppendField(sb, "单位", If(billRow IsNot Nothing, billRow.Unit, ""))
            AppendField(sb, "品牌", If(billRow IsNot Nothing, billRow.Brand, ""))
            ' The parsed explanation is added only when parsing succeeded and produced text.
            If billValues IsNot Nothing AndAlso billValues.IsParsed AndAlso Not String.IsNullOrWhiteSpace(billValues.Explain) Then
                sb.Append("【清单规格已解析】").AppendLine(billValues.Explain)
            End If
            sb.AppendLine()
            sb.AppendLine("【候选定额（共 " & candidates.Count.ToString() & " 条）】")
            For i As Integer = 0 To candidates.Count - 1
                Dim c = candidates(i)
                sb.Append((i + 1).ToString()).AppendLine(". ")
                AppendField(sb, "  名称", c.Name)
                AppendField(sb, "  规格", c.Spec)
                AppendField(sb, "  单位", c.Unit)
                AppendField(sb, "  备注", c.Remark)
                If Not String.IsNullOrWhiteSpace(c.NodePath) Then
                    AppendField(sb, "  分部", c.NodePath)
                End If
                ' The bounds check covers constraints only; evaluations(i) is read on the
                ' precondition, kept by Rerank, that both lists have the candidates' length.
                If constraints IsNot Nothing AndAlso i < constraints.Count AndAlso constraints(i).IsParsed Then
                    sb.Append("  约束解析: ").AppendLine(constraints(i).Display)
                    Dim ev = evaluations(i)
                    If ev IsNot Nothing Then
                        Dim vTxt As String
                        ' Any verdict other than satisfied or violated, including Nothing, is
                        ' shown as unknown.
                        Select Case ev.Verdict
                            Case "satisfied" : vTxt = "✓ 满足"
                            Case "violated" : vTxt = "✗ 违反"
                            Case Else : vTxt = "? 未知"
                        End Select
                        sb.Append("  规格判定: ").Append(vTxt)
                        If Not String.IsNullOrWhiteSpace(ev.Detail) Then
                            sb.Append("（").Append(ev.Detail).Append("）")
                        End If
                        sb.AppendLine()
                    End If
                Else
                    ' An unparsed constraint gets no verdict line, and the model is told to reason
                    ' about that candidate itself.
                    sb.AppendLine("  约束解析: (未识别，请按 CoT 推理判断)")
                End If
            Next
            sb.AppendLine()
            sb.AppendLine("【决策规则（按顺序）】")
            sb.AppendLine("1. 『规格判定: ✓ 满足』的候选 → 优先从中选择；若有多条，综合名称/特征/工艺的贴合度挑最优。")
            sb.AppendLine("2. 『规格判定: ✗ 违反』的候选 → 一律不得选。")
            sb.AppendLine("3. 『规格判定: ? 未知 / 未识别』的候选 → 只有在无『✓ 满足』候选时才可按 CoT 自行推理判断。")
            sb.AppendLine("4. 所有候选均 ✗ → index=0 弃权。")
            sb.AppendLine("请输出 JSON。")
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' Skips null or whitespace values and trims the rest, so empty fields never appear as bare
        ''' labels.
        ''' </summary>
        Private Shared Sub AppendField(sb As System.Text.StringBuilder, label As String, value As String)
            If String.IsNullOrWhiteSpace(value) Then Return
            sb.Append(label).Append(": ").AppendLine(value.Trim())
        End Sub

        ''' <summary>
        ''' The body is assembled by string concatenation, so every string value must pass through
        ''' EscapeJson. Temperature 0.1 keeps replies close to deterministic, and max_tokens 800
        ''' caps the reply length, including the analysis text.
        ''' </summary>
        Private Shared Function BuildRequestJson(model As String,
                                                 systemPrompt As String,
                                                 userPrompt As String) As String
            Dim sb As New System.Text.StringBuilder()
            sb.Append("{")
            sb.Append("""model"":""" & EscapeJson(model) & """,")
            sb.Append("""messages"":[")
            sb.Append("{""role"":""system"",""content"":""" & EscapeJson(systemPrompt) & """},")
            sb.Append("{""role"":""user"",""content"":""" & EscapeJson(userPrompt) & """}")
            sb.Append("],")
            sb.Append("""max_tokens"":800,")
            sb.Append("""temperature"":0.1")
            sb.Append("}")
            Return sb.ToString()
        End Function

        ' ----------------------------------------------------------------
        ' HTTP 调用
        ' ----------------------------------------------------------------
        Private Shared Function PostJson(apiKey As String, body As String) As String
            ' Uses the fixed endpoint, the 30-second timeout and a label for messages; any
            ' exception thrown here reaches the catch in Rerank.
            Return DordeLix.Infrastructure.SiliconFlowApiClient.PostJson(
                apiKey, ApiEndpoint, body, TimeoutMs, "Chat Completion API")
        End Function

        ' ----------------------------------------------------------------
        ' 解析 API 响应与模型文本
        ' ----------------------------------------------------------------

        ''' <summary>
        ''' 从 chat/completions 响应体中提取 choices[0].message.content 字符串。
        ''' content 是转义过的 JSON 字符串，需再反转义一层。
        ''' </summary>
        Private Shared Function ExtractContent(responseJson As String) As String
            ' Takes the first "content" key with a string value; the capture allows escaped
            ' characters such as \" inside the value. No match gives an empty string, which
            ' ParseResponse then rejects for lack of an index.
            Dim m = Regex.Match(responseJson,
                """content""\s*:\s*""((?:\\.|[^""])*)""",
                RegexOptions.Singleline)
            If Not m.Success Then Return ""
            Return UnescapeJsonString(m.Groups(1).Value).Trim()
        End Function

        ''' <summary>
        ''' 反转义 JSON 字符串（仅处理最常见的几种转义）。
        ''' </summary>
        Private Shared Function UnescapeJsonString(raw As String) As String
            If String.IsNullOrEmpty(raw) Then Return ""
            ' An escaped backslash is swapped for a placeholder character first, so the text a\\nb
            ' ends as a, one backslash, n, b rather than a newline. The placeholder becomes a
            ' single backslash at the end.
            Dim unescaped As String = raw _
                .Replace("\\", ChrW(1)) _
                .Replace("\n", vbLf) _
                .Replace("\r", vbCr) _
                .Replace("\t", vbTab) _
                .Replace("\/", "/") _
                .Replace("\""", """")
            unescaped = Regex.Replace(unescaped, "\\u([0-9a-fA-F]{4})",
                Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
            Return unescaped.Replace(ChrW(1), "\")
        End Function

        Private Shared Function ParseResponse(content As String,
                                              candidates As List(Of QuotaCandidate)) As QuotaMatchResult

            ' The model text is not parsed as JSON. Each key is found by its own regex, so key
            ' order does not matter and extra text around the object is passed over.
            Dim idxMatch = Regex.Match(content, """index""\s*:\s*(\d+)")
            Dim confMatch = Regex.Match(content, """confidence""\s*:\s*([\d.]+)")
            Dim reasonMatch = Regex.Match(content, """reason""\s*:\s*""((?:\\.|[^""])*)""")
            Dim analysisMatch = Regex.Match(content, """analysis""\s*:\s*""((?:\\.|[^""])*)""",
                                            RegexOptions.Singleline)

            ' -1 means no index was found. That is not a match, so the reply is reported as a
            ' failure instead of picking a candidate.
            Dim idx As Integer = -1
            ' \d+ captures only digits, so idx stays -1 only when the key is missing. If the
            ' digits overflow Integer, TryParse fails and sets idx to 0, which is then handled as
            ' an abstention.
            If idxMatch.Success Then Integer.TryParse(idxMatch.Groups(1).Value, idx)
            If idx < 0 Then
                Return QuotaMatchResult.Failure("LLM 响应无法解析（未找到 index），建议人工选择")
            End If

            ' A missing confidence defaults to 0.5. A match that is not a valid number, such as a
            ' lone ".", makes TryParse set conf to 0, which counts as an abstention. Values are
            ' then clamped to the range 0 to 1, so 1.3 becomes 1.0.
            Dim conf As Double = 0.5
            If confMatch.Success Then
                Double.TryParse(confMatch.Groups(1).Value,
                                System.Globalization.NumberStyles.Any,
                                System.Globalization.CultureInfo.InvariantCulture,
                                conf)
            End If
            conf = Math.Max(0.0, Math.Min(1.0, conf))

            Dim reason As String = ""
            If reasonMatch.Success Then reason = UnescapeJsonString(reasonMatch.Groups(1).Value)

            Dim analysis As String = ""
            If analysisMatch.Success Then analysis = UnescapeJsonString(analysisMatch.Groups(1).Value)

            ' LLM 弃权：index=0 或 confidence≈0
            Dim isAbstain As Boolean = (idx = 0) OrElse (conf <= 0.001)
            If isAbstain Then
                Dim abstainMsg As String =
                    "LLM 弃权：所有候选的规格档位均不匹配清单需求，建议人工选择"
                If Not String.IsNullOrWhiteSpace(reason) Then
                    abstainMsg &= " — " & reason
                End If
                If Not String.IsNullOrWhiteSpace(analysis) Then
                    abstainMsg &= "（推理：" & TruncateForUi(analysis, 180) & "）"
                End If
                Return QuotaMatchResult.Failure(abstainMsg)
            End If

            If idx < 1 OrElse idx > candidates.Count Then idx = 1

            ' The success reason joins the model's reason and up to 200 characters of analysis
            ' with a separator; when the reason is empty, only the analysis part remains.
            Dim combinedReason As String = reason
            If Not String.IsNullOrWhiteSpace(analysis) Then
                If combinedReason.Length > 0 Then combinedReason &= " ｜ "
                combinedReason &= "推理：" & TruncateForUi(analysis, 200)
            End If

            ' idx - 1 turns the model's 1-based index into the list position.
            Return New QuotaMatchResult With {
                .IsSuccess = True,
                .BestCandidate = candidates(idx - 1),
                .Confidence = conf,
                .Reason = combinedReason}
        End Function

        Private Shared Function TruncateForUi(s As String, maxLen As Integer) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' 清理换行，避免 MessageBox 太难看
            Dim oneLine As String = s.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
            ' For example, 250 characters with maxLen 200 return the first 200 plus an ellipsis,
            ' while exactly 200 characters are returned unchanged.
            If oneLine.Length <= maxLen Then Return oneLine
            Return oneLine.Substring(0, maxLen) & "…"
        End Function

        Private Shared Function EscapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Backslashes are doubled first, so the backslashes added by the later replacements
            ' are not doubled again.
            Dim escaped As String = s _
                .Replace("\", "\\") _
                .Replace("""", "\""") _
                .Replace(vbCr, "\r") _
                .Replace(vbLf, "\n") _
                .Replace(vbTab, "\t")
            Return Regex.Replace(escaped, "[\x00-\x1F]",
                Function(c) "\u" & AscW(c.Value(0)).ToString("x4", System.Globalization.CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' 把 Nullable(Double) 格式化为 <c>"2.2"</c> 形式；
        ''' 空值返回 <c>"-"</c>。供 PipelineTracer 显示规格解析结果。
        ''' </summary>
        Private Shared Function NullableToString(v As Double?) As String
            If Not v.HasValue Then Return "-"
            ' The format 0.## drops trailing zeros and rounds to two decimals, so 2.20 prints as
            ' 2.2 and 1640 as 1640. It uses the current culture's decimal separator.
            Return v.Value.ToString("0.##")
        End Function

        ''' <summary>
        ''' 把约束评估结果渲染成多行文本，供面板展示"每条候选通过 / 违反规则"。
        ''' </summary>
        Private Shared Function DumpEvaluations(candidates As List(Of QuotaCandidate),
                                                constraints As List(Of SpecConstraintEngine.SpecConstraint),
                                                evaluations As List(Of SpecConstraintEngine.EvaluationResult)) As String
            ' A null candidate, or a constraint or evaluation list shorter than the candidates, is
            ' shown as blank text, as (未识别) or with no verdict line instead of throwing. Numbers
            ' are 1-based and padded to two characters.
            If candidates Is Nothing OrElse candidates.Count = 0 Then Return "(无候选)"
            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 0 To candidates.Count - 1
                Dim c = candidates(i)
                Dim cst = If(i < constraints.Count, constraints(i), Nothing)
                Dim ev = If(i < evaluations.Count, evaluations(i), Nothing)
                sb.Append((i + 1).ToString().PadLeft(2)).Append(". ")
                sb.Append(If(c Is Nothing, "", If(c.Name, "")))
                If c IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(c.Spec) Then
                    sb.Append(" [").Append(c.Spec).Append("]")
                End If
                sb.AppendLine()
                If cst IsNot Nothing AndAlso cst.IsParsed Then
                    sb.Append("     约束: ").AppendLine(cst.Display)
                Else
                    sb.AppendLine("     约束: (未识别)")
                End If
                If ev IsNot Nothing Then
                    Dim vTxt As String
                    Select Case ev.Verdict
                        Case "satisfied" : vTxt = "✓ 满足"
                        Case "violated" : vTxt = "✗ 违反"
                        Case Else : vTxt = "? 未知"
                    End Select
                    sb.Append("     判定: ").Append(vTxt)
                    If Not String.IsNullOrWhiteSpace(ev.Detail) Then
                        sb.Append("（").Append(ev.Detail).Append("）")
                    End If
                    sb.AppendLine()
                End If
            Next
            Return sb.ToString().TrimEnd()
        End Function
    End Class

End Namespace
