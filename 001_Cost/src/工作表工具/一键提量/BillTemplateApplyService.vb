' Fills a merged quantity row from a bill template item, and keeps project codes unique across a
' set of rows. ApplyTemplateToRow copies the template's code and unit when they are present. It
' rebuilds the feature text by writing values derived from the row's item name into the template's
' 名称, 规格 and 型号 fields. The item name is split at its first dash to get those values. Because
' template codes are copied verbatim, several rows can end up sharing a code until
' EnsureUniqueProjectCodes renumbers the later duplicates within the same nine-digit prefix.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace 工作表工具.一键提量
    Friend NotInheritable Class BillTemplateApplyService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The lookbehind stops a label from matching inside a longer word, so "材料名称：" is not
        ''' treated as a 名称 field. The longer labels come before 规格 in the alternation so they win.
        ''' A value runs up to a semicolon (half or full width) or a line break, and that delimiter
        ''' stays in the text.
        ''' </summary>
        Private Shared ReadOnly FeatureFieldPattern As New Regex("(?<![\p{L}\p{N}])(?<label>材质\s*[、，,]\s*规格|规格\s*型号|名称|规格|型号)(?<spacing>\s*)(?<colon>[:：])(?<value>[^；;\r\n]*)", RegexOptions.CultureInvariant)

        Friend Shared Sub ApplyTemplateToRow(row As OneClickQuantityMergedRow, item As BillTemplateItem)
            If row Is Nothing OrElse item Is Nothing Then Exit Sub

            ' The name and unit are read before the row is changed, so the feature text is built
            ' from the row's original name.
            Dim sourceName As String = If(row.ItemName, "").Trim()
            Dim sourceUnit As String = If(row.UnitText, "").Trim()

            If Not String.IsNullOrWhiteSpace(item.ProjectCode) Then
                row.ProjectCode = item.ProjectCode.Trim()
            End If

            row.FeatureText = BuildAppliedFeatureText(item, sourceName, If(row.FeatureText, "").Trim())

            If Not String.IsNullOrWhiteSpace(item.UnitText) Then
                row.UnitText = item.UnitText.Trim()
            Else
                ' With no template unit, the row's own unit is kept, only trimmed.
                row.UnitText = sourceUnit
            End If
        End Sub

        Friend Shared Sub EnsureUniqueProjectCodes(rows As IEnumerable(Of OneClickQuantityMergedRow))
            If rows Is Nothing Then Exit Sub

            Dim usedBySubItem As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
            For Each row As OneClickQuantityMergedRow In rows
                ' Only rows whose type is exactly 分项工程 take part; any other row keeps its code
                ' untouched.
                If row Is Nothing OrElse Not String.Equals(If(row.RowType, ""), "分项工程", StringComparison.Ordinal) Then Continue For

                Dim currentCode As String = If(row.ProjectCode, "").Trim()
                ' Codes that are not twelve digits are skipped and never recorded, so they cannot
                ' cause or block a renumbering.
                If Not IsStandardProjectCode(currentCode) Then Continue For

                row.ProjectCode = currentCode
                ' Duplicates are counted per nine-digit prefix; for 010101001001 the prefix is
                ' 010101001.
                Dim prefix As String = currentCode.Substring(0, 9)

                Dim usedCodes As HashSet(Of String) = Nothing
                If Not usedBySubItem.TryGetValue(prefix, usedCodes) Then
                    usedCodes = New HashSet(Of String)(StringComparer.Ordinal)
                    usedBySubItem(prefix) = usedCodes
                End If

                ' The first row with a code keeps it, and later rows get the lowest free sequence.
                ' For example, a second 010101001001 becomes 010101001002 if that is unused. If a
                ' later row already holds 002, that row is then renumbered in turn, so the result
                ' depends on row order.
                If Not usedCodes.Add(currentCode) Then
                    Dim replacementCode As String = FindNextAvailableProjectCode(prefix, usedCodes)
                    row.ProjectCode = replacementCode
                    usedCodes.Add(replacementCode)
                End If
            Next
        End Sub

        Private Shared Function BuildAppliedFeatureText(item As BillTemplateItem, sourceName As String, sourceFeature As String) As String
            Dim templateFeature As String = If(item?.FeatureText, "")
            If templateFeature Is Nothing Then templateFeature = ""
            templateFeature = templateFeature.Trim()
            Dim fallbackFeature As String = If(sourceFeature, "").Trim()

            ' An empty template feature leaves the row's existing feature text in place. Otherwise
            ' the template text replaces it entirely.
            If templateFeature.Length = 0 Then Return fallbackFeature

            Return ReplaceFeatureFieldValues(templateFeature, ParseProjectName(sourceName))
        End Function

        Private Shared Function ReplaceFeatureFieldValues(templateFeature As String, projectName As ProjectNameParts) As String
            If String.IsNullOrWhiteSpace(templateFeature) Then Return ""
            ' Without a source name the template text is returned with its placeholder values
            ' unchanged.
            If projectName Is Nothing OrElse String.IsNullOrWhiteSpace(projectName.FullName) Then Return templateFeature

            Return FeatureFieldPattern.Replace(
                templateFeature,
                Function(match As Match) As String
                    Dim replacementValue As String = Nothing
                    ' Normalising lets "材质，规格" or "规格 型号" select the same branch as their compact
                    ' forms.
                    Dim label As String = NormalizeFeatureFieldLabel(match.Groups("label").Value)

                    If label = "名称" Then
                        replacementValue = projectName.Name
                    ElseIf label = "规格型号" OrElse label = "规格" OrElse label = "型号" Then
                        ' Specification is empty when the name has no usable dash, so the field is
                        ' emptied rather than left with the template's value.
                        replacementValue = projectName.Specification
                    ElseIf label = "材质、规格" Then
                        replacementValue = projectName.FullName
                    Else
                        Return match.Value
                    End If

                    ' The label, spacing and colon are kept as written and only the value is
                    ' swapped. With source "钢管-DN100", "名称：X；规格：Y" becomes "名称：钢管；规格：DN100".
                    Return match.Groups("label").Value &
                        match.Groups("spacing").Value &
                        match.Groups("colon").Value &
                        replacementValue
                End Function)
        End Function

        Private Shared Function ParseProjectName(sourceName As String) As ProjectNameParts
            Dim fullName As String = If(sourceName, "").Trim()
            Dim result As New ProjectNameParts With {
                .FullName = fullName,
                .Name = fullName
            }

            Dim separatorIndex As Integer = FindNameSpecificationSeparator(fullName)
            ' A dash at the very start or end of the name gives no split, so the whole name stays
            ' as Name and Specification stays empty.
            If separatorIndex <= 0 OrElse separatorIndex >= fullName.Length - 1 Then
                Return result
            End If

            Dim leftValue As String = fullName.Substring(0, separatorIndex).Trim()
            Dim rightValue As String = fullName.Substring(separatorIndex + 1).Trim()
            If leftValue.Length = 0 OrElse rightValue.Length = 0 Then
                Return result
            End If

            result.Name = leftValue
            result.Specification = rightValue
            Return result
        End Function

        Private Shared Function FindNameSpecificationSeparator(value As String) As Integer
            If String.IsNullOrWhiteSpace(value) Then Return -1

            ' The first dash of any of the four kinds wins, so "A-B-C" yields Name "A" and
            ' Specification "B-C".
            For index As Integer = 0 To value.Length - 1
                Select Case value(index)
                    Case "-"c, "–"c, "—"c, "－"c
                        Return index
                End Select
            Next

            Return -1
        End Function

        Private NotInheritable Class ProjectNameParts
            Public Property FullName As String = ""
            Public Property Name As String = ""
            Public Property Specification As String = ""
        End Class

        Private Shared Function NormalizeFeatureFieldLabel(value As String) As String
            ' ChrW(12288) is the full-width ideographic space; tabs and both kinds of space are
            ' removed, and both kinds of comma become 、.
            Return (If(value, "").
                Trim().
                Replace(" ", "").
                Replace(ChrW(12288), "").
                Replace(vbTab, "").
                Replace("，", "、").
                Replace(",", "、"))
        End Function

        Private Shared Function IsStandardProjectCode(value As String) As Boolean
            ' Char.IsDigit also accepts other Unicode decimal digits, not only ASCII 0–9.
            If String.IsNullOrWhiteSpace(value) OrElse value.Length <> 12 Then Return False

            For Each current As Char In value
                If Not Char.IsDigit(current) Then Return False
            Next

            Return True
        End Function

        Private Shared Function FindNextAvailableProjectCode(prefix As String, usedCodes As HashSet(Of String)) As String
            ' Sequences are tried from 001 upward, so 000 is never assigned.
            For sequence As Integer = 1 To 999
                Dim candidate As String = prefix & sequence.ToString("D3", CultureInfo.InvariantCulture)
                If Not usedCodes.Contains(candidate) Then Return candidate
            Next

            ' The exception leaves EnsureUniqueProjectCodes partway through, with rows already
            ' processed keeping their new codes.
            Throw New InvalidOperationException("项目编码前九位""" & prefix & """已使用完 001 至 999 的顺序码。")
        End Function
    End Class
End Namespace
