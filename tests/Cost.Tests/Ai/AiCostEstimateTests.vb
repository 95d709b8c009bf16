Imports System.Windows.Forms
Imports Cost.DordeLix.Settings
Imports Cost.知识库.AI成本测算
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>AI 成本测算: match bill rows of a cost sheet to the library through the AI stand-in and write back.</summary>
<Collection("Ai")>
Public Class AiCostEstimateTests

    ''' <summary>
    ''' Cells of each library row are placed by position against these headers. 损耗率 and 其他费用单价 are
    ''' what the second half of the first test expects to land in the bill's columns of the same
    ''' names.
    ''' </summary>
    Private Shared ReadOnly Headers As String() = {"项目名称", "规格", "单位", "单价", "备注", "损耗率", "其他费用单价"}

    ''' <summary>
    ''' Four items under one level-1 node. The two fire dampers differ only in their perimeter band,
    ''' so matching has to choose by the bill's size. KnowledgeAiTests reuses this library.
    ''' </summary>
    Friend Shared Sub SaveHvacLibrary()
        LibraryData.Save("暖通库.xlsx", "暖通工程", Headers,
                         {"70℃常开防火阀", "周长≤2200mm", "个", "120", "", "0.01", "15"},
                         {"70℃常开防火阀", "周长2200-3600mm", "个", "180", "", "0.01", "20"},
                         {"镀锌钢板风管", "δ=0.75", "m2", "65", "", "0.05", "12"},
                         {"单层百叶风口", "", "个", "45", "", "0.01", "8"})
    End Sub

    ''' <summary>
    ''' Saves the job settings: header on row 1, bill columns A to D, and the given confidence
    ''' threshold. It returns the same object it stored.
    ''' </summary>
    Friend Shared Function SaveSettings(Optional threshold As Double = 0.5) As AiMatchSettings
        Dim settings As New AiMatchSettings() With {
            .ApiKey = "test-key",
            .HeaderRowIndex = 1,
            .NameColumnLetter = "A", .FeatureColumnLetter = "B", .UnitColumnLetter = "C", .QuantityColumnLetter = "D",
            .ConfidenceThreshold = threshold}
        ' Each mapping names a write-back source and a target column. Here 单价 goes into column E
        ' (5), which the test reads back as cell (row, 5).
        settings.WritebackMappings.Add(New WritebackFieldMapping("单价", "单价", "E"))
        ' The remark source goes into column F. The tests only check that it contains "定额:"
        ' followed by the matched item's name.
        settings.WritebackMappings.Add(New WritebackFieldMapping("备注", WritebackFieldMapping.RemarkSourceKey, "F"))
        AiMatchSettingsStore.Save(settings)
        Return settings
    End Function

    ''' <summary>
    ''' Starts the job, presses start and waits up to 60 s. The first assert only checks that the
    ''' run ended. The second assert fails with the status text when the run ended with 失败. The
    ''' caller must close the returned grid's form.
    ''' </summary>
    Private Shared Function RunEstimate(closer As ModalAnswerer) As DataGridView
        AiCostEstimateModule.Execute()
        Dim dialog = AiHost.OpenForm(Of AiCostEstimateWinFormsDialog)()
        Assert.NotNull(dialog)
        Dim status = AiHost.Field(Of Label)(dialog, "lblStatus")
        AiHost.RaiseClick(AiHost.Field(Of Button)(dialog, "btnStart"))
        ' Waiting for either end state lets a failed run stop the wait at once instead of using up
        ' the timeout.
        Assert.True(AiHost.WaitFor(Function() status.Text.StartsWith("完成") OrElse status.Text = "失败", 60000), status.Text)
        Assert.StartsWith("完成", status.Text)
        Return AiHost.Field(Of DataGridView)(dialog, "grid")
    End Function

    <Fact>
    Public Sub MatchesBillRowsAndWritesBackMappedFields()
        AiHost.App()
        AiHost.StartAiServer()
        SaveHvacLibrary()
        SaveSettings()
        Dim sheet = AiHost.NewSheet(
            New Object() {"项目名称", "项目特征", "单位", "工程量", "单价", "备注"},
            New Object() {"防火阀", "70℃常开 500*320", "个", 3},
            New Object() {"镀锌钢板风管", "δ=0.75", "m2", 40})

        Using closer As New ModalAnswerer()
            Dim grid = RunEstimate(closer)
            Try
                ' One grid row per bill row; the header row is not counted.
                Assert.Equal(2, grid.Rows.Count)
                ' 500*320 has perimeter 1640 → the ≤2200 fire damper (rule precheck).
                Assert.Equal("120", AiHost.Text(sheet, 2, 5))
                Assert.Contains("定额:70℃常开防火阀", AiHost.Text(sheet, 2, 6))
                ' The duct row goes through embeddings, rerank and the chat judge of the stand-in.
                Assert.Equal("65", AiHost.Text(sheet, 3, 5))
                Assert.Contains("定额:镀锌钢板风管", AiHost.Text(sheet, 3, 6))
                ' No modal message box was raised during the run.
                Assert.Empty(closer.Messages)
            Finally
                ' Closing in Finally keeps a failed assert from leaving the dialog open for later
                ' tests in the same collection.
                grid.FindForm().Close()
            End Try
        End Using

        ' A new user: the key saved only in AI 设置, no settings file of the job; the columns come from
        ' the bill's header row 3, and 综合单价/合价 are left alone.
        IO.File.Delete(AiMatchSettingsStore.GetStoragePath())
        ' The key now exists only in the global settings. Since the job's settings file was
        ' deleted, the run must take the key from here.
        AiGlobalSettingsStore.Save(New AiGlobalSettings() With {.ApiKey = "test-key"})
        ' Title on row 1, blank row 2, headers on row 3, so 防火阀 is row 4 and the duct is row 5.
        ' Columns 5 to 10 are 主材单价, 损耗率, 其他费用单价, 备注, 综合单价, 合价.
        Dim bill = AiHost.NewSheet(
            New Object() {"暖通工程成本测算"}, New Object() {},
            New Object() {"项目名称", "项目特征", "计量单位", "工程量", "主材单价", "损耗率", "其他费用单价", "备注", "综合单价", "合价"},
            New Object() {"防火阀", "70℃常开 500*320", "个", 3},
            New Object() {"镀锌钢板风管", "δ=0.75", "m2", 40})
        Using closer As New ModalAnswerer()
            Dim grid = RunEstimate(closer)
            Try
                ' Grid row 1 is the second bill row, the duct.
                Assert.Equal("成功", CStr(grid.Rows(1).Cells("Status").Value))
                ' The ≤2200 damper's 单价, 损耗率 and 其他费用单价 land in columns 5 to 7. No write-back
                ' mappings were saved for this run.
                Assert.Equal({"120", "0.01", "15"}, {AiHost.Text(bill, 4, 5), AiHost.Text(bill, 4, 6), AiHost.Text(bill, 4, 7)})
                Assert.Equal({"65", "0.05", "12"}, {AiHost.Text(bill, 5, 5), AiHost.Text(bill, 5, 6), AiHost.Text(bill, 5, 7)})
                Assert.Contains("定额:镀锌钢板风管", AiHost.Text(bill, 5, 8))
                ' 综合单价 (9) and 合价 (10) stay empty.
                Assert.Equal({"", ""}, {AiHost.Text(bill, 5, 9), AiHost.Text(bill, 5, 10)})
            Finally
                grid.FindForm().Close()
            End Try
        End Using
        ' 撤回插件操作 gives the empty cells back.
        Assert.True(Global.Cost.AddInUndoSupport.TryUndoLastOperation())
        ' The cleared cells are polled for up to 5 s rather than read once after the undo returns.
        Assert.True(AiHost.WaitFor(Function() AiHost.Text(bill, 5, 5) = "" AndAlso AiHost.Text(bill, 5, 8) = "", 5000))
    End Sub

    <Fact>
    Public Sub EmptyLibraryIsReportedPerRow()
        AiHost.App()
        AiHost.StartAiServer()
        ' The stored snapshot has no file nodes, so the library has no items.
        LibraryData.SaveEmpty()
        SaveSettings()
        Dim sheet = AiHost.NewSheet(
            New Object() {"项目名称", "项目特征", "单位", "工程量", "单价", "备注"},
            New Object() {"防火阀", "70℃常开 500*320", "个", 3})

        Using closer As New ModalAnswerer()
            Dim grid = RunEstimate(closer)
            Try
                ' The empty library is reported on the row itself. The run still ends with 完成, as
                ' RunEstimate requires, and column E stays empty.
                Assert.Equal("未命中", CStr(grid.Rows(0).Cells("Status").Value))
                Assert.Contains("知识库为空", CStr(grid.Rows(0).Cells("Message").Value))
                Assert.Equal("", AiHost.Text(sheet, 2, 5))
            Finally
                grid.FindForm().Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SettingsDialogSavesWhatWasEntered()
        AiHost.App()
        ' The dialog starts from the stored job settings; fields are set through their private
        ' control names.
        Using dialog As New AiCostEstimateSettingsDialog(AiMatchSettingsStore.Load())
            ' The surrounding spaces are dropped on save, as the key assert below shows.
            AiHost.Field(Of TextBox)(dialog, "txtApiKey").Text = " sk-entered "
            AiHost.Field(Of TextBox)(dialog, "txtNameCol").Text = "C"
            AiHost.Field(Of NumericUpDown)(dialog, "nudHeaderRow").Value = 4
            ' NumericUpDown.Value is Decimal. The stored Double is compared to 3 decimal places.
            AiHost.Field(Of NumericUpDown)(dialog, "nudThreshold").Value = 0.85D
            AiHost.Field(Of CheckBox)(dialog, "chkUnit").Checked = True
            ' Calls the save handler directly with the event-handler arguments instead of clicking
            ' a button.
            AiHost.Call(dialog, "SaveAndClose", dialog, EventArgs.Empty)
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
        End Using
        ' Loading again from the store checks what was persisted, not just the dialog's state.
        Dim saved = AiMatchSettingsStore.Load()
        Assert.Equal("sk-entered", saved.ApiKey)
        Assert.Equal("C", saved.NameColumnLetter)
        Assert.Equal(4, saved.HeaderRowIndex)
        Assert.Equal(0.85, saved.ConfidenceThreshold, 3)
        Assert.True(saved.EnforceUnitMatch)
    End Sub
End Class
End Namespace
