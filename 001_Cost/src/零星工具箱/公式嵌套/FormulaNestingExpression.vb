' Normalizes a user template holding one cell-value placeholder, wraps an existing formula in it,
' and strips that wrapper off again. TryNormalizeTemplate must run first: it enforces exactly one
' placeholder and rewrites it to the internal token that BuildNestedFormula replaces and
' TryRemoveNesting splits on. Both rely on TryRemoveOuterGrouping, a quote-aware parenthesis scan,
' so adding wraps the original at most once and removing strips at most one layer.
Namespace 零星工具箱.公式嵌套
Public NotInheritable Class FormulaNestingExpression
    Public Const DisplayPlaceholder As String = "单元格原值"
    Public Const InternalPlaceholder As String = "{F}"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Counts the display text case-sensitively and the internal token in any case, then rewrites
    ''' both to {F}, e.g. "ROUND(单元格原值,2)" becomes "ROUND({F},2)"; a leading "=" is kept here and
    ''' dropped later by RemoveLeadingEquals.
    ''' </summary>
    Public Shared Function TryNormalizeTemplate(templateText As String,
                                                ByRef normalizedTemplate As String,
                                                ByRef errorMessage As String) As Boolean
        normalizedTemplate = ""
        errorMessage = ""

        Dim source As String = If(templateText, String.Empty).Trim()
        If source.Length = 0 Then
            errorMessage = "请输入嵌套公式。"
            Return False
        End If

        Dim placeholderCount As Integer =
            CountOccurrences(source, DisplayPlaceholder, StringComparison.Ordinal) +
            CountOccurrences(source, InternalPlaceholder, StringComparison.OrdinalIgnoreCase)
        If placeholderCount = 0 Then
            errorMessage = "嵌套公式必须包含【单元格原值】。"
            Return False
        End If

        If placeholderCount > 1 Then
            errorMessage = "嵌套公式只能包含一个【单元格原值】。"
            Return False
        End If

        normalizedTemplate = source.Replace(DisplayPlaceholder, InternalPlaceholder)
        normalizedTemplate = normalizedTemplate.Replace("{f}", InternalPlaceholder)

        ' A template that is only the placeholder would leave formulas unchanged, so it is
        ' rejected and the output cleared.
        If normalizedTemplate.Replace(InternalPlaceholder, "").Trim().Length = 0 Then
            normalizedTemplate = ""
            errorMessage = "嵌套公式还需包含函数或运算符。"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Template "ROUND({F},2)" with original "=A1+B1" gives "=ROUND((A1+B1),2)"; an empty template
    ''' yields just the wrapped original.
    ''' </summary>
    Public Shared Function BuildNestedFormula(normalizedTemplate As String,
                                              originalExpression As String) As String
        Dim source As String = RemoveLeadingEquals(If(normalizedTemplate, String.Empty).Trim())
        If source.Length = 0 Then source = InternalPlaceholder

        Dim wrappedOriginal As String = WrapOriginalExpression(originalExpression)
        Return "=" & source.Replace(InternalPlaceholder, wrappedOriginal)
    End Function

    ''' <summary>
    ''' Splits the template at its first {F} and requires the formula to start with the prefix and
    ''' end with the suffix, ignoring case but not spacing. For "ROUND({F},2)" on
    ''' "=ROUND((A1+B1),2)", prefix "ROUND(" (6) and suffix ",2)" (3) leave 7 of 16 body characters,
    ''' "(A1+B1)", which unwraps to "=A1+B1".
    ''' </summary>
    Public Shared Function TryRemoveNesting(normalizedTemplate As String,
                                            originalFormula As String,
                                            ByRef reducedFormula As String) As Boolean
        reducedFormula = ""

        Dim source As String = RemoveLeadingEquals(If(normalizedTemplate, String.Empty).Trim())
        Dim prefixIndex As Integer = source.IndexOf(InternalPlaceholder, StringComparison.Ordinal)
        If prefixIndex < 0 Then Return False

        Dim formula As String = If(originalFormula, String.Empty).Trim()
        If Not formula.StartsWith("=", StringComparison.Ordinal) Then Return False
        formula = formula.Substring(1).Trim()

        Dim prefix As String = source.Substring(0, prefixIndex)
        Dim suffix As String = source.Substring(prefixIndex + InternalPlaceholder.Length)
        ' Keeps the Substring calls in range when prefix and suffix would overlap in a short
        ' formula.
        If formula.Length < prefix.Length + suffix.Length Then Return False

        If Not formula.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return False
        If Not formula.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim remainderLength As Integer = formula.Length - prefix.Length - suffix.Length
        If remainderLength <= 0 Then Return False

        Dim remainder As String = formula.Substring(prefix.Length, remainderLength).Trim()
        Dim unwrappedRemainder As String = ""
        ' At most one enclosing pair is removed, matching the single pair WrapOriginalExpression
        ' adds.
        If TryRemoveOuterGrouping(remainder, unwrappedRemainder) Then
            remainder = unwrappedRemainder
        End If

        If remainder.Length = 0 Then Return False

        reducedFormula = "=" & remainder
        Return True
    End Function

    ''' <summary>
    ''' An empty original becomes "0"; the scan result is only a test, so "(A1+B1)" is returned as
    ''' is while "A1" or "(A1)+(B1)" gets a new pair.
    ''' </summary>
    Private Shared Function WrapOriginalExpression(originalExpression As String) As String
        Dim expression As String = RemoveLeadingEquals(If(originalExpression, String.Empty).Trim())
        If expression.Length = 0 Then expression = "0"

        Dim unwrapped As String = ""
        If TryRemoveOuterGrouping(expression, unwrapped) Then
            Return expression
        End If

        Return "(" & expression & ")"
    End Function

    ''' <summary>
    ''' True only when the first "(" closes at the last character, ignoring parentheses inside
    ''' quoted text; "()" gives False because nothing is left inside.
    ''' </summary>
    Private Shared Function TryRemoveOuterGrouping(expression As String,
                                                   ByRef unwrappedExpression As String) As Boolean
        unwrappedExpression = ""

        Dim source As String = If(expression, String.Empty).Trim()
        If source.Length < 2 OrElse source(0) <> "("c OrElse source(source.Length - 1) <> ")"c Then
            Return False
        End If

        Dim depth As Integer
        Dim inString As Boolean
        For index As Integer = 0 To source.Length - 1
            Dim current As Char = source(index)
            If current = """"c Then
                ' A doubled quote inside a string is an escaped quote, so both are skipped and
                ' string mode stays on.
                If inString AndAlso index + 1 < source.Length AndAlso source(index + 1) = """"c Then
                    index += 1
                    Continue For
                End If
                inString = Not inString
                Continue For
            End If

            If inString Then Continue For

            If current = "("c Then
                depth += 1
            ElseIf current = ")"c Then
                depth -= 1
                ' Depth zero before the end means the first pair closes early, as in "(A1)+(B1)",
                ' so the whole text is not one group.
                If depth < 0 OrElse (depth = 0 AndAlso index < source.Length - 1) Then
                    Return False
                End If
            End If
        Next

        If inString OrElse depth <> 0 Then Return False

        unwrappedExpression = source.Substring(1, source.Length - 2).Trim()
        Return unwrappedExpression.Length > 0
    End Function

    Private Shared Function RemoveLeadingEquals(expression As String) As String
        Dim source As String = If(expression, String.Empty).Trim()
        If source.StartsWith("=", StringComparison.Ordinal) Then
            Return source.Substring(1).Trim()
        End If
        Return source
    End Function

    Private Shared Function CountOccurrences(source As String,
                                             value As String,
                                             comparison As StringComparison) As Integer
        If String.IsNullOrEmpty(source) OrElse String.IsNullOrEmpty(value) Then Return 0

        Dim count As Integer
        Dim startIndex As Integer = 0
        ' Resuming after each match counts without overlap; the bound stops the search once the
        ' remainder is shorter than value.
        Do While startIndex <= source.Length - value.Length
            Dim index As Integer = source.IndexOf(value, startIndex, comparison)
            If index < 0 Then Exit Do
            count += 1
            startIndex = index + value.Length
        Loop

        Return count
    End Function
End Class
End Namespace
