' Forwards parameter extraction to the shared Cost.SELREREN implementation.
Namespace 零星工具箱.参数提取

Public Class ParameterExtractModule
    Public Shared Sub Execute()
        ' 调用 SELREREN 的公共业务逻辑
        Cost.SELREREN.参数提取.ParameterExtractModule.Execute()
    End Sub

End Class

End Namespace
