' Flattens the cost library tree loaded through CostLibrarySqliteStore into a cached list of
' QuotaCandidate records, and serves filtered views of that list. GetCandidates rebuilds the cache
' under a lock when the store's last write time moves past the snapshot time, or after Invalidate
' has cleared it; the filter and key-listing functions all read through it. BuildCandidates walks
' each file's root nodes recursively, building a " / " joined node path, and turns every item row
' into a candidate. Each candidate gets a copy of the item's raw columns plus standard fields
' picked from alias lists, first by exact column name and then by names stripped of whitespace and
' punctuation.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Cost.知识库.成本库

Namespace 知识库.AI成本测算

    ''' <summary>
    ''' 定额候选索引：把成本库文件树平铺为 QuotaCandidate 列表并缓存。
    ''' 缓存失效基于 CostLibrarySqliteStore 的存储最新更新时间。
    ''' </summary>
    Public NotInheritable Class QuotaIndexStore

        ''' <summary>
        ''' All members are shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing until the first successful build or after Invalidate; callers receive this same
        ''' list instance, not a copy.
        ''' </summary>
        Private Shared _candidates As List(Of QuotaCandidate)
        Private Shared ReadOnly _lock As New Object()
        ''' <summary>
        ''' Store write time captured when the cache was last built; MinValue makes any real write
        ''' time newer and so forces a rebuild.
        ''' </summary>
        Private Shared _snapshotTimeUtc As DateTime = DateTime.MinValue

        ''' <summary>
        ''' 必须输出的标准字段顺序：数据库中存在多种同义命名时，需要按此顺序抽取。
        ''' </summary>
        Private Shared ReadOnly NameAliases As String() = {
            "项目名称", "工程项目名称", "名称", "清单名称", "子目名称", "定额名称", "Name"
        }

        ''' <summary>
        ''' Each alias list is tried in order and the first non-blank value wins, so earlier names
        ''' take priority; an item with both 规格 and 型号 gets the 规格 value.
        ''' </summary>
        Private Shared ReadOnly SpecAliases As String() = {
            "规格型号", "规格", "型号", "项目特征", "特征描述", "Spec"
        }

        Private Shared ReadOnly UnitAliases As String() = {
            "计量单位", "单位", "Unit"
        }

        ''' <summary>
        ''' MaterialPrice falls back to this list only when the 含税 contains-search in BuildCandidate
        ''' finds nothing.
        ''' </summary>
        Private Shared ReadOnly MaterialPriceAliases As String() = {
            "主材单价", "材料单价", "含税单价", "市场价", "信息价", "单价"
        }

        Private Shared ReadOnly OtherPriceAliases As String() = {
            "其他费用单价", "其他费用", "其他单价", "人工+辅材"
        }

        ''' <summary>
        ''' "F" also matches a column named "f", because the second pass in PickField compares
        ''' normalized names ignoring case.
        ''' </summary>
        Private Shared ReadOnly LossRateAliases As String() = {
            "损耗率", "主材损耗率", "主材损耗率F", "F"
        }

        Private Shared ReadOnly BrandAliases As String() = {
            "品牌", "Brand"
        }

        Private Shared ReadOnly RemarkAliases As String() = {
            "备注", "备注说明", "说明", "Remark"
        }

        ''' <summary>
        ''' 获取所有候选定额（按存储更新时间缓存，存储变动时自动重建）。返回的是内部缓存列表，调用方不应修改。
        ''' </summary>
        Public Shared Function GetCandidates() As List(Of QuotaCandidate)
            ' The check and the rebuild happen inside one lock, so concurrent callers wait for a
            ' single build instead of each loading the store.
            SyncLock _lock
                Dim storageUtc As DateTime = CostLibrarySqliteStore.GetStorageLastWriteUtc()
                ' Strict comparison: an equal write time reuses the cache, and only a newer write
                ' triggers a rebuild.
                If _candidates Is Nothing OrElse storageUtc > _snapshotTimeUtc Then
                    Dim built As List(Of QuotaCandidate) = BuildCandidates()
                    ' After a failed load the previous list is kept, so readers still see the last
                    ' good data; the snapshot time is not advanced.
                    If built Is Nothing Then Return If(_candidates, New List(Of QuotaCandidate)())
                    _candidates = built
                    ' storageUtc is read before the build, so a write that lands during the build
                    ' has a later time and the next call rebuilds again.
                    _snapshotTimeUtc = storageUtc
                End If
                Return _candidates
            End SyncLock
        End Function

        ''' <summary>
        ''' 获取"配置中已启用"的候选定额子集。仅保留 SourceFile 在
        ''' <c>settings.EnabledSourceFiles</c> 内的候选；若设置为空则返回全部。
        ''' </summary>
        Public Shared Function GetFilteredCandidates(settings As AiMatchSettings) As List(Of QuotaCandidate)
            Dim all As List(Of QuotaCandidate) = GetCandidates()
            ' Without settings or with an empty list there is no filtering, and the shared cached
            ' list itself is returned.
            If settings Is Nothing OrElse
               settings.EnabledSourceFiles Is Nothing OrElse
               settings.EnabledSourceFiles.Count = 0 Then
                Return all
            End If

            ' Matching ignores case and surrounding spaces, so an entry " A.xlsx " allows
            ' candidates whose SourceFile is "a.xlsx".
            Dim allowed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each f As String In settings.EnabledSourceFiles
                If Not String.IsNullOrWhiteSpace(f) Then allowed.Add(f.Trim())
            Next
            ' A list that holds only blank entries also means no filtering.
            If allowed.Count = 0 Then Return all

            Dim result As New List(Of QuotaCandidate)()
            For Each c As QuotaCandidate In all
                If c Is Nothing Then Continue For
                ' Candidates built from the RootNodes fallback have an empty SourceFile, which can
                ' never be in the allowed set, so they drop out whenever a filter is active.
                Dim sf As String = If(c.SourceFile, "").Trim()
                If allowed.Contains(sf) Then result.Add(c)
            Next
            Return result
        End Function

        ''' <summary>
        ''' 返回当前候选列表里出现过的所有 SourceFile（去重 + 排序），用于配置界面勾选。
        ''' </summary>
        Public Shared Function GetAvailableSourceFiles() As List(Of String)
            Dim all As List(Of QuotaCandidate) = GetCandidates()
            ' Case-insensitive deduplication keeps the spelling seen first; the ordinal sort then
            ' orders the survivors by exact character codes.
            Dim [set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim result As New List(Of String)()
            If all Is Nothing Then Return result

            For Each c As QuotaCandidate In all
                If c Is Nothing Then Continue For
                Dim f As String = If(c.SourceFile, "").Trim()
                If f.Length = 0 Then Continue For
                If [set].Add(f) Then result.Add(f)
            Next

            result.Sort(StringComparer.Ordinal)
            Return result
        End Function

        ''' <summary>
        ''' 返回候选列表中真实出现过的 RawData 字段名，用于配置页提供主材/辅材/其他用量列选择。
        ''' </summary>
        Public Shared Function GetAvailableSourceKeys(Optional settings As AiMatchSettings = Nothing) As List(Of String)
            ' With settings, only columns from enabled source files are listed.
            Dim all As List(Of QuotaCandidate) = If(settings Is Nothing, GetCandidates(), GetFilteredCandidates(settings))
            ' Keys are deduplicated case-sensitively, so "Unit" and "unit" are both listed.
            Dim [set] As New HashSet(Of String)(StringComparer.Ordinal)
            Dim result As New List(Of String)()
            If all Is Nothing Then Return result

            For Each c As QuotaCandidate In all
                If c Is Nothing OrElse c.RawData Is Nothing Then Continue For
                For Each key In c.RawData.Keys
                    If String.IsNullOrWhiteSpace(key) Then Continue For
                    Dim normalized As String = key.Trim()
                    If [set].Add(normalized) Then result.Add(normalized)
                Next
            Next

            result.Sort(StringComparer.Ordinal)
            Return result
        End Function

        ''' <summary>
        ''' 主动失效缓存；从设置中心变更/重新导入成本库后调用。
        ''' </summary>
        Public Shared Sub Invalidate()
            SyncLock _lock
                _candidates = Nothing
                _snapshotTimeUtc = DateTime.MinValue
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns Nothing only when loading throws; a snapshot with no data yields an empty list,
        ''' which GetCandidates does cache.
        ''' </summary>
        Private Shared Function BuildCandidates() As List(Of QuotaCandidate)
            Dim result As New List(Of QuotaCandidate)()
            Dim snapshot As LoadSnapshot = Nothing
            ' A failed load yields Nothing. GetCandidates then caches nothing for it and loads
            ' again on the next call.
            Try
                snapshot = CostLibrarySqliteStore.LoadSnapshotState()
            Catch
                Return Nothing
            End Try
            If snapshot Is Nothing OrElse snapshot.Data Is Nothing Then Return result

            ' File nodes take precedence; the top-level RootNodes are read only when there are no
            ' file nodes, and their candidates get an empty SourceFile.
            If snapshot.Data.FileNodes IsNot Nothing AndAlso snapshot.Data.FileNodes.Count > 0 Then
                For Each fileNode In snapshot.Data.FileNodes
                    For Each r In fileNode.RootNodes
                        CollectFromNode(r, fileNode.FileName, "", result)
                    Next
                Next
            ElseIf snapshot.Data.RootNodes IsNot Nothing Then
                For Each r In snapshot.Data.RootNodes
                    CollectFromNode(r, "", "", result)
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Depth-first walk that adds a node's own items before descending into its children, so
        ''' the list follows tree order.
        ''' </summary>
        Private Shared Sub CollectFromNode(node As CostNode, fileName As String, parentPath As String, sink As List(Of QuotaCandidate))
            If node Is Nothing Then Return

            Dim currentPath As String
            ' A child "C" under path "A / B" gets "A / B / C"; a top-level node's path is just its
            ' name.
            If Not String.IsNullOrWhiteSpace(parentPath) Then
                currentPath = parentPath & " / " & node.Name
            Else
                currentPath = If(node.Name, "")
            End If

            If node.Items IsNot Nothing Then
                For Each item In node.Items
                    Dim candidate As QuotaCandidate = BuildCandidate(item, fileName, currentPath)
                    If candidate IsNot Nothing Then sink.Add(candidate)
                Next
            End If

            If node.Children IsNot Nothing Then
                For Each child In node.Children
                    CollectFromNode(child, fileName, currentPath, sink)
                Next
            End If
        End Sub

        Private Shared Function BuildCandidate(item As CostItem, fileName As String, nodePath As String) As QuotaCandidate
            ' Items with no data columns are dropped.
            If item Is Nothing OrElse item.Data Is Nothing OrElse item.Data.Count = 0 Then Return Nothing

            Dim result As New QuotaCandidate() With {
                .SourceFile = If(fileName, ""),
                .NodePath = If(nodePath, "")
            }

            For Each kv In item.Data
                ' The first value for a key is kept, and null values are stored as "".
                If Not result.RawData.ContainsKey(kv.Key) Then
                    result.RawData(kv.Key) = If(kv.Value, "")
                End If
            Next

            result.Name = PickField(item, NameAliases)
            result.Spec = PickField(item, SpecAliases)
            result.Unit = PickField(item, UnitAliases)
            ' Any column whose normalized name contains 含税 and at least one of 主材, 材料 or 单价, such
            ' as "含税主材单价(元)", takes precedence; the first non-blank one in column order wins.
            result.MaterialPrice = PickFieldByContains(item, New String() {"含税"}, New String() {"主材", "材料", "单价"})
            If String.IsNullOrWhiteSpace(result.MaterialPrice) Then result.MaterialPrice = PickField(item, MaterialPriceAliases)
            result.OtherPrice = PickField(item, OtherPriceAliases)
            result.LossRate = PickField(item, LossRateAliases)
            result.Brand = PickField(item, BrandAliases)
            result.Remark = PickField(item, RemarkAliases)

            ' Rows with neither a name nor a spec are dropped; rows missing other fields are kept
            ' with "".
            If String.IsNullOrWhiteSpace(result.Name) AndAlso String.IsNullOrWhiteSpace(result.Spec) Then Return Nothing

            Return result
        End Function

        ''' <summary>
        ''' Two passes: exact column names in alias order, then normalized names compared ignoring
        ''' case. Returns "" when nothing matches.
        ''' </summary>
        Private Shared Function PickField(item As CostItem, candidates As String()) As String
            If item Is Nothing OrElse item.Data Is Nothing OrElse candidates Is Nothing Then Return ""

            For Each key As String In candidates
                Dim value As String = Nothing
                If item.Data.TryGetValue(key, value) AndAlso Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
            Next

            Dim normalizedCandidates As List(Of String) = BuildNormalizedCandidates(candidates)
            If normalizedCandidates.Count = 0 Then Return ""

            ' The second pass follows the item's column order rather than alias order; a column
            ' "项目 名称" normalizes to "项目名称" and matches the first alias.
            For Each kv In item.Data
                Dim normalizedKey As String = NormalizeFieldKey(kv.Key)
                If normalizedKey.Length = 0 Then Continue For
                For Each candidate In normalizedCandidates
                    If String.Equals(normalizedKey, candidate, StringComparison.OrdinalIgnoreCase) Then
                        Dim value As String = kv.Value
                        ' A matching column with a blank value skips only the rest of the aliases
                        ' for that column; scanning continues with the next column.
                        If String.IsNullOrWhiteSpace(value) Then Exit For
                        Return value.Trim()
                    End If
                Next
            Next

            Return ""
        End Function

        ''' <summary>
        ''' A column qualifies when its normalized name contains every mustContain part and, if
        ''' anyContain is non-empty, at least one anyContain part.
        ''' </summary>
        Private Shared Function PickFieldByContains(item As CostItem, mustContain As String(), anyContain As String()) As String
            If item Is Nothing OrElse item.Data Is Nothing Then Return ""

            Dim must As List(Of String) = BuildNormalizedCandidates(mustContain)
            Dim any As List(Of String) = BuildNormalizedCandidates(anyContain)

            For Each kv In item.Data
                Dim key As String = NormalizeFieldKey(kv.Key)
                If key.Length = 0 Then Continue For

                Dim okMust As Boolean = True
                For Each mustKey In must
                    If key.IndexOf(mustKey, StringComparison.OrdinalIgnoreCase) < 0 Then
                        okMust = False
                        Exit For
                    End If
                Next
                If Not okMust Then Continue For

                Dim okAny As Boolean = any.Count = 0
                If Not okAny Then
                    For Each anyKey In any
                        If key.IndexOf(anyKey, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            okAny = True
                            Exit For
                        End If
                    Next
                End If
                If Not okAny Then Continue For

                Dim value As String = kv.Value
                If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Normalizes each name, dropping blanks and duplicates while keeping the first-seen order.
        ''' </summary>
        Private Shared Function BuildNormalizedCandidates(candidates As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If candidates Is Nothing Then Return result

            For Each c In candidates
                Dim normalized As String = NormalizeFieldKey(c)
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then result.Add(normalized)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Removes whitespace and the listed ASCII and full-width brackets, colons and separators
        ''' without changing case; "主材单价（元）" becomes "主材单价元".
        ''' </summary>
        Private Shared Function NormalizeFieldKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return ""

            Dim sb As New StringBuilder(value.Length)
            For Each ch As Char In value
                If Char.IsWhiteSpace(ch) Then Continue For
                Select Case ch
                    Case "("c, ")"c, "["c, "]"c, "{"c, "}"c, "【"c, "】"c, "（"c, "）"c, "："c, ":"c, "_"c, "-"c, "+"c, "＋"c, "/"c, "\"c
                        Continue For
                End Select
                sb.Append(ch)
            Next
            Return sb.ToString()
        End Function

    End Class

End Namespace
