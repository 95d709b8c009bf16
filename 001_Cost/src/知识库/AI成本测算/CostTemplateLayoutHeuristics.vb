' Finds which columns of a cost-analysis sheet hold the item name, feature, unit, quantity, brand,
' spec, loss rate, main-material price, other-cost price and remark. It scores each header cell's
' text against keyword rules for every field and weighs the score by the cell's row distance from
' an anchor row. It keeps the best cell per field, turns column indices into letters and records
' evidence strings. Call DetectFromHeaderCells first; its result can then be laid over a copy of
' existing settings with ApplyTo and explained with BuildSummary.
Imports System.Text

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 成本分析模板字段识别辅助器。
    ''' 只专注于“像不像字段、像哪个字段、证据是什么”。
    ''' </summary>
    Friend NotInheritable Class CostTemplateLayoutHeuristics

        ''' <summary>
        ''' One non-empty header cell as handed in by the caller. ColumnIndex is treated as 1-based:
        ''' 1 maps to column A, and values of 0 or below are never turned into a letter.
        ''' </summary>
        Friend NotInheritable Class HeaderCell
            Public Property RowIndex As Integer
            Public Property ColumnIndex As Integer
            Public Property Text As String = ""
        End Class

        ''' <summary>
        ''' Detection outcome. An empty letter means that field was not found, and HeaderRowIndex
        ''' stays 0 only when DetectFromHeaderCells received no cells at all.
        ''' </summary>
        Friend NotInheritable Class LayoutDetectionResult
            Public Property HeaderRowIndex As Integer
            Public Property NameColumnLetter As String = ""
            Public Property FeatureColumnLetter As String = ""
            Public Property UnitColumnLetter As String = ""
            Public Property QuantityColumnLetter As String = ""
            Public Property BrandColumnLetter As String = ""
            Public Property SpecColumnLetter As String = ""
            Public Property LossRateWritebackLetter As String = ""
            Public Property MaterialPriceWritebackLetter As String = ""
            Public Property OtherPriceWritebackLetter As String = ""
            Public Property RemarkWritebackLetter As String = ""
            ''' <summary>
            ''' Filled in the fixed field order used by DetectFromHeaderCells, with one entry per
            ''' detected field.
            ''' </summary>
            Public ReadOnly Property Evidence As New List(Of String)

            Public ReadOnly Property HasNameColumn As Boolean
                Get
                    Return Not String.IsNullOrWhiteSpace(NameColumnLetter)
                End Get
            End Property

            ''' <summary>
            ''' HeaderRowIndex is left out on purpose, because detection sets it to at least 1 even
            ''' when no column matched.
            ''' </summary>
            Public ReadOnly Property HasAnyDetectedColumns As Boolean
                Get
                    Return HasNameColumn OrElse
                        Not String.IsNullOrWhiteSpace(FeatureColumnLetter) OrElse
                        Not String.IsNullOrWhiteSpace(UnitColumnLetter) OrElse
                        Not String.IsNullOrWhiteSpace(QuantityColumnLetter) OrElse
                        Not String.IsNullOrWhiteSpace(BrandColumnLetter) OrElse
                        Not String.IsNullOrWhiteSpace(SpecColumnLetter) OrElse
                        Not String.IsNullOrWhiteSpace(LossRateWritebackLetter) OrElse
                        Not String.IsNullOrWhiteSpace(MaterialPriceWritebackLetter) OrElse
                        Not String.IsNullOrWhiteSpace(OtherPriceWritebackLetter) OrElse
                        Not String.IsNullOrWhiteSpace(RemarkWritebackLetter)
                End Get
            End Property

            ''' <summary>
            ''' Works on a copy built by CloneSettings, so the passed settings object is left
            ''' unchanged. Only detected values override: an empty letter or a HeaderRowIndex of 0
            ''' keeps the original setting. For example, a result holding only NameColumnLetter "B"
            ''' changes just that one column.
            ''' </summary>
            Public Function ApplyTo(settings As AiMatchSettings) As AiMatchSettings
                Dim result = CostTemplateLayoutHeuristics.CloneSettings(settings)
                If HeaderRowIndex > 0 Then result.HeaderRowIndex = HeaderRowIndex
                If NameColumnLetter.Length > 0 Then result.NameColumnLetter = NameColumnLetter
                If FeatureColumnLetter.Length > 0 Then result.FeatureColumnLetter = FeatureColumnLetter
                If UnitColumnLetter.Length > 0 Then result.UnitColumnLetter = UnitColumnLetter
                If QuantityColumnLetter.Length > 0 Then result.QuantityColumnLetter = QuantityColumnLetter
                If BrandColumnLetter.Length > 0 Then result.BrandColumnLetter = BrandColumnLetter
                If SpecColumnLetter.Length > 0 Then result.SpecColumnLetter = SpecColumnLetter
                If LossRateWritebackLetter.Length > 0 Then result.LossRateWritebackLetter = LossRateWritebackLetter
                If MaterialPriceWritebackLetter.Length > 0 Then result.MaterialPriceWritebackLetter = MaterialPriceWritebackLetter
                If OtherPriceWritebackLetter.Length > 0 Then result.OtherPriceWritebackLetter = OtherPriceWritebackLetter
                If RemarkWritebackLetter.Length > 0 Then result.RemarkWritebackLetter = RemarkWritebackLetter
                Return result
            End Function

            ''' <summary>
            ''' Joins the evidence with the full-width semicolon, giving something like
            ''' "项目名称=B3（项目名称）；计量单位=D3（计量单位）". It returns "" when nothing was detected.
            ''' </summary>
            Public Function BuildSummary() As String
                If Evidence.Count = 0 Then Return ""
                Return String.Join("；", Evidence.ToArray())
            End Function
        End Class

        ''' <summary>
        ''' Only shared members are used, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Makes a single pass over the cells and offers each one to all ten scorers. One cell can
        ''' therefore win several fields: "品牌规格型号" scores 120 for brand and 130 for spec. A Nothing
        ''' sequence returns an empty result with HeaderRowIndex 0.
        ''' </summary>
        Public Shared Function DetectFromHeaderCells(cells As IEnumerable(Of HeaderCell), fallbackSettings As AiMatchSettings) As LayoutDetectionResult
            Dim result As New LayoutDetectionResult()
            If cells Is Nothing Then Return result

            Dim nameHit As New CandidateHit()
            Dim featureHit As New CandidateHit()
            Dim unitHit As New CandidateHit()
            Dim quantityHit As New CandidateHit()
            Dim brandHit As New CandidateHit()
            Dim specHit As New CandidateHit()
            Dim lossHit As New CandidateHit()
            Dim materialHit As New CandidateHit()
            Dim otherHit As New CandidateHit()
            Dim remarkHit As New CandidateHit()
            ' The anchor row is only a tie-breaker between equally scored cells, and it defaults
            ' to 3 when no positive header row is configured.
            Dim anchorRow As Integer = 3
            If fallbackSettings IsNot Nothing AndAlso fallbackSettings.HeaderRowIndex > 0 Then
                anchorRow = fallbackSettings.HeaderRowIndex
            End If

            For Each cell In cells
                If cell Is Nothing Then Continue For

                ' The trimmed raw text is kept for the evidence string, while scoring uses the
                ' normalized form. A cell that holds only punctuation becomes empty and is
                ' skipped.
                Dim rawText = If(cell.Text, "").Trim()
                If rawText.Length = 0 Then Continue For

                Dim normalizedText = NormalizeHeaderText(rawText)
                If normalizedText.Length = 0 Then Continue For

                Consider(cell, rawText, normalizedText, anchorRow, nameHit, "项目名称", ScoreName(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, featureHit, "项目特征", ScoreFeature(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, unitHit, "计量单位", ScoreUnit(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, quantityHit, "工程量", ScoreQuantity(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, brandHit, "品牌", ScoreBrand(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, specHit, "规格型号", ScoreSpec(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, lossHit, "损耗率", ScoreLossRate(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, materialHit, "主材单价", ScoreMaterialPrice(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, otherHit, "其他费用", ScoreOtherPrice(normalizedText))
                Consider(cell, rawText, normalizedText, anchorRow, remarkHit, "备注", ScoreRemark(normalizedText))
            Next

            ' VB copies a property passed ByRef back after the call, so ApplyHit writes the letter
            ' directly into the result's properties. Unmatched fields keep their empty default.
            ApplyHit(result.NameColumnLetter, nameHit, result.Evidence)
            ApplyHit(result.FeatureColumnLetter, featureHit, result.Evidence)
            ApplyHit(result.UnitColumnLetter, unitHit, result.Evidence)
            ApplyHit(result.QuantityColumnLetter, quantityHit, result.Evidence)
            ApplyHit(result.BrandColumnLetter, brandHit, result.Evidence)
            ApplyHit(result.SpecColumnLetter, specHit, result.Evidence)
            ApplyHit(result.LossRateWritebackLetter, lossHit, result.Evidence)
            ApplyHit(result.MaterialPriceWritebackLetter, materialHit, result.Evidence)
            ApplyHit(result.OtherPriceWritebackLetter, otherHit, result.Evidence)
            ApplyHit(result.RemarkWritebackLetter, remarkHit, result.Evidence)

            ' Runs after all hits are final, because the header row is derived from the rows of
            ' the winning cells.
            result.HeaderRowIndex = ResolveHeaderRowIndex(anchorRow, _
                nameHit, featureHit, unitHit, quantityHit, brandHit, specHit, lossHit, materialHit, otherHit, remarkHit)
            Return result
        End Function

        ''' <summary>
        ''' Combines the keyword score and the row distance into one number, score*100 -
        ''' rowDistance. With anchor 3, "项目名称" in row 3 gives 13000 and a plain "名称" in row 3 gives
        ''' 9000. Two "项目名称" cells in rows 2 and 5 give 12999 and 12998, so row 2 wins. Keyword
        ''' strength therefore dominates unless a cell lies 100 or more rows from the anchor per 1
        ''' point of keyword score.
        ''' </summary>
        Private Shared Sub Consider(cell As HeaderCell, rawText As String, normalizedText As String, anchorRow As Integer,
                                    hit As CandidateHit, label As String, score As Integer)
            ' A negative score from a scorer means "not this field", so the cell is ignored for
            ' it.
            If score < 0 Then Return
            Dim rowDistance = Math.Abs(cell.RowIndex - anchorRow)
            Dim totalScore = score * 100 - rowDistance
            ' The initial Score of Integer.MinValue lets the first match always win. On an exact
            ' tie the leftmost column wins, whatever order the cells arrive in.
            If totalScore > hit.Score OrElse (totalScore = hit.Score AndAlso cell.ColumnIndex < hit.ColumnIndex) Then
                hit.Score = totalScore
                hit.RowIndex = cell.RowIndex
                hit.ColumnIndex = cell.ColumnIndex
                hit.Label = label
                hit.Text = rawText
            End If
        End Sub

        ''' <summary>
        ''' Skips fields that never matched or whose column index cannot be turned into a letter.
        ''' The evidence has the form label=letter+row(text): a hit at column 2, row 3 with text
        ''' "项目名称" yields "项目名称=B3（项目名称）".
        ''' </summary>
        Private Shared Sub ApplyHit(ByRef target As String, hit As CandidateHit, evidence As List(Of String))
            If hit Is Nothing OrElse hit.Score = Integer.MinValue OrElse hit.ColumnIndex <= 0 Then Return
            target = IndexToColumnLetter(hit.ColumnIndex)
            evidence.Add(hit.Label & "=" & target & hit.RowIndex.ToString() & "（" & hit.Text & "）")
        End Sub

        ''' <summary>
        ''' Takes the lowest-placed (largest) row among all matched hits, so a two-row header with
        ''' names in row 3 and features in row 4 resolves to 4. When nothing matched, it returns the
        ''' anchor row, clamped to at least 1.
        ''' </summary>
        Private Shared Function ResolveHeaderRowIndex(anchorRow As Integer, ParamArray hits() As CandidateHit) As Integer
            Dim maxRow As Integer = 0
            If hits IsNot Nothing Then
                For Each hit In hits
                    If hit Is Nothing OrElse hit.Score = Integer.MinValue Then Continue For
                    If hit.RowIndex > maxRow Then maxRow = hit.RowIndex
                Next
            End If
            If maxRow > 0 Then Return maxRow
            Return Math.Max(1, anchorRow)
        End Function

        ''' <summary>
        ''' Checks go from the most specific phrase to the least, so the first that matches sets the
        ''' score. The bare "名称" rule at 90 rejects text naming another field, so "品牌名称" or "单位名称"
        ''' do not count as the item-name column.
        ''' </summary>
        Private Shared Function ScoreName(normalized As String) As Integer
            If normalized.Contains("工程项目名称") OrElse normalized.Contains("项目名称") Then Return 130
            If normalized.Contains("清单名称") OrElse normalized.Contains("子目名称") OrElse normalized.Contains("定额名称") Then Return 120
            If normalized.Contains("名称") AndAlso Not ContainsAny(normalized, "特征", "规格", "型号", "品牌", "单位", "备注", "说明", "工程量", "数量", "单价", "金额", "损耗") Then Return 90
            Return -1
        End Function

        ''' <summary>
        ''' The plain "特征" rule excludes "名称". This means "项目名称及特征" scores -1 here but 130 as a
        ''' name.
        ''' </summary>
        Private Shared Function ScoreFeature(normalized As String) As Integer
            If normalized.Contains("项目特征描述") Then Return 130
            If normalized.Contains("项目特征") Then Return 120
            If normalized.Contains("特征描述") Then Return 110
            If normalized.Contains("特征") AndAlso Not normalized.Contains("名称") Then Return 80
            Return -1
        End Function

        ''' <summary>
        ''' "计量单位" scores 130. A bare "单位" scores 90 unless price, amount, loss or remark words
        ''' appear, so "单位金额" scores -1.
        ''' </summary>
        Private Shared Function ScoreUnit(normalized As String) As Integer
            If normalized.Contains("计量单位") Then Return 130
            If normalized.Contains("单位") AndAlso Not ContainsAny(normalized, "单价", "金额", "损耗", "备注", "说明") Then Return 90
            Return -1
        End Function

        ''' <summary>
        ''' "合计工程量" scores 130, "工程量" 110 and a generic "数量" 90, so a dedicated quantity header
        ''' beats a generic count column.
        ''' </summary>
        Private Shared Function ScoreQuantity(normalized As String) As Integer
            If normalized.Contains("合计工程量") Then Return 130
            If normalized.Contains("工程量") Then Return 110
            If normalized.Contains("数量") Then Return 90
            Return -1
        End Function

        Private Shared Function ScoreBrand(normalized As String) As Integer
            If normalized.Contains("品牌") Then Return 120
            Return -1
        End Function

        ''' <summary>
        ''' The combined "规格型号" outranks "规格" alone, which in turn outranks "型号" alone.
        ''' </summary>
        Private Shared Function ScoreSpec(normalized As String) As Integer
            If normalized.Contains("规格型号") Then Return 130
            If normalized.Contains("规格") Then Return 110
            If normalized.Contains("型号") Then Return 100
            Return -1
        End Function

        Private Shared Function ScoreLossRate(normalized As String) As Integer
            If normalized.Contains("损耗率") Then Return 120
            Return -1
        End Function

        ''' <summary>
        ''' "主材单价" scores 130. Otherwise the text needs all three parts: "材料含税单价" scores 120, while
        ''' "材料单价" without "含税" scores -1.
        ''' </summary>
        Private Shared Function ScoreMaterialPrice(normalized As String) As Integer
            If normalized.Contains("主材单价") Then Return 130
            If ContainsAny(normalized, "含税") AndAlso ContainsAny(normalized, "主材", "材料") AndAlso normalized.Contains("单价") Then Return 120
            Return -1
        End Function

        ''' <summary>
        ''' "人工辅材" scores 110 even without "单价".
        ''' </summary>
        Private Shared Function ScoreOtherPrice(normalized As String) As Integer
            If normalized.Contains("其他费用单价") Then Return 130
            If normalized.Contains("其他费用") AndAlso normalized.Contains("单价") Then Return 120
            If normalized.Contains("人工辅材") Then Return 110
            Return -1
        End Function

        ''' <summary>
        ''' Any header mentioning "备注" qualifies. Unit and name scoring reject that word, so a
        ''' remark column does not also win those fields.
        ''' </summary>
        Private Shared Function ScoreRemark(normalized As String) As Integer
            If normalized.Contains("备注") Then Return 120
            Return -1
        End Function

        ''' <summary>
        ''' Removes all whitespace and the listed half- and full-width brackets and punctuation
        ''' before matching. So "项目名称（必填）" becomes "项目名称必填" and "计量 单位" becomes "计量单位". This lets
        ''' keyword checks succeed regardless of spacing or annotations.
        ''' </summary>
        Private Shared Function NormalizeHeaderText(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return ""

            Dim builder As New StringBuilder(value.Length)
            Dim text = value.Trim()
            For i = 0 To text.Length - 1
                Dim ch = text.Chars(i)
                If Char.IsWhiteSpace(ch) Then Continue For
                Select Case ch
                    Case "("c, ")"c, "（"c, "）"c, ":"c, "："c, "/"c, "\"c, "_"c, "-"c, "."c, ","c, "，"c, "。"c,
                         "["c, "]"c, "【"c, "】"c, "{"c, "}"c
                        Continue For
                End Select
                builder.Append(ch)
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Returns True on the first candidate found and skips blank candidates. Matching is
        ''' ordinal ignoring case, which affects only Latin letters.
        ''' </summary>
        Private Shared Function ContainsAny(text As String, ParamArray candidates() As String) As Boolean
            If String.IsNullOrWhiteSpace(text) OrElse candidates Is Nothing Then Return False
            For Each candidate In candidates
                If String.IsNullOrWhiteSpace(candidate) Then Continue For
                If text.IndexOf(candidate, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Converts to spreadsheet letters as bijective base 26; decrementing before each Mod is
        ''' what avoids a zero digit. For 28, value 27 gives 27 Mod 26 = 1 → "B" and value 1; then
        ''' value 0 gives "A", producing "AB". For 26 the result is "Z", and for 27 it is "AA".
        ''' </summary>
        Private Shared Function IndexToColumnLetter(index As Integer) As String
            If index <= 0 Then Return ""
            Dim value As Integer = index
            Dim result As New StringBuilder()
            Do While value > 0
                value -= 1
                result.Insert(0, ChrW(65 + (value Mod 26)))
                value \= 26
            Loop
            Return result.ToString()
        End Function

        ''' <summary>
        ''' Builds a fresh AiMatchSettings in which null strings become "". All four collections are
        ''' newly created lists or dictionaries, so changing the clone's collections does not alter
        ''' the source's. A Nothing input yields a default instance.
        ''' </summary>
        Private Shared Function CloneSettings(settings As AiMatchSettings) As AiMatchSettings
            Dim clone As New AiMatchSettings()
            If settings Is Nothing Then Return clone

            clone.ApiKey = If(settings.ApiKey, "")
            clone.ChatModel = If(settings.ChatModel, "")
            clone.EmbeddingModel = If(settings.EmbeddingModel, "")
            clone.HeaderRowIndex = settings.HeaderRowIndex
            clone.NameColumnLetter = If(settings.NameColumnLetter, "")
            clone.FeatureColumnLetter = If(settings.FeatureColumnLetter, "")
            clone.UnitColumnLetter = If(settings.UnitColumnLetter, "")
            clone.QuantityColumnLetter = If(settings.QuantityColumnLetter, "")
            clone.BrandColumnLetter = If(settings.BrandColumnLetter, "")
            clone.SpecColumnLetter = If(settings.SpecColumnLetter, "")
            clone.LossRateWritebackLetter = If(settings.LossRateWritebackLetter, "")
            clone.MaterialPriceWritebackLetter = If(settings.MaterialPriceWritebackLetter, "")
            clone.OtherPriceWritebackLetter = If(settings.OtherPriceWritebackLetter, "")
            clone.RemarkWritebackLetter = If(settings.RemarkWritebackLetter, "")
            clone.TopK = settings.TopK
            clone.ConfidenceThreshold = settings.ConfidenceThreshold
            clone.EnforceUnitMatch = settings.EnforceUnitMatch
            clone.UseSemanticRetrieval = settings.UseSemanticRetrieval
            clone.LexicalPoolSize = settings.LexicalPoolSize
            clone.LexicalWeight = settings.LexicalWeight
            clone.UseReranker = settings.UseReranker
            clone.RerankModel = If(settings.RerankModel, "")

            ' Keys are case-insensitive. If source keys differ only by case, the first one
            ' encountered is kept.
            clone.WritebackMap = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If settings.WritebackMap IsNot Nothing Then
                For Each item In settings.WritebackMap
                    If Not clone.WritebackMap.ContainsKey(item.Key) Then clone.WritebackMap(item.Key) = If(item.Value, "")
                Next
            End If

            clone.WritebackMappings = New List(Of WritebackFieldMapping)()
            If settings.WritebackMappings IsNot Nothing Then
                For Each mapping In settings.WritebackMappings
                    If mapping Is Nothing Then Continue For
                    ' Each mapping is rebuilt through the constructor, and Nothing entries are
                    ' dropped.
                    clone.WritebackMappings.Add(New WritebackFieldMapping(mapping.Label, mapping.SourceKey, mapping.TargetColumnLetter))
                Next
            End If

            ' Blank source file names and vector field keys are dropped from the copies.
            clone.EnabledSourceFiles = New List(Of String)()
            If settings.EnabledSourceFiles IsNot Nothing Then
                For Each source In settings.EnabledSourceFiles
                    If Not String.IsNullOrWhiteSpace(source) Then clone.EnabledSourceFiles.Add(source)
                Next
            End If

            clone.VectorFieldKeys = New List(Of String)()
            If settings.VectorFieldKeys IsNot Nothing Then
                For Each field In settings.VectorFieldKeys
                    If Not String.IsNullOrWhiteSpace(field) Then clone.VectorFieldKeys.Add(field)
                Next
            End If

            Return clone
        End Function

        ''' <summary>
        ''' Mutable best-so-far record for one field, updated in place by Consider. A Score of
        ''' Integer.MinValue marks a field that never matched, and ApplyHit and
        ''' ResolveHeaderRowIndex both test for it.
        ''' </summary>
        Private NotInheritable Class CandidateHit
            Public Property RowIndex As Integer
            Public Property ColumnIndex As Integer
            Public Property Score As Integer = Integer.MinValue
            Public Property Label As String = ""
            Public Property Text As String = ""
        End Class

    End Class
End Namespace
