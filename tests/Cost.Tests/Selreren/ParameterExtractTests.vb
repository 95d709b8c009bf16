Imports System.ComponentModel
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.SELREREN.参数提取

Namespace SelrerenTests
    ''' <summary>参数提取与价格回填: formula library round-trip, extract P1..P3, price, write back.</summary>
    <Collection("Selreren")>
    Public Class ParameterExtractTests

        Private Shared Function OpenDialog() As Form
            Global.Cost.零星工具箱.参数提取.ParameterExtractModule.Execute()
            ' The module keeps the opened dialog in the shared _currentDialog field, which is read
            ' back here so its handlers can be called directly.
            Return TestHost.GetShared(Of Form)("SELREREN.参数提取.ParameterExtractModule", "_currentDialog")
        End Function

        Private Shared Function Rows(dialog As Form) As List(Of ParameterExtractRow)
            ' ToList copies the bound rows, so callers hold a snapshot and must call Rows again
            ' after anything that recomputes the grid.
            Return TestHost.Field(Of BindingList(Of ParameterExtractRow))(dialog, "_rows").ToList()
        End Function

        ''' <summary>Adds a custom duct price formula in the library dialog, exports it, and imports it back.</summary>
        Private Shared Sub LoadDuctFormulaThroughTheLibrary()
            Dim libraryFile = TestHost.TempFile("参数提取公式库.xlsx")
            Using exporter As New Global.Cost.ParameterFormulaManagerDialog()
                Dim formulas = TestHost.Field(Of BindingList(Of ParameterFormulaDefinition))(exporter, "_formulas")
                ' P1*P2/1000000*P3*10 turns 500, 300, 2 into 0.15×2×10=3 and 400, 200, 1 into
                ' 0.08×1×10=0.8, the values the extraction test checks.
                formulas.Add(New ParameterFormulaDefinition With {.Category = "主材", .Name = "风管单价", .Kind = "直接公式", .ResultFormula = "P1*P2/1000000*P3*10"})
                Using answers As New ModalAnswerer() With {.FilePath = libraryFile}
                    TestHost.Click(exporter, "ExportTemplate_Click")
                    Assert.Contains(answers.Messages, Function(m) m.StartsWith("公式库已导出到"))
                End Using
            End Using
            Using importer As New Global.Cost.ParameterFormulaManagerDialog()
                Dim formulas = TestHost.Field(Of BindingList(Of ParameterFormulaDefinition))(importer, "_formulas")
                ' Clearing the list first means the formula can only reappear by being read back
                ' from the exported file.
                formulas.Clear()
                Using New ModalAnswerer() With {.FilePath = libraryFile}
                    TestHost.Click(importer, "ImportTemplate_Click")
                End Using
                Assert.Equal("P1*P2/1000000*P3*10", formulas.Single(Function(f) f.Name = "风管单价").ResultFormula)
                ' Save persists the imported library, so a dialog opened later through
                ' ParameterExtractModule can offer 风管单价.
                TestHost.Click(importer, "Save_Click")
            End Using
        End Sub

        <Fact>
        Public Sub ExtractPriceAndWriteBack_UsesTheImportedFormula()
            LoadDuctFormulaThroughTheLibrary()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ws.Range("A2").Value2 = "矩形风管 500*300*2"
                ws.Range("A3").Value2 = "矩形风管 400*200*1"
                ' Both texts are selected, and extraction makes one grid row per selected cell,
                ' keeping its address.
                ws.Range("A2:A3").Select()
                TestHost.Field(Of TextBox)(dialog, "txtRule").Text = "2*1*1"
                ' With the rule 2*1*1 each text yields three numbers in P1, P2 and P3; the first
                ' cell gives 500, 300 and 2.
                TestHost.Click(dialog, "BtnExtract_Click")
                Dim extracted = Rows(dialog)
                Assert.Equal({"500", "300", "2"}, {extracted(0).P1, extracted(0).P2, extracted(0).P3})
                Assert.Equal({"400", "200", "1"}, {extracted(1).P1, extracted(1).P2, extracted(1).P3})

                ' Choosing the formula group and then the named formula recomputes ResultValue for
                ' every row. The asserts read it through a fresh Rows call because the earlier
                ' list is a snapshot.
                TestHost.Field(Of ComboBox)(dialog, "cmbFormula").SelectedIndex = 0
                TestHost.Field(Of ComboBox)(dialog, "cmbMaterialFormulaName").SelectedItem = "风管单价"
                Assert.Equal(3.0, Rows(dialog)(0).ResultValue.Value, 6)
                Assert.Equal(0.8, Rows(dialog)(1).ResultValue.Value, 6)

                ws.Range("B2").Select()
                ' With B2 selected, prices go from B2 downward, one per grid row, as sheet
                ' formulas rather than plain values.
                TestHost.Click(dialog, "BtnPriceWriteback_Click")
                Assert.True(CBool(ws.Range("B2").HasFormula))
                Assert.Equal(3.0, CDbl(ws.Range("B2").Value2), 6)
                Assert.Equal(0.8, CDbl(ws.Range("B3").Value2), 6)

                ws.Range("C2").Select()
                ' Specification writeback puts P1, P2 and P3 side by side from the selected cell,
                ' so C2:E2 hold 500, 300 and 2.
                TestHost.Click(dialog, "BtnSpecificationWriteback_Click")
                Assert.Equal({"500", "300", "2"}, {CStr(ws.Range("C2").Value2), CStr(ws.Range("D2").Value2), CStr(ws.Range("E2").Value2)})

                ' The grid is remembered for the next opening.
                dialog.Close()
                dialog.Dispose()
                ' After Close and Dispose, reopening must restore the same addresses and results,
                ' so the grid outlives the dialog instance.
                dialog = OpenDialog()
                Assert.Equal({"A2", "A3"}, Rows(dialog).Select(Function(r) r.Address).ToArray())
                Assert.Equal(3.0, Rows(dialog)(0).ResultValue.Value, 6)
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub ExtractFromOneCell_AndWriteBackAFormulaWithDerivedNames_GivesAWorkingSheetFormula()
            TestHost.App()
            ' Any earlier 风管周长价 is removed before it is added again, so reruns don't pile up
            ' duplicates in the saved custom definitions.
            Dim custom = ParameterFormulaStore.LoadCustomDefinitions().Where(Function(f) f.Name <> "风管周长价").ToList()
            custom.Add(New ParameterFormulaDefinition With {.Category = "主材", .Name = "风管周长价", .Kind = "直接公式", .ResultFormula = "ROUND(周长*P3/7)"})
            ParameterFormulaStore.SaveCustomDefinitions(custom)
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ws.Range("A2").Value2 = "矩形风管 500*300*2"
                ws.Range("A5").Value2 = "矩形风管 400*200*1"
                ' Only A2 is selected. A5 also holds a duct text, and the single row asserted
                ' below shows that cells outside the selection are ignored.
                ws.Range("A2").Select()
                TestHost.Field(Of TextBox)(dialog, "txtRule").Text = "2*1*1"
                TestHost.Click(dialog, "BtnExtract_Click")
                Assert.Equal({"A2"}, Rows(dialog).Select(Function(r) r.Address).ToArray())

                TestHost.Field(Of ComboBox)(dialog, "cmbFormula").SelectedIndex = 0
                TestHost.Field(Of ComboBox)(dialog, "cmbMaterialFormulaName").SelectedItem = "风管周长价"
                ' 457 fits 周长 evaluating to 2×(500+300)=1600: 1600×2/7≈457.14, which ROUND brings
                ' to 457.
                Assert.Equal(457.0, Rows(dialog)(0).ResultValue.Value, 6)

                ws.Range("B2").Select()
                TestHost.Click(dialog, "BtnPriceWriteback_Click")
                ' The written cell must be a formula that Excel itself evaluates to the same 457,
                ' so the derived name and ROUND have to carry over into a working sheet formula.
                Assert.True(CBool(ws.Range("B2").HasFormula))
                Assert.Equal(457.0, CDbl(ws.Range("B2").Value2), 6)
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub

        <Fact>
        Public Sub FormulaLibrary_WithAnUnreadableFile_SaysSoAndKeepsTheFile()
            TestHost.App()
            Dim configFile = TestHost.GetShared(Of String)("SELREREN.参数提取.ParameterFormulaStore", "ConfigFilePath")
            ' The real config file is overwritten below, so its contents are kept here and put
            ' back in Finally.
            Dim saved As String = If(File.Exists(configFile), File.ReadAllText(configFile), Nothing)
            Directory.CreateDirectory(Path.GetDirectoryName(configFile))
            ' Truncated XML that cannot be parsed as a formula library.
            File.WriteAllText(configFile, "<FormulaLibrary><Formula")
            Dim dialog As Form = Nothing
            Try
                dialog = OpenDialog()
                Using answers As New ModalAnswerer()
                    TestHost.Click(dialog, "BtnFormulaLibrary_Click")
                    Assert.Equal(1, answers.Messages.Count)
                    ' A single message carries both prefixes, with the open failure wrapping the
                    ' read failure.
                    Assert.StartsWith("打开公式库失败：读取自定义公式配置失败：", answers.Messages(0))
                End Using
                ' The broken file is left exactly as it was and is not replaced by an empty or
                ' default library.
                Assert.Equal("<FormulaLibrary><Formula", File.ReadAllText(configFile))
            Finally
                If dialog IsNot Nothing Then
                    dialog.Close()
                    dialog.Dispose()
                End If
                ' Restores the original file, or deletes it when there was none, so later tests
                ' load the same library as before.
                If saved Is Nothing Then File.Delete(configFile) Else File.WriteAllText(configFile, saved)
            End Try
        End Sub

        <Fact>
        Public Sub FormulaLibrary_SaveOfADirectFormulaWithoutResult_IsRefusedAndStaysOpen()
            Using library As New Global.Cost.ParameterFormulaManagerDialog()
                Dim formulas = TestHost.Field(Of BindingList(Of ParameterFormulaDefinition))(library, "_formulas")
                ' A direct formula with an empty result formula is the case Save must refuse.
                formulas.Add(New ParameterFormulaDefinition With {.Category = "主材", .Name = "空公式", .Kind = "直接公式", .ResultFormula = ""})
                Using answers As New ModalAnswerer()
                    TestHost.Click(library, "Save_Click")
                    ' The whole message list is compared, so Save must report exactly once and
                    ' show no success message.
                    Assert.Equal({"保存失败：公式【空公式】无效：直接公式必须填写结果公式"}, answers.Messages)
                End Using
                ' A DialogResult other than OK keeps the dialog open so the entry can be
                ' corrected.
                Assert.NotEqual(DialogResult.OK, library.DialogResult)
                ' Nothing reached the store: the invalid entry is absent from the reloaded custom
                ' definitions.
                Assert.DoesNotContain(ParameterFormulaStore.LoadCustomDefinitions(), Function(f) f.Name = "空公式")
            End Using
        End Sub

        <Fact>
        Public Sub Extract_WithABadRule_SaysSoAndKeepsTheGrid()
            Dim ws = TestHost.NewSheet()
            Dim dialog = OpenDialog()
            Try
                ws.Range("A2").Value2 = "500*300*2"
                ws.Range("A2").Select()
                Dim before = Rows(dialog).Count
                ' abc does not follow the rule format, so extraction must refuse it with a
                ' message.
                TestHost.Field(Of TextBox)(dialog, "txtRule").Text = "abc"
                Using answers As New ModalAnswerer()
                    TestHost.Click(dialog, "BtnExtract_Click")
                    Assert.Equal(1, answers.Messages.Count)
                    Assert.StartsWith("规则格式不正确：", answers.Messages(0))
                End Using
                ' The row count is unchanged, so a bad rule leaves earlier results in the grid.
                Assert.Equal(before, Rows(dialog).Count)
            Finally
                dialog.Close()
                dialog.Dispose()
                CType(ws.Parent, Excel.Workbook).Close(SaveChanges:=False)
            End Try
        End Sub
    End Class
End Namespace
