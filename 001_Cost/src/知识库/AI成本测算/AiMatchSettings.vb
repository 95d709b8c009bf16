Namespace 知识库.AI成本测算

    ''' <summary>AI 成本测算的匹配与回填设置；由 AiMatchSettingsStore 加载/保存（ApiKey 由 AiCredentialStore 保存）。</summary>
    Public Class AiMatchSettings
        ''' <summary>
        ''' Holds one run's options: the sheet column letters to read the list from and write
        ''' results to, retrieval and reranking values, and the writeback mapping. Every column
        ''' letter defaults to empty, so a column stays unset until one is chosen. Writeback targets
        ''' come from ResolveWritebackMappings, which prefers the saved mapping list and otherwise
        ''' derives up to four mappings from the writeback letters.
        ''' </summary>
        Public Property ApiKey As String = ""
        Public Property ChatModel As String = "Qwen/Qwen3-8B"
        Public Property EmbeddingModel As String = "BAAI/bge-m3"
        Public Property RerankModel As String = "BAAI/bge-reranker-v2-m3"

        ''' <summary>表头行；清单数据从下一行开始。</summary>
        Public Property HeaderRowIndex As Integer = 3
        Public Property NameColumnLetter As String = ""
        Public Property FeatureColumnLetter As String = ""
        Public Property UnitColumnLetter As String = ""
        Public Property SpecColumnLetter As String = ""
        Public Property BrandColumnLetter As String = ""
        Public Property QuantityColumnLetter As String = ""
        Public Property LossRateWritebackLetter As String = ""
        Public Property MaterialPriceWritebackLetter As String = ""
        Public Property OtherPriceWritebackLetter As String = ""
        Public Property RemarkWritebackLetter As String = ""

        Public Property TopK As Integer = 10
        Public Property ConfidenceThreshold As Double = 0.7
        Public Property EnforceUnitMatch As Boolean = False
        Public Property UseSemanticRetrieval As Boolean = True
        Public Property LexicalPoolSize As Integer = 30
        Public Property LexicalWeight As Double = 0.3
        Public Property UseReranker As Boolean = True

        ''' <summary>参与匹配的知识库源文件；为空表示全部。</summary>
        Public Property EnabledSourceFiles As List(Of String) = New List(Of String)()
        ''' <summary>参与向量文本的字段；为空表示默认字段。</summary>
        Public Property VectorFieldKeys As List(Of String) = New List(Of String)()
        Public Property WritebackMappings As List(Of WritebackFieldMapping) = New List(Of WritebackFieldMapping)()
        ''' <summary>
        ''' Keys compare without regard to case, so "ABC" and "abc" name one entry.
        ''' </summary>
        Public Property WritebackMap As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>回填映射：有保存的映射时用保存的；否则按四个回填列字母给出（主材单价、损耗率、其他费用、备注），未定列的不给。</summary>
        Public Function ResolveWritebackMappings() As List(Of WritebackFieldMapping)
            ' Returns the saved list itself, not a copy, so a caller that changes the result also
            ' changes these settings.
            If WritebackMappings IsNot Nothing AndAlso WritebackMappings.Count > 0 Then Return WritebackMappings
            ' Built fresh on each call, in the order price, loss rate, other cost, remark; FindAll
            ' drops every entry whose IsComplete returns False.
            Return New List(Of WritebackFieldMapping) From {
                New WritebackFieldMapping("主材单价", "主材单价", MaterialPriceWritebackLetter),
                New WritebackFieldMapping("损耗率", "损耗率", LossRateWritebackLetter),
                New WritebackFieldMapping("其他费用", "其他费用", OtherPriceWritebackLetter),
                New WritebackFieldMapping("备注", WritebackFieldMapping.RemarkSourceKey, RemarkWritebackLetter)
            }.FindAll(Function(m) m.IsComplete())
        End Function
    End Class

End Namespace
