' Stand-in for Excel's main window: the add-in's ribbon (groups and buttons; a click raises the
' ribbon button's Click), the active sheet as a grid (its selection goes through Range.Select into
' Application.Selection; edits go through Range.Value2/Formula), sheet tabs (Worksheet.Activate),
' the add-in's visible task panes docked beside the grid, and Save (writes the books back).
Option Strict Off

Imports System.Globalization
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

Public Class HostForm
    Implements Microsoft.Office.Core.IRibbonUI

    Private ReadOnly _app As Excel.Application
    Private ReadOnly _addIn As LoadedAddIn
    Private ReadOnly _paneHosts As New Dictionary(Of CustomTaskPane, Panel)()
    Private _values As Object(,)
    Private _suppressSelection As Boolean
    Private _refreshQueued As Boolean

    Public Sub New(app As Excel.Application, addIn As LoadedAddIn)
        _app = app
        _addIn = addIn
        InitializeComponent()
        For Each loadedRibbon In _addIn.Ribbons
            For Each ribbonTab In loadedRibbon.Tabs
                For Each ribbonGroup In ribbonTab.Groups
                    WatchControls(ribbonGroup.Items)
                Next
            Next
        Next
        For Each panes In _addIn.Factory.CustomTaskPanes
            AddHandler panes.Changed, Sub() QueueRefresh()
        Next
        AddHandler _app.SheetActivate, Sub(sh) QueueRefresh()
        AddHandler _app.SheetChange, Sub(sh, target) QueueRefresh()
        BuildRibbon()
        For Each loadedRibbon In _addIn.Ribbons
            loadedRibbon.OnLoad(Me)
        Next
        RefreshView()
    End Sub

    ' ---- ribbon ----

    Private Sub WatchControls(items As IEnumerable(Of RibbonControl))
        For Each item In items
            AddHandler item.Changed, Sub() QueueRefresh(True)
            Dim menu = TryCast(item, RibbonMenu)
            If menu IsNot Nothing Then WatchControls(menu.Items)
        Next
    End Sub

    Private _ribbonDirty As Boolean

    Private Sub BuildRibbon()
        Dim selectedIndex = ribbonTabs.SelectedIndex
        ribbonTabs.TabPages.Clear()
        For Each loadedRibbon In _addIn.Ribbons
            For Each ribbonTab In loadedRibbon.Tabs.Where(Function(t) t.Visible)
                Dim page As New TabPage(ribbonTab.Label) With {.Tag = ribbonTab, .BackColor = Color.WhiteSmoke}
                Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .AutoScroll = True}
                For Each ribbonGroup In ribbonTab.Groups.Where(Function(g) g.Visible)
                    groups.Controls.Add(BuildGroup(ribbonGroup))
                Next
                page.Controls.Add(groups)
                ribbonTabs.TabPages.Add(page)
            Next
        Next
        If selectedIndex >= 0 AndAlso selectedIndex < ribbonTabs.TabPages.Count Then ribbonTabs.SelectedIndex = selectedIndex
    End Sub

    ''' <summary>A group: its buttons in columns of three, its label underneath.</summary>
    Private Function BuildGroup(group As RibbonGroup) As Panel
        Dim box As New Panel With {.Height = 104, .BorderStyle = BorderStyle.FixedSingle}
        Dim x = 3, y = 3, columnWidth = 0, row = 0
        For Each item In group.Items.Where(Function(i) i.Visible)
            Dim button = BuildButton(item)
            If row = 3 Then
                x += columnWidth + 3 : y = 3 : row = 0 : columnWidth = 0
            End If
            button.Location = New Point(x, y)
            box.Controls.Add(button)
            columnWidth = Math.Max(columnWidth, button.Width)
            y += button.Height + 1
            row += 1
        Next
        Dim caption As New Label With {.Text = group.Label, .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.DimGray, .Dock = DockStyle.Bottom, .Height = 20}
        box.Controls.Add(caption)
        box.Width = Math.Max(x + columnWidth + 4, TextRenderer.MeasureText(group.Label, Font).Width + 12)
        Return box
    End Function

    Private Function BuildButton(item As RibbonControl) As Button
        Dim button As New Button With {.Text = item.Label, .Enabled = item.Enabled, .Height = 25, .FlatStyle = FlatStyle.Flat, .TextImageRelation = TextImageRelation.ImageBeforeText, .Tag = item}
        button.FlatAppearance.BorderSize = 0
        Dim ribbonButton = TryCast(item, RibbonButton)
        If ribbonButton IsNot Nothing AndAlso ribbonButton.ShowImage AndAlso ribbonButton.Image IsNot Nothing Then
            button.Image = New Bitmap(ribbonButton.Image, 16, 16)
        End If
        button.Width = TextRenderer.MeasureText(item.Label, Font).Width + If(button.Image Is Nothing, 14, 34)
        Dim menu = TryCast(item, RibbonMenu)
        If menu IsNot Nothing Then
            button.Text &= " ▾"
            button.Width += 14
            Dim dropDown As New ContextMenuStrip()
            For Each menuItem In menu.Items.OfType(Of RibbonButton)().Where(Function(i) i.Visible)
                Dim target = menuItem
                dropDown.Items.Add(menuItem.Label, Nothing, Sub() ClickRibbonButton(target)).Enabled = menuItem.Enabled
            Next
            AddHandler button.Click, Sub() dropDown.Show(button, New Point(0, button.Height))
        ElseIf ribbonButton IsNot Nothing Then
            AddHandler button.Click, Sub() ClickRibbonButton(ribbonButton)
        End If
        Return button
    End Function

    Private Sub ClickRibbonButton(button As RibbonButton)
        button.PerformClick()
        ' Queued, so it comes after work the click queued (the undo runs through BeginInvoke).
        QueueRefresh()
    End Sub

    Public Sub InvalidateRibbon() Implements Microsoft.Office.Core.IRibbonUI.Invalidate
        QueueRefresh(True)
    End Sub

    Public Sub InvalidateRibbonControl(ControlID As String) Implements Microsoft.Office.Core.IRibbonUI.InvalidateControl
        ' ControlID is ignored and the whole ribbon is rebuilt, whereas Office's InvalidateControl
        ' refreshes only the named control.
        QueueRefresh(True)
    End Sub

    Public Sub ActivateRibbonTab(ControlID As String) Implements Microsoft.Office.Core.IRibbonUI.ActivateTab
        For Each page As TabPage In ribbonTabs.TabPages
            If DirectCast(page.Tag, RibbonTab).Name = ControlID Then ribbonTabs.SelectedTab = page
        Next
    End Sub

    ' ---- view refresh (after a click, an Excel event, a pane change, the pointer's return to the grid) ----

    Private Sub QueueRefresh(Optional ribbonChanged As Boolean = False)
        If ribbonChanged Then _ribbonDirty = True
        If _refreshQueued OrElse Not IsHandleCreated Then Return
        _refreshQueued = True
        BeginInvoke(New MethodInvoker(AddressOf RefreshView))
    End Sub

    Private Sub RefreshView()
        _refreshQueued = False
        If _ribbonDirty Then
            _ribbonDirty = False
            BuildRibbon()
        End If
        LayoutTaskPanes()
        Dim wb As Excel.Workbook = _app.ActiveWorkbook
        Text = If(wb Is Nothing, "Excel", wb.Name & " - Excel")

        cmbWorkbooks.Items.Clear()
        For Each book As Excel.Workbook In _app.Workbooks
            cmbWorkbooks.Items.Add(book.Name)
        Next
        If wb IsNot Nothing Then cmbWorkbooks.SelectedItem = wb.Name

        sheetStrip.Items.Clear()
        Dim active = TryCast(_app.ActiveSheet, Excel.Worksheet)
        If wb IsNot Nothing Then
            ' Only worksheets get tabs here, whereas Excel also shows tabs for chart sheets in the
            ' workbook.
            For Each ws As Excel.Worksheet In wb.Worksheets
                Dim sheet = ws
                Dim item As New ToolStripButton(ws.Name) With {.Checked = active IsNot Nothing AndAlso ws.Name = active.Name}
                AddHandler item.Click, Sub()
                                           sheet.Activate()
                                           RefreshView()
                                       End Sub
                sheetStrip.Items.Add(item)
            Next
        End If
        LoadGrid(active)
    End Sub

    ' ---- grid ----

    Private Sub LoadGrid(ws As Excel.Worksheet)
        _suppressSelection = True
        Try
            _values = Nothing
            Dim lastRow = 0, lastColumn = 0
            If ws IsNot Nothing Then
                Dim used As Excel.Range = ws.UsedRange
                lastRow = used.Row + used.Rows.Count - 1
                lastColumn = used.Column + used.Columns.Count - 1
                Dim block = ws.Range(ws.Cells(1, 1), ws.Cells(lastRow, lastColumn)).Value2
                If TypeOf block Is Object(,) Then
                    _values = DirectCast(block, Object(,))
                Else
                    _values = DirectCast(Array.CreateInstance(GetType(Object), {1, 1}, {1, 1}), Object(,))
                    _values(1, 1) = block
                End If
            End If
            ' The grid covers only the used range plus five spare columns (at least 20) and twenty
            ' spare rows (at least 60), unlike Excel, where every sheet has its full fixed number
            ' of rows and columns.
            Dim columnCount = Math.Max(lastColumn + 5, 20)
            If grid.ColumnCount <> columnCount Then
                grid.Columns.Clear()
                For c = 1 To columnCount
                    grid.Columns.Add(ColumnLetter(c), ColumnLetter(c))
                    grid.Columns(c - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                    grid.Columns(c - 1).Width = 80
                Next
            End If
            grid.RowCount = Math.Max(lastRow + 20, 60)
            ShowSelection(ws)
            grid.Invalidate()
        Finally
            _suppressSelection = False
        End Try
    End Sub

    ''' <summary>The grid shows Application.Selection when it lies on the shown sheet.</summary>
    Private Sub ShowSelection(ws As Excel.Worksheet)
        grid.ClearSelection()
        If ws Is Nothing Then Return
        Dim selection = TryCast(_app.Selection, Excel.Range)
        If selection Is Nothing OrElse selection.Worksheet.Name <> ws.Name Then
            ' A selection lying on another sheet is reset to A1 here, whereas Excel keeps each
            ' sheet's own selection and restores it when that sheet is activated again.
            ws.Range("A1").Select()
            selection = TryCast(_app.Selection, Excel.Range)
            If selection Is Nothing Then Return
        End If
        For Each area As Excel.Range In selection.Areas
            Dim lastRow = Math.Min(area.Row + area.Rows.Count - 1, grid.RowCount)
            Dim lastColumn = Math.Min(area.Column + area.Columns.Count - 1, grid.ColumnCount)
            For r = area.Row To lastRow
                For c = area.Column To lastColumn
                    grid(c - 1, r - 1).Selected = True
                Next
            Next
        Next
    End Sub

    Private Sub grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValueNeeded
        If _values Is Nothing OrElse e.RowIndex + 1 > _values.GetUpperBound(0) OrElse e.ColumnIndex + 1 > _values.GetUpperBound(1) Then Return
        Dim value = _values(e.RowIndex + 1, e.ColumnIndex + 1)
        If TypeOf value Is Double Then
            ' Numbers are shown in the invariant culture with at most ten decimals, unlike Excel,
            ' which formats each value by the cell's number format and the user's locale.
            e.Value = DirectCast(value, Double).ToString("0.##########", CultureInfo.InvariantCulture)
        Else
            e.Value = value
        End If
    End Sub

    Private Sub grid_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles grid.RowPostPaint
        TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(CultureInfo.InvariantCulture), grid.Font,
                              New Rectangle(e.RowBounds.Left, e.RowBounds.Top, grid.RowHeadersWidth - 4, e.RowBounds.Height),
                              Color.DimGray, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs) Handles grid.CellValuePushed
        Dim ws = TryCast(_app.ActiveSheet, Excel.Worksheet)
        If ws Is Nothing Then Return
        Dim cell As Excel.Range = ws.Cells(e.RowIndex + 1, e.ColumnIndex + 1)
        Dim text = If(e.Value, "").ToString()
        Dim number As Double
        ' Input becomes a formula, a cleared cell, an invariant-culture number or plain text,
        ' whereas Excel also follows the locale and recognises dates, percentages and other
        ' formats as they are typed.
        If text.StartsWith("=", StringComparison.Ordinal) Then
            cell.Formula = text
        ElseIf text.Length = 0 Then
            cell.ClearContents()
        ElseIf Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
            cell.Value2 = number
        Else
            cell.Value2 = text
        End If
        QueueRefresh()
    End Sub

    ' Jobs write with EnableEvents off (no SheetChange), often from a modeless dialog: the grid reloads
    ' when the pointer comes back to it, unless a cell is being edited.
    Private Sub grid_MouseEnter(sender As Object, e As EventArgs) Handles grid.MouseEnter
        If Not grid.IsCurrentCellInEditMode Then QueueRefresh()
    End Sub

    ' A double-click raises SheetBeforeDoubleClick on the clicked cell; editing starts unless a handler cancels.
    Private Sub grid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grid.CellDoubleClick
        Dim ws = TryCast(_app.ActiveSheet, Excel.Worksheet)
        If ws Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If Not _app.OnSheetBeforeDoubleClick(ws, ws.Cells(e.RowIndex + 1, e.ColumnIndex + 1)) Then grid.BeginEdit(False)
    End Sub

    Private Sub grid_SelectionChanged(sender As Object, e As EventArgs) Handles grid.SelectionChanged
        If _suppressSelection OrElse grid.SelectedCells.Count = 0 Then Return
        Dim ws = TryCast(_app.ActiveSheet, Excel.Worksheet)
        If ws Is Nothing Then Return
        Dim cells = grid.SelectedCells.Cast(Of DataGridViewCell)().ToList()
        Dim top = cells.Min(Function(c) c.RowIndex) + 1, bottom = cells.Max(Function(c) c.RowIndex) + 1
        Dim left = cells.Min(Function(c) c.ColumnIndex) + 1, right = cells.Max(Function(c) c.ColumnIndex) + 1
        Dim address As String
        If cells.Count = (bottom - top + 1) * (right - left + 1) Then
            address = ColumnLetter(left) & top & If(cells.Count > 1, ":" & ColumnLetter(right) & bottom, "")
        Else
            ' A selection that is not one rectangle is sent as single cells, unlike Excel, which
            ' keeps each rectangle the user selected as one area of the selection.
            address = String.Join(",", cells.OrderBy(Function(c) c.RowIndex).ThenBy(Function(c) c.ColumnIndex).Select(Function(c) ColumnLetter(c.ColumnIndex + 1) & (c.RowIndex + 1)))
        End If
        ws.Range(address).Select()
    End Sub

    Private Shared Function ColumnLetter(column As Integer) As String
        Dim letters = ""
        While column > 0
            Dim remainder = (column - 1) Mod 26
            letters = ChrW(65 + remainder) & letters
            column = (column - 1) \ 26
        End While
        Return letters
    End Function

    ' ---- task panes ----

    Private Sub LayoutTaskPanes()
        Dim visiblePanes = _addIn.TaskPanes.Where(Function(p) p.Visible).ToList()
        For Each pane In _paneHosts.Keys.ToList()
            If Not visiblePanes.Contains(pane) Then
                Dim host = _paneHosts(pane)
                host.Controls.Remove(pane.Control)
                contentPanel.Controls.Remove(host)
                host.Dispose()
                _paneHosts.Remove(pane)
            End If
        Next
        For Each pane In visiblePanes
            Dim host As Panel = Nothing
            If Not _paneHosts.TryGetValue(pane, host) Then
                host = New Panel With {.BorderStyle = BorderStyle.FixedSingle}
                Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 24, .BackColor = Color.Gainsboro}
                Dim closeButton As New Button With {.Text = "×", .Dock = DockStyle.Right, .Width = 24, .FlatStyle = FlatStyle.Flat}
                Dim target = pane
                AddHandler closeButton.Click, Sub() target.Visible = False
                header.Controls.Add(New Label With {.Text = pane.Title, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft})
                header.Controls.Add(closeButton)
                pane.Control.Dock = DockStyle.Fill
                host.Controls.Add(pane.Control)
                host.Controls.Add(header)
                _paneHosts(pane) = host
                contentPanel.Controls.Add(host)
            End If
            Select Case pane.DockPosition
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionLeft
                    host.Dock = DockStyle.Left
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionTop
                    host.Dock = DockStyle.Top
                Case Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionBottom
                    host.Dock = DockStyle.Bottom
                Case Else
                    host.Dock = DockStyle.Right
            End Select
            host.Width = pane.Width
            ' The pane's own Height is ignored and every pane is 240 high, whereas Excel sizes a
            ' pane docked at the top or bottom by its Height.
            host.Height = 240
        Next
        grid.BringToFront()
    End Sub

    ' ---- window ----

    Private Sub cmbWorkbooks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWorkbooks.SelectedIndexChanged
        Dim name = TryCast(cmbWorkbooks.SelectedItem, String)
        Dim wb As Excel.Workbook = _app.ActiveWorkbook
        If name Is Nothing OrElse (wb IsNot Nothing AndAlso wb.Name = name) Then Return
        _app.Workbooks(name).Activate()
        QueueRefresh()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        For Each wb As Excel.Workbook In _app.Workbooks
            ' Books that were never saved to a file are skipped silently, whereas saving a new
            ' workbook in Excel asks for a file name.
            If String.IsNullOrEmpty(wb.Path) Then Continue For
            Try
                wb.Save()
            Catch ex As Exception
                MessageBox.Show(Me, wb.Name & ": " & ex.Message, "保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next
    End Sub

    Private Sub HostForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        QueueRefresh()
    End Sub

    Private Sub HostForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _addIn.Shutdown()
        Try
            _app.Quit()
        Catch
        End Try
    End Sub
End Class
