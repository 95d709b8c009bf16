' Turns texts into embedding vectors through an OpenAI-compatible embeddings endpoint. EmbedBatch
' checks the key, fills in a default model and splits the input into chunks of at most
' MaxBatchSize. For each chunk it builds the request JSON by hand, posts it through the shared
' SiliconFlowApiClient helper and reads the reply with regular expressions. Vectors are sorted by
' the reply's index field so that they line up with the input. A chunk whose vector count differs
' from its text count stops the whole batch with an exception, and Embed is a one-text wrapper
' over the same path.
Imports System.Globalization
Imports System.Text

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 硅基流动 (SiliconFlow) Embedding API 客户端。
    ''' 调用 OpenAI 兼容的 /v1/embeddings，默认模型 BAAI/bge-m3。
    ''' </summary>
    Public NotInheritable Class SiliconFlowEmbedder

        Private Const ApiEndpoint As String = "https://api.siliconflow.cn/v1/embeddings"
        ''' <summary>
        ''' Sixty seconds, handed to the shared POST helper with every request.
        ''' </summary>
        Private Const TimeoutMs As Integer = 60000
        Public Const MaxBatchSize As Integer = 32

        ''' <summary>
        ''' Private constructor, so the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>嵌入单条文本。</summary>
        Public Shared Function Embed(apiKey As String, model As String, text As String) As Single()
            ' A null text is sent as an empty string, so the batch holds exactly one entry.
            Dim vecs = EmbedBatch(apiKey, model, New List(Of String) From {If(text, "")})
            If vecs Is Nothing OrElse vecs.Count = 0 Then Return Nothing
            Return vecs(0)
        End Function

        ''' <summary>批量嵌入，自动按 MaxBatchSize 分批。返回值顺序与入参一致。</summary>
        Public Shared Function EmbedBatch(apiKey As String, model As String, texts As List(Of String)) As List(Of Single())
            If String.IsNullOrWhiteSpace(apiKey) Then
                Throw New InvalidOperationException("未配置硅基流动 API Key")
            End If
            ' A blank model falls back to the default instead of failing, while a missing key has
            ' already thrown before any request is made.
            If String.IsNullOrWhiteSpace(model) Then model = "BAAI/bge-m3"

            Dim result As New List(Of Single())
            ' Null or empty input returns an empty list without calling the API.
            If texts Is Nothing OrElse texts.Count = 0 Then Return result

            Dim start As Integer = 0
            Do While start < texts.Count
                ' Example: 70 texts give chunks of 32, 32 and 6, posted one after another in
                ' order.
                Dim size As Integer = Math.Min(MaxBatchSize, texts.Count - start)
                Dim chunk As List(Of String) = texts.GetRange(start, size)
                Dim vecs As List(Of Single()) = EmbedChunk(apiKey, model, chunk)
                ' The count check keeps output positions aligned with input positions. Without it,
                ' a short reply would shift every later vector onto the wrong text.
                If vecs Is Nothing OrElse vecs.Count <> chunk.Count Then
                    Throw New InvalidOperationException("embedding 返回条目数与请求不一致（请求 " &
                        chunk.Count.ToString() & " 条，返回 " & (If(vecs Is Nothing, 0, vecs.Count)).ToString() & " 条）。")
                End If
                result.AddRange(vecs)
                start += size
            Loop

            Return result
        End Function

        Private Shared Function EmbedChunk(apiKey As String, model As String, texts As List(Of String)) As List(Of Single())
            Dim body = BuildRequestJson(model, texts)
            Dim resp = PostJson(apiKey, body)
            Return ParseEmbeddings(resp)
        End Function

        '========= JSON 拼装与解析 =========

        Private Shared Function BuildRequestJson(model As String, texts As List(Of String)) As String
            Dim sb As New StringBuilder()
            ' Builds {"model":...,"input":[...]} by hand, escaping and quoting each text.
            sb.Append("{""model"":""").Append(EscapeJson(model)).Append(""",""input"":[")
            For i As Integer = 0 To texts.Count - 1
                If i > 0 Then sb.Append(","c)
                sb.Append(""""c).Append(EscapeJson(If(texts(i), ""))).Append(""""c)
            Next
            sb.Append("]}")
            Return sb.ToString()
        End Function

        Private Shared Function PostJson(apiKey As String, body As String) As String
            Return DordeLix.Infrastructure.SiliconFlowApiClient.PostJson(apiKey, ApiEndpoint, body, TimeoutMs, "Embedding API")
        End Function

        Private Shared Function ParseEmbeddings(responseJson As String) As List(Of Single())
            Dim matches As New List(Of Tuple(Of Integer, Single()))
            If String.IsNullOrWhiteSpace(responseJson) Then Return New List(Of Single())

            ' Scanning starts after the opening of the data array, so fields that come before it
            ' are not mistaken for embedding objects.
            Dim dataMatch = System.Text.RegularExpressions.Regex.Match(
                responseJson, """data""\s*:\s*\[", System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not dataMatch.Success Then
                Throw New InvalidOperationException("Embedding 响应缺少 data 字段：" & Truncate(responseJson, 200))
            End If

            Dim scanStart = dataMatch.Index + dataMatch.Length
            ' Primary pattern: an object that opens with the embedding array and may be followed
            ' by an index and further scalar fields.
            Dim objPattern As New System.Text.RegularExpressions.Regex(
                "\{\s*""embedding""\s*:\s*\[(?<vec>[^\]]*)\](?:\s*,\s*""index""\s*:\s*(?<idx>\d+))?(?:\s*,\s*""[^""]+""\s*:\s*[^,}]+)*\s*\}",
                System.Text.RegularExpressions.RegexOptions.Singleline)

            ' Fallback pattern for objects where index comes before embedding. It does not require
            ' the closing brace.
            Dim objPattern2 As New System.Text.RegularExpressions.Regex(
                "\{\s*(?:""index""\s*:\s*(?<idx>\d+)\s*,\s*)?""embedding""\s*:\s*\[(?<vec>[^\]]*)\]",
                System.Text.RegularExpressions.RegexOptions.Singleline)

            Dim localIdx As Integer = 0
            ' Each object is tried with the primary pattern first and then the fallback, and every
            ' search resumes right after the previous match.
            Dim m = objPattern.Match(responseJson, scanStart)
            If Not m.Success Then
                m = objPattern2.Match(responseJson, scanStart)
            End If
            Do While m.Success
                Dim idxStr = m.Groups("idx").Value
                ' Without an index field, the object's position in the reply is used. If the
                ' digits fail to parse, TryParse leaves idx at 0.
                Dim idx As Integer = localIdx
                If Not String.IsNullOrEmpty(idxStr) Then
                    Integer.TryParse(idxStr, NumberStyles.Integer, CultureInfo.InvariantCulture, idx)
                End If
                Dim vec = ParseFloatArray(m.Groups("vec").Value)
                matches.Add(Tuple.Create(idx, vec))
                localIdx += 1
                Dim nextStart = m.Index + m.Length
                Dim nextMatch = objPattern.Match(responseJson, nextStart)
                If Not nextMatch.Success Then
                    nextMatch = objPattern2.Match(responseJson, nextStart)
                End If
                m = nextMatch
            Loop

            ' Sorting by index restores request order; for example, items reported as index 1 then
            ' 0 come back as 0, 1.
            matches.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            Dim result As New List(Of Single())(matches.Count)
            For Each t In matches
                result.Add(t.Item2)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Splits the text between the brackets on commas and parses each part with the invariant
        ''' culture. Blank or unparsable parts are dropped and the array shrinks, so "0.5, ,x,1e-3"
        ''' yields {0.5, 0.001}.
        ''' </summary>
        Private Shared Function ParseFloatArray(body As String) As Single()
            If String.IsNullOrWhiteSpace(body) Then Return New Single() {}
            Dim parts = body.Split(","c)
            Dim values(parts.Length - 1) As Single
            Dim n As Integer = 0
            For i As Integer = 0 To parts.Length - 1
                Dim s = parts(i).Trim()
                If s.Length = 0 Then Continue For
                Dim f As Single
                If Single.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, f) Then
                    values(n) = f
                    n += 1
                End If
            Next
            If n = values.Length Then Return values
            Dim trimmed(n - 1) As Single
            Array.Copy(values, trimmed, n)
            Return trimmed
        End Function

        Private Shared Function EscapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Backslashes are doubled first, so the backslashes added by the later replacements
            ' are not doubled again.
            Dim r = s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
            ' Any other control characters are written as \u escapes.
            Dim sb As New StringBuilder(r.Length)
            For Each c As Char In r
                If c < ChrW(32) Then
                    sb.Append("\u").Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture))
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Shortens error-message excerpts to the first maxLen characters plus "...", so the limit
        ''' of 200 gives at most 203 characters.
        ''' </summary>
        Private Shared Function Truncate(s As String, maxLen As Integer) As String
            If String.IsNullOrEmpty(s) Then Return ""
            If s.Length <= maxLen Then Return s
            Return s.Substring(0, maxLen) & "..."
        End Function

    End Class
End Namespace
