' Precomputes embeddings for each filtered knowledge-base candidate whose vector text is not
' blank, so later semantic searches can read them from the local vector store instead of calling
' the embedding service. Vectorize converts the global settings with
' RagSearchService.BuildCompatibleSettings and builds each candidate's vector text and content
' hash. It then asks QuotaVectorStore which hashes already have vectors for the model. Only the
' missing, de-duplicated texts are embedded, in batches, and saved. Counts and a summary message
' come back in VectorizeResult.
Imports Cost.DordeLix.Settings
Imports Cost.知识库.AI成本测算

Namespace DordeLix.Rag
    ''' <summary>
    ''' 将当前 RAG 候选池中的所有条目计算并缓存为本地向量库。
    ''' </summary>
    Public NotInheritable Class KnowledgeVectorizeService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null settings object is replaced by a default instance before the checks. When there
        ''' is no API key or the pool is empty, the result keeps Success False and carries only a
        ''' Message.
        ''' </summary>
        Public Shared Function Vectorize(settings As AiGlobalSettings) As VectorizeResult
            Dim result As New VectorizeResult()
            If settings Is Nothing Then
                settings = New AiGlobalSettings()
            End If

            If String.IsNullOrWhiteSpace(settings.ApiKey) Then
                result.Message = "未配置 API Key，无法向量化知识库。"
                Return result
            End If

            ' RagSearchService.SemanticRerank uses the same conversion and the same text builder,
            ' so the hashes computed here match the keys it looks up. Changing either side alone
            ' would make the cached vectors miss.
            Dim matchSettings = RagSearchService.BuildCompatibleSettings(settings)
            Dim pool As List(Of QuotaCandidate) = QuotaIndexStore.GetFilteredCandidates(matchSettings)
            If pool Is Nothing OrElse pool.Count = 0 Then
                result.Message = "没有可向量化的知识库条目。"
                Return result
            End If

            ' This fallback model name must match the one in RagSearchService.SemanticRerank,
            ' because vectors are stored and loaded per model.
            Dim vectorModel = If(String.IsNullOrWhiteSpace(settings.EmbeddingModel), "BAAI/bge-m3", settings.EmbeddingModel)
            Dim hashes As New List(Of String)()
            Dim texts As New List(Of String)()
            For Each candidate In pool
                Dim text = QuotaVectorTextBuilder.BuildCandidateVectorText(candidate, matchSettings)
                ' Blank texts are skipped, which keeps hashes and texts index-aligned. As a
                ' result, TotalCandidates can be smaller than the pool.
                If String.IsNullOrWhiteSpace(text) Then Continue For
                hashes.Add(QuotaVectorStore.ComputeVectorContentHash(text))
                texts.Add(text)
            Next

            result.TotalCandidates = texts.Count
            Dim cached = QuotaVectorStore.LoadMany(hashes, vectorModel)
            ' CachedVectors counts the distinct hashes found in the store, while TotalCandidates
            ' counts texts including any duplicates.
            result.CachedVectors = cached.Count

            Dim missingHashes As New List(Of String)()
            Dim missingTexts As New List(Of String)()
            For i As Integer = 0 To texts.Count - 1
                Dim key = hashes(i)
                ' Duplicate texts share one hash, and the Contains check means each such text is
                ' embedded only once.
                If cached.ContainsKey(key) OrElse missingHashes.Contains(key) Then Continue For
                missingHashes.Add(key)
                missingTexts.Add(texts(i))
            Next

            Dim created As Integer = 0
            Dim index As Integer = 0
            While index < missingTexts.Count
                ' Each batch holds at most 32 texts; for example, 70 missing texts go out as 32,
                ' 32 and 6.
                Dim take = Math.Min(32, missingTexts.Count - index)
                Dim batchTexts = missingTexts.GetRange(index, take)
                Dim batchHashes = missingHashes.GetRange(index, take)
                Dim embeddings = SiliconFlowEmbedder.EmbedBatch(settings.ApiKey, vectorModel, batchTexts)
                Dim pairs As New List(Of KeyValuePair(Of String, Single()))()
                If embeddings IsNot Nothing Then
                    ' Embeddings are paired with hashes by position, and only the overlapping
                    ' range is used if the service returns a different count. Null or empty
                    ' vectors are neither saved nor counted.
                    For i As Integer = 0 To Math.Min(embeddings.Count, batchHashes.Count) - 1
                        If embeddings(i) IsNot Nothing AndAlso embeddings(i).Length > 0 Then
                            pairs.Add(New KeyValuePair(Of String, Single())(batchHashes(i), embeddings(i)))
                        End If
                    Next
                End If
                If pairs.Count > 0 Then
                    QuotaVectorStore.SaveMany(pairs, vectorModel)
                    created += pairs.Count
                End If
                index += take
            End While

            ' Success is set even when some batches produced no vectors; CreatedVectors shows how
            ' many were actually saved.
            result.Success = True
            result.CreatedVectors = created
            result.Message = "向量化完成：候选 " & result.TotalCandidates.ToString() &
                " 条，已缓存 " & result.CachedVectors.ToString() &
                " 条，新生成 " & result.CreatedVectors.ToString() &
                " 条。已缓存数据会永久保存在本地 SQLite，下次不会重复向量化。"
            Return result
        End Function

        Public Class VectorizeResult
            Public Property Success As Boolean
            Public Property Message As String = ""
            Public Property TotalCandidates As Integer
            Public Property CreatedVectors As Integer
            Public Property CachedVectors As Integer
        End Class
    End Class
End Namespace
