' Retrieves the knowledge-base candidates most relevant to a question. Search converts the global
' settings and loads the filtered pool from QuotaIndexStore. It then takes one of two paths. One
' feeds terms from LlmQueryRewriteService to FuzzyMatchRankService. The other runs a local
' character-and-term lexical recall, whose hits may be re-scored by embedding similarity and then
' reordered by a remote rerank model. Each later stage falls back to the previous ordering when it
' fails or yields nothing, and the list is cut to TopK in a RagSearchResult with counts and
' warnings.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cost.DordeLix.Settings
Imports Cost.知识库.AI成本测算

Namespace DordeLix.Rag
    ''' <summary>
    ''' 桌面大模型 RAG 检索入口：默认使用 LLM 改写 -> 模糊匹配。
    ''' 开启语义检索时使用关键词召回 -> 向量检索 -> Rerank。
    ''' </summary>
    Public NotInheritable Class RagSearchService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The id is derived from the candidate's content by QuotaVectorStore, so two candidates
        ''' with identical content get the same id.
        ''' </summary>
        Public Shared Function GetCandidateId(candidate As QuotaCandidate) As String
            Return QuotaVectorStore.ComputeContentHash(candidate)
        End Function

        Public Shared Function Search(question As String, settings As AiGlobalSettings) As RagSearchResult
            Dim result As New RagSearchResult()
            If settings Is Nothing Then
                settings = New AiGlobalSettings()
            End If
            ' A TopK below 1 is raised to 1, so a search that matches anything returns at least
            ' one candidate.
            Dim finalTopK As Integer = Math.Max(1, settings.TopK)
            Dim aiSettings = BuildCompatibleSettings(settings)
            Dim pool As List(Of QuotaCandidate) = QuotaIndexStore.GetFilteredCandidates(aiSettings)
            If pool Is Nothing OrElse pool.Count = 0 Then
                result.Warning = "知识库为空或当前向量化范围没有可用条目。"
                Return result
            End If
            ' Both pipelines receive this same result object and fill in their own stage counts
            ' and warning.
            result.CandidatePoolCount = pool.Count

            If settings.UseSemanticRetrieval Then
                Return SearchWithSemanticPipeline(question, settings, aiSettings, pool, result, finalTopK)
            End If
            Return SearchWithFuzzyMatchPipeline(question, settings, pool, result, finalTopK)
        End Function

        Private Shared Function SearchWithFuzzyMatchPipeline(question As String, settings As AiGlobalSettings, pool As List(Of QuotaCandidate), result As RagSearchResult, finalTopK As Integer) As RagSearchResult
            Dim rewrite As QueryRewriteResult = LlmQueryRewriteService.Rewrite(question, settings.ApiKey, settings.ChatModel)
            result.UsedLlmRewrite = rewrite.UsedLlmRewrite
            result.RewriteElapsedMs = rewrite.ElapsedMs
            result.RewrittenSearchTerms = rewrite.AllSearchTerms
            Dim searchTerms As List(Of String) = rewrite.AllSearchTerms
            If searchTerms.Count = 0 Then
                result.Warning = "无法从问题中提取有效关键词。"
                Return result
            End If

            ' The pool size is at least TopK and defaults to 30 when LexicalPoolSize is zero or
            ' negative. For example, TopK 5 with size 0 gives 30, and TopK 50 with size 20 gives
            ' 50.
            Dim boundedPool As Integer = Math.Max(finalTopK, If(settings.LexicalPoolSize > 0, settings.LexicalPoolSize, 30))
            Dim fuzzyHits As List(Of FuzzyMatchRankService.FuzzyMatchHit) = FuzzyMatchRankService.Search(searchTerms, question, pool, boundedPool)
            result.FuzzyMatchHitCount = fuzzyHits.Count

            If fuzzyHits.Count = 0 Then
                ' The warning lists the rewritten terms only when the LLM rewrite was actually
                ' used.
                result.Warning = "知识库候选池有 " & result.CandidatePoolCount.ToString() &
                    " 条，模糊匹配未命中" & If(rewrite.UsedLlmRewrite, "（已通过 LLM 改写，搜索词：" & String.Join("、", searchTerms.ToArray()) & "）。", "。")
                Return result
            End If

            ' Hits keep the fuzzy-rank order. Null candidates are dropped before the cut to TopK,
            ' and LexicalHitCount then reports the number kept.
            Dim finalCandidates As New List(Of QuotaCandidate)()
            For Each hit As FuzzyMatchRankService.FuzzyMatchHit In fuzzyHits
                If hit.Candidate IsNot Nothing Then
                    finalCandidates.Add(hit.Candidate)
                End If
            Next
            If finalCandidates.Count > finalTopK Then
                finalCandidates = finalCandidates.GetRange(0, finalTopK)
            End If
            result.LexicalHitCount = finalCandidates.Count
            result.Candidates = finalCandidates
            Return result
        End Function

        Private Shared Function SearchWithSemanticPipeline(question As String, settings As AiGlobalSettings, aiSettings As AiMatchSettings,
                                                           pool As List(Of QuotaCandidate), result As RagSearchResult, finalTopK As Integer) As RagSearchResult
            ' The lexical stage keeps up to this many candidates, giving the vector stage more
            ' than TopK to choose from.
            Dim boundedPool As Integer = Math.Max(finalTopK, If(settings.LexicalPoolSize > 0, settings.LexicalPoolSize, 30))
            Dim lexicalCandidates As List(Of QuotaCandidate) = LexicalRetrieve(question, pool, boundedPool)
            result.LexicalHitCount = lexicalCandidates.Count

            If lexicalCandidates.Count = 0 Then
                result.Warning = "知识库候选池有 " & result.CandidatePoolCount.ToString() & " 条，但关键词召回未命中。"
                Return result
            End If

            Dim finalCandidates As List(Of QuotaCandidate) = lexicalCandidates
            ' Without an API key, the vector stage is skipped and the lexical order is simply cut
            ' to TopK. If SemanticRerank throws, finalCandidates still holds the lexical list
            ' because the assignment never happened, so that list is trimmed and used instead.
            If Not String.IsNullOrWhiteSpace(settings.ApiKey) Then
                Try
                    finalCandidates = SemanticRerank(question, lexicalCandidates, aiSettings, finalTopK)
                    result.UsedSemanticRetrieval = True
                Catch ex As Exception
                    result.Warning = "向量检索失败，已回退关键词检索：" & ex.Message
                    If finalCandidates.Count > finalTopK Then
                        finalCandidates = finalCandidates.GetRange(0, finalTopK)
                    End If
                End Try
            ElseIf finalCandidates.Count > finalTopK Then
                finalCandidates = finalCandidates.GetRange(0, finalTopK)
            End If

            ' Reranking needs an API key and at least two candidates, since a single candidate has
            ' nothing to reorder.
            If settings.UseReranker AndAlso Not String.IsNullOrWhiteSpace(settings.ApiKey) AndAlso finalCandidates.Count > 1 Then
                Try
                    finalCandidates = BgeRerank(question, finalCandidates, aiSettings, finalTopK)
                    result.UsedReranker = True
                Catch ex As Exception
                    ' A rerank failure is appended to any earlier vector-stage warning rather than
                    ' replacing it.
                    If String.IsNullOrWhiteSpace(result.Warning) Then
                        result.Warning = "Rerank 精排失败，已沿用上一阶段排序：" & ex.Message
                    Else
                        result.Warning &= "；Rerank 精排失败：" & ex.Message
                    End If
                End Try
            End If

            ' This final cut is needed because SemanticRerank and BgeRerank return their whole
            ' input when they find no usable result.
            If finalCandidates.Count > finalTopK Then
                finalCandidates = finalCandidates.GetRange(0, finalTopK)
            End If
            result.Candidates = finalCandidates
            Return result
        End Function

        ''' <summary>
        ''' Maps the global settings onto AiMatchSettings for QuotaIndexStore,
        ''' QuotaVectorTextBuilder and the vector stages; a null input gives a default object.
        ''' Source file names are trimmed, and blank ones are skipped before being added to
        ''' EnabledSourceFiles.
        ''' </summary>
        Public Shared Function BuildCompatibleSettings(settings As AiGlobalSettings) As AiMatchSettings
            Dim matchSettings As New AiMatchSettings()
            If settings Is Nothing Then
                Return matchSettings
            End If

            matchSettings.ApiKey = settings.ApiKey
            matchSettings.ChatModel = settings.ChatModel
            matchSettings.EmbeddingModel = settings.EmbeddingModel
            matchSettings.RerankModel = settings.RerankModel
            matchSettings.UseSemanticRetrieval = settings.UseSemanticRetrieval
            matchSettings.UseReranker = settings.UseReranker
            matchSettings.TopK = settings.TopK
            matchSettings.LexicalPoolSize = settings.LexicalPoolSize
            matchSettings.LexicalWeight = settings.LexicalWeight

            If settings.VectorizedSourceFiles IsNot Nothing Then
                For Each file In settings.VectorizedSourceFiles
                    If Not String.IsNullOrWhiteSpace(file) Then
                        matchSettings.EnabledSourceFiles.Add(file.Trim())
                    End If
                Next
            End If

            Return matchSettings
        End Function

        ''' <summary>
        ''' Scores each candidate by three overlaps with the normalized question and keeps the best
        ''' topK by descending score. The score is written into candidate.LexicalScore, which
        ''' SemanticRerank later blends with cosine similarity, so this method must run first.
        ''' </summary>
        Private Shared Function LexicalRetrieve(question As String, pool As List(Of QuotaCandidate), topK As Integer) As List(Of QuotaCandidate)
            Dim normalizedQuestion As String = NormalizeSearchText(question)
            Dim charGrams As HashSet(Of String) = CharBigrams(normalizedQuestion)
            Dim terms As List(Of String) = Tokenize(normalizedQuestion)
            Dim chars As HashSet(Of Char) = UsefulChars(normalizedQuestion)
            Dim hits As New List(Of QuotaCandidate)()
            ' A question with no letters, digits or bigrams left after normalization yields no
            ' hits.
            If (charGrams.Count = 0 AndAlso terms.Count = 0 AndAlso chars.Count = 0) OrElse pool Is Nothing Then
                Return hits
            End If

            For Each candidate In pool
                If candidate Is Nothing Then Continue For
                ' Candidates whose normalized text has neither bigrams nor letters or digits are
                ' skipped.
                Dim text As String = NormalizeSearchText(BuildCandidateText(candidate))
                Dim textGrams As HashSet(Of String) = CharBigrams(text)
                Dim textChars As HashSet(Of Char) = UsefulChars(text)
                If textGrams.Count = 0 AndAlso textChars.Count = 0 Then Continue For

                Dim gramMatches As Integer = 0
                For Each gram In charGrams
                    If textGrams.Contains(gram) Then gramMatches += 1
                Next

                Dim termMatches As Integer = 0
                For Each term In terms
                    If term.Length > 0 AndAlso text.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        termMatches += 1
                    End If
                Next

                Dim charMatches As Integer = 0
                For Each c In chars
                    If textChars.Contains(c) Then charMatches += 1
                Next

                ' A candidate needs at least one matching bigram, term or character to count as a
                ' hit.
                If gramMatches = 0 AndAlso termMatches = 0 AndAlso charMatches = 0 Then Continue For

                ' Bigram overlap uses 2*matches/(question grams + text grams). Example: 4 question
                ' grams, 10 text grams and 2 shared give 4/14 ≈ 0.286. With 1 of 1 terms and 3 of
                ' 4 characters, the score is 0.286*0.45 + 1*0.35 + 0.75*0.2 ≈ 0.629.
                Dim gramScore As Double = If(charGrams.Count = 0 OrElse textGrams.Count = 0, 0D, (2D * gramMatches) / (charGrams.Count + textGrams.Count))
                Dim termScore As Double = If(terms.Count = 0, 0D, termMatches / terms.Count)
                Dim charScore As Double = If(chars.Count = 0, 0D, charMatches / chars.Count)
                candidate.LexicalScore = gramScore * 0.45 + termScore * 0.35 + charScore * 0.2
                hits.Add(candidate)
            Next

            ' List.Sort is not stable, so candidates with equal scores may come out in any order.
            hits.Sort(Function(a, b) b.LexicalScore.CompareTo(a.LexicalScore))
            If hits.Count > topK Then
                hits = hits.GetRange(0, topK)
            End If
            Return hits
        End Function

        ''' <summary>
        ''' Lower-cases the text and drops all whitespace plus the listed ASCII and full-width
        ''' brackets, separators and punctuation. This keeps spacing and punctuation differences
        ''' between question and candidate from affecting any of the three overlap measures.
        ''' </summary>
        Private Shared Function NormalizeSearchText(text As String) As String
            If String.IsNullOrWhiteSpace(text) Then Return ""
            Dim builder As New StringBuilder(text.Length)
            For Each ch As Char In text.Trim().ToLowerInvariant()
                If Char.IsWhiteSpace(ch) Then Continue For
                Select Case ch
                    Case "("c, ")"c, "["c, "]"c, "（"c, "）"c, "【"c, "】"c, ","c, "，"c, "。"c,
                         ";"c, "；"c, ":"c, "："c, "_"c, "-"c, "－"c, "/"c, "／"c, "\"c, "|"c,
                         "."c
                        Continue For
                End Select
                builder.Append(ch)
            Next
            Return builder.ToString()
        End Function

        Private Shared Function Tokenize(text As String) As List(Of String)
            Dim terms As New List(Of String)()
            If String.IsNullOrWhiteSpace(text) Then Return terms
            ' The input is already normalized with whitespace and most separators removed, so runs
            ' of letters and digits split only at symbols that normalization keeps. Duplicates are
            ' kept once, in first-seen order.
            For Each match As Match In Regex.Matches(text, "[\p{L}\p{N}]+")
                Dim value As String = match.Value.Trim()
                If value.Length > 0 AndAlso Not terms.Contains(value) Then
                    terms.Add(value)
                End If
            Next
            Return terms
        End Function

        ''' <summary>
        ''' The set of distinct letter and digit characters gives a per-character overlap, which
        ''' still scores Chinese text that shares no whole terms.
        ''' </summary>
        Private Shared Function UsefulChars(text As String) As HashSet(Of Char)
            Dim chars As New HashSet(Of Char)()
            If String.IsNullOrWhiteSpace(text) Then Return chars
            For Each ch As Char In text
                If Char.IsLetterOrDigit(ch) Then
                    chars.Add(ch)
                End If
            Next
            Return chars
        End Function

        ''' <summary>
        ''' Embeds the lexical candidates and the question, scores them by blended lexical and
        ''' cosine similarity, and returns at most topK. Cached candidate vectors come from the
        ''' shared vector store. Missing ones are embedded in one call and saved, so later searches
        ''' and KnowledgeVectorizeService reuse them.
        ''' </summary>
        Private Shared Function SemanticRerank(question As String, candidates As List(Of QuotaCandidate), settings As AiMatchSettings, topK As Integer) As List(Of QuotaCandidate)
            If candidates Is Nothing OrElse candidates.Count = 0 Then Return New List(Of QuotaCandidate)()

            ' This default model must match KnowledgeVectorizeService so that cache keys line up.
            Dim embeddingModel As String = If(String.IsNullOrWhiteSpace(settings.EmbeddingModel), "BAAI/bge-m3", settings.EmbeddingModel)
            Dim candidateHashes As New List(Of String)(candidates.Count)
            Dim candidateTexts As New List(Of String)(candidates.Count)
            For Each candidate In candidates
                Dim text As String = QuotaVectorTextBuilder.BuildCandidateVectorText(candidate, settings)
                candidateHashes.Add(QuotaVectorStore.ComputeVectorContentHash(text))
                candidateTexts.Add(text)
            Next

            Dim candidateVectors As Dictionary(Of String, Single()) = QuotaVectorStore.LoadMany(candidateHashes, embeddingModel)
            Dim missingHashes As New List(Of String)()
            Dim missingTexts As New List(Of String)()
            For i As Integer = 0 To candidates.Count - 1
                Dim key As String = candidateHashes(i)
                If candidateVectors.ContainsKey(key) OrElse missingHashes.Contains(key) Then Continue For
                missingHashes.Add(key)
                missingTexts.Add(candidateTexts(i))
            Next

            If missingTexts.Count > 0 Then
                Dim embeddings As List(Of Single()) = SiliconFlowEmbedder.EmbedBatch(settings.ApiKey, embeddingModel, missingTexts)
                ' New vectors are used only when the service returns exactly one per requested
                ' text, because position is the only link back to the hashes. Otherwise, uncached
                ' candidates simply have no vector.
                If embeddings IsNot Nothing AndAlso embeddings.Count = missingHashes.Count Then
                    Dim pairsToSave As New List(Of KeyValuePair(Of String, Single()))()
                    For i As Integer = 0 To missingHashes.Count - 1
                        If embeddings(i) IsNot Nothing AndAlso embeddings(i).Length > 0 Then
                            candidateVectors(missingHashes(i)) = embeddings(i)
                            pairsToSave.Add(New KeyValuePair(Of String, Single())(missingHashes(i), embeddings(i)))
                        End If
                    Next
                    If pairsToSave.Count > 0 Then
                        QuotaVectorStore.SaveMany(pairsToSave, embeddingModel)
                    End If
                End If
            End If

            ' Without a query vector, the lexical list is returned unchanged and uncut, and Search
            ' trims it.
            Dim queryVector As Single() = SiliconFlowEmbedder.Embed(settings.ApiKey, embeddingModel, question)
            If queryVector Is Nothing OrElse queryVector.Length = 0 Then Return candidates

            ' The lexical weight is clamped to [0,1] and the semantic weight is its complement.
            ' Example: weight 0.3, lexical score 0.6 and cosine 0.8 give 0.18 + 0.56 = 0.74.
            Dim lexicalWeight As Double = Math.Max(0D, Math.Min(1D, settings.LexicalWeight))
            Dim semanticWeight As Double = 1D - lexicalWeight
            Dim scored As New List(Of Tuple(Of Double, QuotaCandidate))()
            For i As Integer = 0 To candidates.Count - 1
                Dim vector As Single() = Nothing
                ' Candidates with no vector are left out of the ranking rather than being scored
                ' as zero.
                If candidateVectors.TryGetValue(candidateHashes(i), vector) AndAlso vector IsNot Nothing Then
                    Dim semanticScore As Double = CosineSimilarity(queryVector, vector)
                    Dim finalScore As Double = lexicalWeight * candidates(i).LexicalScore + semanticWeight * semanticScore
                    scored.Add(Tuple.Create(finalScore, candidates(i)))
                End If
            Next
            scored.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))

            Dim result As New List(Of QuotaCandidate)()
            For i As Integer = 0 To Math.Min(topK, scored.Count) - 1
                result.Add(scored(i).Item2)
            Next
            ' If no candidate had a vector, the lexical list is returned as it is.
            If result.Count = 0 Then
                Return candidates
            End If
            Return result
        End Function

        ''' <summary>
        ''' Sends the question and each candidate's plain text to the rerank service, then maps the
        ''' returned indexes back to candidates in the service's order. Out-of-range indexes are
        ''' ignored and at most topK are kept. An empty response, or one with no valid index,
        ''' returns the input order.
        ''' </summary>
        Private Shared Function BgeRerank(question As String, candidates As List(Of QuotaCandidate), settings As AiMatchSettings, topK As Integer) As List(Of QuotaCandidate)
            Dim docs As New List(Of String)()
            For Each candidate In candidates
                ' Rerank documents use the plain field text rather than the vector text, so they
                ' do not depend on AiMatchSettings.
                docs.Add(BuildCandidateText(candidate))
            Next

            Dim rerankHits As List(Of SiliconFlowRerankClient.RerankHit) = SiliconFlowRerankClient.Rerank(settings.ApiKey, settings.RerankModel,
                                                                                                           question, docs, Math.Min(topK, candidates.Count))
            If rerankHits Is Nothing OrElse rerankHits.Count = 0 Then
                Return candidates
            End If

            Dim result As New List(Of QuotaCandidate)()
            For Each hit In rerankHits
                If hit.Index >= 0 AndAlso hit.Index < candidates.Count Then
                    result.Add(candidates(hit.Index))
                End If
                If result.Count >= topK Then Exit For
            Next
            If result.Count = 0 Then
                Return candidates
            End If
            Return result
        End Function

        ''' <summary>
        ''' Joins source file, node path, name, spec, unit, prices, loss rate, brand and remark with
        ''' single spaces. Null fields become empty strings, so the separators remain.
        ''' </summary>
        Private Shared Function BuildCandidateText(candidate As QuotaCandidate) As String
            If candidate Is Nothing Then Return ""
            Dim sb As New StringBuilder()
            sb.Append(If(candidate.SourceFile, "")).Append(" ")
            sb.Append(If(candidate.NodePath, "")).Append(" ")
            sb.Append(If(candidate.Name, "")).Append(" ")
            sb.Append(If(candidate.Spec, "")).Append(" ")
            sb.Append(If(candidate.Unit, "")).Append(" ")
            sb.Append(If(candidate.MaterialPrice, "")).Append(" ")
            sb.Append(If(candidate.OtherPrice, "")).Append(" ")
            sb.Append(If(candidate.LossRate, "")).Append(" ")
            sb.Append(If(candidate.Brand, "")).Append(" ")
            sb.Append(If(candidate.Remark, ""))
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns the distinct two-character substrings of the lower-cased text; for example,
        ''' "abc" gives ab and bc. A one-character text returns itself as its only gram, so very
        ''' short questions can still match.
        ''' </summary>
        Private Shared Function CharBigrams(text As String) As HashSet(Of String)
            Dim grams As New HashSet(Of String)(StringComparer.Ordinal)
            If String.IsNullOrWhiteSpace(text) Then Return grams
            Dim t As String = text.Trim().ToLowerInvariant()
            If t.Length = 1 Then
                grams.Add(t)
                Return grams
            End If
            For i As Integer = 0 To t.Length - 2
                Dim gram As String = t.Substring(i, 2)
                If Not String.IsNullOrWhiteSpace(gram) Then
                    grams.Add(gram)
                End If
            Next
            Return grams
        End Function

        ''' <summary>
        ''' Computes cosine similarity over the shared prefix of both vectors; zero length or a
        ''' zero-magnitude vector returns 0. Example: (1,0) and (1,1) give 1/(1*√2) ≈ 0.707.
        ''' </summary>
        Private Shared Function CosineSimilarity(a As Single(), b As Single()) As Double
            If a Is Nothing OrElse b Is Nothing Then Return 0D
            Dim len As Integer = Math.Min(a.Length, b.Length)
            If len = 0 Then Return 0D
            Dim dot As Double = 0D
            Dim mA As Double = 0D
            Dim mB As Double = 0D
            For i As Integer = 0 To len - 1
                dot += CDbl(a(i)) * CDbl(b(i))
                mA += CDbl(a(i)) * CDbl(a(i))
                mB += CDbl(b(i)) * CDbl(b(i))
            Next
            If mA <= 0D OrElse mB <= 0D Then Return 0D
            Return dot / (Math.Sqrt(mA) * Math.Sqrt(mB))
        End Function

    End Class
End Namespace
