Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.资料整理

Namespace WorksheetTests

''' <summary>
''' 询价单整理 from its entry: the fields are filled by double-clicking cells, and the workbook is
''' saved under its built name into the library, with an entry in each category folder (index
''' links or full copies).
''' </summary>
Public Class InquiryTests
    Implements IDisposable

    Private Const ModuleType As String = "Cost.工作表工具.资料整理.InquiryDocumentOrganizerModule"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        If dlg IsNot Nothing AndAlso Not dlg.IsDisposed Then dlg.Close()
        WorksheetHost.CloseAll()
    End Sub

    Private Shared Function OpenFilledDialog(root As String, modeIndex As Integer) As Form
        ' The one row holds the major, brand, product, project and date in that order. The saved
        ' name joins them with underscores and writes the date without its dashes.
        Dim book = WorksheetHost.NewBook("询价单", New Object() {"给排水", "格兰富", "变频水泵", "BJXM", "2024-05-01"})
        InquiryDocumentOrganizerModule.Execute()
        Dim dlg = WorksheetHost.GetShared(Of Form)(ModuleType, "_currentDialog")
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        For col = 1 To 4
            ' Each double-click must be handled (returns True) and fills the next field in turn
            ' from columns A to D.
            Assert.True(WorksheetHost.DoubleClick(CType(sheet.Cells(1, col), Excel.Range)))
        Next
        ' The date box starts with today's date; the user picks it before taking the date cell.
        WorksheetHost.Call(dlg, "SelectField", InquiryDocumentField.DocumentDate)
        Assert.True(WorksheetHost.DoubleClick(CType(sheet.Cells(1, 5), Excel.Range)))
        WorksheetHost.Field(Of TextBox)(dlg, "txtRootFolder").Text = root
        ' Mode 0 writes .url index links into the category folders and mode 1 writes full copies,
        ' as the assertions below check.
        WorksheetHost.Field(Of ComboBox)(dlg, "cmbMode").SelectedIndex = modeIndex
        Return dlg
    End Function

    <Fact>
    Public Sub Organizer_SavesUnderTheBuiltName_IntoTheCategoryFolders_InEachModeInTurn()
        WorksheetHost.App()
        Dim root = WorksheetHost.NewFolder("inquiry")
        Dim dlg = OpenFilledDialog(root, 0)
        Dim fileName = "给排水_格兰富_变频水泵_BJXM_20240501.xlsx"
        Dim master = Path.Combine(root, "询价单总库", fileName)
        ' The second mode saves the same workbook again in the same session.
        For Each modeIndex In {0, 1}
            WorksheetHost.Field(Of ComboBox)(dlg, "cmbMode").SelectedIndex = modeIndex
            Using answers As New ModalAnswerer()
                WorksheetHost.Click(dlg, "SaveAndClassify")
                Assert.StartsWith("询价单已整理完成。", Assert.Single(answers.Messages))
            End Using

            Assert.True(File.Exists(master))
            Assert.Equal(master, WorksheetHost.App().ActiveWorkbook.FullName)
            For Each folder In {"按专业\给排水", "按品牌\格兰富", "按产品\变频水泵", "按项目\BJXM"}
                Dim dir = Path.Combine(root, folder.Replace("\"c, Path.DirectorySeparatorChar))
                If modeIndex = 0 Then
                    Dim link = Path.Combine(dir, "给排水_格兰富_变频水泵_BJXM_20240501.url")
                    ' The link file holds the library file's URI. AbsoluteUri percent-encodes the
                    ' non-ASCII characters, so the check uses that form.
                    Assert.Contains(New Uri(master).AbsoluteUri, File.ReadAllText(link))
                Else
                    ' In copy mode each category folder holds a byte-for-byte copy of the library
                    ' file.
                    Assert.Equal(File.ReadAllBytes(master), File.ReadAllBytes(Path.Combine(dir, fileName)))
                End If
            Next
        Next
    End Sub

    <Fact>
    Public Sub OrganizerDialog_EmptyBrand_IsRefused()
        WorksheetHost.App()
        Dim root = WorksheetHost.NewFolder("inquiry-empty")
        Dim dlg = OpenFilledDialog(root, 0)
        WorksheetHost.Field(Of Dictionary(Of InquiryDocumentField, TextBox))(dlg, "_textBoxes")(InquiryDocumentField.Brand).Text = ""
        Using answers As New ModalAnswerer()
            WorksheetHost.Click(dlg, "SaveAndClassify")
            Assert.Equal({"请填写品牌名。"}, answers.Messages.ToArray())
        End Using
        ' The refusal comes before anything is written: the root folder stays empty.
        Assert.Empty(Directory.GetFileSystemEntries(root))
    End Sub
End Class
End Namespace
