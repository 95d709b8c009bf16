' Lets the user decide, for each row that has no code, whether it joins the code above it as a
' continuation row. It edits the caller's AmbiguousRowInfo objects in place. Each grid row keeps
' its AmbiguousRowInfo in Tag. OK copies the checkbox values back onto those objects, raises
' OnConfirm and closes, so handlers read the updated IsOverflow values from the list they passed
' in. Double-clicking a row activates the worksheet and selects that row's cell in the code
' column.
Imports Cost.零星工具箱.按编码创建分级

Friend Class BillGroupByCodeAmbiguousRowConfirmDialog
    Inherits Form

    Private ReadOnly _rows As List(Of AmbiguousRowInfo)
    Private ReadOnly _app As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly _ws As Microsoft.Office.Interop.Excel.Worksheet
    Private ReadOnly _codeColumnIndex As Integer
    Private _grid As DataGridView

    ''' <summary>
    ''' Raised only from the OK button. Cancel closes without raising it and without touching any
    ''' item, so the caller's objects keep their original IsOverflow values.
    ''' </summary>
    Public Event OnConfirm As EventHandler

    Public Sub New(rows As List(Of AmbiguousRowInfo), app As Microsoft.Office.Interop.Excel.Application,
                   ws As Microsoft.Office.Interop.Excel.Worksheet, codeColumnIndex As Integer)
        ' A Nothing list becomes an empty one, so LoadRows and Ok_Click need no null checks. A
        ' list passed in is kept as the same reference, which is how Ok_Click's edits reach the
        ' caller.
        _rows = If(rows, New List(Of AmbiguousRowInfo))
        _app = app
        _ws = ws
        _codeColumnIndex = codeColumnIndex

        InitializeUI()
        LoadRows()
        ' Runs after InitializeUI and LoadRows so that the helper sees the finished control tree.
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "确认歧义行", New Size(720, 460), New Size(560, 340), Nothing, True, True)
        ShowInTaskbar = False

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(14),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        Controls.Add(root)

        Dim hint As New Label With {
            .Text = "请确认无编码行是否并入上一条编码",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .Font = New Font("Microsoft YaHei UI", 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        root.Controls.Add(hint, 0, 0)

        _grid = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .RowHeadersVisible = False
        }
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_grid)

        ' Only the checkbox column is editable. The other three show context for the decision.
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "RowNo", .HeaderText = "行号", .Width = 70, .ReadOnly = True})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "PrevCode", .HeaderText = "上方编码", .FillWeight = 130, .ReadOnly = True})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "NextCode", .HeaderText = "下方编码", .FillWeight = 130, .ReadOnly = True})
        _grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "IsOverflow", .HeaderText = "作为延续行", .Width = 110})
        _grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler _grid.CellDoubleClick, AddressOf Grid_CellDoubleClick
        root.Controls.Add(_grid, 0, 1)

        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = Padding.Empty
        }
        Dim ok = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        Dim cancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        ok.Margin = New Padding(8, 5, 0, 0)
        cancel.Margin = New Padding(8, 5, 0, 0)
        AddHandler ok.Click, AddressOf Ok_Click
        AddHandler cancel.Click, Sub() Close()
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)
        root.Controls.Add(buttons, 0, 2)
    End Sub

    Private Sub LoadRows()
        _grid.Rows.Clear()
        For Each item In _rows
            ' Values are passed positionally and must follow the column order: RowNo, PrevCode,
            ' NextCode, IsOverflow.
            Dim idx = _grid.Rows.Add(item.Row, item.PrevCode, item.NextCode, item.IsOverflow)
            _grid.Rows(idx).Tag = item
        Next
    End Sub

    Private Sub Ok_Click(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In _grid.Rows
            Dim item = TryCast(row.Tag, AmbiguousRowInfo)
            If item IsNot Nothing Then
                ' A checkbox cell whose value is Nothing counts as False, so such a row is not
                ' merged.
                item.IsOverflow = Convert.ToBoolean(If(row.Cells("IsOverflow").Value, False))
            End If
        Next
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
        Close()
    End Sub

    Private Sub Grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header double-clicks arrive with RowIndex -1 and are ignored. Clicks are also ignored
        ' when there is no worksheet or the stored row number is not positive.
        If e.RowIndex < 0 OrElse e.RowIndex >= _grid.Rows.Count OrElse _ws Is Nothing Then Return
        Dim item = TryCast(_grid.Rows(e.RowIndex).Tag, AmbiguousRowInfo)
        If item Is Nothing OrElse item.Row <= 0 Then Return
        Try
            DirectCast(_ws, Microsoft.Office.Interop.Excel._Worksheet).Activate()
            ' A code column index below 1 falls back to column 1. Any Excel interop exception in
            ' this block is swallowed so a failed jump never closes or breaks the dialog.
            Dim target = TryCast(_ws.Cells(item.Row, Math.Max(1, _codeColumnIndex)), Microsoft.Office.Interop.Excel.Range)
            If target IsNot Nothing Then target.Select()
            If _app IsNot Nothing Then _app.Goto(target, True)
        Catch
        End Try
    End Sub
End Class
