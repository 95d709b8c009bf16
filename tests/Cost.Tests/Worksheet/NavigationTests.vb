Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表导航

Namespace WorksheetTests

''' <summary>
''' 工作表导航 from its entry: the pane lists the active workbook's sheets and follows Excel's
''' events; from it a click activates a sheet, rename and sort change the workbook, and the TOC
''' sheet 目录 links to every sheet.
''' </summary>
Public Class NavigationTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Execute on the same window hides the pane; the module forgets it at shutdown.
        WorksheetHost.CallShared("Cost.工作表工具.工作表导航.WorksheetNavigationModule", "CleanupAll")
        WorksheetHost.CloseAll()
    End Sub

    ''' <summary>Runs the UI loop until the condition holds (the list refresh is debounced).</summary>
    ''' <summary>Shows a task pane's control in a window, as the host docks a visible pane.</summary>
    Friend Shared Sub ShowDocked(control As Control)
        ' A 320 by 600 form stands in for the docked pane. Showing it gives the control a visible
        ' parent, so its handles are created and it takes part in the message loop.
        Dim host As New Form() With {.Width = 320, .Height = 600, .ShowInTaskbar = False}
        control.Dock = DockStyle.Fill
        host.Controls.Add(control)
        ' Closing the host when the control is disposed keeps this window from staying open after
        ' the pane's control is gone.
        AddHandler control.Disposed, Sub(s, e) host.Close()
        host.Show()
    End Sub

    Friend Shared Function OpenPanel() As NavigationWinFormsPanel
        ' The newest pane titled 工作表导航 is taken and must be visible. A second Execute would have
        ' hidden it.
        WorksheetNavigationModule.Execute()
        Dim pane = Global.Cost.Globals.ThisAddIn.CustomTaskPanes.Last(Function(p) p.Title = "工作表导航")
        Assert.True(pane.Visible)
        ShowDocked(pane.Control)
        ' Single fails the test if the pane holds no NavigationWinFormsPanel or more than one.
        Return WorksheetHost.AllControls(pane.Control).OfType(Of NavigationWinFormsPanel)().Single()
    End Function

    Friend Shared Function ListedNames(panel As NavigationWinFormsPanel) As List(Of String)
        Dim list = WorksheetHost.Field(Of ListView)(panel, "_sheetListView")
        ' Each item's Tag is read late-bound through its SheetName property. The result gives
        ' sheet names in display order, independent of the item text.
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) CStr(CallByName(i.Tag, "SheetName", CallType.Get))).ToList()
    End Function

    Friend Shared Sub SelectOnly(panel As NavigationWinFormsPanel, ParamArray names As String())
        Dim list = WorksheetHost.Field(Of ListView)(panel, "_sheetListView")
        For Each item As ListViewItem In list.Items
            ' Every item is set, so names not passed are deselected. Calling this with no names
            ' clears the selection.
            item.Selected = names.Contains(CStr(CallByName(item.Tag, "SheetName", CallType.Get)))
        Next
    End Sub

    Private Shared Function ActiveSheetName() As String
        Return CType(WorksheetHost.App().ActiveSheet, Excel.Worksheet).Name
    End Function

    <Fact>
    Public Sub Navigation_ActivatesRenamesSortsAndBuildsTheContents()
        WorksheetHost.App()
        ' The sheets are created as C区, A区, B区. The expected list order is this creation order,
        ' not name order.
        Dim book = WorksheetHost.NewBook("C区", New Object() {"C"})
        WorksheetHost.AddSheet(book, "A区", New Object() {"A"})
        WorksheetHost.AddSheet(book, "B区", New Object() {"B"})
        CType(book.Worksheets(1), Excel._Worksheet).Activate()
        Dim panel = OpenPanel()
        ' The list fills after the panel opens, so the test waits for three items before
        ' comparing.
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 3)
        Assert.Equal({"C区", "A区", "B区"}, ListedNames(panel).ToArray())

        ' A sheet added in Excel reaches the list through the attached events.
        WorksheetHost.AddSheet(book, "D区", New Object() {"D"})
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 4)
        Assert.Contains("D区", ListedNames(panel))

        ' Click → activate.
        SelectOnly(panel, "B区")
        ' The click handler is called directly with one left click. It acts on the selected item,
        ' B区, and makes it Excel's active sheet.
        WorksheetHost.Call(panel, "SheetItem_Click", Nothing, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Assert.Equal("B区", ActiveSheetName())

        ' Rename through its dialog.
        SelectOnly(panel, "A区")
        ' For the rename dialog, the answerer types 甲区 into the dialog's first text box and closes
        ' it with OK.
        Using answers As New ModalAnswerer(Function(f)
                                               WorksheetHost.AllControls(f).OfType(Of TextBox)().First().Text = "甲区"
                                               f.DialogResult = DialogResult.OK
                                               Return True
                                           End Function)
            WorksheetHost.Click(panel, "CtxRename_Click")
        End Using
        ' The rename reaches the workbook itself: 甲区 is present and A区 is gone.
        Assert.Contains("甲区", WorksheetHost.SheetNames(book))
        Assert.DoesNotContain("A区", WorksheetHost.SheetNames(book))
        ' The list is refreshed after the rename's message loop; the contents are built from it.
        WorksheetHost.WaitFor(Function() ListedNames(panel).Contains("甲区"))

        ' Sort by name reorders the workbook.
        Using answers As New ModalAnswerer()
            ' After the sort, the workbook's sheet order must equal its own names sorted
            ' case-insensitively under the current culture.
            WorksheetHost.Click(panel, "CtxSortByName_Click")
        End Using
        Dim sorted = WorksheetHost.SheetNames(book)
        Assert.Equal(sorted.OrderBy(Function(n) n, StringComparer.CurrentCultureIgnoreCase).ToList(), sorted)

        ' Table of contents.
        SelectOnly(panel)
        Using answers As New ModalAnswerer()
            WorksheetHost.Call(panel, "GenerateTableOfContents")
        End Using
        Dim toc = WorksheetHost.Sheet(book, "目录")
        Assert.NotNull(toc)
        Dim texts As New List(Of String)()
        For r = 1 To 10
            For c = 1 To 4
                texts.Add(WorksheetHost.Text(toc, r, c))
            Next
        Next
        For Each name In {"甲区", "B区", "C区", "D区"}
            Assert.Contains(name, texts)
        Next
    End Sub
    <Fact>
    Public Sub Navigation_ContentsBuiltTwice_ListsNoContentsSheetAndKeepsOneBackLink()
        WorksheetHost.App()
        ' Each sheet holds a value only in A1, which leaves B1 and C1 free to show where a back
        ' link lands.
        Dim book = WorksheetHost.NewBook("一区", New Object() {1})
        WorksheetHost.AddSheet(book, "二区", New Object() {2})
        Dim panel = OpenPanel()
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 2)
        SelectOnly(panel)
        Using answers As New ModalAnswerer()
            WorksheetHost.Call(panel, "GenerateTableOfContents")
        End Using
        ' Waiting until 目录 is listed ensures the second build runs with the contents sheet already
        ' in the workbook and in the list.
        WorksheetHost.WaitFor(Function() ListedNames(panel).Contains("目录"))
        SelectOnly(panel)
        Using answers As New ModalAnswerer()
            WorksheetHost.Call(panel, "GenerateTableOfContents")
        End Using

        ' The rebuilt contents list the two sheets only, and each sheet keeps its one back link in B1.
        Dim toc = WorksheetHost.Sheet(book, "目录")
        ' After the rebuild, column C lists 一区 and 二区 in rows 6 and 7, and row 8 is empty. 目录 does
        ' not list itself.
        Assert.Equal({"一区", "二区", ""}, {WorksheetHost.Text(toc, 6, 3), WorksheetHost.Text(toc, 7, 3), WorksheetHost.Text(toc, 8, 3)})
        Dim first = WorksheetHost.Sheet(book, "一区")
        ' 一区 keeps 1 in A1, has one 返回目录 in B1 and nothing in C1. A second build therefore does
        ' not add another back link beside the first.
        Assert.Equal({"1", "返回目录", ""}, {WorksheetHost.Text(first, 1, 1), WorksheetHost.Text(first, 1, 2), WorksheetHost.Text(first, 1, 3)})
    End Sub
    <Fact>
    Public Sub Navigation_ClosingTheLastWorkbook_EmptiesTheList()
        WorksheetHost.App()
        ' Closing all workbooks first makes this book the only one open, so closing it leaves
        ' none.
        WorksheetHost.CloseAll()
        Dim book = WorksheetHost.NewBook("一区", New Object() {1})
        WorksheetHost.AddSheet(book, "二区", New Object() {2})
        Dim panel = OpenPanel()
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 2)
        ' Passing False closes the book without saving, so no save prompt appears.
        book.Close(False)
        ' This wait passes 3000 as its limit instead of the default used by the other waits.
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 0, 3000)
        Assert.Empty(ListedNames(panel))
    End Sub
    <Fact>
    Public Sub BatchRename_NamesEachSelectedSheetFromItsProjectNameCell()
        WorksheetHost.App()
        ' Sheet1 holds the 工程名称 text in B2 (A2 is Nothing) and Sheet2 holds it in A2, so the text
        ' is found in either column. Sheet3 has no such cell.
        Dim book = WorksheetHost.NewBook("Sheet1", New Object() {"分部分项工程量清单"}, New Object() {Nothing, "工程名称：滨江花园\1#楼给排水"})
        WorksheetHost.AddSheet(book, "Sheet2", New Object() {"分部分项工程量清单"}, New Object() {"工程名称：滨江花园\2#楼电气"})
        WorksheetHost.AddSheet(book, "Sheet3", New Object() {"没有工程名称的表"})
        CType(book.Worksheets(1), Excel._Worksheet).Activate()
        Dim panel = OpenPanel()
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 3)
        ' All three sheets are selected because the batch rename works on the selection.
        SelectOnly(panel, "Sheet1", "Sheet2", "Sheet3")

        Dim messages As List(Of String) = Nothing
        Using answers As New ModalAnswerer(Function(f)
                                               ' Only the batch-rename dialog is handled here; for
                                               ' any other form the callback returns False.
                                               If TypeOf f IsNot Global.Cost.BatchRenameWinFormsDialog Then Return False
                                               ' A ModalAnswerer of its own answers the rename's message box while this one waits.
                                               Using inner As New ModalAnswerer()
                                                   WorksheetHost.Call(f, "OnOk", Nothing, EventArgs.Empty)
                                                   messages = inner.Messages
                                               End Using
                                               Return True
                                           End Function)
            WorksheetHost.Click(panel, "CtxSmartRename_Click")
        End Using

        ' The sheet without a 工程名称 cell keeps its name.
        Assert.Equal({"1#楼给排水", "2#楼电气", "Sheet3"}, WorksheetHost.SheetNames(book).ToArray())
        ' Each new name is the text after the backslash, e.g. 工程名称：滨江花园\1#楼给排水 gives 1#楼给排水. The
        ' whole batch shows exactly one message.
        Assert.Single(messages)
    End Sub
    <Fact>
    Public Sub NavigationRename_WithTwoSheetsSelected_IsRefused()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("一区", New Object() {1})
        WorksheetHost.AddSheet(book, "二区", New Object() {2})
        Dim panel = OpenPanel()
        WorksheetHost.WaitFor(Function() ListedNames(panel).Count = 2)
        ' With two sheets selected, the rename must refuse with the single-sheet message and leave
        ' both names unchanged.
        SelectOnly(panel, "一区", "二区")
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(panel, "CtxRename_Click")
            Assert.Equal({"请选中一个工作表进行重命名。"}, answers.Messages.ToArray())
        End Using
        Assert.Equal({"一区", "二区"}, WorksheetHost.SheetNames(book).ToArray())
    End Sub
End Class
End Namespace
