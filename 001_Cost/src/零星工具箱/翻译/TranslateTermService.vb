' Stateless glossary helpers, which cannot be instantiated. One matches a whole text to a term,
' one picks the terms that occur inside selected cell texts, and one renders chosen terms as a
' prompt block. The list FindTermsInTexts returns is the input BuildGlossaryPrompt renders. All
' text comparisons are ordinal and ignore case.
Imports System.Text

Namespace 零星工具箱.翻译
Public NotInheritable Class TranslateTermService
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The first term whose normalized source equals the normalized text wins. If that term's
    ''' target is blank, the result is False and later terms are not tried. For example, " 混凝土（C30）
    ''' " normalizes to "混凝土C30" and matches a term with that source.
    ''' </summary>
    Public Shared Function TryTranslateExact(text As String, terms As IList(Of TranslateTerm), ByRef translatedText As String) As Boolean
        translatedText = ""
        If String.IsNullOrWhiteSpace(text) OrElse terms Is Nothing Then
            Return False
        End If

        Dim normalized = NormalizeForExactMatch(text)
        ' A text longer than 40 normalized characters is never looked up, so long cells always
        ' return False.
        If normalized.Length = 0 OrElse normalized.Length > 40 Then
            Return False
        End If

        For Each item As TranslateTerm In terms
            If item IsNot Nothing AndAlso String.Equals(NormalizeForExactMatch(item.SourceText), normalized, StringComparison.OrdinalIgnoreCase) Then
                translatedText = item.TargetText
                Return Not String.IsNullOrWhiteSpace(translatedText)
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The outer loop runs over the terms, so the result follows term-list order, not text order. A
    ''' term is added when its source occurs as a substring of any item's text. Collection stops as
    ''' soon as maxTerms terms are gathered.
    ''' </summary>
    Public Shared Function FindTermsInTexts(items As IList(Of TranslateSelectionItem), terms As IList(Of TranslateTerm), maxTerms As Integer) As List(Of TranslateTerm)
        Dim result As List(Of TranslateTerm) = New List(Of TranslateTerm)()
        If items Is Nothing OrElse terms Is Nothing OrElse maxTerms <= 0 Then
            Return result
        End If

        Dim seenSources As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each term As TranslateTerm In terms
            If term Is Nothing OrElse String.IsNullOrWhiteSpace(term.SourceText) OrElse String.IsNullOrWhiteSpace(term.TargetText) Then
                Continue For
            End If

            For Each item As TranslateSelectionItem In items
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Text) OrElse item.Text.IndexOf(term.SourceText, StringComparison.OrdinalIgnoreCase) < 0 Then
                    Continue For
                End If

                Dim key As String = term.SourceText.Trim()
                ' A later term with the same trimmed source (ignoring case) is dropped, so the
                ' earlier entry in the list wins.
                If Not seenSources.Add(key) Then
                    Exit For
                End If

                result.Add(term)
                If result.Count >= maxTerms Then
                    Return result
                End If

                ' One matching item is enough for a term, so the remaining items are skipped.
                Exit For
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Null or empty input gives "". If every term lacks a source or target, only the header line
    ''' is returned. For example, a term 钢筋/rebar yields the header followed by "- 钢筋 = rebar".
    ''' </summary>
    Public Shared Function BuildGlossaryPrompt(terms As IList(Of TranslateTerm)) As String
        If terms Is Nothing OrElse terms.Count = 0 Then
            Return ""
        End If

        Dim stringBuilder As StringBuilder = New StringBuilder()
        stringBuilder.AppendLine("Use these fixed terminology translations when present:")

        For Each item As TranslateTerm In terms
            If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.SourceText) AndAlso Not String.IsNullOrWhiteSpace(item.TargetText) Then
                stringBuilder.Append("- ").Append(item.SourceText.Trim()).Append(" = ").AppendLine(item.TargetText.Trim())
            End If
        Next

        Return stringBuilder.ToString().Trim()
    End Function

    ''' <summary>
    ''' Drops all whitespace and the listed ASCII and full-width punctuation while keeping case, so
    ''' "C30 混凝土，（现浇）" becomes "C30混凝土现浇".
    ''' </summary>
    Private Shared Function NormalizeForExactMatch(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        Else
            Dim chars As List(Of Char) = New List(Of Char)()
            Dim trimmed As String = value.Trim()

            For i = 0 To trimmed.Length - 1
                Dim ch As Char = trimmed(i)

                If Not Char.IsWhiteSpace(ch) Then
                    Select Case ch
                        Case "."c, "("c, ")"c, ","c, "、"c, "，"c, "（"c, "）"c, "。"c, ";"c, "；"c, ":"c, "："c

                        Case Else
                            chars.Add(ch)
                    End Select
                End If
            Next

            Return New String(chars.ToArray())
        End If
    End Function
End Class
End Namespace
