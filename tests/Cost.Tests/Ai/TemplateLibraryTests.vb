Imports System.Windows.Forms
Imports Cost.TemplateLibrary
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>模板库: import a template, load it into the active workbook, export it, delete it.</summary>
<Collection("Ai")>
Public Class TemplateLibraryTests

    <Fact>
    Public Sub ImportLoadExportDelete()
        Dim app = AiHost.App()
        For Each existing In TemplateLibraryService.GetTemplates()
            TemplateLibraryService.DeleteTemplate(existing)
        Next
        Dim source = AiHost.SaveWorkbook("报价模板.xlsx",
            New Object() {"序号", "项目名称", "单位", "工程量"},
            New Object() {1, "防火阀", "个", 2})

        Dim target = AiHost.NewSheet(New Object() {"原有内容"})
        Dim targetBook = CType(target.Parent, Excel.Workbook)
        Dim sheetsBefore = targetBook.Worksheets.Count

        Using closer = ModalAnswerer.Returning(Function(f) DialogResult.Yes)
            TemplateLibraryModule.Execute()
            Dim dialog = AiHost.OpenForm(Of TemplateLibraryWinFormsDialog)()
            Assert.NotNull(dialog)
            Try
                ' 导入模板 copies the picked files into the store; the list then shows them.
                Assert.Equal(1, TemplateLibraryService.ImportTemplates(app, {source}))
                AiHost.Call(dialog, "Refresh_Click", dialog, EventArgs.Empty)
                Dim buttons = AiHost.AllControls(dialog).OfType(Of Button)().Where(Function(b) TypeOf b.Tag Is TemplateLibraryItem).ToList()
                Dim nameButton = buttons.Single(Function(b) b.Text = "报价模板")
                Dim item = CType(nameButton.Tag, TemplateLibraryItem)

                ' Clicking the name loads the template's sheet into the active workbook.
                AiHost.Call(dialog, "TemplateName_Click", nameButton, EventArgs.Empty)
                Assert.Equal(sheetsBefore + 1, targetBook.Worksheets.Count)
                Dim loaded = targetBook.Worksheets.Cast(Of Excel.Worksheet)().Last()
                Assert.Equal("项目名称", AiHost.Text(loaded, 1, 2))
                Assert.Equal("防火阀", AiHost.Text(loaded, 2, 2))

                ' 导出选中 copies the checked templates to a folder.
                Dim exportFolder = Path.GetDirectoryName(AiHost.TempFile("x"))
                Assert.Equal(1, TemplateLibraryService.ExportTemplates({item}, exportFolder))
                Assert.True(File.Exists(Path.Combine(exportFolder, "报价模板.xlsx")))

                ' 删除 asks, then removes it from the store and the list.
                Dim deleteButton = buttons.Single(Function(b) b IsNot nameButton AndAlso b.Tag Is item)
                AiHost.Call(dialog, "DeleteTemplate_Click", deleteButton, EventArgs.Empty)
                Assert.Empty(TemplateLibraryService.GetTemplates())
                Assert.False(File.Exists(item.FilePath))
                ' The rows the refresh removed are disposed once the click is over.
                Application.DoEvents()
                Assert.True(deleteButton.IsDisposed)
            Finally
                dialog.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FileReadFallbackTakesTextFromTheSharedStrings()
        AiHost.App()
        Dim source = AiHost.SaveWorkbook("共享文字模板.xlsx",
            New Object() {"序号", "项目名称", "单位"},
            New Object() {1, "防火阀", "个"})
        ' The sheets as read from the file when Excel cannot open it.
        Dim sheets = CType(AiHost.CallShared("TemplateLibrary.TemplateLibraryService", "ReadOpenXmlTemplateSheets", source), IList)
        Dim rows = CType(sheets(0).GetType().GetProperty("Rows").GetValue(sheets(0)), List(Of List(Of String)))
        Assert.Equal({"序号", "项目名称", "单位"}, rows(0).ToArray())
        Assert.Equal({"1", "防火阀", "个"}, rows(1).ToArray())
    End Sub
End Class
End Namespace
