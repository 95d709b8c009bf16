' Flattens table rows (QuotaCandidate) into compact "label=value" texts for embedding and groups
' those texts into size-bounded chunks. BuildCandidateVectorText takes fields either from keys the
' caller passes or from a recommended set found by matching row headers against fixed alias lists,
' and BuildCompactFieldLabel shortens each field name to a short label. BuildRowChunks walks the
' rows in order and starts a new chunk when the source file or node path changes or when the next
' row would exceed the size limit. Each chunk's SchemaText is rebuilt from the labels its rows
' actually use. Header matching goes through NormalizeFieldKey, so parentheses, punctuation,
' spaces, full-width forms and case do not matter.
Imports System.Text
Imports Cost.知识库.AI成本测算

Namespace DordeLix.Rag
Public NotInheritable Class TableRagTextBuilder
    ''' <summary>
    ''' Used when the caller passes zero or a negative chunk size.
    ''' </summary>
    Public Const DefaultMaxChunkChars As Integer = 1500

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Within each alias array, the order sets the priority in AddFirstMatch. Each array is also
    ''' one label group in BuildCompactFieldLabel.
    ''' </summary>
    Private Shared ReadOnly NameKeys() As String = New String() {"项目名称", "工程项目名称", "名称", "清单名称", "子目名称", "定额名称", "Name"}
    Private Shared ReadOnly SpecKeys() As String = New String() {"项目特征", "特征描述", "规格型号", "规格", "型号", "Spec"}
    Private Shared ReadOnly UnitKeys() As String = New String() {"计量单位", "单位", "Unit"}
    ''' <summary>
    ''' Contains the generic "单价", which also occurs inside "其他费用单价". That is why
    ''' BuildCompactFieldLabel tests OtherPriceKeys first.
    ''' </summary>
    Private Shared ReadOnly MaterialPriceKeys() As String = New String() {"综合单价", "主材单价", "材料单价", "含税单价", "市场价", "信息价", "单价"}
    Private Shared ReadOnly OtherPriceKeys() As String = New String() {"其他费用单价", "其他费用", "其他单价", "人工+辅材"}
    ''' <summary>
    ''' "F" is one character long, so MatchesAny accepts it only as an exact (case-insensitive)
    ''' match and never as a substring.
    ''' </summary>
    Private Shared ReadOnly LossRateKeys() As String = New String() {"损耗率", "主材损耗率", "主材损耗率F", "F"}
    Private Shared ReadOnly BrandKeys() As String = New String() {"品牌", "Brand"}
    Private Shared ReadOnly RemarkKeys() As String = New String() {"备注", "备注说明", "说明", "Remark"}

    ''' <summary>
    ''' RowStartIndex and RowEndIndex are 1-based positions in the input sequence and also count
    ''' skipped null or blank rows, so RowCount can be smaller than RowEndIndex - RowStartIndex + 1.
    ''' </summary>
    Public Class RowChunk
        Public Property Text As String = ""
        Public Property SchemaText As String = ""
        Public Property SourceFile As String = ""
        Public Property NodePath As String = ""
        Public Property RowStartIndex As Integer
        Public Property RowEndIndex As Integer
        Public Property RowCount As Integer
        Public Property IsSingleOversizedRow As Boolean
    End Class

    ''' <summary>
    ''' Produces parts such as "表=a.xlsx；类=钢筋；名=HRB400；单=t". Each exact label=value pair appears
    ''' only once, and a blank value adds no part.
    ''' </summary>
    Public Shared Function BuildCandidateVectorText(candidate As QuotaCandidate,
                                                    fieldKeys As IEnumerable(Of String),
                                                    nodePathFieldKey As String) As String
        If candidate Is Nothing Then Return ""

        Dim parts As New List(Of String)()
        Dim seenParts As New HashSet(Of String)(StringComparer.Ordinal)

        AppendPart(parts, seenParts, "表", candidate.SourceFile)
        AppendPart(parts, seenParts, "类", candidate.NodePath)

        Dim selectedKeys As List(Of String) = NormalizeKeys(fieldKeys)
        ' With no usable keys from the caller, the keys are chosen from the row's own headers.
        If selectedKeys.Count = 0 Then selectedKeys = BuildRecommendedRowFieldKeys(candidate)

        For Each key In selectedKeys
            ' The node-path key maps to NodePath under label 类. seenParts drops it when it matches
            ' the 类 part added above.
            If String.Equals(key, nodePathFieldKey, StringComparison.Ordinal) Then
                AppendPart(parts, seenParts, "类", candidate.NodePath)
            Else
                AppendPart(parts, seenParts, BuildCompactFieldLabel(key), candidate.GetField(key))
            End If
        Next

        ' If the selected fields produced at most two parts in total, the fixed candidate
        ' properties are appended. They are still deduplicated against the parts already present.
        If parts.Count <= 2 Then
            AppendPart(parts, seenParts, "名", candidate.Name)
            AppendPart(parts, seenParts, "规", candidate.Spec)
            AppendPart(parts, seenParts, "单", candidate.Unit)
            AppendPart(parts, seenParts, "价", candidate.MaterialPrice)
            AppendPart(parts, seenParts, "其价", candidate.OtherPrice)
            AppendPart(parts, seenParts, "损", candidate.LossRate)
            AppendPart(parts, seenParts, "牌", candidate.Brand)
            AppendPart(parts, seenParts, "注", candidate.Remark)
        End If

        ' The full-width semicolon is the separator that ExtractLabels later splits on.
        Return String.Join("；", parts.ToArray())
    End Function

    ''' <summary>
    ''' Rows stay in input order. A chunk never mixes source files or node paths and exceeds
    ''' maxChunkChars only when it holds a single oversized row.
    ''' </summary>
    Public Shared Function BuildRowChunks(candidates As IEnumerable(Of QuotaCandidate),
                                          maxChunkChars As Integer,
                                          fieldKeys As IEnumerable(Of String),
                                          nodePathFieldKey As String) As List(Of RowChunk)
        Dim result As New List(Of RowChunk)()
        If candidates Is Nothing Then Return result
        If maxChunkChars <= 0 Then maxChunkChars = DefaultMaxChunkChars

        Dim currentRows As New List(Of String)()
        Dim currentFile As String = ""
        Dim currentNode As String = ""
        Dim currentStart As Integer = 0
        Dim currentEnd As Integer = 0
        Dim rowIndex As Integer = 0

        For Each candidate In candidates
            ' Incremented before the skip checks, so row indices match input positions even when
            ' some rows are dropped.
            rowIndex += 1
            If candidate Is Nothing Then Continue For

            Dim rowText As String = BuildCandidateVectorText(candidate, fieldKeys, nodePathFieldKey)
            If String.IsNullOrWhiteSpace(rowText) Then Continue For

            Dim scopeChanged As Boolean = currentRows.Count > 0 AndAlso
                (Not String.Equals(currentFile, If(candidate.SourceFile, ""), StringComparison.Ordinal) OrElse
                 Not String.Equals(currentNode, If(candidate.NodePath, ""), StringComparison.Ordinal))

            ' Example with a limit of 1500 and a two-character newline: current text of 1400 plus
            ' 2 plus a new row of 120 gives 1522, so the current chunk is emitted first and the
            ' new row starts the next one.
            Dim wouldOverflow As Boolean = currentRows.Count > 0 AndAlso
                (JoinedLength(currentRows) + Environment.NewLine.Length + rowText.Length) > maxChunkChars

            If scopeChanged OrElse wouldOverflow Then
                result.Add(CreateChunk(currentRows, currentFile, currentNode, currentStart, currentEnd, False))
                currentRows.Clear()
            End If

            ' A new chunk takes its file and node scope from its first row.
            If currentRows.Count = 0 Then
                currentFile = If(candidate.SourceFile, "")
                currentNode = If(candidate.NodePath, "")
                currentStart = rowIndex
            End If

            currentRows.Add(rowText)
            currentEnd = rowIndex

            ' A row longer than the limit is emitted at once, flagged as oversized. Rows before it
            ' were already flushed by the overflow check, so it stands alone.
            If rowText.Length > maxChunkChars Then
                result.Add(CreateChunk(currentRows, currentFile, currentNode, currentStart, currentEnd, True))
                currentRows.Clear()
            End If
        Next

        ' Emits any rows left at the end as the last, non-oversized chunk.
        If currentRows.Count > 0 Then
            result.Add(CreateChunk(currentRows, currentFile, currentNode, currentStart, currentEnd, False))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Example: file "a.xlsx" with labels 表, 类, 名 gives "表=a.xlsx；字段=表/类/名". With a blank file name
    ''' only the 字段 part remains.
    ''' </summary>
    Public Shared Function BuildSchemaText(sourceFile As String, headers As IEnumerable(Of String)) As String
        Dim parts As New List(Of String)()
        AppendSchemaPart(parts, "表", sourceFile)
        Dim normalizedKeys As List(Of String) = NormalizeKeys(headers)
        If normalizedKeys.Count > 0 Then
            parts.Add("字段=" & String.Join("/", normalizedKeys.ToArray()))
        End If
        Return String.Join("；", parts.ToArray())
    End Function

    ''' <summary>
    ''' Returns at most one header per alias group, in the fixed group order, spelled as it appears
    ''' in RawData so that GetField can look it up. Without RawData it returns the first alias of
    ''' each group.
    ''' </summary>
    Public Shared Function BuildRecommendedRowFieldKeys(candidate As QuotaCandidate) As List(Of String)
        Dim available As New List(Of String)()
        If candidate IsNot Nothing AndAlso candidate.RawData IsNot Nothing Then
            For Each key As String In candidate.RawData.Keys
                If Not String.IsNullOrWhiteSpace(key) Then
                    available.Add(key.Trim())
                End If
            Next
        End If

        Dim result As New List(Of String)()
        AddFirstMatch(result, available, NameKeys)
        AddFirstMatch(result, available, SpecKeys)
        AddFirstMatch(result, available, UnitKeys)
        AddFirstMatch(result, available, MaterialPriceKeys)
        AddFirstMatch(result, available, OtherPriceKeys)
        AddFirstMatch(result, available, LossRateKeys)
        AddFirstMatch(result, available, BrandKeys)
        AddFirstMatch(result, available, RemarkKeys)
        Return result
    End Function

    ''' <summary>
    ''' Maps a field name to a short label by alias group, then by region or time words. Otherwise
    ''' it removes bracketed text and spaces and keeps at most four characters. Examples: "其他费用单价"
    ''' gives 其价, "工程量(m3)" gives 工程量, and a blank key gives 值.
    ''' </summary>
    Public Shared Function BuildCompactFieldLabel(fieldKey As String) As String
        Dim rawKey As String = (If(fieldKey, "")).Trim()
        If rawKey.Length = 0 Then Return "值"

        Dim normalizedKey As String = NormalizeFieldKey(rawKey)

        If MatchesAny(normalizedKey, NameKeys) Then Return "名"
        If MatchesAny(normalizedKey, SpecKeys) Then Return "规"
        If MatchesAny(normalizedKey, UnitKeys) Then Return "单"
        If MatchesAny(normalizedKey, OtherPriceKeys) Then Return "其价"
        If MatchesAny(normalizedKey, MaterialPriceKeys) Then Return "价"
        If MatchesAny(normalizedKey, LossRateKeys) Then Return "损"
        If MatchesAny(normalizedKey, BrandKeys) Then Return "牌"
        If MatchesAny(normalizedKey, RemarkKeys) Then Return "注"
        ' These checks run only after all alias groups fail, so a key matching a group keeps that
        ' group's label even if it also mentions a region or time.
        If normalizedKey.IndexOf("地区", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           normalizedKey.IndexOf("区域", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           normalizedKey.IndexOf("城市", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "地"
        End If
        If normalizedKey.IndexOf("时间", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           normalizedKey.IndexOf("日期", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           normalizedKey.IndexOf("月份", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "时"
        End If

        ' Uses the raw key, not the normalized one, so the original case and full-width characters
        ' stay in the label.
        Dim compactKey As String = RemoveParentheticalText(rawKey).Replace(vbCr, "").Replace(vbLf, "")
        compactKey = compactKey.Replace(" ", "").Replace("　", "")
        If compactKey.Length <= 4 Then Return compactKey
        Return compactKey.Substring(0, 4)
    End Function

    ''' <summary>
    ''' SchemaText is derived from the labels in these rows, so each chunk describes only the fields
    ''' it actually contains.
    ''' </summary>
    Private Shared Function CreateChunk(rows As List(Of String),
                                        sourceFile As String,
                                        nodePath As String,
                                        rowStartIndex As Integer,
                                        rowEndIndex As Integer,
                                        oversized As Boolean) As RowChunk
        Return New RowChunk() With {
            .Text = String.Join(Environment.NewLine, rows.ToArray()),
            .SourceFile = If(sourceFile, ""),
            .NodePath = If(nodePath, ""),
            .RowStartIndex = rowStartIndex,
            .RowEndIndex = rowEndIndex,
            .RowCount = rows.Count,
            .SchemaText = BuildSchemaText(sourceFile, ExtractLabels(rows)),
            .IsSingleOversizedRow = oversized
        }
    End Function

    ''' <summary>
    ''' Collects the text before the first '=' of each "；"-separated part, first-seen order, each
    ''' label once. Parts without '=' or starting with '=' are skipped.
    ''' </summary>
    Private Shared Function ExtractLabels(rows As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        If rows Is Nothing Then Return result

        For Each rowText In rows
            If String.IsNullOrWhiteSpace(rowText) Then Continue For
            Dim parts() As String = rowText.Split(New String() {"；"}, StringSplitOptions.RemoveEmptyEntries)
            For Each part In parts
                Dim index As Integer = part.IndexOf("="c)
                If index <= 0 Then Continue For
                Dim label As String = part.Substring(0, index).Trim()
                If label.Length = 0 Then Continue For
                If seen.Add(label) Then result.Add(label)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Equals the length of the rows joined with Environment.NewLine without building that string.
    ''' </summary>
    Private Shared Function JoinedLength(rows As List(Of String)) As Integer
        If rows Is Nothing OrElse rows.Count = 0 Then Return 0
        Dim total As Integer = 0
        For index As Integer = 0 To rows.Count - 1
            If index > 0 Then total += Environment.NewLine.Length
            total += (If(rows(index), "")).Length
        Next
        Return total
    End Function

    ''' <summary>
    ''' The dedupe key is the full "label=value" text, so the same label with a different value is
    ''' still added.
    ''' </summary>
    Private Shared Sub AppendPart(parts As List(Of String), seenParts As HashSet(Of String), label As String, rawValue As String)
        If parts Is Nothing OrElse seenParts Is Nothing Then Return
        If String.IsNullOrWhiteSpace(label) OrElse String.IsNullOrWhiteSpace(rawValue) Then Return
        Dim value As String = NormalizeValue(rawValue)
        If value.Length = 0 Then Return
        Dim part As String = label.Trim() & "=" & value
        If seenParts.Add(part) Then parts.Add(part)
    End Sub

    ''' <summary>
    ''' Unlike AppendPart, this does not deduplicate.
    ''' </summary>
    Private Shared Sub AppendSchemaPart(parts As List(Of String), label As String, rawValue As String)
        If parts Is Nothing OrElse String.IsNullOrWhiteSpace(label) OrElse String.IsNullOrWhiteSpace(rawValue) Then Return
        parts.Add(label.Trim() & "=" & NormalizeValue(rawValue))
    End Sub

    ''' <summary>
    ''' Adds the raw header for the first alias, in alias order, whose normalized form equals a
    ''' normalized header. For example, with headers 清单名称 and 名称, the alias order picks 名称. It stops
    ''' after one addition.
    ''' </summary>
    Private Shared Sub AddFirstMatch(target As List(Of String), available As List(Of String), candidates As IEnumerable(Of String))
        If target Is Nothing OrElse candidates Is Nothing Then Return
        ' When there are no headers, the first alias of the group is added as it is.
        If available Is Nothing OrElse available.Count = 0 Then
            For Each c In candidates
                AddUnique(target, c)
                Return
            Next
            Return
        End If

        For Each candidate In candidates
            Dim normalized As String = NormalizeFieldKey(candidate)
            If normalized.Length = 0 Then Continue For
            For Each header In available
                Dim normalizedHeader As String = NormalizeFieldKey(header)
                If normalizedHeader.Length = 0 Then Continue For
                If String.Equals(normalizedHeader, normalized, StringComparison.OrdinalIgnoreCase) Then
                    AddUnique(target, header)
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Trims the value and skips it if the list already holds it, ignoring case.
    ''' </summary>
    Private Shared Sub AddUnique(target As List(Of String), rawValue As String)
        If target Is Nothing OrElse String.IsNullOrWhiteSpace(rawValue) Then Return
        Dim value As String = rawValue.Trim()
        For Each existing In target
            If String.Equals(existing, value, StringComparison.OrdinalIgnoreCase) Then Return
        Next
        target.Add(value)
    End Sub

    ''' <summary>
    ''' Trims each key, drops blanks, and keeps the first spelling of case-insensitive duplicates in
    ''' input order.
    ''' </summary>
    Private Shared Function NormalizeKeys(keys As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If keys Is Nothing Then Return result
        For Each key In keys
            Dim value As String = (If(key, "")).Trim()
            If value.Length = 0 Then Continue For
            If seen.Add(value) Then result.Add(value)
        Next
        Return result
    End Function

    ''' <summary>
    ''' True on an exact match, or a substring match for candidates longer than one character, so
    ''' "主材综合单价" matches "综合单价".
    ''' </summary>
    Private Shared Function MatchesAny(normalizedKey As String, candidates As IEnumerable(Of String)) As Boolean
        If String.IsNullOrWhiteSpace(normalizedKey) OrElse candidates Is Nothing Then Return False
        For Each candidate In candidates
            ' Candidates are normalized the same way as the key, so "单价（元）" compares equal to
            ' "单价".
            Dim normalizedCandidate As String = NormalizeFieldKey(candidate)
            If normalizedCandidate.Length = 0 Then Continue For
            If String.Equals(normalizedKey, normalizedCandidate, StringComparison.OrdinalIgnoreCase) Then Return True
            If normalizedCandidate.Length > 1 AndAlso normalizedKey.IndexOf(normalizedCandidate, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes bracketed text, whitespace and the listed separators, folds full-width ASCII to
    ''' half-width, and lowercases. Example: "单价（元）/Ｍ" gives "单价m".
    ''' </summary>
    Private Shared Function NormalizeFieldKey(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim cleaned As String = RemoveParentheticalText(value)
        Dim builder As New StringBuilder(cleaned.Length)
        For Each ch In cleaned
            If Char.IsWhiteSpace(ch) Then Continue For
            Select Case ch
                Case "/"c, "／"c, "\"c, "|"c, ":"c, "："c, ";"c, "；"c, ","c, "，"c, "."c, "。"c, "-"c, "_"c, "－"c, "【"c, "】"c, "["c, "]"c
                    Continue For
            End Select
            Dim code As Integer = AscW(ch)
            ' Full-width forms FF01–FF5E sit exactly FEE0 above ASCII 21–7E, so the subtraction
            ' gives the half-width character.
            If code >= &HFF01 AndAlso code <= &HFF5E Then
                builder.Append(ChrW(code - &HFEE0))
            Else
                builder.Append(ch)
            End If
        Next
        Return builder.ToString().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Drops everything inside round brackets of either width, tracking nesting depth. A closing
    ''' bracket without an opener is removed and does not change the depth. Example: "单价(含税(13%))元"
    ''' gives "单价元".
    ''' </summary>
    Private Shared Function RemoveParentheticalText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim builder As New StringBuilder(value.Length)
        Dim depth As Integer = 0
        For Each ch In value
            Select Case ch
                Case "("c, "（"c
                    depth += 1
                Case ")"c, "）"c
                    If depth > 0 Then depth -= 1
                Case Else
                    If depth <= 0 Then builder.Append(ch)
            End Select
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Turns any line break into a space, collapses runs of spaces to one, and trims. Example: "
    ''' a\r\n  b " gives "a b".
    ''' </summary>
    Private Shared Function NormalizeValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim normalized As String = value.Trim()
        normalized = normalized.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        While normalized.IndexOf("  ", StringComparison.Ordinal) >= 0
            normalized = normalized.Replace("  ", " ")
        End While
        Return normalized.Trim()
    End Function
End Class
End Namespace
