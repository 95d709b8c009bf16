Imports System.Drawing
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.一键提量

Namespace WorksheetTests

''' <summary>
''' 一键提量 from its entry: two quantity sheets are chosen, each gets its columns, the merged
''' preview is confirmed, and one cost-template sheet receives the merged rows.
''' </summary>
Public Class OneClickQuantityTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function Items(list As CheckedListBox) As List(Of String)
        ' Returns each item's ToString text in list order.
        Return list.Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToList()
    End Function

    ''' <summary>Answers the wizard: every sheet, 工程量 as quantity, 名称 + 单位 as the merge key, 专业 给排水.</summary>
    Private Shared Function Wizard(f As Form) As Boolean
        ' Forms are told apart by runtime type name. The template prompt is the one exception and
        ' is recognised only by its caption 成本模板.
        Select Case f.GetType().Name
            Case "OneClickQuantityWorksheetSelectDialog"
                ' Every listed sheet is checked before ConfirmSelection.
                Dim list = WorksheetHost.Field(Of CheckedListBox)(f, "_checkedList")
                For i = 0 To list.Items.Count - 1
                    list.SetItemChecked(i, True)
                Next
                WorksheetHost.Call(f, "ConfirmSelection", Nothing, EventArgs.Empty)
            Case "OneClickQuantitySheetDialog"
                Dim quantity = WorksheetHost.Field(Of ComboBox)(f, "_quantityCombo")
                ' FindIndex returns -1 when no item contains 工程量. Setting SelectedIndex to -1
                ' leaves no quantity column chosen.
                quantity.SelectedIndex = quantity.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString().Contains("工程量"))
                Dim pivots = WorksheetHost.Field(Of CheckedListBox)(f, "_pivotList")
                For i = 0 To pivots.Items.Count - 1
                    Dim text = pivots.Items(i).ToString()
                    ' Every item is assigned a state, so columns other than 名称 and 单位 are
                    ' unchecked. Rows then merge only when both name and unit match.
                    pivots.SetItemChecked(i, text.Contains("名称") OrElse text.Contains("单位"))
                Next
                WorksheetHost.Call(f, "ConfirmOptions", Nothing, EventArgs.Empty)
            Case "OneClickQuantityPreviewDialog"
                WorksheetHost.Call(f, "Confirm", Nothing, EventArgs.Empty)
            Case Else
                ' Any other form that is not the 成本模板 prompt gets False.
                If f.Text <> "成本模板" Then Return False
                Dim box = WorksheetHost.AllControls(f).OfType(Of TextBox)().First()
                box.Text = "给排水"
                box.ForeColor = Color.Black
                ' Closing with OK after typing 给排水 names the template sheet, which the tests then
                ' look up under 给排水.
                f.DialogResult = DialogResult.OK
        End Select
        Return True
    End Function

    <Fact>
    Public Sub TwoQuantitySheets_AreMergedIntoOneTemplateSheet()
        WorksheetHost.App()
        ' Both sheets have 给水管DN25 in m (10 and 6), and each also has one item of its own.
        Dim book = WorksheetHost.NewBook("一层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"给水管DN25", "m", 10},
            New Object() {"闸阀DN50", "个", 2})
        WorksheetHost.AddSheet(book, "二层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"给水管DN25", "m", 6},
            New Object() {"水表", "块", 1})
        CType(book.Worksheets(1), Excel._Worksheet).Activate()
        Using answers As New ModalAnswerer(AddressOf Wizard)
            OneClickQuantityModule.Execute()
        End Using

        Dim template = WorksheetHost.Sheet(book, "给排水")
        Assert.NotNull(template)
        Dim texts As New List(Of String)()
        For r = 1 To 15
            For c = 1 To 10
                texts.Add(WorksheetHost.Text(template, r, c))
            Next
        Next
        ' Each source sheet is a section of the one template sheet; the totals cover both.
        For Each expected In {"一层", "二层", "闸阀DN50", "水表"}
            Assert.Contains(expected, texts)
        Next
        ' 给水管DN25 appears twice because each source sheet is its own section, so the shared item
        ' is not merged across sheets.
        Assert.Equal(2, texts.Where(Function(t) t = "给水管DN25").Count())
        ' The first non-empty cell after 合计 is the total over both sections: 10 + 2 + 6 + 1 = 19.
        Assert.Equal("19", texts.Skip(texts.IndexOf("合计") + 1).First(Function(t) t <> ""))
    End Sub
    <Fact>
    Public Sub MergedNameCell_IsFilledIntoEveryRowOfTheBlock()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("一层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"给水管DN25", "m", 10},
            New Object() {"", "m", 6},
            New Object() {"水表", "块", 1})
        Dim source = CType(book.Worksheets(1), Excel.Worksheet)
        ' Merging A2:A3 leaves A3 empty, so the blank-named m/6 row belongs to the 给水管DN25 block.
        source.Range("A2:A3").Merge()
        source.Activate()
        Using answers As New ModalAnswerer(AddressOf Wizard)
            OneClickQuantityModule.Execute()
        End Using

        ' The used range is only partly merged; its merged block is still unmerged and filled.
        Assert.Equal("给水管DN25", WorksheetHost.Text(source, 3, 1))
        Dim template = WorksheetHost.Sheet(book, "给排水")
        Assert.NotNull(template)
        Dim texts As New List(Of String)()
        For r = 1 To 15
            For c = 1 To 10
                texts.Add(WorksheetHost.Text(template, r, c))
            Next
        Next
        ' With A3 filled, both rows share name and unit, so they merge into one 给水管DN25 row with
        ' 10 + 6 = 16.
        Assert.Equal(1, texts.Where(Function(t) t = "给水管DN25").Count())
        Assert.Contains("16", texts)
    End Sub

    <Fact>
    Public Sub BackToASheetAfterASkippedOne_AddsItOnce()
        WorksheetHost.App()
        Dim book = WorksheetHost.NewBook("一层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"给水管DN25", "m", 10})
        WorksheetHost.AddSheet(book, "二层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"闸阀DN50", "个", 2})
        WorksheetHost.AddSheet(book, "三层",
            New Object() {"名称", "单位", "工程量"},
            New Object() {"水表", "块", 1})
        CType(book.Worksheets(1), Excel._Worksheet).Activate()
        ' Sheet dialogs in turn: skip 一层, confirm 二层, back from 三层, confirm 二层 again, confirm 三层.
        Dim sheetStep = 0
        Using answers As New ModalAnswerer(Function(f)
                                               If f.GetType().Name <> "OneClickQuantitySheetDialog" Then Return Wizard(f)
                                               sheetStep += 1
                                               Select Case sheetStep
                                                   Case 1
                                                       f.DialogResult = DialogResult.Cancel
                                                   Case 3
                                                       ' BackRequested is set by reflection, public or not.
                                                       ' Retry then closes the dialog as the step back to
                                                       ' 二层.
                                                       f.GetType().GetProperty("BackRequested", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).SetValue(f, True)
                                                       f.DialogResult = DialogResult.Retry
                                                   Case Else
                                                       Return Wizard(f)
                                               End Select
                                               Return True
                                           End Function)
            OneClickQuantityModule.Execute()
            ' The summary reports 2 configured and 1 skipped, so confirming 二层 a second time still
            ' counts it once.
            Assert.Contains(answers.Messages, Function(m) m.Contains("已配置：2 张表") AndAlso m.Contains("已跳过：1 张表"))
        End Using

        Dim template = WorksheetHost.Sheet(book, "给排水")
        Assert.NotNull(template)
        Dim texts As New List(Of String)()
        For r = 1 To 15
            For c = 1 To 10
                texts.Add(WorksheetHost.Text(template, r, c))
            Next
        Next
        ' 闸阀DN50 appears once and the total is 3 = 2 + 1. 二层 was added once, and the 10 from the
        ' skipped 一层 is left out.
        Assert.Equal(1, texts.Where(Function(t) t = "闸阀DN50").Count())
        Assert.Equal("3", texts.Skip(texts.IndexOf("合计") + 1).First(Function(t) t <> ""))
    End Sub

    <Fact>
    Public Sub SheetDialog_NoQuantityColumn_IsRefused()
        WorksheetHost.App()
        WorksheetHost.NewBook("一层", New Object() {"名称", "单位", "工程量"}, New Object() {"给水管DN25", "m", 10})
        Dim refusal As List(Of String) = Nothing
        Using answers As New ModalAnswerer(Function(f)
                                               If f.GetType().Name = "OneClickQuantityWorksheetSelectDialog" Then Return Wizard(f)
                                               If f.GetType().Name <> "OneClickQuantitySheetDialog" Then Return False
                                               ' Clearing the quantity combo before ConfirmOptions
                                               ' is what triggers the refusal.
                                               WorksheetHost.Field(Of ComboBox)(f, "_quantityCombo").SelectedIndex = -1
                                               ' The refusal's message box appears while this
                                               ' callback is running, so a nested answerer collects
                                               ' it.
                                               Using inner As New ModalAnswerer()
                                                   WorksheetHost.Call(f, "ConfirmOptions", Nothing, EventArgs.Empty)
                                                   refusal = inner.Messages
                                               End Using
                                               ' The refused dialog must still be open. Cancel then
                                               ' closes it and skips the only sheet.
                                               Assert.False(f.IsDisposed)
                                               f.DialogResult = DialogResult.Cancel
                                               Return True
                                           End Function)
            OneClickQuantityModule.Execute()
        End Using
        Assert.Equal({"请选择工程量列。"}, refusal.ToArray())
        ' Skipping the only sheet creates no template sheet, so the workbook keeps its one
        ' worksheet.
        Assert.Equal(1, WorksheetHost.App().ActiveWorkbook.Worksheets.Count)
    End Sub
End Class
End Namespace
