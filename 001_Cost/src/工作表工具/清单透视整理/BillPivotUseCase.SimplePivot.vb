' Helpers and two grouping entry points for merging like bill rows selected in a worksheet.
' ApplyPivotSimple reads the 1-based values array, groups rows by the joined text of the pivot
' columns, and sums every quantity column per group. It then loops on a three-way dialog to write
' the result either into the cost template or onto a new sheet. It ends by comparing quantity
' totals before and after the merge. ApplyPivotWithCategory labels every row as 分项工程 and hands all
' grouping and writing to ApplyPivotWithHierarchy. The shared helpers convert cells to numbers and
' text, format quantities, and build the check-column list.
Imports System.Drawing
Imports System.Windows.Forms

Namespace 工作表工具.清单透视整理
    Partial Public Class BillPivotUseCase

        ''' <summary>
        ''' Converts a 1-based column number to Excel letters in bijective base 26: subtracting one
        ''' before each Mod makes 26 map to Z instead of rolling over. For example, 28 gives 27 Mod
        ''' 26 = 1, which is "B", then col becomes 1; the next pass gives 0, which is "A", so the
        ''' result is "AB". Zero or negative input skips the loop and returns an empty string.
        ''' </summary>
        Private Shared Function GetColumnLetter(colIndex As Integer) As String
            Dim result As String = ""
            Dim col As Integer = colIndex
            While col > 0
                col -= 1
                result = ChrW(65 + col Mod 26) & result
                col = col \ 26
            End While
            Return result
        End Function

        ' ===== 通用安全取值 =====
        Private Shared Function SafeToDouble(val As Object) As Double
            ' Boxed numeric types return directly without text parsing; other numeric types such
            ' as Short fall through to the string path below.
            If val Is Nothing Then Return 0
            If TypeOf val Is Double Then Return CDbl(val)
            If TypeOf val Is Integer Then Return CInt(val)
            If TypeOf val Is Long Then Return CLng(val)
            If TypeOf val Is Decimal Then Return Convert.ToDouble(CDec(val))
            If TypeOf val Is Single Then Return CSng(val)
            ' Blank text counts as zero, so empty quantity cells add nothing to group sums or
            ' totals.
            Dim text As String = val.ToString().Trim()
            If String.IsNullOrWhiteSpace(text) Then Return 0
            Dim parsed As Double = 0
            ' The invariant culture is tried first, so "1,234.5" reads as 1234.5 whatever the
            ' user's locale. The current culture is only a fallback for locale-formatted text.
            ' NumberStyles.Any also accepts currency symbols, parentheses and exponents.
            ' Unparseable text yields 0 rather than an error.
            If Double.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsed) Then Return parsed
            If Double.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, parsed) Then Return parsed
            Return 0
        End Function

        ''' <summary>
        ''' 安全转为字符串：
        ''' 1. 将全角空格（U+3000）替换为半角空格
        ''' 2. 执行 Trim() 标准化
        ''' </summary>
        Private Shared Function SafeToString(val As Object) As String
            If val Is Nothing Then Return ""
            Try
                ' A failing ToString is swallowed and turned into an empty string, so one bad cell
                ' never aborts key building.
                Return val.ToString().Replace(ChrW(12288), " ").Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 工程量使用全精度文本进入合并、校验和写出，避免默认数字格式四舍五入后回写形成叠加。
        ''' </summary>
        Private Shared Function FormatQuantity(val As Double) As String
            ' G15 keeps up to 15 significant digits with a "." separator regardless of locale. For
            ' example, 0.1 + 0.2 prints as "0.3" rather than a long binary tail.
            Return val.ToString("G15", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Sub ShowTopMostMessage(text As String, caption As String, icon As MessageBoxIcon)
            WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
        End Sub
        ''' <summary>
        ''' 临时隐藏进度对话框，避免最终成功/失败弹窗被进度窗遮挡。
        ''' 不禁用或改写进度对话框的业务内容。
        ''' </summary>
        Private Shared Sub HideProgressBeforeMessage(progressForm As PivotProgressDialog)
            ' A null or already disposed progress form is ignored, and any exception from Hide is
            ' swallowed, so showing the final message never depends on the progress window's
            ' state.
            If progressForm Is Nothing OrElse progressForm.IsDisposed Then Return
            Try
                progressForm.Hide()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Yes/No variant of the same top-most helper; the returned DialogResult is passed straight
        ''' back to the caller.
        ''' </summary>
        Private Shared Function ShowTopMostQuestion(text As String, caption As String,
                                                     icon As MessageBoxIcon) As DialogResult
            Return WinFormsDialogHelper.ShowTopMostMessage(
                text, caption, MessageBoxButtons.YesNo, icon)
        End Function
        ''' <summary>
        ''' Builds a fixed modal choice dialog whose buttons return Yes (write into the cost
        ''' template), No (write to a new sheet) or Retry (go back). The text and icon arguments are
        ''' not placed on the form; only caption is used, with a default title when it is blank.
        ''' </summary>
        Private Shared Function ShowOwnedQuestion(owner As IWin32Window,
                                                  text As String,
                                                  caption As String,
                                                  icon As MessageBoxIcon) As DialogResult
            Using dialog As New Form()
                dialog.Text = If(String.IsNullOrWhiteSpace(caption), "清单同类项合并", caption)
                dialog.BackColor = Color.White
                dialog.Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
                dialog.FormBorderStyle = FormBorderStyle.FixedDialog
                dialog.StartPosition = FormStartPosition.CenterParent
                dialog.ClientSize = New Size(344, 104)
                dialog.MinimizeBox = False
                dialog.MaximizeBox = False
                dialog.ShowInTaskbar = False
                dialog.TopMost = True

                Dim titleLabel As New Label() With {
                    .Text = "是否写入成本模板？",
                    .Location = New Point(16, 14),
                    .Size = New Size(312, 22),
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .Font = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point),
                    .ForeColor = Color.FromArgb(35, 35, 35)
                }
                dialog.Controls.Add(titleLabel)

                Dim tipLabel As New Label() With {
                    .Text = "也可以选择新建表写入。",
                    .Location = New Point(16, 39),
                    .Size = New Size(312, 18),
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .ForeColor = Color.FromArgb(90, 90, 90)
                }
                dialog.Controls.Add(tipLabel)

                Dim writeButton As Button = WinFormsDialogHelper.CreateFeatureButton("写入成本模板", True)
                writeButton.Size = New Size(108, 28)
                writeButton.Location = New Point(112, 68)
                writeButton.DialogResult = DialogResult.Yes
                dialog.Controls.Add(writeButton)

                Dim newSheetButton As Button = WinFormsDialogHelper.CreateFeatureButton("新建表写入", False)
                newSheetButton.Size = New Size(96, 28)
                newSheetButton.Location = New Point(228, 68)
                newSheetButton.DialogResult = DialogResult.No
                dialog.Controls.Add(newSheetButton)

                Dim backButton As Button = WinFormsDialogHelper.CreateFeatureButton("返回上一步", False)
                backButton.Size = New Size(88, 28)
                backButton.Location = New Point(16, 68)
                backButton.DialogResult = DialogResult.Retry
                dialog.Controls.Add(backButton)

                ' Enter triggers the template write. Esc maps to the back button and therefore
                ' returns Retry. Closing the window from the title bar returns Cancel, which the
                ' caller treats like any result that is neither Retry nor Yes.
                dialog.AcceptButton = writeButton
                dialog.CancelButton = backButton

                ' If showing with an owner throws, the dialog is shown again without one, so the
                ' user still gets the choice. The Using block disposes the form and its controls
                ' afterwards.
                Try
                    If owner IsNot Nothing Then
                        Return dialog.ShowDialog(owner)
                    End If
                    Return dialog.ShowDialog()
                Catch
                    Return dialog.ShowDialog()
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Single-quantity overload that wraps the one column in a list and defers to the
        ''' multi-column version.
        ''' </summary>
        Private Shared Function BuildDataCheckColumns(pivotCols As List(Of Integer),
                                                       quantityCol As Integer,
                                                       categoryCol As Integer,
                                                       Optional sectionCol As Integer = -1,
                                                       Optional areaCol As Integer = -1) As List(Of Integer)
            Return BuildDataCheckColumns(pivotCols, New List(Of Integer) From {quantityCol}, categoryCol, sectionCol, areaCol)
        End Function

        ''' <summary>
        ''' Collects the columns to check in a fixed order: pivot columns, then quantity columns,
        ''' then the section column. Area and category are added only when sectionCol is positive.
        ''' Non-positive indexes and duplicates are skipped, keeping first-seen order. For example,
        ''' pivot {2,3}, quantity {3,5}, category 4 and no section give {2,3,5}; with section 6 and
        ''' no area the result is {2,3,5,6,4}.
        ''' </summary>
        Private Shared Function BuildDataCheckColumns(pivotCols As List(Of Integer),
                                                       quantityCols As List(Of Integer),
                                                       categoryCol As Integer,
                                                       Optional sectionCol As Integer = -1,
                                                       Optional areaCol As Integer = -1) As List(Of Integer)
            Dim result As New List(Of Integer)
            Dim seen As New HashSet(Of Integer)

            If pivotCols IsNot Nothing Then
                For Each colIndex In pivotCols
                    AddDataCheckColumn(result, seen, colIndex)
                Next
            End If
            If quantityCols IsNot Nothing Then
                For Each colIndex In quantityCols
                    AddDataCheckColumn(result, seen, colIndex)
                Next
            End If
            AddDataCheckColumn(result, seen, sectionCol)
            If sectionCol > 0 Then AddDataCheckColumn(result, seen, areaCol) : AddDataCheckColumn(result, seen, categoryCol)

            Return result
        End Function

        Private Shared Sub AddDataCheckColumn(result As List(Of Integer), seen As HashSet(Of Integer), columnIndex As Integer)
            If result Is Nothing OrElse seen Is Nothing Then Return
            ' Column indexes are 1-based, so zero and the -1 defaults act as "no column". The
            ' HashSet keeps each index at its first position only.
            If columnIndex <= 0 OrElse seen.Contains(columnIndex) Then Return
            seen.Add(columnIndex)
            result.Add(columnIndex)
        End Sub

        ''' <summary>
        ''' Single-quantity overload with no formula array; it forwards to the full version.
        ''' </summary>
        Private Shared Sub ApplyPivotSimple(app As Microsoft.Office.Interop.Excel.Application, _
                                             sel As Microsoft.Office.Interop.Excel.Range, _
                                             values As Object(,), _
                                             rowCount As Integer, _
                                             colCount As Integer, _
                                             pivotCols As List(Of Integer), _
                                             quantityCol As Integer, _
                                             progressForm As PivotProgressDialog)
            ApplyPivotSimple(app, sel, values, Nothing, rowCount, colCount, _
                             pivotCols, New List(Of Integer) From {quantityCol}, progressForm)
        End Sub

        Private Shared Sub ApplyPivotSimple(app As Microsoft.Office.Interop.Excel.Application, _
                                             sel As Microsoft.Office.Interop.Excel.Range, _
                                             values As Object(,), _
                                             formulas As Object(,), _
                                             rowCount As Integer, _
                                             colCount As Integer, _
                                             pivotCols As List(Of Integer), _
                                             quantityCols As List(Of Integer), _
                                             progressForm As PivotProgressDialog)
            ' Totals are taken from the normalized list, and quantityColSet allows constant-time
            ' lookup when each output column is built.
            quantityCols = NormalizeColumnList(quantityCols)
            Dim quantityColSet As New HashSet(Of Integer)(quantityCols)
            Dim originalTotals As New Dictionary(Of Integer, Double)()
            For Each quantityColIndex In quantityCols
                originalTotals(quantityColIndex) = 0.0
            Next
            ' Original totals are summed per quantity column across all source rows before
            ' grouping. They feed both the template write and the final before-and-after check.
            For i As Integer = 1 To rowCount
                For Each quantityColIndex In quantityCols
                    originalTotals(quantityColIndex) += SafeToDouble(values(i, quantityColIndex))
                Next
            Next
            Dim originalQuantityTotal As Double = originalTotals.Values.Sum()

            ' 使用字典分组，记录每个唯一键的第一行索引
            progressForm.UpdateStatus("正在分组透视...", 15)
            AddInExecutionGuard.Pulse()

            Dim groups As New Dictionary(Of String, Integer)
            Dim quantityBySection As New Dictionary(Of String, Dictionary(Of Integer, Double))
            Dim groupCounts As New Dictionary(Of String, Integer)
            Dim sortedKeys As New List(Of String)
            Dim groupFirstSourceRows As New Dictionary(Of String, Object())
            Dim groupFirstSourceSheetRows As New Dictionary(Of String, Integer)

            For i As Integer = 1 To rowCount
                Dim keyParts As New List(Of String)
                For Each colIdx In pivotCols
                    keyParts.Add(SafeToString(values(i, colIdx)))
                Next
                ' Parts are joined with a NUL character, which is unlikely to appear in cell text.
                ' This keeps ("ab","c") and ("a","bc") as different keys. Values are trimmed by
                ' SafeToString, so cells that differ only by surrounding or full-width spaces fall
                ' into the same group.
                Dim key As String = String.Join(vbNullChar, keyParts)

                ' A repeated key only increments the row count and adds each quantity into the
                ' group's running sums. Every other column keeps the values of the group's first
                ' row.
                If groups.ContainsKey(key) Then
                    groupCounts(key) += 1
                    For Each quantityColIndex In quantityCols
                        quantityBySection(key)(quantityColIndex) += SafeToDouble(values(i, quantityColIndex))
                    Next
                Else
                    groups(key) = i
                    groupCounts(key) = 1
                    groupFirstSourceSheetRows(key) = i
                    sortedKeys.Add(key)
                    ' 记录第一行的值
                    Dim firstRowVals(colCount - 1) As Object
                    For j As Integer = 1 To colCount
                        firstRowVals(j - 1) = values(i, j)
                    Next
                    groupFirstSourceRows(key) = firstRowVals
                    Dim sectionValues As New Dictionary(Of Integer, Double)()
                    For Each quantityColIndex In quantityCols
                        sectionValues(quantityColIndex) = SafeToDouble(values(i, quantityColIndex))
                    Next
                    quantityBySection(key) = sectionValues
                End If
            Next

            ' 按首现顺序收集唯一值
            Dim uniqueCount = sortedKeys.Count
            ' One output row per unique key, in order of first appearance in the source.
            Dim outputVals(uniqueCount - 1, colCount - 1) As Object
            For i As Integer = 0 To sortedKeys.Count - 1
                Dim key As String = sortedKeys(i)
                Dim rowVals = groupFirstSourceRows(key)
                For j As Integer = 0 To colCount - 1
                    ' Quantity cells are produced by BuildQuantityOutputValue from the summed
                    ' value, the formula array, the group's first source row, the column and the
                    ' row count. Every other cell is written as trimmed text, so numbers in
                    ' non-quantity columns leave as strings.
                    If quantityColSet.Contains(j + 1) Then
                        outputVals(i, j) = BuildQuantityOutputValue( _
                            quantityBySection(key)(j + 1), formulas, groupFirstSourceSheetRows(key), _
                            j + 1, groupCounts(key))
                    Else
                        outputVals(i, j) = SafeToString(rowVals(j))
                    End If
                Next
            Next

            progressForm.UpdateStatus("正在生成结果数据...", 40)
            AddInExecutionGuard.Pulse()

            ' 询问用户：写入成本模板 / 新建表 / 返回上一步
            Dim writeChoice As DialogResult
            Do
                writeChoice = ShowOwnedQuestion(progressForm,
                        "请选择写入方式：" & vbCrLf & _
                        "是：写入成本模板" & vbCrLf & _
                        "否：新建表写入",
                        "清单同类项合并",
                        MessageBoxIcon.Question)

                ' Retry sets the shared _pivotFlowReturned flag and leaves before any write or
                ' completion message.
                If writeChoice = DialogResult.Retry Then
                    ' 返回上一步：退出当前流程
                    _pivotFlowReturned = True
                    Return
                ElseIf writeChoice = DialogResult.Yes Then
                    ' The template layout is the kept columns from BuildTemplateKeepColumns
                    ' followed by one column per quantity column, in quantityCols order. Indexes
                    ' are 1-based, hence the - 1 when reading from outputVals.
                    Dim templateKeepColumns = BuildTemplateKeepColumns(pivotCols, quantityCols, 0, 0)
                    Dim templateColCount As Integer = templateKeepColumns.Count + quantityCols.Count
                    Dim groupedTemplateVals(uniqueCount - 1, templateColCount - 1) As Object
                    For rowIndex As Integer = 0 To uniqueCount - 1
                        For copyCol = 0 To templateKeepColumns.Count - 1
                            groupedTemplateVals(rowIndex, copyCol) = outputVals(rowIndex, templateKeepColumns(copyCol) - 1)
                        Next
                        For quantityOffset = 0 To quantityCols.Count - 1
                            groupedTemplateVals(rowIndex, templateKeepColumns.Count + quantityOffset) = _
                                outputVals(rowIndex, quantityCols(quantityOffset) - 1)
                        Next
                    Next
                    ' Headers and totals are built in the same order as the appended quantity
                    ' columns, so index k in each list describes the same quantity column.
                    Dim groupedQuantityHeaders As List(Of String) = BuildQuantityHeaders(values, quantityCols, Nothing)
                    Dim groupedQuantityTotals As New List(Of Double)()
                    For Each quantityColIndex In quantityCols
                        groupedQuantityTotals.Add(originalTotals(quantityColIndex))
                    Next
                    Dim writeResult = WriteToCostTemplate( _
                        app, groupedTemplateVals, uniqueCount, templateColCount, groupedQuantityHeaders, _
                        groupedQuantityTotals, progressForm, False, Nothing, Nothing, Nothing, Nothing)
                    ' Retry from the template writer reopens the choice dialog instead of ending
                    ' the flow. Any other result that is not OK marks the flow as returned and
                    ' exits without the completion message.
                    If writeResult = DialogResult.Retry Then
                        ' 用户选择返回，回到选择对话框
                        Continue Do
                    ElseIf writeResult <> DialogResult.OK Then
                        _pivotFlowReturned = True
                        Return
                    End If
                    Exit Do
                End If

                ' 新建表写入
                WriteToNewSheet(app, outputVals, uniqueCount, colCount, originalTotals, quantityCols, progressForm, 0, Nothing)
                Exit Do
            Loop

            ' ---- 计算合并后合计 ----
            Dim afterQuantityTotal As Double = 0.0
            ' The post-merge total is the sum of the grouped quantities themselves, independent of
            ' what the writer placed in the sheet.
            For Each key In sortedKeys
                For Each quantityColIndex In quantityCols
                    afterQuantityTotal += quantityBySection(key)(quantityColIndex)
                Next
            Next
            ' For example, 10 source rows that collapse into 7 groups report 3 merged rows.
            Dim mergedCount As Integer = rowCount - uniqueCount

            ' ---- 合并完成提示 ----
            Dim quantityColsText As String = If(writeChoice = DialogResult.Yes, "成本模板", "新工作表")
            Dim completeMsg = $"同类项合并完成，结果已写入{quantityColsText}。" & vbCrLf & _
                         $"原始行数：{rowCount}，合并后行数：{uniqueCount}，合并行数：{mergedCount}" & vbCrLf & _
                         $"工程量列数：{quantityCols.Count}" & vbCrLf & _
                         $"合并前工程量合计：{FormatQuantity(originalQuantityTotal)}" & vbCrLf & _
                         $"合并后工程量合计：{FormatQuantity(afterQuantityTotal)}"
            ' A tolerance of 0.0001 absorbs floating-point differences from summing in a different
            ' order. A larger gap adds the warning line instead of the pass line.
            If Math.Abs(originalQuantityTotal - afterQuantityTotal) < 0.0001 Then
                completeMsg += vbCrLf & "校验通过：合并前后工程量一致。"
            Else
                completeMsg += vbCrLf & "警告：合并前后工程量不一致，请检查数据！"
            End If
            ' The progress window is hidden first so it cannot cover the top-most completion
            ' message.
            HideProgressBeforeMessage(progressForm)
            ShowTopMostMessage(completeMsg, "清单同类项合并", MessageBoxIcon.Information)
        End Sub

        ''' <summary>
        ''' Single-quantity overload with no formula array; it forwards to the multi-column version,
        ''' keeping areaCol.
        ''' </summary>
        Private Shared Sub ApplyPivotWithCategory(app As Microsoft.Office.Interop.Excel.Application, _
                                                   sel As Microsoft.Office.Interop.Excel.Range, _
                                                   values As Object(,), _
                                                   rowCount As Integer, _
                                                   colCount As Integer, _
                                                   pivotCols As List(Of Integer), _
                                                   quantityCol As Integer, _
                                                   categoryCol As Integer, _
                                                   progressForm As PivotProgressDialog, _
                                                   Optional areaCol As Integer = -1)
            ApplyPivotWithCategory(app, sel, values, Nothing, rowCount, colCount, _
                                    pivotCols, New List(Of Integer) From {quantityCol}, categoryCol, _
                                    progressForm, areaCol)
        End Sub


        ''' <summary>
        ''' 带分类列的透视（多工程量列）：全部行按分项工程处理，委托层级透视完成分组与写入。
        ''' </summary>
        Private Shared Sub ApplyPivotWithCategory(app As Microsoft.Office.Interop.Excel.Application, _
                                                   sel As Microsoft.Office.Interop.Excel.Range, _
                                                   values As Object(,), _
                                                   formulas As Object(,), _
                                                   rowCount As Integer, _
                                                   colCount As Integer, _
                                                   pivotCols As List(Of Integer), _
                                                   quantityCols As List(Of Integer), _
                                                   categoryCol As Integer, _
                                                   progressForm As PivotProgressDialog, _
                                                   Optional areaCol As Integer = -1)
            ' Every source row from 1 to rowCount is given the type 分项工程. The hierarchy routine
            ' therefore sees no rows of another type, and ApplyPivotWithHierarchy does all
            ' grouping, writing and messaging. The -1 and Nothing arguments stand for inputs this
            ' path does not supply.
            Dim rowTypes As New Dictionary(Of Integer, String)()
            For i As Integer = 1 To rowCount
                rowTypes(i) = "分项工程"
            Next
            ApplyPivotWithHierarchy(app, sel, values, formulas, rowCount, colCount, pivotCols, quantityCols, categoryCol, -1, rowTypes, Nothing, progressForm, Nothing, areaCol, -1)
        End Sub

    End Class
End Namespace
