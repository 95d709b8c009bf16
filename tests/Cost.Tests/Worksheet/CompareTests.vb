Imports System.Drawing
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表对比

Namespace WorksheetTests

''' <summary>
''' 工作表对比 from its entry: the dialog's confirm path compares two sheets (or a batch of pairs),
''' writes the side-by-side report, highlights the new sheet and lists the differences in the pane.
''' </summary>
Public Class CompareTests
    Implements IDisposable

    Private Const ModuleType As String = "Cost.工作表工具.工作表对比.WorksheetCompareModule"

    ''' <summary>
    ''' Against NewRows, the header and A01 are identical, A02's 工程量 goes from 20 to 25, A03
    ''' disappears, A04 moves up a row and B01 is new. This gives one modified, one deleted and one
    ''' added row.
    ''' </summary>
    Private Shared ReadOnly OldRows As Object()() = {
        New Object() {"编码", "名称", "单位", "工程量"},
        New Object() {"A01", "给水管DN25", "m", 10},
        New Object() {"A02", "给水管DN32", "m", 20},
        New Object() {"A03", "闸阀DN50", "个", 4},
        New Object() {"A04", "水表", "块", 2}}

    Private Shared ReadOnly NewRows As Object()() = {
        New Object() {"编码", "名称", "单位", "工程量"},
        New Object() {"A01", "给水管DN25", "m", 10},
        New Object() {"A02", "给水管DN32", "m", 25},
        New Object() {"A04", "水表", "块", 2},
        New Object() {"B01", "电缆桥架200x100", "米", 35.5}}

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    ''' <summary>
    ''' Execute shows the dialog, which is read back from the module's shared _currentDialog field,
    ''' the same field Dispose closes.
    ''' </summary>
    Private Shared Function OpenDialog() As WorksheetCompareWinFormsDialog
        WorksheetCompareModule.Execute()
        Return WorksheetHost.GetShared(Of WorksheetCompareWinFormsDialog)(ModuleType, "_currentDialog")
    End Function

    ''' <summary>
    ''' Accepts an item whose text equals the wanted text or starts with it followed by a space, so
    ''' a listed name carrying a suffix still matches. If nothing matches, the text is typed in
    ''' instead. The filter flag is reset on both paths so later typing filters again.
    ''' </summary>
    Private Shared Sub Pick(dlg As Form, comboName As String, text As String)
        Dim combo = WorksheetHost.Field(Of ComboBox)(dlg, comboName)
        ' The sheet list filters itself on typing; picking an item is not typing.
        WorksheetHost.SetField(dlg, "_suppressSheetFilter", True)
        For i = 0 To combo.Items.Count - 1
            If combo.Items(i).ToString() = text OrElse combo.Items(i).ToString().StartsWith(text & " ") Then
                combo.SelectedIndex = i
                WorksheetHost.SetField(dlg, "_suppressSheetFilter", False)
                Return
            End If
        Next
        combo.Text = text
        WorksheetHost.SetField(dlg, "_suppressSheetFilter", False)
    End Sub

    ''' <summary>
    ''' Turns on both outputs: the report sheet that data.ResultSheetName names, and highlighting on
    ''' the new sheet, which the colour check reads.
    ''' </summary>
    Private Shared Sub SetOutputs(dlg As Form)
        WorksheetHost.Field(Of CheckBox)(dlg, "chkOutputToNewSheet").Checked = True
        WorksheetHost.Field(Of CheckBox)(dlg, "chkHighlightInPlace").Checked = True
    End Sub

    ''' <summary>
    ''' Takes the last pane titled 对比结果 and requires exactly one result panel among its controls.
    ''' </summary>
    Private Shared Function ComparePanel() As CompareResultWinFormsPanel
        Dim addIn = Global.Cost.Globals.ThisAddIn
        Dim pane = addIn.CustomTaskPanes.Last(Function(p) p.Title = "对比结果")
        Return WorksheetHost.AllControls(pane.Control).OfType(Of CompareResultWinFormsPanel)().Single()
    End Function

    <Fact>
    Public Sub CompareTwoSheets_ListsAddedDeletedModifiedRows_AndHighlightsNewSheet()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("旧表", OldRows)
        Dim newSheet = WorksheetHost.AddSheet(book, "新表", NewRows)

        Dim dlg = OpenDialog()
        Pick(dlg, "cboOldWorkbook", book.Name)
        Pick(dlg, "cboOldSheet", "旧表")
        Pick(dlg, "cboNewWorkbook", book.Name)
        Pick(dlg, "cboNewSheet", "新表")
        SetOutputs(dlg)
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "btnCompare_Click")
        End Using

        Dim panel = ComparePanel()
        ' The panel's _data holds the counts and entries the list is built from, so the list must
        ' have one item per diff entry.
        Dim data = WorksheetHost.Field(Of CompareResultData)(panel, "_data")
        Assert.Equal(1, data.AddedRows)
        Assert.Equal(1, data.DeletedRows)
        Assert.Equal(1, data.ModifiedRows)
        Dim list = WorksheetHost.Field(Of ListView)(panel, "_lstEntries")
        Assert.Equal(data.DiffEntries.Count, list.Items.Count)
        Assert.Contains(data.DiffEntries, Function(d) d.Category = "added_row")
        Assert.Contains(data.DiffEntries, Function(d) d.Category = "deleted_row")

        ' The report sheet exists in some open workbook.
        Dim report = WorksheetHost.App().Workbooks.Cast(Of Excel.Workbook)().
            SelectMany(Function(b) b.Worksheets.Cast(Of Excel.Worksheet)()).
            FirstOrDefault(Function(s) s.Name = data.ResultSheetName)
        Assert.NotNull(report)
        ' Clicking an entry in the pane goes to its cell on the report sheet.
        CType(WorksheetHost.App().ActiveWorkbook.Worksheets(1), Excel._Worksheet).Activate()
        NavigationTests.ShowDocked(panel.Parent)
        list.Items(0).Selected = True
        WorksheetHost.Click(panel, "lstEntries_Click")
        Assert.Equal(data.ResultSheetName, CType(WorksheetHost.App().ActiveSheet, Excel.Worksheet).Name)
        Assert.Equal(data.DiffEntries(0).CellAddress, CType(WorksheetHost.App().Selection, Excel.Range).Address(False, False))
        ' 工程量 20 → 25 is marked on the new sheet (row 3, column D).
        Assert.Equal(ColorTranslator.ToOle(Color.FromArgb(255, 249, 196)), CInt(CType(newSheet.Cells(3, 4), Excel.Range).Interior.Color))
    End Sub
    <Fact>
    Public Sub CompareBatch_ComparesEachPairIntoItsOwnReport_AndThePaneFollowsTheActiveReport()
        WorksheetHost.App()
        ' The 给水 pair differs as in the single-sheet test (added, deleted and modified rows, three
        ' diffs). The new book's 排水 gets OldRows, so that pair is identical and has no diffs.
        Dim oldBook = WorksheetHost.NewBook("给水", OldRows)
        WorksheetHost.AddSheet(oldBook, "排水", OldRows)
        Dim newBook = WorksheetHost.NewBook("给水", NewRows)
        WorksheetHost.AddSheet(newBook, "排水", OldRows)

        Dim dlg = OpenDialog()
        Pick(dlg, "cboOldWorkbook", oldBook.Name)
        Pick(dlg, "cboOldSheet", "给水")
        Pick(dlg, "cboNewWorkbook", newBook.Name)
        Pick(dlg, "cboNewSheet", "给水")
        ' AddSheetPairRow adds one extra pair of combos. They are filled through Text with the
        ' filter suppressed, so typing the name does not filter the list.
        WorksheetHost.Call(dlg, "AddSheetPairRow")
        WorksheetHost.SetField(dlg, "_suppressSheetFilter", True)
        WorksheetHost.Field(Of List(Of ComboBox))(dlg, "_oldExtraCombos")(0).Text = "排水"
        WorksheetHost.Field(Of List(Of ComboBox))(dlg, "_newExtraCombos")(0).Text = "排水"
        WorksheetHost.SetField(dlg, "_suppressSheetFilter", False)
        SetOutputs(dlg)
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "btnCompare_Click")
        End Using

        ' The module keeps one result per compared pair. Sorting by report name puts the 给水 pair's
        ' result first, as its three diffs confirm.
        Dim lookup = WorksheetHost.GetShared(Of Dictionary(Of String, CompareResultData))(ModuleType, "_compareResultLookup")
        Assert.Equal(2, lookup.Count)
        Dim results = lookup.Values.OrderBy(Function(r) r.ResultSheetName).ToList()
        Assert.Equal(3, results(0).TotalDiffs)
        Assert.Equal(0, results(1).TotalDiffs)
        ' The pane opens on the result of the report sheet left active, the last pair's.
        Assert.Equal(results(1).ResultSheetName, CType(WorksheetHost.App().ActiveSheet, Excel.Worksheet).Name)
        Assert.Same(results(1), WorksheetHost.Field(Of CompareResultData)(ComparePanel(), "_data"))

        ' Activating a report sheet shows its own result in the pane.
        Dim reportBook = WorksheetHost.App().Workbooks.Cast(Of Excel.Workbook)().
            First(Function(b) WorksheetHost.Sheet(b, results(1).ResultSheetName) IsNot Nothing)
        ' Each activation must swap the pane's data to that report's own result object, not a
        ' copy.
        For Each result In {results(0), results(1)}
            CType(WorksheetHost.Sheet(reportBook, result.ResultSheetName), Excel._Worksheet).Activate()
            Assert.Same(result, WorksheetHost.Field(Of CompareResultData)(ComparePanel(), "_data"))
        Next
    End Sub

    <Fact>
    Public Sub UnmergeBeforeCompare_UnmergesTheSelectedRangeKeepingTheTopLeftValue()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("新表", OldRows)
        Dim newSheet = CType(book.Worksheets(1), Excel.Worksheet)
        newSheet.Range("B2:B3").Merge()

        ' Limits the unmerge to columns 1 to 4 below header row 1, which includes the merged
        ' B2:B3.
        Dim opts As New CompareOptions() With {.NewStartCol = 1, .NewEndCol = 4, .NewHeaderRow = 1}
        WorksheetHost.CallShared(ModuleType, "UnmergeMergedRowsInSelectedRange", newSheet, False, opts)

        Assert.False(CBool(newSheet.Range("B2:B3").MergeCells))
        ' After unmerging, only the top-left cell B2 keeps the value and B3 is empty.
        Assert.Equal("给水管DN25", CStr(CType(newSheet.Cells(2, 2), Excel.Range).Value2))
        Assert.Null(CType(newSheet.Cells(3, 2), Excel.Range).Value2)
    End Sub

    <Fact>
    Public Sub CompareDialog_SameSheetOnBothSides_IsRefused()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("旧表", OldRows)
        Dim dlg = OpenDialog()
        Pick(dlg, "cboOldWorkbook", book.Name)
        Pick(dlg, "cboOldSheet", "旧表")
        Pick(dlg, "cboNewWorkbook", book.Name)
        Pick(dlg, "cboNewSheet", "旧表")
        SetOutputs(dlg)
        Dim confirmed As Boolean = False
        ' OnConfirm is raised only if validation passes, so the flag shows whether the refusal
        ' stopped the compare before it started.
        AddHandler dlg.OnConfirm, Sub(s, e) confirmed = True
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "btnCompare_Click")
            Assert.Contains("旧表和新表不能是同一个工作表。", answers.Messages)
        End Using
        Assert.False(confirmed)
    End Sub
End Class
End Namespace
