' Scores how closely cost-library texts match a search query. Both sides are reduced to a compact
' form: NFKC-normalised, letters and digits only, lower-cased. That form is cut into character
' bigrams whose counts are computed once, so one query can be scored against many prepared
' candidates. Score returns 1 for equal compact text and fixed high bands when one compact text
' contains the other. Otherwise it blends bigram Dice overlap, edit similarity, token coverage and
' prefix agreement. CreateQuery also derives a length-based MinimumScore, but Score itself never
' reads it.
Imports System.Text

''' <summary>
''' 费用库模糊查询分词模型，承接空格/特殊符号提取、片段评分和顺序权重。
''' </summary>
Public NotInheritable Class CostLibraryFuzzyQuery
    Public Property OriginalText As String = ""
    ''' <summary>
    ''' Filled by CreateQuery from the compact length and left for callers to compare against Score
    ''' results.
    ''' </summary>
    Public Property MinimumScore As Double

    ''' <summary>拼接起来的匹配字符串</summary>
    Friend Property CompactText As String = ""
    ''' <summary>分词结果，空格、括号、数学符号、序号符号网络符号等都先转换为空格分开</summary>
    Friend Property Tokens As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Multiset of grams from CompactText, and GramTotal counts them with repeats. For example,
    ''' "abc" gives ab and bc with a total of 2.
    ''' </summary>
    Friend Property GramCounts As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Friend Property GramTotal As Integer
End Class

''' <summary>
''' 费用库候选项的预计算模糊匹配分词，供逐项打分时复用。
''' </summary>
Public NotInheritable Class CostLibraryFuzzyCandidate
    Public Property OriginalText As String = ""

    ''' <summary>
    ''' Same compact text and gram counts as the query, but without tokens, because only the query's
    ''' tokens are checked for coverage.
    ''' </summary>
    Friend Property CompactText As String = ""
    Friend Property GramCounts As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Friend Property GramTotal As Integer
End Class

''' <summary>
''' 费用库面板使用的轻量模糊匹配器，按字符滑动窗口近似模拟 SQL 前置 % 后置 %。
''' </summary>
Public NotInheritable Class CostLibraryFuzzyMatcher
    Private Sub New()
    End Sub

    Public Shared Function CreateQuery(text As String) As CostLibraryFuzzyQuery
        Dim query As New CostLibraryFuzzyQuery With {
            .OriginalText = (If(text, "")).Trim(),
            .CompactText = NormalizeCompact(text)
        }

        ' Tokens come from the raw text, so separators such as spaces and brackets still split
        ' words, whereas CompactText has them removed.
        query.Tokens = Tokenize(text)
        query.GramCounts = BuildGramCounts(query.CompactText, query.GramTotal)

        ' For an empty compact query, Score always returns 0, so 1.0 is never reached. A
        ' one-character query can only pass 0.85 through containment (at least 0.9). Its
        ' single-character gram never matches a longer candidate's bigrams, which caps every other
        ' path near 0.105.
        Select Case query.CompactText.Length
            Case 0
                query.MinimumScore = 1.0
            Case 1
                query.MinimumScore = 0.85
            Case 2
                query.MinimumScore = 0.3
            Case Else
                query.MinimumScore = 0.22
        End Select

        Return query
    End Function

    Public Shared Function CreateCandidate(text As String) As CostLibraryFuzzyCandidate
        Dim candidate As New CostLibraryFuzzyCandidate With {
            .OriginalText = If(text, ""),
            .CompactText = NormalizeCompact(text)
        }

        candidate.GramCounts = BuildGramCounts(candidate.CompactText, candidate.GramTotal)
        Return candidate
    End Function

    Public Shared Function Score(query As CostLibraryFuzzyQuery, candidateText As String) As Double
        ' Rebuilds the candidate on every call. Scoring many items against one query is cheaper
        ' with CreateCandidate done once per item.
        Return Score(query, CreateCandidate(candidateText))
    End Function

    Public Shared Function Score(query As CostLibraryFuzzyQuery, candidate As CostLibraryFuzzyCandidate) As Double
        ' A query made only of punctuation or spaces has an empty compact form and scores 0
        ' against everything.
        If query Is Nothing OrElse String.IsNullOrWhiteSpace(query.CompactText) Then Return 0.0
        If candidate Is Nothing Then Return 0.0

        Dim candidateCompact = candidate.CompactText
        If candidateCompact.Length = 0 Then Return 0.0

        ' Equality is checked on compact forms, so "A-1" and "a 1" score 1.0.
        If String.Equals(candidateCompact, query.CompactText, StringComparison.Ordinal) Then
            Return 1.0
        End If

        If candidateCompact.Contains(query.CompactText) Then
            ' For example, "ab" inside "abcd" gives 0.9 + 0.095 × 0.5 = 0.9475. The ratio is below
            ' 1 here, so the 0.995 cap never actually applies.
            Dim containsRatio = CDbl(query.CompactText.Length) / CDbl(candidateCompact.Length)
            Return Math.Min(0.995, 0.9 + 0.095 * containsRatio)
        End If

        ' The two-character minimum keeps a single-character candidate from matching any query
        ' that contains its letter. For example, "ab" inside query "abcd" gives 0.76 + 0.18 × 0.5
        ' = 0.85.
        If candidateCompact.Length >= 2 AndAlso query.CompactText.Contains(candidateCompact) Then
            Dim reverseContainsRatio = CDbl(candidateCompact.Length) / CDbl(query.CompactText.Length)
            Return Math.Min(0.94, 0.76 + 0.18 * reverseContainsRatio)
        End If

        Dim dice = CalculateDice(query.GramCounts, query.GramTotal, candidate.GramCounts, candidate.GramTotal)
        Dim tokenCoverage = CalculateTokenCoverage(query.Tokens, candidateCompact)
        Dim prefixScore = CalculatePrefixScore(query.CompactText, candidateCompact)

        Dim editSimilarity = 0.0
        Dim shorterLen = Math.Min(query.CompactText.Length, candidateCompact.Length)
        Dim longerLen = Math.Max(query.CompactText.Length, candidateCompact.Length)
        Dim lengthRatio = If(longerLen = 0, 0.0, CDbl(shorterLen) / CDbl(longerLen))
        ' The quadratic edit distance runs only when the bigrams overlap somewhat and the lengths
        ' are within a ratio of 0.45. Otherwise it adds 0.
        If dice >= 0.12 AndAlso lengthRatio >= 0.45 Then
            editSimilarity = CalculateEditSimilarity(query.CompactText, candidateCompact)
        End If

        ' The weights sum to 1.0. A shared first character adds 0.025, and the cap of 0.99 keeps
        ' blended scores below an exact match. Substring(0, 1) cannot fail because an empty
        ' compact query already returned.
        Dim finalScore = 0.52 * dice + 0.23 * editSimilarity + 0.17 * tokenCoverage + 0.08 * prefixScore
        If candidateCompact.StartsWith(query.CompactText.Substring(0, 1), StringComparison.Ordinal) Then
            finalScore += 0.025
        End If

        Return Math.Min(0.99, finalScore)
    End Function

    Private Shared Function NormalizeCompact(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        ' FormKC folds full-width forms into their ASCII equivalents, for example "Ａ１" becomes
        ' "a1". Char.IsLetterOrDigit also keeps CJK characters.
        Dim normalized = text.Normalize(NormalizationForm.FormKC)
        Dim sb As New StringBuilder(normalized.Length)

        For Each ch As Char In normalized
            If Char.IsLetterOrDigit(ch) Then
                sb.Append(Char.ToLowerInvariant(ch))
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Splits at every character that is not a letter or digit and keeps each distinct lower-cased
    ''' run in first-seen order. For example, "钢筋 (HRB400) 钢筋" gives 钢筋 and hrb400.
    ''' </summary>
    Private Shared Function Tokenize(text As String) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return result

        Dim normalized = text.Normalize(NormalizationForm.FormKC)
        Dim buffer As New StringBuilder()

        For Each ch As Char In normalized
            If Char.IsLetterOrDigit(ch) Then
                buffer.Append(Char.ToLowerInvariant(ch))
            ElseIf buffer.Length > 0 Then
                AddToken(result, buffer.ToString())
                buffer.Clear()
            End If
        Next

        If buffer.Length > 0 Then
            AddToken(result, buffer.ToString())
        End If

        Return result
    End Function

    Private Shared Sub AddToken(tokens As List(Of String), token As String)
        If String.IsNullOrWhiteSpace(token) Then Return
        If tokens.Contains(token) Then Return
        tokens.Add(token)
    End Sub

    Private Shared Function BuildGramCounts(text As String, ByRef totalCount As Integer) As Dictionary(Of String, Integer)
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        totalCount = 0

        If String.IsNullOrWhiteSpace(text) Then Return counts

        ' Text of one character uses a single-character gram so it still yields one gram. For
        ' example, "aaa" gives {aa: 2} with a total of 2.
        Dim gramSize = If(text.Length <= 1, 1, 2)
        For i = 0 To text.Length - gramSize
            Dim gram = text.Substring(i, gramSize)
            If counts.ContainsKey(gram) Then
                counts(gram) += 1
            Else
                counts(gram) = 1
            End If
            totalCount += 1
        Next

        Return counts
    End Function

    ''' <summary>
    ''' Computes the Dice coefficient over gram multisets, where each shared gram counts the smaller
    ''' of its two counts. For example, "abc" against "abd" shares ab once, giving 2 × 1 / (2 + 2) =
    ''' 0.5.
    ''' </summary>
    Private Shared Function CalculateDice(left As Dictionary(Of String, Integer),
                                          leftTotal As Integer,
                                          right As Dictionary(Of String, Integer),
                                          rightTotal As Integer) As Double
        If leftTotal <= 0 OrElse rightTotal <= 0 Then Return 0.0

        Dim sharedCount = 0
        For Each pair In left
            Dim rightCount = 0
            If right.TryGetValue(pair.Key, rightCount) Then
                sharedCount += Math.Min(pair.Value, rightCount)
            End If
        Next

        Return (2.0 * CDbl(sharedCount)) / CDbl(leftTotal + rightTotal)
    End Function

    ''' <summary>
    ''' The fraction of distinct query tokens found as substrings of the candidate's compact text.
    ''' For example, one of two tokens present gives 0.5.
    ''' </summary>
    Private Shared Function CalculateTokenCoverage(tokens As List(Of String), candidateCompact As String) As Double
        If tokens Is Nothing OrElse tokens.Count = 0 Then Return 0.0

        Dim matched = 0
        For Each token In tokens
            If candidateCompact.Contains(token) Then matched += 1
        Next

        Return CDbl(matched) / CDbl(tokens.Count)
    End Function

    ''' <summary>
    ''' Common-prefix length divided by the shorter length. For example, "abcd" against "abxy" gives
    ''' 2 / 4 = 0.5.
    ''' </summary>
    Private Shared Function CalculatePrefixScore(left As String, right As String) As Double
        Dim commonLength = Math.Min(left.Length, right.Length)
        If commonLength <= 0 Then Return 0.0

        Dim index = 0
        While index < commonLength AndAlso left(index) = right(index)
            index += 1
        End While

        Return CDbl(index) / CDbl(commonLength)
    End Function

    ''' <summary>
    ''' Computes Levenshtein distance with two swapped rows and turns it into a similarity. For
    ''' example, "abc" against "abd" has distance 1, giving 1 - 1/3 ≈ 0.667.
    ''' </summary>
    Private Shared Function CalculateEditSimilarity(left As String, right As String) As Double
        ' Truncating to 160 characters bounds the work at 160 × 160 cells, so differences beyond
        ' that point are ignored.
        If left.Length > 160 Then left = left.Substring(0, 160)
        If right.Length > 160 Then right = right.Substring(0, 160)

        Dim previous(right.Length) As Integer
        Dim current(right.Length) As Integer

        For i = 0 To right.Length
            previous(i) = i
        Next

        For i = 1 To left.Length
            current(0) = i
            For j = 1 To right.Length
                Dim replaceCost = If(left(i - 1) = right(j - 1), 0, 1)
                current(j) = Math.Min(Math.Min(current(j - 1) + 1, previous(j) + 1), previous(j - 1) + replaceCost)
            Next

            ' After the swap, previous holds the row just computed, which is why the distance is
            ' read from previous once the loop ends.
            Dim temp = previous
            previous = current
            current = temp
        Next

        Dim distance = previous(right.Length)
        Dim maxLength = Math.Max(left.Length, right.Length)
        ' Two empty strings count as identical, which also avoids dividing by zero.
        If maxLength = 0 Then Return 1.0
        Return 1.0 - (CDbl(distance) / CDbl(maxLength))
    End Function
End Class

Public NotInheritable Class CostLibraryQuotaWritebackValue
    Public Property ColumnIndex As Integer
    Public Property Value As Object
End Class

Public NotInheritable Class CostLibraryQuotaWritebackResult
    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property MessageTitle As String = "定额模式"
    Public Property ParentRow As Integer
    Public Property InsertedRow As Integer
    Public Property PreviousLastChildRow As Integer

    ''' <summary>
    ''' A success carries no message and keeps the default title.
    ''' </summary>
    Friend Shared Function Success(parentRow As Integer, insertedRow As Integer, previousLastChildRow As Integer) As CostLibraryQuotaWritebackResult
        Return New CostLibraryQuotaWritebackResult With {
            .IsSuccess = True,
            .ParentRow = parentRow,
            .InsertedRow = insertedRow,
            .PreviousLastChildRow = previousLastChildRow
        }
    End Function

    ''' <summary>
    ''' A null message becomes empty and a null title falls back to the default title.
    ''' </summary>
    Friend Shared Function Fail(message As String, Optional title As String = "定额模式") As CostLibraryQuotaWritebackResult
        Return New CostLibraryQuotaWritebackResult With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .MessageTitle = If(title, "定额模式")
        }
    End Function
End Class
