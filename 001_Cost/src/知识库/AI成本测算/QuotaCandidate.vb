' Represents one candidate quota record, holding typed fields plus the raw column data it came
' from, and resolves field values by name. GetField maps a requested name, including aliases and
' single letters, to a typed property and falls back to RawData through LookupRaw when that
' property is blank. LookupRaw tries an exact case-insensitive key, then keys equal after
' NormalizeFieldKey, then keys containing or contained in the normalized name. DisplayText builds
' a labeled summary line.
Imports System.Text

Namespace 知识库.AI成本测算
Public Class QuotaCandidate
    ''' <summary>
    ''' Keys compare case-insensitively, so the first lookup in LookupRaw already ignores letter
    ''' case.
    ''' </summary>
    Public Property RawData As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property SourceFile As String = ""
    Public Property NodePath As String = ""
    Public Property Name As String = ""
    Public Property Spec As String = ""
    Public Property Unit As String = ""
    Public Property MaterialPrice As String = ""
    Public Property OtherPrice As String = ""
    Public Property LossRate As String = ""
    Public Property Brand As String = ""
    Public Property Remark As String = ""
    Public Property LexicalScore As Double

    ''' <summary>
    ''' Name falls back to a placeholder when blank; other fields get labels and are appended only
    ''' when non-blank, untrimmed.
    ''' </summary>
    Public ReadOnly Property DisplayText As String
        Get
            Dim sb As New StringBuilder()

            sb.Append(If(String.IsNullOrWhiteSpace(Name), "(未命名)", Name))

            If Not String.IsNullOrWhiteSpace(Spec) Then sb.Append(" | 规格:").Append(Spec)
            If Not String.IsNullOrWhiteSpace(Unit) Then sb.Append(" | 单位:").Append(Unit)
            If Not String.IsNullOrWhiteSpace(MaterialPrice) Then sb.Append(" | 主材单价:").Append(MaterialPrice)
            If Not String.IsNullOrWhiteSpace(OtherPrice) Then sb.Append(" | 其他:").Append(OtherPrice)
            If Not String.IsNullOrWhiteSpace(LossRate) Then sb.Append(" | 损耗率:").Append(LossRate)

            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' A non-blank typed property always wins over RawData, and both letter cases of each
    ''' single-letter alias are listed. For example, GetField(" 单位 ") trims to "单位" and returns Unit
    ''' if set, else LookupRaw("单位").
    ''' </summary>
    Public Function GetField(fieldName As String) As String
        If String.IsNullOrWhiteSpace(fieldName) Then Return ""

        Dim key = fieldName.Trim()
        Select Case key
            Case "主材单价", "MaterialPrice", "L", "l"
                Return FirstNonEmpty(MaterialPrice, LookupRaw(key))
            Case "其他费用", "其他费用单价", "OtherPrice", "M", "m"
                Return FirstNonEmpty(OtherPrice, LookupRaw(key))
            Case "损耗率", "LossRate", "K", "k"
                Return FirstNonEmpty(LossRate, LookupRaw(key))
            Case "规格型号", "规格", "型号", "项目特征", "特征描述", "Spec", "R", "r"
                Return FirstNonEmpty(Spec, LookupRaw(key))
            Case "备注", "备注说明", "说明", "Remark", "S", "s"
                Return FirstNonEmpty(Remark, LookupRaw(key))
            Case "项目名称", "工程项目名称", "名称", "清单名称", "子目名称", "定额名称", "Name", "B", "b"
                Return FirstNonEmpty(Name, LookupRaw(key))
            Case "计量单位", "单位", "Unit", "D", "d"
                Return FirstNonEmpty(Unit, LookupRaw(key))
            Case "品牌", "Brand", "Q", "q"
                Return FirstNonEmpty(Brand, LookupRaw(key))
            Case Else
                ' Unlisted names go straight to RawData with no typed fallback.
                Return LookupRaw(key)
        End Select
    End Function

    ''' <summary>
    ''' Returns the first non-blank value trimmed, or an empty string when every value is blank.
    ''' </summary>
    Private Function FirstNonEmpty(ParamArray values() As String) As String
        If values Is Nothing Then Return ""
        For Each v In values
            If Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
        Next
        Return ""
    End Function

    Private Function LookupRaw(fieldName As String) As String
        If RawData Is Nothing OrElse String.IsNullOrWhiteSpace(fieldName) Then Return ""

        Dim direct As String = Nothing
        If RawData.TryGetValue(fieldName, direct) AndAlso Not String.IsNullOrWhiteSpace(direct) Then
            Return direct.Trim()
        End If

        ' Second pass compares normalized forms, so a RawData key "主材单价(元)" answers a request for
        ' "主材单价".
        Dim normalizedKey = NormalizeFieldKey(fieldName)
        ' A name made only of dropped characters normalizes to empty and would be contained in
        ' every key during the third pass, so it returns here.
        If normalizedKey.Length = 0 Then Return ""

        ' Matching keys with blank values are passed over; the first hit depends on the
        ' dictionary's enumeration order.
        For Each entry In RawData.Keys
            If NormalizeFieldKey(entry) = normalizedKey Then
                Dim v = RawData(entry)
                If Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
            End If
        Next

        ' Third pass is loose containment in either direction, e.g. a request for "规格" can be
        ' answered by a "规格型号" column.
        For Each entry In RawData.Keys
            Dim normalized = NormalizeFieldKey(entry)
            If normalized.Length = 0 Then Continue For
            If normalized.IndexOf(normalizedKey, StringComparison.Ordinal) >= 0 OrElse
               normalizedKey.IndexOf(normalized, StringComparison.Ordinal) >= 0 Then
                Dim v = RawData(entry)
                If Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Drops bracketed text with nesting tracked across ASCII and full-width brackets, whitespace
    ''' and the listed codes, shifts codes 65281–65374 down by 65248, then lowercases. Example:
    ''' "主材单价(元)" goes to depth 1 at "(", skips "元", returns to 0 at ")", giving "主材单价".
    ''' </summary>
    Private Shared Function NormalizeFieldKey(key As String) As String
        If String.IsNullOrWhiteSpace(key) Then Return ""

        Dim sb As New Text.StringBuilder(key.Length)
        Dim bracketDepth = 0

        For Each ch In key
            Select Case ch
                Case "("c, "（"c, "["c, "【"c
                    bracketDepth += 1
                Case ")"c, "）"c, "]"c, "】"c
                    ' An unmatched closing bracket is ignored instead of driving the depth
                    ' negative.
                    If bracketDepth > 0 Then bracketDepth -= 1
                Case Else
                    If bracketDepth > 0 Then
                        Continue For
                    End If

                    If Char.IsWhiteSpace(ch) Then
                        Continue For
                    End If

                    Select Case AscW(ch)
                        Case 8203, 65279, 160, 44, 45, 46, 47, 58, 95, 8212, 12290, 65292, 65293, 65295, 65306
                            Continue For
                        Case Else
                            If AscW(ch) >= 65281 AndAlso AscW(ch) <= 65374 Then
                                sb.Append(ChrW(AscW(ch) - 65248))
                            Else
                                sb.Append(ch)
                            End If
                    End Select
            End Select
        Next

        Return sb.ToString().ToLowerInvariant()
    End Function
End Class
End Namespace
