' Turns a user question into search keywords and synonyms, using a chat-completion model when it
' can and a local tokenizer otherwise. Rewrite always builds the local tokens first and calls the
' remote model only when an API key is present. The reply is read by a chain of small hand-written
' scanners rather than a JSON library: extract the message content, strip a code fence, then read
' the two string arrays. An exception, an unparseable reply or an empty keyword list falls back to
' the local tokens, and UsedLlmRewrite records which path filled Keywords.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cost.DordeLix.Infrastructure

Namespace DordeLix.Rag
Public NotInheritable Class LlmQueryRewriteService
    Private Sub New()
    End Sub

    Private Const ChatEndpoint As String = "https://api.siliconflow.cn/v1/chat/completions"

    ''' <summary>
    ''' Relies on QueryRewriteResult starting with non-null Keywords and Synonyms lists, because
    ''' ParseLlmResponse appends to them. ElapsedMs covers the local tokenizing plus any remote
    ''' round trip.
    ''' </summary>
    Public Shared Function Rewrite(question As String, apiKey As String, model As String) As QueryRewriteResult
        Dim result As New QueryRewriteResult()
        result.OriginalQuestion = (If(question, "")).Trim()
        ' A blank or null question returns at once, so Keywords, UsedLlmRewrite and ElapsedMs keep
        ' their default values.
        If result.OriginalQuestion.Length = 0 Then Return result

        Dim sw = Stopwatch.StartNew()

        ' Computed before the API-key check so that every fallback branch below can reuse the same
        ' list.
        Dim localKeywords As List(Of String) = LocalTokenize(result.OriginalQuestion)

        If String.IsNullOrWhiteSpace(apiKey) Then
            result.Keywords = localKeywords
            result.UsedLlmRewrite = False
            result.ElapsedMs = sw.ElapsedMilliseconds
            Return result
        End If

        Try
            Dim responseJson As String = CallRewriteModel(result.OriginalQuestion, apiKey, model)
            Dim parsed As Boolean = ParseLlmResponse(responseJson, result)
            ' Any synonyms the parser already added stay on the result even when Keywords falls
            ' back to the local tokens.
            If Not parsed OrElse result.Keywords.Count = 0 Then
                result.Keywords = localKeywords
                result.UsedLlmRewrite = False
            Else
                result.UsedLlmRewrite = True
            End If
        Catch
            result.Keywords = localKeywords
            result.UsedLlmRewrite = False
        End Try

        result.ElapsedMs = sw.ElapsedMilliseconds
        Return result
    End Function

    ''' <summary>
    ''' Returns lowercased letter/digit runs and then CJK bigrams, each kept once in first-seen
    ''' order. Example: "混凝土C30强度" gives the run "混凝土c30强度" (CJK characters count as letters), then
    ''' the bigrams 混凝, 凝土, 土强 and 强度.
    ''' </summary>
    Private Shared Function LocalTokenize(text As String) As List(Of String)
        Dim tokens As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return tokens

        Dim normalized As String = text.Trim().ToLowerInvariant()

        For Each m As Match In Regex.Matches(normalized, "[\p{L}\p{N}]+")
            Dim token As String = m.Value.Trim()
            If token.Length > 0 AndAlso Not tokens.Contains(token) Then
                tokens.Add(token)
            End If
        Next

        ' CJK characters are collected from the whole text before pairing, so bigrams also span
        ' characters that other text separates, such as 土强 in the example above.
        Dim cjkChars As New List(Of Char)()
        For Each ch As Char In normalized
            If IsCjk(ch) Then cjkChars.Add(ch)
        Next
        For i As Integer = 0 To cjkChars.Count - 2
            Dim bigram As String = cjkChars(i).ToString() & cjkChars(i + 1).ToString()
            If Not tokens.Contains(bigram) Then tokens.Add(bigram)
        Next

        Return tokens
    End Function

    ''' <summary>
    ''' Covers the CJK Unified Ideographs block and Extension A. A single UTF-16 Char cannot hold a
    ''' supplementary-plane ideograph, so those never count.
    ''' </summary>
    Private Shared Function IsCjk(ch As Char) As Boolean
        Dim code As Integer = AscW(ch)
        Return (code >= &H4E00 AndAlso code <= &H9FFF) OrElse
               (code >= &H3400 AndAlso code <= &H4DBF)
    End Function

    Private Shared Function CallRewriteModel(question As String, apiKey As String, model As String) As String
        ' A blank model name is replaced by a fixed default.
        If String.IsNullOrWhiteSpace(model) Then model = "Pro/zai-org/GLM-5.1"

        ' The prompt asks for one JSON object with "keywords" and "synonyms" string arrays,
        ' lowercased and without punctuation. ParseLlmResponse depends on that shape but also
        ' accepts it wrapped in a code fence.
        Dim systemPrompt As String = "你是一个造价/工程知识库的查询改写助手。用户会输入一个自然语言问题，你需要：" & vbLf &
            "1. 提取核心关键词（去掉疑问词、助词等无意义词）" & vbLf &
            "2. 为专业术语生成同义词/近义词/简称（如：混凝土→砼，钢筋→钢材，人工费→人工单价，m³→立方米）" & vbLf &
            "3. 严格按以下 JSON 格式输出，不要输出其他任何内容：" & vbLf &
            "{""keywords"":[""关键词1"",""关键词2""],""synonyms"":[""同义词1"",""同义词2""]}" & vbLf &
            "注意：关键词和同义词都小写化，去掉标点符号，每个词尽量简短精准。"

        ' The request body is built by string concatenation, with every string value passed
        ' through EscapeJson. A low temperature and a 300-token cap keep the reply short and
        ' stable.
        Dim body As String = "{"
        body &= """model"":""" & SiliconFlowApiClient.EscapeJson(model) & ""","
        body &= """temperature"":0.1,"
        body &= """max_tokens"":300,"
        body &= """messages"":["
        body &= "{""role"":""system"",""content"":""" & SiliconFlowApiClient.EscapeJson(systemPrompt) & """},"
        body &= "{""role"":""user"",""content"":""" & SiliconFlowApiClient.EscapeJson(question) & """}"
        body &= "]}"

        ' Returns the raw response text. Exceptions from the client propagate to the Catch in
        ' Rewrite.
        Return SiliconFlowApiClient.PostJson(apiKey, ChatEndpoint, body, 15000, "查询改写")
    End Function

    ''' <summary>
    ''' Keywords and synonyms are trimmed, lowercased and added only if not already present. The
    ''' result is True only when at least one keyword ends up in result.Keywords.
    ''' </summary>
    Private Shared Function ParseLlmResponse(response As String, result As QueryRewriteResult) As Boolean
        If String.IsNullOrWhiteSpace(response) Then Return False

        Dim content As String = ExtractContentFromChatResponse(response)
        If String.IsNullOrWhiteSpace(content) Then Return False

        content = StripMarkdownCodeBlock(content).Trim()

        Dim keywordsArr As List(Of String) = ExtractJsonStringArray(content, "keywords")
        If keywordsArr IsNot Nothing Then
            For Each kw In keywordsArr
                Dim k As String = kw.Trim().ToLowerInvariant()
                If k.Length > 0 AndAlso Not result.Keywords.Contains(k) Then
                    result.Keywords.Add(k)
                End If
            Next
        End If

        Dim synonymsArr As List(Of String) = ExtractJsonStringArray(content, "synonyms")
        If synonymsArr IsNot Nothing Then
            For Each syn In synonymsArr
                Dim s As String = syn.Trim().ToLowerInvariant()
                If s.Length > 0 AndAlso Not result.Synonyms.Contains(s) Then
                    result.Synonyms.Add(s)
                End If
            Next
        End If

        Return result.Keywords.Count > 0
    End Function

    ''' <summary>
    ''' Takes the first "content" key (case-insensitive), then the next colon, then the next quote,
    ''' and decodes the string from there. Returns "" when any of these is missing.
    ''' </summary>
    Private Shared Function ExtractContentFromChatResponse(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim key As String = """content"""
        Dim idx As Integer = json.IndexOf(key, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return ""

        idx = json.IndexOf(":"c, idx + key.Length)
        If idx < 0 Then Return ""

        idx = json.IndexOf(""""c, idx)
        If idx < 0 Then Return ""

        Return ReadJsonString(json, idx)
    End Function

    ''' <summary>
    ''' Decodes from the character after the opening quote up to the first unescaped quote. An
    ''' unterminated string returns everything up to the end of the text.
    ''' </summary>
    Private Shared Function ReadJsonString(json As String, quoteIndex As Integer) As String
        Dim sb As New StringBuilder()
        For i As Integer = quoteIndex + 1 To json.Length - 1
            Dim ch As Char = json(i)
            If ch = """"c Then Exit For

            If ch = "\"c AndAlso i + 1 < json.Length Then
                i += 1
                Select Case json(i)
                    Case """"c
                        sb.Append(""""c)
                    Case "\"c
                        sb.Append("\"c)
                    Case "/"c
                        sb.Append("/"c)
                    Case "n"c
                        sb.Append(vbLf)
                    Case "r"c
                        sb.Append(vbCr)
                    Case "t"c
                        sb.Append(vbTab)
                    Case "u"c
                        Dim code As Integer
                        If i + 4 < json.Length AndAlso Integer.TryParse(json.Substring(i + 1, 4), System.Globalization.NumberStyles.AllowHexSpecifier, System.Globalization.CultureInfo.InvariantCulture, code) Then
                            sb.Append(ChrW(code))
                            i += 4
                        Else
                            sb.Append(json(i))
                        End If
                    ' Any other escaped character is kept as the character itself, without the
                    ' backslash.
                    Case Else
                        sb.Append(json(i))
                End Select
            Else
                sb.Append(ch)
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the inside of the first fenced block, whose opening fence may carry a "json" tag.
    ''' For example, "```json {...} ```" gives "{...}". Text without a fence is returned trimmed.
    ''' </summary>
    Private Shared Function StripMarkdownCodeBlock(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        Dim raw As String = text.Trim()

        Dim m As Match = Regex.Match(raw, "```(?:json)?\s*([\s\S]*?)\s*```", RegexOptions.IgnoreCase)
        If m.Success Then
            Return m.Groups(1).Value
        End If

        Return raw
    End Function

    ''' <summary>
    ''' Finds the first occurrence of the quoted key (case-insensitive) and reads the string
    ''' elements of the array after it. For example, {"keywords":["混凝土","c30"]} gives [混凝土, c30].
    ''' Returns an empty list when the key is absent.
    ''' </summary>
    Private Shared Function ExtractJsonStringArray(json As String, key As String) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrWhiteSpace(json) OrElse String.IsNullOrWhiteSpace(key) Then Return result

        Dim pattern As String = """" & key & """"
        Dim idx As Integer = json.IndexOf(pattern, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return result

        idx = json.IndexOf(":"c, idx + pattern.Length)
        If idx < 0 Then Return result

        Dim bracketIdx As Integer = json.IndexOf("["c, idx)
        If bracketIdx < 0 Then Return result

        ' Only whitespace may sit between the colon and '['. Anything else means the key's value
        ' is not an array, and an empty list is returned rather than reading some later array.
        Dim between As String = json.Substring(idx + 1, bracketIdx - idx - 1).Trim()
        If between.Length > 0 Then Return result

        Dim arrStart As Integer = bracketIdx + 1
        Dim i As Integer = arrStart

        While i < json.Length
            While i < json.Length AndAlso (Char.IsWhiteSpace(json(i)) OrElse json(i) = ","c)
                i += 1
            End While

            If i >= json.Length OrElse json(i) = "]"c Then Exit While

            If json(i) = """"c Then
                Dim s As String = ReadJsonString(json, i)
                result.Add(s)
                ' ReadJsonString does not report where the string ended, so this scan moves past
                ' the closing quote by looking for a quote not preceded by a backslash.
                i += 1
                While i < json.Length
                    If json(i) = """"c AndAlso json(i - 1) <> "\"c Then
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
            Else
                ' Non-string elements such as numbers are skipped one character at a time, so only
                ' string elements are returned.
                i += 1
            End If
        End While

        Return result
    End Function

End Class
End Namespace
