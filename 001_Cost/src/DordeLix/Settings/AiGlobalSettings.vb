' Holds the shared AI settings and their defaults. AiGlobalSettingsStore writes everything except
' ApiKey to a text file and keeps ApiKey in a separate credential store. On every load or save,
' the store resets the three model names and both retrieval switches to the constants below.
Namespace DordeLix.Settings
    ''' <summary>
    ''' DordeLix 公共设置（API Key 独立保存）
    ''' </summary>
    Public Class AiGlobalSettings
        Public Const DefaultChatModel As String = "Qwen/Qwen3-8B"
        Public Const DefaultEmbeddingModel As String = "BAAI/bge-m3"
        Public Const DefaultRerankModel As String = "BAAI/bge-reranker-v2-m3"

        Public Property ApiKey As String = ""
        Public Property ChatModel As String = DefaultChatModel
        Public Property EmbeddingModel As String = DefaultEmbeddingModel
        Public Property RerankModel As String = DefaultRerankModel
        Public Property UseSemanticRetrieval As Boolean = True
        Public Property UseReranker As Boolean = True
        Public Property TopK As Integer = 8
        Public Property LexicalPoolSize As Integer = 30
        Public Property LexicalWeight As Double = 0.3
        ''' <summary>
        ''' 已完成向量化的源文件路径列表。
        ''' </summary>
        Public Property VectorizedSourceFiles As List(Of String) = New List(Of String)()
    End Class
End Namespace
