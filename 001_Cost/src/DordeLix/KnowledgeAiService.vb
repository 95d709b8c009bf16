' Answers knowledge-base questions for the Excel side and returns every result as a hand-built
' JSON string with a type of init, answer or error. Ask first runs the shared search service and
' turns its ranked candidates into KnowledgeAiHit objects. With no hits or no API key it answers
' locally from those hits. Otherwise it posts the question, any selection text and the hit context
' to a chat model, then parses the tagged reply into an answer and a visible thinking summary. Any
' exception from the model call falls back to the local answer, so a failed AI call still yields
' an answer JSON with aiUsed false.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cost.DordeLix.Infrastructure
Imports Cost.DordeLix.Settings
Imports Cost.知识库.AI成本测算

Namespace DordeLix

    ''' <summary>
    ''' Holds only shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Public NotInheritable Class KnowledgeAiService
        ''' <summary>
        ''' Every chat request goes to this one chat-completions endpoint, whichever model is
        ''' selected.
        ''' </summary>
        Private Const ChatEndpoint As String = "https://api.siliconflow.cn/v1/chat/completions"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Gives the UI its starting model and model list; a missing settings object or blank
        ''' ChatModel falls back to the first entry of the fixed list.
        ''' </summary>
        Public Shared Function BuildInitialStateJson() As String
            Dim settings = AiGlobalSettingsStore.Load()
            Dim currentModel As String = If(settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.ChatModel), "Qwen/Qwen3-8B", settings.ChatModel.Trim())
            Return "{""type"":""init"",""model"":""" & SiliconFlowApiClient.EscapeJson(currentModel) & """,""models"":[""Qwen/Qwen3-8B"",""Pro/zai-org/GLM-5.1"",""Qwen/Qwen3-235B-A22B-Instruct-2507"",""deepseek-ai/DeepSeek-V3""]}"
        End Function

        ''' <summary>
        ''' Always returns JSON, never throws for model failures: error JSON for a blank question,
        ''' otherwise answer JSON whose aiUsed is true only when the chat call returned without an
        ''' exception.
        ''' </summary>
        Public Shared Function Ask(question As String, requestedModel As String, Optional selectionText As String = "", Optional progressCallback As Action(Of String) = Nothing) As String
            Dim query = If(question, "").Trim()
            If query.Length = 0 Then Return BuildErrorJson("请输入要查询的知识库问题。")

            Dim settings = AiGlobalSettingsStore.Load()
            If settings Is Nothing Then settings = New AiGlobalSettings()
            ' A non-blank requested model wins over the saved one, and the saved one over the
            ' hard-coded default, so the UI picker can override settings per question.
            Dim model = If(String.IsNullOrWhiteSpace(requestedModel), settings.ChatModel, requestedModel.Trim())
            If String.IsNullOrWhiteSpace(model) Then model = "Qwen/Qwen3-8B"

            ReportProgress(progressCallback, "正在检索知识库...")
            ' The full search result is kept beside the hits because its flags and counts feed the
            ' retrieval-status text in every answer path below.
            Dim retrieveResult = Rag.RagSearchService.Search(query, settings)
            Dim hits = BuildHits(retrieveResult)
            ' With zero hits the model is never called, even when a key is set; the search
            ' warning, if any, goes between the fixed no-hit sentence and the advice line.
            If hits.Count = 0 Then
                Dim noHitMessage = "知识库里没有检索到足够接近的条目。"
                If retrieveResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(retrieveResult.Warning) Then
                    noHitMessage &= vbLf & retrieveResult.Warning
                End If
                noHitMessage &= vbLf & "可以换一个更具体的关键词，或在 AI设置 中检查向量化知识库范围。"
                Return BuildAnswerJson(noHitMessage, hits, False, BuildDisplayThinking(query, hits, retrieveResult, "未命中足够接近的知识库条目，当前只返回检索诊断和下一步建议。"))
            End If

            ' A missing key is not an error: the user still gets the top hits, prefixed by the
            ' retrieval summary, and aiUsed stays false.
            If String.IsNullOrWhiteSpace(settings.ApiKey) Then
                Dim localAnswer = BuildLocalAnswer(query, hits, BuildRetrievalPrefix(retrieveResult, "未配置 API Key，当前只展示知识库检索结果。"))
                Return BuildAnswerJson(localAnswer, hits, False, BuildDisplayThinking(query, hits, retrieveResult, "未配置 API Key，因此没有调用大模型；下面基于本地检索命中结果组织回答。"))
            End If

            Try
                ReportProgress(progressCallback, "检索到 " & hits.Count.ToString() & " 条，正在生成回答...")
                Dim generation = CallChatModel(query, selectionText, model, settings.ApiKey, hits)
                Dim answer = If(generation Is Nothing, "", generation.Answer)
                ' An empty or tag-less reply that leaves a blank answer is replaced by the local
                ' top-hit answer, but aiUsed stays true because the call itself succeeded.
                If String.IsNullOrWhiteSpace(answer) Then answer = BuildLocalAnswer(query, hits, "")
                Return BuildAnswerJson(answer, hits, True, BuildDisplayThinking(query, hits, retrieveResult, If(generation Is Nothing, "", generation.VisibleThinking)))
            Catch ex As Exception
                Return BuildAnswerJson(BuildLocalAnswer(query, hits, "AI 调用失败，已返回本地检索结果：" & ex.Message), hits, False, BuildDisplayThinking(query, hits, retrieveResult, "AI 调用失败，已降级为本地检索摘要：" & ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Exceptions thrown by the progress callback are swallowed so a broken UI hook cannot
        ''' abort the search or the model call.
        ''' </summary>
        Private Shared Sub ReportProgress(callback As Action(Of String), message As String)
            If callback Is Nothing Then Return
            Try
                callback.Invoke(message)
            Catch
            End Try
        End Sub

        Public Shared Function WriteBackText(text As String) As String
            Return KnowledgeAiExcelInteractionService.WriteTextToActiveCell(text)
        End Function

        Public Shared Function WriteBackTable(tsv As String) As String
            Return KnowledgeAiExcelInteractionService.WriteTableToActiveCell(tsv)
        End Function

        ''' <summary>
        ''' Turns the search service's ordered candidates into hits whose score falls with position:
        ''' for 3 candidates the scores are 3, 2, 1, so the first candidate keeps the highest score.
        ''' A null result or null candidate list gives an empty list, which Ask treats as no hits.
        ''' </summary>
        Private Shared Function BuildHits(retrieveResult As Rag.RagSearchResult) As List(Of KnowledgeAiHit)
            Dim hits As New List(Of KnowledgeAiHit)
            If retrieveResult Is Nothing OrElse retrieveResult.Candidates Is Nothing Then Return hits
            Dim order = 0
            For Each candidate In retrieveResult.Candidates
                order += 1
                hits.Add(New KnowledgeAiHit(candidate, retrieveResult.Candidates.Count - order + 1))
            Next
            Return hits
        End Function

        ''' <summary>
        ''' Builds a one-line retrieval summary joined with full-width semicolons; the fallback text
        ''' comes first, and with no fallback and nothing flagged the result is an empty string,
        ''' which BuildDisplayThinking replaces with a default line.
        ''' </summary>
        Private Shared Function BuildRetrievalPrefix(retrieveResult As Rag.RagSearchResult, fallback As String) As String
            Dim parts As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(fallback) Then parts.Add(fallback)
            If retrieveResult IsNot Nothing Then
                If retrieveResult.UsedSemanticRetrieval Then parts.Add("已启用向量检索")
                If retrieveResult.UsedReranker Then parts.Add("已启用 rerank 精排")
                ' The rewritten search terms are shown only when the rewrite flag is set and at
                ' least one term exists; the elapsed time is shown whenever the flag is set.
                If retrieveResult.UsedLlmRewrite Then
                    Dim termsText = ""
                    If retrieveResult.RewrittenSearchTerms IsNot Nothing AndAlso retrieveResult.RewrittenSearchTerms.Count > 0 Then
                        termsText = "（搜索词：" & String.Join("、", retrieveResult.RewrittenSearchTerms.ToArray()) & "）"
                    End If
                    parts.Add("已通过 LLM 改写" & termsText & "，耗时 " & retrieveResult.RewriteElapsedMs.ToString() & "ms")
                End If
                If retrieveResult.FuzzyMatchHitCount > 0 Then
                    parts.Add("模糊匹配命中 " & retrieveResult.FuzzyMatchHitCount.ToString() & " 条")
                End If
                If Not String.IsNullOrWhiteSpace(retrieveResult.Warning) Then parts.Add(retrieveResult.Warning)
            End If
            Return String.Join("；", parts.ToArray())
        End Function

        ''' <summary>
        ''' Purely lexical ranking over the filtered quota candidates: each candidate is scored by
        ''' CalculateScore, zero scores are dropped, the rest are sorted by score descending and cut
        ''' to the first limit entries.
        ''' </summary>
        Private Shared Function Retrieve(question As String, settings As AiMatchSettings, limit As Integer) As List(Of KnowledgeAiHit)
            Dim candidates = QuotaIndexStore.GetFilteredCandidates(settings)
            Dim hits As New List(Of KnowledgeAiHit)
            If candidates Is Nothing Then Return hits

            Dim tokens = Tokenize(question)
            For Each candidate In candidates
                If candidate Is Nothing Then Continue For
                Dim score = CalculateScore(BuildCandidateSearchText(candidate), tokens, question)
                If score <= 0 Then Continue For
                hits.Add(New KnowledgeAiHit(candidate, score))
            Next

            hits.Sort(Function(a, b) b.Score.CompareTo(a.Score))
            If hits.Count > limit Then hits.RemoveRange(limit, hits.Count - limit)
            Return hits
        End Function

        ''' <summary>
        ''' Lower-cases with the invariant culture and splits on runs of letters and digits, keeping
        ''' the first occurrence of each token. A run of Chinese characters with no spaces stays one
        ''' token, so "C20 混凝土" gives "c20" and "混凝土".
        ''' </summary>
        Private Shared Function Tokenize(value As String) As List(Of String)
            Dim result As New List(Of String)()
            If String.IsNullOrWhiteSpace(value) Then Return result
            For Each tokenMatch As Match In Regex.Matches(value.ToLowerInvariant(), "[\p{L}\p{N}]+")
                Dim token = tokenMatch.Value.Trim()
                If token.Length > 0 AndAlso Not result.Contains(token) Then result.Add(token)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Adds 10 when the whole lower-cased question appears in the text, plus min(5, length) for
        ''' each token found. With tokens "c20" and "混凝土", a text holding both words apart scores 3
        ''' + 3 = 6, and one holding "c20 混凝土" verbatim scores 16.
        ''' </summary>
        Private Shared Function CalculateScore(text As String, tokens As List(Of String), question As String) As Double
            If String.IsNullOrWhiteSpace(text) Then Return 0
            Dim normalized = text.ToLowerInvariant()
            Dim score As Double = 0
            If Not String.IsNullOrWhiteSpace(question) AndAlso normalized.Contains(question.ToLowerInvariant()) Then score += 10
            For Each token In tokens
                If token.Length = 0 Then Continue For
                ' Capping each token at 5 keeps one long token from outweighing several shorter
                ' matches.
                If normalized.Contains(token) Then score += Math.Min(5, token.Length)
            Next
            Return score
        End Function

        ''' <summary>
        ''' Flattens every searchable field and each RawData key:value pair into one space-separated
        ''' string; null fields append nothing, so they only leave an extra space.
        ''' </summary>
        Private Shared Function BuildCandidateSearchText(candidate As QuotaCandidate) As String
            Dim builder As New StringBuilder()
            builder.Append(candidate.SourceFile).Append(" ")
            builder.Append(candidate.NodePath).Append(" ")
            builder.Append(candidate.Name).Append(" ")
            builder.Append(candidate.Spec).Append(" ")
            builder.Append(candidate.Unit).Append(" ")
            builder.Append(candidate.MaterialPrice).Append(" ")
            builder.Append(candidate.OtherPrice).Append(" ")
            builder.Append(candidate.LossRate).Append(" ")
            builder.Append(candidate.Brand).Append(" ")
            builder.Append(candidate.Remark).Append(" ")
            If candidate.RawData IsNot Nothing Then
                For Each pair In candidate.RawData
                    builder.Append(pair.Key).Append(":").Append(pair.Value).Append(" ")
                Next
            End If
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Lists at most the first three hits with their summaries; an empty hit list leaves only
        ''' the heading line, because the loop bound becomes -1.
        ''' </summary>
        Private Shared Function BuildLocalAnswer(question As String, hits As List(Of KnowledgeAiHit), prefix As String) As String
            Dim builder As New StringBuilder()
            If Not String.IsNullOrWhiteSpace(prefix) Then builder.AppendLine(prefix.Trim()).AppendLine()
            builder.AppendLine("根据当前知识库，和这个问题最相关的内容如下：")
            For i = 0 To Math.Min(2, hits.Count - 1)
                builder.Append(i + 1).Append(". ").AppendLine(hits(i).Title)
                If Not String.IsNullOrWhiteSpace(hits(i).Summary) Then builder.AppendLine("   " & hits(i).Summary)
            Next
            Return builder.ToString().Trim()
        End Function

        ''' <summary>
        ''' Numbers the hits [1], [2], … in the user message in the same order as the refs array and
        ''' the source list in the thinking text, so citations in the answer line up with both.
        ''' </summary>
        Private Shared Function CallChatModel(question As String, selectionText As String, model As String, apiKey As String, hits As List(Of KnowledgeAiHit)) As KnowledgeAiGeneration
            Dim context As New StringBuilder()
            For i = 0 To hits.Count - 1
                context.AppendLine("[" & (i + 1).ToString() & "] " & hits(i).ToPromptText())
            Next

            Dim userText = "用户问题：" & question
            If Not String.IsNullOrWhiteSpace(selectionText) Then
                userText &= vbLf & "Excel 当前选区：" & selectionText
            End If
            If context.Length > 0 Then
                userText &= vbLf & vbLf & "可参考的知识库资料（仅作背景增强，已简化列出来源和摘要）：" & vbLf & context.ToString()
            End If

            ' The system prompt asks the model to wrap its output in visible_thinking and answer
            ' tags; ParseGenerationContent depends on those tag names, so both places must change
            ' together.
            Dim body As String =
                "{""model"":""" & SiliconFlowApiClient.EscapeJson(model) &
                """,""temperature"":0.2,""messages"":[{""role"":""system"",""content"":""你是知识库 AI 助手，面向 Excel 造价、清单、材料、定额和项目资料问答。优先参考用户问题、Excel 当前选区和随附的知识库资料；知识库资料不足或没有覆盖时，可以基于模型自身能力补充回答，但需要说明哪些内容来自知识库、哪些是通用经验或模型推断。不要使用 AI 成本测算的候选定额裁决口吻，不要假装知识库中存在未提供的依据。必须输出两个 XML 风格片段：<visible_thinking> 和 <answer>。visible_thinking 是展示给用户看的思考摘要，不是隐藏推理链；用 3 到 6 条短句说明检索依据、字段对照、判断取舍和不确定性。answer 放最终回答，回答要简洁、可执行，必要时列出来源名称或来源摘要。""},{""role"":""user"",""content"":""" & SiliconFlowApiClient.EscapeJson(userText) & """}]}"
            ' The 90000 argument and the label are passed through to the shared client; whatever
            ' it throws is caught in Ask.
            Dim json = SiliconFlowApiClient.PostJson(apiKey, ChatEndpoint, body, 90000, "知识库 AI")
            ' Only the first "content" string in the response is used, so with several choices
            ' only the first one is read.
            Return ParseGenerationContent(ExtractFirstContent(json))
        End Function

        ''' <summary>
        ''' Builds the Markdown-style thinking panel in three sections: the model's thinking or two
        ''' default lines, the retrieval status with pool and hit counts, and up to five sources
        ''' shown as file / path, or a placeholder when both are blank.
        ''' </summary>
        Private Shared Function BuildDisplayThinking(question As String, hits As List(Of KnowledgeAiHit), retrieveResult As Rag.RagSearchResult, modelThinking As String) As String
            Dim builder As New StringBuilder()
            builder.AppendLine("**思考摘要**")
            If Not String.IsNullOrWhiteSpace(modelThinking) Then
                builder.AppendLine(modelThinking.Trim())
            Else
                builder.AppendLine("- 先围绕用户问题检索知识库，再按名称、规格、单位、价格、备注等字段核对命中项。")
                builder.AppendLine("- 如果知识库字段不足，会把已命中的来源和可用字段作为依据，不把缺失信息说成已确认。")
            End If

            builder.AppendLine()
            builder.AppendLine("**检索状态**")
            Dim retrievalText = BuildRetrievalPrefix(retrieveResult, "")
            If String.IsNullOrWhiteSpace(retrievalText) Then retrievalText = "已完成知识库检索。"
            builder.AppendLine("- " & retrievalText)
            If retrieveResult IsNot Nothing Then
                builder.AppendLine("- 候选池：" & retrieveResult.CandidatePoolCount.ToString() & "；关键词命中：" & retrieveResult.LexicalHitCount.ToString() & If(retrieveResult.FuzzyMatchHitCount > 0, "；模糊命中：" & retrieveResult.FuzzyMatchHitCount.ToString(), ""))
            End If

            builder.AppendLine()
            builder.AppendLine("**命中来源**")
            If hits Is Nothing OrElse hits.Count = 0 Then
                builder.AppendLine("- 暂未命中可引用来源。")
            Else
                For i = 0 To Math.Min(4, hits.Count - 1)
                    Dim sourceText = If(hits(i).Candidate IsNot Nothing, If(hits(i).Candidate.SourceFile, ""), "")
                    Dim pathText = If(hits(i).Candidate IsNot Nothing, If(hits(i).Candidate.NodePath, ""), "")
                    Dim compactSource = String.Join(" / ", {sourceText, pathText}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToArray())
                    If String.IsNullOrWhiteSpace(compactSource) Then compactSource = "未标注来源"
                    builder.AppendLine("- [" & (i + 1).ToString() & "] " & hits(i).Title & "（" & compactSource & "）")
                Next
            End If

            Return builder.ToString().Trim()
        End Function

        ''' <summary>
        ''' An empty reply yields empty fields, which makes Ask use the local answer. Without an
        ''' answer tag, the answer becomes the reply with the thinking section removed, or the whole
        ''' reply if nothing remains.
        ''' </summary>
        Private Shared Function ParseGenerationContent(content As String) As KnowledgeAiGeneration
            Dim generation As New KnowledgeAiGeneration()
            If String.IsNullOrWhiteSpace(content) Then Return generation

            generation.VisibleThinking = ExtractTaggedSection(content, "visible_thinking")
            generation.Answer = ExtractTaggedSection(content, "answer")
            If String.IsNullOrWhiteSpace(generation.Answer) Then
                Dim withoutThinking = RemoveTaggedSection(content, "visible_thinking").Trim()
                generation.Answer = If(String.IsNullOrWhiteSpace(withoutThinking), content.Trim(), withoutThinking)
            End If
            Return generation
        End Function

        ''' <summary>
        ''' Matching is lazy, case-insensitive and spans newlines, so only the first complete tag
        ''' pair counts; an unclosed tag returns an empty string.
        ''' </summary>
        Private Shared Function ExtractTaggedSection(content As String, tagName As String) As String
            If String.IsNullOrWhiteSpace(content) OrElse String.IsNullOrWhiteSpace(tagName) Then Return ""
            Dim pattern = "<" & Regex.Escape(tagName) & ">\s*(.*?)\s*</" & Regex.Escape(tagName) & ">"
            Dim tagMatch = Regex.Match(content, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not tagMatch.Success Then Return ""
            Return tagMatch.Groups(1).Value.Trim()
        End Function

        ''' <summary>
        ''' Removes every complete tag pair, not just the first; an unclosed tag leaves the text
        ''' unchanged.
        ''' </summary>
        Private Shared Function RemoveTaggedSection(content As String, tagName As String) As String
            If String.IsNullOrWhiteSpace(content) OrElse String.IsNullOrWhiteSpace(tagName) Then Return If(content, "")
            Dim pattern = "<" & Regex.Escape(tagName) & ">.*?</" & Regex.Escape(tagName) & ">"
            Return Regex.Replace(content, pattern, "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        ''' <summary>
        ''' A plain text scan, not a JSON parse: it finds the first "content" key, ignoring case,
        ''' then the next colon and the next quote after it, and reads the string value from that
        ''' quote.
        ''' </summary>
        Private Shared Function ExtractFirstContent(json As String) As String
            If String.IsNullOrWhiteSpace(json) Then Return ""
            Dim marker = """content"""
            Dim markerIndex = json.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
            If markerIndex < 0 Then Return ""
            Dim colonIndex = json.IndexOf(":"c, markerIndex)
            If colonIndex < 0 Then Return ""
            Dim quoteIndex = json.IndexOf(""""c, colonIndex)
            If quoteIndex < 0 Then Return ""
            Return ReadJsonString(json, quoteIndex)
        End Function

        ''' <summary>
        ''' Reads characters after the opening quote until the first unescaped quote, or to the end
        ''' of the text if no quote follows, and decodes the standard JSON escapes; for example,
        ''' backslash-n becomes a line feed.
        ''' </summary>
        Private Shared Function ReadJsonString(json As String, quoteIndex As Integer) As String
            Dim result As New StringBuilder()
            Dim i = quoteIndex + 1
            While i < json.Length
                Dim ch = json(i)
                If ch = """"c Then Exit While
                If ch = "\"c AndAlso i + 1 < json.Length Then
                    i += 1
                    Select Case json(i)
                        Case """"c : result.Append(""""c)
                        Case "\"c : result.Append("\"c)
                        Case "/"c : result.Append("/"c)
                        Case "b"c : result.Append(ChrW(8))
                        Case "f"c : result.Append(ChrW(12))
                        Case "n"c : result.Append(vbLf)
                        Case "r"c : result.Append(vbCr)
                        Case "t"c : result.Append(vbTab)
                        Case "u"c
                            Dim code As Integer
                            If i + 4 < json.Length AndAlso Integer.TryParse(json.Substring(i + 1, 4), NumberStyles.HexNumber, Nothing, code) Then
                                result.Append(ChrW(code)) : i += 4
                            End If
                        ' Unknown escapes keep the escaped character and drop the backslash.
                        Case Else : result.Append(json(i))
                    End Select
                Else
                    result.Append(ch)
                End If
                i += 1
            End While
            Return result.ToString()
        End Function

        ''' <summary>
        ''' The hits list must not be Nothing; every hit is written to refs, not only the three
        ''' shown in the local answer or the five in the thinking panel.
        ''' </summary>
        Private Shared Function BuildAnswerJson(answer As String, hits As List(Of KnowledgeAiHit), aiUsed As Boolean, Optional thinking As String = "") As String
            Dim sb As New StringBuilder()
            sb.Append("{""type"":""answer"",""aiUsed"":").Append(If(aiUsed, "true", "false"))
            sb.Append(",""answer"":""").Append(SiliconFlowApiClient.EscapeJson(answer)).Append("""")
            sb.Append(",""thinking"":""").Append(SiliconFlowApiClient.EscapeJson(thinking)).Append("""")
            sb.Append(",""refs"":[")
            For i = 0 To hits.Count - 1
                If i > 0 Then sb.Append(","c)
                sb.Append(hits(i).ToJson())
            Next
            sb.Append("]}")
            Return sb.ToString()
        End Function

        Private Shared Function BuildErrorJson(message As String) As String
            Return "{""type"":""error"",""message"":""" & SiliconFlowApiClient.EscapeJson(message) & """}"
        End Function

        ''' <summary>
        ''' Carries the parsed model reply; both properties start as empty strings so callers can
        ''' test them with IsNullOrWhiteSpace without null checks.
        ''' </summary>
        Private Class KnowledgeAiGeneration
            Public Property Answer As String = ""
            Public Property VisibleThinking As String = ""
        End Class

        ''' <summary>
        ''' Pairs a candidate with its score; Score is used for sorting only, and the JSON and
        ''' prompt text are built from Candidate.
        ''' </summary>
        Private NotInheritable Class KnowledgeAiHit
            Public ReadOnly Candidate As QuotaCandidate
            Public ReadOnly Score As Double

            Public Sub New(hitCandidate As QuotaCandidate, hitScore As Double)
                Me.Candidate = hitCandidate
                Me.Score = hitScore
            End Sub

            ''' <summary>
            ''' Falls back from Name to Spec to a fixed placeholder, so every non-null candidate has
            ''' a non-empty title.
            ''' </summary>
            Public ReadOnly Property Title As String
                Get
                    If Candidate Is Nothing Then Return ""
                    If Not String.IsNullOrWhiteSpace(Candidate.Name) Then Return Candidate.Name.Trim()
                    If Not String.IsNullOrWhiteSpace(Candidate.Spec) Then Return Candidate.Spec.Trim()
                    Return "(未命名条目)"
                End Get
            End Property

            ''' <summary>
            ''' Short display summary: five labelled fields, then at most 6 extra RawData fields
            ''' with values cut to 120 characters.
            ''' </summary>
            Public ReadOnly Property Summary As String
                Get
                    If Candidate Is Nothing Then Return ""
                    Dim parts As New List(Of String)()
                    AddPart(parts, "规格", Candidate.Spec)
                    AddPart(parts, "单位", Candidate.Unit)
                    AddPart(parts, "主材单价", Candidate.MaterialPrice)
                    AddPart(parts, "其他费用", Candidate.OtherPrice)
                    AddPart(parts, "损耗率", Candidate.LossRate)
                    AddRawDataParts(parts, Candidate, 6, 120)
                    Return String.Join("；", parts.ToArray())
                End Get
            End Property

            ''' <summary>
            ''' Richer text for the model prompt than Summary: it adds source, location, title and
            ''' remark, and allows up to 16 RawData fields of up to 240 characters.
            ''' </summary>
            Public Function ToPromptText() As String
                If Candidate Is Nothing Then Return ""
                Dim parts As New List(Of String)()
                AddPart(parts, "来源", Candidate.SourceFile)
                AddPart(parts, "位置", Candidate.NodePath)
                AddPart(parts, "标题", Candidate.Name)
                Dim detailParts As New List(Of String)()
                AddPart(detailParts, "规格", Candidate.Spec)
                AddPart(detailParts, "单位", Candidate.Unit)
                AddPart(detailParts, "主材单价", Candidate.MaterialPrice)
                AddPart(detailParts, "其他费用", Candidate.OtherPrice)
                AddPart(detailParts, "损耗率", Candidate.LossRate)
                AddPart(detailParts, "备注", Candidate.Remark)
                If detailParts.Count > 0 Then parts.Add("摘要：" & String.Join("；", detailParts.ToArray()))
                Dim rawParts As New List(Of String)()
                AddRawDataParts(rawParts, Candidate, 16, 240)
                If rawParts.Count > 0 Then parts.Add("原始行字段：" & String.Join("；", rawParts.ToArray()))
                Return String.Join("；", parts.ToArray())
            End Function

            ''' <summary>
            ''' Requires a non-null Candidate, since SourceFile and NodePath are read without a null
            ''' check; the id comes from the search service so the refs match its identifiers.
            ''' </summary>
            Public Function ToJson() As String
                Return "{""id"":""" & SiliconFlowApiClient.EscapeJson(Rag.RagSearchService.GetCandidateId(Candidate)) &
                    """,""title"":""" & SiliconFlowApiClient.EscapeJson(Title) &
                    """,""summary"":""" & SiliconFlowApiClient.EscapeJson(Summary) &
                    """,""source"":""" & SiliconFlowApiClient.EscapeJson(If(Candidate.SourceFile, "")) &
                    """,""path"":""" & SiliconFlowApiClient.EscapeJson(If(Candidate.NodePath, "")) & """}"
            End Function

            Private Shared Sub AddPart(parts As List(Of String), label As String, value As String)
                If Not String.IsNullOrWhiteSpace(value) Then parts.Add(label & "：" & value.Trim())
            End Sub

            ''' <summary>
            ''' Seeds the seen set with the parts already added, so a RawData entry whose
            ''' "key：value" text exactly matches a labelled part, such as "规格：X", is not repeated.
            ''' Only entries actually added count toward maxFields, and a non-positive limit becomes
            ''' 8.
            ''' </summary>
            Private Shared Sub AddRawDataParts(parts As List(Of String), sourceCandidate As QuotaCandidate, maxFields As Integer, maxValueChars As Integer)
                If parts Is Nothing OrElse sourceCandidate Is Nothing OrElse sourceCandidate.RawData Is Nothing Then Return
                If maxFields <= 0 Then maxFields = 8
                Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                For Each existingPart In parts
                    If Not String.IsNullOrWhiteSpace(existingPart) Then seen.Add(existingPart.Trim())
                Next
                Dim added As Integer = 0
                For Each pair In sourceCandidate.RawData
                    If String.IsNullOrWhiteSpace(pair.Key) OrElse String.IsNullOrWhiteSpace(pair.Value) Then Continue For
                    ' Line breaks are stripped from keys here, while values have theirs turned
                    ' into spaces by TruncateForPrompt, so each part stays on one line of the
                    ' prompt.
                    Dim safeKey = pair.Key.Trim().Replace(vbCr, "").Replace(vbLf, "")
                    Dim safeValue = TruncateForPrompt(pair.Value.Trim(), maxValueChars)
                    Dim part = safeKey & "：" & safeValue
                    If seen.Add(part) Then
                        parts.Add(part)
                        added += 1
                        If added >= maxFields Then Exit For
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Line breaks in the value become single spaces before the length check; cut values
            ''' get "..." appended, so a 130-character value with a limit of 120 comes back as 123
            ''' characters.
            ''' </summary>
            Private Shared Function TruncateForPrompt(value As String, maxChars As Integer) As String
                If String.IsNullOrWhiteSpace(value) Then Return ""
                Dim result = value.Trim().Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
                If maxChars <= 0 OrElse result.Length <= maxChars Then Return result
                Return result.Substring(0, Math.Max(0, maxChars)) & "..."
            End Function
        End Class
    End Class

End Namespace
