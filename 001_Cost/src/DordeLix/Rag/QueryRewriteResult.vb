' Carries the result of rewriting a user question for retrieval: the original text, the keyword
' and synonym lists, whether an LLM call was made, and the time taken. AllSearchTerms merges the
' two lists into one deduplicated set of search terms.
Namespace DordeLix.Rag

    ''' <summary>
    ''' 查询重写结果：包含改写后的检索关键词字典和同义词库
    ''' </summary>
    Public Class QueryRewriteResult

        ''' <summary>原始用户问题</summary>
        Public Property OriginalQuestion As String = ""

        ''' <summary>改写后的核心检索关键词列表</summary>
        Public Property Keywords As List(Of String) = New List(Of String)()

        ''' <summary>同义词/相关术语列表</summary>
        Public Property Synonyms As List(Of String) = New List(Of String)()

        ''' <summary>合并去重后的所有检索词（关键词 + 同义词）</summary>
        Public ReadOnly Property AllSearchTerms As List(Of String)
            Get
                ' Terms are trimmed and compared ignoring case, so " Cost" and "cost" count once,
                ' and a keyword's spelling wins because keywords are added first. Null lists and
                ' blank entries are skipped.
                Dim terms = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                If Keywords IsNot Nothing Then
                    For Each kw In Keywords
                        If Not String.IsNullOrWhiteSpace(kw) Then terms.Add(kw.Trim())
                    Next
                End If
                If Synonyms IsNot Nothing Then
                    For Each s In Synonyms
                        If Not String.IsNullOrWhiteSpace(s) Then terms.Add(s.Trim())
                    Next
                End If
                ' A new list is built on every read, so changes to it do not reach Keywords or
                ' Synonyms.
                Return New List(Of String)(terms)
            End Get
        End Property

        ''' <summary>本次改写是否调用了 LLM</summary>
        Public Property UsedLlmRewrite As Boolean = False

        ''' <summary>改写耗时（毫秒）</summary>
        Public Property ElapsedMs As Long = 0
    End Class

End Namespace
