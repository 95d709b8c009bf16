Imports System.Windows.Forms
Imports Cost.零星工具箱
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Lingxing
''' <summary>
''' The 零星工具箱 jobs whose dialogs existed but were not joined to Excel: each starts at its
''' XModule.Execute on a workbook in the Excel stand-in.
''' </summary>
<Collection("Lingxing")>
Public Class ToolboxJoinTests

    ''' <summary>
    ''' A multi-area selection is refused first. The dialog then follows the new selection A1:A4
    ''' without being reopened. Inserting 1 row after every 2 puts a blank row between r2 and r3, so
    ''' r3 moves to row 4 and r4 to row 5.
    ''' </summary>
    <Fact>
    Public Sub AlternateRowInsert_InsertsRowsEveryIntervalAndRefusesMultiArea()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            For r = 1 To 4 : ws.Cells(r, 1).Value2 = "r" & r : Next
            ws.Range("A1:A2,A4").Select()
            批量处理.批量隔行插行.AlternateRowInsertModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of AlternateRowInsertWinFormsDialog)()
            ' The confirm is reached by calling the BtnOK_Click handler through reflection rather
            ' than by clicking a button field.
            LingxingHost.Call(dlg, "BtnOK_Click", Nothing, EventArgs.Empty)
            Assert.Contains("暂不支持多区域选择", host.Messages.Last())

            ws.Range("A1:A4").Select()
            ' The label shows the new selection, so the dialog tracks selection changes while it
            ' is open.
            Assert.Contains("A1:A4", LingxingHost.Field(Of Label)(dlg, "lblRangeDisplay").Text)
            LingxingHost.Field(Of NumericUpDown)(dlg, "nudIntervalRowCount").Value = 2
            LingxingHost.Field(Of NumericUpDown)(dlg, "nudInsertRowCount").Value = 1
            LingxingHost.Call(dlg, "BtnOK_Click", Nothing, EventArgs.Empty)
            Assert.Equal({"r1", "r2", "", "r3", "r4"}, Enumerable.Range(1, 5).Select(Function(r) CStr(ws.Cells(r, 1).Text)).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Four columns with 1 column inserted after every 2 give c1, c2, a blank column, then c3 and
    ''' c4 shifted right by one.
    ''' </summary>
    <Fact>
    Public Sub AlternateColumnInsert_InsertsColumnsEveryInterval()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            For c = 1 To 4 : ws.Cells(1, c).Value2 = "c" & c : Next
            ws.Range("A1:D1").Select()
            批量处理.批量隔列插列.AlternateColumnInsertModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of AlternateColumnInsertWinFormsDialog)()
            LingxingHost.Field(Of NumericUpDown)(dlg, "nudIntervalColumnCount").Value = 2
            LingxingHost.Field(Of NumericUpDown)(dlg, "nudInsertColumnCount").Value = 1
            LingxingHost.Call(dlg, "BtnOK_Click", Nothing, EventArgs.Empty)
            Assert.Equal({"c1", "c2", "", "c3", "c4"}, Enumerable.Range(1, 5).Select(Function(c) CStr(ws.Cells(1, c).Text)).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Rows 2 and 4 of A1:B5 are empty in both columns and are deleted; row 3 is kept because B3
    ''' holds b. The rows then close up: b lands in B2 with A2 blank, and c moves from A5 to A3.
    ''' </summary>
    <Fact>
    Public Sub BatchDeleteEmptyRows_DeletesOnlyEmptyRowsInSelection()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = "a"
            ws.Range("B3").Value2 = "b"
            ws.Range("A5").Value2 = "c"
            ws.Range("A1:B5").Select()
            批量处理.批量删除空行.BatchDeleteEmptyRowsModule.Execute()
            LingxingHost.ClickField(LingxingHost.OpenForm(Of BatchDeleteEmptyWinFormsDialog)(), "btnExecute")
            Assert.Equal({"a", "", "c"}, Enumerable.Range(1, 3).Select(Function(r) CStr(ws.Cells(r, 1).Text)).ToArray())
            Assert.Equal("b", CStr(ws.Range("B2").Text))
        End Using
    End Sub

    ''' <summary>
    ''' A1,C1 is two areas and is refused. On A1:C2 only column B is empty, so it is deleted and the
    ''' c from column C moves into B2.
    ''' </summary>
    <Fact>
    Public Sub BatchDeleteEmptyColumns_DeletesOnlyEmptyColumnsAndRefusesMultiArea()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1").Value2 = "a"
            ws.Range("C2").Value2 = "c"
            ws.Range("A1,C1").Select()
            批量处理.批量删除空列.BatchDeleteEmptyColumnsModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BatchDeleteEmptyWinFormsDialog)()
            LingxingHost.ClickField(dlg, "btnExecute")
            Assert.Contains("暂不支持多区域选择", host.Messages.Last())

            ws.Range("A1:C2").Select()
            LingxingHost.ClickField(dlg, "btnExecute")
            Assert.Equal("c", CStr(ws.Range("B2").Text))
        End Using
    End Sub

    ''' <summary>
    ''' The margin 左 is not a number and is refused. With 1.78 the sheet is set to A4 paper, and
    ''' column B, which holds the long description, ends up wider than the 序号 column A.
    ''' </summary>
    <Fact>
    Public Sub BeautifyColumnWidth_FitsColumnsToA4AndRefusesBadMargin()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1:B2").Value2 = New Object(,) {{"序号", "项目名称及特征描述"}, {1, "C30 混凝土矩形柱，泵送，含模板及支撑搭拆的全部工作内容"}}
            ws.Range("A1:B2").Select()
            美化表格.BeautifyColumnWidthModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of BeautifyColumnWidthWinFormsDialog)()
            LingxingHost.Field(Of TextBox)(dlg, "txtLeftMargin").Text = "左"
            LingxingHost.Call(dlg, "btnOK_Click", Nothing, EventArgs.Empty)
            Assert.Contains("请输入有效的左边距", host.Messages.Last())

            LingxingHost.Field(Of TextBox)(dlg, "txtLeftMargin").Text = "1.78"
            LingxingHost.Call(dlg, "btnOK_Click", Nothing, EventArgs.Empty)
            Assert.Equal(Excel.XlPaperSize.xlPaperA4, ws.PageSetup.PaperSize)
            Assert.True(CDbl(ws.Range("B1").ColumnWidth) > CDbl(ws.Range("A1").ColumnWidth))
        End Using
    End Sub

    ''' <summary>
    ''' Locking with no column checked is refused. With column A checked, the ribbon button switches
    ''' to 解锁清单; a write to A2 reads back the old 挖土方, while B2 in the unchecked column accepts 12.
    ''' Unlocking switches the label back, and A2 then accepts the edit.
    ''' </summary>
    <Fact>
    Public Sub LockList_LockRefusesEditsInLockedColumnUntilUnlocked()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1:B1").Value2 = New Object(,) {{"名称", "单价"}}
            ws.Range("A2:B2").Value2 = New Object(,) {{"挖土方", 10}}
            锁定清单.LockListModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of LockListWinFormsDialog)()
            ' The lock button is found by its text because the form keeps it in a local variable,
            ' not a field.
            LingxingHost.RaiseClick(LingxingHost.ButtonByText(dlg, "锁定"))
            Assert.Contains("请至少选择一列进行锁定。", host.Messages.Last())

            ' The first checkbox in _columnChecks stands for column A, 名称.
            LingxingHost.Field(Of List(Of CheckBox))(dlg, "_columnChecks")(0).Checked = True
            LingxingHost.RaiseClick(LingxingHost.ButtonByText(dlg, "锁定"))
            Assert.Equal("解锁清单", Global.Cost.Globals.Ribbons.Ribbon1.btnLockList.Label)
            ws.Range("A2").Value2 = "改动"
            Assert.Equal("挖土方", CStr(ws.Range("A2").Text))
            ws.Range("B2").Value2 = 12
            Assert.Equal(12.0, CDbl(ws.Range("B2").Value2))

            LingxingHost.RaiseClick(LingxingHost.ButtonByText(LingxingHost.OpenForm(Of LockListWinFormsDialog)(), "解锁"))
            Assert.Equal("锁定清单", Global.Cost.Globals.Ribbons.Ribbon1.btnLockList.Label)
            ws.Range("A2").Value2 = "改动"
            Assert.Equal("改动", CStr(ws.Range("A2").Text))
        End Using
    End Sub

    ''' <summary>
    ''' Detection without a key column is refused. With the first column, 名称, as the key, the two 钢筋
    ''' rows priced 10 and 12 are listed, and their price cells are coloured unlike the single 水泥
    ''' price in B4. Applying one price to the group makes B2 and B3 equal.
    ''' </summary>
    <Fact>
    Public Sub UnitPriceConsistency_MarksDifferentPricesAndAppliesOneToTheGroup()
        Using host As New LingxingHost()
            Dim ws = host.Sheet
            ws.Range("A1:B4").Value2 = New Object(,) {{"名称", "单价"}, {"钢筋", 10}, {"钢筋", 12}, {"水泥", 5}}
            ws.Range("A1:B4").Select()
            同材异价.UnitPriceConsistencyCheckModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of UnitPriceConsistencyCheckWinFormsDialog)()
            ' Columns are read from the current selection A1:B4 before detection.
            LingxingHost.Call(dlg, "LoadColumnsFromSelection")
            LingxingHost.ClickField(dlg, "btnDetect")
            Assert.Contains("请先选择至少一个被对比列。", host.Messages.Last())

            LingxingHost.Field(Of CheckedListBox)(dlg, "clbKeyColumns").SetItemChecked(0, True)
            LingxingHost.ClickField(dlg, "btnDetect")
            Dim grid = LingxingHost.Field(Of DataGridView)(dlg, "dataGridView")
            Assert.Equal(2, grid.Rows.Count)
            Assert.NotEqual(CDbl(ws.Range("B4").Interior.Color), CDbl(ws.Range("B2").Interior.Color))

            grid.ClearSelection()
            grid.Rows(0).Selected = True
            LingxingHost.Call(dlg, "ContextMenu_ApplyToGroup", Nothing, EventArgs.Empty)
            ' Which of 10 and 12 wins is not checked, only that both rows now hold the same price.
            Assert.Equal(CDbl(ws.Range("B2").Value2), CDbl(ws.Range("B3").Value2))
        End Using
    End Sub

    ''' <summary>
    ''' The quote workbook is built in a separate Excel application and saved before the host
    ''' starts. The mapping and quote-count prompts are answered by handlers. A count of 20 is
    ''' refused as outside 1 to 10; a count of 3 then produces the 副3 columns, with positive prices
    ''' on rows 3 to 5. The totals step applies a factor of 1.05 twice.
    ''' </summary>
    <Fact>
    Public Sub RandomQuote_ImportsAQuoteWorkbookAndGeneratesThreeQuotes()
        Dim quotePath = TestHost.TempFile("quote.xlsx")
        Dim source As New Excel.Application()
        Dim sourceBook = source.Workbooks.Add()
        DirectCast(sourceBook.Worksheets(1), Excel.Worksheet).Range("A1:F4").Value2 = New Object(,) {
            {"序号", "名称", "单位", "数量", "单价", "合价"},
            {1, "挖土方", "m3", 100, 25.5, 2550},
            {2, "混凝土", "m3", 20, 480, 9600},
            {3, "钢筋", "t", 2, 4200, 8400}}
        sourceBook.SaveAs(quotePath)
        ' The separate application quits so the saved file is not held open when the dialog loads
        ' it.
        source.Quit()

        Using host As New LingxingHost()
            host.OnModal("RandomQuoteImportMappingDialog", Sub(f) LingxingHost.Call(f, "OkButton_Click", Nothing, EventArgs.Empty))
            ' The InputDialog handler reads this variable each time it runs, so setting it to 3
            ' later changes the next answer.
            Dim quoteCount = "20"
            host.OnModal("InputDialog", Sub(f)
                                            LingxingHost.Field(Of TextBox)(f, "txtInput").Text = quoteCount
                                            f.DialogResult = DialogResult.OK
                                        End Sub)
            随机数报价.RandomQuoteModule.Execute()
            Dim dlg = LingxingHost.OpenForm(Of RandomQuoteWinFormsDialog)()
            LingxingHost.Call(dlg, "LoadWorkbook", quotePath)
            LingxingHost.Call(dlg, "BtnImportAll_Click", Nothing, EventArgs.Empty)
            LingxingHost.Call(dlg, "BtnGenerate_Click", Nothing, EventArgs.Empty)
            Assert.Contains("报价份数必须是 1 到 10 之间的整数。", host.Messages.Last())

            quoteCount = "3"
            LingxingHost.Call(dlg, "BtnGenerate_Click", Nothing, EventArgs.Empty)
            Dim sheet = LingxingHost.Field(Of Object)(dlg, "_currentSheet")
            ' Column of the 副3单价 header in the sheet the dialog works on. A value not above 0
            ' fails the test, with the messages so far as the failure text.
            Dim thirdUnitPrice = CInt(LingxingHost.Call(dlg, "FindHeaderColumn", sheet, "副3单价"))
            Assert.True(thirdUnitPrice > 0, String.Join(" / ", host.Messages))
            Dim prices = Enumerable.Range(3, 3).Select(Function(r) CStr(LingxingHost.Call(dlg, "GetCellText", sheet, r, thirdUnitPrice))).ToArray()
            Assert.All(prices, Sub(p) Assert.True(Decimal.Parse(p) > 0D, p))

            ' 一键调价 with 1.05 shows the total times 1.05, and pressing it again changes nothing.
            Dim adjusted As New List(Of String)()
            ' In the 副1 column, row 0 holds the total, row 1 the factor and row 2 the adjusted
            ' result. A total of 1000.00 is expected to become 1050.00. Both presses must give
            ' 1050.00, not 1102.50, which would come from applying the factor to an already
            ' adjusted total.
            host.OnModal("RandomQuoteTotalsDialog", Sub(f)
                                                       Dim grid = LingxingHost.Field(Of DataGridView)(f, "_grid")
                                                       adjusted.Add((Decimal.Parse(CStr(grid.Rows(0).Cells("Quote_副1").Value)) * 1.05D).ToString("0.00"))
                                                       grid.Rows(1).Cells("Quote_副1").Value = "1.05"
                                                       For press = 1 To 2
                                                           LingxingHost.Call(f, "ApplyButton_Click", Nothing, EventArgs.Empty)
                                                           adjusted.Add(CStr(grid.Rows(2).Cells("Quote_副1").Value))
                                                       Next
                                                       f.Close()
                                                   End Sub)
            LingxingHost.Call(dlg, "BtnTotals_Click", Nothing, EventArgs.Empty)
            ' adjusted(0) is the expected figure; the two later entries are the results of the two
            ' presses.
            Assert.Equal({adjusted(0), adjusted(0)}, adjusted.Skip(1).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Main prices come from (100.5 if i is a multiple of 3, else 100) plus 2 × (i \ 3). Rows 1 and
    ''' 2 are 100, rows 4 and 5 are 102, row 3 is 102.5, rows 7 and 8 are 104 and row 6 is 104.5,
    ''' rising to row 12 at 108.5. Each pair of equal prices therefore sits just below a single
    ''' higher price.
    ''' </summary>
    <Fact>
    Public Sub RandomQuote_EveryHigherMainPriceGetsAHigherSubPriceThanAllLowerOnes()
        ' Two items at the same main price are not ordered between themselves, so the next
        ' higher price must beat the higher of the two, not only its neighbour.
        Dim rows = Enumerable.Range(1, 12).Select(Function(i) New 随机数报价.RandomQuoteSourceRow With {
            .RowIndex = i, .MainUnitPrice = If(i Mod 3 = 0, 100.5D, 100D) + (i \ 3) * 2D, .Quantity = 1D,
            .GroupKey = "管", .SameItemKey = "管" & i.ToString()}).ToList()
        ' Each of suppliers 1 to 10 is generated separately. Every pair with a strictly higher
        ' main price must get a strictly higher sub price, and rows with equal main prices are
        ' never compared.
        For supplier = 1 To 10
            Dim result = New 随机数报价.RandomQuoteConstrainedPricingEngine().Generate(rows, supplier)
            Dim subPrice = result.Rows.ToDictionary(Function(r) r.RowIndex, Function(r) r.SubUnitPrice)
            For Each lower In rows
                For Each higher In rows.Where(Function(r) r.MainUnitPrice > lower.MainUnitPrice)
                    Assert.True(subPrice(higher.RowIndex) > subPrice(lower.RowIndex), $"supplier {supplier}: row {higher.RowIndex} {subPrice(higher.RowIndex)} <= row {lower.RowIndex} {subPrice(lower.RowIndex)}")
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The AI server is started, an API key is saved, and the database is pointed at a temporary
    ''' file for the run. A glossary with one pair is imported. A selection holding only the number
    ''' 12 is refused; then A1:A2, written to the right, puts the glossary translation in B1 and an
    ''' API translation in B2.
    ''' </summary>
    <Fact>
    Public Sub Translate_UsesTheGlossaryHitAndTranslatesTheRestThroughTheApi()
        TestHost.StartAiServer()
        Global.Cost.DordeLix.Settings.AiGlobalSettingsStore.Save(New Global.Cost.DordeLix.Settings.AiGlobalSettings() With {.ApiKey = "test-key"})
        Dim previousDatabase = Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride
        ' Points the app database at a fresh temporary file; the Finally puts the previous path
        ' back even if the test fails.
        Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = TestHost.TempFile("lingxing.sqlite")
        Try
            Using host As New LingxingHost()
                Dim glossaryPath = TestHost.TempFile("terms.xlsx")
                Dim glossaryBook = LingxingHost.App().Workbooks.Add()
                Dim terms = DirectCast(glossaryBook.Worksheets(1), Excel.Worksheet)
                terms.Name = "中英词库"
                ' Row 1 is the header, so only 综合单价 to All-in unit price counts as a pair, hence
                ' ImportedPairCount 1.
                terms.Range("A1:B2").Value2 = New Object(,) {{"中文", "英文"}, {"综合单价", "All-in unit price"}}
                glossaryBook.SaveAs(glossaryPath)
                glossaryBook.Close(False)
                Assert.Equal(1, 翻译.TranslateTermTemplateService.ImportTemplate(glossaryPath).ImportedPairCount)

                Dim ws = host.Sheet
                ws.Range("A1:A3").Value2 = New Object(,) {{"综合单价"}, {"土方开挖"}, {12}}
                ws.Range("A3").Select()
                翻译.TranslateModule.Execute()
                LingxingHost.Call(LingxingHost.OpenForm(Of TranslateWinFormsDialog)(), "ConfirmClicked", Nothing, EventArgs.Empty)
                ' Polls for the refusal instead of reading Messages.Last() right after the call.
                Assert.True(LingxingHost.WaitFor(Function() host.Messages.Any(Function(m) m.Contains("当前选区没有可翻译的文本单元格。"))))

                ws.Range("A1:A2").Select()
                翻译.TranslateModule.Execute()
                Dim dlg = LingxingHost.OpenForm(Of TranslateWinFormsDialog)()
                ' Writing to the right places each translation in column B beside its source.
                LingxingHost.Field(Of RadioButton)(dlg, "_rightRadio").Checked = True
                LingxingHost.Call(dlg, "ConfirmClicked", Nothing, EventArgs.Empty)
                ' The run ends with its summary message, after the cells are written.
                Assert.True(LingxingHost.WaitFor(Function() host.Messages.Count = 2), String.Join(" / ", host.Messages))
                Assert.Equal("All-in unit price", CStr(ws.Range("B1").Text))
                ' 土方开挖 is not in the glossary. The check fixes only the shape of the result: a
                ' bracketed prefix followed by the original text.
                Assert.Matches("^\[.+\] 土方开挖$", CStr(ws.Range("B2").Text))
            End Using
        Finally
            Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = previousDatabase
        End Try
    End Sub

    ''' <summary>
    ''' Text holding braces must come back whole, so B1 must end with the full 钢管{DN25}安装, braces
    ''' included, after the bracketed prefix. This run leaves a single message, its summary. The
    ''' database path is restored inside the Using block.
    ''' </summary>
    <Fact>
    Public Sub Translate_KeepsTheWholeTranslationOfATextWithBraces()
        Dim previousDatabase = Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride
        Using host As New LingxingHost()
            TestHost.StartAiServer()
            Global.Cost.DordeLix.Settings.AiGlobalSettingsStore.Save(New Global.Cost.DordeLix.Settings.AiGlobalSettings() With {.ApiKey = "test-key"})
            Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = TestHost.TempFile("braces.sqlite")
            Try
                Dim ws = host.Sheet
                ws.Range("A1").Value2 = "钢管{DN25}安装"
                ws.Range("A1").Select()
                翻译.TranslateModule.Execute()
                Dim dlg = LingxingHost.OpenForm(Of TranslateWinFormsDialog)()
                LingxingHost.Field(Of RadioButton)(dlg, "_rightRadio").Checked = True
                LingxingHost.Call(dlg, "ConfirmClicked", Nothing, EventArgs.Empty)
                Assert.True(LingxingHost.WaitFor(Function() host.Messages.Count = 1), String.Join(" / ", host.Messages))
                Assert.Matches("^\[.+\] 钢管\{DN25\}安装$", CStr(ws.Range("B1").Text))
            Finally
                Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = previousDatabase
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Checks only that Execute opens the ParameterExtractWinFormsDialog.
    ''' </summary>
    <Fact>
    Public Sub ParameterExtract_ForwardsToTheParameterExtractDialog()
        Using host As New LingxingHost()
            参数提取.ParameterExtractModule.Execute()
            Assert.NotNull(LingxingHost.OpenForm(Of ParameterExtractWinFormsDialog)())
        End Using
    End Sub

End Class
End Namespace
