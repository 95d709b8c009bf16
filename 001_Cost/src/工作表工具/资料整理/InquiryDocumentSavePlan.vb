Namespace 工作表工具.资料整理
    ''' <summary>
    ''' 一次整理保存的计划：主文件路径与各分类入口路径。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentSavePlan
        ''' <summary>
        ''' Output of the plan builder and input to the organizer service: the master path is saved
        ''' first, then each category path is written from it.
        ''' </summary>
        Public Property Mode As InquiryClassificationMode
        Public Property FileName As String = ""
        Public Property MasterFilePath As String = ""
        ''' <summary>分类入口路径：分类索引模式为 .url 入口文件，实体副本模式为工作簿副本。</summary>
        Public ReadOnly Property CategoryOutputPaths As New List(Of String)
    End Class
End Namespace
