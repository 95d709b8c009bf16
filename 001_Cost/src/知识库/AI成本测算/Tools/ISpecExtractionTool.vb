' Exposes a tool's name, description and parameter hint, and runs it on a string-keyed input
' dictionary, returning a ToolInvocationResult.
Namespace 知识库.AI成本测算.Tools
    Public Interface ISpecExtractionTool
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property ParameterHint As String
        Function Invoke( _
            input As Dictionary(Of String, Object) _
        ) As ToolInvocationResult
    End Interface
End Namespace
