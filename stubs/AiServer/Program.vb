' Stand-in for the SiliconFlow / OpenAI-style AI API used by the add-in (not the real service).
' Listens on http://127.0.0.1:<port>/ and answers:
'   POST /v1/embeddings        vectors computed from the input text (hashed character 1- and 2-grams, L2-normalised)
'   POST /v1/rerank            relevance = character-bigram overlap between query and each document
'   POST /v1/chat/completions  a reply built from the request's messages (no fixed answers)
' Usage: AiServer.exe <port> [--exit-on-stdin-close]   (the flag lets a test harness stop it by closing stdin)
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Namespace AiServer
    Public Module Program
        Private Const Dimensions As Integer = 256

        Public Function Main(args As String()) As Integer
            Dim port As Integer
            If args.Length < 1 OrElse Not Integer.TryParse(args(0), port) Then
                Console.Error.WriteLine("usage: AiServer.exe <port>")
                Return 2
            End If
            If args.Contains("--exit-on-stdin-close") Then
                Dim watcher As New Threading.Thread(Sub()
                                                         Console.In.ReadToEnd()
                                                         Environment.Exit(0)
                                                     End Sub) With {.IsBackground = True}
                watcher.Start()
            End If
            Dim listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
            listener.Start()
            Console.WriteLine("AiServer listening on http://127.0.0.1:" & port.ToString(CultureInfo.InvariantCulture) & "/")
            Console.Out.Flush()
            While listener.IsListening
                Dim context = listener.GetContext()
                Threading.ThreadPool.QueueUserWorkItem(Sub(state) Handle(context))
            End While
            Return 0
        End Function

        Private Sub Handle(context As HttpListenerContext)
            Dim status = 200
            Dim reply As String
            Try
                Dim body As String
                Using reader As New IO.StreamReader(context.Request.InputStream, Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                Dim auth = If(context.Request.Headers("Authorization"), "")
                Dim request = TryCast(New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(body), Dictionary(Of String, Object))
                Dim path = context.Request.Url.AbsolutePath.TrimEnd("/"c)
                ' Any bearer token that is not empty is accepted. The real API answers 401 to a
                ' key it does not recognise, so this stub gives a normal reply even to a wrong
                ' key.
                If Not auth.StartsWith("Bearer ", StringComparison.Ordinal) OrElse auth.Trim().Length <= "Bearer".Length Then
                    status = 401
                    reply = "{""message"":""missing bearer api key""}"
                ElseIf context.Request.HttpMethod <> "POST" OrElse request Is Nothing Then
                    status = 400
                    reply = "{""message"":""POST a JSON object""}"
                ElseIf path.EndsWith("/v1/embeddings", StringComparison.Ordinal) Then
                    reply = Embeddings(request)
                ElseIf path.EndsWith("/v1/rerank", StringComparison.Ordinal) Then
                    reply = Rerank(request)
                ElseIf path.EndsWith("/v1/chat/completions", StringComparison.Ordinal) Then
                    reply = Chat(request)
                Else
                    status = 404
                    reply = "{""message"":""unknown path " & Esc(path) & """}"
                End If
            Catch ex As Exception
                status = 500
                reply = "{""message"":""" & Esc(ex.Message) & """}"
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(reply)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.OutputStream.Close()
        End Sub

        '---------------- embeddings ----------------
        Private Function Embeddings(request As Dictionary(Of String, Object)) As String
            Dim inputs As New List(Of String)()
            Dim raw = GetValue(request, "input")
            If TypeOf raw Is String Then
                inputs.Add(CStr(raw))
            ElseIf TypeOf raw Is Object() Then
                For Each o In DirectCast(raw, Object())
                    inputs.Add(Convert.ToString(o, CultureInfo.InvariantCulture))
                Next
            End If
            ' Vectors are always written as plain float arrays of the fixed length. A "dimensions"
            ' or "encoding_format" field in the request is ignored, whereas the OpenAI embeddings
            ' API honours both.
            Dim sb As New StringBuilder("{""object"":""list"",""data"":[")
            For i = 0 To inputs.Count - 1
                If i > 0 Then sb.Append(","c)
                sb.Append("{""embedding"":[")
                Dim vector = Embed(inputs(i))
                For d = 0 To vector.Length - 1
                    If d > 0 Then sb.Append(","c)
                    sb.Append(vector(d).ToString("0.######", CultureInfo.InvariantCulture))
                Next
                sb.Append("],""index"":").Append(i).Append(",""object"":""embedding""}")
            Next
            ' prompt_tokens here is the character count of all inputs, not a token count. The
            ' total_tokens field, which the OpenAI API also returns, is absent.
            sb.Append("],""model"":""").Append(Esc(Convert.ToString(GetValue(request, "model")))).Append(""",""usage"":{""prompt_tokens"":").Append(inputs.Sum(Function(t) t.Length)).Append("}}")
            Return sb.ToString()
        End Function

        Private Function Embed(text As String) As Double()
            Dim vector(Dimensions - 1) As Double
            Dim normalized = Normalize(text)
            For Each ch In normalized
                vector(Bucket(ch.ToString())) += 0.5
            Next
            For Each gram In Bigrams(normalized)
                vector(Bucket(gram)) += 1.0
            Next
            Dim norm = Math.Sqrt(vector.Sum(Function(v) v * v))
            If norm > 0 Then
                For d = 0 To vector.Length - 1
                    vector(d) /= norm
                Next
            End If
            Return vector
        End Function

        Private Function Bucket(gram As String) As Integer
            Dim hash As UInteger = 2166136261UI
            For Each ch In gram
                hash = CUInt((CULng(hash Xor CUInt(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL)
            Next
            Return CInt(hash Mod CUInt(Dimensions))
        End Function

        '---------------- rerank ----------------
        Private Function Rerank(request As Dictionary(Of String, Object)) As String
            Dim query = Convert.ToString(GetValue(request, "query"))
            Dim docs = If(TryCast(GetValue(request, "documents"), Object()), New Object() {})
            Dim topN = docs.Length
            If GetValue(request, "top_n") IsNot Nothing Then topN = Math.Max(1, Math.Min(docs.Length, Convert.ToInt32(GetValue(request, "top_n"), CultureInfo.InvariantCulture)))
            Dim scored = docs.Select(Function(d, i) Tuple.Create(i, Overlap(query, Convert.ToString(d)))).
                OrderByDescending(Function(t) t.Item2).ThenBy(Function(t) t.Item1).Take(topN).ToList()
            Dim sb As New StringBuilder("{""id"":""rerank-stand-in"",""results"":[")
            For k = 0 To scored.Count - 1
                If k > 0 Then sb.Append(","c)
                sb.Append("{""index"":").Append(scored(k).Item1).Append(",""relevance_score"":").Append(scored(k).Item2.ToString("0.######", CultureInfo.InvariantCulture)).Append("}")
            Next
            sb.Append("]}")
            Return sb.ToString()
        End Function

        ''' <summary>Dice coefficient of the two texts' character bigram sets (0..1).</summary>
        Private Function Overlap(a As String, b As String) As Double
            Dim left = New HashSet(Of String)(Bigrams(Normalize(a)))
            Dim right = New HashSet(Of String)(Bigrams(Normalize(b)))
            If left.Count = 0 OrElse right.Count = 0 Then Return 0
            Dim common = left.Where(Function(g) right.Contains(g)).Count()
            Return 2.0 * common / (left.Count + right.Count)
        End Function

        '---------------- chat ----------------
        Private Function Chat(request As Dictionary(Of String, Object)) As String
            Dim systemText As New StringBuilder()
            Dim userText As New StringBuilder()
            For Each m In If(TryCast(GetValue(request, "messages"), Object()), New Object() {})
                Dim message = TryCast(m, Dictionary(Of String, Object))
                If message Is Nothing Then Continue For
                Dim messageText = Convert.ToString(GetValue(message, "content"))
                If String.Equals(Convert.ToString(GetValue(message, "role")), "system", StringComparison.Ordinal) Then
                    systemText.AppendLine(messageText)
                Else
                    userText.AppendLine(messageText)
                End If
            Next
            Dim sys = systemText.ToString()
            Dim user = userText.ToString().Trim()
            Dim content As String
            ' The reply shape depends only on marker strings found in the prompt text. The model
            ' named in the request has no effect, unlike the real service, whose reply comes from
            ' that model.
            If user.Contains("【清单项】") AndAlso user.Contains("【候选定额") Then
                content = JudgeCandidates(user)
            ElseIf sys.Contains("<visible_thinking>") Then
                content = AnswerQuestion(user)
            ElseIf sys.Contains("""translation""") Then
                content = Translate(user)
            ElseIf sys.Contains("keywords") Then
                content = RewriteQuery(user)
            Else
                content = "收到：" & FirstLine(user)
            End If
            ' The result is always one JSON body. A request with "stream": true gets no
            ' server-sent event stream, as it would from the OpenAI API, and the usage block that
            ' API includes is missing.
            Return "{""id"":""chat-stand-in"",""object"":""chat.completion"",""choices"":[{""index"":0,""message"":{""role"":""assistant"",""content"":""" & Esc(content) & """},""finish_reason"":""stop""}],""model"":""" & Esc(Convert.ToString(GetValue(request, "model"))) & """}"
        End Function

        ''' <summary>Cost-estimate judge: picks the candidate (not marked violated) whose text overlaps the bill row most.</summary>
        Private Function JudgeCandidates(user As String) As String
            Dim billPart = user.Substring(0, user.IndexOf("【候选定额", StringComparison.Ordinal))
            Dim billText = String.Join(" ", billPart.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).
                Where(Function(l) l.StartsWith("名称:") OrElse l.StartsWith("工艺特征:") OrElse l.StartsWith("规格:")).
                Select(Function(l) l.Substring(l.IndexOf(":"c) + 1).Trim()))
            Dim candidatePart = user.Substring(user.IndexOf("【候选定额", StringComparison.Ordinal))
            Dim endRules = candidatePart.IndexOf("【决策规则", StringComparison.Ordinal)
            If endRules > 0 Then candidatePart = candidatePart.Substring(0, endRules)
            Dim blocks = Regex.Split(candidatePart, "(?m)^(?=\d+\.\s*$)")
            Dim bestIndex = 0
            Dim bestScore = -1.0
            For Each block In blocks
                Dim head = Regex.Match(block, "^(\d+)\.\s*$", RegexOptions.Multiline)
                If Not head.Success Then Continue For
                If block.Contains("✗ 违反") Then Continue For
                Dim nameLine = Regex.Match(block, "名称:\s*(.*)")
                Dim specLine = Regex.Match(block, "规格:\s*(.*)")
                Dim score = Overlap(billText, nameLine.Groups(1).Value & " " & specLine.Groups(1).Value)
                If score > bestScore Then
                    bestScore = score
                    bestIndex = Integer.Parse(head.Groups(1).Value, CultureInfo.InvariantCulture)
                End If
            Next
            If bestIndex = 0 Then
                Return "{""analysis"":""所有候选规格均违反"",""index"":0,""confidence"":0,""reason"":""候选均不满足规格约束""}"
            End If
            Dim confidence = Math.Round(0.5 + 0.5 * Math.Max(0, bestScore), 2)
            Return "{""analysis"":""按名称与规格字面重合度比较候选"",""index"":" & bestIndex.ToString(CultureInfo.InvariantCulture) &
                ",""confidence"":" & confidence.ToString("0.00", CultureInfo.InvariantCulture) &
                ",""reason"":""候选 " & bestIndex.ToString(CultureInfo.InvariantCulture) & " 与清单字面重合度最高（" & bestScore.ToString("0.00", CultureInfo.InvariantCulture) & "）""}"
        End Function

        ''' <summary>Knowledge Q&amp;A: answers with the question and the reference lines it was given.</summary>
        Private Function AnswerQuestion(user As String) As String
            Dim lines = user.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim question = lines.FirstOrDefault(Function(l) l.StartsWith("用户问题："))
            question = If(question Is Nothing, FirstLine(user), question.Substring("用户问题：".Length))
            Dim refs = lines.Where(Function(l) Regex.IsMatch(l, "^\[\d+\]")).ToList()
            Dim answer As New StringBuilder()
            answer.Append("关于「").Append(question.Trim()).Append("」，知识库资料如下：")
            For Each r In refs.Take(3)
                answer.Append(vbLf).Append(r.Trim())
            Next
            Return "<visible_thinking>问题：" & question.Trim() & vbLf & "可用资料 " & refs.Count.ToString(CultureInfo.InvariantCulture) & " 条，取前 " & Math.Min(3, refs.Count).ToString(CultureInfo.InvariantCulture) & " 条作答。</visible_thinking>" &
                "<answer>" & answer.ToString() & "</answer>"
        End Function

        Private Function RewriteQuery(user As String) As String
            Dim words = Regex.Split(FirstLine(user), "[\s,，。；;、:：?？]+").Where(Function(w) w.Length > 0).Distinct().ToList()
            Return "{""keywords"":[" & String.Join(",", words.Select(Function(w) """" & Esc(w) & """")) & "],""synonyms"":[]}"
        End Function

        Private Function Translate(user As String) As String
            Dim payload = TryCast(New JavaScriptSerializer().DeserializeObject(user), Dictionary(Of String, Object))
            Dim target = Convert.ToString(GetValue(payload, "target_language"))
            Dim items = If(TryCast(GetValue(payload, "items"), Object()), New Object() {})
            Dim parts = items.OfType(Of Dictionary(Of String, Object)).Select(Function(it) "{""id"":""" & Esc(Convert.ToString(GetValue(it, "id"))) & """,""translation"":""" & Esc("[" & target & "] " & Convert.ToString(GetValue(it, "text"))) & """}")
            Return "{""items"":[" & String.Join(",", parts) & "]}"
        End Function

        '---------------- helpers ----------------
        Private Function Normalize(text As String) As String
            Return New String(If(text, "").ToLowerInvariant().Where(Function(ch) Not Char.IsWhiteSpace(ch) AndAlso Not Char.IsPunctuation(ch)).ToArray())
        End Function

        Private Iterator Function Bigrams(text As String) As IEnumerable(Of String)
            If text.Length = 1 Then Yield text
            For i = 0 To text.Length - 2
                Yield text.Substring(i, 2)
            Next
        End Function

        Private Function FirstLine(text As String) As String
            Dim line = If(text, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            Return If(line, "")
        End Function

        Private Function GetValue(map As Dictionary(Of String, Object), key As String) As Object
            Dim value As Object = Nothing
            If map IsNot Nothing AndAlso map.TryGetValue(key, value) Then Return value
            Return Nothing
        End Function

        ''' <summary>JSON string escape; non-ASCII stays raw UTF-8 (some parsers in the add-in do not decode \u escapes).</summary>
        Private Function Esc(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            Dim sb As New StringBuilder()
            For Each ch In s
                Select Case ch
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(ch) < 32 Then sb.Append("\u").Append(AscW(ch).ToString("x4")) Else sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Module
End Namespace
