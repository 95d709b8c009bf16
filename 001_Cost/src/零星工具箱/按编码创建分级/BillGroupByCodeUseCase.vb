' Turns a bill-of-quantities sheet into an Excel row outline using the bill codes in one column,
' optionally running the data-cleaning dialog first. Execute checks the active sheet, reads the
' code column once into an array and marks each row whose trimmed value passes IsValidBillCode. It
' also lists single non-code rows that sit between code rows. If there are any, it hands a
' ScanContext to a modeless confirmation dialog and returns; otherwise it calls
' ApplyGroupingPhase2 at once. Phase 2 turns the marks into code blocks and top-level header rows,
' groups them and can write SUM formulas, a total row and a check of that total. Each phase opens
' and closes its own progress dialog.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.清单数据清洗

Namespace 零星工具箱.按编码创建分级
Public NotInheritable Class BillGroupByCodeUseCase

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 入口链路：可选先清洗 -> 扫描编码 -> 可能需要用户确认歧义行 -> Phase 2 创建分级
    ''' </summary>
    Public Shared Sub Execute(app As Excel.Application, opts As BillGroupByCodeOptions, ownerForm As Windows.Forms.Form)
        ' Declared outside the Try so the catch block can close it; the cleaning step may already
        ' have created it, and the scan then reuses that dialog instead of opening a second one.
        Dim progressForm As BillGroupByCodeProgressDialog = Nothing

        Try
            If app Is Nothing Then
                Return
            End If

            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = TryCast(app.ActiveSheet, Excel.Worksheet)
            Catch
                ws = Nothing
            End Try

            If ws Is Nothing Then
                Windows.Forms.MessageBox.Show("请先打开一个工作表。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return
            End If

            If opts Is Nothing Then
                Return
            End If

            ' 如果需要先执行数据清洗
            If opts.RunDataCleanFirst Then
                ' If the cleaning dialog cannot be built or configured, cleaning is silently
                ' skipped and the scan goes ahead on the sheet as it is.
                Dim cleanDialog As BillDataCleanWinFormsDialog = Nothing
                Try
                    cleanDialog = New BillDataCleanWinFormsDialog(False)
                    cleanDialog.SetExcelApp(app)
                    cleanDialog.SetStartRowText(opts.StartRow)
                Catch
                    cleanDialog = Nothing
                End Try

                If cleanDialog IsNot Nothing Then
                    ' The Finally disposes the cleaning dialog on every path, including the early
                    ' Return when the selections cannot be committed.
                    Try
                    Dim cleanDialogResult As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Cancel
                    Try
                        ' A failure while showing the dialog counts as Cancel, so cleaning is
                        ' skipped rather than aborting the whole command.
                        cleanDialogResult = cleanDialog.ShowDialog()
                    Catch
                        cleanDialogResult = Windows.Forms.DialogResult.Cancel
                    End Try

                    If cleanDialogResult = Windows.Forms.DialogResult.OK Then
                        If Not cleanDialog.TryCommitSelections(False) Then
                            Windows.Forms.MessageBox.Show(ownerForm, "清单数据清洗设置无效，请重新选择项目编码列或序号列，并选择分部工程列和单位/区域/范围工程列。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                            Return
                        End If

                        progressForm = New BillGroupByCodeProgressDialog()
                        progressForm.Show()
                        progressForm.UpdateStatus("正在执行清单数据清洗...", 5)
                        AddInExecutionGuard.Pulse()

                        ' The cleaner reports 0–100 percent, which is squeezed into the 5–35 band
                        ' of this dialog; for example 50 percent maps to 5 + CInt(15) = 20.
                        Dim removedCount As Integer = BillDataCleanModule.ApplyCleanOnWorksheetByDialog(app, ws, cleanDialog, Sub(statusText As String, percent As Integer)
                            If progressForm IsNot Nothing AndAlso Not progressForm.IsDisposed Then
                                Dim mappedPercent As Integer = 5 + CInt(percent * 0.3)
                                progressForm.UpdateStatus(statusText, mappedPercent)
                                AddInExecutionGuard.Pulse()
                            End If
                        End Sub)

                        If progressForm IsNot Nothing AndAlso Not progressForm.IsDisposed Then
                            progressForm.UpdateStatus($"清单数据清洗完成，删除了 {removedCount} 行。", 35)
                            AddInExecutionGuard.Pulse()
                            ' Pauses briefly so the removed-row count stays on screen before the
                            ' status changes to scanning.
                            System.Threading.Thread.Sleep(300)
                        End If
                    End If
                    Finally
                        cleanDialog.Dispose()
                    End Try
                End If
            End If

            If progressForm Is Nothing Then
                progressForm = New BillGroupByCodeProgressDialog()
                progressForm.Show()
            End If

            progressForm.UpdateStatus("正在扫描编码列...", 40)
            AddInExecutionGuard.Pulse()

            ' 1. 获取最后一行
            Dim lastRow As Long = 0
            Try
                ' Searching backwards by rows from A1 wraps around to the end of the sheet, so the
                ' first match is in the lowest row holding any value or formula. Because it looks
                ' in formulas, formulas that show an empty result still count.
                Dim lastCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookAt:=Excel.XlLookAt.xlPart, LookIn:=Excel.XlFindLookIn.xlFormulas, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
                If lastCell IsNot Nothing Then
                    lastRow = lastCell.Row
                End If
            Catch
                lastRow = 0
            End Try

            ' lastRow stays 0 on an empty sheet or a failed Find, and so always falls below
            ' StartRow here.
            If lastRow < opts.StartRow Then
                CloseProgressDialog(progressForm)
                Windows.Forms.MessageBox.Show("工作表中没有数据。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return
            End If

            Dim totalRows As Integer = CInt(lastRow)
            Dim codeCol As Integer = opts.CodeColumnIndex

            ' 2. 读值到数组
            Dim colData(,) As Object = Nothing
            Try
                ' One Value2 read of the whole column returns a 2-D Object array, which avoids one
                ' COM call per cell in the loops below.
                colData = TryCast(ws.Range(ws.Cells(1, codeCol), ws.Cells(totalRows, codeCol)).Value2, Object(,))
            Catch
                colData = Nothing
            End Try

            If colData Is Nothing Then
                CloseProgressDialog(progressForm)
                Windows.Forms.MessageBox.Show("无法读取编码列数据。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                Return
            End If

            ' Excel's arrays are normally 1-based, but adding the lower bound keeps the index
            ' arithmetic correct whatever base comes back: sheet row r sits at array index r - 1 +
            ' lb0.
            Dim lb0 As Integer = colData.GetLowerBound(0)
            ' Sized totalRows + 1 so it can be indexed directly by sheet row number; entries
            ' before StartRow stay False.
            Dim rowHasCode(totalRows) As Boolean
            Dim codeRowCount As Integer = 0

            For r As Integer = opts.StartRow To totalRows
                Dim val As Object = colData(r - 1 + lb0, lb0)
                If val IsNot Nothing Then
                    ' Numeric cells come back as Double, so any leading zero is already lost and
                    ' the length rule is applied to the remaining digits only.
                    Dim strVal As String = val.ToString().Trim()
                    If IsValidBillCode(strVal) Then
                        rowHasCode(r) = True
                        codeRowCount += 1
                    End If
                End If
            Next

            If codeRowCount = 0 Then
                CloseProgressDialog(progressForm)
                Windows.Forms.MessageBox.Show("未找到有效的清单编码（0开头9/12位，非0开头8/11位，或6位含B补充编码）。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return
            End If

            progressForm.UpdateStatus($"找到 {codeRowCount} 行有效编码，正在分析分级结构...", 50)
            AddInExecutionGuard.Pulse()

            ' 3. 结构扫描 — 找歧义行（合并行）
            Dim ambiguousRows As New List(Of AmbiguousRowInfo)
            ' The bounds keep r - 1 and r + 1 inside the scanned range. A row is flagged only when
            ' it is a single non-code row with code rows directly above and below it, e.g. rows 10
            ' and 12 coded and row 11 not.
            For r As Integer = opts.StartRow + 1 To totalRows - 1
                If (Not rowHasCode(r)) AndAlso rowHasCode(r - 1) AndAlso rowHasCode(r + 1) Then
                    Dim ai As New AmbiguousRowInfo With {.Row = r, .IsOverflow = True}
                    Try
                        ' Array index r - 2 + lb0 is sheet row r - 1 and r + lb0 is sheet row r +
                        ' 1; these are the neighbouring codes shown to the user.
                        If colData(r - 2 + lb0, lb0) IsNot Nothing Then
                            ai.PrevCode = colData(r - 2 + lb0, lb0).ToString().Trim()
                        End If
                    Catch
                    End Try
                    Try
                        If colData(r + lb0, lb0) IsNot Nothing Then
                            ai.NextCode = colData(r + lb0, lb0).ToString().Trim()
                        End If
                    Catch
                    End Try
                    ambiguousRows.Add(ai)
                End If
            Next

            ' 4. 打包 ScanContext
            Dim ctx As New ScanContext() With {.App = app, .Ws = ws, .Opts = opts.Clone(), .TotalRows = totalRows, .CodeRowCount = codeRowCount, .RowHasCode = rowHasCode, .AmbiguousRows = ambiguousRows, .OwnerForm = ownerForm}

            ' The ScanContext holds a clone of the options, so Phase 2 works from the values as
            ' they were at scan time even when it runs later from the dialog's event.
            If ambiguousRows.Count > 0 Then
                CloseProgressDialog(progressForm)
                Try
                    ' Screen updating is switched on so the sheet redraws while the user looks at
                    ' the flagged rows.
                    app.ScreenUpdating = True
                Catch
                End Try

                Dim ui As Windows.Forms.Control = Nothing
                ' BeginInvoke needs a created window handle, so the owner form is used for
                ' marshalling only when it has one; otherwise the handler calls Phase 2 directly.
                If ownerForm IsNot Nothing AndAlso Not ownerForm.IsDisposed AndAlso ownerForm.IsHandleCreated Then
                    ui = ownerForm
                End If

                Dim confirmDialog As New BillGroupByCodeAmbiguousRowConfirmDialog(ambiguousRows, app, ws, codeCol)
                ' Phase 2 runs only when the dialog raises OnConfirm; closing it any other way
                ' ends the command here with no grouping applied.
                AddHandler confirmDialog.OnConfirm, Sub(sender As Object, e As EventArgs)
                    If ui IsNot Nothing AndAlso ui.IsHandleCreated Then
                        ui.BeginInvoke(New Windows.Forms.MethodInvoker(Sub() ApplyGroupingPhase2(ctx)))
                    Else
                        ApplyGroupingPhase2(ctx)
                    End If
                End Sub

                If ownerForm IsNot Nothing AndAlso Not ownerForm.IsDisposed Then
                    Try : confirmDialog.Owner = ownerForm : Catch : End Try
                    Try : confirmDialog.TopMost = ownerForm.TopMost : Catch : End Try
                    confirmDialog.Show(ownerForm)
                Else
                    Try : confirmDialog.TopMost = True : Catch : End Try
                    confirmDialog.Show()
                End If

                Try : confirmDialog.BringToFront() : Catch : End Try
                Try : confirmDialog.Activate() : Catch : End Try
                ' The dialog is modeless, so Execute returns at once and the remaining work
                ' continues in the OnConfirm handler.
                Return
            End If

            ' 无歧义，直接执行 Phase 2
            CloseProgressDialog(progressForm)
            ApplyGroupingPhase2(ctx)

        Catch ex As Exception
            CloseProgressDialog(progressForm)
            Windows.Forms.MessageBox.Show("按编码创建分级失败：" & ex.Message, "错误", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Phase 2：核心分级逻辑——构建 CodeBlock、归属父行、创建分级、求和公式写入等。
    ''' </summary>
    Private Shared Sub ApplyGroupingPhase2(ctx As ScanContext)
        Dim progressForm As BillGroupByCodeProgressDialog = Nothing

        ' The whole phase is wrapped so that any exception closes this phase's own progress dialog
        ' and shows the message.
        Try
            Dim app As Excel.Application = ctx.App
            Dim ws As Excel.Worksheet = ctx.Ws
            Dim opts As BillGroupByCodeOptions = ctx.Opts
            Dim totalRows As Integer = ctx.TotalRows
            Dim codeRowCount As Integer = ctx.CodeRowCount
            Dim rowHasCode = ctx.RowHasCode

            progressForm = New BillGroupByCodeProgressDialog()
            progressForm.Show()

            progressForm.UpdateStatus("正在构建分级结构...", 55)
            AddInExecutionGuard.Pulse()

            ' 5. 将歧义行标记为父行（覆盖）
            Dim overrideParentRows As New HashSet(Of Integer)
            ' Rows flagged in the scan, when IsOverflow is set, are treated as part of the code
            ' block around them, so a block is not split there.
            For Each ai In ctx.AmbiguousRows
                If ai.IsOverflow Then overrideParentRows.Add(ai.Row)
            Next

            ' 6. 构建 CodeBlocks
            Dim codeBlocks As New List(Of CodeBlock)
            Dim r As Integer = opts.StartRow

            ' A block is a run of code rows, extended over flagged rows. For example, with rows
            ' 5–6 coded, row 7 flagged, rows 8–9 coded and row 10 plain, one block covers 5–9 and
            ' the scan resumes at row 10.
            While r <= totalRows
                If rowHasCode(r) Then
                    Dim blockStart As Integer = r

                    ' 向后扩展编码块
                    While r <= totalRows
                        If rowHasCode(r) Then
                            r += 1
                        Else
                            If overrideParentRows.Contains(r) Then
                                r += 1 ' 合并行，继续
                            Else
                                Exit While
                            End If
                        End If
                    End While

                    Dim blockEnd As Integer = r - 1
                    ' 回退尾部非编码行
                    While blockEnd >= blockStart AndAlso Not rowHasCode(blockEnd)
                        blockEnd -= 1
                    End While
                    If blockEnd < blockStart Then blockEnd = blockStart

                    ' 检测首子分部父行
                    Dim candidateParent As Integer = -1
                    ' The plain row directly above a block becomes that block's header
                    ' (SubParentRow), as long as it is not above StartRow. Otherwise -1 marks a
                    ' block with no header.
                    If blockStart - 1 >= opts.StartRow AndAlso Not rowHasCode(blockStart - 1) Then
                        candidateParent = blockStart - 1
                    End If

                    ' r - 1 is always at least blockEnd, so CodeEndRow ends up as the last row the
                    ' extension loop reached.
                    codeBlocks.Add(New CodeBlock() With {
                        .SubParentRow = candidateParent,
                        .CodeStartRow = blockStart,
                        .CodeEndRow = If(r - 1 > blockEnd, r - 1, blockEnd)
                    })
                Else
                    r += 1
                End If
            End While

            If codeBlocks.Count = 0 Then
                CloseProgressDialog(progressForm)
                Windows.Forms.MessageBox.Show("未找到可分级的数据结构。", "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Return
            End If

            ' 7. 归属检查：子分部父行 -> 子项父行
            Dim subParentRowSet(totalRows) As Boolean
            ' Marks every row already used as a block header, so the next scan does not count it
            ' as a top-level header too.
            For Each cb As CodeBlock In codeBlocks
                If cb.SubParentRow > 0 Then subParentRowSet(cb.SubParentRow) = True
            Next

            ' 收集孤立子项父行
            Dim orphanRows As New List(Of Integer)
            ' A top-level candidate is a plain row that is neither a block header nor a flagged
            ' row and that has at least one block starting below it. Plain rows after the last
            ' block never qualify.
            For rr As Integer = opts.StartRow To totalRows
                If (Not rowHasCode(rr)) AndAlso (Not subParentRowSet(rr)) AndAlso (Not overrideParentRows.Contains(rr)) Then
                    Dim connects As Boolean = False
                    For Each cb As CodeBlock In codeBlocks
                        Dim top As Integer = If(cb.SubParentRow > 0, cb.SubParentRow, cb.CodeStartRow)
                        If top > rr Then
                            connects = True
                            Exit For
                        End If
                    Next
                    If connects Then orphanRows.Add(rr)
                End If
            Next

            Dim topLevelRows As New List(Of Integer)
            ' Only the first row of each consecutive run of candidates becomes a top-level header.
            ' For example, candidates 3, 4 and 10 give headers 3 and 10.
            For i As Integer = 0 To orphanRows.Count - 1
                If i = 0 OrElse orphanRows(i) <> orphanRows(i - 1) + 1 Then
                    topLevelRows.Add(orphanRows(i))
                End If
            Next

            ' With no top-level candidates, the first block's header row (or its first code row)
            ' stands in as the only top-level row. The flag then suppresses that row's level-1
            ' formula and makes the total row add up the blocks instead.
            Dim topIsFallback As Boolean = (topLevelRows.Count = 0)
            If topLevelRows.Count = 0 Then
                Dim first As CodeBlock = codeBlocks(0)
                Dim firstParentRow As Integer = If(first.SubParentRow > 0, first.SubParentRow, first.CodeStartRow)
                topLevelRows.Add(firstParentRow)
            End If

            progressForm.UpdateStatus($"发现 {topLevelRows.Count} 个顶层分组，{codeBlocks.Count} 个编码块，正在创建分级...", 60)
            AddInExecutionGuard.Pulse()

            ' 8. 创建分级
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalc As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic

            ' The current screen, event and calculation settings are saved first so the Finally
            ' can restore them after they are switched off for speed.
            Try
                Try : oldScreenUpdating = app.ScreenUpdating : Catch : End Try
                Try : oldEnableEvents = app.EnableEvents : Catch : End Try
                Try : oldCalc = app.Calculation : Catch : End Try

                Try : app.ScreenUpdating = False : Catch : End Try
                Try : app.EnableEvents = False : Catch : End Try
                Try : app.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

                ' Any existing outline is cleared so repeated runs do not stack extra levels.
                ' SummaryRow above puts each group's toggle on the header row above the grouped
                ' rows.
                Try : ws.Cells.ClearOutline() : Catch : End Try
                ws.Outline.SummaryRow = Excel.XlSummaryRow.xlSummaryAbove

                ' Level 1
                For gi As Integer = 0 To topLevelRows.Count - 1
                    Dim parentRow As Integer = topLevelRows(gi)
                    ' Each top-level group runs from the row after its header to the row before
                    ' the next header, or to the last data row. For example, headers 3 and 10 with
                    ' 20 rows give groups 4:9 and 11:20.
                    Dim childEnd As Integer = If(gi < topLevelRows.Count - 1, topLevelRows(gi + 1) - 1, totalRows)
                    If parentRow + 1 <= childEnd Then
                        Try
                            ws.Rows($"{parentRow + 1}:{childEnd}").Group()
                        Catch
                        End Try
                    End If
                    ' Level 1 fills 60–80 percent of the bar; for the 2nd of 4 groups that is 60 +
                    ' CInt(0.5 * 20) = 70.
                    Dim prog As Integer = 60 + CInt((gi + 1) / Math.Max(topLevelRows.Count, 1) * 20)
                    progressForm.UpdateStatus($"正在创建 Level 1 分级... ({gi + 1}/{topLevelRows.Count})", prog)
                    AddInExecutionGuard.Pulse()
                Next

                ' Level 2
                If opts.MultiLevel Then
                    For cbi As Integer = 0 To codeBlocks.Count - 1
                        Dim cb As CodeBlock = codeBlocks(cbi)
                        ' Grouping a block's rows again, inside a level-1 group that already holds
                        ' them, nests them one outline level deeper. Blocks without a header get
                        ' no level-2 group.
                        If cb.SubParentRow > 0 AndAlso cb.SubParentRow + 1 <= cb.CodeEndRow Then
                            Try
                                ws.Rows($"{cb.SubParentRow + 1}:{cb.CodeEndRow}").Group()
                            Catch
                            End Try
                        End If
                        Dim prog As Integer = 80 + CInt((cbi + 1) / Math.Max(codeBlocks.Count, 1) * 15)
                        progressForm.UpdateStatus($"正在创建 Level 2 分级... ({cbi + 1}/{codeBlocks.Count})", prog)
                        AddInExecutionGuard.Pulse()
                    Next
                End If
            Finally
                ' Restores the saved settings even when grouping throws, before the optional sum
                ' step switches them off again.
                Try : app.ScreenUpdating = oldScreenUpdating : Catch : End Try
                Try : app.EnableEvents = oldEnableEvents : Catch : End Try
                Try : app.Calculation = oldCalc : Catch : End Try
            End Try

            ' When sums follow, the bar stops at 70 so the sum steps can fill the rest.
            progressForm.UpdateStatus("分级完成！", If(opts.EnableSum, 70, 100))
            AddInExecutionGuard.Pulse()

            ' ========== 9. 分级求和：在每个分组行写 SUM 公式 ==========
            Dim sumVerifyMsg As String = ""

            ' A sum column index of 0 or less skips the formula, total row and check steps
            ' entirely.
            If opts.EnableSum AndAlso opts.SumColumnIndex > 0 Then
                Try
                    Try : app.ScreenUpdating = False : Catch : End Try
                    Try : app.EnableEvents = False : Catch : End Try
                    Try : app.Calculation = Excel.XlCalculation.xlCalculationManual : Catch : End Try

                    Dim colIdx As Integer = opts.SumColumnIndex
                    Dim colLetter As String = GetColumnLetter(colIdx)

                    ' 为每个子分部父行写入其编码行的 SUM 公式
                    progressForm.UpdateStatus("正在写入子项求和公式...", 72)
                    AddInExecutionGuard.Pulse()

                    For bi As Integer = 0 To codeBlocks.Count - 1
                        Dim cb As CodeBlock = codeBlocks(bi)
                        If cb.SubParentRow > 0 Then
                            ' Each block header gets a SUM of its own code rows. For example, a
                            ' header at 4 over codes 5–9 in column C gets =SUM(C5:C9).
                            Dim formula As String = $"=SUM({colLetter}{cb.CodeStartRow}:{colLetter}{cb.CodeEndRow})"
                            Try : ws.Cells(cb.SubParentRow, colIdx).Formula = formula : Catch : End Try
                        End If
                        ' Progress is reported every 10 blocks, and only when there are more than
                        ' 20 blocks, to limit dialog updates.
                        If codeBlocks.Count > 20 AndAlso (bi + 1) Mod 10 = 0 Then
                            Dim prog As Integer = 72 + CInt((bi + 1) / CDbl(codeBlocks.Count) * 8)
                            progressForm.UpdateStatus($"正在写入子项求和公式... ({bi + 1}/{codeBlocks.Count})", prog)
                            AddInExecutionGuard.Pulse()
                        End If
                    Next

                    ' 为每个一级分组父行写 Level 1 求和公式（引用子分部父行 或 直接汇总子项编码行）
                    progressForm.UpdateStatus("正在写入父项求和公式...", 82)
                    AddInExecutionGuard.Pulse()

                    For tgi As Integer = 0 To topLevelRows.Count - 1
                        Dim parentRow As Integer = topLevelRows(tgi)
                        Dim childEnd As Integer = If(tgi < topLevelRows.Count - 1, topLevelRows(tgi + 1) - 1, totalRows)

                        ' 找出此分组范围内的所有子分部父行和无子行的编码块
                        Dim terms As New List(Of String)
                        For Each cb As CodeBlock In codeBlocks
                            ' Within a top-level range, blocks with a header contribute that
                            ' header cell, and blocks without one contribute a direct SUM of their
                            ' code rows. For example: =C4+SUM(C12:C13).
                            If cb.SubParentRow > 0 AndAlso cb.SubParentRow > parentRow AndAlso cb.SubParentRow <= childEnd Then
                                terms.Add($"{colLetter}{cb.SubParentRow}")
                            ElseIf cb.SubParentRow <= 0 AndAlso cb.CodeStartRow > parentRow AndAlso cb.CodeStartRow <= childEnd Then
                                terms.Add($"SUM({colLetter}{cb.CodeStartRow}:{colLetter}{cb.CodeEndRow})")
                            End If
                        Next

                        ' In fallback mode the top-level row is the first block's own header or
                        ' code row, so writing here would overwrite that row's content.
                        If terms.Count > 0 AndAlso Not topIsFallback Then
                            Dim formula As String = "=" & String.Join("+", terms)
                            Try : ws.Cells(parentRow, colIdx).Formula = formula : Catch : End Try
                        End If
                    Next

                    ' 10. 添加合计行 — 放在所有数据之下
                    progressForm.UpdateStatus("正在添加合计行...", 88)
                    AddInExecutionGuard.Pulse()

                    ' The total row goes one row below the last row found by the scan, with the
                    ' label in the code column.
                    Dim totalRow As Integer = totalRows + 1
                    ws.Cells(totalRow, opts.CodeColumnIndex).Value2 = "合计"
                    ws.Cells(totalRow, opts.CodeColumnIndex).Font.Bold = True

                    ' 用一级分组父行做求和，避免重复计入子分部
                    Dim grandTotalTerms As New List(Of String)
                    ' Only top-level header cells are added up here, or each block's own total when
                    ' there is no top-level header row. Header cells already include
                    ' their sub-headers, so adding the sub-headers again would count them twice.
                    If topIsFallback Then
                        For Each cb As CodeBlock In codeBlocks
                            grandTotalTerms.Add(If(cb.SubParentRow > 0, $"{colLetter}{cb.SubParentRow}", $"SUM({colLetter}{cb.CodeStartRow}:{colLetter}{cb.CodeEndRow})"))
                        Next
                    Else
                    ' Header cells already contain their block sums, so only the top-level headers
                    ' are added to avoid counting rows twice.
                    For gi As Integer = 0 To topLevelRows.Count - 1
                        grandTotalTerms.Add($"{colLetter}{topLevelRows(gi)}")
                    Next
                    End If

                    If grandTotalTerms.Count > 0 Then
                        Dim grandFormula As String = "=" & String.Join("+", grandTotalTerms)
                        Try
                            ws.Cells(totalRow, colIdx).Formula = grandFormula
                            ws.Cells(totalRow, colIdx).Font.Bold = True
                        Catch
                        End Try
                    End If

                    ' 11. 验证合计：用合计行实际求出的值与编码行直接求和对比
                    progressForm.UpdateStatus("正在验证合计数据...", 92)
                    AddInExecutionGuard.Pulse()

                    ' The check sums every block's code rows directly, so it does not depend on
                    ' the header formulas written above.
                    Dim allTerms As New List(Of String)
                    For Each cb As CodeBlock In codeBlocks
                        allTerms.Add($"SUM({colLetter}{cb.CodeStartRow}:{colLetter}{cb.CodeEndRow})")
                    Next

                    ' 恢复计算模式，让公式结果生效
                    Try : app.Calculation = Excel.XlCalculation.xlCalculationAutomatic : Catch : End Try
                    ' Calculation is switched to automatic and the thread waits briefly so the new
                    ' formulas have results before their values are read.
                    System.Threading.Thread.Sleep(200)

                    Dim grandTotalValue As Double = 0.0
                    Dim codeBlockTotal As Double = 0.0

                    Try
                        ' If the read fails or the result is not numeric, the total stays 0 and
                        ' the comparison below will normally report a difference.
                        Dim gtVal As Object = ws.Cells(totalRow, colIdx).Value2
                        If gtVal IsNot Nothing AndAlso IsNumeric(gtVal) Then grandTotalValue = CDbl(gtVal)
                    Catch
                    End Try

                    Try
                        ' The scratch formula goes in row 1, column colIdx+100, is read back while
                        ' calculation is automatic, and the cell's earlier content is then put back. It sums every code block
                        ' directly, independent of the subtotal chain.
                        Dim tmpRow As Integer = colIdx + 100
                        Dim savedFormula As Object = ws.Cells(1, tmpRow).Formula
                        ws.Cells(1, tmpRow).Formula = "=" & String.Join("+", allTerms)
                        Dim tmpVal As Object = ws.Cells(1, tmpRow).Value2
                        If tmpVal IsNot Nothing AndAlso IsNumeric(tmpVal) Then codeBlockTotal = CDbl(tmpVal)
                        ws.Cells(1, tmpRow).Formula = savedFormula
                    Catch
                    End Try

                    ' Totals within 0.01 of each other are reported as matching, which allows for
                    ' floating-point rounding.
                    Dim diff As Double = Math.Abs(grandTotalValue - codeBlockTotal)
                    If diff < 0.01 Then
                        sumVerifyMsg = vbCrLf & $"验证通过：合计 = {grandTotalValue:N2}，与编码行直接求和一致。"
                    Else
                        sumVerifyMsg = vbCrLf & $"验证差异：合计 = {grandTotalValue:N2}，编码行直接求和 = {codeBlockTotal:N2}，差额 = {diff:N2}"
                    End If

                Finally
                    ' Restores the settings saved before grouping, including the original
                    ' calculation mode that was switched to automatic for the check.
                    Try : app.ScreenUpdating = oldScreenUpdating : Catch : End Try
                    Try : app.EnableEvents = oldEnableEvents : Catch : End Try
                    Try : app.Calculation = oldCalc : Catch : End Try
                End Try
            End If

            progressForm.UpdateStatus("全部完成！", 100)
            AddInExecutionGuard.Pulse()
            ' Holds the completed state on screen briefly before the dialog is closed.
            System.Threading.Thread.Sleep(300)
            CloseProgressDialog(progressForm)
            progressForm = Nothing

            Dim modeText As String = If(opts.MultiLevel, "多级", "单级")
            Dim sumText As String = If(opts.EnableSum, "，已启用分级求和", "")
            ' A hidden, topmost 1×1 form is used as the owner so the summary message box appears
            ' above Excel rather than behind it.
            Using msgOwner As New Windows.Forms.Form() With {
                .TopMost = True, .ShowInTaskbar = False,
                .FormBorderStyle = Windows.Forms.FormBorderStyle.None,
                .Size = New System.Drawing.Size(1, 1),
                .StartPosition = Windows.Forms.FormStartPosition.Manual,
                .Opacity = 0.0
            }
                msgOwner.Show()
                Windows.Forms.MessageBox.Show(msgOwner, "按编码创建分级完成！" & vbCrLf & $"模式：{modeText}分级{sumText}" & vbCrLf & $"共 {codeRowCount} 行编码，{topLevelRows.Count} 个顶层分组，{codeBlocks.Count} 个编码块。" & sumVerifyMsg, "按编码创建分级", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
            End Using

        Catch ex As Exception
            CloseProgressDialog(progressForm)
            Windows.Forms.MessageBox.Show("按编码创建分级失败：" & ex.Message, "错误", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores a Nothing or already disposed dialog and swallows errors from Close, so it can be
    ''' called from any exit path, including catch blocks.
    ''' </summary>
    Private Shared Sub CloseProgressDialog(progressForm As BillGroupByCodeProgressDialog)
        If progressForm IsNot Nothing Then
            Try
                If Not progressForm.IsDisposed Then
                    progressForm.Close()
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Codes containing B or b may have only digits and B/b and must be 6, 8, 9, 11 or 12
    ''' characters long. All-digit codes need 9 or 12 digits when they start with 0 (e.g. 010101001)
    ''' and 8 or 11 otherwise (e.g. 10101001).
    ''' </summary>
    Private Shared Function IsValidBillCode(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        If text.IndexOf("B"c) >= 0 OrElse text.IndexOf("b"c) >= 0 Then
            For Each c As Char In text
                If Not Char.IsDigit(c) AndAlso c <> "B"c AndAlso c <> "b"c Then Return False
            Next
            Return text.Length = 6 OrElse text.Length = 8 OrElse text.Length = 9 OrElse text.Length = 11 OrElse text.Length = 12
        End If

        For Each c As Char In text
            If c < "0"c OrElse c > "9"c Then Return False
        Next

        If text(0) = "0"c Then
            Return text.Length = 9 OrElse text.Length = 12
        Else
            Return text.Length = 8 OrElse text.Length = 11
        End If
    End Function

    ''' <summary>
    ''' Converts a 1-based column number into letters using bijective base 26. For example, 28 gives
    ''' remainder 27 mod 26 = 1, which is "B", then 27 \ 26 = 1 gives "A", so the result is "AB".
    ''' </summary>
    Private Shared Function GetColumnLetter(colIndex As Integer) As String
        Dim result As String = ""
        While colIndex > 0
            colIndex -= 1
            result = ChrW(Asc("A"c) + (colIndex Mod 26)) & result
            colIndex \= 26
        End While
        Return result
    End Function

End Class
End Namespace
