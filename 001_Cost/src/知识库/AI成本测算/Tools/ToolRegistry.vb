' Holds the fixed, read-only list of spec tools, which contains PerimeterTool.Instance, and
' exposes it for lookup by name and for building prompt text. FindByName does a linear,
' case-insensitive scan. BuildPromptCatalog renders each tool's name, description and optional
' parameter hint in registration order.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Namespace 知识库.AI成本测算.Tools
    ''' <summary>
    ''' 工具注册表。所有可用的规格解析/换算工具都在此集中登记。
    ''' 用途：
    '''   1) 在构建 AI 提示词时，向模型介绍可用的外部工具（工具名 + 描述 + 入参格式）。
    '''   2) 按名称查找工具。
    ''' 扩展方式：新增一个 ISpecExtractionTool 实现后，向 _all 追加一行即可。
    ''' </summary>
    Public NotInheritable Class ToolRegistry

        ''' <summary>注册的全部工具（顺序即登记顺序）。</summary>
        Private Shared ReadOnly _all As IReadOnlyList(Of ISpecExtractionTool) = (New List(Of ISpecExtractionTool) From {
            PerimeterTool.Instance
        }).AsReadOnly()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property All As IReadOnlyList(Of ISpecExtractionTool)
            Get
                Return _all
            End Get
        End Property

        Public Shared Function FindByName(name As String) As ISpecExtractionTool
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            For Each t In _all
                ' If two tools share a name, the one registered first wins, because the loop
                ' returns on the first match.
                If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' 把全部工具描述拼成一段适合注入模型系统消息末尾的工具目录文本。
        ''' </summary>
        Public Shared Function BuildPromptCatalog() As String
            Dim sb As New StringBuilder()
            ' The header tells the model that tool results are already injected as pre-parsed spec
            ' data. The closing line tells it not to recompute them, so the catalog describes the
            ' tools rather than inviting the model to call them.
            sb.AppendLine("== 可用计算工具（由本地执行，结果已作为『清单规格已解析』预先注入）==")
            For Each t In _all
                sb.Append("- ").Append(t.Name).Append(": ").AppendLine(t.Description)
                If Not String.IsNullOrWhiteSpace(t.ParameterHint) Then
                    sb.Append("  参数：").AppendLine(t.ParameterHint)
                End If
            Next
            sb.Append("说明：你不需要再手动重算这些派生量；若『清单规格已解析』给出了周长/面积等数值，请直接采信并据此与候选约束比较。")
            Return sb.ToString()
        End Function
    End Class
End Namespace
