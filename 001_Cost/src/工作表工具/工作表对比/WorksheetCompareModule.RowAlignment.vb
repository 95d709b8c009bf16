' Aligns the rows of an old and a new worksheet snapshot, held as 1-based Object(,) arrays, into
' AlignedRow entries marked matched, moved, added or deleted. AlignRowsByHash first pairs rows
' whose normalized matched-column contents are identical, then pairs leftovers by similarity, and
' flags out-of-order pairs through a longest-increasing-subsequence pass. It then interleaves
' added and deleted rows in sheet order and hands the list to ReconcileCrossPageRecordRows, which
' can still turn leftover delete/add pairs into matches. AlignRowsByKey is a simpler join on one
' key column, and FilterEmptyRows drops entries whose relevant side is blank. NormalizeValue
' underlies every hash, key and value comparison, with the same options object applied to both
' sides.
Option Strict On

Imports System.Collections.Generic
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Cost.ExcelApp.ExcelInstance
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.IO

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

    ''' <summary>
    ''' Pairs items purely by position: indices 0..min-1 are matched to themselves, and the surplus
    ''' of the longer side becomes deletions or additions. For oldCount=5 and newCount=3 the result
    ''' is match(0,0), match(1,1), match(2,2), delete(3), delete(4). The factories are called in
    ''' that order, so the output is matches, then deletes, then adds. For non-negative counts its
    ''' length is the larger count.
    ''' </summary>
    Private Shared Function SimpleAlign(Of T)(
    oldCount As Integer,
    newCount As Integer,
    matchFactory As Func(Of Integer, Integer, T),
    deleteFactory As Func(Of Integer, T),
    addFactory As Func(Of Integer, T)
) As List(Of T)

        Dim result As New List(Of T)()
        Dim i As Integer

        ' 匹配部分
        Dim minCount As Integer = Math.Min(oldCount, newCount)
        For i = 0 To minCount - 1
            result.Add(matchFactory(i, i))
        Next

        ' 旧表多出来的，删除
        For i = minCount To oldCount - 1
            result.Add(deleteFactory(i))
        Next

        ' 新表多出来的，新增
        For i = minCount To newCount - 1
            result.Add(addFactory(i))
        Next

        Return result
    End Function


    ' ★ GetRowHash：获取整行的比对 Key（所有列拼接）
    ' ============================================================

    Private Shared Function GetRowHash(data As Object(,), row As Integer, maxCol As Integer,
                                   Optional opts As CompareOptions = Nothing) As String
        ' Builds a key from every column 1..maxCol, with each normalized cell followed by ChrW(1).
        ' Writing that separator as |, cells "ab","c" give "ab|c|" while "a","bc" give "a|bc|", so
        ' the two rows stay distinct. A null array or maxCol <= 0 yields "", which IsEmptyRowHash
        ' treats as a blank row.
        If data Is Nothing OrElse maxCol <= 0 Then Return ""
        Dim sb As New StringBuilder()
        For c As Integer = 1 To maxCol
            Dim val As String = GetCellString(data, row, c, row, maxCol)
            Dim normalizedVal As String = NormalizeValue(val, opts)
            sb.Append(normalizedVal)
            sb.Append(ChrW(1)) ' 使用特殊字符作为分隔符，避免列值拼接导致的误判
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 按对齐后的列映射（AlignedColInfo）获取行的Hash Key
    ''' 只使用 Matched 列，确保对齐列的行才能按 hash 匹配
    ''' </summary>
    Private Shared Function GetRowHashByAlignedCols(
    data As Object(,),
    row As Integer,
    maxRow As Integer,
    maxCol As Integer,
    alignedCols As List(Of AlignedCol),
    isOldSide As Boolean,
    Optional opts As CompareOptions = Nothing
) As String

        ' With no aligned columns every row hashes to "", which IsEmptyRowHash reports as blank,
        ' so AlignRowsByHash then finds no exact matches at all.
        If data Is Nothing OrElse alignedCols Is Nothing OrElse alignedCols.Count = 0 Then
            Return ""
        End If

        Dim sb As New StringBuilder()

        ' Columns are visited in alignedCols order for both sides, so the old and new hash of a
        ' row pair line up column by column even when the two sheets number those columns
        ' differently.
        For Each ac As AlignedCol In alignedCols

            ' Only columns present in both sheets contribute, because an added or deleted column
            ' would otherwise make every row differ between the sheets.
            If ac.ColType <> ColChangeType.Matched Then
                Continue For
            End If

            ' ★ 只使用存在列作为 hash 依据
            Dim sourceIdx As Integer = If(isOldSide, ac.OldColIndex, ac.NewColIndex)

            ' ★ 跳过新增 / 删除列
            If sourceIdx <= 0 Then
                Continue For
            End If

            Dim rawVal As String = GetCellString(data, row, sourceIdx, maxRow, maxCol)
            Dim normalizedVal As String = NormalizeValue(rawVal, opts)

            sb.Append(normalizedVal)
            sb.Append(ChrW(1)) ' 分隔符，避免拼接歧义
        Next

        Return sb.ToString()
    End Function


    ' ★ 判断某行是否"整行为空"（所有单元格都为空）
    Private Shared Function IsEmptyRowHash(rowHash As String) As Boolean
        ' A row counts as blank when its key is empty or consists only of ChrW(1) separators,
        ' meaning every contributing cell normalized to "". For three blank columns the key is
        ' three separators, and this returns True.
        If String.IsNullOrEmpty(rowHash) Then Return True
        For Each ch As Char In rowHash
            If ch <> ChrW(1) Then Return False
        Next
        Return True
    End Function


    ' ★ NormalizeValue：将单元格值做标准化后用于比对
    '   规则:
    '     - IgnoreTrimSpaces=True: 去掉所有空格、全角空格、换行、制表符
    '     - IgnoreCase=True: 英文字母转大写后比较
    '     - IgnoreNumPrecision=True: 数字做近似比较(precision=15)
    ' ============================================================

    Private Shared Function NormalizeValue(val As String, opts As CompareOptions) As String
        If val Is Nothing Then val = ""
        ' Without options the only change is mapping null to "", so null and empty cells still
        ' compare equal.
        If opts Is Nothing Then Return val

        ' Steps run in a fixed order: layout normalization, whitespace removal, upper-casing, then
        ' numeric canonicalization. Because numbers are parsed only after spaces are gone, " 1 000
        ' " with IgnoreTrimSpaces and IgnoreNumPrecision becomes "1000".
        If opts.EffectiveSmartStructureCompare Then
            val = WorksheetCompareSmartStructureHelper.NormalizeLayoutText(val)
        End If

        If opts.IgnoreTrimSpaces Then
            ' 真正移除所有空格后再比较，不仅仅是首尾空格
            val = val.Replace("　", "")  ' 全角空格
            val = val.Replace(ChrW(160), "") ' 不间断空格
            val = val.Replace(" ", "")   ' 普通空格
            val = val.Replace(vbTab, "")
            val = val.Replace(vbCr, "")
            val = val.Replace(vbLf, "")
            ' The regex removes any remaining Unicode whitespace, such as line or paragraph
            ' separators, that the literal replacements above do not list.
            val = Regex.Replace(val, "\s+", "") ' 所有其他空白符
        End If

        If opts.IgnoreCase Then
            ' Invariant upper-casing keeps the key independent of the machine's culture settings.
            val = val.ToUpperInvariant()
        End If

        If opts.IgnoreNumPrecision AndAlso val.Length > 0 Then
            Dim num As Double = 0
            ' Invariant parsing with NumberStyles.Any accepts thousands separators, signs and
            ' exponents, so "1,000.50" parses to 1000.5. G15 then drops trailing zeros and binary
            ' noise beyond 15 significant digits, so 0.30000000000000004 becomes "0.3". Text that
            ' does not parse is left unchanged.
            If Double.TryParse(val, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, num) Then
                val = num.ToString("G15", System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If

        Return val
    End Function

    ''' <summary>
    ''' 根据 CompareOptions 比较两个值是否相等
    ''' </summary>
    Private Shared Function CompareValues(oldVal As String, newVal As String, opts As CompareOptions) As Boolean
        ' Both values go through the same normalization and are then compared ordinally, so
        ' equality depends only on the options and not on culture rules.
        Return String.Equals(NormalizeValue(oldVal, opts), NormalizeValue(newVal, opts), StringComparison.Ordinal)
    End Function

    ' ============================================================
    ' ★ ToSingleLine：将多行文本（可能包含 vbLf/vbCr）合并为单行
    '   移除所有换行，制表符替换为空格，连续空格合并为一个
    ' ============================================================
    Private Shared Function ToSingleLine(val As String) As String
        ' Line breaks are deleted rather than replaced, so "a" + LF + "b" becomes "ab". Tabs
        ' become spaces and runs of spaces collapse, so "a" + tab + tab + "b" becomes "a b". The
        ' loop repeats because one Replace pass can leave new doubles behind: four spaces become
        ' two.
        If val Is Nothing Then Return ""
        Dim result As String = val
        result = result.Replace(vbCr, "")
        result = result.Replace(vbLf, "")
        result = result.Replace(vbTab, " ")
        While result.Contains("  ")
            result = result.Replace("  ", " ")
        End While
        Return result.Trim()
    End Function

    ' ============================================================
    ' ★ BuildNumberedNote：将多条说明拼接为带序号的多行文本
    ' ============================================================
    Private Shared Function BuildNumberedNote(items As List(Of String)) As String
        ' Items are numbered from 1 and separated by LF alone, the line break Excel uses inside a
        ' cell, so ["a","b"] gives "1. a" LF "2. b". Null or empty input gives "", and there is
        ' never a trailing break.
        If items Is Nothing OrElse items.Count = 0 Then Return ""
        Dim sb As New StringBuilder()
        For i As Integer = 0 To items.Count - 1
            If i > 0 Then sb.Append(vbLf)
            sb.Append((i + 1).ToString())
            sb.Append(". ")
            sb.Append(items(i))
        Next
        Return sb.ToString()
    End Function


    ' ============================================================
    ' ★ ApplyRedQuotedParts：将单元格中直角引号内的文本标红
    '   处理方式：查找所有包含在直角引号「」内的文本，设置为红色
    ' ============================================================

    Private Shared Sub ApplyRedQuotedParts(targetCell As Excel.Range)
        If targetCell Is Nothing Then Return

        Dim cellText As String = ""
        Try
            ' Value2 is read inside Try so that an unreadable cell just leaves nothing to color.
            Dim val = targetCell.Value2
            If val IsNot Nothing Then cellText = val.ToString()
        Catch
            cellText = ""
        End Try

        If String.IsNullOrEmpty(cellText) Then Return

        Try
            ' 匹配所有「...」内的文本（直角引号）
            Dim quoteRegex As Regex = New Regex("「([^」]+)」")
            Dim matches As MatchCollection = quoteRegex.Matches(cellText)

            If matches Is Nothing OrElse matches.Count = 0 Then Return

            For Each m As Match In matches
                If m Is Nothing OrElse m.Groups Is Nothing OrElse m.Groups.Count < 2 Then Continue For
                Dim inner As Group = m.Groups(1)
                If inner Is Nothing Then Continue For
                ' Regex indexes are 0-based while Characters is 1-based. In "ab「cd」" group 1
                ' starts at index 3, so Characters(4, 2) colors "cd".
                Dim startIdx As Integer = inner.Index + 1 ' Excel Characters.Start is 1-based
                Dim length As Integer = inner.Length
                If startIdx <= 0 OrElse length <= 0 Then Continue For

                ' Each span has its own Try so one failing span does not stop the others, and the
                ' outer Try keeps any failure from reaching the caller.
                Try
                    Dim chars As Excel.Characters = targetCell.Characters(startIdx, length)
                    If chars IsNot Nothing Then
                        Try
                            chars.Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red)
                        Catch
                        End Try
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ' ============================================================
    ' ★ AlignRowsByKey：按关键列值对齐行（类似数据库 full outer join on 关键列）
    '   - keyCol > 0: 使用该列值进行匹配
    '   - 同一关键值按出现顺序一对一配对，未配对的旧行为删除、新行为新增
    ' ============================================================
    Private Shared Function AlignRowsByKey(oldData As Object(,), newData As Object(,),
                                         oldLastRow As Integer, oldLastCol As Integer,
                                         newLastRow As Integer, newLastCol As Integer,
                                         oldKeyCol As Integer, newKeyCol As Integer,
                                         opts As CompareOptions,
                                         Optional excludedOldRows As HashSet(Of Integer) = Nothing,
                                         Optional excludedNewRows As HashSet(Of Integer) = Nothing) As List(Of AlignedRow)

        ' Works like a full outer join on one key column: each new row is indexed under its
        ' normalized key, then each old row takes the first unused new row with an equal key.
        ' Duplicate keys therefore pair in order of appearance, so two old "A" rows facing new "A"
        ' rows 4 and 9 get 4 and then 9. When both key columns are zero or beyond the last column,
        ' every key is "" and rows pair positionally.
        Dim results As New List(Of AlignedRow)()
        Dim newKeyIndex As New Dictionary(Of String, List(Of Integer))()
        Dim usedNewRows As HashSet(Of Integer)

        ' 建立新表 关键值 → [新行号] 映射
        For r As Integer = 1 To newLastRow
            ' Excluded new rows are neither indexed here nor reported as additions below.
            If excludedNewRows IsNot Nothing AndAlso excludedNewRows.Contains(r) Then Continue For
            Dim key As String = ""
            If newKeyCol > 0 AndAlso newKeyCol <= newLastCol Then
                key = NormalizeValue(GetCellString(newData, r, newKeyCol, newLastRow, newLastCol), opts)
            End If
            If Not newKeyIndex.ContainsKey(key) Then newKeyIndex(key) = New List(Of Integer)()
            newKeyIndex(key).Add(r)
        Next

        ' 遍历旧表，按关键值配对第一个未使用的新行
        usedNewRows = New HashSet(Of Integer)()
        For r As Integer = 1 To oldLastRow
            ' Excluded old rows produce no entry at all in the result.
            If excludedOldRows IsNot Nothing AndAlso excludedOldRows.Contains(r) Then Continue For
            Dim key As String = ""
            If oldKeyCol > 0 AndAlso oldKeyCol <= oldLastCol Then
                key = NormalizeValue(GetCellString(oldData, r, oldKeyCol, oldLastRow, oldLastCol), opts)
            End If
            Dim found As Boolean = False
            If newKeyIndex.ContainsKey(key) Then
                For Each newRow As Integer In newKeyIndex(key)
                    If Not usedNewRows.Contains(newRow) Then
                        ' IsReordered compares raw row numbers, so a row inserted above shifts
                        ' every later pair to a different number and marks all of them reordered.
                        results.Add(New AlignedRow() With {
                            .OldRowIndex = r,
                            .NewRowIndex = newRow,
                            .RowType = RowChangeType.Matched,
                            .IsReordered = (r <> newRow)
                        })
                        usedNewRows.Add(newRow)
                        found = True
                        Exit For
                    End If
                Next
            End If
            ' An old row whose key is absent from the new sheet, or whose equal-key new rows are
            ' all taken, becomes a deletion.
            If Not found Then
                results.Add(New AlignedRow() With {
                    .OldRowIndex = r,
                    .NewRowIndex = -1,
                    .RowType = RowChangeType.Deleted
                })
            End If
        Next

        ' 未被配对的新行为新增
        For r As Integer = 1 To newLastRow
            If excludedNewRows IsNot Nothing AndAlso excludedNewRows.Contains(r) Then Continue For
            ' Additions come last, in ascending new row order, after all old rows in old order.
            If Not usedNewRows.Contains(r) Then
                results.Add(New AlignedRow() With {
                    .OldRowIndex = -1,
                    .NewRowIndex = r,
                    .RowType = RowChangeType.Added
                })
            End If
        Next

        Return results
    End Function

    ' ============================================================
    ' ★ AlignRowsByHash：按对齐列的整行 hash 对齐行，
    '   未匹配行再按相似度配对，其余为新增/删除
    ' ============================================================
    Private Shared Function AlignRowsByHash(oldData As Object(,), newData As Object(,),
                                         oldLastRow As Integer, oldLastCol As Integer,
                                         newLastRow As Integer, newLastCol As Integer,
                                         alignedCols As List(Of AlignedCol),
                                         Optional opts As CompareOptions = Nothing,
                                         Optional excludedOldRows As HashSet(Of Integer) = Nothing,
                                         Optional excludedNewRows As HashSet(Of Integer) = Nothing,
                                         Optional oldContinuationParentRows As HashSet(Of Integer) = Nothing,
                                         Optional newContinuationParentRows As HashSet(Of Integer) = Nothing) As List(Of AlignedRow)

        ' Hashes are stored 0-based, with position r-1 holding row r, and include excluded rows.
        ' Exclusion is applied only when the index is built and when old rows are scanned.
        Dim oldRowHash As New List(Of String)(oldLastRow)
        For r As Integer = 1 To oldLastRow
            oldRowHash.Add(GetRowHashByAlignedCols(oldData, r, oldLastRow, oldLastCol, alignedCols, True, opts))
        Next

        Dim newRowHash As New List(Of String)(newLastRow)
        For r As Integer = 1 To newLastRow
            newRowHash.Add(GetRowHashByAlignedCols(newData, r, newLastRow, newLastCol, alignedCols, False, opts))
        Next

        ' ===== Step 2: 建立 newRowHash → [list of new_row] 映射 =====
        Dim newHashIndex As New Dictionary(Of String, List(Of Integer))
        ' Each hash maps to its new rows in ascending order, stored as 1-based row numbers.
        For r As Integer = 0 To newLastRow - 1  ' 0-based
            If excludedNewRows IsNot Nothing AndAlso excludedNewRows.Contains(r + 1) Then Continue For
            Dim h As String = newRowHash(r)
            If Not newHashIndex.ContainsKey(h) Then newHashIndex(h) = New List(Of Integer)()
            newHashIndex(h).Add(r + 1)  ' 存1-based，方便下游使用
        Next

        ' ===== Step 3: 遍历 oldRowHash，匹配到新表同hash的行 =====
        Dim matchedNewRows As New HashSet(Of Integer)
        Dim potentiallyMoved As New List(Of Tuple(Of Integer, Integer, Double))
        For r As Integer = 0 To oldLastRow - 1  ' 0-based
            If excludedOldRows IsNot Nothing AndAlso excludedOldRows.Contains(r + 1) Then Continue For
            Dim h As String = oldRowHash(r)
            ' Blank rows are kept out of exact matching, because otherwise every empty old row
            ' would pair with every empty new row on hash alone. Each equal-hash pair adds one
            ' (old 0-based, new 0-based, 1.0) candidate, so an old row whose hash occurs three
            ' times in the new sheet yields three candidates.
            If Not IsEmptyRowHash(h) AndAlso newHashIndex.ContainsKey(h) Then
                For Each newIdx As Integer In newHashIndex(h)
                    potentiallyMoved.Add(Tuple.Create(r, newIdx - 1, 1.0))
                Next
            End If
        Next

        ' SelectOrderedRowMatchCandidates chooses among these candidates. The check below still
        ' keeps each old and new row in at most one pair, converting back to 1-based numbers.
        Dim selectedMatches As List(Of Tuple(Of Integer, Integer, Double)) =
            SelectOrderedRowMatchCandidates(potentiallyMoved, oldLastRow, newLastRow)
        Dim usedOldRows As New HashSet(Of Integer)
        Dim results As New List(Of AlignedRow)(oldLastRow)

        For Each item In selectedMatches
            Dim oldIdx As Integer = item.Item1 + 1
            Dim newIdx As Integer = item.Item2 + 1
            If usedOldRows.Contains(oldIdx) OrElse matchedNewRows.Contains(newIdx) Then Continue For

            usedOldRows.Add(oldIdx)
            matchedNewRows.Add(newIdx)
            results.Add(New AlignedRow() With {
                .OldRowIndex = oldIdx,
                .NewRowIndex = newIdx,
                .RowType = RowChangeType.Matched,
                .IsReordered = False
            })
        Next

        ' ===== Step 4: 收集未被配对的行 =====
        Dim unmatchedOldRows As New List(Of Integer)
        ' Rows left unpaired after exact matching, excluded rows omitted, are collected in
        ' ascending order. Later phases refer to them by position in these lists, not by row
        ' number.
        For r As Integer = 1 To oldLastRow
            If excludedOldRows IsNot Nothing AndAlso excludedOldRows.Contains(r) Then Continue For
            If Not usedOldRows.Contains(r) Then
                unmatchedOldRows.Add(r)
            End If
        Next

        Dim unmatchedNewRows As New List(Of Integer)
        For r As Integer = 1 To newLastRow
            If excludedNewRows IsNot Nothing AndAlso excludedNewRows.Contains(r) Then Continue For
            If Not matchedNewRows.Contains(r) Then
                unmatchedNewRows.Add(r)
            End If
        Next

        ' ===== Step 5: 扩展颗粒度 - 在未匹配行中检测"相似行"并配对 =====
        ' Phase A: 收集所有未匹配的旧行/新行（保留顺序）
        ' Phase B: 对每对未匹配行，计算存在列相似率
        ' Phase C: 对候选对排序后进行一对一行配对（greedy matching）

        ' 提取存在列对（只考虑存在列）
        Dim colMatchPairs As New List(Of Tuple(Of Integer, Integer))()
        ' Similarity is measured over columns present in both sheets. If there are none, columns
        ' pair by position, so 5 old and 3 new columns give (1,1), (2,2), (3,3).
        If alignedCols IsNot Nothing Then
            For Each ac As AlignedCol In alignedCols
                If ac.ColType = ColChangeType.Matched AndAlso ac.OldColIndex > 0 AndAlso ac.NewColIndex > 0 Then
                    colMatchPairs.Add(Tuple.Create(ac.OldColIndex, ac.NewColIndex))
                End If
            Next
        End If
        If colMatchPairs.Count = 0 Then
            For i As Integer = 1 To Math.Min(oldLastCol, newLastCol)
                colMatchPairs.Add(Tuple.Create(i, i))
            Next
        End If

        If unmatchedOldRows.Count > 0 AndAlso unmatchedNewRows.Count > 0 AndAlso colMatchPairs.Count > 0 Then
            ' Phase B: 收集所有满足条件的候选对（基于相似度）
            Dim modifiedCandidates As New List(Of Tuple(Of Integer, Integer, Double))()

            ' Every unmatched old row is scored against every unmatched new row, so this phase
            ' costs old-count times new-count similarity computations. Candidates store the list
            ' positions oi and ni, not row numbers.
            For oi As Integer = 0 To unmatchedOldRows.Count - 1
                For ni As Integer = 0 To unmatchedNewRows.Count - 1
                    Dim oldRow = unmatchedOldRows(oi)
                    Dim newRow = unmatchedNewRows(ni)

                    ' 计算相似度
                    Dim similarity As Double = ComputeRowSimilarity(oldData, newData, oldRow, newRow, oldLastRow, oldLastCol, newLastRow, newLastCol, colMatchPairs, opts)
                    If IsLikelyModifiedRowPair(similarity, oldRow, newRow, colMatchPairs.Count) Then
                        modifiedCandidates.Add(Tuple.Create(oi, ni, similarity))
                    End If
                Next
            Next

            ' With smart structure comparison, the same ordered selection used for exact matches
            ' is applied. Otherwise candidates are sorted by CompareModifiedRowCandidates. In both
            ' cases the loop below takes them greedily, using each position at most once.
            If opts IsNot Nothing AndAlso opts.EffectiveSmartStructureCompare Then
                modifiedCandidates = SelectOrderedRowMatchCandidates(
                    modifiedCandidates, unmatchedOldRows.Count, unmatchedNewRows.Count)
            Else
                modifiedCandidates.Sort(AddressOf CompareModifiedRowCandidates)
            End If

            Dim pairedOldPositions As New HashSet(Of Integer)()
            Dim pairedNewPositions As New HashSet(Of Integer)()

            For Each t In modifiedCandidates
                If pairedOldPositions.Contains(t.Item1) OrElse pairedNewPositions.Contains(t.Item2) Then Continue For
                pairedOldPositions.Add(t.Item1)
                pairedNewPositions.Add(t.Item2)

                Dim oldRow = unmatchedOldRows(t.Item1)
                Dim newRow = unmatchedNewRows(t.Item2)
                results.Add(New AlignedRow() With {
                .OldRowIndex = oldRow,
                .NewRowIndex = newRow,
                .RowType = RowChangeType.Matched,
                .IsReordered = False
            })

                ' 仅高相似度的配对才产生"移动"提示
                If t.Item3 >= 0.95 Then
                    ' usedOldRows now marks exact-hash pairs and pairs scoring at least 0.95. Step
                    ' 6 turns out-of-order rows in this set into Moved, while lower-scoring pairs
                    ' only get IsReordered.
                    usedOldRows.Add(oldRow)
                End If
            Next

            ' 更新 unmatchedOldRows/unmatchedNewRows：移除已被配对的行
            Dim remainingOld As New List(Of Integer)()
            For oi As Integer = 0 To unmatchedOldRows.Count - 1
                If Not pairedOldPositions.Contains(oi) Then
                    remainingOld.Add(unmatchedOldRows(oi))
                End If
            Next
            unmatchedOldRows = remainingOld

            Dim remainingNew As New List(Of Integer)()
            For ni As Integer = 0 To unmatchedNewRows.Count - 1
                If Not pairedNewPositions.Contains(ni) Then
                    remainingNew.Add(unmatchedNewRows(ni))
                End If
            Next
            unmatchedNewRows = remainingNew

        End If


        ' ===== Step 6: 按旧行号排序，再用 LIS 标记顺序发生变化的行 =====
        results.Sort(Function(a, b) a.OldRowIndex.CompareTo(b.OldRowIndex))
        ' At this point results holds only matched pairs, sorted by old row, so newRowOrder is the
        ' sequence of their new row numbers. Positions returned by FindLISMemberIndices count as
        ' in order, and every other position is flagged.
        Dim newRowOrder As New List(Of Integer)(results.Count)
        For Each ar As AlignedRow In results
            newRowOrder.Add(ar.NewRowIndex)
        Next
        Dim lisMatchedOldRows As HashSet(Of Integer) = FindLISMemberIndices(newRowOrder)
        For idx As Integer = 0 To results.Count - 1
            If Not lisMatchedOldRows.Contains(idx) Then
                If usedOldRows.Contains(results(idx).OldRowIndex) Then
                    ' 高相似度配对 → 标记为移动，需在 UI 高亮显示
                    results(idx).RowType = RowChangeType.Moved
                    results(idx).IsReordered = True
                Else
                    ' 其他配对 → 仅标记为顺序变化
                    results(idx).IsReordered = True
                End If
            End If
        Next

        ' ===== Step 8: 按原始顺序输出，使用 results 中已有的行和新增行 =====
        ' 构建"已被处理的新表行集合"
        ' IMPORTANT: 只跟踪存在性（是否已处理），不跟踪顺序
        ' 未匹配行都视为新增行，不检查已处理行间的相对顺序
        Dim processedNewRows As New HashSet(Of Integer)()
        For Each ar As AlignedRow In results
            If ar.NewRowIndex > 0 Then processedNewRows.Add(ar.NewRowIndex)
        Next
        ' Deletions are the old rows still unpaired after Step 5. unmatchedNewRows is sorted so
        ' newPtr can walk it once in ascending order.
        Dim deletedOldRows As New HashSet(Of Integer)(unmatchedOldRows)
        unmatchedNewRows.Sort()

        Dim rawResults As New List(Of AlignedRow)(oldLastRow + unmatchedNewRows.Count)

        ' results 按 OldRowIndex 排序后，构建 OldRowIndex→AlignedRow 字典以便按原始顺序遍历旧行
        Dim alignByOldRow As New Dictionary(Of Integer, AlignedRow)()
        For Each ar As AlignedRow In results
            If ar.OldRowIndex > 0 Then
                alignByOldRow(ar.OldRowIndex) = ar
            End If
        Next

        ' 策略：按顺序遍历旧行 1..oldLastRow，
        '       对于每个旧行r：
        '         (a) 如果r已匹配到某个newIdx，则先输出newIdx之前的所有未处理新行（如果有），然后输出此行
        '         (b) 如果r已删除，直接输出删除行
        '         (c) 其他情况跳过
        ' ★ newPtr 在整个循环外部共享：只在遇到有效匹配行（alignByOldRow 且 NewRowIndex>0）时才推进
        Dim newPtr As Integer = 0

        ' Worked case: old 1 matches new 1, old 2 is unpaired, old 3 matches new 4, and new rows 2
        ' and 3 are unpaired. At r=1 the match is emitted, and r=2 emits Deleted(2). At r=3
        ' Added(2) and Added(3) are flushed first, since both are below 4, and then the match is
        ' emitted. newPtr only advances, so no addition is emitted twice.
        For r As Integer = 1 To oldLastRow
            If excludedOldRows IsNot Nothing AndAlso excludedOldRows.Contains(r) Then Continue For

            Dim alignRow As AlignedRow = Nothing
            ' Only a matched old row can flush pending additions, and a deleted row leaves newPtr
            ' where it is.
            If alignByOldRow.TryGetValue(r, alignRow) AndAlso alignRow IsNot Nothing AndAlso alignRow.NewRowIndex > 0 Then
                ' 旧行已匹配至新行 alignRow.NewRowIndex，先输出该新行之前所有未处理新行
                While newPtr < unmatchedNewRows.Count AndAlso unmatchedNewRows(newPtr) < alignRow.NewRowIndex
                    rawResults.Add(New AlignedRow() With {
                    .OldRowIndex = -1,
                    .NewRowIndex = unmatchedNewRows(newPtr),
                    .RowType = RowChangeType.Added
                })
                    newPtr += 1
                End While
            End If

            If deletedOldRows.Contains(r) Then
                ' 该行未被任何新行匹配，输出为删除行
                rawResults.Add(New AlignedRow() With {
                .OldRowIndex = r,
                .NewRowIndex = -1,
                .RowType = RowChangeType.Deleted
            })
            ElseIf alignRow IsNot Nothing Then
                ' 该行匹配到新行，直接添加
                rawResults.Add(alignRow)
            End If
        Next

        ' 循环结束后，输出所有剩余未处理的新行（新增行）
        While newPtr < unmatchedNewRows.Count
            rawResults.Add(New AlignedRow() With {
            .OldRowIndex = -1,
            .NewRowIndex = unmatchedNewRows(newPtr),
            .RowType = RowChangeType.Added
        })
            newPtr += 1
        End While

        ' The interleaved list is handed on so that leftover Deleted and Added entries can still
        ' be turned into matches in place.
        Return ReconcileCrossPageRecordRows(
        rawResults, oldData, newData,
        oldLastRow, oldLastCol, newLastRow, newLastCol,
        colMatchPairs, opts, oldContinuationParentRows, newContinuationParentRows)

    End Function


    Private Shared Function ReconcileCrossPageRecordRows(
    alignedRows As List(Of AlignedRow),
    oldData As Object(,), newData As Object(,),
    oldLastRow As Integer, oldLastCol As Integer,
    newLastRow As Integer, newLastCol As Integer,
    matchedColPairs As List(Of Tuple(Of Integer, Integer)),
    opts As CompareOptions,
    oldContinuationParentRows As HashSet(Of Integer),
    newContinuationParentRows As HashSet(Of Integer)) _
    As List(Of AlignedRow)

        ' Works only on entries already classified: each Deleted entry pairs with at most one
        ' Added entry. The matched pair replaces the deleted entry at its list position, and the
        ' added entry is dropped. Without matched column pairs there is nothing to score, so the
        ' list is returned as is.
        If alignedRows Is Nothing OrElse alignedRows.Count = 0 Then Return alignedRows
        If matchedColPairs Is Nothing OrElse matchedColPairs.Count = 0 Then Return alignedRows

        Dim hasOldParents As Boolean =
        oldContinuationParentRows IsNot Nothing AndAlso
        oldContinuationParentRows.Count > 0
        Dim hasNewParents As Boolean =
        newContinuationParentRows IsNot Nothing AndAlso
        newContinuationParentRows.Count > 0

        Dim deletedContinuationRows As New List(Of Tuple(Of Integer, AlignedRow))()
        Dim addedContinuationRows As New List(Of Tuple(Of Integer, AlignedRow))()
        ' Each entry keeps its position in the input list so that replacements can be made in
        ' place later.
        For i As Integer = 0 To alignedRows.Count - 1
            Dim ar As AlignedRow = alignedRows(i)
            If ar.RowType = RowChangeType.Deleted AndAlso ar.OldRowIndex > 0 Then
                deletedContinuationRows.Add(Tuple.Create(i, ar))
            ElseIf ar.RowType = RowChangeType.Added AndAlso ar.NewRowIndex > 0 Then
                addedContinuationRows.Add(Tuple.Create(i, ar))
            End If
        Next
        If deletedContinuationRows.Count = 0 OrElse addedContinuationRows.Count = 0 Then
            Return alignedRows
        End If

        Dim candidates As New List(Of Tuple(Of Integer, Integer, Double))()
        For oldPos As Integer = 0 To deletedContinuationRows.Count - 1
            Dim oldRow As Integer = deletedContinuationRows(oldPos).Item2.OldRowIndex
            For newPos As Integer = 0 To addedContinuationRows.Count - 1
                Dim newRow As Integer = addedContinuationRows(newPos).Item2.NewRowIndex

                ' AndAlso binds tighter than OrElse, so this holds when the old row is a
                ' continuation parent on the old side or the new row is one on the new side.
                ' Either side alone is enough.
                Dim sameStructureRole As Boolean =
                (hasOldParents AndAlso oldContinuationParentRows.Contains(oldRow) OrElse
                hasNewParents AndAlso newContinuationParentRows.Contains(newRow))
                Dim sameStableIdentity As Boolean =
                WorksheetCompareSmartStructureHelper.HaveSameStableRecordIdentity(
                oldData, newData, oldRow, newRow,
                oldLastRow, oldLastCol, newLastRow, newLastCol,
                matchedColPairs,
                Function(value) NormalizeValue(value, opts),
                Function(oldValue, newValue)
                    Return CompareValues(oldValue, newValue, opts)
                End Function)
                Dim looksLikeRecordRows As Boolean =
                WorksheetCompareSmartStructureHelper.AreBothLikelyRecordRows(
                oldData, newData, oldRow, newRow,
                oldLastRow, oldLastCol, newLastRow, newLastCol)
                ' A pair is scored only if at least one of the three structural tests holds, and
                ' all other delete/add pairs stay as they are.
                If sameStructureRole OrElse sameStableIdentity OrElse looksLikeRecordRows Then
                    Dim similarity As Double = ComputeRowSimilarity(
                        oldData, newData, oldRow, newRow,
                        oldLastRow, oldLastCol, newLastRow, newLastCol,
                        matchedColPairs, opts)

                    ' 记录标识稳定时允许较低相似度（0.35），结构角色相同时次之（0.8），其余要求 0.92
                    Dim minSimilarity As Double
                    ' A pair with similarity 0.5 is accepted only with a shared stable record
                    ' identity. At 0.85 a shared continuation role also suffices, and at 0.95
                    ' looking like record rows alone is enough.
                    If sameStableIdentity Then
                        minSimilarity = 0.35
                    ElseIf sameStructureRole Then
                        minSimilarity = 0.8
                    Else
                        minSimilarity = 0.92
                    End If
                    If similarity >= minSimilarity Then
                        candidates.Add(Tuple.Create(oldPos, newPos, similarity))
                    End If
                End If
            Next
        Next
        If candidates.Count = 0 Then Return alignedRows

        ' After sorting, selection is greedy: a candidate is skipped once either of its positions
        ' is taken, so each deleted and each added entry joins at most one pair.
        candidates.Sort(AddressOf CompareModifiedRowCandidates)
        Dim usedOldPositions As New HashSet(Of Integer)()
        Dim usedNewPositions As New HashSet(Of Integer)()
        Dim oldPositionToMatched As New Dictionary(Of Integer, AlignedRow)()
        Dim consumedNewPositions As New HashSet(Of Integer)()
        For Each candidate In candidates
            If usedOldPositions.Contains(candidate.Item1) OrElse
            usedNewPositions.Contains(candidate.Item2) Then
                Continue For
            End If
            usedOldPositions.Add(candidate.Item1)
            usedNewPositions.Add(candidate.Item2)

            Dim oldPosition = deletedContinuationRows(candidate.Item1)
            Dim newPosition = addedContinuationRows(candidate.Item2)
            ' The new match is keyed by the deleted entry's list position, and the added entry's
            ' list position is recorded for removal.
            oldPositionToMatched(oldPosition.Item1) = New AlignedRow() With {
                .OldRowIndex = oldPosition.Item2.OldRowIndex,
                .NewRowIndex = newPosition.Item2.NewRowIndex,
                .RowType = RowChangeType.Matched,
                .IsReordered = False
            }
            consumedNewPositions.Add(newPosition.Item1)
        Next
        If oldPositionToMatched.Count = 0 Then Return alignedRows

        ' For example, [Matched, Deleted old 5 at position 1, Added new 6 at position 2] with that
        ' pair accepted becomes [Matched, Matched(5,6)]. The list shrinks by one entry per
        ' accepted pair.
        Dim reconciledRows As New List(Of AlignedRow)(
        alignedRows.Count - consumedNewPositions.Count)
        For i As Integer = 0 To alignedRows.Count - 1
            If consumedNewPositions.Contains(i) Then Continue For
            Dim matchedRow As AlignedRow = Nothing
            If oldPositionToMatched.TryGetValue(i, matchedRow) Then
                reconciledRows.Add(matchedRow)
            Else
                reconciledRows.Add(alignedRows(i))
            End If
        Next
        Return reconciledRows

    End Function

    ''' <summary>
    ''' 过滤对应一端整行为空的对齐行
    ''' </summary>
    Private Shared Function FilterEmptyRows(alignedRows As List(Of AlignedRow),
                               oldData As Object(,), newData As Object(,),
                               oldLastRow As Integer, oldLastCol As Integer,
                               newLastRow As Integer, newLastCol As Integer) As List(Of AlignedRow)
        ' Emptiness is tested on raw cell strings, not normalized values, so a cell holding only
        ' spaces still makes its row non-empty.
        Dim filtered As New List(Of AlignedRow)(alignedRows.Count)
        For Each ar As AlignedRow In alignedRows
            Dim oldIsEmpty As Boolean = True
            Dim newIsEmpty As Boolean = True
            ' 判断旧表行是否为空
            If ar.OldRowIndex > 0 Then
                For c As Integer = 1 To oldLastCol
                    Dim v As String = GetCellString(oldData, ar.OldRowIndex, c, oldLastRow, oldLastCol)
                    If Not String.IsNullOrEmpty(v) Then
                        oldIsEmpty = False
                        Exit For
                    End If
                Next
            End If
            ' 判断新表行是否为空
            If ar.NewRowIndex > 0 Then
                For c As Integer = 1 To newLastCol
                    Dim v As String = GetCellString(newData, ar.NewRowIndex, c, newLastRow, newLastCol)
                    If Not String.IsNullOrEmpty(v) Then
                        newIsEmpty = False
                        Exit For
                    End If
                Next
            End If

            ' 跳过两端均为空的 Matched/Moved 行
            If ar.RowType <> RowChangeType.Matched OrElse (Not oldIsEmpty OrElse Not newIsEmpty) Then
                If ar.RowType <> RowChangeType.Moved OrElse (Not oldIsEmpty OrElse Not newIsEmpty) Then
                    ' 跳过新表一端为空的新增行
                    If ar.RowType <> RowChangeType.Added OrElse Not newIsEmpty Then
                        ' 跳过旧表一端为空的删除行
                        If ar.RowType <> RowChangeType.Deleted OrElse Not oldIsEmpty Then
                            filtered.Add(ar)
                        End If
                    End If
                End If
            End If
        Next
        Return filtered
    End Function

End Class
End Namespace
