Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.提量工具箱.CAD提量

Namespace WorksheetTests

''' <summary>
''' CAD提量 from its entry, on the AutoCAD stand-in's drawing (a text file named by
''' COST_ACAD_DRAWING): length, area, count, text and table go into the active cell, each extract
''' leaves trace records, and 反查 finds them and zooms the drawing to the entity.
''' </summary>
Public Class CadExtractTests
    Implements IDisposable

    Private Const ModuleType As String = "Cost.提量工具箱.CAD提量.CadQuantityExtractModule"
    ''' <summary>
    ''' Full type name handed to WorksheetHost.GetShared to reach the module's shared dialog; it
    ''' must match the module's namespace and class name exactly.
    ''' </summary>
    Private ReadOnly _previousDrawing As String = Environment.GetEnvironmentVariable("COST_ACAD_DRAWING")

    ''' <summary>
    ''' Closes a dialog left open by the test, restores the drawing path and closes the workbooks,
    ''' so the next test starts with none of this test's state.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_dialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        Environment.SetEnvironmentVariable("COST_ACAD_DRAWING", _previousDrawing)
        WorksheetHost.CloseAll()
    End Sub

    ''' <summary>
    ''' Writes one entity per line into a fresh folder and points COST_ACAD_DRAWING at the file.
    ''' Each line is tab-separated: the entity type first, then key=value fields (handle, layer, pts
    ''' as semicolon-separated x,y points, text, height, closed). Every test here that extracts
    ''' calls it before OpenDialog.
    ''' </summary>
    Private Shared Function UseDrawing(ParamArray lines As String()) As String
        Dim path = IO.Path.Combine(WorksheetHost.NewFolder("dwg"), "平面图.dwg.txt")
        File.WriteAllLines(path, lines)
        Environment.SetEnvironmentVariable("COST_ACAD_DRAWING", path)
        Return path
    End Function

    ''' <summary>
    ''' Execute shows the dialog, which is then read from the module's shared _dialog field, the
    ''' same field Dispose closes.
    ''' </summary>
    Private Shared Function OpenDialog() As Form
        CadQuantityExtractModule.Execute()
        Return WorksheetHost.GetShared(Of Form)(ModuleType, "_dialog")
    End Function

    ''' <summary>
    ''' Activates the cell's sheet and selects the cell first, because the extract writes into the
    ''' active cell. It then checks the radio button for the quantity type before clicking.
    ''' ModalAnswerer wraps the click so any message box raised during the extract is answered
    ''' instead of blocking the test.
    ''' </summary>
    Private Shared Sub Extract(dlg As Form, typeRadio As String, cell As Excel.Range)
        CType(cell.Worksheet, Excel._Worksheet).Activate()
        cell.Select()
        WorksheetHost.Field(Of RadioButton)(dlg, typeRadio).Checked = True
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "btnSelectInCAD_Click")
        End Using
    End Sub

    <Fact>
    Public Sub LengthAreaCountText_GoIntoTheActiveCell_AndTraceBackToTheDrawing()
        WorksheetHost.App()
        UseDrawing(
            "AcDbText" & vbTab & "handle=T1" & vbTab & "layer=标注" & vbTab & "pts=0,5000" & vbTab & "text=DN100",
            "AcDbText" & vbTab & "handle=T2" & vbTab & "layer=标注" & vbTab & "pts=3000,5000" & vbTab & "text=DN100",
            "AcDbText" & vbTab & "handle=T3" & vbTab & "layer=标注" & vbTab & "pts=6000,5000" & vbTab & "text=DN50",
            "AcDbLine" & vbTab & "handle=L1" & vbTab & "layer=给水" & vbTab & "pts=0,0;3000,0",
            "AcDbLine" & vbTab & "handle=L2" & vbTab & "layer=给水" & vbTab & "pts=0,0;0,4000",
            "AcDbPolyline" & vbTab & "handle=P1" & vbTab & "layer=房间" & vbTab & "pts=10000,0;12000,0;12000,3000;10000,3000" & vbTab & "closed=1")
        ' A one-sheet workbook whose only row holds a single empty cell, so column B starts blank.
        Dim book = WorksheetHost.NewBook("工程量", New Object() {Nothing})
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        Dim dlg = OpenDialog()

        ' Each quantity type goes to its own cell in column B. B5 comes last because the text
        ' extract fills B5 downward, one label per row.
        Extract(dlg, "rbLength", sheet.Range("B2"))
        Extract(dlg, "rbArea", sheet.Range("B3"))
        Extract(dlg, "rbCount", sheet.Range("B4"))
        Extract(dlg, "rbText", sheet.Range("B5"))

        ' Metres: lines 3 + 4 and the closed polyline's perimeter 10; its area 2 × 3; two DN100 labels.
        Assert.Equal("[长度1]17.00", WorksheetHost.Text(sheet, 2, 2))
        Assert.Equal("[面积1]6.00", WorksheetHost.Text(sheet, 3, 2))
        Assert.Equal("[数量1]2.00", WorksheetHost.Text(sheet, 4, 2))
        ' Unlike the count, which puts 2 in one cell, the text extract writes every label on its
        ' own row from the active cell down, in the order of the drawing file (T1, T2, T3).
        Assert.Equal({"DN100", "DN100", "DN50"}, {5, 6, 7}.Select(Function(r) WorksheetHost.Text(sheet, r, 2)).ToArray())

        ' The trace sheet holds the handles; 反查 lists them and zooms the drawing to one.
        Assert.NotNull(WorksheetHost.Sheet(book, "_CAD提量数据"))
        ' 反查 looks up records for the selected cell, so the sheet is reactivated and B3 (the area
        ' cell) is selected. B3's only entity is P1, so the grid's third column (index 2, the
        ' handle) reads P1 in the first row.
        CType(sheet, Excel._Worksheet).Activate()
        sheet.Range("B3").Select()
        WorksheetHost.Click(dlg, "btnTraceBack_Click")
        Dim grid = WorksheetHost.Field(Of DataGridView)(dlg, "grdTraceItems")
        Assert.Equal("P1", CStr(grid.Rows(0).Cells(2).Value))
        ' The double-click handler works on the current row, so row 0 is made current before the
        ' click.
        grid.CurrentCell = grid.Rows(0).Cells(0)
        WorksheetHost.Click(dlg, "grdTraceItems_DoubleClick")
        ' _acadApp is typed Object, so LastZoomWindow is bound late. Elements 0 and 2 are compared
        ' with P1's x-range of 10000 to 12000, so the window must span the whole polyline
        ' horizontally.
        Dim acad = WorksheetHost.Field(Of Object)(dlg, "_acadApp")
        Dim zoom = DirectCast(acad.LastZoomWindow, Double())
        Assert.True(zoom(0) < 10000 AndAlso zoom(2) > 12000)
    End Sub

    <Fact>
    Public Sub Table_IsRebuiltFromTheDrawingGrid()
        WorksheetHost.App()
        ' A 2 × 2 grid of lines with text in each cell.
        UseDrawing(
            "AcDbLine" & vbTab & "pts=0,0;2000,0",
            "AcDbLine" & vbTab & "pts=0,500;2000,500",
            "AcDbLine" & vbTab & "pts=0,1000;2000,1000",
            "AcDbLine" & vbTab & "pts=0,0;0,1000",
            "AcDbLine" & vbTab & "pts=1000,0;1000,1000",
            "AcDbLine" & vbTab & "pts=2000,0;2000,1000",
            "AcDbText" & vbTab & "pts=100,700" & vbTab & "text=名称" & vbTab & "height=100",
            "AcDbText" & vbTab & "pts=1100,700" & vbTab & "text=数量" & vbTab & "height=100",
            "AcDbText" & vbTab & "pts=100,200" & vbTab & "text=闸阀" & vbTab & "height=100",
            "AcDbText" & vbTab & "pts=1100,200" & vbTab & "text=4" & vbTab & "height=100")
        Dim book = WorksheetHost.NewBook("表格", New Object() {Nothing})
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        Dim dlg = OpenDialog()
        ' Grid lines at y = 0, 500 and 1000 and x = 0, 1000 and 2000 form two rows and two
        ' columns. Text at y = 700 lies in the upper band and becomes sheet row 1, while y = 200
        ' becomes row 2. Text at x = 100 goes to column A and x = 1100 to column B. No handle or
        ' layer fields are needed for a table.
        Extract(dlg, "rbTable", sheet.Range("A1"))

        Assert.Equal("名称", WorksheetHost.Text(sheet, 1, 1))
        Assert.Equal("数量", WorksheetHost.Text(sheet, 1, 2))
        Assert.Equal("闸阀", WorksheetHost.Text(sheet, 2, 1))
        Assert.Equal("4", WorksheetHost.Text(sheet, 2, 2))
    End Sub
    <Fact>
    Public Sub TraceBack_AfterSortingTheList_ZoomsToTheEntityOfTheClickedRow()
        WorksheetHost.App()
        ' L1 lies at x 0 to 3000 and L2 far away at x = 20000, so the zoom window shows which one
        ' was picked.
        UseDrawing(
            "AcDbLine" & vbTab & "handle=L1" & vbTab & "layer=给水" & vbTab & "pts=0,0;3000,0",
            "AcDbLine" & vbTab & "handle=L2" & vbTab & "layer=给水" & vbTab & "pts=20000,0;20000,4000")
        Dim book = WorksheetHost.NewBook("工程量", New Object() {Nothing})
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        Dim dlg = OpenDialog()
        Extract(dlg, "rbLength", sheet.Range("B2"))

        sheet.Range("B2").Select()
        WorksheetHost.Click(dlg, "btnTraceBack_Click")
        Dim grid = WorksheetHost.Field(Of DataGridView)(dlg, "grdTraceItems")
        ' A descending sort on the handle column puts L2 first, although L1 was extracted first.
        ' The double-click must therefore resolve the entity from the clicked row, not from its
        ' original position.
        grid.Sort(grid.Columns(2), System.ComponentModel.ListSortDirection.Descending)
        Assert.Equal("L2", CStr(grid.Rows(0).Cells(2).Value))
        grid.CurrentCell = grid.Rows(0).Cells(0)
        WorksheetHost.Click(dlg, "grdTraceItems_DoubleClick")
        Dim zoom = DirectCast(WorksheetHost.Field(Of Object)(dlg, "_acadApp").LastZoomWindow, Double())
        ' A left edge above 10000 excludes L1 (x up to 3000), and a right edge above 20000 covers
        ' L2.
        Assert.True(zoom(0) > 10000 AndAlso zoom(2) > 20000)
    End Sub

    <Fact>
    Public Sub TraceBack_OnACellWithoutRecords_SaysSo()
        WorksheetHost.App()
        ' A1 holds a hand-typed value and no extract has run, so no trace record points at it.
        Dim book = WorksheetHost.NewBook("工程量", New Object() {"手填"})
        Dim dlg = OpenDialog()
        CType(book.Worksheets(1), Excel.Worksheet).Range("A1").Select()
        WorksheetHost.Click(dlg, "btnTraceBack_Click")
        ' The message names the cell as A1, without $ signs, and the grid is left with no rows.
        Assert.Equal("单元格 A1 无反查数据", CStr(WorksheetHost.Field(Of Object)(dlg, "lblStatus").Text))
        Assert.Equal(0, WorksheetHost.Field(Of DataGridView)(dlg, "grdTraceItems").Rows.Count)
    End Sub
End Class
End Namespace
