Imports System.ComponentModel
Imports System.Windows.Forms
Imports Cost.知识库.成本库
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>成本库 panel: import a library workbook, browse/filter, save to SQLite, reload, double-click write-back.</summary>
<Collection("Ai")>
Public Class CostLibraryTests

    ''' <summary>
    ''' Row 1 holds the headers. A "* " row opens a level-1 node and a "** " row a level-2 node.
    ''' Other rows are items of the last opened node, so 风阀 gets two items and 风管 one. The tree
    ''' shows the names without the stars.
    ''' </summary>
    Private Shared ReadOnly LibraryRows As Object()() = {
        New Object() {"清单编码", "项目名称", "规格", "单位", "单价"},
        New Object() {"* 暖通工程"},
        New Object() {"** 风阀"},
        New Object() {"030703001", "70℃常开防火阀", "周长≤2200mm", "个", "120"},
        New Object() {"030703002", "70℃常开防火阀", "周长2200-3600mm", "个", "180"},
        New Object() {"** 风管"},
        New Object() {"030702001", "镀锌钢板风管", "δ=0.75", "m2", "65"}
    }

    ''' <summary>Hosts the panel the way the 成本库 task pane does: SetExcelApp, then EnsureLoaded.</summary>
    Private Shared Function NewPanel(form As Form) As CostLibraryWinFormsControl
        ' The panel is added to a shown form before SetExcelApp and EnsureLoaded. EnsureLoaded
        ' finishes in the background, which is why the helper waits for _toolbarBusy to clear.
        Dim panel As New CostLibraryWinFormsControl()
        form.Controls.Add(panel)
        form.Show()
        panel.SetExcelApp(AiHost.App())
        panel.EnsureLoaded()
        Assert.True(AiHost.WaitFor(Function() Not AiHost.Field(Of Boolean)(panel, "_toolbarBusy")), "EnsureLoaded did not finish")
        Return panel
    End Function

    ''' <summary>Unhooks the panel from Excel and stops its filter timers before its form goes away.</summary>
    Private Shared Sub Unhook(panel As CostLibraryWinFormsControl)
        ' Detaches the panel from Excel and stops both filter timers. This keeps a pending tick
        ' from running after the Using block disposes the form.
        panel.SetExcelApp(Nothing)
        AiHost.Field(Of Timer)(panel, "_itemFilterTimer").Stop()
        AiHost.Field(Of Timer)(panel, "_treeFilterTimer").Stop()
    End Sub

    ''' <summary>
    ''' Items currently bound to the panel's grid; the tests assert on this private list rather than
    ''' on grid cells.
    ''' </summary>
    Private Shared Function CurrentItems(panel As CostLibraryWinFormsControl) As BindingList(Of CostItem)
        Return AiHost.Field(Of BindingList(Of CostItem))(panel, "_currentItems")
    End Function

    Private Shared Function Tree(panel As CostLibraryWinFormsControl) As TreeView
        Return AiHost.Field(Of TreeView)(panel, "treeView")
    End Function

    <Fact>
    Public Sub ImportFilterSaveAndReload()
        AiHost.App()
        ' Clearing the store first keeps libraries saved by earlier tests out of the tree.
        LibraryData.SaveEmpty()
        Dim libraryFile = AiHost.SaveWorkbook("暖通库.xlsx", LibraryRows)

        Using closer As New ModalAnswerer(), form As New Form() With {.Width = 1100, .Height = 640}
            Dim panel = NewPanel(form)
            ' ImportFiles returns a summary text, which is checked for the count of imported
            ' files.
            Dim message = panel.ImportFiles({libraryFile})
            Assert.Contains("已导入 1 个文件", message)

            ' Exactly one root per imported file, shown as "文件 " plus the file name.
            Dim fileNode = Tree(panel).Nodes.Cast(Of TreeNode)().Single()
            Assert.Equal("文件 暖通库.xlsx", fileNode.Text)
            Assert.Equal("暖通工程", fileNode.Nodes(0).Text)
            Assert.Equal({"风阀", "风管"}, fileNode.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
            ' The first level is previewed: all three items under 暖通工程.
            Assert.Equal(3, CurrentItems(panel).Count)

            ' Browsing: selecting 风阀 shows only its two items.
            Tree(panel).SelectedNode = fileNode.Nodes(0).Nodes(0)
            ' Setting SelectedNode refreshes the item list without a wait.
            Assert.Equal({"120", "180"}, CurrentItems(panel).Select(Function(i) i("单价")).ToArray())

            ' Filtering the level above by a word of one item.
            Tree(panel).SelectedNode = fileNode.Nodes(0)
            Dim filterBox = AiHost.Field(Of TextBox)(panel, "txtItemFilter")
            ' The text filter is applied by a timer, so the result is polled. A count between 1
            ' and 2 shows the filter has run.
            filterBox.Text = "镀锌钢板"
            Assert.True(AiHost.WaitFor(Function() CurrentItems(panel).Count > 0 AndAlso CurrentItems(panel).Count < 3, 5000))
            Assert.Equal("镀锌钢板风管", CurrentItems(panel)(0)("项目名称"))
            Assert.Empty(closer.Messages)
            Unhook(panel)
        End Using

        ' Saved to SQLite by the import.
        Dim stored = CostLibrarySqliteStore.LoadSnapshotState()
        ' The import persisted one file node with the headers from row 1 in order.
        ' RootNodes(0).Children(0) is 风阀 with its two items.
        Dim storedFile = stored.Data.FileNodes.Single()
        Assert.Equal("暖通库.xlsx", storedFile.FileName)
        Assert.Equal({"清单编码", "项目名称", "规格", "单位", "单价"}, storedFile.Headers.ToArray())
        Assert.Equal(2, storedFile.RootNodes(0).Children(0).Items.Count)

        ' A new panel reloads it from the store.
        Using closer As New ModalAnswerer(), form As New Form() With {.Width = 1100, .Height = 640}
            Dim panel = NewPanel(form)
            ' Reloading also finishes in the background. One file root and the three-item
            ' first-level preview mean it is done.
            panel.ReloadData()
            Assert.True(AiHost.WaitFor(Function() Tree(panel).Nodes.Count = 1 AndAlso CurrentItems(panel).Count = 3))
            Assert.Equal("文件 暖通库.xlsx", Tree(panel).Nodes(0).Text)
            Assert.Empty(closer.Messages)
            Unhook(panel)
        End Using
    End Sub

    <Fact>
    Public Sub ImportSkipsARepeatedHeaderRowWithABlankHeaderCell()
        AiHost.App()
        LibraryData.SaveEmpty()
        ' The header row has a blank third cell and appears again on row 4. It must still be
        ' recognised as a header rather than read as an item.
        Dim libraryFile = AiHost.SaveWorkbook("风管库.xlsx",
            New Object() {"清单编码", "项目名称", Nothing, "单位", "单价"},
            New Object() {"* 风管"},
            New Object() {"A01", "镀锌钢板风管", "δ=0.75", "m2", "65"},
            New Object() {"清单编码", "项目名称", Nothing, "单位", "单价"},
            New Object() {"A02", "不锈钢风管", "δ=1.0", "m2", "120"})

        Using closer As New ModalAnswerer(), form As New Form() With {.Width = 1100, .Height = 640}
            Dim panel = NewPanel(form)
            ' After import the single level-1 node 风管 is previewed, so the list holds both items
            ' of the file.
            Assert.Contains("已导入 1 个文件", panel.ImportFiles({libraryFile}))
            ' The header row repeated on the page break is not an item.
            Assert.Equal({"A01", "A02"}, CurrentItems(panel).Select(Function(i) i("清单编码")).ToArray())
            Unhook(panel)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickWritesBackInMultiColumnAndQuotaModes()
        AiHost.App()
        ' Two items that differ only in spec and price, with no 清单编码 column.
        LibraryData.Save("风阀库.xlsx", "风阀", {"项目名称", "规格", "单位", "单价"},
                         {"70℃常开防火阀", "周长≤2200mm", "个", "120"},
                         {"70℃常开防火阀", "周长2200-3600mm", "个", "180"})
        ' Row 2 is the parent row, with 工程量 2 in column 5 and 损耗 0.05 in column 6.
        Dim sheet = AiHost.NewSheet(
            New Object() {"名称", "规格", "单位", "单价", "工程量", "损耗"},
            New Object() {"防火阀", Nothing, "个", Nothing, 2, 0.05})

        Using closer As New ModalAnswerer(), form As New Form() With {.Width = 1100, .Height = 640}
            Dim panel = NewPanel(form)
            panel.ReloadData()
            ' The failure message reports item count, busy flag and tree size to show where
            ' loading stalled.
            Assert.True(AiHost.WaitFor(Function() CurrentItems(panel).Count = 2), "items=" & CurrentItems(panel).Count & " busy=" & AiHost.Field(Of Boolean)(panel, "_toolbarBusy") & " tree=" & Tree(panel).Nodes.Count)
            Dim grid = AiHost.Field(Of DataGridView)(panel, "dataGrid")

            ' 多列写回: 规格 and 单价 go to the same-named columns of the selected row.
            Configure(panel, "风阀库.xlsx", 1, Nothing, Nothing, New Dictionary(Of String, String) From {{"规格", "规格"}, {"单价", "单价"}})
            ' The active cell's row is the row that gets written.
            sheet.Range("A2").Select()
            DoubleClickRow(panel, grid, 0)
            Assert.Equal("周长≤2200mm", AiHost.Text(sheet, 2, 2))
            Assert.Equal("120", AiHost.Text(sheet, 2, 4))
            ' A second write adds onto the value already there: numbers are summed, text is joined.
            DoubleClickRow(panel, grid, 1)
            ' The second value is appended to the cell's formula, so the shown 300 is 120 plus
            ' 180.
            Assert.Equal("=120+180", CStr(CType(sheet.Cells(2, 4), Excel.Range).Formula))
            Assert.Equal("300", AiHost.Text(sheet, 2, 4))
            Assert.Equal("周长≤2200mm+周长2200-3600mm", AiHost.Text(sheet, 2, 2))

            ' 定额模式: a child row is inserted under the selected parent row.
            Configure(panel, "风阀库.xlsx", 2, "工程量", "损耗", New Dictionary(Of String, String) From {{"项目名称", "名称"}, {"单价", "单价"}})
            sheet.Range("A2").Select()
            ' Writing the second item under parent row 2 inserts it at row 3, with a formula in
            ' the 工程量 column.
            DoubleClickRow(panel, grid, 1)
            Assert.Equal("70℃常开防火阀", AiHost.Text(sheet, 3, 1))
            Assert.Equal("180", AiHost.Text(sheet, 3, 4))
            Assert.True(CBool(CType(sheet.Cells(3, 5), Excel.Range).HasFormula))
            Assert.Empty(closer.Messages)

            ' The settings were saved with the library.
            Dim stored = CostLibrarySqliteStore.LoadSnapshotState()
            ' Configure's SaveDataToFile persisted the last mode. PerFileMapping is keyed by file,
            ' then library field, and Item2 is the Excel header.
            Assert.Equal("Quota", stored.WritebackModeText)
            Assert.Equal("名称", stored.PerFileMapping("风阀库.xlsx")("项目名称").Item2)
            Unhook(panel)
        End Using
    End Sub

    <Fact>
    Public Sub QuotaWriteBackGoesAfterTheParentsOwnChildrenNotIntoTheNextGroup()
        AiHost.App()
        LibraryData.Save("风阀库.xlsx", "风阀", {"项目名称", "规格", "单位", "单价"},
                         {"70℃常开防火阀", "周长≤2200mm", "个", "120"})
        Dim sheet = AiHost.NewSheet(
            New Object() {"名称", "规格", "单位", "单价", "工程量", "损耗"},
            New Object() {"防火阀", Nothing, "个", Nothing, 2, 0.05},
            New Object() {"子1"}, New Object() {"子2"}, New Object() {"子3"},
            New Object() {"风管", Nothing, "m2", Nothing, 10, 0.05},
            New Object() {"子4"}, New Object() {"子5"}, New Object() {"子6"},
            New Object() {"子7"}, New Object() {"子8"}, New Object() {"子9"})
        ' 防火阀 (row 2) has its children on rows 3-5; the next parent 风管 (row 6) has its own on rows 7-12.
        CType(sheet.Rows("3:5"), Excel.Range).OutlineLevel = 2
        ' Outline level 2 marks rows 3-5 and 7-12 as child rows under their parents.
        CType(sheet.Rows("7:12"), Excel.Range).OutlineLevel = 2

        Using closer As New ModalAnswerer(), form As New Form() With {.Width = 1100, .Height = 640}
            Dim panel = NewPanel(form)
            panel.ReloadData()
            ' Waits until loading has finished and the single library item is listed.
            Assert.True(AiHost.WaitFor(Function() Not AiHost.Field(Of Boolean)(panel, "_toolbarBusy") AndAlso CurrentItems(panel).Count = 1))
            Dim grid = AiHost.Field(Of DataGridView)(panel, "dataGrid")
            sheet.Range("A2").Select()
            ' As 写回设置 does before it opens: the Excel headers are read first.
            AiHost.Call(panel, "EnsureExcelColumnOptions", True)
            Configure(panel, "风阀库.xlsx", 2, "工程量", "损耗", New Dictionary(Of String, String) From {{"项目名称", "名称"}})
            DoubleClickRow(panel, grid, 0)
            ' The new row is inserted at row 6, after 防火阀's own children. 风管 moves down to row 7.
            Assert.Equal("70℃常开防火阀", AiHost.Text(sheet, 6, 1))
            Assert.Equal("风管", AiHost.Text(sheet, 7, 1))
            Assert.Empty(closer.Messages)
            Unhook(panel)
        End Using
    End Sub

    ''' <summary>Fills the 写回设置 dialog (mode 0/1/2, quantity/loss columns, field → Excel header) and confirms it.</summary>
    Private Shared Sub Configure(panel As CostLibraryWinFormsControl, fileKey As String, modeIndex As Integer,
                                 qtyHeader As String, lossHeader As String, mapping As Dictionary(Of String, String))
        ' Controls.Find with True searches nested containers. Indexing (0) throws if a named
        ' control is missing.
        Using dlg = CType(AiHost.Call(panel, "CreateWritebackSettingsDialog", fileKey), Form)
            CType(dlg.Controls.Find("cmbMode", True)(0), ComboBox).SelectedIndex = modeIndex
            If qtyHeader IsNot Nothing Then CType(dlg.Controls.Find("cmbQty", True)(0), ComboBox).SelectedItem = qtyHeader
            If lossHeader IsNot Nothing Then CType(dlg.Controls.Find("cmbLoss", True)(0), ComboBox).SelectedItem = lossHeader
            Dim grid = CType(dlg.Controls.Find("gridMapping", True)(0), DataGridView)
            ' Every mapping row is set, not just the mapped ones. Fields absent from the
            ' dictionary are disabled with an empty header, so a previous Configure's mapping does
            ' not carry over.
            For Each row As DataGridViewRow In grid.Rows
                Dim field = CStr(row.Cells("LibraryField").Value)
                Dim header As String = Nothing
                Dim enabled = mapping.TryGetValue(field, header)
                row.Cells("Enabled").Value = enabled
                row.Cells("ExcelHeader").Value = If(enabled, header, "")
            Next
            ' Applying updates the panel's settings. SaveDataToFile is what writes them to the
            ' SQLite snapshot checked later.
            AiHost.Call(panel, "ApplyWritebackSettingsDialog", dlg, fileKey)
            AiHost.Call(panel, "SaveDataToFile")
        End Using
    End Sub

    Private Shared Sub DoubleClickRow(panel As CostLibraryWinFormsControl, grid As DataGridView, rowIndex As Integer)
        ' GetCellDisplayRectangle is empty for a row not on screen. The click point is 4 px inside
        ' the first cell, at half its height, with a click count of 2.
        Dim rect = grid.GetCellDisplayRectangle(0, rowIndex, False)
        Dim args As New MouseEventArgs(MouseButtons.Left, 2, rect.X + 4, rect.Y + rect.Height \ 2, 0)
        AiHost.Call(panel, "DataGrid_MouseDoubleClick", grid, args)
    End Sub
End Class
End Namespace
