Imports System.Drawing
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SelrerenTests
    ''' <summary>审核: the project audit dialog and the audit rules it runs.</summary>
    <Collection("Selreren")>
    Public Class ProjectAuditTests

        ''' <summary>
        ''' A cost sheet in the template's columns (I quantity, J..Q amounts), data from row 5:
        ''' rows 5 and 6 are the same item at different unit prices, P7 holds a #REF! formula and
        ''' the subtotal I9 sums I5:I7 although I8 is filled.
        ''' </summary>
        Private Shared Function BuildCostSheet() As Excel.Worksheet
            ' The J formula gives the full unit price L*K+M: row 5 is 20*1.05+5=26, row 6 is
            ' 20*1.05+9=30, row 7 is 110 and row 8 is 4. P = I*J, so P5=260 and P6=150. I9 sums
            ' I5:I7 to 10+5+2=17 and leaves out I8=4.
            Dim ws = CType(TestHost.NewBook("成本").Worksheets(1), Excel.Worksheet)
            ws.Range("B3").Value2 = "项目名称"
            ws.Range("I3").Value2 = "合计工程量A"
            ' Each entry holds, in order: row, name (B), spec (C), unit (D), quantity (I), loss
            ' rate (K), material price (L), other price (M) and brand (Q).
            Dim items = {
                New Object() {5, "镀锌钢管", "DN25", "m", 10, 1.05, 20, 5, "品牌A"},
                New Object() {6, "镀锌钢管", "DN25", "m", 5, 1.05, 20, 9, "品牌A"},
                New Object() {7, "闸阀", "DN50", "个", 2, 1, 100, 10, "品牌B"},
                New Object() {8, "弯头", "DN25", "个", 4, 1, 3, 1, "品牌C"}}
            For Each item In items
                Dim r As Integer = CInt(item(0))
                ws.Range("B" & r).Value2 = item(1)
                ws.Range("C" & r).Value2 = item(2)
                ws.Range("D" & r).Value2 = item(3)
                ws.Range("I" & r).Value2 = item(4)
                ws.Range("K" & r).Value2 = item(5)
                ws.Range("L" & r).Value2 = item(6)
                ws.Range("M" & r).Value2 = item(7)
                ws.Range("J" & r).Formula = $"=L{r}*K{r}+M{r}"
                ws.Range("N" & r).Formula = $"=I{r}*K{r}*L{r}"
                ws.Range("O" & r).Formula = $"=I{r}*M{r}"
                ws.Range("P" & r).Formula = $"=I{r}*J{r}"
                ws.Range("Q" & r).Value2 = item(8)
            Next
            ' P7 is overwritten after the loop, so it is the only cell whose formula holds #REF!.
            ws.Range("P7").Formula = "=#REF!*J7"
            ws.Range("B9").Value2 = "小计"
            ws.Range("I9").Formula = "=SUM(I5:I7)"
            Return ws
        End Function

        ''' <summary>
        ''' Execute does not return the dialog, so it is read from the module's shared
        ''' _currentDialog.
        ''' </summary>
        Private Shared Function OpenDialog() As Form
            Global.Cost.SELREREN.审核.ProjectAuditModule.Execute()
            Return TestHost.GetShared(Of Form)("SELREREN.审核.ProjectAuditModule", "_currentDialog")
        End Function

        ''' <summary>
        ''' The combos take column letters, and an empty string leaves the quantity column unmapped.
        ''' Detail rows start at row 5 to match BuildCostSheet.
        ''' </summary>
        Private Shared Sub MapColumns(dialog As Form, totalQty As String, rangeStart As String)
            TestHost.Field(Of ComboBox)(dialog, "cboColTotalQty").SelectedItem = totalQty
            TestHost.Field(Of ComboBox)(dialog, "cboColRangeStart").SelectedItem = rangeStart
            TestHost.Field(Of NumericUpDown)(dialog, "nudStartRow").Value = 5
        End Sub

        ''' <summary>
        ''' The dialog's _issues are copied into a list, so each call reflects the latest scan.
        ''' </summary>
        Private Shared Function Issues(dialog As Form) As List(Of Global.Cost.FormulaAuditIssueRow)
            Return TestHost.Field(Of IEnumerable(Of Global.Cost.FormulaAuditIssueRow))(dialog, "_issues").ToList()
        End Function

        <Fact>
        Public Sub Scan_ListsRefErrorWrongSumAndUnitPriceMismatch_AndMarksThem()
            Dim ws = BuildCostSheet()
            Dim dialog = OpenDialog()
            Try
                ' P7's fill is read before any marking, so the check after Close can prove the
                ' mark was taken off.
                Dim originalColor = ws.Range("P7").Interior.Color
                MapColumns(dialog, "I", "J")
                Using answers As New ModalAnswerer()
                    TestHost.Click(dialog, "btnScan_Click")
                    Assert.Contains(answers.Messages, Function(m) m.StartsWith("扫描完成"))
                End Using

                Dim found = Issues(dialog)
                Assert.Contains(found, Function(i) i.RuleName = "REF错误" AndAlso i.Address = "P7")
                ' The suggested range I5:I8 runs the sum down to the last filled detail row above
                ' the 小计 row.
                Assert.Contains(found, Function(i) i.RuleName = "合计范围疑似漏算" AndAlso i.Address = "I9" AndAlso i.SuggestedAddress = "I5:I8")
                Dim priceIssues = found.Where(Function(i) i.RuleName = "全费用综合单价不一致").Select(Function(i) i.Address).OrderBy(Function(a) a).ToList()
                ' J5 and J6 share name, spec and unit but hold 26 and 30. Both rows of that group
                ' are reported, while J7 and J8 stand alone and are not.
                Assert.Equal({"J5", "J6"}, priceIssues)

                Using New ModalAnswerer()
                    TestHost.Click(dialog, "btnMark_Click")
                End Using
                ' Interior.Color is an OLE colour, so orange is converted with
                ' ColorTranslator.ToOle before comparing.
                Dim orange = ColorTranslator.ToOle(Color.Orange)
                Assert.Equal(orange, CInt(ws.Range("P7").Interior.Color))
                Assert.Equal(orange, CInt(ws.Range("I9").Interior.Color))

                ' Close stays inside the Try, before the assertion, because closing the dialog is
                ' what restores P7's original fill.
                dialog.Close()
                Assert.Equal(CInt(originalColor), CInt(ws.Range("P7").Interior.Color))
            Finally
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Scan_WithoutQuantityColumn_AsksForTheMappingAndFindsNothing()
            Dim ws = BuildCostSheet()
            Dim dialog = OpenDialog()
            Try
                ' With no quantity column mapped, the scan only asks for 合计工程量 and leaves _issues
                ' empty.
                MapColumns(dialog, "", "J")
                Using answers As New ModalAnswerer()
                    TestHost.Click(dialog, "btnScan_Click")
                    Assert.Contains(answers.Messages, Function(m) m.Contains("合计工程量"))
                End Using
                Assert.Empty(Issues(dialog))
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Scan_WithDataChecksOffThenOnAgain_LeavesThemOutOnlyOnce()
            Dim ws = BuildCostSheet()
            Dim dialog = OpenDialog()
            Try
                MapColumns(dialog, "I", "J")
                Dim dataCheck = TestHost.Field(Of CheckBox)(dialog, "chkDataCheck")
                Using New ModalAnswerer()
                    ' The unit-price rule belongs to 数据检查. With the box cleared it is left out of
                    ' that scan only. After the box is ticked again, the next scan reports it once
                    ' more.
                    dataCheck.Checked = False
                    TestHost.Click(dialog, "btnScan_Click")
                    Assert.DoesNotContain(Issues(dialog), Function(i) i.Category = "数据检查")
                    dataCheck.Checked = True
                    TestHost.Click(dialog, "btnScan_Click")
                End Using
                Assert.Contains(Issues(dialog), Function(i) i.RuleName = "全费用综合单价不一致")
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        Private Shared Function Scan(ws As Excel.Worksheet, rule As Global.Cost.IAuditRule) As List(Of Global.Cost.FormulaAuditIssueRow)
            Dim mapping As New Global.Cost.AuditColumnMapping() With {
                .ColTotalQty = "I", .ColUnitPrice = "J", .ColLossRate = "K", .ColMaterialPrice = "L", .ColOtherPrice = "M",
                .ColMaterialTotal = "N", .ColOtherTotal = "O", .ColTotal = "P", .ColBrand = "Q", .StartRow = 5}
            Return Global.Cost.FormulaAuditEngine.ScanRanges(TestHost.App(), New List(Of Excel.Range) From {ws.UsedRange},
                                                            New List(Of Global.Cost.IAuditRule) From {rule}, New List(Of String)(),
                                                            columnMapping:=mapping)
        End Function

        <Fact>
        Public Sub UnitPriceRule_ReportsEveryRowOfAMismatchedGroupButNotZeroQuantityRowsOrOtherUnits()
            Dim ws = BuildCostSheet()
            Try
                ' Same name and feature in another unit is another item; a zero quantity row is left out.
                ws.Range("B10:D10").Value2 = New Object(,) {{"镀锌钢管", "DN25", "米"}}
                ws.Range("J10").Value2 = 99
                ws.Range("I10").Value2 = 3
                ws.Range("B11:D11").Value2 = New Object(,) {{"镀锌钢管", "DN25", "m"}}
                ws.Range("J11").Value2 = 26
                ws.Range("I11").Value2 = 0
                Dim found = Scan(ws, New Global.Cost.UnitPriceConsistencyRule())
                Assert.Equal({"J5", "J6"}, found.Select(Function(i) i.Address).OrderBy(Function(a) a).ToArray())
                ' Each summary lists the group's differing prices, 26 and 30.
                Assert.All(found, Sub(i) Assert.Contains("26、30", i.Summary))
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub FormulaAndValueRules_FlagWrongTotalsAndEmptyRates_ButSparesRoundingAndDiagonalTotalRows()
            Dim ws = BuildCostSheet()
            Try
                ' The expected totals are P5=10*26=260 and P6=5*30=150. P5 is off by 0.004 and is
                ' spared as rounding. P6 is off by 0.02 and is reported.
                ws.Range("P5").Value2 = 260.004
                ws.Range("P6").Value2 = 150.02
                ' With K8=0, J8 becomes 3*0+1=1 and P8=4*1, which still agrees with I8*J8, so P8
                ' must not be flagged.
                ws.Range("K8").Value2 = 0
                ' K9 on the 小计 row is empty but carries a down-diagonal border. The loss-rate rule
                ' reports only K8, so the diagonal-marked row is spared.
                ws.Range("K9").Borders(Excel.XlBordersIndex.xlDiagonalDown).LineStyle = Excel.XlLineStyle.xlContinuous
                Dim totals = Scan(ws, New Global.Cost.ColumnFormulaCheckRule("合价公式", "ColTotal", {"ColTotalQty", "ColUnitPrice"}, "合计工程量*全费用综合单价"))
                Assert.Contains(totals, Function(i) i.Address = "P6")
                Assert.DoesNotContain(totals, Function(i) i.Address = "P5" OrElse i.Address = "P8")

                Dim rates = Scan(ws, New Global.Cost.ColumnValueCheckRule("损耗率", "ColLossRate", True))
                Assert.Equal({"K8"}, rates.Select(Function(i) i.Address).ToArray())
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub SumRule_StopsAtTheHeaderRightAboveTheDetailRows()
            Dim ws = BuildCostSheet()
            Try
                ' With the header 数量 directly above row 5 and I9 already summing I5:I8, the sum
                ' rule finds nothing. The detail range stops at that header.
                ws.Range("I4").Value2 = "数量"
                ws.Range("I9").Formula = "=SUM(I5:I8)"
                Assert.Empty(Scan(ws, New Global.Cost.SumRangeRule()))
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub ExternalLinkRule_FlagsALinkToAnotherBook_ButNotBracketsInText()
            Dim ws = BuildCostSheet()
            Try
                ' R5 has brackets only inside a text literal. R6 refers to a sheet in another
                ' workbook by path, and only R6 is reported.
                ws.Range("R5").Formula = "=B5&""[含税]"""
                ws.Range("R6").Formula = "='D:\价格\[价格库.xlsx]主材'!$B$2*I6"
                Assert.Equal({"R6"}, Scan(ws, New Global.Cost.ExternalLinkRule()).Select(Function(i) i.Address).ToArray())
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub HardcodedNumberRule_SkipsDigitsOfASheetNameButNotANumberBeforeOne()
            Dim ws = BuildCostSheet()
            Try
                Dim book = CType(ws.Parent, Excel.Workbook)
                ' Both sheets exist so the references below resolve. The digits in the quoted name
                ' 2024年(调整) are not reported as hard-coded numbers.
                CType(book.Worksheets.Add(After:=ws), Excel.Worksheet).Name = "2024年(调整)"
                CType(book.Worksheets.Add(After:=ws), Excel.Worksheet).Name = "调整"
                ws.Range("R5").Formula = "='2024年(调整)'!B3*I5"
                ' The constant 1.13 sits inside brackets next to a reference to sheet 调整 and is
                ' still reported, with 1.13 in the summary.
                ws.Range("R6").Formula = "=(I6*1.13)-(调整!B3)"
                Dim found = Scan(ws, New Global.Cost.HardcodedNumberRule())
                Assert.Equal({"R6"}, found.Select(Function(i) i.Address).ToArray())
                Assert.Contains("1.13", found(0).Summary)
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub AutoFix_WidensTheShortSumAndClearsTheBrokenReference()
            Dim ws = BuildCostSheet()
            Try
                ' Issues from both rules are collected before one AutoFix call, which gets the
                ' same rule list so each issue can be handled by its rule.
                Dim rules As New List(Of Global.Cost.IAuditRule) From {New Global.Cost.SumRangeRule(), New Global.Cost.RefErrorRule()}
                Dim found As New List(Of Global.Cost.FormulaAuditIssueRow)()
                For Each rule In rules
                    found.AddRange(Scan(ws, rule))
                Next
                Dim outcome = Global.Cost.FormulaAuditEngine.AutoFix(TestHost.App(), found, rules)
                ' Item1 is 2, one for each issue found: the short sum in I9 and the #REF! in P7.
                Assert.Equal(2, outcome.Item1)
                Assert.Equal("=SUM(I5:I8)", CStr(ws.Range("I9").Formula))
                ' After widening, the sum is 10+5+2+4=21.
                Assert.Equal(21.0, CDbl(ws.Range("I9").Value2))
                ' The broken P7 is cleared of its formula rather than repaired.
                Assert.False(CBool(ws.Range("P7").HasFormula))
            Finally
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub UnitPriceCheck_AppliesAndRestoresInTheCheckedWorkbookWhenAnotherIsActive()
            ' 钢筋 appears twice with prices 10 and 12, and 水泥 appears once. Selecting A1:B4 gives
            ' the module its range.
            Dim ws = TestHost.NewSheet(New Object() {"名称", "单价"}, New Object() {"钢筋", 10}, New Object() {"钢筋", 12}, New Object() {"水泥", 5})
            Dim other As Excel.Worksheet = Nothing
            Dim dlg As Global.Cost.UnitPriceConsistencyCheckWinFormsDialog = Nothing
            Try
                ws.Range("A1:B4").Select()
                Global.Cost.零星工具箱.同材异价.UnitPriceConsistencyCheckModule.Execute()
                dlg = TestHost.OpenForm(Of Global.Cost.UnitPriceConsistencyCheckWinFormsDialog)()
                TestHost.Call(dlg, "LoadColumnsFromSelection")
                ' Checking key column 0 (名称) groups the rows by name. Only the 钢筋 group differs in
                ' price, so B2 is filled and B4 keeps the unmarked colour used as the reference
                ' below.
                TestHost.Field(Of CheckedListBox)(dlg, "clbKeyColumns").SetItemChecked(0, True)
                TestHost.Call(dlg, "btnDetect_Click", Nothing, EventArgs.Empty)
                Dim unmarked = CDbl(ws.Range("B4").Interior.Color)
                Assert.NotEqual(unmarked, CDbl(ws.Range("B2").Interior.Color))

                ' Another workbook, whose sheet has the same name, is now the active one.
                other = TestHost.NewSheet(New Object() {"名称", "单价"}, New Object() {"其他", 1}, New Object() {"其他", 2})
                Dim grid = TestHost.Field(Of DataGridView)(dlg, "dataGridView")
                grid.ClearSelection()
                ' Row 0 of the result grid is selected, and the confirmation is answered Yes. The
                ' group's price is applied to ws, B3 becomes equal to B2, and the active
                ' workbook's B2 and B3 keep 1 and 2.
                grid.Rows(0).Selected = True
                Using ModalAnswerer.Returning(Function(f) DialogResult.Yes)
                    TestHost.Call(dlg, "ContextMenu_ApplyToGroup", Nothing, EventArgs.Empty)
                End Using
                Assert.Equal(CDbl(ws.Range("B2").Value2), CDbl(ws.Range("B3").Value2))
                Assert.Equal({1.0, 2.0}, {CDbl(other.Range("B2").Value2), CDbl(other.Range("B3").Value2)})

                ' Checking the other workbook first takes the marks off the first one.
                other.Range("A1:B3").Select()
                ' A new check on the other sheet removes the fills from ws first, so B2 and B3
                ' return to the unmarked colour.
                TestHost.Call(dlg, "LoadColumnsFromSelection")
                TestHost.Field(Of CheckedListBox)(dlg, "clbKeyColumns").SetItemChecked(0, True)
                TestHost.Call(dlg, "btnDetect_Click", Nothing, EventArgs.Empty)
                Assert.Equal(unmarked, CDbl(ws.Range("B2").Interior.Color))
                Assert.Equal(unmarked, CDbl(ws.Range("B3").Interior.Color))
            Finally
                ' The dialog closes before the books, and the second book is closed only if the
                ' test got far enough to create it.
                If dlg IsNot Nothing Then dlg.Close()
                If other IsNot Nothing Then CType(other.Parent, Excel.Workbook).Close(SaveChanges:=False)
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub
    End Class
End Namespace
