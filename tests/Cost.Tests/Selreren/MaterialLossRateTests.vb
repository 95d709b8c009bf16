Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.SELREREN.主材损耗率表

Namespace SelrerenTests
    ''' <summary>主材损耗率表: write a rate or a diagonal into the selection; templates round-trip.</summary>
    <Collection("Selreren")>
    Public Class MaterialLossRateTests

        Private Shared Function OpenDialog() As Form
            MaterialLossRateModule.Execute()
            ' Execute keeps the dialog it opens in a shared _currentDialog field, and the test
            ' reads it back from there to drive the handlers directly.
            Return TestHost.GetShared(Of Form)("SELREREN.主材损耗率表.MaterialLossRateModule", "_currentDialog")
        End Function

        Private Shared Function LabelTagged(dialog As Form, tag As String) As Label
            ' Rate labels carry their rate text as Tag and the diagonal cell carries DIAGONAL.
            ' First throws if no label has the tag, so the test fails early.
            Return TestHost.AllControls(dialog).OfType(Of Label)().First(Function(l) CStr(l.Tag) = tag)
        End Function

        <Fact>
        Public Sub DoubleClick_WritesRateOrDiagonal_AndImportedTemplateOffersTheNewRate()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ws.Range("C2:C3").Select()
                ' The handler is called directly with the label as sender, and every cell of the
                ' two-cell selection gets the same rate.
                TestHost.Call(dialog, "Cell_DoubleClick", LabelTagged(dialog, "1.016"), EventArgs.Empty)
                Assert.Equal(1.016, CDbl(ws.Range("C2").Value2))
                Assert.Equal(1.016, CDbl(ws.Range("C3").Value2))

                ws.Range("D2").Value2 = 5
                ws.Range("D2").Select()
                TestHost.Call(dialog, "Cell_DoubleClick", LabelTagged(dialog, "DIAGONAL"), EventArgs.Empty)
                ' The diagonal choice empties the cell, removing the 5 written above, and draws a
                ' continuous down-diagonal border instead of a number.
                Assert.True(String.IsNullOrEmpty(CStr(ws.Range("D2").Value2)))
                Assert.Equal(CInt(Excel.XlLineStyle.xlContinuous), CInt(ws.Range("D2").Borders(Excel.XlBordersIndex.xlDiagonalDown).LineStyle))

                ' Download the template, give the PPR pipe a new rate and import it again.
                Dim exported = TestHost.TempFile("主材损耗率表导入模板.xlsx")
                ' FilePath answers the save dialog, so the downloaded template lands in a temp
                ' file.
                Using New ModalAnswerer() With {.FilePath = exported}
                    TestHost.Click(dialog, "DownloadTemplate_Click")
                End Using
                Dim table = Global.Cost.OpenXmlWorkbookTableHelper.ReadWorksheetTable(exported, "模板数据")
                ' Rows come back as lists of strings. The Count guard skips short rows before
                ' column 1 (the material name) and column 3 (the rate being changed) are indexed.
                table.First(Function(r) r.Count > 3 AndAlso r(1) = "PPR塑料管")(3) = "1.025"
                Dim edited = TestHost.TempFile("主材损耗率表导入模板.xlsx")
                Dim sheet As New Global.Cost.OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "模板数据"}
                sheet.Rows.AddRange(table)
                ' The edited rows exist only in memory, so they are written to a fresh file under
                ' the same sheet name the download produced.
                Global.Cost.OpenXmlWorkbookTableHelper.ExportWorkbook(edited, {sheet})
                Using answers As New ModalAnswerer() With {.FilePath = edited}
                    TestHost.Click(dialog, "ImportTemplate_Click")
                    Assert.Contains(answers.Messages, Function(m) m.StartsWith("导入成功"))
                End Using

                ws.Range("E2").Select()
                ' A label tagged 1.025 exists only if the import rebuilt the table from the file,
                ' so finding it and writing 1.025 shows the new rate reached the dialog.
                TestHost.Call(dialog, "Cell_DoubleClick", LabelTagged(dialog, "1.025"), EventArgs.Empty)
                Assert.Equal(1.025, CDbl(ws.Range("E2").Value2))
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Import_OfATemplateWithoutTheRequiredColumns_IsRefusedAndKeepsTheTable()
            Dim dialog = OpenDialog()
            Try
                ' Tagged labels are the table's cells, so their count fingerprints the table
                ' before the import.
                Dim before = TestHost.AllControls(dialog).OfType(Of Label)().Count(Function(l) l.Tag IsNot Nothing)
                Dim bad = TestHost.TempFile("损耗率.xlsx")
                Dim sheet As New Global.Cost.OpenXmlWorkbookTableHelper.WorkbookSheet With {.Name = "模板数据"}
                ' Only a name column and a rate column, so the file lacks the columns the import
                ' requires.
                sheet.Rows.Add(New List(Of String) From {"名称", "损耗率"})
                sheet.Rows.Add(New List(Of String) From {"PPR塑料管", "9"})
                Global.Cost.OpenXmlWorkbookTableHelper.ExportWorkbook(bad, {sheet})
                Using answers As New ModalAnswerer() With {.FilePath = bad}
                    TestHost.Click(dialog, "ImportTemplate_Click")
                    ' Exactly one message, and it carries the failure prefix, so no success
                    ' message follows it.
                    Assert.Equal(1, answers.Messages.Count)
                    Assert.StartsWith("导入失败：", answers.Messages(0))
                End Using
                ' An unchanged count shows the refused import left the existing table in place.
                Assert.Equal(before, TestHost.AllControls(dialog).OfType(Of Label)().Count(Function(l) l.Tag IsNot Nothing))
            Finally
                dialog.Close()
                dialog.Dispose()
            End Try
        End Sub
    End Class
End Namespace
