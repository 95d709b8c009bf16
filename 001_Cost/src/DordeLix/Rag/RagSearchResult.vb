' Holds the outcome of one retrieval run: the ranked candidates plus flags, counts, timing and
' rewritten terms showing which stages ran, with the collections and Warning starting non-null.
Namespace DordeLix.Rag
Public Class RagSearchResult
    Public Property Candidates As New List(Of 知识库.AI成本测算.QuotaCandidate)
    Public Property UsedSemanticRetrieval As Boolean
    Public Property UsedReranker As Boolean
    Public Property Warning As String = ""
    Public Property CandidatePoolCount As Integer
    Public Property LexicalHitCount As Integer
    Public Property UsedLlmRewrite As Boolean
    Public Property RewriteElapsedMs As Long
    Public Property RewrittenSearchTerms As List(Of String) = New List(Of String)
    Public Property FuzzyMatchHitCount As Integer
End Class
End Namespace
