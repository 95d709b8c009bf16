' Carries the outcome of matching a bill row: the chosen candidate, confidence, reason, candidate
' list, and review and cache flags; Failure builds an unsuccessful result whose null message is
' stored as an empty string.
Namespace 知识库.AI成本测算
Public Class QuotaMatchResult
    Public Property IsSuccess As Boolean
    Public Property BestCandidate As QuotaCandidate
    Public Property Confidence As Double
    Public Property Reason As String = ""
    Public Property ErrorMessage As String = ""
    Public Property Candidates As New List(Of QuotaCandidate)
    Public Property NeedsManualReview As Boolean
    Public Property IsFromCache As Boolean

    Public Shared Function Failure(message As String) As QuotaMatchResult
        Return New QuotaMatchResult With {
            .IsSuccess = False,
            .ErrorMessage = If(message, "")
        }
    End Function
End Class
End Namespace
