Imports System.ComponentModel
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.资料整理

Partial Public Class InquiryDocumentOrganizerWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Excel application whose SheetBeforeDoubleClick and WorkbookBeforeClose events drive the
    ''' dialog. AttachExcelEvents adds the handlers in the constructor, and OnFormClosed removes
    ''' them, so the hooks last exactly as long as the form.
    ''' </summary>
    Private ReadOnly _excelApp As Excel.Application
    ''' <summary>
    ''' Workbook being organized. Double-clicks and close events are matched to it only by comparing
    ''' Name case-insensitively, not by object identity.
    ''' </summary>
    Private ReadOnly _workbook As Excel.Workbook
    ''' <summary>
    ''' One text box per metadata field, filled once by AddMetadataRow. ReadMetadata, AdvanceField,
    ''' the double-click handler and SetSavingState all reach the boxes through this map, so every
    ''' field used elsewhere must have been added here.
    ''' </summary>
    Private ReadOnly _textBoxes As New Dictionary(Of InquiryDocumentField, TextBox)()
    ''' <summary>
    ''' Bordered panels that wrap each text box. SelectField invalidates every panel on each
    ''' selection change so they repaint for the new active field.
    ''' </summary>
    Private ReadOnly _fieldPanels As New Dictionary(Of InquiryDocumentField, Panel)()
    ''' <summary>
    ''' Caption labels that SelectField restyles: the active field is bold green and the others are
    ''' regular grey.
    ''' </summary>
    Private ReadOnly _fieldLabels As New Dictionary(Of InquiryDocumentField, Label)()
    ''' <summary>
    ''' Folder buttons for every field except DocumentDate, because that row is added with
    ''' showFolderButton False.
    ''' </summary>
    Private ReadOnly _openFolderButtons As New Dictionary(Of InquiryDocumentField, Button)()
    ''' <summary>
    ''' Field that the next double-clicked Excel cell fills. It starts at Specialty and changes only
    ''' through SelectField, either directly or via AdvanceField.
    ''' </summary>
    Private _activeField As InquiryDocumentField = InquiryDocumentField.Specialty
    ''' <summary>
    ''' Prevents the Excel handlers from being added twice or removed when they were never added.
    ''' </summary>
    Private _eventsAttached As Boolean
    ''' <summary>
    ''' True only while the save service runs. Meanwhile, double-clicks in Excel are ignored and a
    ''' second click on Save returns at once.
    ''' </summary>
    Private _isSaving As Boolean
    Private txtRootFolder As TextBox
    Private cmbMode As ComboBox
    Private lblFileNamePreview As Label
    Private lblStatus As Label
    Private btnSave As Button
    Private btnBrowse As Button

    ''' <summary>
    ''' The order matters. Controls must exist before LoadSettings writes into them. SelectField
    ''' needs the labels and lblStatus. UpdatePreview runs last so the first preview reflects the
    ''' loaded settings and the default date.
    ''' </summary>
    Public Sub New(excelApp As Excel.Application, workbook As Excel.Workbook)
        If excelApp Is Nothing Then
            Throw New ArgumentNullException(NameOf(excelApp))
        End If

        If workbook Is Nothing Then
            Throw New ArgumentNullException(NameOf(workbook))
        End If

        _excelApp = excelApp
        _workbook = workbook

        InitializeUi()
        LoadSettings()
        AttachExcelEvents()
        SelectField(InquiryDocumentField.Specialty)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Builds a four-row root layout: a fixed 120px source section, a stretching metadata section,
    ''' a fixed 92px preview and a fixed 46px footer.
    ''' </summary>
    Private Sub InitializeUi()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "询价单整理",
            New Size(720, 590),
            New Size(640, 530),
            New Size(),
            True,
            True)
        MinimizeBox = True
        Me.DoubleBuffered = True

        Dim root = WinFormsDialogHelper.CreateFeatureRootLayout(
            New Padding(8),
            New RowStyle() {
                New RowStyle(SizeType.Absolute, 120.0F),
                New RowStyle(SizeType.Percent, 100.0F),
                New RowStyle(SizeType.Absolute, 92.0F),
                New RowStyle(SizeType.Absolute, 46.0F)
            })
        root.Margin = Padding.Empty
        Controls.Add(root)

        Dim sourceSection = WinFormsDialogHelper.CreateFeatureSectionPanel(
            "1. 资料库与分类",
            New Padding(12, 30, 12, 8),
            New Padding(1, 1, 1, 8))

        Dim sourceGrid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        sourceGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86.0F))
        sourceGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        sourceGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100.0F))
        sourceGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        sourceGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        sourceGrid.Controls.Add(CreateFieldCaption("资料库位置"), 0, 0)
        ' Read-only, so the root path changes only through the Browse dialog or the saved
        ' settings.
        txtRootFolder = New TextBox() With {
            .ReadOnly = True,
            .TabStop = False
        }
        Dim rootBoxPanel = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtRootFolder, 100, 30)
        rootBoxPanel.Dock = DockStyle.Fill
        rootBoxPanel.Margin = New Padding(0, 3, 8, 3)
        sourceGrid.Controls.Add(rootBoxPanel, 1, 0)
        btnBrowse = WinFormsDialogHelper.CreateFeatureButton("浏览...", False)
        btnBrowse.Size = New Size(82, 28)
        btnBrowse.Anchor = AnchorStyles.None
        btnBrowse.Margin = New Padding(8, 3, 0, 3)
        AddHandler btnBrowse.Click, AddressOf BrowseRootFolder
        sourceGrid.Controls.Add(btnBrowse, 2, 0)

        sourceGrid.Controls.Add(CreateFieldCaption("分类方式"), 0, 1)
        cmbMode = WinFormsDialogHelper.CreateFeatureDropDown(
            DockStyle.Fill,
            New Padding(0, 3, 0, 3),
            ComboBoxStyle.DropDownList)
        ' Each item carries its mode enum, and ToString supplies the displayed text. Index 0
        ' (ShortcutIndex) is the default unless LoadSettings finds a different stored mode.
        cmbMode.Items.Add(New ClassificationModeItem("分类索引（推荐，仅一个主文件）", InquiryClassificationMode.ShortcutIndex))
        cmbMode.Items.Add(New ClassificationModeItem("实体副本（四个分类各保存一份）", InquiryClassificationMode.PhysicalCopies))
        cmbMode.SelectedIndex = 0
        ' The handler is added after the initial SelectedIndex, so that first assignment raises no
        ' preview update before the preview label exists.
        AddHandler cmbMode.SelectedIndexChanged, AddressOf InputChanged
        sourceGrid.Controls.Add(cmbMode, 1, 1)
        sourceGrid.SetColumnSpan(cmbMode, 2)

        sourceSection.Controls.Add(sourceGrid)
        root.Controls.Add(sourceSection, 0, 0)

        Dim metadataSection = WinFormsDialogHelper.CreateFeatureSectionPanel(
            "2. 命名信息",
            New Padding(12, 30, 12, 8),
            New Padding(1, 0, 1, 8))

        Dim metadataGrid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 5,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        metadataGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86.0F))
        metadataGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        metadataGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108.0F))
        ' Five equal 20% rows, one per field, in the row order used by the AddMetadataRow calls
        ' below.
        For index = 0 To 4
            metadataGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 20.0F))
        Next

        AddMetadataRow(metadataGrid, 0, InquiryDocumentField.Specialty, "专业")
        AddMetadataRow(metadataGrid, 1, InquiryDocumentField.Brand, "品牌名")
        AddMetadataRow(metadataGrid, 2, InquiryDocumentField.ProductName, "产品名称")
        AddMetadataRow(metadataGrid, 3, InquiryDocumentField.ProjectAbbreviation, "项目缩写")
        ' The date row passes False, so column 2 gets an empty filler panel instead of a folder
        ' button.
        AddMetadataRow(metadataGrid, 4, InquiryDocumentField.DocumentDate, "日期", False)

        metadataSection.Controls.Add(metadataGrid)
        root.Controls.Add(metadataSection, 0, 1)

        Dim previewSection = WinFormsDialogHelper.CreateFeatureSectionPanel(
            "3. 文件名预览",
            New Padding(12, 30, 12, 8),
            New Padding(1, 0, 1, 8))
        lblFileNamePreview = New Label() With {
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .Font = New Font("Microsoft YaHei UI", 9.5F),
            .ForeColor = Color.FromArgb(31, 111, 72),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(4, 0, 4, 0)
        }
        previewSection.Controls.Add(lblFileNamePreview)
        root.Controls.Add(previewSection, 0, 2)

        lblStatus = New Label() With {
            .Text = "当前取值字段：专业",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = WinFormsDialogHelper.FeatureMutedTextColor,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }

        btnSave = WinFormsDialogHelper.CreateFeatureButton("保存并分类", True)
        btnSave.Size = New Size(112, 32)
        AddHandler btnSave.Click, AddressOf SaveAndClassify
        Dim btnClose = WinFormsDialogHelper.CreateFeatureButton("关闭", False)
        btnClose.Size = New Size(76, 32)
        ' Closing the form leads to OnFormClosed, which detaches the Excel handlers.
        AddHandler btnClose.Click, Sub(sender, e) Close()

        Dim footerGrid = WinFormsDialogHelper.CreateFeatureFooterPanel(
            lblStatus,
            New Control() {btnSave, btnClose},
            210)
        footerGrid.Margin = Padding.Empty
        ' Replaces whatever rows the footer helper created with a single full-height row.
        footerGrid.RowStyles.Clear()
        footerGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        lblStatus.Margin = Padding.Empty
        root.Controls.Add(footerGrid, 0, 3)
    End Sub

    ''' <summary>
    ''' Builds one metadata row: a clickable caption in column 0, a wrapped text box in column 1,
    ''' and a folder button or filler in column 2. It also registers the controls in the field
    ''' dictionaries. Calling it twice for one field would overwrite the map entries while the
    ''' earlier controls stayed in the layout.
    ''' </summary>
    Private Sub AddMetadataRow(
        layout As TableLayoutPanel,
        rowIndex As Integer,
        field As InquiryDocumentField,
        caption As String,
        Optional showFolderButton As Boolean = True)
        Dim labelControl = CreateFieldCaption(caption)
        labelControl.Cursor = Cursors.Hand
        ' The lambda captures this row's field, so clicking the caption makes that field the
        ' double-click target.
        AddHandler labelControl.Click, Sub(sender, e) SelectField(field)
        _fieldLabels(field) = labelControl
        layout.Controls.Add(labelControl, 0, rowIndex)

        Dim textBox As New TextBox() With {
            .Font = New Font("Microsoft YaHei UI", 9.0F)
        }
        ' The default date is written before the TextChanged handler is added below, so this
        ' assignment triggers no preview.
        If field = InquiryDocumentField.DocumentDate Then
            textBox.Text = DateTime.Today.ToString("yyyy-MM-dd")
        End If
        Dim textBoxPanel = WinFormsDialogHelper.CreateFeatureTextBoxPanel(textBox, 100, 32)
        textBoxPanel.Dock = DockStyle.Fill
        textBoxPanel.Margin = New Padding(0, 6, 8, 6)
        ' Both keyboard focus and a mouse press activate the field. MouseDown also covers clicking
        ' into a box that already has focus, where Enter would not fire again.
        AddHandler textBox.Enter, Sub(sender, e) SelectField(field)
        AddHandler textBox.MouseDown, Sub(sender, e) SelectField(field)
        AddHandler textBox.TextChanged, AddressOf InputChanged
        _textBoxes(field) = textBox
        _fieldPanels(field) = textBoxPanel
        layout.Controls.Add(textBoxPanel, 1, rowIndex)

        If showFolderButton Then
            Dim folderButton = WinFormsDialogHelper.CreateFeatureButton("打开文件夹", False)
            folderButton.Size = New Size(88, 28)
            folderButton.Anchor = AnchorStyles.None
            folderButton.Margin = New Padding(8, 4, 0, 4)
            AddHandler folderButton.Click, Sub(sender, e) OpenCategoryFolder(field)
            _openFolderButtons(field) = folderButton
            layout.Controls.Add(folderButton, 2, rowIndex)
        Else
            layout.Controls.Add(New Panel() With {.Dock = DockStyle.Fill}, 2, rowIndex)
        End If
    End Sub

    Private Shared Function CreateFieldCaption(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .ForeColor = Color.FromArgb(55, 65, 60),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }
    End Function

    ''' <summary>
    ''' Restores the root folder and classification mode. A stored mode with no matching item leaves
    ''' index 0. Changing SelectedIndex raises SelectedIndexChanged, which refreshes the preview.
    ''' </summary>
    Private Sub LoadSettings()
        Dim settings = InquiryDocumentSettingsStore.Load()
        txtRootFolder.Text = If(settings.RootFolderPath, String.Empty)

        For index = 0 To cmbMode.Items.Count - 1
            Dim item = TryCast(cmbMode.Items(index), ClassificationModeItem)
            If item IsNot Nothing AndAlso item.Mode = settings.Mode Then
                cmbMode.SelectedIndex = index
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens at the current path only if that folder still exists. On OK, settings are persisted
    ''' immediately, so the chosen root survives even if no save follows. Cancel changes nothing.
    ''' </summary>
    Private Sub BrowseRootFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "选择询价单资料库根目录"
            dialog.ShowNewFolderButton = True

            If Directory.Exists(txtRootFolder.Text) Then
                dialog.SelectedPath = txtRootFolder.Text
            End If

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            txtRootFolder.Text = dialog.SelectedPath
            SaveSettings()
            UpdatePreview()
        End Using
    End Sub

    ''' <summary>
    ''' The only place the active field changes. It restyles all captions, repaints the text-box
    ''' panels and rewrites the status line with the field caption and the double-click hint.
    ''' </summary>
    Private Sub SelectField(field As InquiryDocumentField)
        _activeField = field
        For Each item In _fieldLabels
            item.Value.ForeColor = If(item.Key = field,
                Color.FromArgb(31, 111, 72),
                Color.FromArgb(55, 65, 60))
            item.Value.Font = New Font(
                "Microsoft YaHei UI",
                9.0F,
                If(item.Key = field, FontStyle.Bold, FontStyle.Regular))
        Next

        For Each panel In _fieldPanels.Values
            panel.Invalidate()
        Next

        lblStatus.Text = "当前取值字段：" & GetFieldCaption(field) & "。在当前工作簿中双击单元格即可填入。"
    End Sub

    ''' <summary>
    ''' Moves to the next empty field, scanning cyclically after the current one. Example: with
    ''' Brand (index 1) active, ProductName filled and ProjectAbbreviation empty, offset 1 skips
    ''' ProductName and offset 2 selects ProjectAbbreviation. If every other field has text, the
    ''' active field stays as it is.
    ''' </summary>
    Private Sub AdvanceField()
        Dim ordered = {
            InquiryDocumentField.Specialty,
            InquiryDocumentField.Brand,
            InquiryDocumentField.ProductName,
            InquiryDocumentField.ProjectAbbreviation,
            InquiryDocumentField.DocumentDate
        }
        Dim currentIndex = Array.IndexOf(ordered, _activeField)
        For offset = 1 To ordered.Length - 1
            ' Mod wraps past DocumentDate back to Specialty. For example, DocumentDate (index 4)
            ' plus offset 1 gives index 0.
            Dim nextField = ordered((currentIndex + offset) Mod ordered.Length)
            If String.IsNullOrWhiteSpace(_textBoxes(nextField).Text) Then
                SelectField(nextField)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Excel double-click hook that copies the target's top-left cell, normalized for the active
    ''' field, into that field, then advances. It does nothing while saving or when the sheet is
    ''' outside this dialog's workbook.
    ''' </summary>
    Private Sub ExcelApp_SheetBeforeDoubleClick(sh As Object, target As Excel.Range, ByRef cancel As Boolean)
        If _isSaving OrElse target Is Nothing OrElse Not IsTargetWorkbookSheet(sh) Then
            Return
        End If

        Try
            ' Only the first cell of a multi-cell target is read.
            Dim cell = TryCast(target.Cells(1, 1), Excel.Range)
            If cell Is Nothing Then
                Return
            End If

            ' The normalizer receives both the raw Value2 and the formatted display text, along
            ' with the active field.
            Dim value = cell.Value2
            Dim text = Convert.ToString(cell.Text)
            Dim normalized = InquiryDocumentNaming.NormalizeCellValue(value, text, _activeField)
            ' An empty result leaves cancel False, so Excel carries on with its normal
            ' double-click behaviour.
            If String.IsNullOrWhiteSpace(normalized) Then
                lblStatus.Text = "所选单元格为空，请双击包含内容的单元格。"
                Return
            End If

            ' Cancel is set only once a value has been taken, which stops Excel from entering
            ' in-cell edit mode on that cell.
            cancel = True
            _textBoxes(_activeField).Text = normalized
            ' Places the caret after the inserted text.
            _textBoxes(_activeField).SelectionStart = normalized.Length
            AdvanceField()
        Catch ex As Exception
            lblStatus.Text = "读取单元格失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Validates the metadata, requires a root folder, builds the plan, confirms any overwrites,
    ''' then locks the UI and saves. The Finally block runs for every exit inside Try, including a
    ''' cancelled overwrite, resetting the saving state and refreshing the preview.
    ''' </summary>
    Private Sub SaveAndClassify(sender As Object, e As EventArgs)
        If _isSaving Then
            Return
        End If

        Dim metadata = ReadMetadata()
        Dim validation = InquiryDocumentNaming.Validate(metadata)

        ' Validate returns a message text, and an empty string means the metadata is acceptable.
        If validation.Length > 0 Then
            MessageBox.Show(validation, "询价单整理", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If String.IsNullOrWhiteSpace(txtRootFolder.Text) Then
            MessageBox.Show("请选择资料库文件夹。", "询价单整理", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Dim plan = BuildPlan(metadata)
            Dim workbookFullName = InquiryDocumentOrganizerService.GetWorkbookFullName(_workbook)
            Dim existingOutputs = InquiryDocumentOrganizerService.FindExistingOutputs(plan, workbookFullName)
            ' Lists at most five paths. For example, 8 existing outputs give five bullet lines
            ' plus a line counting the remaining 3.
            If existingOutputs.Count > 0 Then
                Dim preview = String.Join(
                    Environment.NewLine,
                    existingOutputs.Take(5).Select(Function(path) "• " & path))
                If existingOutputs.Count > 5 Then
                    preview &= Environment.NewLine & "• 另有 " & (existingOutputs.Count - 5).ToString() & " 个文件"
                End If

                Dim overwriteResult = MessageBox.Show(
                    "以下目标已存在，继续将覆盖它们：" & Environment.NewLine & preview,
                    "确认覆盖",
                    MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Warning)
                If overwriteResult <> DialogResult.OK Then
                    Return
                End If
            End If

            ' Set before anything else in the save sequence, so double-clicks arriving during the
            ' save are ignored.
            _isSaving = True
            SetSavingState(True)
            ' Settings are written before the save, so the root folder and mode are kept even if
            ' Save throws.
            SaveSettings()

            ' The returned result supplies the master file path and the classification count shown
            ' below.
            Dim result = InquiryDocumentOrganizerService.Save(
                _excelApp,
                _workbook,
                plan)

            lblStatus.Text = "整理完成：已建立 " & result.ClassificationCount.ToString() & " 个分类入口。"
            MessageBox.Show(
                "询价单已整理完成。" & Environment.NewLine &
                "主文件：" & result.MasterFilePath & Environment.NewLine &
                "分类入口：" & result.ClassificationCount.ToString() & " 个",
                "询价单整理",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("保存失败：" & ex.Message, "询价单整理", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            lblStatus.Text = "保存失败：" & ex.Message
        Finally
            _isSaving = False
            SetSavingState(False)
            UpdatePreview()
        End Try
    End Sub

    ''' <summary>
    ''' Disables Save, Browse, the mode box and every text box, and toggles the wait cursor. The
    ''' folder buttons and Close are not touched.
    ''' </summary>
    Private Sub SetSavingState(isSaving As Boolean)
        btnSave.Enabled = Not isSaving
        btnBrowse.Enabled = Not isSaving
        cmbMode.Enabled = Not isSaving
        For Each textBox In _textBoxes.Values
            textBox.Enabled = Not isSaving
        Next
        Me.UseWaitCursor = isSaving
    End Sub

    ''' <summary>
    ''' The target folder comes from the root path and this field's current text. An empty result is
    ''' treated as missing input.
    ''' </summary>
    Private Sub OpenCategoryFolder(field As InquiryDocumentField)
        Try
            Dim target = InquiryDocumentPlanBuilder.GetCategoryFolder(
                txtRootFolder.Text,
                field,
                _textBoxes(field).Text)

            If target.Length = 0 Then
                MessageBox.Show("请先选择资料库文件夹并填写" & GetFieldCaption(field) & "。", "询价单整理", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            InquiryDocumentOrganizerService.OpenFolder(target)
        Catch ex As Exception
            MessageBox.Show("打开文件夹失败：" & ex.Message, "询价单整理", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub InputChanged(sender As Object, e As EventArgs)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Recomputes the file name from the current inputs. An unparseable date is replaced by today's
    ''' date, so a bad date entry alone does not blank the preview. Any exception from naming shows
    ''' the orange fallback message.
    ''' </summary>
    Private Sub UpdatePreview()
        ' Guards against calls made before InitializeUi has created the preview label.
        If lblFileNamePreview Is Nothing Then
            Return
        End If

        Try
            Dim metadata = ReadMetadata()
            Dim originalDate As DateTime
            If Not InquiryDocumentNaming.TryNormalizeDate(metadata.DocumentDate, originalDate) Then
                metadata.DocumentDate = DateTime.Today.ToString("yyyy-MM-dd")
            End If
            ' The extension comes from the workbook, so the preview matches the extension passed
            ' to the plan builder.
            lblFileNamePreview.Text = InquiryDocumentNaming.BuildFileName(metadata, InquiryDocumentOrganizerService.GetWorkbookExtension(_workbook))
            lblFileNamePreview.ForeColor = Color.FromArgb(31, 111, 72)
        Catch
            lblFileNamePreview.Text = "请填写完整且有效的命名信息"
            lblFileNamePreview.ForeColor = Color.FromArgb(180, 90, 45)
        End Try
    End Sub

    ''' <summary>
    ''' Uses ShortcutIndex when no item is selected, the same fallback as SaveSettings.
    ''' </summary>
    Private Function BuildPlan(metadata As InquiryDocumentMetadata) As InquiryDocumentSavePlan
        Dim selectedItem = TryCast(cmbMode.SelectedItem, ClassificationModeItem)
        Dim mode = If(selectedItem Is Nothing, InquiryClassificationMode.ShortcutIndex, selectedItem.Mode)
        Return InquiryDocumentPlanBuilder.Build(
            txtRootFolder.Text,
            metadata,
            InquiryDocumentOrganizerService.GetWorkbookExtension(_workbook),
            mode)
    End Function

    ''' <summary>
    ''' Every value passes through GetText, so it is trimmed, and a missing box yields an empty
    ''' string.
    ''' </summary>
    Private Function ReadMetadata() As InquiryDocumentMetadata
        Return New InquiryDocumentMetadata() With {
            .Specialty = GetText(InquiryDocumentField.Specialty),
            .Brand = GetText(InquiryDocumentField.Brand),
            .ProductName = GetText(InquiryDocumentField.ProductName),
            .ProjectAbbreviation = GetText(InquiryDocumentField.ProjectAbbreviation),
            .DocumentDate = GetText(InquiryDocumentField.DocumentDate)
        }
    End Function

    Private Function GetText(field As InquiryDocumentField) As String
        Dim textBox As TextBox = Nothing
        If Not _textBoxes.TryGetValue(field, textBox) OrElse textBox Is Nothing Then
            Return String.Empty
        End If
        Return textBox.Text.Trim()
    End Function

    Private Sub SaveSettings()
        Dim selectedItem = TryCast(cmbMode.SelectedItem, ClassificationModeItem)
        InquiryDocumentSettingsStore.Save(New InquiryDocumentSettings() With {
            .RootFolderPath = txtRootFolder.Text.Trim(),
            .Mode = If(selectedItem Is Nothing, InquiryClassificationMode.ShortcutIndex, selectedItem.Mode)
        })
    End Sub

    ''' <summary>
    ''' Accepts only objects that cast to Worksheet and whose parent workbook has the same name as
    ''' the dialog's workbook. Any exception while reading those COM properties counts as no match.
    ''' </summary>
    Private Function IsTargetWorkbookSheet(sheetObject As Object) As Boolean
        Try
            Dim sheet = TryCast(sheetObject, Excel.Worksheet)
            If sheet Is Nothing Then
                Return False
            End If

            Dim workbook = TryCast(sheet.Parent, Excel.Workbook)
            If workbook Is Nothing Then
                Return False
            End If

            Return String.Equals(workbook.Name, _workbook.Name, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes the dialog when its own workbook is about to close. BeginInvoke marshals Close to the
    ''' UI thread when the event arrives elsewhere. Exceptions are swallowed so nothing propagates
    ''' back into Excel's event, and cancel is never set.
    ''' </summary>
    Private Sub ExcelApp_WorkbookBeforeClose(closingWorkbook As Excel.Workbook, ByRef cancel As Boolean)
        Try
            If closingWorkbook IsNot Nothing AndAlso String.Equals(closingWorkbook.Name, _workbook.Name, StringComparison.OrdinalIgnoreCase) Then
                If InvokeRequired Then
                    BeginInvoke(New Action(AddressOf Close))
                Else
                    Close()
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Guarded by _eventsAttached, so repeated calls add the handlers only once.
    ''' </summary>
    Private Sub AttachExcelEvents()
        If _eventsAttached Then Return
        AddHandler _excelApp.SheetBeforeDoubleClick, AddressOf ExcelApp_SheetBeforeDoubleClick
        AddHandler _excelApp.WorkbookBeforeClose, AddressOf ExcelApp_WorkbookBeforeClose
        _eventsAttached = True
    End Sub

    ''' <summary>
    ''' Errors from removing handlers are ignored, and the flag is cleared either way, so a later
    ''' attach starts fresh.
    ''' </summary>
    Private Sub DetachExcelEvents()
        If Not _eventsAttached Then Return
        Try
            RemoveHandler _excelApp.SheetBeforeDoubleClick, AddressOf ExcelApp_SheetBeforeDoubleClick
            RemoveHandler _excelApp.WorkbookBeforeClose, AddressOf ExcelApp_WorkbookBeforeClose
        Catch
        End Try
        _eventsAttached = False
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        DetachExcelEvents()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Focus is set after the form is shown, when the Specialty box can actually receive it.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Dim specialtyBox As TextBox = Nothing
        If _textBoxes.TryGetValue(InquiryDocumentField.Specialty, specialtyBox) AndAlso specialtyBox IsNot Nothing Then
            specialtyBox.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Returns the same captions used for the rows in InitializeUi, for status and message text.
    ''' Unknown values give an empty string.
    ''' </summary>
    Private Shared Function GetFieldCaption(field As InquiryDocumentField) As String
        Select Case field
            Case InquiryDocumentField.Specialty
                Return "专业"
            Case InquiryDocumentField.Brand
                Return "品牌名"
            Case InquiryDocumentField.ProductName
                Return "产品名称"
            Case InquiryDocumentField.ProjectAbbreviation
                Return "项目缩写"
            Case InquiryDocumentField.DocumentDate
                Return "日期"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Combo box entry pairing the display text with its classification mode. ToString makes the
    ''' combo box show the text.
    ''' </summary>
    Private NotInheritable Class ClassificationModeItem
        Friend Sub New(text As String, mode As InquiryClassificationMode)
            Me.Text = text
            Me.Mode = mode
        End Sub

        Friend ReadOnly Property Text As String

        Friend ReadOnly Property Mode As InquiryClassificationMode

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Class
