' Merges like items in a bill-of-quantities sheet: it reads the selected Excel range into memory,
' has the user confirm in a preview, then writes the pivoted result back. Execute opens one
' modeless options dialog, and the work starts only when that dialog raises OnConfirm. The handler
' reads the chosen columns and start row, and the ApplyPivot overloads resolve the current
' selection and pass it to ApplyPivotForRange. That method validates the indices, filters the data
' rows, shows the preview, hands the confirmed data to ApplyPivotWithHierarchy, and finally offers
' to lock the list. The shared fields hold the single open options dialog and a flag that signals
' an early return from the hierarchy step.
Namespace 工作表工具.清单透视整理
    ''' <summary>
    ''' 清单同类项合并 — 动态内存数组同类项合并（带确认弹窗替代 MsgBox）。
    ''' 用户选中清单表名称、单位、工程量、综合单价、分类列、品目列、标段/区域列 → WinForms 预览 → 内存中层级排序+透视求和 → 回写。
    ''' </summary>
    Partial Public Class BillPivotUseCase

        ''' <summary>
        ''' The one open options dialog, shared across calls. Execute uses it as a single-instance
        ''' guard, progress and preview windows use it as their owner, and its FormClosed handler
        ''' resets it to Nothing.
        ''' </summary>
        Private Shared _currentDialog As BillPivotWinFormsDialog

        ''' <summary>
        ''' Reset to False just before ApplyPivotWithHierarchy and checked right after it. When it
        ''' is True, ApplyPivotForRange closes the progress form and returns without closing the
        ''' options dialog or offering to lock the list.
        ''' </summary>
        Private Shared _pivotFlowReturned As Boolean

        Private Shared Sub CloseCurrentDialog()
            ' Close is attempted only on a live form, and any exception it throws is swallowed.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                Try
                    _currentDialog.Close()
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Owns the progress window by the options dialog only when that dialog is still visible.
        ''' If the dialog is hidden or disposed, or the owned Show throws, control falls through to
        ''' a plain unowned Show.
        ''' </summary>
        Private Shared Sub ShowProgressForm(ByVal progressForm As PivotProgressDialog)
            If progressForm IsNot Nothing AndAlso Not progressForm.IsDisposed Then
                Try
                    If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed AndAlso _currentDialog.Visible Then
                        progressForm.Show(_currentDialog)
                        Return
                    End If
                Catch
                End Try
                progressForm.Show()
            End If
        End Sub

        Public Shared Sub Execute()
            Try
                ' ---- 检查是否已有透视对话框打开（单例保护）----
                If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                    _currentDialog.Activate()
                    Return
                End If

                Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

                ' ---- 显示 WinForms 对话框（非模态）----
                _currentDialog = New BillPivotWinFormsDialog()
                _currentDialog.SetExcelApp(app)
                AddHandler _currentDialog.OnConfirm, AddressOf OnWinFormsDialogConfirm
                ' Clearing the field when the dialog closes lets the next Execute build a fresh
                ' dialog instead of activating a disposed one.
                AddHandler _currentDialog.FormClosed, Sub(sender, e)
                                                          _currentDialog = Nothing
                                                      End Sub
                ' Modeless Show returns at once. The merge itself runs later, from
                ' OnWinFormsDialogConfirm.
                _currentDialog.Show()

            Catch ex As Exception
                ShowTopMostMessage($"清单同类项合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' 对话框确认：按对话框选定的透视列、工程量列、分类/分部/区域列与起始行执行透视。
        ''' </summary>
        Private Shared Sub OnWinFormsDialogConfirm(sender As Object, e As EventArgs)
            Dim dlg As BillPivotWinFormsDialog = TryCast(sender, BillPivotWinFormsDialog)
            ' Falls back to the shared dialog when the event sender is not the dialog type. If
            ' there is no dialog either, nothing runs.
            If dlg Is Nothing Then dlg = _currentDialog
            If dlg Is Nothing Then Return
            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            Dim quantityCols As New List(Of Integer)(dlg.QuantityColumnIndices)
            ' If the multi-select list is empty, a single positive QuantityColumnIndex is used
            ' instead. When neither is set, the list stays empty and ApplyPivotForRange reports
            ' that no sum column was chosen.
            If quantityCols.Count = 0 AndAlso dlg.QuantityColumnIndex > 0 Then quantityCols.Add(dlg.QuantityColumnIndex)
            ' The column lists are copied into new lists, and the dialog's values are read at this
            ' moment. The whole pivot then runs inside AddInExecutionGuard.RunWithoutUndo.
            AddInExecutionGuard.RunWithoutUndo("清单同类项合并", Sub() ApplyPivot(app, New List(Of Integer)(dlg.PivotColumnIndices), quantityCols, dlg.CategoryColumnIndex, dlg.StartRowIndex, dlg.SectionColumnIndex, dlg.AreaColumnIndex))
        End Sub


        ''' <summary>
        ''' Single-column overload: wraps the one quantity column in a list and delegates to the
        ''' list version.
        ''' </summary>
        Private Shared Sub ApplyPivot(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal pivotCols As List(Of Integer), ByVal quantityCol As Integer, ByVal categoryCol As Integer, ByVal startRowIndex As Integer, Optional ByVal sectionCol As Integer = -1, Optional ByVal areaCol As Integer = -1)
            Dim quantityCols As New List(Of Integer)
            quantityCols.Add(quantityCol)
            ApplyPivot(app, pivotCols, quantityCols, categoryCol, startRowIndex, sectionCol, areaCol)
        End Sub

        Private Shared Sub ApplyPivot(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal pivotCols As List(Of Integer), ByVal quantityCols As List(Of Integer), ByVal categoryCol As Integer, ByVal startRowIndex As Integer, Optional ByVal sectionCol As Integer = -1, Optional ByVal areaCol As Integer = -1)
            If app Is Nothing Then Return

            ' 安全获取 Excel 当前选区（Selection 可能返回 Shape 等非 Range 对象）
            Dim sel As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim rawSel As Object = Nothing
            Try
                ' Reading Selection is wrapped in Try. Any failure is treated like a selection
                ' that is not a Range, which leads to the "please select a range" message.
                rawSel = app.Selection
            Catch
                rawSel = Nothing
            End Try
            sel = TryCast(rawSel, Microsoft.Office.Interop.Excel.Range)
            If sel Is Nothing Then
                ShowTopMostMessage("请先在 Excel 中选择一个单元格区域。", "清单同类项合并", MessageBoxIcon.Information)
                Return
            End If

            ApplyPivotForRange(app, sel, pivotCols, quantityCols, categoryCol, startRowIndex, sectionCol, areaCol)
        End Sub

        ''' <summary>
        ''' Single-column overload of ApplyPivotForRange: wraps quantityCol in a one-item list.
        ''' </summary>
        Friend Shared Sub ApplyPivotForRange(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal sel As Microsoft.Office.Interop.Excel.Range, ByVal pivotCols As List(Of Integer), ByVal quantityCol As Integer, ByVal categoryCol As Integer, ByVal startRowIndex As Integer, Optional ByVal sectionCol As Integer = -1, Optional ByVal areaCol As Integer = -1)
            Dim quantityCols As New List(Of Integer)
            quantityCols.Add(quantityCol)
            ApplyPivotForRange(app, sel, pivotCols, quantityCols, categoryCol, startRowIndex, sectionCol, areaCol)
        End Sub

        Friend Shared Sub ApplyPivotForRange(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal sel As Microsoft.Office.Interop.Excel.Range, ByVal pivotCols As List(Of Integer), ByVal quantityCols As List(Of Integer), ByVal categoryCol As Integer, ByVal startRowIndex As Integer, Optional ByVal sectionCol As Integer = -1, Optional ByVal areaCol As Integer = -1)
            Dim prog As PivotProgressDialog = Nothing
            Try
                ' All indices below are 1-based positions inside the selection, not sheet column
                ' or row numbers.
                If app Is Nothing Then Return

                ' ---- 获取选区并验证 ----
                If sel Is Nothing Then
                    ShowTopMostMessage("请先在 Excel 中选择一个单元格区域。", "清单同类项合并", MessageBoxIcon.Information)
                    Return
                End If
                If pivotCols Is Nothing OrElse pivotCols.Count = 0 Then
                    ShowTopMostMessage("请至少选择一个透视列。", "清单同类项合并", MessageBoxIcon.Information)
                    Return
                End If
                ' Quantity columns are checked only after NormalizeColumnList, so the range and
                ' emptiness checks apply to the normalized list.
                quantityCols = NormalizeColumnList(quantityCols)
                If quantityCols.Count = 0 Then
                    ShowTopMostMessage("请至少选择一个工程量求和列。", "清单同类项合并", MessageBoxIcon.Information)
                    Return
                End If

                Dim rowCount As Integer = 0, colCount As Integer = 0
                Dim selectionValues As Object(,) = Nothing, selectionFormulas As Object(,) = Nothing
                Try
                    rowCount = sel.Rows.Count
                    colCount = sel.Columns.Count
                Catch
                    ShowTopMostMessage("无法读取选区大小。", "清单同类项合并", MessageBoxIcon.Warning)
                    Return
                End Try
                If rowCount < 1 OrElse colCount < 1 Then
                    ShowTopMostMessage("选区为空。", "清单同类项合并", MessageBoxIcon.Warning)
                    Return
                End If
                ' startRowIndex must lie inside the selection. With a 20-row selection, 1 to 20
                ' pass and 21 is rejected.
                If startRowIndex < 1 OrElse startRowIndex > rowCount Then
                    ShowTopMostMessage($"起始行 {startRowIndex} 超出选区行范围(1~{rowCount})。", "清单同类项合并", MessageBoxIcon.Warning)
                    Return
                End If
                For Each pc As Integer In pivotCols
                    If pc < 1 OrElse pc > colCount Then
                        ShowTopMostMessage($"透视列索引 {pc} 超出选区列范围(1~{colCount})。", "清单同类项合并", MessageBoxIcon.Warning)
                        Return
                    End If
                Next
                For Each qc As Integer In quantityCols
                    If qc < 1 OrElse qc > colCount Then
                        ShowTopMostMessage($"工程量列索引 {qc} 超出选区列范围(1~{colCount})。", "清单同类项合并", MessageBoxIcon.Warning)
                        Return
                    End If
                Next
                ' Category and area columns are optional: values of 0 or less skip their range
                ' check and mean "not used".
                If categoryCol > 0 Then
                    If categoryCol < 1 OrElse categoryCol > colCount Then
                        ShowTopMostMessage($"分类列索引 {categoryCol} 超出选区列范围(1~{colCount})。", "清单同类项合并", MessageBoxIcon.Warning)
                        Return
                    End If
                End If
                If areaCol > 0 Then
                    If areaCol < 1 OrElse areaCol > colCount Then
                        ShowTopMostMessage($"标段/区域列索引 {areaCol} 超出选区列范围(1~{colCount})。", "清单同类项合并", MessageBoxIcon.Warning)
                        Return
                    End If
                End If

                ' ---- 显示进度窗体 ----
                prog = New PivotProgressDialog()
                ShowProgressForm(prog)
                prog.Activate()
                prog.UpdateStatus("正在读取选区数据...", 5)
                ' DoEvents lets the progress form repaint between steps, since all work runs on
                ' the UI thread.
                Application.DoEvents()
                AddInExecutionGuard.Pulse()

                ' ---- 读取选区值与公式 ----
                Try
                    ' For a single cell, Value2 and FormulaR1C1 return a scalar, not an array. The
                    ' scalar is wrapped in a (1,1) array so that later code can always index
                    ' values(row, col) from 1.
                    If rowCount = 1 AndAlso colCount = 1 Then
                        Dim cellVal As Object = sel.Value2
                        selectionValues = New Object(1, 1) {}
                        selectionValues(1, 1) = cellVal
                        selectionFormulas = New Object(1, 1) {}
                        selectionFormulas(1, 1) = sel.FormulaR1C1
                    Else
                        selectionValues = TryCast(sel.Value2, Object(,))
                        selectionFormulas = TryCast(sel.FormulaR1C1, Object(,))
                    End If
                Catch
                    selectionValues = Nothing
                    selectionFormulas = Nothing
                End Try
                If selectionValues Is Nothing Then
                    Try
                        If prog IsNot Nothing Then prog.Close()
                    Catch
                    End Try
                    prog = Nothing
                    ShowTopMostMessage("无法读取选区数据。", "清单同类项合并", MessageBoxIcon.Warning)
                    Return
                End If
                ' If formulas could not be read, an empty array of the same shape stands in, so
                ' formula indexing below still stays in bounds.
                If selectionFormulas Is Nothing Then selectionFormulas = New Object(rowCount, colCount) {}

                ' ---- 标题行（1-based，第一维行号，第二维列号）----
                prog.UpdateStatus("正在分析列标题...", 12)
                Application.DoEvents()
                AddInExecutionGuard.Pulse()

                ' Headers come only from selection row 1, and only when the data starts below it.
                ' Otherwise every entry stays Nothing. Index 0 is unused.
                Dim cellHeaders(colCount) As String
                If startRowIndex > 1 Then
                    For c As Integer = 1 To colCount
                        Try
                            Dim hdr As Object = selectionValues(1, c)
                            cellHeaders(c) = If(hdr Is Nothing, "", hdr.ToString().Trim())
                        Catch
                            cellHeaders(c) = ""
                        End Try
                    Next
                End If

                ' ---- 过滤仅包含有效数据的行 ----
                prog.UpdateStatus("正在过滤有效数据行...", 18)
                Application.DoEvents()
                AddInExecutionGuard.Pulse()

                Dim rowHasData As Boolean = False
                ' A row counts as data when at least one of these check columns holds non-blank
                ' text. Rows blank in all of them are dropped.
                Dim dataCheckCols As List(Of Integer) = BuildDataCheckColumns(pivotCols, quantityCols, categoryCol, sectionCol, areaCol)
                Dim dataRows As New List(Of Integer)
                For r As Integer = startRowIndex To rowCount
                    rowHasData = False
                    For Each c As Integer In dataCheckCols
                        If selectionValues(r, c) IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectionValues(r, c).ToString()) Then rowHasData = True : Exit For
                    Next
                    If rowHasData Then dataRows.Add(r)
                Next
                If dataRows.Count = 0 Then
                    Try
                        If prog IsNot Nothing Then prog.Close()
                    Catch
                    End Try
                    prog = Nothing
                    ShowTopMostMessage("起始行之后没有有效数据行。", "清单同类项合并", MessageBoxIcon.Warning)
                    Return
                End If

                ' The arrays are compacted whenever any row was skipped, which includes the header
                ' rows above startRowIndex. Example: startRowIndex 3, 10 rows, rows 5 and 9 blank
                ' gives dataRows {3,4,6,7,8,10}, and rows 1 to 6 of the new arrays hold those
                ' rows. After this step, row 1 is the first data row and the headers survive only
                ' in cellHeaders.
                If dataRows.Count < rowCount Then
                    prog.UpdateStatus("正在整理有效数据...", 24)
                    Application.DoEvents()
                    AddInExecutionGuard.Pulse()
                    Dim filteredVals(dataRows.Count, colCount) As Object
                    Dim filteredForms(dataRows.Count, colCount) As Object
                    For i As Integer = 0 To dataRows.Count - 1
                        Dim srcRow As Integer = dataRows(i)
                        For c As Integer = 1 To colCount
                            filteredVals(i + 1, c) = selectionValues(srcRow, c)
                            filteredForms(i + 1, c) = selectionFormulas(srcRow, c)
                        Next
                    Next
                    selectionValues = filteredVals
                    selectionFormulas = filteredForms
                    rowCount = dataRows.Count
                End If

                prog.UpdateStatus("正在准备预览确认...", 30)
                Application.DoEvents()
                ' ---- 关闭进度窗体 ----
                Try
                    ' The progress form closes before the preview opens, so it does not sit above
                    ' the modal preview.
                    prog.Close()
                Catch
                End Try
                prog = Nothing

                ' The Using block spans the rest of the flow. The preview is disposed on every
                ' exit, including the early Returns and exceptions.
                Using previewDialog As New BillPivotPreviewDialog(selectionValues, rowCount, colCount, pivotCols, quantityCols, categoryCol, sectionCol, cellHeaders, areaCol)
                Dim parentDialog As BillPivotWinFormsDialog = _currentDialog
                Dim previewOwner As IWin32Window = Nothing
                If parentDialog IsNot Nothing AndAlso Not parentDialog.IsDisposed Then
                    previewOwner = parentDialog
                    Dim progressBounds As Rectangle = parentDialog.Bounds
                    Dim workingArea As Rectangle = Screen.FromControl(parentDialog).WorkingArea
                    previewDialog.StartPosition = FormStartPosition.Manual
                    ' Places the preview 12 px to the right of the options dialog. Example: dialog
                    ' Right 800 gives left 812. If a 600-wide preview would then pass the
                    ' working-area edge, it moves to 12 px left of the dialog instead, clamped to
                    ' the screen's left edge.
                    Dim previewLeft As Integer = progressBounds.Right + 12
                    If previewLeft + previewDialog.Width > workingArea.Right Then
                        previewLeft = Math.Max(workingArea.Left, progressBounds.Left - previewDialog.Width - 12)
                    End If
                    ' The top aligns with the dialog but is clamped, so the whole preview stays
                    ' within the working area vertically.
                    Dim previewTop As Integer = Math.Max(workingArea.Top, Math.Min(progressBounds.Top, workingArea.Bottom - previewDialog.Height))
                    previewDialog.Location = New Point(previewLeft, previewTop)
                End If
                Dim previewResult As DialogResult = If(previewOwner IsNot Nothing, previewDialog.ShowDialog(previewOwner), previewDialog.ShowDialog())
                ' Anything but OK together with Confirmed ends the flow. The sheet is not written,
                ' and the options dialog stays open.
                If previewResult <> DialogResult.OK OrElse Not previewDialog.Confirmed Then Return

                ' Formulas are rebuilt from the filtered array using the preview's SourceRows.
                ' This happens before values and row count are replaced by the preview's own data.
                selectionFormulas = RebuildPreviewFormulas(selectionFormulas, previewDialog.SourceRows, colCount)

                selectionValues = previewDialog.Values
                rowCount = previewDialog.RowCount

                prog = New PivotProgressDialog()
                ShowProgressForm(prog)
                prog.Activate()
                prog.UpdateStatus("正在处理层级数据...", 10)
                Application.DoEvents()
                AddInExecutionGuard.Pulse()

                _pivotFlowReturned = False
                ' The original selection range is passed along together with the preview's row
                ' types, output columns and hierarchy display target column.
                ApplyPivotWithHierarchy(app, sel, selectionValues, selectionFormulas, rowCount, colCount, pivotCols, quantityCols, categoryCol, sectionCol, previewDialog.RowTypes, cellHeaders, prog, previewDialog.OutputColumns, areaCol, previewDialog.HierarchyDisplayTargetColumn)
                If _pivotFlowReturned Then
                    If prog IsNot Nothing Then prog.Close()
                    prog = Nothing
                    Return
                End If

                ' The options dialog closes only after a full run. Its FormClosed handler then
                ' clears _currentDialog.
                If parentDialog IsNot Nothing AndAlso Not parentDialog.IsDisposed Then
                    Try
                        parentDialog.Close()
                    Catch
                    End Try
                End If

                ' ---- 透视完成后关闭进度窗体并询问是否锁定清单 ----
                If prog IsNot Nothing Then prog.Close()
                prog = Nothing
                ' Locking is offered only after a completed pivot. Any exception from the lock
                ' module is swallowed, so it cannot turn a finished merge into an error message.
                If ShowTopMostQuestion("透视整理已完成，是否锁定清单防止误编辑？", "锁定清单", MessageBoxIcon.Question) = DialogResult.Yes Then
                    Try
                        Cost.零星工具箱.锁定清单.LockListModule.Execute()
                    Catch
                    End Try
                End If
                End Using
            Catch ex As Exception
                ' ---- 发生异常时关闭可能已打开的进度窗体 ----
                Try
                    ' Any exception in the flow closes a progress form that may still be open,
                    ' then reports the error message to the user.
                    If prog IsNot Nothing Then prog.Close()
                Catch
                End Try
                ShowTopMostMessage($"清单同类项合并失败：{ex.Message}", "错误", MessageBoxIcon.Error)
            End Try
        End Sub

    End Class

End Namespace
