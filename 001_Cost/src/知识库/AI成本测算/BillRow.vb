' Holds one bill-of-quantities row's text fields and derives two strings from them: a labeled
' Description joined by " | " for display, and a plainer SearchText of name, feature and spec
' separated by spaces.
Namespace 知识库.AI成本测算
Public Class BillRow
    Public Property RowIndex As Integer
    Public Property Name As String = ""
    Public Property Feature As String = ""
    Public Property Unit As String = ""
    Public Property Spec As String = ""
    Public Property Brand As String = ""
    Public Property Quantity As String = ""

    ''' <summary>
    ''' Blank fields are left out entirely, so an all-blank row yields an empty string with no stray
    ''' separators; Spec, Unit and Brand get labels, Name and Feature do not.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            Dim parts As New List(Of String)

            If Not String.IsNullOrWhiteSpace(Name) Then parts.Add(Name.Trim())
            If Not String.IsNullOrWhiteSpace(Feature) Then parts.Add(Feature.Trim())
            If Not String.IsNullOrWhiteSpace(Spec) Then parts.Add("规格:" & Spec.Trim())
            If Not String.IsNullOrWhiteSpace(Unit) Then parts.Add("单位:" & Unit.Trim())
            If Not String.IsNullOrWhiteSpace(Brand) Then parts.Add("品牌:" & Brand.Trim())

            Return String.Join(" | ", parts)
        End Get
    End Property

    ''' <summary>
    ''' Unlike Description, values are not trimmed and no labels are added; Name is appended even
    ''' when blank, with Nothing treated as empty.
    ''' </summary>
    Public ReadOnly Property SearchText As String
        Get
            Dim sb As New Text.StringBuilder()

            sb.Append(If(Name, ""))
            If Not String.IsNullOrWhiteSpace(Feature) Then
                sb.Append(" ").Append(Feature)
            End If
            If Not String.IsNullOrWhiteSpace(Spec) Then
                sb.Append(" ").Append(Spec)
            End If

            Return sb.ToString()
        End Get
    End Property
End Class
End Namespace
