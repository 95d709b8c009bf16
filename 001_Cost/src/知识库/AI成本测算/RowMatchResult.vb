' Pairs a bill row with its match result and its write and skip bookkeeping; Description delegates
' to the row and yields an empty string when no row is attached.
Namespace 知识库.AI成本测算
Public Class RowMatchResult
    Public Property RowIndex As Integer
    Public Property BillRow As BillRow
    Public Property MatchResult As QuotaMatchResult
    Public Property WrittenCount As Integer
    Public Property SkipReasons As New List(Of String)
    Public Property IsSkipped As Boolean
    Public Property SkippedReason As String = ""

    Public ReadOnly Property Description As String
        Get
            Return If(Me.BillRow Is Nothing, "", Me.BillRow.Description)
        End Get
    End Property
End Class
End Namespace
