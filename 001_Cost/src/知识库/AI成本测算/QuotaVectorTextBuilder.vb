' Produces the text that gets embedded for each quota candidate and picks which field keys go into
' it. Keys come from the settings or a fixed default list, and are trimmed and de-duplicated
' ignoring case with their order kept. The resolved keys are passed to TableRagTextBuilder
' together with the node-path key. Separately, column recommendations pick the first matching
' name, spec and remark column from priority lists and always add the node-path key.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Linq
Imports Cost.DordeLix.Rag

Namespace 知识库.AI成本测算

    Public NotInheritable Class QuotaVectorTextBuilder

        ' 向量化函数：只吃预处理阶段得到的【定额候选项】。
        ' 候选项本质上是一个数据行（DataRow），运行时按开关拼出一段文本。
        ' 节点路径是固定元数据，ImportKnowledgeSources() 已经写进 候选项.NodePath。
        Public Const NodePathFieldKey As String = "【系统】节点路径"

        Private Sub New()
        End Sub

        ' ---------- 主入口：按用户勾选的字段开关拼接向量文本 ----------

        Public Shared Function BuildCandidateVectorText(candidate As QuotaCandidate, settings As AiMatchSettings) As String
            ' Key resolution runs on every call, so changed settings take effect on the next
            ' candidate.
            Return BuildCandidateVectorText(candidate, ResolveFieldKeys(settings))
        End Function

        Public Shared Function BuildCandidateVectorText(candidate As QuotaCandidate, fieldKeys As IEnumerable(Of String)) As String
            If candidate Is Nothing Then Return ""
            Dim normalizedKeys = NormalizeKeys(fieldKeys)
            Return TableRagTextBuilder.BuildCandidateVectorText(candidate, normalizedKeys, NodePathFieldKey)
        End Function

        ' ---------- 默认字段推荐 ----------

        Private Shared ReadOnly DefaultNameKeys As String() = {"项目名称", "工程项目名称", "名称", "清单名称", "子目名称", "定额名称", "Name"}
        Private Shared ReadOnly DefaultSpecKeys As String() = {"项目特征", "特征描述", "规格型号", "规格", "型号", "Spec"}
        Private Shared ReadOnly DefaultRemarkKeys As String() = {"备注", "备注说明", "说明", "Remark"}

        ' settings 为空时的保守默认：只把公司/上会常见的核心列带上。
        Public Shared Function ResolveFieldKeys(settings As AiMatchSettings) As List(Of String)
            ' Null settings or an empty key list fall back to the default keys. Otherwise the
            ' user's keys are used, trimmed and de-duplicated.
            If settings Is Nothing OrElse settings.VectorFieldKeys Is Nothing OrElse settings.VectorFieldKeys.Count = 0 Then
                Return BuildDefaultFieldKeys()
            End If
            Return NormalizeKeys(settings.VectorFieldKeys)
        End Function

        Public Shared Function BuildDefaultFieldKeys() As List(Of String)
            Return New List(Of String) From {
                "名称", "规格型号", "单位",
                "主材单价", "其他费用单价",
                "损耗率", "品牌", "备注",
                NodePathFieldKey
            }
        End Function

        Public Shared Function BuildRecommendedFieldKeys(availableKeys As IEnumerable(Of String)) As List(Of String)
            Dim normalizedAvailable = NormalizeKeys(availableKeys)
            Dim recommended As New List(Of String)

            AddFirstMatch(recommended, normalizedAvailable, DefaultNameKeys)
            AddFirstMatch(recommended, normalizedAvailable, DefaultSpecKeys)
            AddFirstMatch(recommended, normalizedAvailable, DefaultRemarkKeys)

            If Not recommended.Contains(NodePathFieldKey) Then
                recommended.Add(NodePathFieldKey)
            End If

            ' When only the node-path key was found, the first other available key is placed in
            ' front of it. For example, {"单价","数量"} gives ["单价", node path].
            If recommended.Count = 1 AndAlso normalizedAvailable.Count > 0 Then
                For Each key In normalizedAvailable
                    If Not String.Equals(key, NodePathFieldKey, StringComparison.OrdinalIgnoreCase) AndAlso Not recommended.Contains(key) Then
                        recommended.Insert(0, key)
                        Exit For
                    End If
                Next
            End If

            If recommended.Count = 0 Then
                Return BuildDefaultFieldKeys()
            End If

            Return recommended
        End Function

        Private Shared Sub AddFirstMatch(target As List(Of String),
                                         available As List(Of String),
                                         candidates As IEnumerable(Of String))
            If target Is Nothing OrElse available Is Nothing OrElse candidates Is Nothing Then Exit Sub

            ' The default names are scanned in priority order, and only the first one found is
            ' added. The available column's own casing is kept, so "name" matches "Name" and
            ' "name" is added.
            For Each defaultName In candidates
                For Each key In available
                    If String.Equals(key, defaultName, StringComparison.OrdinalIgnoreCase) Then
                        If Not target.Contains(key) Then target.Add(key)
                        Return
                    End If
                Next
            Next
        End Sub

        ' ---------- 内部：去重 + 保留顺序 ----------

        Private Shared Function NormalizeKeys(keys As IEnumerable(Of String)) As List(Of String)
            ' Order is kept, and later duplicates are dropped ignoring case. For example, " Name",
            ' "name", "" becomes ["Name"].
            Dim normalized As New List(Of String)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If keys Is Nothing Then Return normalized

            For Each key In keys
                Dim cleanKey = If(key, "").Trim()
                If String.IsNullOrWhiteSpace(cleanKey) Then Continue For
                If seen.Add(cleanKey) Then normalized.Add(cleanKey)
            Next
            Return normalized
        End Function

        ''' <summary>
        ''' Adds the trimmed value only the first time it is seen. Blank values are ignored.
        ''' </summary>
        Private Shared Sub AppendUnique(parts As List(Of String), seenValues As HashSet(Of String), rawValue As String)
            If parts Is Nothing OrElse seenValues Is Nothing Then Return
            If String.IsNullOrWhiteSpace(rawValue) Then Return

            Dim cleanValue = rawValue.Trim()
            If cleanValue.Length = 0 Then Return
            If seenValues.Add(cleanValue) Then parts.Add(cleanValue)
        End Sub

    End Class

End Namespace
