' Turns item text into comparison keys and a spec score for the quote engine. NormalizeText
' lowercases, unifies multiplication and diameter marks, and turns punctuation into single spaces;
' the key, strip and score functions all build on it. SpecRegex finds spec fragments, which
' RemoveSpecText strips for group keys and ExtractSpecScore turns into a number for ordering
' within a group.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace 零星工具箱.随机数报价

''' <summary>
''' 文本规范化与规格解析工具，供随机报价生成阶段复用。
''' </summary>
Public Module RandomQuoteTextNormalizer
    ''' <summary>
    ''' Matches three kinds of fragment: dimension products such as 200*300, optionally chained with
    ''' + (200*300+100*100); dn, de or φ followed by a number; and a number with an mm, cm or m
    ''' unit.
    ''' </summary>
    Private ReadOnly SpecRegex As New Regex(
        "(\d+(?:\.\d+)?\s*[*x×]\s*\d+(?:\.\d+)?(?:\s*[+]\s*\d+(?:\.\d+)?\s*[*x×]\s*\d+(?:\.\d+)?)*)|((?:dn|de|φ|Φ)\s*\d+(?:\.\d+)?)|(\d+(?:\.\d+)?\s*(?:mm|cm|m)\b)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled
    )

    ''' <summary>
    ''' 统一清理符号、空白及常见连接符差异。
    ''' </summary>
    Public Function NormalizeText(value As String) As String
        Dim normalized = If(value, "").Trim().ToLowerInvariant()
        If normalized.Length = 0 Then Return ""

        normalized = normalized.Replace("×", "*").Replace("x", "*").Replace("X", "*")
        normalized = normalized.Replace("φ", "dn").Replace("Φ", "dn")
        normalized = System.Text.RegularExpressions.Regex.Replace(normalized, "\s+", " ")
        normalized = System.Text.RegularExpressions.Regex.Replace(normalized, "[，,;；。:：()\[\]【】{}""']", " ")
        ' Collapsed again because replacing punctuation with spaces can leave runs of spaces or
        ' spaces at the ends.
        normalized = System.Text.RegularExpressions.Regex.Replace(normalized, "\s+", " ").Trim()

        Return normalized
    End Function

    ''' <summary>
    ''' 从文本中删除规格片段，保留用于分组的基础品目语义。
    ''' </summary>
    Public Function RemoveSpecText(value As String) As String
        Dim text = NormalizeText(value)
        If text.Length = 0 Then Return ""

        ' Fragments become spaces rather than nothing so the words on either side do not fuse.
        text = SpecRegex.Replace(text, " ")
        text = System.Text.RegularExpressions.Regex.Replace(text, "\s+", " ").Trim()
        Return text
    End Function

    ''' <summary>
    ''' 构建完全匹配的同项 key，包含主单价以区分价格截然不同的重复项。
    ''' </summary>
    Public Function BuildSameItemKey(projectName As String, featureDescription As String, unit As String, mainUnitPrice As Decimal) As String
        ' The price is written with up to four decimals and no trailing zeros, so 12.50 and 12.5
        ' give the same "12.5" key.
        Return String.Join("|", {
            NormalizeText(projectName),
            NormalizeText(featureDescription),
            NormalizeText(unit),
            mainUnitPrice.ToString("0.####", CultureInfo.InvariantCulture)
        })
    End Function

    ''' <summary>
    ''' 构建同类分组 key，去除规格后仍保留品目语义与单位。
    ''' </summary>
    Public Function BuildGroupKey(projectName As String, featureDescription As String, unit As String) As String
        ' Omits price and spec text, so items differing only in size share a group; the unit is
        ' normalized but kept.
        Return String.Join("|", {
            RemoveSpecText(projectName),
            RemoveSpecText(featureDescription),
            NormalizeText(unit)
        })
    End Function

    ''' <summary>
    ''' 从规格片段中提取粗粒度数值分数，用于组内弱排序。
    ''' </summary>
    Public Function ExtractSpecScore(projectName As String, featureDescription As String) As Decimal
        Dim text = NormalizeText(projectName & " " & featureDescription)
        If text.Length = 0 Then Return 0D

        Dim score As Decimal = 0D
        For Each specMatch As Match In SpecRegex.Matches(text)
            score += ScoreSpecToken(specMatch.Value)
        Next
        Return score
    End Function

    ''' <summary>
    ''' 为单个规格片段评分；组合片段按乘法放大，以区分多维规格项。
    ''' </summary>
    Private Function ScoreSpecToken(token As String) As Decimal
        Dim normalized = NormalizeText(token)
        If normalized.Length = 0 Then Return 0D

        Dim score As Decimal = 0D
        ' Example: "200*300+100*100" scores 60000 + 10000 = 70000; "dn100" scores 100 and "50mm"
        ' scores 50, since units are not converted.
        For Each part In normalized.Split("+"c)
            Dim numbers = System.Text.RegularExpressions.Regex.Matches(part, "\d+(?:\.\d+)?")
            If numbers.Count = 0 Then Continue For

            If part.Contains("*") AndAlso numbers.Count >= 2 Then
                Dim product As Decimal = 1D
                For Each numberMatch As Match In numbers
                    product *= ParseDecimal(numberMatch.Value)
                Next
                score += product
            Else
                score += ParseDecimal(numbers(0).Value)
            End If
        Next

        Return score
    End Function

    Private Function ParseDecimal(value As String) As Decimal
        Dim result As Decimal
        ' Tries the invariant culture first, then the current one, and yields 0 if both fail.
        If Decimal.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then Return result
        If Decimal.TryParse(value, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then Return result
        Return 0D
    End Function
End Module

End Namespace
