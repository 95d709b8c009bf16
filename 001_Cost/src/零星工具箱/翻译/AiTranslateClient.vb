' Translates a batch of spreadsheet cell texts with one chat-completion request and maps the reply
' back to each cell's id. TranslateBatch loads the API key from the global settings store and
' builds a hand-assembled JSON body with BuildRequestBody. It posts the body through
' SiliconFlowApiClient with a timeout scaled to the text length, then pulls the reply text out
' with ExtractFirstContent and parses it with ParseTranslationItems. All JSON reading uses regular
' expressions and a small character scanner rather than a JSON library, and each reader falls back
' to looser patterns when the stricter ones find nothing. The constructor is private and every
' method is shared, so the class keeps no state between calls.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cost.DordeLix.Infrastructure
Imports Cost.DordeLix.Settings

Namespace 零星工具箱.翻译
Public NotInheritable Class AiTranslateClient
    Private Const ChatEndpoint As String = "https://api.siliconflow.cn/v1/chat/completions"
    ''' <summary>
    ''' Sent as the model field of every request; TranslateOptions has no way to change it.
    ''' </summary>
    Private Const TranslateModel As String = "zai-org/GLM-5.2"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns translations keyed by item id, compared ordinally. An empty or null list returns an
    ''' empty dictionary before settings are loaded or any request is sent. The result can lack ids
    ''' the model skipped, and can hold ids that were not in items, because the parsers accept any
    ''' id they find. It throws InvalidOperationException when no key is configured, when the reply
    ''' has no readable text, or when nothing in it can be matched to an id.
    ''' </summary>
    Public Shared Function TranslateBatch(items As IList(Of TranslateSelectionItem), options As TranslateOptions, Optional glossaryPrompt As String = "") As Dictionary(Of String, String)
        Dim result = New Dictionary(Of String, String)(StringComparer.Ordinal)
        If items Is Nothing OrElse items.Count = 0 Then
            Return result
        End If

        If options Is Nothing Then
            options = New TranslateOptions()
        End If

        Dim setting = AiGlobalSettingsStore.Load()
        If setting Is Nothing OrElse String.IsNullOrWhiteSpace(setting.ApiKey) Then
            Throw New InvalidOperationException("未配置 AI API Key，请先在 DordeLix 设置中配置。")
        End If

        Dim requestJson = BuildRequestBody(TranslateModel, items, options, glossaryPrompt)
        ' The timeout in milliseconds is the larger of the caller's value (raised to at least 10)
        ' and the length-based estimate. For example, TimeoutSeconds 30 with 2000 characters of
        ' text gives max(30, 140) = 140, so 140000 ms; the option can lengthen the wait but never
        ' shorten it below the estimate.
        Dim responseText = SiliconFlowApiClient.PostJson(setting.ApiKey, ChatEndpoint, requestJson, Math.Max(Math.Max(10, options.TimeoutSeconds), EstimateTimeoutSeconds(items)) * 1000, "选区翻译")
        Dim contentText = ExtractFirstContent(responseText)
        If String.IsNullOrWhiteSpace(contentText) Then
            ' An empty reply is reported with the API's own error message when one is found,
            ' otherwise with the first 500 characters of the raw response.
            Dim apiError = ExtractApiErrorMessage(responseText)
            If Not String.IsNullOrWhiteSpace(apiError) Then
                Throw New InvalidOperationException("AI 接口返回错误：" & apiError)
            End If
            Throw New InvalidOperationException("AI 未返回可解析的翻译内容。响应摘要：" & SiliconFlowApiClient.Truncate(responseText, 500))
        End If

        ' A reply wrapped in a ``` or ```json fence is reduced to the text inside the fence before
        ' the ids are matched.
        contentText = StripMarkdownCodeBlock(contentText).Trim()
        Dim parsed = ParseTranslationItems(contentText, items)
        If parsed.Count = 0 Then
            Throw New InvalidOperationException("AI 返回内容无法匹配单元格编号：" & SiliconFlowApiClient.Truncate(contentText, 300))
        End If
        Return parsed
    End Function

    ''' <summary>
    ''' The system message carries the instructions and the user message carries a second JSON
    ''' document with languages, ids and texts. That document is sent as a string value, so it is
    ''' escaped a second time when it is placed into the body.
    ''' </summary>
    Private Shared Function BuildRequestBody(model As String, items As IList(Of TranslateSelectionItem), options As TranslateOptions, glossaryPrompt As String) As String
        Dim instruction = "Translate Excel cell texts. Return only JSON: {""items"":[{""id"":""1"",""translation"":""...""}]}." & vbLf & _
                          "Keep each id unchanged. No markdown, no explanation." & vbLf & _
                          "Preserve numbers, units, prices, codes, models, brands, drawings, DN50/1.6MPa/PVC-U/m2-like tokens."
        If options.UseCostTerms Then
            instruction &= vbLf & "Use construction cost and bill-of-quantities terminology when applicable."
        End If
        If options.PreserveLineBreaks Then
            instruction &= vbLf & "Preserve line breaks when possible."
        End If
        ' The glossary text is appended verbatim as the last instruction line, so its wording
        ' reaches the model unchanged.
        If Not String.IsNullOrWhiteSpace(glossaryPrompt) Then
            instruction &= vbLf & glossaryPrompt
        End If

        Dim itemsJson As New StringBuilder()
        itemsJson.Append("{")
        itemsJson.Append("""source_language"":""").Append(EscapeJson(options.SourceLanguage)).Append(""",")
        itemsJson.Append("""target_language"":""").Append(EscapeJson(options.TargetLanguage)).Append(""",")
        itemsJson.Append("""items"":[")

        For i As Integer = 0 To items.Count - 1
            If i > 0 Then itemsJson.Append(",")
            itemsJson.Append("{""id"":""").Append(EscapeJson(items(i).Id)).Append(""",""text"":""").Append(EscapeJson(items(i).Text)).Append("""}")
        Next
        itemsJson.Append("]}")

        Dim body As New StringBuilder()
        body.Append("{")
        body.Append("""model"":""").Append(EscapeJson(model)).Append(""",")
        ' The low temperature keeps the output close to deterministic, which the strict
        ' id/translation JSON format depends on.
        body.Append("""temperature"":0.1,")
        body.Append("""max_tokens"":").Append(EstimateMaxTokens(items).ToString()).Append(",")
        body.Append("""messages"":[")
        body.Append("{""role"":""system"",""content"":""").Append(EscapeJson(instruction)).Append("""},")
        body.Append("{""role"":""user"",""content"":""").Append(EscapeJson(itemsJson.ToString())).Append("""}")
        body.Append("]}")
        Return body.ToString()
    End Function

    ''' <summary>
    ''' Output budget: 1.45 tokens per source character, plus 32 per item and 160 overhead, clamped
    ''' to 500..6000. For example, 3 items with 2000 characters in total give 2900 + 96 + 160 =
    ''' 3156, while 2 items with 100 characters give 369, which is raised to 500. A null Text counts
    ''' as zero characters.
    ''' </summary>
    Private Shared Function EstimateMaxTokens(items As IList(Of TranslateSelectionItem)) As Integer
        If items Is Nothing OrElse items.Count = 0 Then
            Return 300
        End If

        Dim totalChars As Integer = 0
        For Each item In items
            totalChars += If(item.Text, "").Length
        Next

        Dim estimated = CInt(Math.Ceiling(totalChars * 1.45)) + items.Count * 32 + 160
        Return Math.Max(500, Math.Min(6000, estimated))
    End Function

    ''' <summary>
    ''' Step function over the total character count: up to 1200 gives 90 s, up to 3200 gives 140 s,
    ''' up to 5200 gives 180 s, and anything above gives 240 s. For example, 1201 characters already
    ''' fall into the 140 s band.
    ''' </summary>
    Private Shared Function EstimateTimeoutSeconds(items As IList(Of TranslateSelectionItem)) As Integer
        If items Is Nothing OrElse items.Count = 0 Then
            Return 60
        End If

        Dim totalChars As Integer = 0
        For Each item In items
            totalChars += If(item.Text, "").Length
        Next

        If totalChars <= 1200 Then Return 90
        If totalChars <= 3200 Then Return 140
        If totalChars <= 5200 Then Return 180
        Return 240
    End Function

    ''' <summary>
    ''' Three passes are tried in order, and each later pass runs only when the earlier ones
    ''' produced nothing. The first pass takes item objects, the second a flat {"1":"..."} map, and
    ''' the third a positional string array. Within a pass, the first occurrence of an id wins and
    ''' later duplicates are ignored.
    ''' </summary>
    Private Shared Function ParseTranslationItems(json As String, sourceItems As IList(Of TranslateSelectionItem)) As Dictionary(Of String, String)
        Dim result = New Dictionary(Of String, String)(StringComparer.Ordinal)
        If String.IsNullOrWhiteSpace(json) Then Return result

        ' Each match runs from a '{' to its closing '}', skipping braces inside string values. An
        ' object holding nested objects, such as the outer one, is not matched as a whole, so
        ' each item object yields its own match.
        Dim matches = Regex.Matches(json, "\{(?:""(?:\\.|[^""\\])*""|[^{}""])*\}")
        For Each match As Match In matches
            Dim itemJson = match.Value
            Dim id = ExtractJsonScalarProperty(itemJson, "id")
            ' Alternative property names are tried in this order, and the first non-empty value is
            ' kept. An object with an id but an empty translation is skipped entirely.
            Dim translation = ExtractFirstStringProperty(itemJson, {"translation", "translated_text", "translated", "target_text", "result"})
            If Not String.IsNullOrEmpty(id) AndAlso Not String.IsNullOrEmpty(translation) AndAlso Not result.ContainsKey(id) Then
                result.Add(id, translation)
            End If
        Next

        If result.Count = 0 Then
            ParseIdValueMap(json, result)
        End If

        ' The positional fallback applies only when the array has exactly as many strings as there
        ' were items. For example, 3 items and ["a","b","c"] map the ids in order; a 2-string
        ' array maps nothing.
        If result.Count = 0 AndAlso sourceItems IsNot Nothing Then
            Dim arrayValues = ExtractFirstStringArray(json)
            If arrayValues.Count = sourceItems.Count Then
                For i As Integer = 0 To sourceItems.Count - 1
                    If Not result.ContainsKey(sourceItems(i).Id) Then
                        result.Add(sourceItems(i).Id, arrayValues(i))
                    End If
                Next
            End If
        End If

        Return result
    End Function

    Private Shared Function ExtractFirstStringProperty(json As String, propertyNames As IEnumerable(Of String)) As String
        If propertyNames Is Nothing Then Return ""

        For Each propertyName In propertyNames
            Dim value = ExtractJsonStringProperty(json, propertyName)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Accepts the id either as a JSON string or as a bare number, so "id":"7" and "id":7 both
    ''' yield "7". An empty string value falls through to the numeric search.
    ''' </summary>
    Private Shared Function ExtractJsonScalarProperty(json As String, propertyName As String) As String
        Dim value = ExtractJsonStringProperty(json, propertyName)
        If Not String.IsNullOrEmpty(value) Then Return value
        If String.IsNullOrWhiteSpace(json) OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""

        Dim pattern = """" & Regex.Escape(propertyName) & """\s*:\s*(?<value>-?\d+(?:\.\d+)?)"
        Dim match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not match.Success Then Return ""
        Return match.Groups("value").Value
    End Function

    ''' <summary>
    ''' Handles replies shaped as one object from digit-only keys to string values, such as
    ''' {"1":"text","2":"more"}. Values are unescaped, and existing keys in result are left
    ''' untouched.
    ''' </summary>
    Private Shared Sub ParseIdValueMap(json As String, result As Dictionary(Of String, String))
        If String.IsNullOrWhiteSpace(json) OrElse result Is Nothing Then Return

        Dim matches = Regex.Matches(json, """(?<id>\d+)""\s*:\s*""(?<value>(?:\\.|[^""])*)""", RegexOptions.Singleline)
        For Each match As Match In matches
            Dim id = match.Groups("id").Value
            If String.IsNullOrEmpty(id) OrElse result.ContainsKey(id) Then Continue For
            result.Add(id, UnescapeJsonFragment(match.Groups("value").Value))
        Next
    End Sub

    ''' <summary>
    ''' Prefers an array under an items, translations or results key, and otherwise takes the first
    ''' bracketed span anywhere in the text. Every quoted string inside it is collected in order.
    ''' </summary>
    Private Shared Function ExtractFirstStringArray(json As String) As List(Of String)
        Dim values As New List(Of String)()
        If String.IsNullOrWhiteSpace(json) Then Return values

        Dim match = Regex.Match(json, """(?:items|translations|results)""\s*:\s*\[(?<body>[\s\S]*?)\]", RegexOptions.IgnoreCase)
        If Not match.Success Then
            match = Regex.Match(json, "\[(?<body>[\s\S]*?)\]", RegexOptions.IgnoreCase)
        End If
        If Not match.Success Then Return values

        Dim bodyMatches = Regex.Matches(match.Groups("body").Value, """(?<value>(?:\\.|[^""])*)""", RegexOptions.Singleline)
        For Each itemMatch As Match In bodyMatches
            values.Add(UnescapeJsonFragment(itemMatch.Groups("value").Value))
        Next
        Return values
    End Function

    ''' <summary>
    ''' Re-wraps the captured inner text in quotes so ReadJsonString can decode its escape
    ''' sequences.
    ''' </summary>
    Private Shared Function UnescapeJsonFragment(value As String) As String
        If value Is Nothing Then Return ""
        Return ReadJsonString("""" & value & """", 0)
    End Function

    ''' <summary>
    ''' Finds the first occurrence of the key, case-insensitively and at any nesting depth, but only
    ''' where its value starts with a quote. The match ends on that opening quote, so its last index
    ''' is where ReadJsonString starts.
    ''' </summary>
    Private Shared Function ExtractJsonStringProperty(json As String, propertyName As String) As String
        If String.IsNullOrWhiteSpace(json) OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""

        Dim pattern = """" & Regex.Escape(propertyName) & """\s*:\s*"""
        Dim match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not match.Success Then Return ""

        Dim quoteIndex = match.Index + match.Length - 1
        Return ReadJsonString(json, quoteIndex)
    End Function

    ''' <summary>
    ''' Search order: the first string-valued "content" anywhere in the response, then a "content"
    ''' array of parts, then the other common text keys. reasoning_content is last, so it is used
    ''' only when nothing else holds text.
    ''' </summary>
    Private Shared Function ExtractFirstContent(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""
        Dim content = ExtractJsonStringProperty(json, "content")
        If Not String.IsNullOrWhiteSpace(content) Then Return content

        content = ExtractContentArrayText(json)
        If Not String.IsNullOrWhiteSpace(content) Then Return content

        content = ExtractFirstStringProperty(json, {"output_text", "text", "answer", "result", "reasoning_content"})
        If Not String.IsNullOrWhiteSpace(content) Then Return content

        Return ""
    End Function

    ''' <summary>
    ''' Joins the "text" fields of the content parts with line feeds. When no part has a "text" key,
    ''' every quoted string in the array is joined instead, so ["a","b"] becomes "a" and "b" on two
    ''' lines.
    ''' </summary>
    Private Shared Function ExtractContentArrayText(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""
        Dim contentBody = ExtractJsonArrayBody(json, "content")
        If String.IsNullOrWhiteSpace(contentBody) Then Return ""

        Dim values As New List(Of String)()
        Dim matches = Regex.Matches(contentBody, """text""\s*:\s*""(?<value>(?:\\.|[^""])*)""", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each match As Match In matches
            values.Add(UnescapeJsonFragment(match.Groups("value").Value))
        Next

        If values.Count = 0 Then
            Dim segmentMatches = Regex.Matches(contentBody, """(?<value>(?:\\.|[^""])*)""", RegexOptions.Singleline)
            For Each match As Match In segmentMatches
                values.Add(UnescapeJsonFragment(match.Groups("value").Value))
            Next
        End If

        Return String.Join(vbLf, values.ToArray()).Trim()
    End Function

    ''' <summary>
    ''' Walks each occurrence of the quoted name, skips the colon and any whitespace, and accepts
    ''' only a value that opens with '['. If the value is anything else, the search moves on to the
    ''' next occurrence, so a string-valued property of the same name is skipped.
    ''' </summary>
    Private Shared Function ExtractJsonArrayBody(json As String, propertyName As String) As String
        If String.IsNullOrWhiteSpace(json) OrElse String.IsNullOrWhiteSpace(propertyName) Then Return ""

        Dim pattern = """" & propertyName & """"
        Dim index = json.IndexOf(pattern, StringComparison.OrdinalIgnoreCase)
        While index >= 0
            Dim colonIndex = json.IndexOf(":"c, index + pattern.Length)
            If colonIndex < 0 Then Return ""

            Dim openIndex = colonIndex + 1
            While openIndex < json.Length AndAlso Char.IsWhiteSpace(json(openIndex))
                openIndex += 1
            End While
            If openIndex < json.Length AndAlso json(openIndex) = "["c Then
                Dim closeIndex = FindMatchingBracket(json, openIndex, "["c, "]"c)
                If closeIndex > openIndex Then
                    Return json.Substring(openIndex + 1, closeIndex - openIndex - 1)
                End If
            End If

            index = json.IndexOf(pattern, index + pattern.Length, StringComparison.OrdinalIgnoreCase)
        End While
        Return ""
    End Function

    ''' <summary>
    ''' The caller passes the index of the opening bracket. Depth counts open and close characters
    ''' outside strings, honoring backslash escapes, so brackets inside text do not count. It
    ''' returns -1 when the brackets never balance.
    ''' </summary>
    Private Shared Function FindMatchingBracket(text As String, startIndex As Integer, openChar As Char, closeChar As Char) As Integer
        If String.IsNullOrEmpty(text) OrElse startIndex < 0 OrElse startIndex >= text.Length Then Return -1

        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim escaping As Boolean = False

        For i As Integer = startIndex To text.Length - 1
            Dim ch = text(i)
            If inString Then
                If escaping Then
                    escaping = False
                ElseIf ch = "\"c Then
                    escaping = True
                ElseIf ch = """"c Then
                    inString = False
                End If
                Continue For
            End If

            If ch = """"c Then
                inString = True
            ElseIf ch = openChar Then
                depth += 1
            ElseIf ch = closeChar Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' The error object's body is captured up to its first '}' and re-wrapped in braces; its
    ''' message is preferred, then a string code. Without an error object, any "message" string in
    ''' the response is used.
    ''' </summary>
    Private Shared Function ExtractApiErrorMessage(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Dim errorMatch = Regex.Match(json, """error""\s*:\s*\{(?<body>[\s\S]*?)\}", RegexOptions.IgnoreCase)
        If errorMatch.Success Then
            Dim body = errorMatch.Groups("body").Value
            Dim message = ExtractJsonStringProperty("{" & body & "}", "message")
            If Not String.IsNullOrWhiteSpace(message) Then Return message
            message = ExtractJsonStringProperty("{" & body & "}", "code")
            If Not String.IsNullOrWhiteSpace(message) Then Return message
        End If

        Dim directMessage = ExtractJsonStringProperty(json, "message")
        If Not String.IsNullOrWhiteSpace(directMessage) Then Return directMessage

        Return ""
    End Function

    Private Shared Function ReadJsonString(json As String, quoteIndex As Integer) As String
        Dim sb As New StringBuilder()
        For i As Integer = quoteIndex + 1 To json.Length - 1
            Dim ch = json(i)
            If ch = """"c Then Exit For
            If ch = "\"c AndAlso i + 1 < json.Length Then
                i += 1
                Select Case json(i)
                    Case """"c : sb.Append(""""c)
                    Case "\"c : sb.Append("\"c)
                    Case "/"c : sb.Append("/"c)
                    Case "b"c : sb.Append(ChrW(8))
                    Case "f"c : sb.Append(ChrW(12))
                    Case "n"c : sb.Append(vbLf)
                    Case "r"c : sb.Append(vbCr)
                    Case "t"c : sb.Append(vbTab)
                    Case "u"c
                        Dim code As Integer
                        If i + 4 < json.Length AndAlso Integer.TryParse(json.Substring(i + 1, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture, code) Then
                            sb.Append(ChrW(code))
                            i += 4
                        End If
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
    ''' Only the first fenced block is kept, and any text outside it is discarded; text without a
    ''' fence is returned trimmed.
    ''' </summary>
    Private Shared Function StripMarkdownCodeBlock(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Dim trimmed = text.Trim()
        Dim match = Regex.Match(trimmed, "```(?:json)?\s*([\s\S]*?)\s*```", RegexOptions.IgnoreCase)
        If match.Success Then Return match.Groups(1).Value
        Return trimmed
    End Function

    ''' <summary>
    ''' A null value becomes an empty string before escaping, so absent ids, texts or languages are
    ''' sent as "".
    ''' </summary>
    Private Shared Function EscapeJson(value As String) As String
        Return SiliconFlowApiClient.EscapeJson(If(value, ""))
    End Function
End Class
End Namespace
