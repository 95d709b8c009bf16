' Ranks a pool of quota candidates against a set of search terms by lexical matching. Search
' normalizes and dedupes the terms, then has ScoreCandidate score each candidate. It drops zero
' scores, sorts the rest descending, trims to topK and writes each kept score back onto the
' candidate's LexicalScore. ScoreCandidate takes, for each term, the best weighted score from
' CalculateFieldScore across the candidate's fields. It then adds a bonus when several terms match
' and another when the whole normalized question appears in the candidate's concatenated text.
Namespace DordeLix.Rag
''' <summary>
''' 模糊匹配+打分排序服务
'''
''' 对召回候选池中的每一条记录，按字段匹配+加权打分+多词共现 Bonus，
''' 返回带 LexicalScore 的排序结果。字段权重与 ite_fts 一致：
''' Name=3, Spec=2, NodePath=1.5, Unit=1(备注), RawData=0.8, SourceFile=0.5
''' </summary>
Public NotInheritable Class FuzzyMatchRankService
    ''' <summary>
    ''' Private constructor, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Result for one candidate: TotalScore is the ranking value, FieldScores adds up the
    ''' best-field scores per field label across terms, and MatchedKeywords lists the normalized
    ''' terms that scored in some field.
    ''' </summary>
    Public Class FuzzyMatchHit
        Public Property Candidate As 知识库.AI成本测算.QuotaCandidate
        Public Property TotalScore As Double
        Public Property FieldScores As New Dictionary(Of String, Double)
        Public Property MatchedKeywords As New List(Of String)
    End Class

#Region "字段权重常量（与 ite_fts 一致）"

    ''' <summary>
    ''' Each weight multiplies every score earned in its field, so the same kind of match counts
    ''' most in Name and least in the source-file field.
    ''' </summary>
    Private Const NameWeight As Double = 3.0
    Private Const SpecWeight As Double = 2.0
    Private Const NodePathWeight As Double = 1.5
    Private Const UnitWeight As Double = 1.0
    Private Const BrandWeight As Double = 1.2
    Private Const RemarkWeight As Double = 1.0
    Private Const RawDataWeight As Double = 0.8
    Private Const SourceFileWeight As Double = 0.5

#End Region

#Region "加分常量"

    ' 完全匹配目标名称的加分倍率
    Private Const ExactMatchBonus As Double = 5.0

    ' 多个关键词同时出现在同一记录时的 Bonus 基数
    Private Const CoOccurrenceBonus As Double = 2.0

    ' 基础字段命中分
    Private Const KeywordBaseScore As Double = 1.0

#End Region

#Region "入口"

    Public Shared Function Search(
        searchTerms As List(Of String),
        originalQuestion As String,
        pool As List(Of 知识库.AI成本测算.QuotaCandidate),
        topK As Integer) As List(Of FuzzyMatchHit)

        Dim hits As New List(Of FuzzyMatchHit)()

        If searchTerms Is Nothing OrElse searchTerms.Count = 0 Then Return hits
        If pool Is Nothing OrElse pool.Count = 0 Then Return hits

        ' A topK of zero or less falls back to 8 instead of returning nothing.
        If topK <= 0 Then topK = 8

        ' 去重 + 标准化
        Dim normalizedTerms As New List(Of String)()
        ' Deduplication runs on normalized text, so terms that differ only in case, spaces or
        ' stripped punctuation collapse into one and are not scored twice.
        For Each t In searchTerms
            Dim n = NormalizeText(t)
            If n.Length > 0 AndAlso Not normalizedTerms.Contains(n) Then
                normalizedTerms.Add(n)
            End If
        Next
        If normalizedTerms.Count = 0 Then Return hits

        ' Appending an empty string turns Nothing into an empty string, and an empty question
        ' simply skips the exact-match bonus.
        Dim normalizedQuestion = NormalizeText(originalQuestion & "")

        For Each candidate In pool
            If candidate Is Nothing Then Continue For
            Dim hit = ScoreCandidate(candidate, normalizedTerms, normalizedQuestion)
            ' Candidates that match nothing are dropped, so fewer than topK hits may come back.
            If hit.TotalScore > 0 Then
                hits.Add(hit)
            End If
        Next

        ' Sorts by score, highest first; List.Sort is unstable, so the order of equal scores is
        ' not guaranteed.
        hits.Sort(Function(a, b) b.TotalScore.CompareTo(a.TotalScore))

        If hits.Count > topK Then
            hits.RemoveRange(topK, hits.Count - topK)
        End If

        ' LexicalScore is written only on candidates that survive the cut; the others in the pool
        ' keep whatever value they already had.
        For Each hit In hits
            If hit.Candidate IsNot Nothing Then
                hit.Candidate.LexicalScore = hit.TotalScore
            End If
        Next

        Return hits
    End Function

#End Region

#Region "打分逻辑"

    Private Shared Function ScoreCandidate(
        candidate As 知识库.AI成本测算.QuotaCandidate,
        terms As List(Of String),
        normalizedQuestion As String) As FuzzyMatchHit

        Dim result As New FuzzyMatchHit()
        result.Candidate = candidate

        ' 定义字段列表（名称, 文本, 权重）
        Dim fields As New List(Of KeyValuePair(Of String, KeyValuePair(Of String, Double)))()
        ' Each entry maps a label to its normalized text and weight; a null field becomes empty
        ' and is skipped in the scoring loop.
        fields.Add(MakeField("名称", candidate.Name, NameWeight))
        fields.Add(MakeField("规格", candidate.Spec, SpecWeight))
        fields.Add(MakeField("节点路径", candidate.NodePath, NodePathWeight))
        fields.Add(MakeField("单位", candidate.Unit, UnitWeight))
        fields.Add(MakeField("品牌", candidate.Brand, BrandWeight))
        fields.Add(MakeField("备注", candidate.Remark, RemarkWeight))
        fields.Add(MakeField("来源", candidate.SourceFile, SourceFileWeight))

        ' Every RawData value becomes its own field, labelled with its key and scored at the
        ' RawData weight.
        If candidate.RawData IsNot Nothing Then
            For Each kvp In candidate.RawData
                fields.Add(MakeField("原始:" & kvp.Key, kvp.Value, RawDataWeight))
            Next
        End If

        ' 对每个 term 匹配所有字段，计算加权分
        Dim totalScore As Double = 0
        Dim matchedSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A term adds only its single best field score, not the sum over all fields. Because the
        ' comparison is strictly greater, a tie keeps the earlier field, so Name wins ties first.
        ' Example: a term scoring 3.75 in Name and 2.5 in Spec adds 3.75, credited to 名称.
        For Each term In terms
            If term.Length = 0 Then Continue For

            Dim bestFieldScore As Double = 0
            Dim bestFieldName As String = ""

            For Each fieldPair In fields
                Dim fieldName = fieldPair.Key
                Dim fieldText = fieldPair.Value.Key
                Dim fieldWeight = fieldPair.Value.Value

                If fieldText.Length = 0 Then Continue For

                Dim fieldScore = CalculateFieldScore(fieldText, term, fieldWeight)
                If fieldScore > bestFieldScore Then
                    bestFieldScore = fieldScore
                    bestFieldName = fieldName
                End If
            Next

            If bestFieldScore > 0 Then
                totalScore += bestFieldScore
                matchedSet.Add(term)
                If bestFieldName.Length > 0 Then
                    If result.FieldScores.ContainsKey(bestFieldName) Then
                        result.FieldScores(bestFieldName) += bestFieldScore
                    Else
                        result.FieldScores(bestFieldName) = bestFieldScore
                    End If
                End If
            End If
        Next

        ' 2. 多词共现 Bonus（多个关键词同时命中同一记录）
        If matchedSet.Count > 1 Then
            ' Terms are already deduplicated, so this counts distinct matched terms: three matched
            ' terms add (3-1)*2 = 4.
            totalScore += (matchedSet.Count - 1) * CoOccurrenceBonus
        End If

        ' 3. 完全匹配 Bonus（候选全文包含原问题）
        If normalizedQuestion.Length > 0 Then
            ' The fields are joined with no separators, so the question can match across a field
            ' boundary.
            Dim fullCandidateText = BuildFullText(candidate)
            If fullCandidateText.Length > 0 AndAlso fullCandidateText.Contains(normalizedQuestion) Then
                totalScore += ExactMatchBonus
            End If
        End If

        result.TotalScore = totalScore
        result.MatchedKeywords = New List(Of String)(matchedSet)
        Return result
    End Function

#End Region

#Region "字段匹配打分"

    ''' <summary>
    ''' 计算关键词在字段文本中的匹配分数。
    ''' 1. 完全匹配: fieldText = term 则 fieldWeight * 3
    ''' 2. 子串包含: fieldText 包含 term 则 fieldWeight * (1 + termScore)
    ''' 3. Bigram 相似度: 字符 bigram Dice 系数 >= 0.3 则 fieldWeight * termScore * 0.6
    ''' </summary>
    Private Shared Function CalculateFieldScore(fieldText As String, term As String, fieldWeight As Double) As Double
        If fieldText.Length = 0 OrElse term.Length = 0 Then Return 0

        Dim score As Double = 0

        ' 1. 完全匹配
        If fieldText = term Then
            ' An exact Name match scores 1*3*3 = 9. That beats any substring score in the same
            ' field, which stays at or below twice the weight.
            Return KeywordBaseScore * fieldWeight * 3.0
        End If

        ' 2. 子串包含
        If fieldText.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Shorter fields score higher: a 2-character term inside an 8-character Name gives
            ' 3*(1+0.25) = 3.75.
            Dim termScore = (term.Length / Math.Max(1, fieldText.Length))
            score += KeywordBaseScore * fieldWeight * (1.0 + termScore)
            Return score
        End If

        ' 3. 字符 Bigram 相似度（兜底）
        If term.Length >= 2 AndAlso fieldText.Length >= 2 Then
            Dim termBigrams = CharBigrams(term)
            Dim fieldBigrams = CharBigrams(fieldText)
            If termBigrams.Count > 0 AndAlso fieldBigrams.Count > 0 Then
                Dim matchCount = 0
                For Each bg In termBigrams
                    If fieldBigrams.Contains(bg) Then matchCount += 1
                Next
                If matchCount > 0 Then
                    ' Dice coefficient over distinct bigrams. Example: term abcd {ab,bc,cd} and
                    ' field abxy {ab,bx,xy} share one bigram, giving 2*1/6 ≈ 0.33. That passes the
                    ' 0.3 cut and scores 0.2 times the weight.
                    Dim similarity = 2.0 * matchCount / (termBigrams.Count + fieldBigrams.Count)
                    If similarity >= 0.3 Then
                        score += KeywordBaseScore * fieldWeight * similarity * 0.6
                    End If
                End If
            End If
        End If

        Return score
    End Function

    Private Shared Function MakeField(name As String, value As String, weight As Double) As KeyValuePair(Of String, KeyValuePair(Of String, Double))
        Return New KeyValuePair(Of String, KeyValuePair(Of String, Double))(name, New KeyValuePair(Of String, Double)(NormalizeText(value & ""), weight))
    End Function

    Private Shared Function BuildFullText(candidate As 知识库.AI成本测算.QuotaCandidate) As String
        Dim sb = New System.Text.StringBuilder()
        sb.Append(NormalizeText(candidate.Name & ""))
        sb.Append(NormalizeText(candidate.Spec & ""))
        sb.Append(NormalizeText(candidate.NodePath & ""))
        sb.Append(NormalizeText(candidate.Unit & ""))
        sb.Append(NormalizeText(candidate.Brand & ""))
        sb.Append(NormalizeText(candidate.Remark & ""))
        If candidate.RawData IsNot Nothing Then
            For Each kvp In candidate.RawData
                ' RawData values are appended without their keys.
                sb.Append(NormalizeText(kvp.Value & ""))
            Next
        End If
        Return sb.ToString()
    End Function

#End Region

#Region "文本标准化"

    Private Shared Function NormalizeText(text As String) As String
        ' Null or blank input yields an empty string, which callers treat as no text.
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Dim sb As New System.Text.StringBuilder(text.Length)
        ' Lowercasing here makes the ordinal comparisons elsewhere case-insensitive in effect.
        Dim s = text.Trim().ToLowerInvariant()
        For Each ch In s
            If Char.IsWhiteSpace(ch) Then Continue For
            If ch = "'"c OrElse ch = "("c OrElse ch = ")"c OrElse ch = ","c OrElse
               ch = "-"c OrElse ch = "."c OrElse ch = "/"c OrElse ch = ":"c OrElse ch = ";"c OrElse
               ch = "["c OrElse ch = "\"c OrElse ch = "]"c OrElse ch = "_"c OrElse ch = "|"c OrElse
               ch = ChrW(&H3002) OrElse ch = ChrW(&H3010) OrElse ch = ChrW(&H3011) OrElse
               ch = ChrW(&HFF08) OrElse ch = ChrW(&HFF09) OrElse ch = "_"c OrElse
               ch = ChrW(&HFF0C) OrElse ch = ChrW(&HFF0D) OrElse ch = "-"c OrElse
               ch = ChrW(&HFF0F) OrElse ch = "/"c OrElse ch = ChrW(&HFF1A) OrElse ch = ":"c OrElse
               ch = ChrW(&HFF1B) OrElse ch = ";"c Then Continue For
            sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    Private Shared Function CharBigrams(text As String) As HashSet(Of String)
        ' A set, so a repeated bigram counts only once in the Dice formula.
        Dim bigrams As New HashSet(Of String)(StringComparer.Ordinal)
        If String.IsNullOrWhiteSpace(text) Then Return bigrams
        ' Single-character text becomes one entry of its own; the scorer calls this only with at
        ' least two characters.
        If text.Length = 1 Then
            bigrams.Add(text)
            Return bigrams
        End If
        For i As Integer = 0 To text.Length - 2
            bigrams.Add(text.Substring(i, 2))
        Next
        Return bigrams
    End Function

#End Region
End Class
End Namespace
