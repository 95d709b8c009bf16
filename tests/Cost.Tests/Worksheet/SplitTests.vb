Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表拆分

Namespace WorksheetTests

''' <summary>
''' 工作表拆分 from its entry: a cost sheet split by its quantity columns into one workbook or one
''' workbook per column, and the ordinary split by a group column (the folder is "opened" with
''' explorer.exe afterwards, which this machine lacks).
''' </summary>
Public Class SplitTests
    Implements IDisposable

    ''' <summary>
    ''' Full type name of the split module; Dispose and OpenDialog use it to reach the module's
    ''' _currentDialog member.
    ''' </summary>
    Private Const ModuleType As String = "Cost.工作表工具.工作表拆分.WorksheetSplitModule"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The refusal test leaves the dialog open, so it is closed here before the workbooks are
        ' closed.
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function CostSheetBook() As Excel.Workbook
        ' Columns 1 to 5 are the fixed bill columns. Columns 6 and 7, 1#楼 and 2#楼, are the
        ' quantity columns that each become an output.
        Return WorksheetHost.NewBook("清单",
            New Object() {"序号", "项目编码", "项目名称", "项目特征描述", "计量单位", "1#楼", "2#楼"},
            New Object() {1, "030101", "给水管", "DN25", "m", 10, 20},
            New Object() {2, "030102", "闸阀", "DN50", "个", 3, 5})
    End Function

    Private Shared Function OpenDialog() As Form
        WorksheetSplitModule.Execute()
        Return WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
    End Function

    Private Shared Sub PickColumn(dlg As Form, comboName As String, columnIndex As Integer)
        Dim combo = WorksheetHost.Field(Of ComboBox)(dlg, comboName)
        For i = 0 To combo.Items.Count - 1
            ' Items are matched on a late-bound ColumnIndex that counts from 1, so index 1 picks
            ' 序号 and 6 picks 1#楼.
            If CInt(CallByName(combo.Items(i), "ColumnIndex", CallType.Get)) = columnIndex Then
                combo.SelectedIndex = i
                Return
            End If
        Next
        ' Throwing here makes a missing column fail the test at the point of setup.
        Throw New InvalidOperationException(comboName & " has no column " & columnIndex)
    End Sub

    Private Shared Function ColumnName(dlg As Form, columnIndex As Integer) As String
        ' The quantity grid takes column display names, so the name for an index is looked up in
        ' the dialog's _columnOptions.
        For Each item In WorksheetHost.Field(Of IEnumerable)(dlg, "_columnOptions")
            If CInt(CallByName(item, "ColumnIndex", CallType.Get)) = columnIndex Then Return CStr(CallByName(item, "DisplayName", CallType.Get))
        Next
        Throw New InvalidOperationException("no column " & columnIndex)
    End Function

    Private Shared Sub SetUpCostSplit(dlg As Form, folder As String, oneBook As Boolean)
        PickColumn(dlg, "cmbSequenceColumn", 1)
        PickColumn(dlg, "cmbProjectCodeColumn", 2)
        PickColumn(dlg, "cmbItemNameColumn", 3)
        PickColumn(dlg, "cmbFeatureColumn", 4)
        PickColumn(dlg, "cmbUnitColumn", 5)
        Dim grid = WorksheetHost.Field(Of DataGridView)(dlg, "dgvQuantityColumns")
        ' Clearing the grid first leaves exactly columns 6 and 7 as quantity columns.
        grid.Rows.Clear()
        For Each col In {6, 7}
            Dim index = grid.Rows.Add()
            grid.Rows(index).Cells("QuantityColumn").Value = ColumnName(dlg, col)
        Next
        ' Row 1 holds the headers, and data start on row 2.
        WorksheetHost.Field(Of NumericUpDown)(dlg, "numUnitNameRow").Value = 1
        WorksheetHost.Field(Of NumericUpDown)(dlg, "numDataStartRow").Value = 2
        WorksheetHost.Field(Of TextBox)(dlg, "txtOutputFolder").Text = folder
        ' When oneBook is True, all output goes into one workbook; otherwise each quantity column
        ' gets its own workbook.
        WorksheetHost.Field(Of RadioButton)(dlg, If(oneBook, "radSingleWorkbook", "radMultipleWorkbooks")).Checked = True
        WorksheetHost.Field(Of CheckBox)(dlg, "chkOpenOutput").Checked = True
    End Sub

    Private Shared Function OpenResult(path As String) As Excel.Workbook
        Return WorksheetHost.App().Workbooks.Open(path)
    End Function

    <Fact>
    Public Sub SplitCostSheet_ByQuantityColumns_IntoOneWorkbook()
        WorksheetHost.App()
        CostSheetBook()
        Dim folder = WorksheetHost.NewFolder("split-one")
        Dim dlg = OpenDialog()
        SetUpCostSplit(dlg, folder, True)
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "RunSplit")
        End Using

        ' The single output file is 工作表拆分结果.xlsx, with one sheet per quantity column named after
        ' that column.
        Dim result = OpenResult(Path.Combine(folder, "工作表拆分结果.xlsx"))
        Dim names = WorksheetHost.SheetNames(result)
        Assert.Contains("1#楼", names)
        Assert.Contains("2#楼", names)
        Assert.True(dlg.IsDisposed)
    End Sub

    <Fact>
    Public Sub SplitCostSheet_ByQuantityColumns_IntoSeveralWorkbooks()
        WorksheetHost.App()
        CostSheetBook()
        Dim folder = WorksheetHost.NewFolder("split-many")
        Dim dlg = OpenDialog()
        SetUpCostSplit(dlg, folder, False)
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "RunSplit")
        End Using
        ' Each quantity column's name becomes a file name in the output folder.
        Assert.True(File.Exists(Path.Combine(folder, "1#楼.xlsx")))
        Dim second = OpenResult(Path.Combine(folder, "2#楼.xlsx"))
        Dim sheet = CType(second.Worksheets(1), Excel.Worksheet)
        Dim cells As New List(Of String)()
        For r = 1 To 8
            For c = 1 To 8
                cells.Add(WorksheetHost.Text(sheet, r, c))
            Next
        Next
        Assert.Contains("闸阀", cells)
        ' The 2#楼 file holds 闸阀 with 5, its quantity in the 2#楼 column.
        Assert.Contains("5", cells)
    End Sub
    <Fact>
    Public Sub OrdinarySplit_ByGroupColumn_WritesOneWorkbookPerGroup()
        WorksheetHost.App()
        WorksheetHost.NewBook("明细",
            New Object() {"楼栋", "序号", "项目编码", "项目名称", "项目特征", "单位", "工程量"},
            New Object() {"A栋", 1, "030101", "给水管", "DN25", "m", 10},
            New Object() {"B栋", 2, "030102", "闸阀", "DN50", "个", 3},
            New Object() {"A栋", 3, "030103", "水表", "DN20", "块", 2})
        Dim folder = WorksheetHost.NewFolder("split-ordinary")
        Dim dlg = OpenDialog()
        ' Tab index 1 selects the ordinary split, which uses its own set of column combos.
        WorksheetHost.Field(Of TabControl)(dlg, "tabModes").SelectedIndex = 1
        ' Column 1, 楼栋, decides the groups: A栋 gets items 1 and 3, and B栋 gets item 2.
        PickColumn(dlg, "cmbOrdinaryGroupColumn", 1)
        PickColumn(dlg, "cmbOrdinarySequenceColumn", 2)
        PickColumn(dlg, "cmbOrdinaryProjectCodeColumn", 3)
        PickColumn(dlg, "cmbOrdinaryItemNameColumn", 4)
        PickColumn(dlg, "cmbOrdinaryFeatureColumn", 5)
        PickColumn(dlg, "cmbOrdinaryUnitColumn", 6)
        PickColumn(dlg, "cmbOrdinaryQuantityColumn", 7)
        ' Data start on row 2, below the header.
        WorksheetHost.Field(Of NumericUpDown)(dlg, "numOrdinaryDataStartRow").Value = 2
        WorksheetHost.Field(Of TextBox)(dlg, "txtOutputFolder").Text = folder
        WorksheetHost.Field(Of CheckBox)(dlg, "chkOpenOutput").Checked = True
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "RunSplit")
        End Using

        ' Each distinct group value gets one file named after it.
        Assert.True(File.Exists(Path.Combine(folder, "B栋.xlsx")))
        Dim groupA = OpenResult(Path.Combine(folder, "A栋.xlsx"))
        Dim cells As New List(Of String)()
        ' Every sheet in the A栋 file is scanned, 8 by 8 cells each.
        For Each ws As Excel.Worksheet In groupA.Worksheets
            For r = 1 To 8
                For c = 1 To 8
                    cells.Add(WorksheetHost.Text(ws, r, c))
                Next
            Next
        Next
        Assert.Contains("给水管", cells)
        Assert.Contains("水表", cells)
        ' 闸阀 belongs to B栋, so it must not appear in A栋's file.
        Assert.DoesNotContain("闸阀", cells)
        Assert.True(dlg.IsDisposed)
    End Sub

    <Fact>
    Public Sub SplitDialog_NoOutputFolder_IsRefused()
        WorksheetHost.App()
        CostSheetBook()
        Dim dlg = OpenDialog()
        ' The setup is valid except for an empty output folder.
        SetUpCostSplit(dlg, "", True)
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "RunSplit")
            Assert.Equal({"请选择输出文件夹。"}, answers.Messages.ToArray())
        End Using
        ' The refused dialog stays open.
        Assert.False(dlg.IsDisposed)
    End Sub
End Class
End Namespace
