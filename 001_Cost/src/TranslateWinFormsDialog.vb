' Options dialog for translating the selected Excel cells between Chinese and English. The
' constructor builds the layout, loads the saved TranslateOptions and applies them to the controls
' before the language-change handlers are attached. SetExcelApp binds the Excel application, and
' after that each selection change or language change recomputes the summary labels. It does this
' through TranslateUseCase.ReadSelectionSummary, fed by BuildOptions. Confirming saves the options
' and raises OnConfirm with them, and the form does not close itself on confirm. Two side buttons
' export and import a term-list workbook through TranslateTermTemplateService.
Imports Cost.零星工具箱.翻译

Public Class TranslateWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Nothing until SetExcelApp runs; it is passed as is to ReadSelectionSummary on every refresh.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly _rangeLabel As Label
    Private ReadOnly _countLabel As Label
    Private ReadOnly _sourceCombo As ComboBox
    Private ReadOnly _targetCombo As ComboBox
    Private ReadOnly _overwriteRadio As RadioButton
    Private ReadOnly _rightRadio As RadioButton
    Private ReadOnly _newSheetRadio As RadioButton
    Private ReadOnly _skipFormulaCheckBox As CheckBox
    Private ReadOnly _skipSimpleCheckBox As CheckBox
    Private ReadOnly _preserveTokensCheckBox As CheckBox
    Private ReadOnly _costTermsCheckBox As CheckBox
    Private ReadOnly _preserveLineBreaksCheckBox As CheckBox
    Private ReadOnly _batchSizeNumeric As NumericUpDown
    Private ReadOnly _timeoutNumeric As NumericUpDown
    ''' <summary>
    ''' Re-entrancy guard for the two language combos. When one handler changes the other combo,
    ''' that combo's SelectedIndexChanged fires synchronously and returns at once instead of
    ''' flipping the first combo back.
    ''' </summary>
    Private _syncingLanguage As Boolean

    ''' <summary>
    ''' Raised only from ConfirmClicked, after the options have been saved; the dialog itself
    ''' performs no translation.
    ''' </summary>
    Public Event OnConfirm As EventHandler(Of TranslateOptions)

    Public Sub New()
        ' Settings are loaded here but applied only near the end of the constructor, because
        ' ApplyOptions dereferences every control and they must all exist first.
        Dim initialOptions = TranslateSettingsStore.Load()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "选区翻译", New Size(520, 336), New Size(520, 336), New Size(), True, True)
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Dim rootPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(12),
            .BackColor = Color.White
        }
        ' Five fixed rows: summary, languages, write mode, advanced options and buttons. That is
        ' 54+42+52+96+52 = 296 px, plus 12 px of padding above and below.
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 96.0F))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        Me.Controls.Add(rootPanel)

        Dim summaryPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(248, 250, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(summaryPanel, Color.FromArgb(33, 115, 70))

        Dim summaryTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(10, 4, 10, 4),
            .BackColor = Color.Transparent
        }
        summaryTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        summaryTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        ' Bold label for the selection address; AutoEllipsis truncates a long address instead of
        ' wrapping it into the second row.
        _rangeLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .Font = New Font(Me.Font, FontStyle.Bold)
        }
        _countLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .ForeColor = Color.FromArgb(90, 90, 90)
        }
        summaryTable.Controls.Add(_rangeLabel, 0, 0)
        summaryTable.Controls.Add(_countLabel, 0, 1)
        summaryPanel.Controls.Add(summaryTable)
        rootPanel.Controls.Add(summaryPanel, 0, 0)

        Dim languageRow As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .BackColor = Color.White
        }
        ' Columns are a 58 px caption, a 130 px source combo, a 28 px arrow and a 130 px target
        ' combo, with the remaining width going to the right-aligned note.
        languageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        languageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        languageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 28.0F))
        languageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        languageRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        rootPanel.Controls.Add(languageRow, 0, 1)
        languageRow.Controls.Add(CreateInlineLabel("语言"), 0, 0)
        ' Both combos are created holding only 中文 and 英文, and each starts on index 0, so both read
        ' 中文 until ApplyOptions runs.
        _sourceCombo = CreateLanguageCombo()
        _targetCombo = CreateLanguageCombo()
        languageRow.Controls.Add(_sourceCombo, 1, 0)
        languageRow.Controls.Add(CreateInlineLabel("->"), 2, 0)
        languageRow.Controls.Add(_targetCombo, 3, 0)
        Dim supportedLanguageLabel As New Label() With {
            .Text = "仅支持中英互译",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(120, 120, 120)
        }
        languageRow.Controls.Add(supportedLanguageLabel, 4, 0)

        Dim writeRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = New Padding(0, 8, 0, 0)
        }
        rootPanel.Controls.Add(writeRow, 0, 2)
        writeRow.Controls.Add(CreateSectionLabel("写入"))
        ' The three radios share writeRow as their parent, so WinForms keeps them mutually
        ' exclusive within that container.
        _overwriteRadio = CreateRadio("覆盖原单元格")
        _rightRadio = CreateRadio("写入右侧")
        _newSheetRadio = CreateRadio("新工作表")
        writeRow.Controls.Add(_overwriteRadio)
        writeRow.Controls.Add(_rightRadio)
        writeRow.Controls.Add(_newSheetRadio)

        Dim advancedTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 3,
            .BackColor = Color.White
        }
        ' A grid with three rows of 28 px (84 px in total, inside the 96 px root row). The first
        ' two rows hold the five checkboxes, and the third holds the batch and timeout controls.
        advancedTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 168.0F))
        advancedTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180.0F))
        advancedTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        advancedTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        advancedTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        advancedTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        rootPanel.Controls.Add(advancedTable, 0, 3)

        _skipFormulaCheckBox = CreateCheckBox("跳过公式")
        _skipSimpleCheckBox = CreateCheckBox("跳过数字/日期/空白")
        _preserveTokensCheckBox = CreateCheckBox("保留规格数字单位")
        _costTermsCheckBox = CreateCheckBox("造价术语优化")
        _preserveLineBreaksCheckBox = CreateCheckBox("保留换行")
        advancedTable.Controls.Add(_skipFormulaCheckBox, 0, 0)
        advancedTable.Controls.Add(_skipSimpleCheckBox, 1, 0)
        advancedTable.Controls.Add(_preserveTokensCheckBox, 0, 1)
        advancedTable.Controls.Add(_costTermsCheckBox, 1, 1)
        advancedTable.Controls.Add(_preserveLineBreaksCheckBox, 2, 1)
        Dim runningRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = New Padding(0, 2, 0, 0)
        }
        advancedTable.Controls.Add(runningRow, 0, 2)
        ' Spanning all three columns keeps the batch/timeout flow row from being clipped to the
        ' 168 px first column.
        advancedTable.SetColumnSpan(runningRow, 3)
        runningRow.Controls.Add(CreateSmallLabel("批量"))
        ' Batch size is limited to 1–30 and timeout to 10–300 seconds. Both start at their minimum
        ' until ApplyOptions clamps the stored values into these ranges.
        _batchSizeNumeric = CreateNumeric(1, 30)
        runningRow.Controls.Add(_batchSizeNumeric)
        runningRow.Controls.Add(CreateSmallLabel("超时(秒)"))
        _timeoutNumeric = CreateNumeric(10, 300)
        runningRow.Controls.Add(_timeoutNumeric)

        Dim buttonArea As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .BackColor = Color.White,
            .Padding = New Padding(0, 12, 0, 0)
        }
        buttonArea.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        buttonArea.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        rootPanel.Controls.Add(buttonArea, 0, 4)

        Dim leftButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0)
        }
        buttonArea.Controls.Add(leftButtons, 0, 0)
        Dim downloadTemplateButton = WinFormsDialogHelper.CreateFeatureButton("下载词库模板", False)
        downloadTemplateButton.Size = New Size(104, 28)
        AddHandler downloadTemplateButton.Click, AddressOf DownloadTermTemplateClicked
        leftButtons.Controls.Add(downloadTemplateButton)
        Dim importTermsButton = WinFormsDialogHelper.CreateFeatureButton("导入词库", False)
        importTermsButton.Size = New Size(84, 28)
        AddHandler importTermsButton.Click, AddressOf ImportTermsClicked
        leftButtons.Controls.Add(importTermsButton)

        ' Right-to-left flow puts the first control added, the confirm button, at the far right,
        ' with cancel to its left.
        Dim rightButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = New Padding(0)
        }
        buttonArea.Controls.Add(rightButtons, 1, 0)
        Dim confirmButton = WinFormsDialogHelper.CreateFeatureButton("开始翻译", True)
        confirmButton.Size = New Size(92, 28)
        AddHandler confirmButton.Click, AddressOf ConfirmClicked
        rightButtons.Controls.Add(confirmButton)
        Dim cancelButton = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        cancelButton.Size = New Size(76, 28)
        ' Closes without saving settings or raising OnConfirm.
        AddHandler cancelButton.Click, Sub() Me.Close()
        rightButtons.Controls.Add(cancelButton)
        ' Enter triggers ConfirmClicked and Esc clicks cancel, wherever focus is in the form.
        Me.AcceptButton = confirmButton
        Me.CancelButton = cancelButton

        ' Runs before the SelectedIndexChanged handlers are attached below. Setting the combos
        ' here therefore fires neither sync handler, and no UpdateRangeDisplay runs before
        ' SetExcelApp has supplied Excel.
        ApplyOptions(initialOptions)

        AddHandler _sourceCombo.SelectedIndexChanged, AddressOf SourceLanguageChanged
        AddHandler _targetCombo.SelectedIndexChanged, AddressOf TargetLanguageChanged
    End Sub

    ''' <summary>
    ''' Keeps the Excel reference, follows its selection until the dialog closes, and refreshes now.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf ExcelSelectionChanged)
        UpdateRangeDisplay()
    End Sub

    ''' <summary>
    ''' Excel's selection event may arrive off the UI thread. In that case the refresh is posted
    ''' with BeginInvoke, which does not block, and any exception is swallowed, for example when the
    ''' form's handle no longer exists. The sh and Target arguments are ignored because the summary
    ''' re-reads the selection through _excelApp.
    ''' </summary>
    Private Sub ExcelSelectionChanged(sh As Object, Target As Microsoft.Office.Interop.Excel.Range)
        If Me.InvokeRequired Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf UpdateRangeDisplay))
            Catch
            End Try
        Else
            UpdateRangeDisplay()
        End If
    End Sub

    Private Sub UpdateRangeDisplay()
        ' The summary uses the options the controls show right now. Only selection and language
        ' changes call this method, so toggling a checkbox or radio does not refresh the counts by
        ' itself.
        Dim summary = TranslateUseCase.ReadSelectionSummary(_excelApp, BuildOptions())
        _rangeLabel.Text = "当前选区：" & summary.AddressText
        ' For example, 12 text cells and 3 skipped cells read as "预计处理：12 个文本单元格，跳过 3 个".
        _countLabel.Text = "预计处理：" & summary.TextCellCount.ToString() & " 个文本单元格，跳过 " & summary.SkippedCellCount.ToString() & " 个"
    End Sub

    Private Sub ConfirmClicked(sender As Object, e As EventArgs)
        ' Options are persisted before the event is raised, so they are saved even if a subscriber
        ' throws.
        Dim options = BuildOptions()
        TranslateSettingsStore.Save(options)
        RaiseEvent OnConfirm(Me, options)
    End Sub

    ''' <summary>
    ''' Each Nothing check supplies a default for a missing control: source 中文, Overwrite, every
    ''' skip and preserve flag True, batch size 8 and timeout 90.
    ''' </summary>
    Private Function BuildOptions() As TranslateOptions
        Dim targetLanguage = Convert.ToString(_targetCombo.SelectedItem)
        ' Starts as Overwrite and later checks override it: a checked new-sheet radio wins over a
        ' checked right radio, and with neither checked the result stays Overwrite.
        Dim writeMode = TranslateWriteMode.Overwrite
        If _rightRadio IsNot Nothing AndAlso _rightRadio.Checked Then
            writeMode = TranslateWriteMode.AdjacentRight
        End If
        If _newSheetRadio IsNot Nothing AndAlso _newSheetRadio.Checked Then
            writeMode = TranslateWriteMode.NewWorksheet
        End If

        ' The target text is trimmed and falls back to 英文 when blank, while the source text is
        ' taken as the combo reports it.
        Return New TranslateOptions() With {
            .SourceLanguage = If(_sourceCombo Is Nothing, "中文", Convert.ToString(_sourceCombo.SelectedItem)),
            .TargetLanguage = If(String.IsNullOrWhiteSpace(targetLanguage), "英文", targetLanguage.Trim()),
            .WriteMode = writeMode,
            .SkipFormulaCells = _skipFormulaCheckBox Is Nothing OrElse _skipFormulaCheckBox.Checked,
            .SkipNumbersDatesAndBlanks = _skipSimpleCheckBox Is Nothing OrElse _skipSimpleCheckBox.Checked,
            .PreserveTechnicalTokens = _preserveTokensCheckBox Is Nothing OrElse _preserveTokensCheckBox.Checked,
            .UseCostTerms = _costTermsCheckBox Is Nothing OrElse _costTermsCheckBox.Checked,
            .PreserveLineBreaks = _preserveLineBreaksCheckBox Is Nothing OrElse _preserveLineBreaksCheckBox.Checked,
            .BatchSize = If(_batchSizeNumeric Is Nothing, 8, Convert.ToInt32(_batchSizeNumeric.Value)),
            .TimeoutSeconds = If(_timeoutNumeric Is Nothing, 90, Convert.ToInt32(_timeoutNumeric.Value))
        }
    End Function

    ''' <summary>
    ''' A Nothing argument is replaced with a fresh TranslateOptions, so its default property values
    ''' decide what the dialog shows.
    ''' </summary>
    Private Sub ApplyOptions(options As TranslateOptions)
        If options Is Nothing Then
            options = New TranslateOptions()
        End If

        SelectComboValue(_sourceCombo, options.SourceLanguage, "中文")
        SelectComboValue(_targetCombo, options.TargetLanguage, "英文")
        ' Stored settings may name the same language twice. Both 英文 flips the target to 中文, and
        ' both 中文 flips it to 英文. The handlers are not attached yet, so this assignment does not
        ' recurse.
        If String.Equals(Convert.ToString(_sourceCombo.SelectedItem), Convert.ToString(_targetCombo.SelectedItem), StringComparison.OrdinalIgnoreCase) Then
            _targetCombo.SelectedItem = If(String.Equals(Convert.ToString(_sourceCombo.SelectedItem), "中文", StringComparison.OrdinalIgnoreCase), "英文", "中文")
        End If
        ' For a recognised WriteMode exactly one radio ends up checked. A value matching none
        ' leaves all three unchecked, and BuildOptions then reports Overwrite.
        _overwriteRadio.Checked = options.WriteMode = TranslateWriteMode.Overwrite
        _rightRadio.Checked = options.WriteMode = TranslateWriteMode.AdjacentRight
        _newSheetRadio.Checked = options.WriteMode = TranslateWriteMode.NewWorksheet
        _skipFormulaCheckBox.Checked = options.SkipFormulaCells
        _skipSimpleCheckBox.Checked = options.SkipNumbersDatesAndBlanks
        _preserveTokensCheckBox.Checked = options.PreserveTechnicalTokens
        _costTermsCheckBox.Checked = options.UseCostTerms
        _preserveLineBreaksCheckBox.Checked = options.PreserveLineBreaks
        ' Clamping comes first because assigning a NumericUpDown a value outside Minimum..Maximum
        ' throws. A stored batch of 50 becomes 30, and 0 becomes 1; a timeout of 5 becomes 10.
        _batchSizeNumeric.Value = Math.Max(_batchSizeNumeric.Minimum, Math.Min(_batchSizeNumeric.Maximum, CDec(options.BatchSize)))
        _timeoutNumeric.Value = Math.Max(_timeoutNumeric.Minimum, Math.Min(_timeoutNumeric.Maximum, CDec(options.TimeoutSeconds)))
    End Sub

    ''' <summary>
    ''' Matches the item text case-insensitively and selects the first hit. A blank value uses the
    ''' fallback, and a value not in the list (for example a third language) is replaced by
    ''' assigning the fallback as the selected item.
    ''' </summary>
    Private Sub SelectComboValue(combo As ComboBox, value As String, fallback As String)
        If combo Is Nothing Then Return
        Dim target = If(String.IsNullOrWhiteSpace(value), fallback, value)
        For index = 0 To combo.Items.Count - 1
            If String.Equals(Convert.ToString(combo.Items(index)), target, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
        combo.SelectedItem = fallback
    End Sub

    ''' <summary>
    ''' Picking a source forces the target to the other language: source 中文 gives target 英文, and
    ''' anything else gives 中文. The guard is set during the assignment so TargetLanguageChanged
    ''' returns immediately. Finally clears it even if the assignment throws, and the refresh runs
    ''' only after that.
    ''' </summary>
    Private Sub SourceLanguageChanged(sender As Object, e As EventArgs)
        If _syncingLanguage Then Return
        _syncingLanguage = True
        Try
            _targetCombo.SelectedItem = If(String.Equals(Convert.ToString(_sourceCombo.SelectedItem), "中文", StringComparison.OrdinalIgnoreCase), "英文", "中文")
        Finally
            _syncingLanguage = False
        End Try
        UpdateRangeDisplay()
    End Sub

    ''' <summary>
    ''' Mirror of SourceLanguageChanged: target 中文 forces the source to 英文, and anything else forces
    ''' 中文, under the same guard.
    ''' </summary>
    Private Sub TargetLanguageChanged(sender As Object, e As EventArgs)
        If _syncingLanguage Then Return
        _syncingLanguage = True
        Try
            _sourceCombo.SelectedItem = If(String.Equals(Convert.ToString(_targetCombo.SelectedItem), "中文", StringComparison.OrdinalIgnoreCase), "英文", "中文")
        Finally
            _syncingLanguage = False
        End Try
        UpdateRangeDisplay()
    End Sub

    ''' <summary>
    ''' Cancelling the save dialog returns from inside the Using, which still disposes it. Any
    ''' exception from the dialog or the export is shown as an error box rather than escaping the
    ''' click handler.
    ''' </summary>
    Private Sub DownloadTermTemplateClicked(sender As Object, e As EventArgs)
        Try
            Using dialog As New SaveFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx"
                dialog.Title = "保存中英词库导入模板"
                dialog.FileName = "中英专业词库导入模板.xlsx"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                TranslateTermTemplateService.ExportTemplate(dialog.FileName)
                MessageBox.Show(Me, "词库模板已保存到：" & Environment.NewLine & dialog.FileName, "下载词库模板", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "生成词库模板失败：" & ex.Message, "翻译", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts .xlsx and .xlsm files and reports the imported, enabled and disabled pair counts
    ''' from the import result; failures are shown in an error box.
    ''' </summary>
    Private Sub ImportTermsClicked(sender As Object, e As EventArgs)
        Try
            Using dialog As New OpenFileDialog()
                dialog.Filter = "Excel 文件|*.xlsx;*.xlsm"
                dialog.Title = "选择中英词库模板"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim result = TranslateTermTemplateService.ImportTemplate(dialog.FileName)
                MessageBox.Show(Me, "词库导入完成。" & Environment.NewLine &
                    "导入：" & result.ImportedPairCount.ToString() & " 条" & Environment.NewLine &
                    "启用：" & result.EnabledPairCount.ToString() & " 条" & Environment.NewLine &
                    "禁用：" & result.DisabledPairCount.ToString() & " 条",
                    "导入词库", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "导入词库失败：" & ex.Message, "翻译", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' DropDownList stops typing, so a selection can only be one of the two listed items.
    ''' </summary>
    Private Shared Function CreateLanguageCombo() As ComboBox
        Dim combo As New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 8, 0, 0)
        }
        combo.Items.AddRange(New Object() {"中文", "英文"})
        combo.SelectedIndex = 0
        Return combo
    End Function

    Private Shared Function CreateInlineLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoSize = False
        }
    End Function

    ''' <summary>
    ''' A fixed 46×28 size keeps the section caption aligned with the radios in its flow row.
    ''' </summary>
    Private Shared Function CreateSectionLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Width = 46,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 0, 4, 0)
        }
    End Function

    ''' <summary>
    ''' Fixed 62 px width, so the batch and timeout captions take equal space in the running row.
    ''' </summary>
    Private Shared Function CreateSmallLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Width = 62,
            .Height = 24,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 2, 4, 0)
        }
    End Function

    ''' <summary>
    ''' AutoSize sizes each radio to its text, so the three radios fit in one row without wrapping.
    ''' </summary>
    Private Shared Function CreateRadio(text As String) As RadioButton
        Return New RadioButton() With {
            .Text = text,
            .AutoSize = True,
            .Height = 28,
            .Margin = New Padding(8, 2, 12, 0)
        }
    End Function

    Private Shared Function CreateCheckBox(text As String) As CheckBox
        Return New CheckBox() With {
            .Text = text,
            .AutoSize = True,
            .Margin = New Padding(0, 5, 8, 0)
        }
    End Function

    ''' <summary>
    ''' The initializer assigns in written order, so Value is set only after both bounds and lands
    ''' inside them.
    ''' </summary>
    Private Shared Function CreateNumeric(minimum As Integer, maximum As Integer) As NumericUpDown
        Return New NumericUpDown() With {
            .Minimum = minimum,
            .Maximum = maximum,
            .Value = minimum,
            .Width = 58,
            .Height = 24,
            .Margin = New Padding(0, 0, 18, 0)
        }
    End Function
End Class
