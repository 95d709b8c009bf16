Imports Cost.DordeLix.Rag

Namespace DordeLix.Settings
    ''' <summary>
    ''' AI 公共设置：API Key 与检索参数（模型由 AiGlobalSettingsStore 统一管理），并可一键向量化知识库。
    ''' </summary>
    Partial Public Class AiGlobalSettingsDialog
        ''' <summary>
        ''' Loaded once in the constructor and changed in place. Each save writes this whole object,
        ''' including the model names that the dialog does not edit.
        ''' </summary>
        Private ReadOnly _settings As AiGlobalSettings

        Public Sub New()
            InitializeComponent()
            WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "AI 设置", New Size(560, 340), New Size(480, 300), Nothing, True, True)
            _settings = AiGlobalSettingsStore.Load()
            txtApiKey.Text = If(_settings.ApiKey, "")
            ' NumericUpDown throws when Value lies outside Minimum..Maximum, so each stored value
            ' is clamped into the control's range first.
            nudTopK.Value = Math.Max(nudTopK.Minimum, Math.Min(nudTopK.Maximum, _settings.TopK))
            nudLexicalPoolSize.Value = Math.Max(nudLexicalPoolSize.Minimum, Math.Min(nudLexicalPoolSize.Maximum, _settings.LexicalPoolSize))
            nudLexicalWeight.Value = Math.Max(nudLexicalWeight.Minimum, Math.Min(nudLexicalWeight.Maximum, CDec(_settings.LexicalWeight)))
            lblStatus.Text = "模型：" & _settings.ChatModel & " / " & _settings.EmbeddingModel
            AddHandler btnSave.Click, AddressOf BtnSave_Click
            AddHandler btnVectorize.Click, AddressOf BtnVectorize_Click
            AddHandler btnClose.Click, Sub() Close()
        End Sub

        ''' <summary>
        ''' Both Save and Vectorize call this, so vectorizing always stores the current edits before
        ''' it runs.
        ''' </summary>
        Private Sub ApplyControlsToSettings()
            _settings.ApiKey = txtApiKey.Text.Trim()
            _settings.TopK = CInt(nudTopK.Value)
            _settings.LexicalPoolSize = CInt(nudLexicalPoolSize.Value)
            _settings.LexicalWeight = CDbl(nudLexicalWeight.Value)
            AiGlobalSettingsStore.Save(_settings)
        End Sub

        Private Sub BtnSave_Click(sender As Object, e As EventArgs)
            ApplyControlsToSettings()
            lblStatus.Text = "设置已保存。"
            ' Setting DialogResult closes the form when it is shown modally.
            DialogResult = DialogResult.OK
        End Sub

        Private Sub BtnVectorize_Click(sender As Object, e As EventArgs)
            ApplyControlsToSettings()
            btnVectorize.Enabled = False
            Cursor = Cursors.WaitCursor
            Try
                ' Vectorize runs on the UI thread, so the dialog does not respond until it
                ' returns. The button and cursor are restored in Finally, even when it fails.
                Dim result = KnowledgeVectorizeService.Vectorize(_settings)
                lblStatus.Text = result.Message
            Catch ex As Exception
                lblStatus.Text = "向量化失败：" & ex.Message
            Finally
                Cursor = Cursors.Default
                btnVectorize.Enabled = True
            End Try
        End Sub
    End Class
End Namespace
