Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表合并

Namespace WorksheetTests

''' <summary>工作表合并 from its entry: three sheets into 合并结果, or copied into a new workbook.</summary>
Public Class MergeTests
    Implements IDisposable

    ''' <summary>
    ''' Full type name of the merge module; Dispose and OpenDialog use it to reach the module's
    ''' _currentDialog member.
    ''' </summary>
    Private Const ModuleType As String = "Cost.工作表工具.工作表合并.WorksheetMergeModule"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A refused confirmation leaves the dialog open. Any dialog still open is therefore closed
        ' before the test's workbooks are closed.
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function ThreeSheetBook() As Excel.Workbook
        ' Each sheet has the same header row 名称/数量 and two data rows. A merge that keeps one
        ' header therefore fills seven rows: one header and six items.
        Dim book = WorksheetHost.NewBook("一区", New Object() {"名称", "数量"}, New Object() {"管A", 1}, New Object() {"管B", 2})
        WorksheetHost.AddSheet(book, "二区", New Object() {"名称", "数量"}, New Object() {"阀A", 3}, New Object() {"阀B", 4})
        WorksheetHost.AddSheet(book, "三区", New Object() {"名称", "数量"}, New Object() {"表A", 5}, New Object() {"表B", 6})
        ' Activating the first sheet gives every test the same active sheet when the dialog opens.
        CType(book.Worksheets(1), Excel._Worksheet).Activate()
        Return book
    End Function

    Private Shared Function OpenDialog() As WorksheetMergeWinFormsDialog
        ' Execute returns while its dialog is still open, so the form is fetched afterwards and
        ' the test drives it directly.
        WorksheetMergeModule.Execute()
        Return WorksheetHost.GetShared(Of WorksheetMergeWinFormsDialog)(ModuleType, "_currentDialog")
    End Function

    <Fact>
    Public Sub MergeThreeSheets_IntoOneResultSheet()
        WorksheetHost.App()
        Dim book = ThreeSheetBook()
        Dim dlg = OpenDialog()
        ' The answerer records and dismisses the message boxes raised while the confirmation runs.
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "ConfirmClick")
        End Using

        ' The result sheet goes into a new workbook.
        Dim result = WorksheetHost.Sheet(WorksheetHost.App().Workbooks.Cast(Of Excel.Workbook)().Last(), "合并结果")
        Assert.NotNull(result)
        Dim texts As New List(Of String)()
        ' Ten rows by three columns covers the seven expected rows plus a column beside 名称 and 数量.
        For r = 1 To 10
            For c = 1 To 3
                texts.Add(WorksheetHost.Text(result, r, c))
            Next
        Next
        For Each expected In {"管A", "管B", "阀A", "阀B", "表A", "表B"}
            Assert.Contains(expected, texts)
        Next
        ' One cell ends with the source sheet name 三区, so merged rows show which sheet they came
        ' from.
        Assert.Contains(texts, Function(t) t.EndsWith("三区"))
        ' 名称 appears only once, so only the first sheet's header row is kept and the other two are
        ' dropped.
        Assert.Equal(1, texts.Where(Function(t) t = "名称").Count())
        ' A successful merge closes the dialog.
        Assert.True(dlg.IsDisposed)
    End Sub

    <Fact>
    Public Sub MergeThreeSheets_IntoANewWorkbook()
        WorksheetHost.App()
        Dim book = ThreeSheetBook()
        Dim before = WorksheetHost.App().Workbooks.Count
        Dim dlg = OpenDialog()
        ' Checking this radio button replaces the default result-sheet merge with copying the
        ' sheets into a workbook.
        WorksheetHost.Field(Of RadioButton)(dlg, "_mergeToWorkbookRadio").Checked = True
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "ConfirmClick")
        End Using

        ' Exactly one workbook is added, and it is the last one in Workbooks.
        Assert.Equal(before + 1, WorksheetHost.App().Workbooks.Count)
        Dim newBook = WorksheetHost.App().Workbooks.Cast(Of Excel.Workbook)().Last()
        Dim names = WorksheetHost.SheetNames(newBook)
        For Each name In {"一区", "二区", "三区"}
            Assert.Contains(name, names)
        Next
        ' Row 3 of column A in the copied 二区 holds 阀B, as in the source (header in row 1, 阀A in
        ' row 2). The copies therefore keep their layout.
        Assert.Equal("阀B", WorksheetHost.Text(WorksheetHost.Sheet(newBook, "二区"), 3, 1))
    End Sub

    <Fact>
    Public Sub MergeDialog_NoSheetChecked_IsRefused()
        WorksheetHost.App()
        Dim book = ThreeSheetBook()
        Dim dlg = OpenDialog()
        Dim list = WorksheetHost.Field(Of CheckedListBox)(dlg, "_sheetList")
        ' Every item is unchecked, so the selection is empty when Confirm is clicked.
        For i = 0 To list.Items.Count - 1
            list.SetItemChecked(i, False)
        Next
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "ConfirmClick")
            Assert.Contains("请至少选择一个工作表。", answers.Messages)
        End Using
        ' Only the test's own book remains, so the refusal created no workbook.
        Assert.Equal(1, WorksheetHost.App().Workbooks.Count)
    End Sub
End Class
End Namespace
