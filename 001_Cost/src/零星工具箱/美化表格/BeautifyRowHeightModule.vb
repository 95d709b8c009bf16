' Lets the user open one row-height dialog, then resolves which cells to work on and splits text
' that overflows its cells across inserted, merged rows. Execute keeps at most one live dialog in
' the shared _currentDialog field and runs ApplyBeautifyRowHeight through
' AddInExecutionGuard.RunWithoutUndo when the dialog confirms. The message helpers parent their
' boxes to that dialog while it is visible and otherwise use the top-most helper. Target
' resolution either trims a single-area selection to its data bounds (overflow handling) or
' intersects the selection with the block from A1 to the last used cell.
' SplitOverflowingCellsInRange walks that target row by row and grows the caller's last row as
' rows are inserted.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格

    ''' <summary>
    ''' 增加行高模块：美化选区行高。
    ''' </summary>
    Partial Public Class BeautifyRowHeightModule
        ''' <summary>
        ''' Sizing limits and paddings for row-height work; the names mark points, pixels, ratios
        ''' and multipliers, and none of them is read by the code in this file.
        ''' </summary>
        Private Const MaximumExcelRowHeightPoints As Double = 409.5
        Private Const SafeCellFillRatio As Double = 0.92
        Private Const CellHorizontalPaddingPoints As Double = 6
        Private Const CellVerticalPaddingPoints As Double = 4
        Private Const PrintSafeCellHorizontalPaddingPoints As Double = 12
        Private Const PrintSafeCellVerticalPaddingPoints As Double = 8
        Private Const PrintSafeBaseHeightMultiplier As Double = 1.06
        Private Const PrintSafeMaximumHeightMultiplier As Double = 1.28
        Private Const PrintSafeMinimumExtraHeightPoints As Double = 6
        Private Const PrintSafeNarrowColumnWidthPoints As Double = 70
        Private Const PrintSafeMediumColumnWidthPoints As Double = 140
        Private Const PrintSafeManyWrappedLinesThreshold As Double = 6
        Private Const PrintSafeOverflowFillRatio As Double = 0.9
        Private Const MinimumSafeTextHeightPoints As Double = 36
        Private Const SplitBoundarySearchWindow As Integer = 18
        Private Const MaximumTextMeasureHeightPixels As Integer = 200000
        ''' <summary>
        ''' The only open dialog, if any: Execute sets it, the FormClosed handler clears it, and
        ''' both message helpers use it as the owner window.
        ''' </summary>
        Private Shared _currentDialog As BeautifyRowHeightWinFormsDialog
        ''' <summary>
        ''' Extra margins, ratios and tolerances for the print-visible sizing; like the constants
        ''' above, they are not read in this file.
        ''' </summary>
        Private Const PrintVisibleHorizontalPaddingPoints As Double = 16
        Private Const PrintVisibleVerticalPaddingPoints As Double = 12
        Private Const PrintVisibleMinimumExtraHeightPoints As Double = 8
        Private Const PrintVisibleFinalSlackPoints As Double = 6
        Private Const PrintVisiblePerRowReservePoints As Double = 6
        Private Const PrintVisibleRowFillRatio As Double = 0.94
        Private Const PrintVisibleLineHeightMultiplier As Double = 1.06
        Private Const PrintVisibleBaseSafetyMultiplier As Double = 1.08
        Private Const PrintVisibleMaximumSafetyMultiplier As Double = 1.35
        Private Const PrintVisibleNarrowWidthPoints As Double = 90
        Private Const PrintVisibleVeryNarrowWidthPoints As Double = 58
        Private Const PrintVisibleRowHeightTolerancePoints As Double = 1
        Private Const PrintVisibleExpansionTolerancePoints As Double = 2
        Private Const PrintVisibleExpansionToleranceRatio As Double = 0.01
        Private Const PrintVisiblePageSegmentFillRatio As Double = 0.42
        Private Const PrintVisiblePageSegmentMinimumHeightPoints As Double = 180
        Private Const PrintVisiblePageSegmentMaximumHeightPoints As Double = 300

        ''' <summary>
        ''' Tries the open dialog as owner first and falls back to a top-most box, so a message is
        ''' always shown even when the dialog is gone, hidden or the owned call throws.
        ''' </summary>
        Private Shared Sub ShowOwnedMessage(text As String, caption As String, icon As MessageBoxIcon)
            Dim owner As IWin32Window = Nothing
            Try
                ' Only a dialog that exists, is not disposed and is visible becomes the owner;
                ' activating it first brings it forward so the box does not open behind Excel.
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed AndAlso _currentDialog.Visible Then
                    owner = _currentDialog
                    Try
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
            End Try

            If owner IsNot Nothing Then
                Try
                    MessageBox.Show(owner, text, caption, MessageBoxButtons.OK, icon)
                    ' Leaving here keeps the top-most fallback from showing the same message a
                    ' second time.
                    Exit Sub
                Catch
                End Try
            End If

            WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.OK, icon)
        End Sub

        ''' <summary>
        ''' Same owner choice as ShowOwnedMessage, but with Yes/No; if the owned box throws, the
        ''' fallback asks again and its answer is the one returned.
        ''' </summary>
        Private Shared Function ShowOwnedQuestion(text As String, caption As String, icon As MessageBoxIcon) As DialogResult
            Dim owner As IWin32Window = Nothing
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed AndAlso _currentDialog.Visible Then
                    owner = _currentDialog
                    Try
                        _currentDialog.Activate()
                    Catch
                    End Try
                End If
            Catch
            End Try

            If owner IsNot Nothing Then
                Try
                    Return MessageBox.Show(owner, text, caption, MessageBoxButtons.YesNo, icon)
                Catch
                End Try
            End If

            Return WinFormsDialogHelper.ShowTopMostMessage(text, caption, MessageBoxButtons.YesNo, icon)
        End Function

        ''' <summary>
        ''' Keeps a single modeless dialog: a second call only activates the existing one, and
        ''' otherwise a new one is built, wired up and shown without blocking Excel.
        ''' </summary>
        Public Shared Sub Execute()
            Try
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Exit Sub
                End If

                Dim app As Excel.Application = Globals.ThisAddIn.Application

                _currentDialog = New BeautifyRowHeightWinFormsDialog()
                _currentDialog.SetExcelApp(app)

                ' Options are read when confirm fires, so each confirm uses whatever the dialog
                ' holds at that moment, and the work runs inside RunWithoutUndo under the given
                ' label.
                AddHandler _currentDialog.OnConfirm, Sub(s, e2)
                                                         Try
                                                             Dim addIn As AddInRuntimeState = AddInRuntimeState.Current
                                                         Catch
                                                         End Try
                                                         Dim o As BeautifyRowHeightOptions = _currentDialog.Options
                                                         AddInExecutionGuard.RunWithoutUndo("增加行高", Sub() ApplyBeautifyRowHeight(app, o.IncrementValue, o.StartRow, False, o.HandleOverflow))
                                                     End Sub

                ' Clearing the field lets the next Execute build a fresh dialog instead of
                ' activating a closed one.
                AddHandler _currentDialog.FormClosed, Sub(sender, e2)
                                                          _currentDialog = Nothing
                                                      End Sub

                _currentDialog.Show()
            Catch ex As Exception
                ' Any failure while building or showing the dialog is reported with its exception
                ' message.
                ShowOwnedMessage($"增加行高失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' On True, targetRng holds the cells to process; on False it is Nothing, except for the
        ''' null-argument exit, where it keeps the selection. silent suppresses the information
        ''' messages.
        ''' </summary>
        Private Shared Function TryResolveBeautifyTargetRange(app As Excel.Application, ws As Excel.Worksheet, selectedRng As Excel.Range, realLastRow As Long, realLastCol As Long, silent As Boolean, handleOverflow As Boolean, ByRef targetRng As Excel.Range) As Boolean
            ' The target defaults to the whole selection. Without overflow handling, it is
            ' replaced by the intersection with the used block, or cleared when they do not meet.
            targetRng = selectedRng
            If ws Is Nothing OrElse selectedRng Is Nothing Then
                Return False
            End If

            ' With overflow handling the used block is ignored and the selection is trimmed to its
            ' own data, e.g. a selection of A1:F50 with content only in B3 and D20 becomes B3:D20.
            If handleOverflow Then
                ' If Areas cannot be read, the selection is treated as one area.
                Dim areaCount As Integer = 1
                Try
                    areaCount = selectedRng.Areas.Count
                Catch
                    areaCount = 1
                End Try

                ' Multi-area selections are refused because one bounding rectangle cannot stand
                ' for several separate areas.
                If areaCount <> 1 Then
                    targetRng = Nothing
                    If Not silent Then
                        ShowOwnedMessage("请框选一个连续的打印/PDF区域后再执行增加行高。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return False
                ElseIf TryResolveDataRangeWithinSelection(ws, selectedRng, targetRng) Then
                    Return True
                Else
                    targetRng = Nothing
                    If Not silent Then
                        ShowOwnedMessage("当前框选区域内没有可处理的数据。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return False
                End If
            End If

            ' The used block runs from A1 to (realLastRow, realLastCol), e.g. 100 and 8 give
            ' A1:H100. If it cannot be built, the whole selection stays as the target.
            Dim usedRng As Excel.Range = Nothing
            Try
                usedRng = ws.Range(ws.Cells(1, 1), ws.Cells(realLastRow, realLastCol))
            Catch
            End Try

            Try
                If usedRng IsNot Nothing Then
                    ' Intersect gives Nothing when the two ranges do not overlap, which clears the
                    ' target and leads to the message below.
                    Dim intersectRng As Excel.Range = app.Intersect(selectedRng, usedRng)
                    If intersectRng IsNot Nothing Then
                        targetRng = intersectRng
                    Else
                        targetRng = Nothing
                    End If
                End If
            Catch
            End Try

            If targetRng Is Nothing AndAlso Not silent Then
                ShowOwnedMessage("当前选区不在有效数据区域内。", "增加行高", MessageBoxIcon.Information)
            End If
            Return targetRng IsNot Nothing
        End Function

        ''' <summary>
        ''' Four wildcard Find calls over formulas give the top row (by rows, forward), bottom row
        ''' (by rows, backward), left column (by columns, forward) and right column (by columns,
        ''' backward) of content. Data in B3 and D20 gives rows 3 and 20 and columns 2 and 4, so
        ''' B3:D20. The box can include empty cells between them.
        ''' </summary>
        Private Shared Function TryResolveDataRangeWithinSelection(ws As Excel.Worksheet, selectedRng As Excel.Range, ByRef dataRng As Excel.Range) As Boolean
            dataRng = Nothing
            If ws Is Nothing OrElse selectedRng Is Nothing Then
                Return False
            End If

            Dim firstRowCell As Excel.Range = Nothing
            Dim lastRowCell As Excel.Range = Nothing
            Dim firstColCell As Excel.Range = Nothing
            Dim lastColCell As Excel.Range = Nothing

            Try
                firstRowCell = selectedRng.Find(What:="*", LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlNext)
            Catch
                firstRowCell = Nothing
            End Try

            Try
                lastRowCell = selectedRng.Find(What:="*", LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            Catch
                lastRowCell = Nothing
            End Try

            Try
                firstColCell = selectedRng.Find(What:="*", LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlNext)
            Catch
                firstColCell = Nothing
            End Try

            Try
                lastColCell = selectedRng.Find(What:="*", LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            Catch
                lastColCell = Nothing
            End Try

            ' If any search finds nothing, the selection has no content and no range is returned.
            If firstRowCell Is Nothing OrElse lastRowCell Is Nothing OrElse firstColCell Is Nothing OrElse lastColCell Is Nothing Then
                Return False
            End If

            Try
                dataRng = ws.Range(ws.Cells(firstRowCell.Row, firstColCell.Column), ws.Cells(lastRowCell.Row, lastColCell.Column))
                Return dataRng IsNot Nothing
            Catch
                dataRng = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Bounds are 1-based and must be ordered; invalid bounds or a failing range call return
        ''' Nothing instead of throwing.
        ''' </summary>
        Private Shared Function BuildTargetRange(ws As Excel.Worksheet, firstRow As Integer, lastRow As Integer, firstCol As Integer, lastCol As Integer) As Excel.Range
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol Then
                Return Nothing
            End If

            Try
                Return ws.Range(ws.Cells(firstRow, firstCol), ws.Cells(lastRow, lastCol))
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs one Find per column, so the cost grows with column count. The result lists, in
        ''' ascending order, the columns holding any content between firstRow and lastRow, and is
        ''' empty for invalid bounds.
        ''' </summary>
        Private Shared Function GetDataColumnIndexesInRange(ws As Excel.Worksheet, firstRow As Integer, lastRow As Integer, firstCol As Integer, lastCol As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)()
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol Then
                Return result
            End If

            For col As Integer = firstCol To lastCol
                Dim columnRng As Excel.Range = Nothing
                Try
                    columnRng = ws.Range(ws.Cells(firstRow, col), ws.Cells(lastRow, col))
                Catch
                    columnRng = Nothing
                End Try

                If columnRng IsNot Nothing Then
                    Dim foundCell As Excel.Range = Nothing
                    Try
                        foundCell = columnRng.Find(What:="*", LookIn:=Excel.XlFindLookIn.xlFormulas, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlNext)
                    Catch
                        foundCell = Nothing
                    End Try

                    If foundCell IsNot Nothing Then
                        result.Add(col)
                    End If
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' A formula counts even if its result is blank, a string counts only if it has
        ''' non-whitespace characters, and any other non-null value, such as a number or boolean,
        ''' counts as content.
        ''' </summary>
        Private Shared Function CellHasAnyContent(cell As Excel.Range) As Boolean
            If cell Is Nothing Then
                Return False
            End If

            Try
                ' If HasFormula cannot be read, the check falls through to the value test rather
                ' than failing.
                If Convert.ToBoolean(cell.HasFormula) Then
                    Return True
                End If
            Catch
            End Try

            Try
                Dim value As Object = cell.Value2
                If value Is Nothing Then
                    Return False
                End If
                Dim text As String = TryCast(value, String)
                If text IsNot Nothing Then
                    Return text.Trim().Length > 0
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stops at the first data column with content; non-positive column indexes are skipped,
        ''' and an empty or missing list means no data.
        ''' </summary>
        Private Shared Function RowHasDataInColumns(ws As Excel.Worksheet, rowIndex As Integer, dataColumns As IList(Of Integer)) As Boolean
            If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then
                Return False
            End If

            For Each col As Integer In dataColumns
                If col > 0 Then
                    Dim cell As Excel.Range = Nothing
                    Try
                        cell = TryCast(ws.Cells(rowIndex, col), Excel.Range)
                    Catch
                        cell = Nothing
                    End Try

                    If CellHasAnyContent(cell) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' lastRow is ByRef so that, after continuation rows are inserted, the caller's bound still
        ''' covers the shifted data. Each row that has data builds one merge instruction per
        ''' overflowing data column; rows with no data are skipped one at a time.
        ''' </summary>
        Private Shared Sub SplitOverflowingCellsInRange(ws As Excel.Worksheet, firstRow As Integer, ByRef lastRow As Integer, firstCol As Integer, lastCol As Integer, dataColumns As IList(Of Integer), safeDelta As Double, app As Excel.Application, progress As BeautifyProgressDialog, ByRef stats As OverflowProcessingStats, splitRecords As IList(Of BeautifyRowHeightSplitRecord), lineageTracker As OverflowLineageTracker, insertedRowTracker As OverflowInsertedRowTracker)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then
                Exit Sub
            End If

            Dim rowIndex As Integer = firstRow
            Dim checkedRowCount As Integer = 0
            While rowIndex <= lastRow
                If Not RowHasDataInColumns(ws, rowIndex, dataColumns) Then
                    rowIndex += 1
                Else
                    Dim mergeInstructions As New List(Of OverflowMergeInstruction)()
                    ' A fresh key set is made for each row and shared by all of that row's column
                    ' checks.
                    Dim processedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                    For Each col As Integer In dataColumns
                        Dim cell As Excel.Range = Nothing
                        Try
                            cell = TryCast(ws.Cells(rowIndex, col), Excel.Range)
                        Catch
                            cell = Nothing
                        End Try

                        If cell IsNot Nothing Then
                            Dim instruction As OverflowMergeInstruction = Nothing
                            Dim evaluation As OverflowCellEvaluation = OverflowCellEvaluation.None
                            If TryBuildOverflowMergeInstruction(cell, safeDelta, instruction, evaluation, processedKeys, False) Then
                                mergeInstructions.Add(instruction)
                            Else
                                ' Cells that yield no instruction still have their evaluation
                                ' outcome counted in stats.
                                RecordOverflowCellEvaluation(stats, evaluation)
                            End If
                        End If
                    Next

                    If mergeInstructions.Count > 0 Then
                        ' The row's current logical span (at least 1), its total height over that
                        ' span and the span its overflowing text needs decide whether rows must be
                        ' added.
                        Dim rowSpan As Integer = Math.Max(1, GetExistingLogicalRowSpan(ws, rowIndex, dataColumns))
                        Dim totalHeight As Double = GetLogicalRowTotalHeightPoints(ws, rowIndex, rowSpan)
                        Dim requiredSpan As Integer = GetRequiredRowSpanForCurrentCapacity(mergeInstructions, safeDelta, totalHeight, rowSpan)
                        Dim insertedCount As Integer = 0
                        ' E.g. span 1 needing 3: two rows are inserted below the span, lastRow
                        ' grows by 2 and the span becomes 1 plus the number actually inserted,
                        ' which may be fewer than asked.
                        If requiredSpan > rowSpan Then
                            insertedCount = InsertContinuationRows(ws, rowIndex + rowSpan - 1, requiredSpan - rowSpan, lineageTracker, insertedRowTracker, GetInsertedRowAnchorColumnForMerge(mergeInstructions))
                            stats.InsertedRowCount += insertedCount
                            lastRow += insertedCount
                            rowSpan += insertedCount
                            ' The merge covers every column from firstCol to lastCol, not only the
                            ' data columns, so the whole logical row stays one block.
                            MergeLogicalRowCells(ws, rowIndex, GetColumnIndexesInRange(firstCol, lastCol), rowSpan)
                            For Each mergeInstruction As OverflowMergeInstruction In mergeInstructions
                                ' Each instruction gets one record spanning rowIndex to the new
                                ' last row of the block, and each adds one to SplitCellCount.
                                AddSplitRecord(splitRecords, CreateMergeRecord(ws, rowIndex, rowIndex + rowSpan - 1, mergeInstruction))
                                stats.SplitCellCount += 1
                            Next
                        ElseIf rowSpan > 1 Then
                            MergeLogicalRowCells(ws, rowIndex, GetColumnIndexesInRange(firstCol, lastCol), rowSpan)
                        End If
                    End If

                    ' Only rows with data are counted, and every tenth one updates the status bar
                    ' and progress and pulses the guard; failures there are ignored so they cannot
                    ' stop the scan.
                    checkedRowCount += 1
                    If checkedRowCount Mod 10 = 0 Then
                        Try
                            If app IsNot Nothing Then
                                app.StatusBar = String.Format("增加行高：正在识别并合并超长文本，第 {0} / {1} 行...", checkedRowCount, Math.Max(1, lastRow - firstRow + 1))
                            End If
                        Catch
                        End Try

                        If progress IsNot Nothing Then
                            Try
                                ' The percent is kept within 20 to 60: 30 rows checked out of 120
                                ' gives 30/120*40 = 10, so 30. The total uses the current lastRow,
                                ' which grows as rows are inserted.
                                Dim percent As Integer = 20 + Math.Min(40, CInt(checkedRowCount / Math.Max(1, lastRow - firstRow + 1) * 40))
                                progress.UpdateStatus(String.Format("正在识别并合并超长文本... 已检查 {0} 行", checkedRowCount), percent)
                            Catch
                            End Try
                        End If

                        Try
                            AddInExecutionGuard.Pulse()
                        Catch
                        End Try
                    End If

                    ' The span is read again after any merge, so a block just grown from row 5 to
                    ' rows 5–7 moves the scan to row 8 without checking its inserted rows again.
                    rowIndex += Math.Max(1, GetExistingLogicalRowSpan(ws, rowIndex, dataColumns))
                End If
            End While
        End Sub
    End Class
End Namespace
