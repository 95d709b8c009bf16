' Precomputes embedding vectors for quota candidates so later matching can read them from a cache.
' Run turns each filtered candidate into vector text and keys it by a content hash to drop
' duplicates. It then loads the hashes already stored for the chosen model, sends the rest to the
' embedding service in batches of 32, and saves the non-empty vectors it gets back. One
' ProgressInfo value carries the running counts, and each stage passes a copy of it to the
' optional progress sink through Report. Cancellation is checked before each batch.
Imports System.Threading

Namespace 知识库.AI成本测算
    Friend NotInheritable Class QuotaVectorWarmup
        Private Sub New()
        End Sub

        Public Structure ProgressInfo
            Public Total As Integer
            Public CacheHit As Integer
            Public Embedded As Integer
            Public Failed As Integer
            Public CurrentMessage As String
            ''' <summary>
            ''' Counts cache hits, embedded texts and failed texts against the deduplicated total.
            ''' For example, Total 70 with 40 hits, 20 embedded and 3 failed gives floor(6300/70) =
            ''' 90; the clamps keep the result within 0 to 100.
            ''' </summary>
            Public ReadOnly Property PercentComplete As Integer
                Get
                    If Total <= 0 Then
                        Return 0
                    End If

                    Dim done As Integer = CacheHit + Embedded + Failed
                    Dim pct As Integer = CInt(Math.Floor(done * 100.0R / Total))
                    If pct < 0 Then
                        Return 0
                    End If
                    If pct > 100 Then
                        Return 100
                    End If
                    Return pct
                End Get
            End Property
        End Structure

        Public Shared Function Run(settings As AiMatchSettings,
                                   progress As IProgress(Of ProgressInfo),
                                   cancel As CancellationToken) As ProgressInfo
            Dim info As New ProgressInfo()
            ' A missing settings object yields an all-zero result rather than an error, while a
            ' blank API key throws.
            If settings Is Nothing Then Return info

            If String.IsNullOrWhiteSpace(settings.ApiKey) Then
                Throw New InvalidOperationException("未配置硅基流动 API Key")
            End If

            ' The model id is also passed to the cache load and save, so vectors are looked up and
            ' stored per model.
            Dim modelId As String = If(String.IsNullOrWhiteSpace(settings.EmbeddingModel), "BAAI/bge-m3", settings.EmbeddingModel)

            Dim candidates = QuotaIndexStore.GetFilteredCandidates(settings)
            If candidates Is Nothing Then candidates = New List(Of QuotaCandidate)()
            If candidates.Count = 0 Then
                info.Total = 0
                Report(progress, info, "读取定额库：共 0 条")
                Return info
            End If

            ' 计算所有候选的源文本及其 hash，去重
            Dim hashToText As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each c In candidates
                Dim src As String = QuotaVectorTextBuilder.BuildCandidateVectorText(c, settings)
                Dim h As String = QuotaVectorStore.ComputeVectorContentHash(src)
                ' Candidates whose texts hash the same share one entry that keeps the first text;
                ' blank hashes are skipped and never counted in Total.
                If String.IsNullOrWhiteSpace(h) OrElse hashToText.ContainsKey(h) Then Continue For
                hashToText(h) = src
            Next
            info.Total = hashToText.Count
            Report(progress, info, "读取定额库：共 " & candidates.Count.ToString() & " 条候选，去重后 " & info.Total.ToString() & " 份向量文本")

            If info.Total = 0 Then
                Return info
            End If

            ' 一次性从缓存拿 hit 集合
            Dim cached As Dictionary(Of String, Single()) = QuotaVectorStore.LoadMany(hashToText.Keys, modelId)
            ' CacheHit is simply the number of entries the store returns for the requested hashes.
            info.CacheHit = cached.Count
            Report(progress, info, "已命中缓存 " & info.CacheHit.ToString() & " / " & info.Total.ToString())

            ' 未命中列表
            Dim missing As New List(Of KeyValuePair(Of String, String))()
            For Each kv In hashToText
                If Not cached.ContainsKey(kv.Key) Then missing.Add(kv)
            Next

            If missing.Count = 0 Then
                Report(progress, info, "全部向量已缓存，无需预热。")
                Return info
            End If

            ' 按批次调用 embedding API
            Const BatchSize As Integer = 32
            Dim cursor As Integer = 0
            While cursor < missing.Count
                cancel.ThrowIfCancellationRequested()
                ' With 70 missing texts, the batches take 32, 32 and 6.
                Dim take As Integer = Math.Min(BatchSize, missing.Count - cursor)
                Dim texts As New List(Of String)(take)
                Dim hashes As New List(Of String)(take)
                For i As Integer = 0 To take - 1
                    Dim kv = missing(cursor + i)
                    hashes.Add(kv.Key)
                    texts.Add(kv.Value)
                Next

                Try
                    Dim vectors As List(Of Single()) = SiliconFlowEmbedder.EmbedBatch(settings.ApiKey, modelId, texts)
                    ' A null result or a count mismatch means vectors cannot be paired with hashes
                    ' by position, so the whole batch counts as failed and nothing is saved.
                    If vectors Is Nothing OrElse vectors.Count <> take Then
                        info.Failed += take
                    Else
                        Dim toSave As New List(Of KeyValuePair(Of String, Single()))()
                        Dim emptyCount As Integer = 0
                        ' Vectors are paired with hashes by index, so the service must return them
                        ' in input order; empty or null entries count as failures and stay
                        ' uncached.
                        For i As Integer = 0 To take - 1
                            If vectors(i) IsNot Nothing AndAlso vectors(i).Length > 0 Then
                                toSave.Add(New KeyValuePair(Of String, Single())(hashes(i), vectors(i)))
                            Else
                                emptyCount += 1
                            End If
                        Next
                        If toSave.Count > 0 Then
                            QuotaVectorStore.SaveMany(toSave, modelId)
                        End If
                        info.Embedded += toSave.Count
                        info.Failed += emptyCount
                    End If
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    info.Failed += take
                    Report(progress, info, "批次失败：" & ex.Message)
                End Try

                ' The cursor advances even after a failure, so failed texts are not retried in
                ' this run.
                cursor += take
                Report(progress, info, "已生成 " & info.Embedded.ToString() & "，失败 " & info.Failed.ToString() & "（剩余 " & Math.Max(0, missing.Count - cursor).ToString() & "）")
            End While

            Report(progress, info, "预热完成")
            Return info
        End Function

        ''' <summary>
        ''' The structure arrives by value, so setting the message here leaves the caller's copy
        ''' unchanged. Errors thrown by the sink are swallowed so a faulty handler cannot stop the
        ''' warmup.
        ''' </summary>
        Private Shared Sub Report(progress As IProgress(Of ProgressInfo), info As ProgressInfo, message As String)
            If progress Is Nothing Then Return
            info.CurrentMessage = message
            Try
                progress.Report(info)
            Catch
            End Try
        End Sub
    End Class
End Namespace
