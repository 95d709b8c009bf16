' Collects a specialty name through a small modal WinForms dialog and writes the two header rows
' (rows 2 and 3) of a cost-template worksheet through Excel interop, plus a short pivot entry that
' forwards to a fuller overload. The dialog returns whichever button closed it and writes the name
' back only on OK, treating still-gray placeholder text as empty. The header writer first merges
' each base column over rows 2–3, then clears merges in the block from the first quantity column
' to the total column. It then picks one layout: parent/child columns, grouped categories, plain
' category columns or bare quantity columns, and finally labels the total column. Each Excel step
' in the header writer sits in a Try with an empty Catch, so a failing cell operation is skipped
' and the remaining headers are still written.
Imports Microsoft.Office.Interop
Imports System.Globalization
Imports System.Drawing.Drawing2D


Namespace 工作表工具.清单透视整理

    Partial Public Class BillPivotUseCase

#Region "计价格式模板 - 创建/更新专业工作表"

        ''' <summary>弹出对话框让用户输入专业名称（返回上一步/确定）。按确定时写回专业名称，返回用户按的按钮。</summary>
        Private Shared Function ShowProfessionalNameDialog(owner As IWin32Window, ByRef professionalName As String) As DialogResult
            ' The Using block disposes the form once ShowDialog returns; ctrl only holds the text
            ' box and its Enter/Leave handlers.
            Using dlg As New Form()
                Dim ctrl As New ProfessionalNameDialogControl()
                dlg.Text = "成本模板"
                dlg.BackColor = Color.White
                dlg.Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
                dlg.FormBorderStyle = FormBorderStyle.FixedDialog
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.ClientSize = New Size(332, 126)
                dlg.MinimizeBox = False
                dlg.MaximizeBox = False
                dlg.ShowInTaskbar = False
                dlg.TopMost = True

                Dim promptLabel As New Label() With {
                    .Text = "请输入专业名称",
                    .Location = New Point(16, 14),
                    .Size = New Size(300, 22),
                    .Font = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point),
                    .ForeColor = Color.FromArgb(35, 35, 35)
                }
                dlg.Controls.Add(promptLabel)

                ' The text box starts with gray example text. Gray ForeColor doubles as the
                ' placeholder flag: on OK, a box that is still gray yields an empty name rather
                ' than the example.
                ctrl.ProfessionalNameTextBox = New TextBox() With {
                    .Location = New Point(16, 43),
                    .Size = New Size(300, 24),
                    .Text = "例如：给排水",
                    .ForeColor = Color.Gray
                }
                AddHandler ctrl.ProfessionalNameTextBox.Enter, AddressOf ctrl.RemovePlaceholder
                AddHandler ctrl.ProfessionalNameTextBox.Leave, AddressOf ctrl.AddPlaceholder
                dlg.Controls.Add(ctrl.ProfessionalNameTextBox)


                ' ========== 3. 按钮（返回上一步 / 确定，右对齐） ==========
                Dim btnBack As Button = WinFormsDialogHelper.CreateFeatureButton("返回上一步", False)
                btnBack.Size = New Size(86, 28)
                btnBack.Location = New Point(122, 84)
                ' Retry marks "go back" as distinct from OK, and from Cancel, which WinForms
                ' returns when the window is closed from its title bar.
                btnBack.DialogResult = DialogResult.Retry
                dlg.Controls.Add(btnBack)

                Dim btnOk As Button = WinFormsDialogHelper.CreateFeatureButton("确定", True)
                btnOk.Size = New Size(86, 28)
                btnOk.Location = New Point(230, 84)
                btnOk.DialogResult = DialogResult.OK
                dlg.Controls.Add(btnOk)

                dlg.AcceptButton = btnOk
                ' Enter triggers OK and Esc triggers the back button, so Esc also returns Retry.
                dlg.CancelButton = btnBack

                Dim result As DialogResult
                Try
                    ' If showing with the owner throws, the dialog is shown again without an
                    ' owner, so the caller always gets a result.
                    result = If(owner IsNot Nothing, dlg.ShowDialog(owner), dlg.ShowDialog())
                Catch
                    result = dlg.ShowDialog()
                End Try
                ' On Retry or Cancel the ByRef name is left untouched, so the caller's previous
                ' value survives.
                If result = DialogResult.OK Then
                    professionalName = If(ctrl.ProfessionalNameTextBox.ForeColor = Color.Gray, "", If(ctrl.ProfessionalNameTextBox.Text, "").Trim())
                End If
                Return result
            End Using
        End Function

        ''' <summary>
        ''' 配置计价格式表头：合计列、工程量分组、类目列等。
        ''' 优先使用父列信息生成「第二行=父列（相同父列合并），第三行=子列」结构；
        ''' 若父列不足则回退到按分组类目、类目列或工程量写表头的旧逻辑。
        ''' </summary>
        Private Shared Sub ConfigureCostTemplateHeaders(ws As Excel.Worksheet,
                                                       keepStartCol As Integer,
                                                       writeKeepCols As Integer,
                                                       baseColumnHeaders As List(Of String),
                                                       templateQtyStartCol As Integer,
                                                       newTotalCol As Integer,
                                                       actualQtyColCount As Integer,
                                                       hasGroupedCategoryHeaders As Boolean,
                                                       categoryGroupNames As List(Of String),
                                                       groupedQuantityHeaderCount As Integer,
                                                       quantityColumnHeaders As List(Of String),
                                                       hasCategoryCol As Boolean,
                                                       categoryNames As List(Of String),
                                                       Optional categoryParentNames As List(Of String) = Nothing)
            ' A null sheet writes nothing.
            If ws Is Nothing Then Return
            ' 设置基础列表头：合并第二行、第三行后写入列名
            If baseColumnHeaders IsNot Nothing AndAlso writeKeepCols > 0 Then
                ' Only the first writeKeepCols entries are used, stopping early if the list is
                ' shorter; a blank header leaves its column as it was. Unmerging first clears any
                ' earlier merge on these cells before the two-row merge.
                For c = 0 To writeKeepCols - 1
                    If c >= baseColumnHeaders.Count Then Exit For
                    Dim headerText = If(baseColumnHeaders(c), "").Trim()
                    If String.IsNullOrWhiteSpace(headerText) Then Continue For
                    Dim col = keepStartCol + c
                    Try
                        ws.Range(ws.Cells(2, col), ws.Cells(3, col)).UnMerge()
                        ws.Range(ws.Cells(2, col), ws.Cells(3, col)).Merge()
                        ws.Cells(2, col).Value2 = headerText
                    Catch
                    End Try
                Next
            End If
            ' 先取消工程量列到合计列第二、三行的合并
            Try
                ' Clearing all merges from the first quantity column through the total column lets
                ' every layout below merge freshly, whichever layout an earlier run used.
                ws.Range(ws.Cells(2, templateQtyStartCol), ws.Cells(3, newTotalCol)).UnMerge()
            Catch
            End Try
            ' 有父列信息时：第二行按父列分组合并，第三行写子列名
            If categoryParentNames IsNot Nothing AndAlso categoryNames IsNot Nothing AndAlso categoryParentNames.Count >= actualQtyColCount AndAlso categoryNames.Count >= actualQtyColCount Then
                ' 第二行：按父列分组合并（相同父名的连续列合并）
                Dim c = 0
                ' This branch runs only when both parent and child lists have at least
                ' actualQtyColCount entries. Columns are grouped into runs of equal parent names;
                ' parents ["A","A","B",""] give a merged "A" over the first two columns, a single
                ' "B", and nothing for the blank one in row 2.
                Do While c < actualQtyColCount
                    Dim parentText = If(categoryParentNames(c), "").Trim()
                    If String.IsNullOrWhiteSpace(parentText) Then parentText = "(无标段/区域)"
                    ' 找出从 c 开始连续相同父名的最后一列
                    Dim j = c
                    ' The comparison is ordinal on trimmed text, so "A " joins "A" but "a" does
                    ' not; consecutive blank parents also form one run.
                    Do While (j + 1) < actualQtyColCount AndAlso String.Equals(If(categoryParentNames(j + 1), "").Trim(), If(categoryParentNames(c), "").Trim(), StringComparison.Ordinal)
                        j += 1
                    Loop
                    ' A run with a blank parent writes nothing in row 2; the row-3 loop below
                    ' merges those columns over both rows instead.
                    parentText = If(categoryParentNames(c), "").Trim()
                    If String.IsNullOrWhiteSpace(parentText) Then
                        c = j + 1
                        Continue Do
                    End If
                    Try
                        Dim gStartCol = templateQtyStartCol + c
                        Dim gEndCol = templateQtyStartCol + j
                        Dim rng = ws.Range(ws.Cells(2, gStartCol), ws.Cells(2, gEndCol))
                        ' A one-column run is written without merging.
                        If gEndCol > gStartCol Then rng.Merge()
                        rng.Value2 = parentText
                        rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        rng.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch
                    End Try
                    c = j + 1
                Loop
                ' 第三行：每列的子列名
                For i = 0 To actualQtyColCount - 1
                    Try
                        Dim catName = If(categoryNames(i), "").Trim()
                        Dim pName = If(categoryParentNames(i), "").Trim()
                        Dim col = templateQtyStartCol + i
                        ' A column counts as part of a multi-column group when either neighbour
                        ' has the same non-blank parent name.
                        Dim inMultiColGroup = Not String.IsNullOrWhiteSpace(pName) AndAlso ((i > 0 AndAlso String.Equals(If(categoryParentNames(i - 1), "").Trim(), pName, StringComparison.Ordinal)) OrElse ((i + 1) < actualQtyColCount AndAlso String.Equals(If(categoryParentNames(i + 1), "").Trim(), pName, StringComparison.Ordinal)))
                        ' Parents ["A","A","B"] with children ["x","",""] give: "x" in row 3 under
                        ' A; "(空)" in row 3 for the second A column because it is grouped; and "B"
                        ' merged over both rows, since B stands alone with no child. A blank
                        ' parent merges both rows and shows the child name.
                        If String.IsNullOrWhiteSpace(pName) OrElse (String.IsNullOrWhiteSpace(catName) AndAlso Not inMultiColGroup) Then
                            ' 有父无子或有子无父：合并两行写入唯一存在的值
                            Dim singleVal = If(Not String.IsNullOrWhiteSpace(pName), pName, catName)
                            If String.IsNullOrWhiteSpace(singleVal) Then singleVal = "(空)"
                            Dim rng = ws.Range(ws.Cells(2, col), ws.Cells(3, col))
                            rng.UnMerge()
                            rng.Merge()
                            rng.Value2 = singleVal
                            rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            rng.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        Else
                            ' 父子共在或父跨多列：父在第二行已合并，子在第三行
                            If String.IsNullOrWhiteSpace(catName) Then catName = "(空)"
                            ws.Cells(3, templateQtyStartCol + i).Value2 = catName
                        End If
                    Catch
                    End Try
                Next
            Else
                ' 无父列信息
                If hasGroupedCategoryHeaders Then
                    ' 有分组类目时：第二行合并组名，第三行写分组内的量列头
                    For g = 0 To categoryGroupNames.Count - 1
                        ' Each group takes groupedQuantityHeaderCount consecutive columns; with a
                        ' start column of 5 and a count of 3, group 1 covers columns 8–10. The
                        ' loop runs over categoryGroupNames.Count rather than actualQtyColCount.
                        Dim gStartCol = templateQtyStartCol + g * groupedQuantityHeaderCount
                        Dim gEndCol = gStartCol + groupedQuantityHeaderCount - 1
                        Try
                            Dim groupName = categoryGroupNames(g)
                            If String.IsNullOrWhiteSpace(groupName) Then groupName = "(空)"
                            Dim rng = ws.Range(ws.Cells(2, gStartCol), ws.Cells(2, gEndCol))
                            If gEndCol > gStartCol Then rng.Merge()
                            rng.Value2 = groupName
                            rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            rng.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        Catch
                        End Try
                        For q = 0 To groupedQuantityHeaderCount - 1
                            Try
                                ' If quantityColumnHeaders has fewer entries than the group width,
                                ' the index throws, the Catch skips it, and that row-3 cell stays
                                ' empty.
                                Dim qtyHeader = quantityColumnHeaders(q)
                                ' q is zero-based, so a blank second header becomes 工程量2.
                                If String.IsNullOrWhiteSpace(qtyHeader) Then qtyHeader = "工程量" & (q + 1).ToString(CultureInfo.InvariantCulture)
                                ws.Cells(3, gStartCol + q).Value2 = qtyHeader
                            Catch
                            End Try
                        Next
                    Next
                ElseIf hasCategoryCol AndAlso categoryNames IsNot Nothing AndAlso categoryNames.Count > 0 Then
                    ' 有类目列（旧逻辑）：第二行合并写合计工程量A，再逐列合并第二、三行写类目名
                    Try
                        Dim rng = ws.Range(ws.Cells(2, templateQtyStartCol), ws.Cells(2, templateQtyStartCol + actualQtyColCount - 1))
                        If actualQtyColCount > 1 Then rng.Merge()
                        rng.Value2 = "合计工程量A"
                        rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        rng.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                    Catch
                    End Try
                    ' Each quantity column is then merged over rows 2–3 and labelled with its
                    ' category; an index past the end of categoryNames, or a blank name, shows
                    ' "(空)".
                    For i = 0 To actualQtyColCount - 1
                        Dim drawCol = templateQtyStartCol + i
                        Try
                            Dim catName = If(i < categoryNames.Count, categoryNames(i), "")
                            If String.IsNullOrWhiteSpace(catName) Then catName = "(空)"
                            Dim rng = ws.Range(ws.Cells(2, drawCol), ws.Cells(3, drawCol))
                            rng.UnMerge()
                            rng.Merge()
                            rng.Value2 = catName
                            rng.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            rng.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        Catch
                        End Try
                    Next
                Else
                    ' 无类目：逐列合并第二、三行写工程量
                    For i = 0 To actualQtyColCount - 1
                        Dim drawCol = templateQtyStartCol + i
                        Try
                            ' No unmerge is needed here because the whole block was unmerged
                            ' above.
                            ws.Range(ws.Cells(2, drawCol), ws.Cells(3, drawCol)).Merge()
                            ws.Cells(2, drawCol).Value2 = "工程量"
                        Catch
                        End Try
                    Next
                End If
            End If
            ' 写入合计列第2/3行
            Try
                ' The total column is merged and labelled last, after whichever layout ran, so its
                ' label is the final write to those cells.
                ws.Range(ws.Cells(2, newTotalCol), ws.Cells(3, newTotalCol)).Merge()
                ws.Cells(2, newTotalCol).Value2 = "合计工程量A"
            Catch
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' 数据透视带父列分层（简化版入口，委托到完整参数的重载）
        ''' </summary>
        Private Shared Sub ApplyPivotWithHierarchy(app As Excel.Application, sel As Excel.Range,
                                            values As Object(,), rowCount As Integer, colCount As Integer,
                                            pivotCols As List(Of Integer),
                                            quantityCol As Integer, categoryCol As Integer,
                                            sectionCol As Integer, rowTypes As Dictionary(Of Integer, String),
                                            colHeaders As String(), progressForm As PivotProgressDialog,
                                            Optional areaCol As Integer = -1)
            ' The single quantity column is wrapped in a one-element list for the overload that
            ' accepts several quantity columns; areaCol is passed through unchanged.
            Dim qCols As New List(Of Integer) From {quantityCol}
            ApplyPivotWithHierarchy(app, sel, values, Nothing, rowCount, colCount, pivotCols, qCols, categoryCol, sectionCol, rowTypes, colHeaders, progressForm, Nothing, areaCol, -1)
        End Sub

    End Class

End Namespace
