' Runs the "increase row height" command on a worksheet range: wrap text, auto-fit rows,
' optionally split or expand rows whose content still overflows in print/PDF, apply print-safe
' height compensation, then add a spacing margin to each row. The main routine finds the sheet's
' used extent, resolves and validates the target block, and saves Excel application settings. It
' then runs the passes in a fixed order and restores the settings in a Finally block. The optional
' overflow passes share one stats object, split-record list, lineage tracker and inserted-row
' tracker. Rows they insert extend the processed block, so later passes rebuild their target range
' from the updated bounds.
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格
    Partial Public Class BeautifyRowHeightModule

        ''' <summary>
        ''' Never throws: every failure either returns early with an optional message or lands in
        ''' the outer Catch, and with silent set no dialog is shown at all. handleOverflow enables
        ''' the split, print-visible expansion and page-break passes; without it only wrapping,
        ''' auto-fit, compensation and the margin run.
        ''' </summary>
        Private Shared Sub ApplyBeautifyRowHeightWithOverflowHandling(app As Microsoft.Office.Interop.Excel.Application, rng As Range, delta As Double, startRow As Integer, Optional silent As Boolean = False, Optional handleOverflow As Boolean = False)
            Try
                ' Missing inputs end the call without any message, even when silent is False.
                If app Is Nothing OrElse rng Is Nothing Then Return

                Dim ws As Worksheet
                ws = rng.Worksheet
                If ws Is Nothing Then
                    If Not silent Then
                        ShowOwnedMessage("未能获取工作表。", "增加行高", MessageBoxIcon.Warning)
                    End If
                    Return
                End If

                Dim sheetLastRow As Long = 0
                Dim sheetLastCol As Long = 0
                Try
                    ' Searching "*" backwards from A1 by rows wraps to the last cell, so the hit
                    ' is the last row holding a value or formula; the by-columns search below
                    ' gives the last used column the same way.
                    Dim lastRowCell As Range = ws.Cells.Find("*", ws.Cells(1, 1), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious)
                    If lastRowCell IsNot Nothing Then sheetLastRow = lastRowCell.Row

                    Dim lastColCell As Range = ws.Cells.Find("*", ws.Cells(1, 1), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)
                    If lastColCell IsNot Nothing Then sheetLastCol = lastColCell.Column
                Catch
                End Try

                ' Either bound left at zero, whether from an empty sheet or a failed Find, is
                ' treated as "no data".
                If sheetLastRow = 0 OrElse sheetLastCol = 0 Then
                    If Not silent Then
                        ShowOwnedMessage("工作表中没有数据，无需处理。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return
                End If

                Dim rowRange As Range = Nothing
                ' The used-extent bounds are passed in so the resolver can work out the effective
                ' block; a False result ends the command, and any message is left to the resolver.
                If Not TryResolveBeautifyTargetRange(app, ws, rng, sheetLastRow, sheetLastCol, silent, handleOverflow, rowRange) Then
                    Return
                End If

                ' The counts stay 0 if Excel refuses to report them, which simply skips the size
                ' warning below.
                Dim originalRowCount As Integer = 0
                Dim originalColCount As Integer = 0
                Try
                    originalRowCount = rowRange.Rows.Count
                Catch
                End Try
                Try
                    originalColCount = rowRange.Columns.Count
                Catch
                End Try
                If Not silent Then
                    ' For example, 6000 rows by 10 columns, or 100 rows by 250 columns, triggers
                    ' the confirmation; declining cancels before any setting is changed.
                    If originalRowCount > 5000 OrElse originalColCount > 200 Then
                        If ShowOwnedQuestion($"当前选区有效范围约 {originalRowCount} 行 x {originalColCount} 列，可能需要较长时间，是否继续？", "增加行高", MessageBoxIcon.Warning) <> DialogResult.Yes Then
                            Return
                        End If
                    End If
                End If

                Dim targetStartRow As Integer = rowRange.Row
                Dim targetEndRow As Integer = rowRange.Row + rowRange.Rows.Count - 1
                Dim targetStartCol As Integer = rowRange.Column
                Dim targetEndCol As Integer = rowRange.Column + rowRange.Columns.Count - 1
                ' startRow is clamped to at least 1 and only raises the block's first row. With
                ' startRow 3 and a selection of rows 1–10, rows 3–10 are processed; with a
                ' selection of rows 1–2 the block is empty and the command stops.
                Dim safeStartRow As Integer = Math.Max(1, startRow)

                If targetStartRow < safeStartRow Then targetStartRow = safeStartRow
                If targetStartRow > targetEndRow Then
                    If Not silent Then
                        ShowOwnedMessage($"当前选择区域没有第 {safeStartRow} 行及之后的数据。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return
                End If

                ' Columns come from the clamped row block only, so header rows above startRow do
                ' not count as data columns.
                Dim dataColumnIndexes As List(Of Integer) = GetDataColumnIndexesInRange(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol)
                If dataColumnIndexes.Count = 0 Then
                    If Not silent Then
                        ShowOwnedMessage("当前处理范围内没有可处理的数据列。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return
                End If

                ' Overflow handling inserts and merges rows, so it asks for a second confirmation
                ' that the selection is the print area.
                If handleOverflow AndAlso Not silent Then
                    If ShowOwnedQuestion("请确认当前选区为本次要处理的打印区域。是否继续？", "增加行高", MessageBoxIcon.Warning) <> DialogResult.Yes Then
                        Return
                    End If
                End If

                ' NaN and infinite deltas become 0, and negative deltas are raised to 0. For
                ' example, -2 gives no margin and 3.5 stays 3.5.
                Dim safeDelta As Double = 0.0#
                If Not Double.IsNaN(delta) AndAlso Not Double.IsInfinity(delta) Then
                    safeDelta = Math.Max(0.0#, delta)
                End If

                ' These defaults are what the Finally block restores if reading the real setting
                ' fails.
                Dim oldScreenUpdating As Boolean = True
                Dim oldEnableEvents As Boolean = True
                Dim oldDisplayAlerts As Boolean = True
                Dim oldCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
                Dim oldStatusBar As Object = Nothing

                Try
                    oldScreenUpdating = app.ScreenUpdating
                Catch
                End Try

                Try
                    oldEnableEvents = app.EnableEvents
                Catch
                End Try

                Try
                    oldDisplayAlerts = app.DisplayAlerts
                Catch
                End Try

                Try
                    oldCalculation = app.Calculation
                Catch
                End Try

                Try
                    oldStatusBar = app.StatusBar
                Catch
                End Try

                ' processedRows is only set inside the Try, so the summary reports 0 if the passes
                ' fail before the margin loop.
                Dim processedRows As Integer = 0
                ' overflowStats, the split records and both trackers are handed to the split pass
                ' and the expansion pass so they accumulate across both passes.
                Dim overflowStats As OverflowProcessingStats = Nothing
                Dim splitRecords As New List(Of BeautifyRowHeightSplitRecord)()
                Dim lineageTracker As New OverflowLineageTracker()
                Dim insertedRowTracker As New OverflowInsertedRowTracker()
                Dim progress As BeautifyProgressDialog = Nothing

                Try
                    ' The progress dialog is optional: if it cannot be created, every later update
                    ' is skipped by the Nothing checks.
                    If Not silent Then
                        Try
                            progress = New BeautifyProgressDialog()
                            progress.Show()
                            progress.UpdateStatus("准备中...", 0)
                        Catch
                        End Try
                    End If

                    ' Each setting change has its own Try so that one rejected property does not
                    ' stop the others from being switched off.
                    Try
                        app.ScreenUpdating = False
                    Catch
                    End Try

                    Try
                        app.EnableEvents = False
                    Catch
                    End Try

                    Try
                        app.DisplayAlerts = False
                    Catch
                    End Try

                    Try
                        app.Calculation = XlCalculation.xlCalculationManual
                    Catch
                    End Try

                    Try
                        app.StatusBar = "增加行高：第1步 - 准备自动换行和行高复核..."
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在准备自动换行和行高复核...", 20)
                        Catch
                        End Try
                    End If

                    ' 第 2 步：自动换行 → 第 3 步：自动调整行高 → 第 4 步：增加行高余量
                    Dim targetRange As Range = BuildTargetRange(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol)
                    ' If no range can be built for the clamped bounds, the resolved selection is
                    ' used instead.
                    If targetRange Is Nothing Then targetRange = rowRange

                    Try
                        app.StatusBar = "增加行高：第2步 - 设置自动换行..."
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在设置自动换行...", 60)
                        Catch
                        End Try
                    End If

                    Try
                        targetRange.WrapText = True
                    Catch
                    End Try

                    Try
                        app.StatusBar = "增加行高：第3步 - 自动调整行高..."
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在自动调整行高...", 75)
                        Catch
                        End Try
                    End If

                    Try
                        targetRange.Rows.AutoFit()
                    Catch
                    End Try

                    Try
                        app.StatusBar = "增加行高：第3.5步 - 复检最大行高溢出..."
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在复检最大行高溢出...", 80)
                        Catch
                        End Try
                    End If

                    ' 先复检 Excel 仍会溢出的行，避免后续行高分配阶段猜测哪些行真正需要处理。
                    ' 如果发现「最大行高仍然溢出」的行，就把溢出内容移到新行，并对所有写入新行的列补出同样的合并单元格。
                    ' 拆出来的“被拆单元格”重新获得最大行高后，仍在 Excel 原生复检阶段统一处理。
                    If handleOverflow Then
                        ' Wrapping and auto-fit have already run here, so the split pass measures
                        ' heights that Excel itself produced.
                        SplitRowsThatStillOverflowAtMaximumHeight(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol, dataColumnIndexes, safeDelta, app, progress, overflowStats, splitRecords, lineageTracker, insertedRowTracker)
                    End If

                    ' Rebuilt from the current bounds, then wrapped and auto-fitted again, so rows
                    ' inserted by the split pass get fitted heights as well.
                    targetRange = BuildTargetRange(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol)
                    If targetRange Is Nothing Then targetRange = rowRange
                    Try
                        targetRange.WrapText = True
                    Catch
                    End Try
                    Try
                        targetRange.Rows.AutoFit()
                    Catch
                    End Try

                    ' 第 3.6 步：按打印/PDF 不裁剪原则补行高。
                    ' 合并单元格下方可见溢出不仅看文本宽度，落入上方合并区的换行段必须由补偿总行高承接。
                    If handleOverflow Then
                        Try
                            app.StatusBar = "增加行高：第3.7步 - 按打印/PDF可见内容扩展行..."
                        Catch
                        End Try
                        If progress IsNot Nothing Then
                            Try
                                progress.UpdateStatus("正在按打印/PDF可见内容扩展行...", 82)
                            Catch
                            End Try
                        End If
                        ' targetEndRow is passed by reference, so rows inserted here extend the
                        ' block that the later steps process.
                        ApplyPrintVisibleContentExpansion(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol, dataColumnIndexes, safeDelta, app, progress, overflowStats, splitRecords, lineageTracker, insertedRowTracker)
                    End If

                    ' Only wrapping is reapplied here, with no AutoFit, so the heights set by the
                    ' expansion pass are not reset before compensation.
                    targetRange = BuildTargetRange(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol)
                    If targetRange Is Nothing Then targetRange = rowRange
                    Try
                        targetRange.WrapText = True
                    Catch
                    End Try

                    Try
                        app.StatusBar = "增加行高：第4步 - 增加行高余量..."
                    Catch
                    End Try

                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在增加行高余量...", 85)
                        Catch
                        End Try
                    End If

                    Try
                        app.StatusBar = "增加行高：第3.8步 - 复核打印/PDF安全行高..."
                    Catch
                    End Try
                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("正在复核打印/PDF安全行高...", 82)
                        Catch
                        End Try
                    End If
                    ' Both compensation passes run whether or not overflow handling is on; the
                    ' margin loop below adds its delta on top of their heights.
                    ApplyPrintSafeRowHeightCompensation(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol, dataColumnIndexes, app, progress, overflowStats)
                    ApplyMergedPrintSafeRowHeightCompensation(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol, dataColumnIndexes, overflowStats)

                    ' Counted from the final bounds, so rows inserted by the overflow passes are
                    ' included in the reported total.
                    Dim rowCount As Integer = Math.Max(0, targetEndRow - targetStartRow + 1)
                    processedRows = rowCount
                    For r As Integer = targetStartRow To targetEndRow
                        Try
                            If safeDelta > 0.0# Then
                                ' Each row gets its own share of the margin from
                                ' GetDistributedRowHeightDelta, capped at
                                ' MaximumExcelRowHeightPoints. For example, a row 5 points below
                                ' the cap with a share of 8 ends exactly at the cap; a share of 0
                                ' or less leaves the row untouched.
                                Dim currentRowHeightPoints As Double = CDbl(ws.Rows(r).RowHeight)
                                Dim distributedDelta As Double = GetDistributedRowHeightDelta(ws, r, dataColumnIndexes, safeDelta)
                                If distributedDelta > 0.0# Then
                                    ws.Rows(r).RowHeight = Math.Min(MaximumExcelRowHeightPoints, currentRowHeightPoints + distributedDelta)
                                End If
                            End If
                        Catch
                        End Try

                        ' rowProcessed is 1-based. The status bar and the execution-guard pulse
                        ' fire every 40 rows, and the dialog updates every 20 rows.
                        Dim rowProcessed As Integer = r - targetStartRow + 1
                        If rowProcessed Mod 40 = 0 Then
                            Try
                                app.StatusBar = $"增加行高：正在处理第 {rowProcessed}/{rowCount} 行..."
                            Catch
                            End Try

                            Try
                                AddInExecutionGuard.Pulse()
                            Catch
                            End Try
                        End If

                        If progress IsNot Nothing AndAlso rowProcessed Mod 20 = 0 AndAlso rowCount > 0 Then
                            Try
                                ' Maps loop progress into 85–95%. For example, 60 of 100 rows
                                ' gives 85 + 6 = 91.
                                Dim progressPercent As Integer = 85 + CInt(rowProcessed / rowCount * 10)
                                progress.UpdateStatus($"正在处理第 {rowProcessed}/{rowCount} 行...", progressPercent)
                            Catch
                            End Try
                        End If
                    Next

                    ' 最后按最终合并状态重建打印可见表头/分页位置，避免后续合并或插行导致表头错位。
                    If handleOverflow Then
                        ApplyPrintVisiblePageBreaks(ws, targetStartRow, targetEndRow, targetStartCol, targetEndCol)
                    End If
                Finally
                    Try
                        ' Restoring in Finally puts screen updating, events, alerts, calculation
                        ' mode and the status bar back even when a pass throws.
                        app.ScreenUpdating = oldScreenUpdating
                    Catch
                    End Try

                    Try
                        app.EnableEvents = oldEnableEvents
                    Catch
                    End Try

                    Try
                        app.DisplayAlerts = oldDisplayAlerts
                    Catch
                    End Try

                    Try
                        app.Calculation = oldCalculation
                    Catch
                    End Try

                    Try
                        app.StatusBar = oldStatusBar
                    Catch
                    End Try

                    ' The dialog is set to 100% and closed here, so it never outlives the command.
                    If progress IsNot Nothing Then
                        Try
                            progress.UpdateStatus("完成", 100)
                            AddInExecutionGuard.Pulse()
                            progress.Close()
                        Catch
                        End Try
                    End If
                End Try

                ' The split result is built even when nothing is shown, from whatever the overflow
                ' passes recorded.
                Dim splitResult As BeautifyRowHeightSplitResult = BuildSplitResult(ws, overflowStats, insertedRowTracker, splitRecords)
                If Not silent Then
                    Dim summary As New List(Of String)()
                    summary.Add("增加行高完成。")
                    summary.Add($"共处理 {processedRows} 行。")

                    ShowOwnedMessage(String.Join(vbCrLf, summary), "增加行高", MessageBoxIcon.Information)
                    If handleOverflow AndAlso splitResult IsNot Nothing Then
                        If splitResult.HasRecords Then
                        End If
                    End If
                End If

            Catch ex As Exception
                ' In silent mode errors are swallowed with no signal to the caller.
                If Not silent Then
                    ShowOwnedMessage("增加行高失败：" & ex.Message, "错误", MessageBoxIcon.Error)
                End If
            End Try
        End Sub

        '=== 增加行高 (可静默版本) ===
        Public Shared Sub ApplyBeautifyRowHeightOnRange(app As Microsoft.Office.Interop.Excel.Application, rng As Range, delta As Double, Optional silent As Boolean = False)
            ' Processes from row 1 with overflow handling off.
            ApplyBeautifyRowHeightWithOverflowHandling(app, rng, delta, 1, silent, False)
        End Sub

        ''' <summary>
        ''' Same as above, but processing starts at startRow.
        ''' </summary>
        Public Shared Sub ApplyBeautifyRowHeightOnRange(app As Microsoft.Office.Interop.Excel.Application, rng As Range, delta As Double, startRow As Integer, Optional silent As Boolean = False)
            ApplyBeautifyRowHeightWithOverflowHandling(app, rng, delta, startRow, silent, False)
        End Sub

        ''' <summary>
        ''' The only public entry point that can turn on overflow handling.
        ''' </summary>
        Public Shared Sub ApplyBeautifyRowHeightOnRange(app As Microsoft.Office.Interop.Excel.Application, rng As Range, delta As Double, startRow As Integer, silent As Boolean, handleOverflow As Boolean)
            ApplyBeautifyRowHeightWithOverflowHandling(app, rng, delta, startRow, silent, handleOverflow)
        End Sub

        ' 打印 PDF 视觉兜底：
        ' 自动列宽无法用逻辑行精确承接所有单元格时，Excel 打印/PDF 会让溢出内容落入下方可显示逻辑行。
        ' 为了避免下方内容被覆盖，必须按真实列宽测文本溢出，并扩展所有可接收溢出的普通行。
        Private Shared Sub ApplyPrintVisibleContentExpansion(ws As Worksheet, firstRow As Integer, ByRef lastRow As Integer, firstCol As Integer, lastCol As Integer, dataColumns As IList(Of Integer), safeDelta As Double, app As Microsoft.Office.Interop.Excel.Application, progress As BeautifyProgressDialog, ByRef stats As OverflowProcessingStats, splitRecords As IList(Of BeautifyRowHeightSplitRecord), lineageTracker As OverflowLineageTracker, insertedRowTracker As OverflowInsertedRowTracker)
            ' lastRow is ByRef: every inserted row increments it, so the caller's end row tracks
            ' the grown block.
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol Then Return
            If dataColumns Is Nothing OrElse dataColumns.Count = 0 Then Return

            ' Every column in the block is used for merging, while detection and measuring use
            ' only dataColumns; a merged logical row therefore spans the full width.
            Dim columns As List(Of Integer) = GetColumnIndexesInRange(firstCol, lastCol)
            If columns.Count = 0 Then Return

            ' A 1x1 bitmap supplies a Graphics object for text measuring; both are disposed when
            ' the pass ends.
            Using measureBitmap As New Bitmap(1, 1)
                Using measureGraphics As Graphics = Graphics.FromImage(measureBitmap)
                    Dim processedCounter As Integer = 0
                    Dim row As Integer = firstRow
                    ' A While loop rather than a For loop, because lastRow can grow while the loop
                    ' runs.
                    While row <= lastRow
                        ' Rows without data in the data columns, and rows that continue an
                        ' existing merge, are skipped; a merged block is measured once, from its
                        ' anchor row.
                        If Not RowHasDataInColumns(ws, row, dataColumns) Then
                            row += 1
                            Continue While
                        End If
                        If IsContinuationRowOfExistingMerge(ws, row, dataColumns) Then
                            row += 1
                            Continue While
                        End If

                        ' rowSpan is the number of sheet rows the logical row already covers,
                        ' never less than 1.
                        Dim rowSpan As Integer = Math.Max(1, GetExistingLogicalRowSpan(ws, row, dataColumns))
                        Dim requiredExtraRows As Double = 0.0#
                        Dim mergeInstructions As New List(Of OverflowMergeInstruction)()
                        ' The measured overflow and the merge instructions are read back from
                        ' requiredExtraRows and mergeInstructions; zero extra rows leaves the row
                        ' untouched.
                        CollectPrintVisibleRowRequirements(ws, row, dataColumns, measureGraphics, requiredExtraRows, mergeInstructions)

                        If requiredExtraRows > 0.0# Then
                            ' The needed span comes from the overflow, the margin and the current
                            ' total height. Page segmentation, when chosen, can only raise that
                            ' span, never lower it.
                            Dim currentRowHeight As Double = GetLogicalRowTotalHeightPoints(ws, row, rowSpan)
                            Dim measuredRowSpan As Integer = GetPrintVisibleRequiredRowSpan(requiredExtraRows, safeDelta, currentRowHeight, rowSpan)
                            Dim usePageSegments As Boolean = ShouldUsePrintVisiblePageSegments(ws, requiredExtraRows, mergeInstructions)
                            If usePageSegments Then
                                measuredRowSpan = Math.Max(measuredRowSpan, GetPrintVisiblePageSegmentRowSpan(ws, requiredExtraRows, rowSpan))
                            End If
                            Dim insertedCount As Integer = 0
                            ' Rows are inserted after the last row of the logical row. For
                            ' example, with row 10 spanning 2 rows and a measured span of 4, two
                            ' rows go in after row 11, lastRow grows by 2, rowSpan becomes 4 and
                            ' rows 10–13 are merged.
                            If measuredRowSpan > rowSpan Then
                                ' 插入的空行也承载真实单元格，会继续触发普通的自动列宽复核；下轮循环仍能按最终列宽处理更高层级溢出。
                                insertedCount = InsertContinuationRows(ws, row + rowSpan - 1, measuredRowSpan - rowSpan, lineageTracker, insertedRowTracker, GetInsertedRowAnchorColumnForMerge(mergeInstructions))
                                If insertedCount > 0 Then
                                    stats.InsertedRowCount += insertedCount
                                    ' Counts at least one split cell per expanded row, even when
                                    ' no merge instruction was collected.
                                    stats.SplitCellCount += Math.Max(1, mergeInstructions.Count)
                                    lastRow += insertedCount
                                    rowSpan += insertedCount

                                    If usePageSegments Then
                                        MergeLogicalRowCells(ws, row, columns, rowSpan)
                                        ApplyPrintVisiblePageSegments(ws, row, rowSpan, mergeInstructions, measureGraphics)
                                    Else
                                        MergeLogicalRowCells(ws, row, columns, rowSpan)
                                    End If

                                    For Each instruction As OverflowMergeInstruction In mergeInstructions
                                        AddSplitRecord(splitRecords, CreateMergeRecord(ws, row, row + rowSpan - 1, instruction))
                                    Next
                                End If
                            ElseIf rowSpan > 1 Then
                                If usePageSegments Then
                                    MergeLogicalRowCells(ws, row, columns, rowSpan)
                                    ApplyPrintVisiblePageSegments(ws, row, rowSpan, mergeInstructions, measureGraphics)
                                Else
                                    MergeLogicalRowCells(ws, row, columns, rowSpan)
                                End If
                            End If

                            ' 打印/PDF 可见内容已完成分页、合并和插行；此时才微调高度，避免被后续布局操作覆盖。
                            ' 额外空行固定/合并后，Excel 自动列宽可能再次把完整单元格内容铺开到下方空行。
                            ' 因此补完打印可见行高后还必须复核实际铺开高度，确保下方内容视觉可见。
                            Dim usedEntireRowCompensation As Boolean = insertedCount > 0
                            ' Heights are adjusted whenever rows were inserted, or when the
                            ' current total height falls short of the requirement.
                            If usedEntireRowCompensation OrElse HasPrintVisibleHeightShortfall(requiredExtraRows, currentRowHeight) Then
                                stats.PrintSafeAdjustedRowCount += ApplyPrintVisibleLogicalRowHeights(ws, row, rowSpan, requiredExtraRows, usedEntireRowCompensation)
                            End If
                        End If

                        ' Counts logical rows, not sheet rows; the total passed to the report is
                        ' recomputed each time because lastRow may have grown.
                        processedCounter += 1
                        If processedCounter Mod 20 = 0 Then
                            ReportPrintVisibleProgress(app, progress, processedCounter, Math.Max(1, lastRow - firstRow + 1))
                            Try
                                AddInExecutionGuard.Pulse()
                            Catch
                            End Try
                        End If

                        ' Jumps past the whole logical row, including any rows just inserted, so
                        ' continuation rows are never measured again as rows of their own.
                        row += Math.Max(1, rowSpan)
                    End While
                End Using
            End Using
        End Sub
    End Class
End Namespace
