Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.SELREREN.价格同步

Namespace SelrerenTests
    ''' <summary>价格同步: match rows by key columns between two sheets, preview, write the prices.</summary>
    <Collection("Selreren")>
    Public Class PriceSyncTests

        ''' <summary>
        ''' BuildBook makes one workbook with two sheets that share the header 编码/名称/单价. The source
        ''' has three priced rows. The target has no prices, and its codes are A02 in row 2, " A01"
        ''' with a leading space in row 3, and A09 in row 4, which the source lacks. The first test
        ''' expects C3 to receive 12.5, so the leading space still lets " A01" match A01.
        ''' </summary>
        Private Shared Function BuildBook() As Excel.Workbook
            Dim source = CType(TestHost.NewBook("源价格表").Worksheets(1), Excel.Worksheet)
            Dim book = CType(source.Parent, Excel.Workbook)
            source.Range("A1:C1").Value2 = New Object(,) {{"编码", "名称", "单价"}}
            source.Range("A2:C4").Value2 = New Object(,) {{"A01", "钢管", 12.5}, {"A02", "阀门", 80}, {"A03", "弯头", 3}}
            ' The target is added to the same workbook as the source, so both combos must list it
            ' under the same WorkbookFullName.
            Dim target = CType(book.Worksheets.Add(After:=source), Excel.Worksheet)
            target.Name = "目标清单"
            target.Range("A1:C1").Value2 = New Object(,) {{"编码", "名称", "单价"}}
            target.Range("A2:B4").Value2 = New Object(,) {{"A02", "阀门"}, {" A01", "钢管"}, {"A09", "未知"}}
            Return book
        End Function

        Private Shared Function OpenDialog(book As Excel.Workbook) As Form
            ' Execute returns without handing back the dialog, so the test reads the module's
            ' shared _currentDialog field to reach the dialog it opened.
            PriceSyncModule.Execute()
            Dim dialog = TestHost.GetShared(Of Form)("SELREREN.价格同步.PriceSyncModule", "_currentDialog")
            SelectSheet(dialog, "cboSourceSheet", book, "源价格表")
            SelectSheet(dialog, "cboTargetSheet", book, "目标清单")
            Return dialog
        End Function

        ''' <summary>
        ''' The combo items are read by reflection through DisplayText and WorkbookFullName. Both
        ''' must agree, so a sheet with the same name in another open workbook is not picked. If
        ''' nothing matches, the helper throws instead of leaving the earlier selection in place.
        ''' </summary>
        Private Shared Sub SelectSheet(dialog As Form, comboName As String, book As Excel.Workbook, sheetName As String)
            Dim combo = TestHost.Field(Of ComboBox)(dialog, comboName)
            For i = 0 To combo.Items.Count - 1
                Dim item = combo.Items(i)
                Dim t = item.GetType()
                If CStr(t.GetProperty("DisplayText").GetValue(item)) = sheetName AndAlso
                   CStr(t.GetProperty("WorkbookFullName").GetValue(item)) = book.FullName Then
                    combo.SelectedIndex = i
                    Return
                End If
            Next
            Throw New InvalidOperationException(sheetName & " not listed")
        End Sub

        ''' <summary>
        ''' The editor is a dialog field whose mappingGrid starts empty. AddEmptyMappingRow is
        ''' called first so that row 0 exists. Then that row's SourceColumn and TargetColumn cells
        ''' take the given values, which are column numbers or Nothing.
        ''' </summary>
        Private Shared Sub SetMapping(dialog As Form, editorName As String, sourceColumn As Object, targetColumn As Object)
            Dim editor = TestHost.Field(Of Control)(dialog, editorName)
            Dim grid = TestHost.Field(Of DataGridView)(editor, "mappingGrid")
            If grid.Rows.Count = 0 Then TestHost.Call(editor, "AddEmptyMappingRow")
            grid.Rows(0).Cells("SourceColumn").Value = sourceColumn
            grid.Rows(0).Cells("TargetColumn").Value = targetColumn
        End Sub

        <Fact>
        Public Sub PreviewThenSync_WritesPricesOfMatchedRowsOnly()
            Dim book = BuildBook()
            Dim dialog = OpenDialog(book)
            Try
                ' Matching is on column 1 (编码) in both sheets. Column 3 (单价) is copied from source
                ' to target.
                SetMapping(dialog, "matchMappingEditor", 1, 1)
                SetMapping(dialog, "writeMappingEditor", 3, 3)
                ' BuildPreview fills _preview and _itemPreview. A02 and A01 match, which gives 2;
                ' A09 does not, which gives 1.
                TestHost.Call(dialog, "BuildPreview")
                Dim preview = TestHost.Field(Of PriceSyncPreviewResult)(dialog, "_preview")
                Assert.Equal(2, preview.MatchedTargetRows)
                Assert.Equal(1, preview.UnmatchedTargetRows)
                ' The 目标 column shows the target's current (blank) price beside the source's.
                Dim valve = TestHost.Field(Of PriceSyncItemPreviewResult)(dialog, "_itemPreview").Rows.Single(Function(r) r.TargetRow = 2)
                Assert.Equal({"80"}, valve.SourceValues.ToArray())
                Assert.Equal({""}, valve.TargetValues.ToArray())

                ' ModalAnswerer closes the modal messages raised during ExecuteSync and records
                ' them; this run raises two.
                Using answers As New ModalAnswerer()
                    TestHost.Call(dialog, "ExecuteSync")
                    Assert.Equal(2, answers.Messages.Count)
                End Using
                Dim target = CType(book.Worksheets("目标清单"), Excel.Worksheet)
                ' C2 gets 80 from A02 and C3 gets 12.5 from A01. C4 belongs to A09, which has no
                ' source row, so it stays empty.
                Assert.Equal(80.0, CDbl(target.Range("C2").Value2))
                Assert.Equal(12.5, CDbl(target.Range("C3").Value2))
                Assert.Null(target.Range("C4").Value2)
            Finally
                ' Each test opens a new dialog and book, so both are closed here and the book is
                ' discarded unsaved.
                dialog.Close()
                dialog.Dispose()
                book.Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub Preview_WithHalfFilledMatchRow_ReportsTheRowAndWritesNothing()
            Dim book = BuildBook()
            Dim dialog = OpenDialog(book)
            Try
                ' Row 1 of the match mapping names a source column but no target column.
                SetMapping(dialog, "matchMappingEditor", 1, Nothing)
                SetMapping(dialog, "writeMappingEditor", 3, 3)
                Using answers As New ModalAnswerer()
                    ' ExecuteSync runs without a prior BuildPreview. The only message is the
                    ' preview failure naming match row 1, so the sync stops before writing
                    ' anything.
                    TestHost.Call(dialog, "ExecuteSync")
                    Assert.Equal({"预览失败：匹配列第 1 行必须同时选择源表列和目标表列。"}, answers.Messages)
                End Using
                ' No price reaches the target: C2 would hold 80 if the sync had run.
                Assert.Null(CType(book.Worksheets("目标清单"), Excel.Worksheet).Range("C2").Value2)
            Finally
                dialog.Close()
                dialog.Dispose()
                book.Close(SaveChanges:=False)
            End Try
        End Sub
    End Class
End Namespace
