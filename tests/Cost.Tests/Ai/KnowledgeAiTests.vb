Imports System.Reflection
Imports System.Windows.Forms
Imports Cost.DordeLix
Imports Cost.DordeLix.Settings
Imports Cost.知识库.AI成本测算
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>知识库 AI pane and AI 设置 (key, options, vectorize).</summary>
<Collection("Ai")>
Public Class KnowledgeAiTests

    <Fact>
    Public Sub AskAnswersWithReferencesAndWritesBackTextAndTable()
        AiHost.App()
        AiHost.StartAiServer()
        AiCostEstimateTests.SaveHvacLibrary()
        ' Only the global key is set for this test.
        AiGlobalSettingsStore.Save(New AiGlobalSettings() With {.ApiKey = "test-key"})
        Dim sheet = AiHost.NewSheet(New Object() {"问题"})

        Using closer As New ModalAnswerer()
            KnowledgeAiModule.Execute()
            ' Execute creates the pane and keeps it in the module's shared _control field, read
            ' here by name.
            Dim pane = AiHost.GetShared(Of KnowledgeAiTaskPaneControl)(GetType(KnowledgeAiModule).FullName, "_control")
            Assert.NotNull(pane)
            AiHost.Field(Of TextBox)(pane, "txtQuestion").Text = "70℃常开防火阀 单价是多少"
            ' With selection use off, only the typed question is sent.
            AiHost.Field(Of CheckBox)(pane, "chkUseSelection").Checked = False
            ' The returned task is polled for up to 60 s through IsCompleted.
            Dim asking = pane.AskAsync()
            Assert.True(AiHost.WaitFor(Function() asking.IsCompleted, 60000))

            Dim answer = AiHost.Field(Of TextBox)(pane, "txtAnswer").Text
            Dim refs = AiHost.Field(Of ListBox)(pane, "lstRefs")
            Assert.StartsWith("AI 已回答", AiHost.Field(Of Label)(pane, "lblStatus").Text)
            Assert.True(refs.Items.Count > 0)
            ' References are listed in order; the first must be a fire-damper item.
            Assert.Contains("防火阀", CStr(refs.Items(0)))
            ' The stand-in answers with the question and the reference lines it was sent.
            Assert.Contains("70℃常开防火阀 单价是多少", answer)
            ' The answer cites references by bracketed number.
            Assert.Contains("[1]", answer)

            ' 写回文本: the answer goes into the selected cell.
            sheet.Range("B2").Select()
            AiHost.RaiseClick(AiHost.Field(Of Button)(pane, "btnWriteText"))
            ' Line breaks are normalised to vbLf on both sides before comparing the box text with
            ' the cell.
            Assert.Equal(answer.Replace(vbCrLf, vbLf), AiHost.Text(sheet, 2, 2).Replace(vbCrLf, vbLf))

            ' 写回表格: a Markdown table in the answer becomes a block of cells.
            AiHost.Field(Of TextBox)(pane, "txtAnswer").Text = "| 名称 | 单价 |" & vbCrLf & "|---|---|" & vbCrLf & "| 防火阀 | 120 |"
            sheet.Range("D5").Select()
            AiHost.RaiseClick(AiHost.Field(Of Button)(pane, "btnWriteTable"))
            Assert.Equal("名称", AiHost.Text(sheet, 5, 4))
            ' 名称 lands at D5 and 120 at E6. The separator row takes up no sheet row, so the data
            ' row sits right under the header.
            Assert.Equal("120", AiHost.Text(sheet, 6, 5))
            Assert.Equal("已写入表格。", AiHost.Field(Of Label)(pane, "lblStatus").Text)
            Assert.Empty(closer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub QueryRewriteReadsUnicodeEscapedKeywords()
        ' A chat reply that writes non-ASCII text as \u escapes.
        Dim reply = "{""choices"":[{""message"":{""role"":""assistant"",""content"":""{\""keywords\"":[\""\u9632\u706b\u9600\""],\""synonyms\"":[]}""}}]}"
        Dim rewrite As New Global.Cost.DordeLix.Rag.QueryRewriteResult()
        ' The parser fills the result object it is given and returns True on success. It must
        ' unescape the nested string so the keyword equals the asserted text.
        Assert.True(CBool(AiHost.CallShared(GetType(Global.Cost.DordeLix.Rag.LlmQueryRewriteService).FullName, "ParseLlmResponse", reply, rewrite)))
        Assert.Equal({"防火阀"}, rewrite.Keywords)
    End Sub

    <Fact>
    Public Sub SettingsDialogSavesKeyAndOptionsAndVectorizesLibrary()
        AiHost.App()
        AiHost.StartAiServer()
        AiCostEstimateTests.SaveHvacLibrary()
        ' Purging this model's rows first means the count checked at the end comes only from this
        ' run.
        QuotaVectorStore.Purge("BAAI/bge-m3")
        Dim vectorizeStatus As String = Nothing

        ' The callback answers each modal form. Any form other than the settings dialog is
        ' cancelled. For the dialog it sets the key and TopK, vectorizes, saves and returns the
        ' dialog's result.
        Using closer = ModalAnswerer.Returning(
            Function(f)
                Dim dialog = TryCast(f, AiGlobalSettingsDialog)
                If dialog Is Nothing Then Return DialogResult.Cancel
                AiHost.Field(Of TextBox)(dialog, "txtApiKey").Text = "sk-global"
                AiHost.Field(Of NumericUpDown)(dialog, "nudTopK").Value = 5
                AiHost.Call(dialog, "BtnVectorize_Click", dialog, EventArgs.Empty)
                ' The status is captured inside the callback because the dialog is gone once
                ' Execute returns.
                vectorizeStatus = AiHost.Field(Of Label)(dialog, "lblStatus").Text
                AiHost.Call(dialog, "BtnSave_Click", dialog, EventArgs.Empty)
                Return dialog.DialogResult
            End Function)
            AiGlobalSettingsModule.Execute()
            Assert.Empty(closer.Messages)
        End Using

        Dim saved = AiGlobalSettingsStore.Load()
        Assert.Equal("sk-global", saved.ApiKey)
        Assert.Equal(5, saved.TopK)
        ' Four candidates and four stored rows match the four items saved by SaveHvacLibrary.
        Assert.StartsWith("向量化完成：候选 4 条", vectorizeStatus)
        Assert.Equal(4, QuotaVectorStore.CountRows("BAAI/bge-m3"))
    End Sub
End Class
End Namespace
