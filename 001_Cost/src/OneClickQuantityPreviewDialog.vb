' Shows merged quantity rows in an editable grid so the user can fix them, reorder them, attach
' bill template items, split text into lines and then confirm, cancel or step back. Each grid
' row's Tag holds the OneClickQuantityMergedRow it displays, and _rows is rebuilt from the grid in
' display order by CommitRows before any step that relies on list positions or hands rows to
' services. LoadRows redraws the whole grid from _rows after those steps. The caller reads
' Confirmed, BackRequested and DialogResult after the dialog closes, and gets the edited rows back
' through the same list it passed in.
Imports Cost.工作表工具.一键提量

Friend Class OneClickQuantityPreviewDialog
    Inherits Form

    ''' <summary>
    ''' Holds the caller's list itself, not a copy, so CommitRows, inserts, deletes and moves change
    ''' the caller's list in place.
    ''' </summary>
    Private ReadOnly _rows As List(Of OneClickQuantityMergedRow)
    Private ReadOnly _grid As DataGridView
    ''' <summary>
    ''' Modeless picker kept here so repeated clicks reuse one window, and set back to Nothing when
    ''' that window closes.
    ''' </summary>
    Private _templatePicker As BillTemplatePickerDialog
    ''' <summary>
    ''' True only after Confirm has committed the grid, so the caller can trust _rows to match what
    ''' was on screen.
    ''' </summary>
    Friend Property Confirmed As Boolean
    Friend Property BackRequested As Boolean

    Friend Sub New(rows As List(Of OneClickQuantityMergedRow))
        ' A Nothing argument becomes an empty list, so every later call on _rows can skip a null
        ' check.
        _rows = If(rows, New List(Of OneClickQuantityMergedRow))
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "一键提量", New Size(1180, 720), New Size(920, 600), Nothing, True, True)
        Me.MinimizeBox = True
        Me.DoubleBuffered = True

        ' Three rows: the toolbar and footer take only their auto size, and the 100 percent middle
        ' row gives all remaining height to the grid.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(12, 10, 12, 12),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.Controls.Add(root)

        Dim toolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .BackColor = Color.White,
            .Padding = New Padding(0, 2, 0, 6)
        }
        Dim btnInsert = CreateToolButton("插入行", 82)
        Dim btnDelete = CreateToolButton("删除行", 82)
        Dim btnMoveUp = CreateToolButton("上移", 70)
        Dim btnMoveDown = CreateToolButton("下移", 70)
        Dim btnAutoMatch = CreateToolButton("自动匹配", 92)
        Dim btnPickTemplate = CreateToolButton("清单模板", 92)
        Dim btnLineBreak = CreateToolButton("一键换行", 92)
        AddHandler btnInsert.Click, AddressOf InsertRow
        AddHandler btnDelete.Click, AddressOf DeleteRow
        ' Lambdas pass the direction: -1 moves the current row toward the top and 1 toward the
        ' bottom.
        AddHandler btnMoveUp.Click, Sub() MoveCurrentRow(-1)
        AddHandler btnMoveDown.Click, Sub() MoveCurrentRow(1)
        AddHandler btnAutoMatch.Click, AddressOf AutoMatchTemplateRows
        AddHandler btnPickTemplate.Click, AddressOf ShowTemplatePicker
        AddHandler btnLineBreak.Click, AddressOf ApplyOneClickLineBreak
        toolbar.Controls.AddRange(New Control() {btnInsert, btnDelete, btnMoveUp, btnMoveDown, btnAutoMatch, btnPickTemplate, btnLineBreak})
        root.Controls.Add(toolbar, 0, 0)

        ' Built-in add and delete are off, so rows change only through the toolbar handlers, which
        ' keep _rows and the row Tags in step.
        _grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .Margin = New Padding(0)
        }
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_grid)
        ' Column order matters: UpdateRowFromGrid reads cells by position 0 to 6, and
        ' IsLineBreakColumn treats positions 1 and 3 as item name and feature text.
        _grid.Columns.Add("RowType", "类型")
        _grid.Columns.Add("ItemName", "项目名称")
        _grid.Columns.Add("ProjectCode", "项目编码")
        _grid.Columns.Add("FeatureText", "项目特征")
        _grid.Columns.Add("UnitText", "单位")
        _grid.Columns.Add("Quantity", "工程量")
        _grid.Columns.Add("SourceSheet", "来源表")
        ApplyGridColumnLayout()
        AddHandler _grid.CellEndEdit, AddressOf CellEndEdit
        root.Controls.Add(_grid, 0, 1)

        Dim footer As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = True,
            .BackColor = Color.White,
            .Padding = Padding.Empty
        }
        Dim btnWrite = WinFormsDialogHelper.CreateFeatureButton("写入成本模板", True)
        btnWrite.Size = New Size(116, 28)
        btnWrite.Margin = New Padding(8, 5, 0, 0)
        Dim btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnCancel.Size = New Size(88, 28)
        btnCancel.Margin = New Padding(8, 5, 0, 0)
        Dim btnBack = WinFormsDialogHelper.CreateFeatureButton("返回上一步", False)
        btnBack.Size = New Size(100, 28)
        btnBack.Margin = New Padding(8, 5, 0, 0)
        AddHandler btnWrite.Click, AddressOf Confirm
        ' Setting DialogResult closes the form when it is shown modally, and Confirmed is cleared
        ' so the caller ignores the rows.
        AddHandler btnCancel.Click, Sub()
                                        Me.Confirmed = False
                                        Me.DialogResult = DialogResult.Cancel
                                    End Sub
        ' Retry together with BackRequested lets the caller tell "go back a step" apart from a
        ' plain cancel.
        AddHandler btnBack.Click, Sub()
                                      Me.BackRequested = True
                                      Me.Confirmed = False
                                      Me.DialogResult = DialogResult.Retry
                                      Me.Close()
                                  End Sub
        ' The footer flows right to left, so the first button added sits rightmost: write, then
        ' cancel, then back.
        footer.Controls.Add(btnWrite)
        footer.Controls.Add(btnCancel)
        footer.Controls.Add(btnBack)
        root.Controls.Add(footer, 0, 2)

        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        ' Runs last because AddGridRow needs the columns already created.
        LoadRows()
    End Sub

    ''' <summary>
    ''' Gives every toolbar button the same height and an 8 pixel right gap, with only the width
    ''' varying by label.
    ''' </summary>
    Private Shared Function CreateToolButton(text As String, width As Integer) As Button
        Dim toolButton As RoundedButton = WinFormsDialogHelper.CreateFeatureButton(text, False)
        toolButton.Size = New Size(width, 28)
        toolButton.Margin = New Padding(0, 0, 8, 0)
        Return toolButton
    End Function

    ''' <summary>
    ''' Fill weights add up to 100, so each acts as a percent of the spare width; with 1000 pixels
    ''' to fill, feature text gets about 380, never below its 420 minimum.
    ''' </summary>
    Private Sub ApplyGridColumnLayout()
        If _grid.Columns.Count < 7 Then Return
        SetColumnFill("RowType", 76, 7.0F)
        SetColumnFill("ItemName", 190, 18.0F)
        SetColumnFill("ProjectCode", 120, 11.0F)
        SetColumnFill("FeatureText", 420, 38.0F)
        SetColumnFill("UnitText", 58, 5.0F)
        SetColumnFill("Quantity", 96, 9.0F)
        SetColumnFill("SourceSheet", 120, 12.0F)
        With _grid.Columns("FeatureText")
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True
        End With
        _grid.Columns("ItemName").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        _grid.Columns("UnitText").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' With wrapping on for feature text, rows grow to fit their lines, but only for displayed
        ' rows, so large lists stay cheap to lay out.
        _grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
    End Sub

    Private Sub SetColumnFill(columnName As String, minWidth As Integer, fillWeight As Single)
        If Not _grid.Columns.Contains(columnName) Then Return
        With _grid.Columns(columnName)
            .MinimumWidth = minWidth
            .FillWeight = fillWeight
        End With
    End Sub

    ''' <summary>
    ''' Clears and refills the grid from _rows, which drops the selection, so callers that care
    ''' restore focus afterwards.
    ''' </summary>
    Private Sub LoadRows()
        _grid.Rows.Clear()
        For Each row In _rows
            AddGridRow(row)
        Next
    End Sub

    Private Sub AddGridRow(row As OneClickQuantityMergedRow)
        ' Quantity is shown with up to 15 significant digits in invariant format, so 12.5 shows as
        ' "12.5" whatever the user's culture.
        Dim index As Integer = _grid.Rows.Add(New Object() {
            row.RowType, row.ItemName, row.ProjectCode, row.FeatureText, row.UnitText, row.Quantity.ToString("G15", Globalization.CultureInfo.InvariantCulture), row.SourceSheetName
        })
        ' The Tag links the grid row back to its model object, which is how edits, deletes and
        ' CommitRows find it again.
        _grid.Rows(index).Tag = row
    End Sub

    ''' <summary>
    ''' Pushes an edited cell straight into the tagged model object, so _rows stays current even
    ''' without a later CommitRows.
    ''' </summary>
    Private Sub CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        Dim row As OneClickQuantityMergedRow = TryCast(_grid.Rows(e.RowIndex).Tag, OneClickQuantityMergedRow)
        If row IsNot Nothing Then UpdateRowFromGrid(_grid.Rows(e.RowIndex), row)
    End Sub

    Private Sub InsertRow(sender As Object, e As EventArgs)
        ' Inserts after the current row, or at the end when nothing is current.
        Dim insertIndex As Integer = If(_grid.CurrentRow Is Nothing, _grid.Rows.Count, _grid.CurrentRow.Index + 1)
        Dim row As New OneClickQuantityMergedRow() With {.RowType = "分项工程"}
        ' Clamped to the list size so the list insert cannot go past the end when _rows is shorter
        ' than the grid.
        _rows.Insert(Math.Min(insertIndex, _rows.Count), row)
        _grid.Rows.Insert(insertIndex, New Object() {row.RowType, row.ItemName, row.ProjectCode, row.FeatureText, row.UnitText, row.Quantity.ToString("G15", Globalization.CultureInfo.InvariantCulture), row.SourceSheetName})
        _grid.Rows(insertIndex).Tag = row
    End Sub

    ''' <summary>
    ''' Removes the model object by reference, not by position, and then removes the grid row at the
    ''' current index.
    ''' </summary>
    Private Sub DeleteRow(sender As Object, e As EventArgs)
        If _grid.CurrentRow Is Nothing Then Return
        Dim index As Integer = _grid.CurrentRow.Index
        Dim row As OneClickQuantityMergedRow = TryCast(_grid.CurrentRow.Tag, OneClickQuantityMergedRow)
        If row IsNot Nothing Then _rows.Remove(row)
        _grid.Rows.RemoveAt(index)
    End Sub

    Private Sub MoveCurrentRow(delta As Integer)
        If _grid.CurrentRow Is Nothing Then Return
        ' Commits first, so _rows has the same order and count as the grid and the grid index also
        ' works as a list index.
        CommitRows()
        Dim oldIndex As Integer = _grid.CurrentRow.Index
        Dim newIndex As Integer = oldIndex + delta
        ' Moving the first row up or the last row down does nothing.
        If newIndex < 0 OrElse newIndex >= _rows.Count Then Return
        Dim row = _rows(oldIndex)
        _rows.RemoveAt(oldIndex)
        _rows.Insert(newIndex, row)
        ' Redraws from the reordered list, then selects the moved row and makes its first cell
        ' current so repeated clicks keep moving the same row.
        LoadRows()
        _grid.Rows(newIndex).Selected = True
        _grid.CurrentCell = _grid.Rows(newIndex).Cells(0)
    End Sub

    Private Sub ShowTemplatePicker(sender As Object, e As EventArgs)
        Try
            ' A picker that is already open is brought forward instead of opening a second one.
            If _templatePicker IsNot Nothing AndAlso Not _templatePicker.IsDisposed Then
                _templatePicker.BringToFront()
                _templatePicker.Activate()
                Return
            End If
            Dim nodes = BillTemplateStore.LoadNodes()
            _templatePicker = New BillTemplatePickerDialog(nodes)
            AddHandler _templatePicker.TemplateItemPicked, AddressOf TemplatePicked
            ' Clearing the field on close makes the next click build a fresh picker with freshly
            ' loaded nodes.
            AddHandler _templatePicker.FormClosed, Sub() _templatePicker = Nothing
            _templatePicker.Show(Me)
            _templatePicker.BringToFront()
            _templatePicker.Activate()
        Catch ex As Exception
            MessageBox.Show(Me, "打开清单模板失败：" & ex.Message, "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the grid, runs the matcher over every row, applies each picked template, then
    ''' redraws and reports counts, with a progress window shown throughout.
    ''' </summary>
    Private Sub AutoMatchTemplateRows(sender As Object, e As EventArgs)
        CommitRows()
        Dim progress As FeatureProgressDialog = Nothing
        Try
            progress = New FeatureProgressDialog("一键提量")
            progress.Show(Me)
            progress.UpdateStatus("正在加载清单模板...", 3)
            Dim templates = BillTemplateStore.LoadNodes()
            If templates Is Nothing OrElse templates.Count = 0 Then
                CloseProgress(progress)
                MessageBox.Show(Me, "清单模板为空，请先导入清单模板。", "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim matcher As New BillTemplateAutoMatchService()
            ' The callback forwards the matcher's status text and percent to the progress window
            ' while it is still open.
            Dim result = matcher.Match(_rows,
                                       templates,
                                       Sub(statusText As String, percent As Integer)
                                           If progress IsNot Nothing Then
                                               progress.UpdateStatus(statusText, percent)
                                           End If
                                       End Sub)
            ' The matched count comes from the matches actually applied, while the detail and
            ' no-match totals come from the result object, falling back to 0 when it is Nothing.
            Dim matchedCount As Integer = ApplyAutoMatchResult(result, _rows)
            LoadRows()
            CloseProgress(progress)
            MessageBox.Show(Me,
                            "自动匹配完成。" & vbCrLf &
                            "明细行：" & If(result Is Nothing, 0, result.TotalDetailRows).ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                            "已匹配：" & matchedCount.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                            "未匹配：" & If(result Is Nothing, 0, result.NoMatchCount).ToString(Globalization.CultureInfo.InvariantCulture),
                            "一键提量",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Catch ex As Exception
            ' The progress window is closed before the message box, so the warning is not hidden
            ' behind it.
            CloseProgress(progress)
            MessageBox.Show(Me, "自动匹配清单模板失败：" & ex.Message, "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Safe to run after the earlier closes, because CloseProgress sets the variable to
            ' Nothing and a second call returns at once.
            CloseProgress(progress)
        End Try
    End Sub

    ''' <summary>
    ''' ByRef lets it clear the caller's variable, which makes repeated calls harmless.
    ''' </summary>
    Private Shared Sub CloseProgress(ByRef progress As FeatureProgressDialog)
        If progress Is Nothing Then Return
        progress.Close()
        progress.Dispose()
        progress = Nothing
    End Sub

    ''' <summary>
    ''' Skips entries with no row or no selected item, and counts only the rows a template was
    ''' applied to.
    ''' </summary>
    Private Shared Function ApplyAutoMatchResult(matchResult As BillTemplateAutoMatchResult, allRows As IEnumerable(Of OneClickQuantityMergedRow)) As Integer
        If matchResult Is Nothing OrElse matchResult.Matches Is Nothing Then Return 0
        Dim matchedCount As Integer = 0
        For Each matchRow In matchResult.Matches
            If matchRow Is Nothing OrElse matchRow.Row Is Nothing OrElse matchRow.SelectedItem Is Nothing Then Continue For
            BillTemplateApplyService.ApplyTemplateToRow(matchRow.Row, matchRow.SelectedItem)
            matchedCount += 1
        Next
        If matchedCount > 0 Then
            ' Project codes are made unique across all rows, not only the matched ones, and only
            ' when at least one template was applied.
            BillTemplateApplyService.EnsureUniqueProjectCodes(allRows)
        End If
        Return matchedCount
    End Function

    Private Sub TemplatePicked(sender As Object, e As BillTemplateItemPickedEventArgs)
        ' Needs a picked item and a current row, because the template always goes onto the row the
        ' user is on.
        If e Is Nothing OrElse e.Item Is Nothing OrElse _grid.CurrentRow Is Nothing Then Return
        Dim rowIndex As Integer = _grid.CurrentRow.Index
        ' The column is remembered so focus can return to the same cell after the redraw.
        Dim columnIndex As Integer = If(_grid.CurrentCell Is Nothing, 0, _grid.CurrentCell.ColumnIndex)
        Dim row As OneClickQuantityMergedRow = TryCast(_grid.CurrentRow.Tag, OneClickQuantityMergedRow)
        If row Is Nothing Then Return
        Try
            ' Rebuilds _rows from grid order first, so LoadRows keeps the displayed order and the
            ' captured index still points at the same row.
            CommitRows()
            BillTemplateApplyService.ApplyTemplateToRow(row, e.Item)
            BillTemplateApplyService.EnsureUniqueProjectCodes(_rows)
            LoadRows()
            RestoreGridFocus(rowIndex, columnIndex)
        Catch ex As InvalidOperationException
            MessageBox.Show(Me, ex.Message, "一键提量", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the grid so the caller's list matches the screen, including edits still being typed,
    ''' before closing with OK.
    ''' </summary>
    Private Sub Confirm(sender As Object, e As EventArgs)
        CommitRows()
        Me.Confirmed = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds _rows in grid order, reusing each tagged model object so their identity is kept.
    ''' </summary>
    Private Sub CommitRows()
        _rows.Clear()
        For Each gridRow As DataGridViewRow In _grid.Rows
            Dim row As OneClickQuantityMergedRow = TryCast(gridRow.Tag, OneClickQuantityMergedRow)
            ' A grid row without a Tag gets a new model object, so it is still included.
            If row Is Nothing Then row = New OneClickQuantityMergedRow()
            UpdateRowFromGrid(gridRow, row)
            _rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Reads cells by position; a null cell gets the fallback, so an empty type cell becomes "分项工程"
    ''' and an empty quantity cell reads as "0".
    ''' </summary>
    Private Shared Sub UpdateRowFromGrid(gridRow As DataGridViewRow, row As OneClickQuantityMergedRow)
        row.RowType = SafeCell(gridRow, 0, "分项工程")
        row.ItemName = SafeCell(gridRow, 1, "")
        row.ProjectCode = SafeCell(gridRow, 2, "")
        row.FeatureText = SafeCell(gridRow, 3, "")
        row.UnitText = SafeCell(gridRow, 4, "")
        Dim quantity As Double
        ' Tries invariant format first, because that is how quantities are displayed, then the
        ' user's culture; if both fail, the old quantity is kept.
        If Double.TryParse(SafeCell(gridRow, 5, "0"), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, quantity) OrElse
           Double.TryParse(SafeCell(gridRow, 5, "0"), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, quantity) Then
            row.Quantity = quantity
        End If
        row.SourceSheetName = SafeCell(gridRow, 6, "")
    End Sub

    Private Sub SetGridRowValues(gridRow As DataGridViewRow, row As OneClickQuantityMergedRow)
        If gridRow Is Nothing OrElse row Is Nothing Then Return
        gridRow.Cells(0).Value = row.RowType
        gridRow.Cells(1).Value = row.ItemName
        gridRow.Cells(2).Value = row.ProjectCode
        gridRow.Cells(3).Value = row.FeatureText
        gridRow.Cells(4).Value = row.UnitText
        gridRow.Cells(5).Value = row.Quantity.ToString("G15", Globalization.CultureInfo.InvariantCulture)
        gridRow.Cells(6).Value = row.SourceSheetName
        gridRow.Tag = row
    End Sub

    ''' <summary>
    ''' Row indexes out of range are ignored, and the column index is clamped to 0 through 6, so -1
    ''' becomes 0 and 9 becomes 6.
    ''' </summary>
    Private Sub RestoreGridFocus(rowIndex As Integer, columnIndex As Integer)
        If rowIndex < 0 OrElse rowIndex >= _grid.Rows.Count Then Return
        Dim targetColumnIndex As Integer = Math.Max(0, Math.Min(columnIndex, _grid.Columns.Count - 1))
        _grid.ClearSelection()
        _grid.Rows(rowIndex).Selected = True
        _grid.CurrentCell = _grid.Rows(rowIndex).Cells(targetColumnIndex)
        _grid.Focus()
    End Sub

    ''' <summary>
    ''' Splits text at semicolons in the selected cells, or the current cell if none are selected,
    ''' but only in the item name and feature text columns, then copies changed rows back to their
    ''' model objects.
    ''' </summary>
    Private Sub ApplyOneClickLineBreak(sender As Object, e As EventArgs)
        If _grid.CurrentCell Is Nothing Then Return
        Dim changedRows As New HashSet(Of Integer)()
        Dim targetCells As New List(Of DataGridViewCell)()
        ' With full-row selection, a selected row gives all its cells, and the column filter below
        ' keeps only the two text columns.
        If _grid.SelectedCells IsNot Nothing AndAlso _grid.SelectedCells.Count > 0 Then
            For Each selectedCell As DataGridViewCell In _grid.SelectedCells
                If selectedCell.RowIndex >= 0 AndAlso selectedCell.ColumnIndex >= 0 Then targetCells.Add(selectedCell)
            Next
        End If
        If targetCells.Count = 0 Then targetCells.Add(_grid.CurrentCell)
        For Each cell In targetCells
            If Not IsLineBreakColumn(cell.ColumnIndex) Then Continue For
            Dim originalText As String = Convert.ToString(cell.Value)
            Dim processedText As String = BuildLineBreakText(originalText)
            If Not String.Equals(originalText, processedText, StringComparison.Ordinal) Then
                cell.Value = processedText
                changedRows.Add(cell.RowIndex)
            End If
        Next
        ' The HashSet means a row is synced once even when both of its text columns changed.
        For Each rowIndex In changedRows
            Dim row As OneClickQuantityMergedRow = TryCast(_grid.Rows(rowIndex).Tag, OneClickQuantityMergedRow)
            If row IsNot Nothing Then UpdateRowFromGrid(_grid.Rows(rowIndex), row)
        Next
    End Sub

    ''' <summary>
    ''' Position 1 is item name and 3 is feature text, matching the order the columns were added.
    ''' </summary>
    Private Shared Function IsLineBreakColumn(columnIndex As Integer) As Boolean
        Return columnIndex = 1 OrElse columnIndex = 3
    End Function

    ''' <summary>
    ''' Adds a CRLF after each full-width or ASCII semicolon; for "A；B;" it gives "A；" CRLF "B;"
    ''' CRLF, and the trailing break is then trimmed.
    ''' </summary>
    Private Shared Function BuildLineBreakText(text As String) As String
        Dim result As String = If(text, "")
        If result.Length = 0 Then Return result
        result = result.Replace("；", "；" & vbCrLf)
        result = result.Replace(";", ";" & vbCrLf)
        ' Collapsing repeated breaks makes the step repeatable: text already broken after a
        ' semicolon comes out unchanged, so it is not flagged as changed again.
        Do While result.Contains(vbCrLf & vbCrLf)
            result = result.Replace(vbCrLf & vbCrLf, vbCrLf)
        Loop
        ' Trims trailing CR and LF so a semicolon at the end does not leave an empty last line.
        Return result.TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' Returns the fallback only for a bad index or a null value; a cell holding an empty string
    ''' returns the empty string.
    ''' </summary>
    Private Shared Function SafeCell(gridRow As DataGridViewRow, index As Integer, fallback As String) As String
        If gridRow Is Nothing OrElse index < 0 OrElse index >= gridRow.Cells.Count Then Return fallback
        Dim value As Object = gridRow.Cells(index).Value
        If value Is Nothing Then Return fallback
        Return Convert.ToString(value)
    End Function

End Class
