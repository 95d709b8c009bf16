' Matches merged quantity rows to bill template items by project name and picks one template item
' per row when its score is convincing enough. Match flattens the template tree into a list that
' carries slash-joined node paths. It then scores each qualifying row against every item, keeps
' the best thirty and applies threshold rules to the top score and its lead over the runner-up.
' Scoring tries several forms of the row's name and normalizes both sides to lowercase half-width
' letters and digits. It then uses exact equality, containment or bigram Dice similarity. Progress
' goes to an optional callback.
Namespace 工作表工具.一键提量
Friend NotInheritable Class BillTemplateAutoMatchService

    ''' <summary>
    ''' A top score at or above this is accepted whatever the runner-up scored.
    ''' </summary>
    Private Const HighAutoThreshold As Double = 0.9R
    Private Const ConfidentFuzzyThreshold As Double = 0.72R
    Private Const DirectFuzzyThreshold As Double = 0.4R
    ''' <summary>
    ''' Minimum lead of the top score over the second score when the top score is below
    ''' HighAutoThreshold.
    ''' </summary>
    Private Const DirectFuzzyGapThreshold As Double = 0.08R
    ''' <summary>
    ''' Every template item is scored, so a row's candidate count is the template item count capped
    ''' at this value.
    ''' </summary>
    Private Const MaxCandidatesPerRow As Integer = 30

    Friend Function Match(rows As IEnumerable(Of OneClickQuantityMergedRow),
                          nodes As IEnumerable(Of BillTemplateNode),
                          Optional progress As Action(Of String, Integer) = Nothing) As BillTemplateAutoMatchResult
        Dim result As New BillTemplateAutoMatchResult()
        ReportProgress(progress, "正在准备清单模板匹配...", 5)
        ' Flattened before the empty checks so that a tree with no named items counts as no data.
        Dim templateItems = FlattenTemplates(nodes)
        Dim rowList As New List(Of OneClickQuantityMergedRow)()
        If rows IsNot Nothing Then
            For Each row In rows
                If row IsNot Nothing Then rowList.Add(row)
            Next
        End If

        ' Returns the empty result with progress at 100 and touches no counters.
        If rowList.Count = 0 OrElse templateItems.Count = 0 Then
            ReportProgress(progress, "没有可匹配的数据。", 100)
            Return result
        End If

        ' Uses the same filter as the loop below, so the denominator matches the rows that advance
        ' processedRows.
        Dim matchableRows As Integer = CountMatchableDetailRows(rowList)
        Dim processedRows As Integer = 0
        ReportProgress(progress, "正在计算本地相似度...", 12)

        For Each row In rowList
            ' Only rows whose RowType is exactly "分项工程" (ordinal comparison) and whose ItemName is
            ' non-blank are matched. Other rows add to neither TotalDetailRows nor NoMatchCount.
            If row Is Nothing OrElse Not String.Equals(If(row.RowType, ""), "分项工程", StringComparison.Ordinal) OrElse String.IsNullOrWhiteSpace(row.ItemName) Then
                Continue For
            End If

            result.TotalDetailRows += 1
            processedRows += 1
            Dim rowResult As New BillTemplateAutoMatchRowResult() With {.Row = row}
            ' Candidates come back sorted by descending score, so index 0 is the best.
            rowResult.Candidates = ScoreCandidates(row, templateItems)
            If rowResult.Candidates.Count = 0 Then
                result.NoMatchCount += 1
                Continue For
            End If

            Dim top = rowResult.Candidates(0)
            ' With a single candidate the runner-up counts as 0, so the gap equals the top score.
            Dim secondScore As Double = If(rowResult.Candidates.Count > 1, rowResult.Candidates(1).Score, 0R)
            Dim gap As Double = top.Score - secondScore
            If ShouldApplyLocalCandidate(top.Score, gap, rowResult.Candidates.Count) Then
                rowResult.SelectedItem = top.Item
                rowResult.MatchSource = "本地模糊"
                rowResult.Score = top.Score
                rowResult.Reason = top.Reason
                result.LocalMatchedCount += 1
                ' Only accepted rows enter Matches. A rejected row only raises NoMatchCount, and
                ' its candidates are dropped with rowResult.
                result.Matches.Add(rowResult)
            Else
                result.NoMatchCount += 1
            End If

            If ShouldReportProgress(processedRows, matchableRows) Then
                ' Maps progress onto 12–92 percent. For example, 5 of 10 rows gives 12 + 0.5 × 80
                ' = 52.
                Dim percent As Integer = 12 + CInt(Math.Min(1R, CDbl(processedRows) / Math.Max(1, matchableRows)) * 80R)
                ReportProgress(progress, "正在本地匹配 " & processedRows.ToString(Globalization.CultureInfo.InvariantCulture) & " / " & matchableRows.ToString(Globalization.CultureInfo.InvariantCulture) & "...", percent)
            End If
        Next

        ' On the normal path this method stops at 96 and never reports 100.
        ReportProgress(progress, "匹配计算完成，正在写回预览表...", 96)
        Return result
    End Function

    ''' <summary>
    ''' Accepts when top ≥ 0.9, or when top ≥ 0.4 and the candidate either leads by at least 0.08 or
    ''' is the only one. For example, 0.86 against 0.80 (gap 0.06) is rejected, while 0.50 against
    ''' 0.40 (gap 0.10) is accepted.
    ''' </summary>
    Private Shared Function ShouldApplyLocalCandidate(topScore As Double, gap As Double, candidateCount As Integer) As Boolean
        If topScore >= HighAutoThreshold Then Return True
        If topScore >= ConfidentFuzzyThreshold AndAlso (gap >= DirectFuzzyGapThreshold OrElse candidateCount = 1) Then Return True
        If topScore >= DirectFuzzyThreshold AndAlso (gap >= DirectFuzzyGapThreshold OrElse candidateCount = 1) Then Return True
        Return False
    End Function

    Private Shared Function CountMatchableDetailRows(rows As IEnumerable(Of OneClickQuantityMergedRow)) As Integer
        Dim count As Integer = 0
        If rows Is Nothing Then Return count
        For Each row In rows
            If row IsNot Nothing AndAlso String.Equals(If(row.RowType, ""), "分项工程", StringComparison.Ordinal) AndAlso Not String.IsNullOrWhiteSpace(row.ItemName) Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Reports on the first row, the last row and every ceil(total/20)th row. With 45 rows the step
    ''' is 3, so reports come at rows 1, 3, 6, … 45.
    ''' </summary>
    Private Shared Function ShouldReportProgress(current As Integer, total As Integer) As Boolean
        If total <= 0 Then Return False
        If current = 1 OrElse current = total Then Return True
        Dim [step] As Integer = Math.Max(1, CInt(Math.Ceiling(total / 20R)))
        Return current Mod [step] = 0
    End Function

    Private Shared Sub ReportProgress(progress As Action(Of String, Integer), statusText As String, percent As Integer)
        ' A null status becomes empty text and the percent is clamped to 0–100 before the callback
        ' runs.
        progress?.Invoke(If(statusText, ""), Math.Max(0, Math.Min(100, percent)))
    End Sub

    Private Shared Function FlattenTemplates(nodes As IEnumerable(Of BillTemplateNode)) As List(Of BillTemplateMatchCandidate)
        Dim result As New List(Of BillTemplateMatchCandidate)()
        If nodes Is Nothing Then Return result
        For Each node In nodes
            CollectTemplateItems(node, "", result)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Walks depth first, adding a node's own items before recursing into its children, so the list
    ''' is in preorder.
    ''' </summary>
    Private Shared Sub CollectTemplateItems(node As BillTemplateNode, parentPath As String, result As List(Of BillTemplateMatchCandidate))
        If node Is Nothing OrElse result Is Nothing Then Return
        Dim nodeName As String = If(node.Name, "").Trim()
        Dim currentPath As String = parentPath
        ' Unnamed nodes add no path segment, and their children inherit the parent path. Nodes
        ' "土建" then "基础" give "土建 / 基础".
        If nodeName.Length > 0 Then
            currentPath = If(String.IsNullOrWhiteSpace(parentPath), nodeName, parentPath & " / " & nodeName)
        End If

        If node.Items IsNot Nothing Then
            For Each item In node.Items
                ' Items with a blank ProjectName are skipped because they could never score.
                If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.ProjectName) Then
                    result.Add(New BillTemplateMatchCandidate() With {.Item = item, .NodePath = currentPath})
                End If
            Next
        End If

        If node.Children IsNot Nothing Then
            For Each child In node.Children
                CollectTemplateItems(child, currentPath, result)
            Next
        End If
    End Sub

    Private Shared Function ScoreCandidates(row As OneClickQuantityMergedRow, templates As List(Of BillTemplateMatchCandidate)) As List(Of BillTemplateMatchCandidate)
        Dim result As New List(Of BillTemplateMatchCandidate)()
        If row Is Nothing OrElse templates Is Nothing Then Return result
        For Each template In templates
            result.Add(New BillTemplateMatchCandidate() With {
                .Item = template.Item,
                .NodePath = template.NodePath,
                .Score = ScoreCandidate(row, template, .Reason)
            })
        Next
        ' Sorts descending by score. List.Sort is unstable, so equal scores keep no guaranteed
        ' order.
        result.Sort(Function(left, right) right.Score.CompareTo(left.Score))
        If result.Count > MaxCandidatesPerRow Then result.RemoveRange(MaxCandidatesPerRow, result.Count - MaxCandidatesPerRow)
        Return result
    End Function

    ''' <summary>
    ''' Tries every preview name form against one template name and keeps the highest score and its
    ''' reason, clamped to 0–0.99.
    ''' </summary>
    Private Shared Function ScoreCandidate(row As OneClickQuantityMergedRow, template As BillTemplateMatchCandidate, ByRef reason As String) As Double
        Dim previewName As String = If(row.ItemName, "").Trim()
        Dim previewMatchTexts As List(Of String) = BuildPreviewProjectNameMatchTexts(previewName)
        Dim templateName As String = NormalizeForMatch(If(template.Item.ProjectName, "").Trim())
        If previewMatchTexts.Count = 0 OrElse templateName.Length = 0 Then
            reason = "项目名称为空"
            Return 0R
        End If

        Dim bestScore As Double = 0R
        Dim bestReason As String = ""
        For Each candidatePreviewName In previewMatchTexts
            Dim previewMatchNorm As String = NormalizeForMatch(candidatePreviewName)
            If previewMatchNorm.Length = 0 Then Continue For
            Dim candidateReason As String = ""
            Dim candidateScore As Double = ScoreNormalizedNames(previewMatchNorm, templateName, candidateReason)
            ' Forms other than the raw name get a suffix marking the reason as a split-name match.
            If Not String.Equals(candidatePreviewName, previewName, StringComparison.Ordinal) Then
                candidateReason &= "（按项目名称拆分候选匹配）"
            End If
            ' The strict comparison keeps the earliest form on ties, and the raw name is always
            ' tried first.
            If candidateScore > bestScore Then
                bestScore = candidateScore
                bestReason = candidateReason
            End If
        Next

        ' If every form scored 0, bestReason stays empty and a generic reason is used.
        reason = If(bestReason.Length = 0, "项目名称候选", bestReason)
        Return Math.Max(0R, Math.Min(0.99R, bestScore))
    End Function

    ''' <summary>
    ''' Tiers are exact match 0.99, template containing the preview 0.86, and preview containing the
    ''' template 0.84. A one-character contained name drops these to 0.62 or 0.60. Anything else
    ''' falls back to Dice similarity. For example, "混凝土" against "c30混凝土" scores 0.86.
    ''' </summary>
    Private Shared Function ScoreNormalizedNames(previewMatchNorm As String, templateNameNorm As String, ByRef reason As String) As Double
        Dim score As Double = 0R
        Dim reasons As New List(Of String)()
        If previewMatchNorm.Length = 0 OrElse templateNameNorm.Length = 0 Then
            reason = "项目名称为空"
            Return 0R
        End If

        If String.Equals(previewMatchNorm, templateNameNorm, StringComparison.Ordinal) Then
            score = 0.99R
            reasons.Add("项目名称完全一致")
        ElseIf templateNameNorm.Contains(previewMatchNorm) Then
            score = If(previewMatchNorm.Length >= 2, 0.86R, 0.62R)
            reasons.Add("模板项目名称包含预览项目名称")
        ElseIf previewMatchNorm.Contains(templateNameNorm) Then
            score = If(templateNameNorm.Length >= 2, 0.84R, 0.6R)
            reasons.Add("预览项目名称包含模板项目名称")
        Else
            score = DiceSimilarity(previewMatchNorm, templateNameNorm)
            ' The 0.5 cut changes only the reason text, not the score.
            If score >= 0.5R Then
                reasons.Add("项目名称相似")
            Else
                reasons.Add("项目名称候选")
            End If
        End If

        score = Math.Max(0R, Math.Min(0.99R, score))
        reason = If(reasons.Count = 0, "相似度候选", String.Join("、", reasons))
        Return score
    End Function

    ''' <summary>
    ''' Returns the trimmed raw name first, then its cleaned form, then each prefix before a dash
    ''' separator from longest to shortest. For "砖墙-240-M5" that is "砖墙-240-M5", "砖墙-M5", "砖墙-240"
    ''' and "砖墙".
    ''' </summary>
    Private Shared Function BuildPreviewProjectNameMatchTexts(sourceText As String) As List(Of String)
        Dim result As New List(Of String)()
        Dim text As String = If(sourceText, "").Trim()
        If text.Length = 0 Then Return result
        AddDistinctMatchText(result, text)

        Dim normalizedName As String = NormalizePreviewItemName(text)
        AddDistinctMatchText(result, normalizedName)

        Dim separatorIndexes As List(Of Integer) = FindNameSpecSeparatorIndexes(text)
        For idx = separatorIndexes.Count - 1 To 0 Step -1
            Dim separatorIndex As Integer = separatorIndexes(idx)
            ' A separator at the first or last character would give an empty prefix or the nearly
            ' whole text, so it is skipped.
            If separatorIndex > 0 AndAlso separatorIndex < text.Length - 1 Then
                AddDistinctMatchText(result, text.Substring(0, separatorIndex).Trim())
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Duplicates are judged by normalized form, so "C30" and "ｃ３０" count as one. The first text
    ''' kept wins, and texts that normalize to empty are dropped.
    ''' </summary>
    Private Shared Sub AddDistinctMatchText(result As List(Of String), value As String)
        If result Is Nothing Then Return
        Dim text As String = If(value, "").Trim()
        If text.Length = 0 Then Return
        Dim normalized As String = NormalizeForMatch(text)
        If normalized.Length = 0 Then Return
        For Each existsValue In result
            If String.Equals(NormalizeForMatch(existsValue), normalized, StringComparison.Ordinal) Then Return
        Next
        result.Add(text)
    End Sub

    ''' <summary>
    ''' Removes "-&lt;空&gt;" markers in half-width and full-width brackets and splits only on the
    ''' ASCII hyphen. With three or more parts, purely numeric interior parts and empty parts are
    ''' dropped. With fewer parts, only leading and trailing hyphens are removed.
    ''' </summary>
    Private Shared Function NormalizePreviewItemName(rawName As String) As String
        Dim text As String = If(rawName, "").Trim()
        If text.Length = 0 Then Return ""
        text = text.Replace("-<空>", "")
        text = text.Replace("-＜空＞", "")

        Dim parts As String() = text.Split("-"c)
        If parts.Length >= 3 Then
            Dim nameParts As New List(Of String)()
            For idx = 0 To parts.Length - 1
                Dim part As String = parts(idx).Trim()
                If idx > 0 AndAlso idx < parts.Length - 1 AndAlso IsAllDigits(part) Then
                    Continue For
                End If
                If part.Length > 0 Then nameParts.Add(part)
            Next
            Return String.Join("-", nameParts)
        End If

        Return text.Trim(New Char() {"-"c})
    End Function

    Private Shared Function FindNameSpecSeparatorIndexes(text As String) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If String.IsNullOrEmpty(text) Then Return result
        ' ASCII hyphen, full-width hyphen-minus, em dash and en dash all count as separators here,
        ' unlike the ASCII-only split in NormalizePreviewItemName.
        Dim separators As Char() = New Char() {"-"c, "－"c, "—"c, "–"c}
        For i = 0 To text.Length - 1
            For Each separator In separators
                If text(i) = separator Then
                    result.Add(i)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Char.IsDigit accepts any Unicode decimal digit, including full-width digits, and blank text
    ''' returns False.
    ''' </summary>
    Private Shared Function IsAllDigits(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim source As String = text.Trim()
        For Each ch In source
            If Not Char.IsDigit(ch) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Keeps only letters and digits after half-width conversion, lowercased with the invariant
    ''' culture. Chinese characters count as letters, while spaces, dashes and punctuation vanish.
    ''' "Ｃ３０ 混凝土-垫层" becomes "c30混凝土垫层".
    ''' </summary>
    Private Shared Function NormalizeForMatch(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim builder As New Text.StringBuilder()
        For Each ch In value.Trim()
            Dim normalizedChar As Char = ToHalfWidth(ch)
            If Not Char.IsWhiteSpace(normalizedChar) AndAlso Char.IsLetterOrDigit(normalizedChar) Then
                builder.Append(Char.ToLowerInvariant(normalizedChar))
            End If
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Maps the ideographic space to an ASCII space and shifts full-width forms U+FF01–U+FF5E down
    ''' by 0xFEE0 onto ASCII 0x21–0x7E.
    ''' </summary>
    Private Shared Function ToHalfWidth(ch As Char) As Char
        Select Case AscW(ch)
            Case &H3000
                Return " "c
            Case &HFF01 To &HFF5E
                Return ChrW(AscW(ch) - &HFEE0)
            Case Else
                Return ch
        End Select
    End Function

    ''' <summary>
    ''' Computes 2 × shared bigrams ÷ total bigrams, counting repeated bigrams as a multiset. "abcd"
    ''' against "abce" shares ab and bc out of 3 + 3, giving 4/6 ≈ 0.67.
    ''' </summary>
    Private Shared Function DiceSimilarity(left As String, right As String) As Double
        If String.IsNullOrWhiteSpace(left) OrElse String.IsNullOrWhiteSpace(right) Then Return 0R
        If String.Equals(left, right, StringComparison.Ordinal) Then Return 1R
        Dim leftGrams As Dictionary(Of String, Integer) = BuildTokenCounts(left)
        Dim rightGrams As Dictionary(Of String, Integer) = BuildTokenCounts(right)
        If leftGrams.Count = 0 OrElse rightGrams.Count = 0 Then Return 0R

        Dim overlap As Integer = 0
        Dim leftTotal As Integer = 0
        Dim rightTotal As Integer = 0
        For Each pair In leftGrams
            leftTotal += pair.Value
            If rightGrams.ContainsKey(pair.Key) Then overlap += Math.Min(pair.Value, rightGrams(pair.Key))
        Next
        For Each pair In rightGrams
            rightTotal += pair.Value
        Next
        If leftTotal + rightTotal = 0 Then Return 0R
        Return (2R * overlap) / (leftTotal + rightTotal)
    End Function

    ''' <summary>
    ''' Counts overlapping two-character tokens, so a text of length n yields n − 1 tokens. A single
    ''' character is its own token, so one-character names can still overlap.
    ''' </summary>
    Private Shared Function BuildTokenCounts(value As String) As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim text As String = If(value, "")
        If text.Length = 0 Then Return result
        If text.Length = 1 Then
            result(text) = 1
            Return result
        End If

        For i = 0 To text.Length - 2
            Dim token As String = text.Substring(i, 2)
            If result.ContainsKey(token) Then
                result(token) += 1
            Else
                result(token) = 1
            End If
        Next
        Return result
    End Function

End Class

''' <summary>
''' One bill template entry, matched by ProjectName. Empty-string defaults keep the null checks
''' elsewhere from being the only guard.
''' </summary>
Friend Class BillTemplateItem

    Public Property SequenceText As String = ""
    Public Property ProjectCode As String = ""
    Public Property ProjectName As String = ""
    Public Property FeatureText As String = ""
    Public Property UnitText As String = ""

End Class

''' <summary>
''' Template tree node whose Name becomes a path segment. Children and Items start as empty
''' collections, but being settable they may still be null, which CollectTemplateItems checks.
''' </summary>
Friend Class BillTemplateNode

    Public Property Level As Integer
    Public Property Name As String = ""
    Public Property Children As New ObjectModel.ObservableCollection(Of BillTemplateNode)()
    Public Property Items As New ObjectModel.ObservableCollection(Of BillTemplateItem)()

End Class
End Namespace
