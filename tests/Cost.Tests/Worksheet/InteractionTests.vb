Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.跨工作簿交互

Namespace WorksheetTests

''' <summary>
''' 跨工作簿交互 from its entry: after 启动交互 a cell picked in the target workbook receives what
''' is double-clicked in the source workbook (Cell: one value, adding numbers; Selection: the
''' remembered block; MultiColumn: mapped columns of the clicked row).
''' </summary>
Public Class InteractionTests
    Implements IDisposable

    Private Const UseCaseType As String = "Cost.工作表工具.跨工作簿交互.WorksheetInteractionUseCase"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dlg = WorksheetHost.GetShared(Of Form)(UseCaseType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function Cell(sheet As Excel.Worksheet, address As String) As Excel.Range
        Return sheet.Range(address)
    End Function

    ''' <summary>Opens the dialog with the target workbook chosen and interaction started.</summary>
    Private Shared Function Start(target As Excel.Workbook, mode As WorksheetInteractionMode) As Form
        WorksheetInteractionUseCase.Execute()
        Dim dlg = WorksheetHost.GetShared(Of Form)(UseCaseType, "_currentDialog")
        Dim combo = WorksheetHost.Field(Of ComboBox)(dlg, "cmbTargetSheet")
        ' Picks the target workbook by its name in the combo; FindIndex gives -1 if the name is
        ' not listed.
        combo.SelectedIndex = combo.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString() = target.Name)
        ' The mode is set straight into the field before the click, so starting uses it without
        ' going through the dialog's mode controls.
        WorksheetHost.SetField(dlg, "_mode", mode)
        WorksheetHost.Click(dlg, "BtnSetTarget_Click")
        Return dlg
    End Function

    <Fact>
    Public Sub CellMode_WritesTheDoubleClickedValue_AndAddsNumbersToANumber()
        WorksheetHost.App()
        ' The source holds 5 in A1, DN25 in B1 and 3 in A2. The target's B2 holds 10 and A1 is
        ' blank.
        Dim source = WorksheetHost.NewBook("来源", New Object() {5, "DN25"}, New Object() {3})
        Dim target = WorksheetHost.NewBook("目标", New Object() {Nothing}, New Object() {Nothing, 10})
        Dim sourceSheet = CType(source.Worksheets(1), Excel.Worksheet)
        Dim targetSheet = CType(target.Worksheets(1), Excel.Worksheet)
        Dim dlg = Start(target, WorksheetInteractionMode.Cell)

        ' Pick A1 in the target, then double-click B1 in the source: the text is written.
        CType(target, Excel._Workbook).Activate()
        Cell(targetSheet, "A1").Select()
        Assert.True(WorksheetHost.DoubleClick(Cell(sourceSheet, "B1")))
        Assert.Equal("DN25", WorksheetHost.Text(targetSheet, 1, 1))

        ' Pick B2 (holding 10), then double-click A1 (5) and A2 (3): the numbers are added.
        CType(target, Excel._Workbook).Activate()
        Cell(targetSheet, "B2").Select()
        WorksheetHost.DoubleClick(Cell(sourceSheet, "A1"))
        WorksheetHost.DoubleClick(Cell(sourceSheet, "A2"))
        ' Numbers are appended as terms of a formula (10, then +5, then +3), so the cell shows
        ' each added value rather than the sum 18.
        Assert.Equal("=10+5+3", CStr(Cell(targetSheet, "B2").Formula))

        ' Stopped: double-clicks write nothing and Excel keeps its in-cell edit.
        WorksheetHost.Click(dlg, "BtnSetTarget_Click")
        Assert.False(WorksheetHost.DoubleClick(Cell(sourceSheet, "B1")))
    End Sub

    <Fact>
    Public Sub SelectionMode_WritesTheRememberedBlock_FromTheTargetCell()
        WorksheetHost.App()
        Dim source = WorksheetHost.NewBook("来源", New Object() {"管道", 12}, New Object() {"阀门", 4})
        Dim target = WorksheetHost.NewBook("目标", New Object() {Nothing})
        Dim sourceSheet = CType(source.Worksheets(1), Excel.Worksheet)
        Dim targetSheet = CType(target.Worksheets(1), Excel.Worksheet)
        ' The target cell C3 is picked while the target is active. The source block A1:B2 is then
        ' selected and double-clicked inside, so the whole 2 × 2 block is written with its
        ' top-left corner at C3, filling C3:D4.
        Start(target, WorksheetInteractionMode.Selection)

        CType(target, Excel._Workbook).Activate()
        Cell(targetSheet, "C3").Select()
        CType(source, Excel._Workbook).Activate()
        Cell(sourceSheet, "A1:B2").Select()
        Assert.True(WorksheetHost.DoubleClick(Cell(sourceSheet, "B2")))

        Assert.Equal("管道", WorksheetHost.Text(targetSheet, 3, 3))
        Assert.Equal("12", WorksheetHost.Text(targetSheet, 3, 4))
        Assert.Equal("阀门", WorksheetHost.Text(targetSheet, 4, 3))
        Assert.Equal("4", WorksheetHost.Text(targetSheet, 4, 4))
    End Sub

    <Fact>
    Public Sub MultiColumnMode_WritesMappedColumnsOfTheClickedRow()
        WorksheetHost.App()
        Dim source = WorksheetHost.NewBook("来源", New Object() {"名称", "数量"}, New Object() {"管道", 12})
        Dim target = WorksheetHost.NewBook("目标", New Object() {Nothing})
        Dim sourceSheet = CType(source.Worksheets(1), Excel.Worksheet)
        Dim targetSheet = CType(target.Worksheets(1), Excel.Worksheet)
        ' Saved before Start so the dialog picks up the mapping A→C and B→E. The clicked source
        ' row 2 is written into the target cell's row 5, in columns C and E; the target cell's own
        ' column plays no part.
        WorksheetInteractionSettingsStore.Save(New WorksheetInteractionSettings() With {
            .Mode = WorksheetInteractionMode.MultiColumn,
            .ColumnMappings = New List(Of ColumnMappingRow) From {
                New ColumnMappingRow() With {.SourceColumn = "A", .TargetColumn = "C"},
                New ColumnMappingRow() With {.SourceColumn = "B", .TargetColumn = "E"}}})
        Start(target, WorksheetInteractionMode.MultiColumn)

        CType(target, Excel._Workbook).Activate()
        Cell(targetSheet, "A5").Select()
        Assert.True(WorksheetHost.DoubleClick(Cell(sourceSheet, "A2")))

        Assert.Equal("管道", WorksheetHost.Text(targetSheet, 5, 3))
        Assert.Equal("12", WorksheetHost.Text(targetSheet, 5, 5))
    End Sub

    <Fact>
    Public Sub Interaction_NeedsTwoWorkbooks()
        ' CloseAll first, so books left open by earlier tests do not make a second workbook
        ' available.
        WorksheetHost.CloseAll()
        WorksheetHost.NewBook("唯一", New Object() {1})
        Using answers As New ModalAnswerer()
            WorksheetInteractionUseCase.Execute()
            Assert.Single(answers.Messages)
        End Using
        ' With one workbook, the only outcome is one message, and no dialog is stored.
        Assert.Null(WorksheetHost.GetShared(Of Form)(UseCaseType, "_currentDialog"))
    End Sub
End Class
End Namespace
