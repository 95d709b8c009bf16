Namespace 工作表工具.资料整理

    ''' <summary>
    ''' 承载询价单分割保存结果。
    ''' </summary>
    Public NotInheritable Class InquiryDocumentSaveResult

#Region "保存结果"

        ''' <summary>
        ''' 保存询价单母表文件路径。
        ''' </summary>
        Public Property MasterFilePath As String

        ''' <summary>
        ''' 保存分类数量。
        ''' </summary>
        Public Property ClassificationCount As Integer

        ''' <summary>
        ''' 保存结果文件路径清单。
        ''' </summary>
        Public ReadOnly Property OutputPaths As New List(Of String)

#End Region

    End Class

End Namespace
