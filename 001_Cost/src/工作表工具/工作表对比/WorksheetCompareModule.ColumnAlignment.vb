' Aligns the columns and rows of an old and a new worksheet snapshot, both held as 1-based
' Object(,) grids whose row 1 is read as the header row. Columns are paired by position in
' smart-structure mode or when header counts agree; otherwise duplicate headers are made unique
' and AlignSequences pairs them by text, producing 1-based AlignedCol entries with -1 on the
' missing side. The row helpers score a deleted/added row pair by how many matched-column cells
' compare equal, then filter pairs with thresholds that loosen for nearby rows.
' MergeAdjacentDeleteAdd takes a finished column alignment (the list AlignColumns returns) and
' rewrites each run of unmatched rows into pairs plus leftovers, so columns must be aligned before
' rows are merged.
Imports System.Data.SQLite
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Excel


Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

#Region "核心算法 - 列对齐与结构对比"

    ''' <summary>
    ''' 对齐新旧列：通过列标题进行匹配，处理插入/删除/移动
    ''' </summary>
    Private Shared Function AlignColumns(oldData As Object(,), newData As Object(,),
                                        oldLastRow As Integer, oldLastCol As Integer,
                                        newLastRow As Integer, newLastCol As Integer,
                                        Optional smartStructureCompare As Boolean = False) As List(Of AlignedCol)

        ' Smart-structure mode never reads the headers: columns are paired purely by index.
        If smartStructureCompare Then
            Return AlignColumnsByPosition(oldLastCol, newLastCol)
        End If

        ' 获取旧列标题列表
        Dim oldHeaders As New List(Of String)
        ' Header text is trimmed so that leading or trailing spaces alone do not stop two columns
        ' from matching by title.
        For col = 1 To oldLastCol
            Dim header = GetCellString(oldData, 1, col, oldLastRow, oldLastCol).Trim()
            oldHeaders.Add(header)
        Next

        ' 获取新列标题列表
        Dim newHeaders As New List(Of String)
        For col = 1 To newLastCol
            Dim header = GetCellString(newData, 1, col, newLastRow, newLastCol).Trim()
            newHeaders.Add(header)
        Next

        ' 如果列数相同，直接返回1:1对应
        If oldHeaders.Count = newHeaders.Count Then
            ' With equal column counts the headers are not compared at all, so renamed or
            ' reordered columns still pair by position: old A,B,C against new C,B,A gives 1↔1,
            ' 2↔2, 3↔3.
            Dim result As New List(Of AlignedCol)
            For i = 0 To oldHeaders.Count - 1
                result.Add(New AlignedCol() With {
                    .OldColIndex = i + 1,
                    .NewColIndex = i + 1,
                    .ColType = ColChangeType.Matched
                })
            Next
            Return result
        End If

        ' 复杂场景：列数不同，按标题序列对齐
        ' 首先处理重复标题，确保唯一性
        Dim oldHeadersUnique As List(Of String) = DisambiguateHeaders(oldHeaders)
        ' Both lists become duplicate-free so AlignSequences can match by text without ambiguity;
        ' its callbacks receive 0-based list positions, which the lambdas below shift by 1 into
        ' worksheet column numbers.
        Dim newHeadersUnique As List(Of String) = DisambiguateHeaders(newHeaders)

        ' 按标题序列进行列对齐
        Return AlignSequences(Of AlignedCol)(
            oldHeadersUnique, newHeadersUnique,
            Function(oi, ni) New AlignedCol() With {
                .OldColIndex = oi + 1,
                .NewColIndex = ni + 1,
                .ColType = ColChangeType.Matched
            },
            Function(oi) New AlignedCol() With {
                .OldColIndex = oi + 1,
                .NewColIndex = -1,
                .ColType = ColChangeType.Deleted
            },
            Function(ni) New AlignedCol() With {
                .OldColIndex = -1,
                .NewColIndex = ni + 1,
                .ColType = ColChangeType.Added
            }
        )
    End Function

    ''' <summary>
    ''' Pairs columns index by index up to the wider sheet, so the result has Max(oldLastCol,
    ''' newLastCol) entries in column order.
    ''' </summary>
    Private Shared Function AlignColumnsByPosition(oldLastCol As Integer, newLastCol As Integer) As List(Of AlignedCol)
        Dim alignedCols As New List(Of AlignedCol)
        ' Example: old has 5 columns and new has 3, so columns 1 to 3 are Matched and columns 4
        ' and 5 are Deleted with NewColIndex -1.
        For col = 1 To Math.Max(oldLastCol, newLastCol)
            If col <= oldLastCol AndAlso col <= newLastCol Then
                alignedCols.Add(New AlignedCol() With {
                    .OldColIndex = col,
                    .NewColIndex = col,
                    .ColType = ColChangeType.Matched
                })
            ElseIf col <= oldLastCol Then
                alignedCols.Add(New AlignedCol() With {
                    .OldColIndex = col,
                    .NewColIndex = -1,
                    .ColType = ColChangeType.Deleted
                })
            Else
                alignedCols.Add(New AlignedCol() With {
                    .OldColIndex = -1,
                    .NewColIndex = col,
                    .ColType = ColChangeType.Added
                })
            End If
        Next
        Return alignedCols
    End Function

    ''' <summary>
    ''' 处理重复标题，为重复出现的标题添加唯一后缀
    ''' 重复的标题依次添加 #1, #2, #3 等后缀
    ''' 这样可以确保每个标题都是唯一的，不会混淆
    ''' </summary>
    Private Shared Function DisambiguateHeaders(headers As List(Of String)) As List(Of String)
        ' The first pass counts occurrences so the second pass knows which headers need a suffix
        ' before it reaches their first copy; example ["A","B","A"] becomes ["A#1","B","A#2"].
        Dim totalCounts As New Dictionary(Of String, Integer)

        ' 第一遍：统计每个标题出现的总次数（为了判断是否有重复）
        For Each header In headers
            If totalCounts.ContainsKey(header) Then
                totalCounts(header) += 1
            Else
                totalCounts(header) = 1
            End If
        Next

        Dim counters As New Dictionary(Of String, Integer)
        Dim result As New List(Of String)

        ' 第二遍：构建唯一标题
        ' 规则：只有出现多次的标题才需要添加后缀 #1, #2 ...
        For Each header In headers
            ' Only repeated headers are suffixed, and the numbering follows left-to-right order. A
            ' header repeated on one side but single on the other therefore yields different
            ' strings on the two sides (for example "A#1" vs "A").
            If totalCounts(header) > 1 Then
                ' 这个标题有重复，需要区分
                If Not counters.ContainsKey(header) Then
                    counters(header) = 0
                End If
                counters(header) += 1
                result.Add(header & "#" & counters(header).ToString())
            Else
                ' 这个标题只出现一次，保持原样
                result.Add(header)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 使用 O(n²) 动态规划找到序列中最长递增子序列的成员索引
    ''' </summary>
    Private Shared Function FindLISMemberIndices(sequence As List(Of Integer)) As HashSet(Of Integer)
        ' Returns positions in the sequence, not the values at those positions. An empty input
        ' gives an empty set.
        Dim n = sequence.Count
        If n = 0 Then Return New HashSet(Of Integer)

        Dim dp(n - 1) As Integer  ' dp(i) 表示以 sequence[i] 结尾的最长递增子序列的长度
        Dim prev(n - 1) As Integer ' prev(i) 记录前一个元素的索引
        For i = 0 To n - 1
            dp(i) = 1
            prev(i) = -1
            For j = 0 To i - 1
                ' The strict < means equal values never both join the subsequence.
                If sequence(j) < sequence(i) AndAlso dp(j) + 1 > dp(i) Then
                    dp(i) = dp(j) + 1
                    prev(i) = j
                End If
            Next
        Next

        ' 找到最长子序列的末尾位置
        Dim maxLen = 0
        Dim maxIdx = 0
        For i = 0 To n - 1
            ' The strict > keeps the earliest position reaching the maximum length. Example:
            ' [3,1,2,5,4] gives dp [1,1,2,3,3], maxIdx 3, and backtracking via prev yields members
            ' {3,2,1} (values 1,2,5).
            If dp(i) > maxLen Then
                maxLen = dp(i)
                maxIdx = i
            End If
        Next

        ' 回溯构建成员索引集合
        Dim members As New HashSet(Of Integer)
        Dim current = maxIdx
        While current >= 0
            members.Add(current)
            current = prev(current)
        End While

        Return members
    End Function

#End Region

#Region "行对齐辅助方法"

    ''' <summary>
    ''' 计算两行之间的指纹相似度 - 基于已匹配列的单元格相等比例
    ''' </summary>
    Private Shared Function ComputeRowSimilarity(oldData As Object(,), newData As Object(,),
                                                oldRowIndex As Integer, newRowIndex As Integer,
                                                oldLastRow As Integer, oldLastCol As Integer,
                                                newLastRow As Integer, newLastCol As Integer,
                                                matchedColPairs As List(Of Tuple(Of Integer, Integer)),
                                                opts As CompareOptions) As Double
        ' No columns to compare means similarity 0, which also avoids dividing by zero below.
        If matchedColPairs.Count = 0 Then Return 0

        ' Smart-structure mode hands scoring to the helper, passing normalisation and comparison
        ' lambdas bound to the same opts used for cell comparison here.
        If opts IsNot Nothing AndAlso opts.EffectiveSmartStructureCompare Then
            Return WorksheetCompareSmartStructureHelper.ComputeAnchorWeightedRowSimilarity(
                oldData, newData,
                oldRowIndex, newRowIndex,
                oldLastRow, oldLastCol,
                newLastRow, newLastCol,
                matchedColPairs,
                Function(oldUnit As String) NormalizeValue(oldUnit, opts),
                Function(oldUnit As String, newUnit As String) CompareValues(oldUnit, newUnit, opts))
        End If

        Dim matchCount = 0
        For Each col In matchedColPairs
            Dim oldCell = GetCellString(oldData, oldRowIndex, col.Item1, oldLastRow, oldLastCol)
            Dim newCell = GetCellString(newData, newRowIndex, col.Item2, newLastRow, newLastCol)
            If CompareValues(oldCell, newCell, opts) Then matchCount += 1
        Next
        ' Plain mode is the share of matched columns whose cells compare equal: 3 equal cells out
        ' of 4 pairs gives 0.75.
        Return CDbl(matchCount) / CDbl(matchedColPairs.Count)
    End Function

    ''' <summary>
    ''' Row distance uses the sheet row numbers of the two rows, not their positions inside a block.
    ''' Thresholds loosen as rows get closer: sim 0.3 passes at distance 2, but fails at distance 5
    ''' with 8 matched columns.
    ''' </summary>
    Private Shared Function IsLikelyModifiedRowPair(sim As Double, oldRowIndex As Integer, newRowIndex As Integer,
                                                    matchedColCount As Integer) As Boolean
        If sim >= 0.5 Then Return True
        ' Below 0.5 a pair needs at least one matched column for the remaining rules to apply.
        If matchedColCount <= 0 Then Return False

        Dim rowDistance = Math.Abs(oldRowIndex - newRowIndex)

        If rowDistance = 0 AndAlso sim >= 0.2 Then Return True
        If rowDistance <= 1 AndAlso sim >= 0.25 Then Return True
        If rowDistance <= 2 AndAlso sim >= 0.3 Then Return True
        If matchedColCount <= 3 AndAlso sim >= 0.34 Then Return True
        If matchedColCount <= 6 AndAlso sim >= 0.4 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Tuples are (old position, new position, similarity) with 0-based positions. The result is a
    ''' set of pairs whose old and new positions both strictly increase, chosen to maximise total
    ''' similarity.
    ''' </summary>
    Private Shared Function SelectOrderedRowMatchCandidates(candidates As List(Of Tuple(Of Integer, Integer, Double)),
                                                            oldCount As Integer, newCount As Integer) As List(Of Tuple(Of Integer, Integer, Double))
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return New List(Of Tuple(Of Integer, Integer, Double))
        If oldCount <= 0 OrElse newCount <= 0 Then Return New List(Of Tuple(Of Integer, Integer, Double))

        ' When the DP tables would exceed 2,000,000 cells the input list is sorted in place and
        ' returned whole, not filtered. The caller then gets possibly conflicting pairs ordered by
        ' similarity, then distance, then position.
        If CLng(oldCount) * CLng(newCount) > 2000000L Then
            candidates.Sort(Function(a, b)
                                Dim cmp = b.Item3.CompareTo(a.Item3)
                                If cmp <> 0 Then Return cmp
                                cmp = Math.Abs(a.Item1 - a.Item2).CompareTo(Math.Abs(b.Item1 - b.Item2))
                                If cmp <> 0 Then Return cmp
                                cmp = a.Item1.CompareTo(b.Item1)
                                If cmp <> 0 Then Return cmp
                                Return a.Item2.CompareTo(b.Item2)
                            End Function)
            Return candidates
        End If

        ' Keeps only the highest similarity per (old, new) pair and drops tuples outside the given
        ' counts; a zero entry means the pair is unusable.
        Dim bestSim(oldCount - 1, newCount - 1) As Double
        For Each c In candidates
            If c.Item1 >= 0 AndAlso c.Item1 < oldCount AndAlso c.Item2 >= 0 AndAlso c.Item2 < newCount Then
                If c.Item3 > bestSim(c.Item1, c.Item2) Then bestSim(c.Item1, c.Item2) = c.Item3
            End If
        Next

        ' dp(i, j) is the best total similarity using the first i old and first j new items
        ' without crossing pairs. moveFrom records 1 for skip old, 2 for skip new, 3 for take the
        ' pair.
        Dim dp(oldCount, newCount) As Double
        Dim moveFrom(oldCount, newCount) As Byte
        For i = 1 To oldCount
            For j = 1 To newCount
                Dim bestScore = dp(i - 1, j)
                Dim bestFrom As Byte = 1

                ' Strict > means a tie between skipping old and skipping new keeps skipping old.
                If dp(i, j - 1) > bestScore Then
                    bestScore = dp(i, j - 1)
                    bestFrom = 2
                End If

                Dim pairSim = bestSim(i - 1, j - 1)
                If pairSim > 0 Then
                    ' The tiny bonus plus the >= below make taking a pair win over skipping when
                    ' scores tie, so a zero-gain tie still records a match.
                    Dim matchScore = dp(i - 1, j - 1) + pairSim + 0.000001
                    If matchScore >= bestScore Then
                        bestScore = matchScore
                        bestFrom = 3
                    End If
                End If

                dp(i, j) = bestScore
                moveFrom(i, j) = bestFrom
            Next
        Next

        Dim selected As New List(Of Tuple(Of Integer, Integer, Double))
        Dim x = oldCount
        Dim y = newCount
        ' Backtracking from the bottom-right corner collects pairs in reverse. Example: with only
        ' (0,1)=0.9 and (1,0)=0.8, the pairs cross, so only (0,1) is kept.
        While x > 0 AndAlso y > 0
            Select Case moveFrom(x, y)
                Case 3
                    selected.Add(Tuple.Create(x - 1, y - 1, bestSim(x - 1, y - 1)))
                    x -= 1
                    y -= 1
                Case 2
                    y -= 1
                Case Else
                    x -= 1
            End Select
        End While

        selected.Reverse()
        Return selected
    End Function

    ''' <summary>
    ''' 合并相邻的删除和新增行为移动或相似
    ''' </summary>
    Private Shared Function MergeAdjacentDeleteAdd(alignedRows As List(Of AlignedRow),
                                                  oldData As Object(,), newData As Object(,),
                                                  oldLastRow As Integer, oldLastCol As Integer,
                                                  newLastRow As Integer, newLastCol As Integer,
                                                  alignedCols As List(Of AlignedCol),
                                                  Optional opts As CompareOptions = Nothing) As List(Of AlignedRow)
        ' Fewer than two rows cannot hold a delete/add pair, and the same list instance is
        ' returned unchanged.
        If alignedRows Is Nothing OrElse alignedRows.Count < 2 Then Return alignedRows

        Dim matchedColPairs As New List(Of Tuple(Of Integer, Integer))
        If alignedCols IsNot Nothing Then
            For Each alignedCol In alignedCols
                ' Only Matched columns with real indices on both sides feed the similarity.
                If alignedCol.ColType = ColChangeType.Matched AndAlso alignedCol.OldColIndex > 0 AndAlso alignedCol.NewColIndex > 0 Then
                    matchedColPairs.Add(Tuple.Create(alignedCol.OldColIndex, alignedCol.NewColIndex))
                End If
            Next
        End If

        ' With no matched columns, the shared leading columns are paired by position as a
        ' fallback.
        If matchedColPairs.Count = 0 Then
            For col = 1 To Math.Min(oldLastCol, newLastCol)
                matchedColPairs.Add(Tuple.Create(col, col))
            Next
        End If
        ' Still empty only when one sheet has no columns, in which case nothing can be scored.
        If matchedColPairs.Count = 0 Then Return alignedRows

        Dim result As New List(Of AlignedRow)(alignedRows.Count)
        Dim i = 0

        While i < alignedRows.Count
            Dim current = alignedRows(i)
            If current.RowType = RowChangeType.Deleted OrElse current.RowType = RowChangeType.Added Then
                Dim deletedBlock As New List(Of AlignedRow)
                Dim addedBlock As New List(Of AlignedRow)

                ' Gathers the maximal run of consecutive non-Matched rows; the run is consumed
                ' here, so the outer loop resumes after it.
                While i < alignedRows.Count AndAlso alignedRows(i).RowType <> RowChangeType.Matched
                    If alignedRows(i).RowType = RowChangeType.Deleted Then
                        deletedBlock.Add(alignedRows(i))
                    Else
                        addedBlock.Add(alignedRows(i))
                    End If
                    i += 1
                End While

                Dim candidates As New List(Of Tuple(Of Integer, Integer, Double))
                ' Every deleted row is scored against every added row in the run, so cost grows
                ' with the product of their counts times the matched column count.
                For x = 0 To deletedBlock.Count - 1
                    For y = 0 To addedBlock.Count - 1
                        Dim sim = ComputeRowSimilarity(oldData, newData,
                            deletedBlock(x).OldRowIndex, addedBlock(y).NewRowIndex,
                            oldLastRow, oldLastCol, newLastRow, newLastCol,
                            matchedColPairs, opts)
                        If IsLikelyModifiedRowPair(sim, deletedBlock(x).OldRowIndex, addedBlock(y).NewRowIndex, matchedColPairs.Count) Then
                            candidates.Add(Tuple.Create(x, y, sim))
                        End If
                    Next
                Next

                ' Greedy order: highest similarity first, then smaller row-number distance, then
                ' earlier old row, which keeps the pairing deterministic.
                candidates.Sort(Function(a, b)
                                    Dim cmp = b.Item3.CompareTo(a.Item3)
                                    If cmp <> 0 Then Return cmp
                                    cmp = Math.Abs(deletedBlock(a.Item1).OldRowIndex - addedBlock(a.Item2).NewRowIndex).CompareTo(
                                          Math.Abs(deletedBlock(b.Item1).OldRowIndex - addedBlock(b.Item2).NewRowIndex))
                                    If cmp <> 0 Then Return cmp
                                    Return deletedBlock(a.Item1).OldRowIndex.CompareTo(deletedBlock(b.Item1).OldRowIndex)
                                End Function)

                Dim usedDeleted As New HashSet(Of Integer)()
                Dim usedAdded As New HashSet(Of Integer)()
                Dim pairedRows As New List(Of AlignedRow)()

                For Each c In candidates
                    ' Each deleted and added row joins at most one pair; a candidate touching an
                    ' already used row is skipped.
                    If usedDeleted.Contains(c.Item1) OrElse usedAdded.Contains(c.Item2) Then Continue For
                    usedDeleted.Add(c.Item1)
                    usedAdded.Add(c.Item2)

                    Dim del = deletedBlock(c.Item1)
                    Dim add = addedBlock(c.Item2)

                    ' Example: old row 8 to new row 11 at 0.97 becomes Moved. At 0.6 it becomes
                    ' Matched with IsReordered set. Equal row numbers stay Matched with
                    ' IsReordered false even at 0.97.
                    If c.Item3 >= 0.95 AndAlso del.OldRowIndex <> add.NewRowIndex Then
                        pairedRows.Add(New AlignedRow() With {
                            .OldRowIndex = del.OldRowIndex,
                            .NewRowIndex = add.NewRowIndex,
                            .RowType = RowChangeType.Moved,
                            .IsReordered = True
                        })
                    Else
                        pairedRows.Add(New AlignedRow() With {
                            .OldRowIndex = del.OldRowIndex,
                            .NewRowIndex = add.NewRowIndex,
                            .RowType = RowChangeType.Matched,
                            .IsReordered = (del.OldRowIndex <> add.NewRowIndex)
                        })
                    End If
                Next

                ' Pairs are emitted in old-row order, with the new row breaking ties.
                pairedRows.Sort(Function(a, b)
                                    Dim cmp = a.OldRowIndex.CompareTo(b.OldRowIndex)
                                    If cmp = 0 Then cmp = a.NewRowIndex.CompareTo(b.NewRowIndex)
                                    Return cmp
                                End Function)
                Dim unmatchedDeleted As New List(Of AlignedRow)
                For x = 0 To deletedBlock.Count - 1
                    If Not usedDeleted.Contains(x) Then unmatchedDeleted.Add(deletedBlock(x))
                Next

                Dim unmatchedAdded As New List(Of AlignedRow)
                For y = 0 To addedBlock.Count - 1
                    If Not usedAdded.Contains(y) Then unmatchedAdded.Add(addedBlock(y))
                Next

                ' Within each run the output is unpaired deletions, then pairs, then unpaired
                ' additions; rows outside runs are copied through unchanged below.
                result.AddRange(unmatchedDeleted)
                result.AddRange(pairedRows)
                result.AddRange(unmatchedAdded)
            Else
                result.Add(current)
                i += 1
            End If
        End While

        Return result
    End Function

#End Region

End Class
End Namespace
