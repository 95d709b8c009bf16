' Carries the outcome of one tool call: a success flag, an untyped Value whose type each tool
' decides, a one-line explanation or an error reason, and a case-insensitive Meta dictionary. Ok
' and Fail are the factories, and both turn a null string argument into an empty string.
Imports System.Collections.Generic

Namespace 知识库.AI成本测算.Tools
    ''' <summary>
    ''' 工具执行结果。
    ''' Value 用 Object 承载，具体类型由各工具决定（如 PerimeterTool 返回 Double 周长 mm）。
    ''' </summary>
    Public NotInheritable Class ToolInvocationResult
        Public Property Success As Boolean
        Public Property Value As Object
        ''' <summary>人可读的一行说明，例如 "断面宽500×高320mm → 周长=(500+320)×2=1640mm"。</summary>
        Public Property Explain As String = ""
        Public Property [Error] As String = ""
        ''' <summary>可选的旁路元数据（如 width/height），便于 UI/日志展示推理链路。</summary>
        Public Property Meta As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function Ok(value As Object, explain As String) As ToolInvocationResult
            Return New ToolInvocationResult With {
                .Success = True,
                .Value = value,
                .Explain = If(explain, "")
            }
        End Function

        ''' <summary>
        ''' Fail leaves Value as Nothing and Explain empty, so callers check Success before reading
        ''' Value.
        ''' </summary>
        Public Shared Function Fail(reason As String) As ToolInvocationResult
            Return New ToolInvocationResult With {
                .Success = False,
                .[Error] = If(reason, "")
            }
        End Function
    End Class
End Namespace
