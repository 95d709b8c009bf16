Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.SELREREN.管件表

Namespace SelrerenTests
    ''' <summary>管件表: double-clicking a rule multiplies the selected cells; templates round-trip.</summary>
    <Collection("Selreren")>
    Public Class PipeFittingTableTests

        Private Shared Function OpenDialog() As Form
            PipeFittingTableModule.Execute()
            Return TestHost.GetShared(Of Form)("SELREREN.管件表.PipeFittingTableModule", "_currentDialog")
        End Function

        Private Shared Function RuleLabel(dialog As Form, key As String) As Label
            ' Rule keys are matched against label Tags ignoring case, and First throws when no
            ' rule label has the key.
            Return TestHost.AllControls(dialog).OfType(Of Label)().First(Function(l) String.Equals(CStr(l.Tag), key, StringComparison.OrdinalIgnoreCase))
        End Function

        <Fact>
        Public Sub DoubleClickRule_WrapsSelectedCells_AndImportedTemplateChangesTheFactor()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ' The key is built from a 专业, a material and an index; the formulas below show
                ' that this rule's factor is 1.2.
                Dim key = PipeFittingTableCatalog.BuildFormulaKey("暖通专业", "镀锌钢管", 1)
                ws.Range("A3").Value2 = 5
                ws.Range("B2").Value2 = 10
                ws.Range("B3").Formula = "=A3*2"
                ws.Range("B4").Value2 = "说明"
                ' The selection mixes a constant, a formula and text so each case of the wrapping
                ' is covered.
                ws.Range("B2:B4").Select()
                TestHost.Call(dialog, "Cell_DoubleClick", RuleLabel(dialog, key), EventArgs.Empty)

                ' A constant becomes ROUND((value)*factor,2). For B3 the existing formula loses
                ' its leading = and is wrapped the same way, so 5×2×1.2 gives 12.
                Assert.Equal("=ROUND((10)*1.2,2)", CStr(ws.Range("B2").Formula))
                Assert.Equal("=ROUND((A3*2)*1.2,2)", CStr(ws.Range("B3").Formula))
                Assert.Equal(12.0, CDbl(ws.Range("B3").Value2))
                ' Text cells are left untouched instead of failing the whole selection.
                Assert.Equal("说明", CStr(ws.Range("B4").Value2))

                ' Download the template, change the factor of that row, import it again.
                Dim exported = TestHost.TempFile("管件表导入模板.xlsx")
                Using answers As New ModalAnswerer() With {.FilePath = exported}
                    TestHost.Click(dialog, "DownloadTemplate_Click")
                End Using
                Dim table = Global.Cost.OpenXmlWorkbookTableHelper.ReadWorksheetTable(exported, "模板数据")
                ' The first row whose column 1 is 镀锌钢管 has its column 4 set to 1.3. C2 below shows
                ' this is the factor the rule uses after the import.
                Dim dataRow = table.First(Function(r) r.Count > 1 AndAlso r(1) = "镀锌钢管")
                dataRow(4) = "1.3"
                Dim edited = TestHost.TempFile("管件表导入模板.xlsx")
                Dim sheet As New Global.Cost.OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "模板数据"}
                sheet.Rows.AddRange(table)
                Global.Cost.OpenXmlWorkbookTableHelper.ExportWorkbook(edited, {sheet})

                Using answers As New ModalAnswerer() With {.FilePath = edited}
                    TestHost.Click(dialog, "ImportTemplate_Click")
                    ' The success message also reports the rule count, 13 here, so an import that
                    ' dropped or added rules would fail this check.
                    Assert.Contains(answers.Messages, Function(m) m.StartsWith("导入成功") AndAlso m.Contains("规则条数：13 条"))
                End Using

                ws.Range("C2").Value2 = 10
                ws.Range("C2").Select()
                TestHost.Call(dialog, "Cell_DoubleClick", RuleLabel(dialog, key), EventArgs.Empty)
                ' The same key now applies factor 1.3: the cell holds 10×1.3 inside ROUND.
                Assert.Equal("=ROUND((10)*1.3,2)", CStr(ws.Range("C2").Formula))
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub DoubleClickRule_OnAMergedCell_WrapsItOnce()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                Dim key = PipeFittingTableCatalog.BuildFormulaKey("暖通专业", "无缝钢管", 0)
                ws.Range("B2").Value2 = 10
                ws.Range("B2:C2").Merge()
                ' The merged area spans B2 and C2, but only the top-left cell holds the value.
                ws.Range("B2:C2").Select()
                TestHost.Call(dialog, "Cell_DoubleClick", RuleLabel(dialog, key), EventArgs.Empty)

                ' Wrapped once: a second pass over the merged cell would nest another ROUND, and
                ' 10×1.25=12.5 shows the factor was applied a single time.
                Assert.Equal("=ROUND((10)*1.25,2)", CStr(ws.Range("B2").Formula))
                Assert.Equal(12.5, CDbl(ws.Range("B2").Value2))
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub DoubleClickRule_OnTextOnlySelection_SaysSoAndWritesNothing()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ws.Range("B2").Value2 = "管件"
                ws.Range("B2").Select()
                ' Any rule label works, since the selection holds no number to multiply.
                Dim label = TestHost.AllControls(dialog).OfType(Of Label)().First(Function(l) Not String.IsNullOrEmpty(CStr(l.Tag)))
                Using answers As New ModalAnswerer()
                    TestHost.Call(dialog, "Cell_DoubleClick", label, EventArgs.Empty)
                    ' The full message list is compared, so exactly this one message appears.
                    Assert.Equal({"选中区域未找到可计算的数值单元格。"}, answers.Messages)
                End Using
                ' The text is unchanged: no formula is written when no numeric cell is found.
                Assert.Equal("管件", CStr(ws.Range("B2").Value2))
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub
    End Class
End Namespace
