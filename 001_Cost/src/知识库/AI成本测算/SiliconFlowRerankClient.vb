' Reorders candidate documents by relevance to a query through a rerank endpoint. Rerank checks
' the key, fills in a default model and clamps top_n, then builds the request JSON by hand. It
' posts the request through the shared SiliconFlowApiClient helper and parses the reply with
' regular expressions. Each hit carries the index and relevance score of one result object, and
' the list is returned sorted by score, highest first.
Imports System.Globalization
Imports System.Text

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 硅基流动 Rerank API 客户端。
    ''' 调用 /v1/rerank，默认模型 BAAI/bge-reranker-v2-m3。
    ''' 返回 index + relevance_score，按分数降序排序。
    ''' </summary>
    Public NotInheritable Class SiliconFlowRerankClient

        Private Const ApiEndpoint As String = "https://api.siliconflow.cn/v1/rerank"
        Private Const TimeoutMs As Integer = 60000

        ''' <summary>
        ''' One result: Index is the value reported in the reply and points into the documents list
        ''' that was sent. Score is its relevance_score, or 0 when that field is absent or
        ''' unparsable.
        ''' </summary>
        Public Structure RerankHit
            Public Index As Integer
            Public Score As Double
        End Structure

        ''' <summary>
        ''' Private constructor, so the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 用 reranker 重排候选文档。返回结果按 relevance_score 降序。
        ''' </summary>
        Public Shared Function Rerank(apiKey As String, model As String, query As String,
                                      documents As List(Of String), topN As Integer) As List(Of RerankHit)
            If String.IsNullOrWhiteSpace(apiKey) Then
                Throw New InvalidOperationException("未配置硅基流动 API Key")
            End If
            If String.IsNullOrWhiteSpace(model) Then model = "BAAI/bge-reranker-v2-m3"

            Dim result As New List(Of RerankHit)
            ' The key is still checked first, but an empty or null document list returns an empty
            ' list without any request.
            If documents Is Nothing OrElse documents.Count = 0 Then Return result

            ' A topN of zero or less means all documents, and it is also clamped to the document
            ' count; for example, 10 documents with topN 50 send top_n 10.
            If topN <= 0 Then topN = documents.Count

            Dim body = BuildRequestJson(model, query, documents, Math.Min(topN, documents.Count))
            Dim resp = PostJson(apiKey, body)
            Return ParseResults(resp)
        End Function

        Private Shared Function BuildRequestJson(model As String, query As String,
                                                 documents As List(Of String), topN As Integer) As String
            Dim sb As New StringBuilder()
            sb.Append("{""model"":""").Append(EscapeJson(model)).Append(""",")
            sb.Append("""query"":""").Append(EscapeJson(If(query, ""))).Append(""",")
            sb.Append("""top_n"":").Append(topN.ToString(CultureInfo.InvariantCulture)).Append(",")
            ' Document texts are not echoed back, so each result only needs its index and score.
            sb.Append("""return_documents"":false,")
            sb.Append("""documents"":[")
            For i As Integer = 0 To documents.Count - 1
                If i > 0 Then sb.Append(","c)
                sb.Append(""""c).Append(EscapeJson(If(documents(i), ""))).Append(""""c)
            Next
            sb.Append("]}")
            Return sb.ToString()
        End Function

        Private Shared Function PostJson(apiKey As String, body As String) As String
            Return DordeLix.Infrastructure.SiliconFlowApiClient.PostJson(apiKey, ApiEndpoint, body, TimeoutMs, "Rerank API")
        End Function

        Private Shared Function ParseResults(ByVal json As String) As List(Of RerankHit)
            Dim result As New List(Of RerankHit)
            If String.IsNullOrWhiteSpace(json) Then Return result

            Dim dataMatch = System.Text.RegularExpressions.Regex.Match(
                json, """results""\s*:\s*\[", System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not dataMatch.Success Then
                Throw New InvalidOperationException("Rerank 响应缺少 results：" & Truncate(json, 200))
            End If

            ' Matches each result object that starts with an index field, followed by any
            ' quoted-string or scalar fields up to the closing brace.
            Dim objPattern As New System.Text.RegularExpressions.Regex(
                "\{\s*""index""\s*:\s*(?<idx>\d+)(?:\s*,\s*""[^""]+""\s*:\s*(?:""[^""]*""|[^,}]+))*\s*\}",
                System.Text.RegularExpressions.RegexOptions.Singleline)

            Dim m = objPattern.Match(json, dataMatch.Index + dataMatch.Length)
            Do While m.Success
                Dim whole As String = m.Value
                Dim idx As Integer = Integer.Parse(m.Groups("idx").Value, CultureInfo.InvariantCulture)
                Dim score As Double = 0
                ' The score is read only from this object's matched text, so a score in a
                ' neighbouring result cannot be picked up.
                Dim scoreMatch = System.Text.RegularExpressions.Regex.Match(whole, """relevance_score""\s*:\s*([\d.eE\+\-]+)")
                If scoreMatch.Success Then
                    Double.TryParse(scoreMatch.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, score)
                End If
                result.Add(New RerankHit() With {.Index = idx, .Score = score})
                ' The next search resumes right after the end of the current match.
                m = objPattern.Match(json, m.Index + m.Length)
            Loop

            ' Sorted descending by score; scores 0.2, 0.9 and 0.5 come back as 0.9, 0.5, 0.2.
            result.Sort(Function(a, b) b.Score.CompareTo(a.Score))
            Return result
        End Function

        Private Shared Function EscapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Dim escaped As String = s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
            Return System.Text.RegularExpressions.Regex.Replace(escaped, "[\x00-\x1F]",
                Function(c) "\u" & AscW(c.Value(0)).ToString("x4", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' Shortens error-message excerpts to the first maxLen characters plus "...".
        ''' </summary>
        Private Shared Function Truncate(s As String, maxLen As Integer) As String
            If String.IsNullOrEmpty(s) Then Return ""
            If s.Length <= maxLen Then Return s
            Return s.Substring(0, maxLen) & "..."
        End Function

    End Class
End Namespace
