' Matches one bill line to an enterprise quota item by narrowing the knowledge-base pool in
' stages. The stages are a rule precheck, a local character-bigram Dice score with an optional
' unit filter, optional embedding-vector blending, optional cross-encoder reordering, then a
' cached or fresh chat-model verdict. Match drives the whole flow, and each stage hands its
' ordered candidate list to the next. LexicalScore, written onto the candidate objects in the
' first stage, is read later by the vector blend and by the trace dump. A failure in the vector or
' reordering stage is caught, and matching continues with the previous order instead.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Cost.知识库.AI成本测算.Diagnostics

Namespace 知识库.AI成本测算

    ' ===============================================================
    '  外层漏斗：规则预检 → 粗筛 → 精排 → 缓存 → 大模型判定
    '  ---------------------------------------------------------------
    '  L1 字面粗筛：字符 bigram Dice 相似度 + 单位强过滤（完全本地）
    '  L2 语义召回：硅基流动 embedding 向量余弦 + 字面分混合（向量按内容指纹缓存）
    '  L3 BGE Reranker 精排（可选）
    '  缓存命中则直接返回，否则交给 SiliconFlowReranker 做最终判定
    ' ===============================================================
    Friend NotInheritable Class QuotaMatchPipeline

        ''' <summary>
        ''' The private constructor stops instantiation, so every member is used through the class
        ''' itself.
        ''' </summary>
        Private Sub New()
        End Sub

        ' ============================================================
        '  新签名：以完整 BillRow 为入参
        '  ---------------------------------------------------------------
        '  旧签名把 description 扔给 Reranker，导致 Spec 与单位都用不上；
        '  造价最硬的约束——单位（m/m²/m³ 等）——只能由 L1 做强过滤。
        ' ============================================================
        Public Shared Function Match(billRow As BillRow, settings As AiMatchSettings) As QuotaMatchResult
            ' Null inputs return a failure result rather than throwing, so callers always receive
            ' a QuotaMatchResult.
            If billRow Is Nothing Then Return QuotaMatchResult.Failure("清单行为空")
            If settings Is Nothing Then Return QuotaMatchResult.Failure("未提供匹配配置")

            Dim pool = QuotaIndexStore.GetFilteredCandidates(settings)
            ' When source files are ticked but yield nothing, a different message is returned than
            ' when the knowledge base itself is empty.
            If pool Is Nothing OrElse pool.Count = 0 Then
                ' 如果是用户把所有 Sheet/知识库源都关掉了，给一条更友好的诊断
                If settings.EnabledSourceFiles IsNot Nothing AndAlso settings.EnabledSourceFiles.Count > 0 Then
                    Return QuotaMatchResult.Failure("已勾选的数据来源文件没有任何可用定额；请在面板上调整『参与匹配的数据来源』。")
                End If
                Return QuotaMatchResult.Failure("知识库为空，请先在 知识库 中导入企业定额。")
            End If

            Dim workingPool = pool
            ' A unique match or a failure from the precheck ends matching here. A filtered pool
            ' replaces the working pool only if it is non-empty; otherwise the full pool is kept.
            Dim precheck = RuleMatchEngine.TryPrecheck(billRow, pool)
            If precheck IsNot Nothing Then
                Select Case precheck.Outcome
                    Case RuleMatchEngine.RulePrecheckOutcome.UniqueMatch,
                         RuleMatchEngine.RulePrecheckOutcome.Failure
                        Return precheck.MatchResult
                    Case RuleMatchEngine.RulePrecheckOutcome.FilteredCandidates
                        If precheck.CandidatePool IsNot Nothing AndAlso precheck.CandidatePool.Count > 0 Then
                            workingPool = precheck.CandidatePool
                        End If
                End Select
            End If

            ' A TopK of zero or less falls back to 10.
            Dim topK = If(settings.TopK > 0, settings.TopK, 10)
            ' 开启 L2 语义召回时，先扩大一个 L1 池，避免同义/变形名称被字面阈值提前截断；
            ' 未开启时仍严格保持友商估算结构：L1 只取最终 TopK 条给大模型。
            Dim lexicalRetrieveK = If(settings.UseSemanticRetrieval,
                                      Math.Max(topK, If(settings.LexicalPoolSize > 0, settings.LexicalPoolSize, 30)),
                                      topK)
            Dim l1 = LexicalRetrieve(billRow, workingPool, settings, lexicalRetrieveK)
            If PipelineTracer.IsEnabled Then PipelineTracer.LogCurrent("L1", $"字面召回 {l1.Count} 条（池大小 {workingPool.Count}）", DumpCandidates(l1))
            ' An empty L1 result is returned as a failure flagged for manual review, and no API
            ' call is made.
            If l1.Count = 0 Then
                Dim failure = QuotaMatchResult.Failure("字面检索未命中任何候选（可能是单位不匹配）。")
                failure.Candidates = l1
                failure.NeedsManualReview = True
                Return failure
            End If

            Dim candidatesForReranker = l1
            ' ---------- L2 向量检索 ----------
            If settings.UseSemanticRetrieval Then
                Try
                    ' SemanticRerank throws when there is no API key or no query vector. The catch
                    ' below then falls back to the first topK items of L1, which are already
                    ' sorted by lexical score.
                    candidatesForReranker = SemanticRerank(billRow, l1, settings, topK)
                    If PipelineTracer.IsEnabled Then PipelineTracer.LogCurrent("L2", $"语义向量重排 → {candidatesForReranker.Count} 条", DumpCandidates(candidatesForReranker))
                Catch ex As Exception
                    ' 向量检索失败（如未配置 embedding、API 余额耗尽）时，降级到字面 Top
                    If l1.Count > topK Then candidatesForReranker = l1.GetRange(0, topK) Else candidatesForReranker = l1
                    PipelineTracer.LogCurrent("L2", $"语义召回失败，回退 L1 Top{topK}", ex.GetType().Name & ": " & ex.Message)
                End Try
            Else
                ' 用户可关闭 L2，仅保留 L1 字面预筛（相当于友商的 TopK 行为）
                If candidatesForReranker.Count > topK Then
                    candidatesForReranker = candidatesForReranker.GetRange(0, topK)
                End If
            End If

            ' ---------- L3 精排 ----------
            ' settings.UseReranker 为 True 时启用 BGE 精排；设为 False 可完全跳过。
            If settings.UseReranker AndAlso candidatesForReranker.Count > 1 Then
                Try
                    candidatesForReranker = BgeRerank(billRow, candidatesForReranker, settings, topK)
                    If PipelineTracer.IsEnabled Then PipelineTracer.LogCurrent("L3", $"BGE 精排 → {candidatesForReranker.Count} 条", DumpCandidates(candidatesForReranker))
                Catch ex As Exception
                    ' BGE 失败时降级到 L2 顺序，不中断匹配
                    PipelineTracer.LogCurrent("L3", "Rerank 失败，沿用 L2 顺序", ex.GetType().Name & ": " & ex.Message)
                End Try
            End If

            ' ---------- AI 判定缓存 ----------
            ' 按 (模型, 清单描述, 候选指纹列表) 生成稳定 key，导入同一份 Excel 时秒级命中。
            Dim candidateHashes As New List(Of String)
            ' The cache key depends on the candidates' content hashes in their current order. A
            ' different order or set of candidates therefore produces a different key.
            For Each item In candidatesForReranker
                candidateHashes.Add(QuotaVectorStore.ComputeContentHash(item))
            Next
            Dim cacheKey = AiJudgmentCache.ComputeKey(settings.ChatModel, billRow.Description, candidateHashes)
            Dim hit As New AiJudgmentCache.Entry
            If AiJudgmentCache.TryGet(cacheKey, hit) Then
                ' A cached verdict is used only if its best hash still matches one of the current
                ' candidates. Otherwise control falls through to a fresh model call.
                Dim cachedBest = FindCandidateByHash(candidatesForReranker, hit.BestHash)
                If cachedBest IsNot Nothing Then
                    Dim cachedResult As New QuotaMatchResult With {
                        .IsSuccess = True,
                        .BestCandidate = cachedBest,
                        .Confidence = hit.Confidence,
                        .Reason = hit.Reason & " (cache)",
                        .Candidates = candidatesForReranker,
                        .IsFromCache = True
                    }
                    ' Confidence restored from the cache is rechecked against the current
                    ' threshold, so changing the threshold affects cached results too.
                    cachedResult.NeedsManualReview = cachedResult.Confidence < settings.ConfidenceThreshold
                    If PipelineTracer.IsEnabled Then PipelineTracer.LogCurrent("Cache", $"命中缓存 conf={hit.Confidence:0.00}", $"Key: {cacheKey}" & vbCrLf & $"Reason: {hit.Reason}")
                    Return cachedResult
                End If
            End If

            ' ---------- 大模型最终判定 ----------
            Dim result = SiliconFlowReranker.Rerank(billRow, candidatesForReranker,
                                                    settings.ApiKey, settings.ChatModel)
            ' A null model reply becomes a failure result, so the rest of the method can read
            ' result safely.
            If result Is Nothing Then
                result = QuotaMatchResult.Failure("Reranker 返回空结果")
            End If
            ' 候选列表回填到结果里，方便 UI 展示所有待选项
            result.Candidates = candidatesForReranker

            ' Manual review is flagged on any failure, a missing best candidate, or confidence
            ' below the threshold.
            result.NeedsManualReview = Not result.IsSuccess OrElse
                                       result.BestCandidate Is Nothing OrElse
                                       result.Confidence < settings.ConfidenceThreshold

            ' ---------- 把成功判定写入 Cache，供下一次导入直接命中 ----------
            If result.IsSuccess AndAlso result.BestCandidate IsNot Nothing Then
                ' Only successful verdicts with a best candidate are cached. Any error while
                ' saving is swallowed, so the result is still returned.
                Try
                    Dim entry As New AiJudgmentCache.Entry With {
                        .BestHash = QuotaVectorStore.ComputeContentHash(result.BestCandidate),
                        .Confidence = result.Confidence,
                        .Reason = If(result.Reason, "")
                    }
                    AiJudgmentCache.Save(cacheKey, entry)
                Catch
                    ' cache 失败不影响主流程
                End Try
            End If

            Return result
        End Function

        ' 兼容老调用点：只传描述的情况下，构造一个最小化 BillRow
        Public Shared Function Match(description As String, settings As AiMatchSettings) As QuotaMatchResult
            ' Only Name is filled in, so Unit and Spec are empty. The unit filter and the spec
            ' bonus therefore never apply on this path.
            Return Match(New BillRow With {.Name = If(description, "")}, settings)
        End Function

        ' 根据 candidate 指纹从列表中反查原始候选项，用于从缓存还原 BestCandidate
        Private Shared Function FindCandidateByHash(candidates As List(Of QuotaCandidate), hash As String) As QuotaCandidate
            ' Returns the first candidate whose content hash equals the given one exactly (ordinal
            ' comparison). It returns Nothing for a blank hash or when nothing matches.
            If String.IsNullOrWhiteSpace(hash) OrElse candidates Is Nothing Then Return Nothing
            For Each candidate In candidates
                If String.Equals(QuotaVectorStore.ComputeContentHash(candidate), hash, StringComparison.Ordinal) Then
                    Return candidate
                End If
            Next
            Return Nothing
        End Function

        ' ============================================================
        '  L1：字面粗筛（完全本地，无 API）
        '  ---------------------------------------------------------------
        '  关注点：粗筛必须极速、可以召回过多，精排由下一层完成。
        '  - 使用 Char-bigram Dice 相似度：对中文极其高效，对缩写(DN32)、单位(m2/㎡) 敏感，
        '    但不会被英文子词 split 误导到完全不同的候选项上。
        '  - 单位强过滤：开启 EnforceUnitMatch 时，只保留与 billRow.Unit 的归一化值一致的候选。
        '    Unit 是造价里最严肃的一条边界：清单单位为 m，就不能塞一条 m² 的定额上去。
        '  返回按 LexicalScore 降序的前 topK 个候选。
        ' ============================================================
        Private Shared Function LexicalRetrieve(billRow As BillRow,
                                                pool As List(Of QuotaCandidate),
                                                settings As AiMatchSettings,
                                                topK As Integer) As List(Of QuotaCandidate)
            Dim queryText = billRow.SearchText
            Dim queryGrams = CharBigrams(queryText)
            ' A query with no usable text yields an empty list, which Match reports as a lexical
            ' miss.
            If queryGrams.Count = 0 Then Return New List(Of QuotaCandidate)

            Dim queryUnit = NormalizeUnit(billRow.Unit)
            ' The unit filter applies only when enforcement is on and the bill row has a unit.
            ' Candidates with a blank unit still pass the filter.
            Dim strictUnit = settings.EnforceUnitMatch AndAlso Not String.IsNullOrWhiteSpace(queryUnit)

            Dim scored As New List(Of QuotaCandidate)
            For Each item In pool
                If strictUnit Then
                    Dim itemUnit = NormalizeUnit(item.Unit)
                    ' Both units are compared after NormalizeUnit, so "㎡" on one side and "平方米" on
                    ' the other both become "m2" and match.
                    If Not String.IsNullOrWhiteSpace(itemUnit) AndAlso Not String.Equals(itemUnit, queryUnit, StringComparison.Ordinal) Then
                        Continue For
                    End If
                End If

                Dim itemText = BuildCandidateText(item)
                Dim itemGrams = CharBigrams(itemText)
                If itemGrams.Count = 0 Then Continue For

                Dim inter As Integer = 0
                For Each g In queryGrams
                    If itemGrams.Contains(g) Then inter += 1
                Next
                ' Candidates sharing no bigram with the query are dropped instead of being kept
                ' with a zero score.
                If inter = 0 Then Continue For

                ' Dice score is 2·shared/(|query|+|item|). For example, query "钢管" has bigrams
                ' {钢管} and item "钢管安装" has {钢管, 管安, 安装}. One bigram is shared, so the score is
                ' 2·1/(1+3) = 0.5.
                Dim score = (2.0 * inter) / (queryGrams.Count + itemGrams.Count)

                If Not String.IsNullOrWhiteSpace(billRow.Spec) AndAlso Not String.IsNullOrWhiteSpace(itemText) Then
                    If itemText.IndexOf(billRow.Spec.Trim(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' The spec bonus can lift the score above 1. For example, 0.5 becomes 0.65
                        ' when the trimmed spec appears in the candidate text, ignoring case.
                        score += 0.15
                    End If
                End If

                ' The score is written onto the candidate object itself, and L2 and DumpCandidates
                ' later read it from there.
                item.LexicalScore = score
                scored.Add(item)
            Next

            ' The list is sorted by descending score, so truncating it keeps the best topK.
            scored.Sort(Function(a, b) b.LexicalScore.CompareTo(a.LexicalScore))
            If scored.Count > topK Then scored = scored.GetRange(0, topK)
            Return scored
        End Function

        ' ============================================================
        '  L2：语义向量重排
        '  ---------------------------------------------------------------
        '  - 候选按字段开关拼出向量文本，以内容指纹从本地向量库批量读取
        '  - 未命中的候选一次性批量调用 embedding，并写回向量库
        '  - query 向量与候选向量做余弦相似度，再与字面分按权重混合
        ' ============================================================
        Private Shared Function SemanticRerank(billRow As BillRow,
                                               l1 As List(Of QuotaCandidate),
                                               settings As AiMatchSettings,
                                               topK As Integer) As List(Of QuotaCandidate)
            If l1 Is Nothing OrElse l1.Count = 0 Then Return New List(Of QuotaCandidate)

            ' Throwing here lets Match catch the error and fall back to L1 order.
            If String.IsNullOrWhiteSpace(settings.ApiKey) Then Throw New InvalidOperationException("未配置硅基流动 API Key")

            ' A blank embedding model setting falls back to a fixed default model name.
            Dim embeddingModel = If(String.IsNullOrWhiteSpace(settings.EmbeddingModel), "BAAI/bge-m3", settings.EmbeddingModel)

            ' 候选向量文本与内容指纹一一对应
            Dim hashes As New List(Of String)(l1.Count)
            Dim texts As New List(Of String)(l1.Count)
            For Each candidate In l1
                ' These hashes come from the vector text, not from ComputeContentHash. Changing
                ' which fields are selected therefore changes the hash and forces new embeddings.
                Dim vectorText = QuotaVectorTextBuilder.BuildCandidateVectorText(candidate, settings)
                Dim contentHash = QuotaVectorStore.ComputeVectorContentHash(vectorText)
                hashes.Add(contentHash)
                texts.Add(vectorText)
            Next

            Dim vectors = QuotaVectorStore.LoadMany(hashes, embeddingModel)

            ' 向量库未命中的候选，去重后一次批量补算
            Dim missingHashes As New List(Of String)
            Dim missingTexts As New List(Of String)
            For i = 0 To l1.Count - 1
                Dim contentHash = hashes(i)
                ' Duplicate vector texts are embedded only once, because the hash is checked
                ' against the missing list before it is added.
                If Not vectors.ContainsKey(contentHash) AndAlso Not missingHashes.Contains(contentHash) Then
                    missingHashes.Add(contentHash)
                    missingTexts.Add(texts(i))
                End If
            Next

            If missingHashes.Count > 0 Then
                Dim embedded = SiliconFlowEmbedder.EmbedBatch(settings.ApiKey, embeddingModel, missingTexts)
                ' Results are used only when the batch returns exactly one vector per request.
                ' Otherwise nothing is stored, and those candidates have no vector below.
                If embedded IsNot Nothing AndAlso embedded.Count = missingHashes.Count Then
                    Dim toSave As New List(Of KeyValuePair(Of String, Single()))
                    For i = 0 To missingHashes.Count - 1
                        If embedded(i) IsNot Nothing AndAlso embedded(i).Length > 0 Then
                            vectors(missingHashes(i)) = embedded(i)
                            toSave.Add(New KeyValuePair(Of String, Single())(missingHashes(i), embedded(i)))
                        End If
                    Next
                    If toSave.Count > 0 Then
                        Try
                            QuotaVectorStore.SaveMany(toSave, embeddingModel)
                        Catch
                            ' 向量落库失败不影响本次排序
                        End Try
                    End If
                End If
            End If

            Dim queryText = BuildQueryText(billRow)
            Dim queryVec = SiliconFlowEmbedder.Embed(settings.ApiKey, embeddingModel, queryText)
            ' An empty query vector throws, which triggers the L1 fallback in Match.
            If queryVec Is Nothing OrElse queryVec.Length = 0 Then Throw New InvalidOperationException("未能生成查询向量")

            ' The lexical weight is clamped to the range 0 to 1, and the vector weight is whatever
            ' remains. For example, with a weight of 0.3, a lexical score of 0.5 and a cosine of
            ' 0.8, the final score is 0.3·0.5 + 0.7·0.8 = 0.71.
            Dim lexW = Math.Max(0.0, Math.Min(1.0, settings.LexicalWeight))
            Dim vecW = 1.0 - lexW
            Dim scored As New List(Of Tuple(Of Double, QuotaCandidate))

            For i = 0 To l1.Count - 1
                Dim candidate = l1(i)
                Dim vec As Single() = Nothing
                ' Candidates that still have no vector are left out of the result, so L2 can
                ' return fewer than topK items.
                If vectors.TryGetValue(hashes(i), vec) AndAlso vec IsNot Nothing Then
                    Dim vecScore As Double
                    vecScore = CosineSimilarity(queryVec, vec)

                    Dim finalScore = lexW * candidate.LexicalScore + vecW * vecScore
                    scored.Add(Tuple.Create(finalScore, candidate))
                End If
            Next

            scored.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
            Dim result As New List(Of QuotaCandidate)
            For i = 0 To Math.Min(topK, scored.Count) - 1
                result.Add(scored(i).Item2)
            Next
            Return result
        End Function

        ' ============================================================
        '  L3：BGE Reranker 精排
        '  ---------------------------------------------------------------
        '  与 chat 级 Reranker 最大的区别：它是 cross-encoder，BGE 看到 (query, doc) 成对文本而非孤立打分，
        '  能捕获"预应力混凝土 管桩" vs "实心方桩"这种语义细微差异。
        ' ============================================================
        Private Shared Function BgeRerank(billRow As BillRow,
                                          candidates As List(Of QuotaCandidate),
                                          settings As AiMatchSettings,
                                          topK As Integer) As List(Of QuotaCandidate)
            ' The API is asked for at most min(topK, count) hits. Its returned indexes refer to
            ' positions in docs, which match the order of candidates.
            If candidates Is Nothing OrElse candidates.Count = 0 Then Return candidates
            If String.IsNullOrWhiteSpace(settings.ApiKey) Then Throw New InvalidOperationException("未配置硅基流动 API Key")

            Dim docs As New List(Of String)(candidates.Count)
            For Each c In candidates
                docs.Add(BuildCandidateText(c))
            Next

            Dim hits = SiliconFlowRerankClient.Rerank(settings.ApiKey,
                                                      settings.RerankModel,
                                                      BuildQueryText(billRow),
                                                      docs,
                                                      Math.Min(topK, candidates.Count))
            If hits Is Nothing OrElse hits.Count = 0 Then Return candidates

            ' API 已按 relevance_score 降序返回，这里按 Index 取对应候选
            Dim reordered As New List(Of QuotaCandidate)
            For Each h In hits
                ' Indexes outside the list are ignored. If none are valid, the incoming order is
                ' returned unchanged.
                If h.Index >= 0 AndAlso h.Index < candidates.Count Then
                    reordered.Add(candidates(h.Index))
                    If reordered.Count >= topK Then Exit For
                End If
            Next
            If reordered.Count = 0 Then Return candidates
            Return reordered
        End Function

        ' ============================================================
        '  查询/候选的文本拼接（向量/语义用）
        '  ---------------------------------------------------------------
        '  查询用 BillRow 的 Name + Feature + 规格 + 单位；候选用  候选项.Name + Spec + Remark + NodePath
        '  NodePath：定额映射路径作为语义补充。审核时原样展示；语义层把父级编号也拼进去。
        '  估算类企业库常见：主名称是"成套供水设备"，父级"b18c 稳流调蓄减压设备安装" 决定安装类别，
        '  单靠名称匹配会把它打到"管道架设"之类完全不相关的地方。
        ' ============================================================
        Private Shared Function BuildQueryText(billRow As BillRow) As String
            ' Spec and unit carry text labels, so the embedding and reranking models see them as
            ' labelled attributes.
            Dim sb As New StringBuilder()
            sb.Append(If(billRow.Name, ""))
            If Not String.IsNullOrWhiteSpace(billRow.Feature) Then sb.Append(" ").Append(billRow.Feature)
            If Not String.IsNullOrWhiteSpace(billRow.Spec) Then sb.Append(" 规格:").Append(billRow.Spec)
            If Not String.IsNullOrWhiteSpace(billRow.Unit) Then sb.Append(" 单位:").Append(billRow.Unit)
            Return sb.ToString()
        End Function

        Private Shared Function CosineSimilarity(a As Single(), b As Single()) As Double
            If a Is Nothing OrElse b Is Nothing Then Return 0
            ' Only the shorter length of the two vectors is compared. A zero-length vector or a
            ' zero norm gives 0 instead of dividing by zero.
            Dim n = Math.Min(a.Length, b.Length)
            If n = 0 Then Return 0
            Dim dot As Double = 0
            Dim na As Double = 0, nb As Double = 0
            For i = 0 To n - 1
                dot += CType(a(i), Double) * CType(b(i), Double)
                na += CType(a(i), Double) * CType(a(i), Double)
                nb += CType(b(i), Double) * CType(b(i), Double)
            Next
            If na <= 0 OrElse nb <= 0 Then Return 0
            Return dot / (Math.Sqrt(na) * Math.Sqrt(nb))
        End Function

        ''' <summary>
        ''' The same text is used for L1 bigrams and for L3 documents, so NodePath affects both
        ''' lexical scoring and reranking.
        ''' </summary>
        Private Shared Function BuildCandidateText(c As QuotaCandidate) As String
            Dim sb As New StringBuilder()
            sb.Append(If(c.Name, ""))
            If Not String.IsNullOrWhiteSpace(c.Spec) Then sb.Append(" ").Append(c.Spec)
            If Not String.IsNullOrWhiteSpace(c.Remark) Then sb.Append(" ").Append(c.Remark)
            If Not String.IsNullOrWhiteSpace(c.NodePath) Then sb.Append(" ").Append(c.NodePath)
            Return sb.ToString()
        End Function

        ' Char-bigram 的 token 提取：把字符串两两相邻作为 token，跨多词的场景(英数字混杂)已使用。
        Private Shared Function CharBigrams(text As String) As HashSet(Of String)
            ' Whitespace is removed and text is lowercased before pairing. For example, "DN 32"
            ' becomes "dn32" with bigrams {dn, n3, 32}. A one-character text becomes a single
            ' token on its own.
            Dim [set] As New HashSet(Of String)(StringComparer.Ordinal)
            If String.IsNullOrWhiteSpace(text) Then Return [set]
            Dim s = Normalize(text)
            If s.Length < 2 Then
                If s.Length = 1 Then [set].Add(s)
                Return [set]
            End If
            For i = 0 To s.Length - 2
                [set].Add(s.Substring(i, 2))
            Next
            Return [set]
        End Function

        Private Shared Function Normalize(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Dim sb As New StringBuilder(s.Length)
            For Each ch In s
                If Not Char.IsWhiteSpace(ch) Then sb.Append(Char.ToLowerInvariant(ch))
            Next
            Return sb.ToString()
        End Function

        ' 单位归一化：用于强过滤与模糊匹配。
        ' 造价清单的单位常见写法混乱（"M"、"米"、"㎡"、"平方米"）。
        ' 归一化后：统一到小写、把常见别名映射掉。这里仅做最常见的别名归一，不做猜测。
        Private Shared Function NormalizeUnit(u As String) As String
            If String.IsNullOrWhiteSpace(u) Then Return ""
            Dim x = u.Trim().ToLowerInvariant()
            ' The two-character forms are replaced before the lone "米", otherwise "平方米" would turn
            ' into "平方m" and never reach "m2".
            x = x.Replace("平方米", "m2").Replace("㎡", "m2").Replace("m²", "m2")
            x = x.Replace("立方米", "m3").Replace("㎥", "m3").Replace("m³", "m3")
            x = x.Replace("千克", "kg").Replace("公斤", "kg").Replace("吨", "t")
            x = x.Replace("米", "m")
            Return x
        End Function

        ' 漏斗每层完成后落诊断：把候选项一次性 dump 到文本块，避免污染主消息流。
        ' 限制输出在 30 条以内，避免 L1 池子过大把窗口刷爆。
        Private Shared Function DumpCandidates(list As List(Of QuotaCandidate)) As String
            ' At most 30 lines are written, numbered and right-aligned to width 2. A final note
            ' gives how many items were left out.
            If list Is Nothing OrElse list.Count = 0 Then Return "(空)"
            Dim sb As New System.Text.StringBuilder()
            Dim top = Math.Min(list.Count, 30)
            For i = 0 To top - 1
                Dim c = list(i)
                sb.Append((i + 1).ToString().PadLeft(2)).Append(". ")
                If c Is Nothing Then
                    sb.AppendLine("(null)")
                Else
                    sb.Append("lex=").Append(c.LexicalScore.ToString("0.000"))
                    sb.Append(" | ").Append(If(c.Name, ""))
                    If Not String.IsNullOrWhiteSpace(c.Spec) Then sb.Append(" [").Append(c.Spec).Append("]")
                    If Not String.IsNullOrWhiteSpace(c.Unit) Then sb.Append(" ").Append(c.Unit)
                    sb.AppendLine()
                End If
            Next
            If list.Count > top Then sb.Append("…（省略 ").Append(list.Count - top).AppendLine(" 条）")
            Return sb.ToString().TrimEnd()
        End Function

    End Class

End Namespace
