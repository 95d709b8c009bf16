' Helpers for the worksheet comparison: they build a legal, unused name for a result sheet, turn
' an old and a new cell text into a short change description, word the messages shown when a sheet
' cannot be opened, and bring the result page and the progress dialog to the front. A description
' starts in GetDiffDescription, which quotes short values directly. For multi-line text it tries
' field mode (TryBuildFieldBasedChanges, BuildFieldMap, TryParseFieldLine), then aligned lines
' described by GetInlineDelta, and finally GetLineDiff. The window helpers read shared fields
' holding the last result workbook, the last result sheet and the current dialog.
Imports System.IO
Imports OfficeExcel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

    ''' <summary>
    ''' Excel rejects sheet names that contain these characters or run past 31 characters, so they
    ''' are replaced and the name is cut first. A taken name gets "_2", "_3" and so on, trimming the
    ''' base so the total stays within 31. For example, a 31-character name that is taken becomes
    ''' its first 29 characters plus "_2".
    ''' </summary>
    Private Shared Function MakeValidWorksheetName(baseName As String, wb As OfficeExcel.Workbook) As String
        Dim name As String = If(baseName, "对比结果").Trim()
        If String.IsNullOrWhiteSpace(name) Then name = "对比结果"
        For Each ch As Char In {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
            name = name.Replace(ch, "_"c)
        Next
        If name.Length > 31 Then name = name.Substring(0, 31)
        Dim result As String = name
        Dim n As Integer = 1
        ' n starts at 1 and is raised before use, so the first suffix tried is "_2", never "_1".
        While WorksheetExists(wb, result)
            n += 1
            Dim suffix As String = "_" & n.ToString()
            result = name.Substring(0, Math.Min(name.Length, 31 - suffix.Length)) & suffix
        End While
        Return result
    End Function

    ''' <summary>
    ''' Looking up a missing name in the Worksheets collection raises a COM error, which is caught
    ''' and treated as "not found". A null workbook also reports False, so MakeValidWorksheetName
    ''' then accepts the first candidate.
    ''' </summary>
    Private Shared Function WorksheetExists(wb As OfficeExcel.Workbook, wsName As String) As Boolean
        If wb Is Nothing OrElse String.IsNullOrWhiteSpace(wsName) Then Return False
        Try
            Return TypeOf wb.Worksheets(wsName) Is OfficeExcel.Worksheet
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 生成差异描述：同值单元格中的差异部分
    ''' 智能表结构对比下：优先输出“字段层”差异（字段: 值），避免逐行噪音
    ''' </summary>
    Private Shared Function GetDiffDescription(oldVal As String, newVal As String) As String
        ' 短值且无换行：显示引号格式
        If oldVal.Length <= 20 AndAlso newVal.Length <= 20 AndAlso Not oldVal.Contains(vbLf) AndAlso Not newVal.Contains(vbLf) Then
            ' Both values must be non-null because their lengths are read directly. Only LF is
            ' checked here; a short value that contains only CR still takes this quoted path.
            Return $"""{oldVal}"" -> ""{newVal}"""
        End If

        ' 多行/长文本：优先输出字段层变化
        Dim oldLines As String() = oldVal.Split(New String() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        Dim newLines As String() = newVal.Split(New String() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        ' When each side has at most one line, all of this is skipped and GetLineDiff handles the
        ' text.
        If oldLines.Length > 1 OrElse newLines.Length > 1 Then
            Dim fieldChanges As List(Of String) = TryBuildFieldBasedChanges(oldLines, newLines)
            ' An empty list means every shared field is equal. The code then falls through to line
            ' alignment, so a difference outside the field values can still be reported.
            If fieldChanges IsNot Nothing AndAlso fieldChanges.Count > 0 Then
                If fieldChanges.Count > 3 Then
                    Return String.Join(ChrW(10), fieldChanges.Take(3)) & ChrW(10) & $"...等{fieldChanges.Count}处"
                Else
                    Return String.Join(ChrW(10), fieldChanges)
                End If
            End If

            ' 兜底：按逐行差异处理，避免多行合并失真
            Dim normalizedOld As New List(Of String)()
            For Each line In oldLines
                normalizedOld.Add(line.Trim())
            Next

            Dim normalizedNew As New List(Of String)()
            For Each line In newLines
                normalizedNew.Add(line.Trim())
            Next

            ' Each tuple holds the old index, the new index and a tag. The absent side is -1, so
            ' only the index that matches the tag may be used.
            Dim rowAligned As List(Of Tuple(Of Integer, Integer, String)) = AlignSequences(
                normalizedOld,
                normalizedNew,
                Function(oi, ni) Tuple.Create(oi, ni, "match"),
                Function(oi) Tuple.Create(oi, -1, "delete"),
                Function(ni) Tuple.Create(-1, ni, "add"))

            Dim lineDiffs As New List(Of String)()
            Dim rowIdx As Integer = 0
            While rowIdx < rowAligned.Count
                Dim current As Tuple(Of Integer, Integer, String) = rowAligned(rowIdx)
                If rowIdx + 1 < rowAligned.Count Then
                    Dim nextItem As Tuple(Of Integer, Integer, String) = rowAligned(rowIdx + 1)
                    ' A delete next to an add in either order is taken as one line edited in place
                    ' and reported as a single change. Both rows are consumed.
                    Dim isModify As Boolean = current.Item3 = "delete" AndAlso nextItem.Item3 = "add"
                    Dim isReverseModify As Boolean = current.Item3 = "add" AndAlso nextItem.Item3 = "delete"
                    If isModify OrElse isReverseModify Then
                        Dim oldIdx As Integer = If(isModify, current.Item1, nextItem.Item1)
                        Dim newIdx As Integer = If(isModify, nextItem.Item2, current.Item2)
                        ' The indexes point into the untrimmed arrays. The normalized lists were
                        ' built from them in the same order, so the positions agree.
                        Dim oldLine As String = oldLines(oldIdx).Trim()
                        Dim newLine As String = newLines(newIdx).Trim()
                        Dim inlineDesc As String = GetInlineDelta(oldLine, newLine)
                        ' GetInlineDelta returns an empty string when the two lines are equal
                        ' after its own normalization. Whole quoted lines are shown then instead.
                        If Not String.IsNullOrEmpty(inlineDesc) Then
                            lineDiffs.Add(inlineDesc)
                        Else
                            If oldLine.Length > 20 Then oldLine = oldLine.Substring(0, 20) & "..."
                            If newLine.Length > 20 Then newLine = newLine.Substring(0, 20) & "..."
                            lineDiffs.Add($"""{oldLine}"" -> ""{newLine}""")
                        End If
                        rowIdx += 2
                        Continue While
                    End If
                End If

                If current.Item3 = "add" Then
                    Dim lineText As String = newLines(current.Item2).Trim()
                    If lineText.Length > 20 Then lineText = lineText.Substring(0, 20) & "..."
                    lineDiffs.Add($"Added ""{lineText}""")
                ElseIf current.Item3 = "delete" Then
                    Dim lineText As String = oldLines(current.Item1).Trim()
                    If lineText.Length > 20 Then lineText = lineText.Substring(0, 20) & "..."
                    lineDiffs.Add($"Deleted ""{lineText}""")
                ElseIf current.Item3 = "match" Then
                    ' 行级无差异，跳过
                End If
                rowIdx += 1
            End While

            If lineDiffs.Count > 0 Then
                ' More than three changes keep only the first three, on separate lines, plus a
                ' count. Up to three are joined with "; ".
                If lineDiffs.Count > 3 Then
                    Return String.Join(ChrW(10), lineDiffs.Take(3)) & ChrW(10) & $"...{lineDiffs.Count} changes"
                End If
                Return String.Join("; ", lineDiffs)
            End If
        End If

        ' This line is also reached when every aligned row matched, for example when the texts
        ' differ only in blank lines or surrounding spaces.
        Return GetLineDiff(ToSingleLine(oldVal), ToSingleLine(newVal))
    End Function

    ''' <summary>
    ''' 尝试把“字段: 值”的多行文本构建成字段对比结果。
    ''' 当无法稳定识别字段结构时返回 Nothing。
    ''' </summary>
    Private Shared Function TryBuildFieldBasedChanges(oldLines As String(), newLines As String()) As List(Of String)
        ' Field mode is all or nothing: every non-blank line on both sides must parse as "key:
        ' value". Each side needs unique keys and at least two keys shared with the other side, or
        ' Nothing is returned.
        If oldLines Is Nothing OrElse newLines Is Nothing Then Return Nothing

        ' Keys match case-insensitively, but values are later compared ordinally, so a change in
        ' case inside a value counts as a change.
        Dim oldMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim newMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim okOld As Boolean = BuildFieldMap(oldLines, oldMap)
        Dim okNew As Boolean = BuildFieldMap(newLines, newMap)
        If Not okOld OrElse Not okNew Then Return Nothing

        ' 只有多数重叠字段时才启用字段层模式，避免误判。
        Dim overlap As Integer = 0
        For Each k In oldMap.Keys
            If newMap.ContainsKey(k) Then overlap += 1
        Next
        ' With only one shared key, for example "Area" on both sides, the texts are not treated as
        ' field lists at all.
        If overlap < 2 Then Return Nothing

        Dim changes As New List(Of String)()

        ' 修改/删除
        For Each k In oldMap.Keys
            If newMap.ContainsKey(k) Then
                Dim oldVal As String = If(oldMap(k), "")
                Dim newVal As String = If(newMap(k), "")
                If Not String.Equals(oldVal, newVal, StringComparison.Ordinal) Then
                    ' 字段值较短时输出带引号格式
                    If oldVal.Length <= 80 AndAlso newVal.Length <= 80 Then
                        ' Values of up to 80 characters are quoted whole. Longer ones get
                        ' GetLineDiff's context-trimmed form.
                        changes.Add($"{k}: ""{oldVal}"" -> ""{newVal}""")
                    Else
                        changes.Add($"{k}: " & GetLineDiff(oldVal, newVal))
                    End If
                End If
            Else
                Dim oldVal As String = If(oldMap(k), "")
                Dim valText As String = If(oldVal.Length > 20, oldVal.Substring(0, 20) & "...", oldVal)
                changes.Add($"{k}: Deleted ""{valText}""")
            End If
        Next

        ' 新增
        For Each k In newMap.Keys
            If Not oldMap.ContainsKey(k) Then
                Dim newVal As String = If(newMap(k), "")
                Dim valText As String = If(newVal.Length > 20, newVal.Substring(0, 20) & "...", newVal)
                changes.Add($"{k}: Added ""{valText}""")
            End If
        Next

        Return changes
    End Function

    ''' <summary>
    ''' The map is cleared first, then filled from the lines. Blank lines are skipped, but one
    ''' unparsable line, an empty key or a repeated key fails the whole call. Keys repeat under the
    ''' comparer the caller gave the dictionary, so "Area" and "AREA" collide here. A text with no
    ''' fields also returns False.
    ''' </summary>
    Private Shared Function BuildFieldMap(lines As String(), ByRef map As Dictionary(Of String, String)) As Boolean
        If lines Is Nothing OrElse map Is Nothing Then Return False
        map.Clear()

        For Each rawLine In lines
            Dim line As String = If(rawLine, "").Trim()
            If String.IsNullOrEmpty(line) Then Continue For

            Dim key As String = ""
            Dim value As String = ""
            If Not TryParseFieldLine(line, key, value) Then Return False
            If String.IsNullOrEmpty(key) Then Return False
            If map.ContainsKey(key) Then Return False ' 同名字段重复，不适合字段层对比
            map(key) = value
        Next

        Return map.Count > 0
    End Function

    ''' <summary>
    ''' The leading number like "3." or "3)" is removed, then the text is split at the first ASCII
    ''' colon only. For example, "3) Time: 10:30" gives key "Time" and value "10:30". A line without
    ''' a colon, or one that starts with it, fails.
    ''' </summary>
    Private Shared Function TryParseFieldLine(line As String, ByRef key As String, ByRef value As String) As Boolean
        key = ""
        value = ""
        If String.IsNullOrEmpty(line) Then Return False

        Dim normalized As String = line.Trim()
        ' 兼容编号行：1. 开发总量: ... / 1) 开发总量: ...
        normalized = System.Text.RegularExpressions.Regex.Replace(normalized, "^\s*\d+\s*[\.)]\s*", "")

        Dim idx As Integer = normalized.IndexOf(":"c)
        If idx <= 0 Then Return False
        key = normalized.Substring(0, idx).Trim()
        value = normalized.Substring(idx + 1).Trim()

        ' 字段值保证单行，降低层级失真
        value = ToSingleLine(value)
        Return True
    End Function

    ''' <summary>
    ''' 对两行做行内差异提取，只返回差异部分
    ''' </summary>
    Private Shared Function GetInlineDelta(oldLine As String, newLine As String) As String
        ' 移除换行和多余空白，统一为单行
        oldLine = ToSingleLine(oldLine)
        newLine = ToSingleLine(newLine)

        If String.Equals(oldLine, newLine, StringComparison.Ordinal) Then
            Return ""
        End If

        ' 找出公共前缀、后缀，确定差异部分
        Dim minLen As Integer = Math.Min(oldLine.Length, newLine.Length)
        Dim prefixLen As Integer = 0
        ' 前缀匹配
        While prefixLen < minLen AndAlso oldLine(prefixLen) = newLine(prefixLen)
            prefixLen += 1
        End While

        Dim suffixLen As Integer = 0
        ' 后缀匹配
        While suffixLen < (minLen - prefixLen) AndAlso oldLine(oldLine.Length - 1 - suffixLen) = newLine(newLine.Length - 1 - suffixLen)
            suffixLen += 1
        End While

        Dim oldDeleted As String = oldLine.Substring(prefixLen, oldLine.Length - prefixLen - suffixLen)
        Dim newAdded As String = newLine.Substring(prefixLen, newLine.Length - prefixLen - suffixLen)

        Dim oldDeletedText As String = If(oldDeleted.Length > 20, oldDeleted.Substring(0, 20) & "...", oldDeleted)
        Dim newAddedText As String = If(newAdded.Length > 20, newAdded.Substring(0, 20) & "...", newAdded)

        ' When one line extends the other, for example "aa" against "aaa", the old part is empty
        ' and only the added "a" is reported.
        If String.IsNullOrEmpty(oldDeleted) AndAlso Not String.IsNullOrEmpty(newAdded) Then
            ' 纯增加
            Return $"Added ""{newAddedText}"""
        ElseIf String.IsNullOrEmpty(newAdded) AndAlso Not String.IsNullOrEmpty(oldDeleted) Then
            ' 纯删除
            Return $"Deleted ""{oldDeletedText}"""
        Else
            ' 有修改
            Return $"""{oldDeletedText}"" -> ""{newAddedText}"""
        End If
    End Function

    ''' <summary>
    ''' Values longer than 20 characters are reduced to the differing middle. Up to five shared
    ''' characters are shown on each side, taken from the old value.
    ''' </summary>
    Private Shared Function GetLineDiff(oldVal As String, newVal As String) As String
        ' 老逻辑：只提取核心差异部分
        ' 短值直接显示（≤20字符）
        If oldVal.Length <= 20 AndAlso newVal.Length <= 20 Then
            Return $"""{oldVal}"" -> ""{newVal}"""
        End If

        Dim minLen As Integer = Math.Min(oldVal.Length, newVal.Length)
        Dim commonPrefix As Integer = 0
        Dim commonSuffix As Integer = 0

        ' 向后扫描找前缀
        While commonPrefix < minLen AndAlso oldVal(commonPrefix) = newVal(commonPrefix)
            commonPrefix += 1
        End While

        ' 向前扫描找后缀
        While commonSuffix < (minLen - commonPrefix) AndAlso oldVal(oldVal.Length - 1 - commonSuffix) = newVal(newVal.Length - 1 - commonSuffix)
            commonSuffix += 1
        End While

        Dim oldDiff As String = oldVal.Substring(commonPrefix, oldVal.Length - commonPrefix - commonSuffix)
        Dim newDiff As String = newVal.Substring(commonPrefix, newVal.Length - commonPrefix - commonSuffix)

        ' 公共部分太少（<3字符）时，直接显示短值
        If commonPrefix + commonSuffix < 3 Then
            Dim oldShort As String = If(oldVal.Length > 20, oldVal.Substring(0, 20) & "...", oldVal)
            Dim newShort As String = If(newVal.Length > 20, newVal.Substring(0, 20) & "...", newVal)
            Return $"""{oldShort}"" -> ""{newShort}"""
        End If

        ' 构建前缀：取不超过5字符的上下文
        Dim prefixPart As String = ""
        ' A worked case: "The total area is 1200 square meters" against "The total area is 1500
        ' square meters". The common prefix is 19 and the common suffix is 16. The result is `...
        ' is 1["2" -> "5"]00 sq...`.
        If commonPrefix > 0 Then
            Dim prefixStart As Integer = Math.Max(0, commonPrefix - 5)
            prefixPart = oldVal.Substring(prefixStart, commonPrefix - prefixStart)
            If prefixStart > 0 Then prefixPart = "..." & prefixPart
        End If

        ' 构建后缀：取不超过5字符的上下文
        Dim suffixPart As String = ""
        If commonSuffix > 0 Then
            Dim suffixLen As Integer = Math.Min(commonSuffix, 5)
            suffixPart = oldVal.Substring(oldVal.Length - commonSuffix, suffixLen)
            If commonSuffix > 5 Then suffixPart = suffixPart & "..."
        End If

        ' 限制差异部分长度，超过15字符用省略号
        Dim oldDiffText As String = If(oldDiff.Length > 15, oldDiff.Substring(0, 15) & "...", oldDiff)
        Dim newDiffText As String = If(newDiff.Length > 15, newDiff.Substring(0, 15) & "...", newDiff)

        ' 优先显示差异部分
        If String.IsNullOrEmpty(oldDiff) Then
            ' 纯增加
            Return $"{prefixPart}[Added ""{newDiffText}""]{suffixPart}"
        ElseIf String.IsNullOrEmpty(newDiff) Then
            ' 纯删除
            Return $"{prefixPart}[Deleted ""{oldDiffText}""]{suffixPart}"
        Else
            ' 有修改
            Return $"{prefixPart}[""{oldDiffText}"" -> ""{newDiffText}""]{suffixPart}"
        End If
    End Function

    ''' <summary>
    ''' 显示置顶提示窗口
    ''' </summary>
    Private Shared Sub ShowTopMostMessage(text As String, caption As String, icon As MessageBoxIcon)
        ' Only an OK button is offered. Callers choose the text, caption and icon.
        WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
    End Sub

    Private Shared Function BuildWorksheetMissingMessage(sheetLabel As String, wbFullName As String, sheetName As String) As String
        Dim reason As String
        ' Only the first matching reason is reported. The order matters: File.Exists returns False
        ' both for a missing file and for one that cannot be reached, so that check comes before
        ' the sheet name is looked at.
        If String.IsNullOrWhiteSpace(wbFullName) Then
            reason = "工作簿路径为空。"
        ElseIf Not File.Exists(wbFullName) Then
            reason = "工作簿文件不存在或路径不可访问。"
        ElseIf String.IsNullOrWhiteSpace(sheetName) Then
            reason = "工作表名称为空。"
        Else
            reason = "工作簿打开失败，或该工作簿内不存在指定工作表。"
        End If

        Return $"无法获取{sheetLabel}。" & vbCrLf & vbCrLf &
               "可能原因：" & reason & vbCrLf &
               "工作簿：" & wbFullName & vbCrLf &
               "工作表：" & sheetName
    End Function

    Private Shared Function BuildBatchMissingMessage(pairIndex As Integer, oldWbFullName As String, oldSheetName As String,
                                                     newWbFullName As String, newSheetName As String,
                                                     oldMissing As Boolean, newMissing As Boolean) As String
        Dim missingText As String
        ' The Else branch covers the case where only the new sheet is missing. It also covers the
        ' case where neither flag is set.
        If oldMissing AndAlso newMissing Then
            missingText = "旧表、新表"
        ElseIf oldMissing Then
            missingText = "旧表"
        Else
            missingText = "新表"
        End If

        Return $"第 {pairIndex} 组：无法获取{missingText}" & vbCrLf &
               "旧表：" & oldSheetName & " | " & oldWbFullName & vbCrLf &
               "新表：" & newSheetName & " | " & newWbFullName
    End Function

    ''' <summary>
    ''' Each step has its own Try, so a closed or released workbook or sheet only skips that step.
    ''' The window is made visible before the workbook is activated, and the sheet is activated
    ''' before A1 is selected. Goto is called with Scroll False, so the view is not scrolled to put
    ''' A1 at the top left.
    ''' </summary>
    Private Shared Sub ActivateCompareResultPage()
        Try
            If _lastCompareResultWorkbook IsNot Nothing Then
                Try
                    ' COM window collections are 1-based, so index 1 is the workbook's first
                    ' window.
                    Dim win As OfficeExcel.Window = _lastCompareResultWorkbook.Windows(1)
                    If win IsNot Nothing Then win.Visible = True
                Catch
                End Try
                Try
                    _lastCompareResultWorkbook.Activate()
                Catch
                End Try
            End If
            If _lastCompareResultWorksheet IsNot Nothing Then
                Try
                    _lastCompareResultWorksheet.Activate()
                Catch
                End Try
                Try
                    Dim app As OfficeExcel.Application = Globals.ThisAddIn.Application
                    If app IsNot Nothing Then
                        app.Goto(_lastCompareResultWorksheet.Cells(1, 1), False)
                    End If
                Catch
                End Try
            End If
        Catch
        End Try
    End Sub

    Private Shared Sub ShowCompareProgress(progressForm As CompareProgressDialog)
        If progressForm Is Nothing Then Return
        Try
            ' The comparison dialog is the preferred owner while it is alive, so the progress form
            ' stays above it. Show is modeless and returns at once.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                progressForm.Show(_currentDialog)
                progressForm.Activate()
                progressForm.BringToFront()
                Return
            End If
        Catch
        End Try

        ' Without a live dialog the Excel main window is used as owner. If that also throws, the
        ' form is shown without an owner, and any further failure is ignored.
        Try
            Dim owner As IWin32Window = WinFormsDialogHelper.GetExcelOwnerWindow()
            If owner IsNot Nothing Then
                progressForm.Show(owner)
            Else
                progressForm.Show()
            End If
            progressForm.Activate()
            progressForm.BringToFront()
        Catch
            Try
                progressForm.Show()
            Catch
            End Try
        End Try
    End Sub

End Class
End Namespace
