' Hosts a WinForms dialog that synchronises cell values from a source worksheet to a target
' worksheet in the running Excel application. Rows are paired through chosen match columns, and
' chosen write columns are copied across. SetExcelApp stores the application and calls
' ReloadSheets, which fills both sheet selectors; ReloadColumns then passes each sheet's column
' list to the two ColumnMappingEditor grids. BuildPreview turns the controls into a
' PriceSyncOptions snapshot and asks 价格同步.PriceSyncUseCase for a whole-sheet preview and a
' per-match-column item preview, where duplicate source rows can be picked. ExecuteSync writes
' from that stored preview after checks and a confirmation, and three flags stop handlers from
' re-entering while combos and grids are filled in code.
Imports Cost.SELREREN
Imports Excel = Microsoft.Office.Interop.Excel

Public Class PriceSyncWinFormsDialog

    ''' <summary>
    ''' Excel application supplied by SetExcelApp. ReloadSheets and LoadWorkbook do nothing while it
    ''' is Nothing; the preview and sync calls pass it to PriceSyncUseCase as it is.
    ''' </summary>
    Private _app As Excel.Application
    ''' <summary>
    ''' Whole-sheet preview returned by PriceSyncUseCase.BuildPreview. ExecuteSync hands this same
    ''' object to Execute, so it is always rebuilt together with _itemPreview from _previewOptions.
    ''' </summary>
    Private _preview As 价格同步.PriceSyncPreviewResult
    ''' <summary>
    ''' Options snapshot the current preview was built from. It also stores the per-key duplicate
    ''' source row choices, so setting it to Nothing discards the user's picks; ReloadColumns
    ''' carries them over only when the source sheet and the mappings are unchanged.
    ''' </summary>
    Private _previewOptions As 价格同步.PriceSyncOptions
    ''' <summary>
    ''' Rows for the match column selected in cboPreviewMatchColumn. They are bound into
    ''' gridPreview, and ExecuteSync reads their unresolved duplicate choice count.
    ''' </summary>
    Private _itemPreview As 价格同步.PriceSyncItemPreviewResult
    ''' <summary>
    ''' True while the sheet combos are rebound or reselected in code. SheetSelectionChanged and
    ''' ReloadColumns return at once while it is set, so a reload ends with only the explicit column
    ''' read made after the flag is cleared.
    ''' </summary>
    Private _isReloadingSheets As Boolean
    ''' <summary>
    ''' Set around SetColumnOptions calls so the MappingChanged events they raise do not clear the
    ''' preview; ReloadColumns rebuilds the preview itself instead.
    ''' </summary>
    Private _isReloadingColumns As Boolean
    ''' <summary>
    ''' Set while the preview combo and grid are filled in code, so their SelectedIndexChanged and
    ''' CellValueChanged handlers ignore changes that the user did not make.
    ''' </summary>
    Private _isBindingPreview As Boolean

    Public Sub New()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "价格同步", New Size(1120, 720), New Size(920, 620), Nothing, True, True)
        Me.MinimizeBox = True
        Me.DoubleBuffered = True

        ' Four stacked rows: sheet selection at a fixed 122 px, the mapping editors at 244 px, the
        ' preview taking all remaining height, and a 42 px status bar.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(12, 10, 12, 12),
            .BackColor = Color.White,
            .Margin = New Padding(0)
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 122.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 244.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        Me.Controls.Add(root)

        Dim sheetSection As Panel = CreateFeatureSectionPanel("工作表")
        root.Controls.Add(sheetSection, 0, 0)

        ' Two rows by seven columns. Each side has a label, a combo or spinner, and a load button,
        ' and the last column holds the refresh button on the first row and the read-columns
        ' button on the second.
        Dim sheetLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 7,
            .RowCount = 2,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 104.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 104.0F))
        sheetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 102.0F))
        sheetLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        sheetLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        sheetSection.Controls.Add(sheetLayout)

        ' DropDownList stops the user from typing a sheet name; only listed items can be chosen,
        ' and headers are redirected by SheetSelectionChanged.
        cboSourceSheet = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboTargetSheet = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        ConfigureSheetComboBox(cboSourceSheet)
        ConfigureSheetComboBox(cboTargetSheet)
        ' The tooltip text set here is only the initial prompt; UpdateSheetSelectorUi replaces it
        ' with workbook, sheet and path details once a sheet is selected.
        sheetSelectorToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()
        sheetSelectorToolTip.SetToolTip(cboSourceSheet, "请选择源工作表。")
        sheetSelectorToolTip.SetToolTip(cboTargetSheet, "请选择目标工作表。")

        ' Both data start rows default to 2, and the spinner limits them to 1 through 100000.
        nudSourceStart = CreateNumberBox(2)
        nudTargetStart = CreateNumberBox(2)

        AddLabel(sheetLayout, "源表", 0, 0)
        sheetLayout.Controls.Add(cboSourceSheet, 1, 0)
        Dim btnLoadSource As Button = CreateButton("加载源文件")
        btnLoadSource.Margin = New Padding(4, 2, 4, 4)
        ' The flag tells LoadWorkbook which side to load and which combo to move to the opened
        ' workbook's first sheet; True means the source side.
        AddHandler btnLoadSource.Click, Sub() LoadWorkbook(True)
        sheetLayout.Controls.Add(btnLoadSource, 2, 0)
        AddLabel(sheetLayout, "目标表", 3, 0)
        sheetLayout.Controls.Add(cboTargetSheet, 4, 0)
        Dim btnLoadTarget As Button = CreateButton("加载目标文件")
        btnLoadTarget.Margin = New Padding(4, 2, 4, 4)
        AddHandler btnLoadTarget.Click, Sub() LoadWorkbook(False)
        sheetLayout.Controls.Add(btnLoadTarget, 5, 0)
        Dim btnReloadSheets As Button = CreateButton("刷新")
        btnReloadSheets.Margin = New Padding(8, 2, 0, 4)
        ' Refresh reads the open worksheets again and keeps the current selections where the same
        ' workbook path and sheet name still exist.
        AddHandler btnReloadSheets.Click, Sub() ReloadSheets()
        sheetLayout.Controls.Add(btnReloadSheets, 6, 0)
        AddLabel(sheetLayout, "源起始行", 0, 1)
        sheetLayout.Controls.Add(nudSourceStart, 1, 1)
        AddLabel(sheetLayout, "目标起始行", 3, 1)
        sheetLayout.Controls.Add(nudTargetStart, 4, 1)
        Dim btnReloadColumns As Button = CreateButton("读取列")
        btnReloadColumns.Margin = New Padding(8, 2, 0, 4)
        ' Rereads the column lists of the currently selected sheets without changing the sheet
        ' selections.
        AddHandler btnReloadColumns.Click, Sub() ReloadColumns()
        sheetLayout.Controls.Add(btnReloadColumns, 6, 1)

        Dim itemSection As Panel = CreateFeatureSectionPanel("同步列")
        root.Controls.Add(itemSection, 0, 1)

        ' Two equal-width mapping editors are followed by auto-sized columns for the option check
        ' boxes and the two action buttons.
        Dim itemLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        itemLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        itemLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        itemLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        itemLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        itemSection.Controls.Add(itemLayout)

        ' Match mappings go into PriceSyncOptions.MatchColumns and supply the target columns
        ' listed in cboPreviewMatchColumn. Write mappings go into WriteColumns and become a
        ' source/target column pair in the preview grid. Both editors receive the same column
        ' lists in ReloadColumns.
        matchMappingEditor = New ColumnMappingEditor()
        writeMappingEditor = New ColumnMappingEditor()
        itemLayout.Controls.Add(WrapWithCaption("匹配列", matchMappingEditor), 0, 0)
        itemLayout.Controls.Add(WrapWithCaption("写入列", writeMappingEditor), 1, 0)

        ' All four options start checked and are copied into PriceSyncOptions by BuildOptions;
        ' changing any of them clears the preview.
        chkPreserveFormula = CreateOptionCheckBox("跳过公式", True)
        chkSkipBlank = CreateOptionCheckBox("跳过空值", True)
        chkIgnoreSpace = CreateOptionCheckBox("忽略空格", True)
        chkFullHalfWidth = CreateOptionCheckBox("全半角统一", True)
        Dim optionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = New Padding(10, 22, 0, 0),
            .Margin = New Padding(8, 0, 0, 0)
        }
        optionsPanel.Controls.AddRange(New Control() {chkPreserveFormula, chkSkipBlank, chkIgnoreSpace, chkFullHalfWidth})
        itemLayout.Controls.Add(optionsPanel, 2, 0)

        Dim actionPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .BackColor = Color.White,
            .Padding = New Padding(8, 8, 0, 0),
            .Margin = New Padding(0)
        }
        Dim btnPreview As Button = CreateButton("预览")
        Dim btnSync As Button = CreateButton("开始同步")
        btnPreview.Margin = New Padding(0, 0, 0, 6)
        btnSync.Margin = New Padding(0, 0, 0, 0)
        AddHandler btnPreview.Click, Sub() BuildPreview()
        AddHandler btnSync.Click, Sub() ExecuteSync()
        actionPanel.Controls.Add(btnPreview)
        actionPanel.Controls.Add(btnSync)
        itemLayout.Controls.Add(actionPanel, 3, 0)

        Dim previewLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 10, 0, 0),
            .Padding = New Padding(0),
            .BackColor = Color.White
        }
        previewLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' A one-line toolbar above the grid that holds the caption and the match column selector.
        Dim previewToolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 2, 0, 4),
            .BackColor = Color.White
        }
        previewToolbar.Controls.Add(New Label() With {
            .Text = "显示匹配列",
            .AutoSize = True,
            .MinimumSize = New Size(86, 26),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .Margin = New Padding(0)
        })
        ' Lists each distinct target column used by the match mappings; the preview grid shows the
        ' item rows for the column selected here.
        cboPreviewMatchColumn = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 90,
            .Margin = New Padding(0)
        }
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cboPreviewMatchColumn)
        AddHandler cboPreviewMatchColumn.SelectedIndexChanged, AddressOf PreviewMatchColumn_SelectedIndexChanged
        previewToolbar.Controls.Add(cboPreviewMatchColumn)
        previewLayout.Controls.Add(previewToolbar, 0, 0)

        ' ReadOnly is False at grid level so the SourceChoice combo cells can be edited; every
        ' text column is created read-only by CreatePreviewTextColumn.
        gridPreview = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = False,
            .AutoGenerateColumns = False,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Margin = New Padding(0)
        }
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(gridPreview)
        gridPreview.RowHeadersVisible = False
        gridPreview.MultiSelect = False
        gridPreview.AllowUserToResizeRows = False
        gridPreview.RowTemplate.Height = 28
        ' EditOnEnter opens the combo editor as soon as a choice cell becomes current, so picking
        ' a duplicate source needs a single click.
        gridPreview.EditMode = DataGridViewEditMode.EditOnEnter
        ' Swallows grid data errors, such as a combo cell value missing from its current list,
        ' instead of letting the grid raise them.
        AddHandler gridPreview.DataError, Sub(_sender, e)
                                              e.ThrowException = False
                                          End Sub
        AddHandler gridPreview.CellValueChanged, AddressOf PreviewGrid_CellValueChanged
        ' Commits a combo selection as soon as it is made, so CellValueChanged fires at once
        ' rather than when the cell loses focus; the duplicate choice handler depends on this.
        AddHandler gridPreview.CurrentCellDirtyStateChanged, Sub()
                                                                 If gridPreview.IsCurrentCellDirty Then
                                                                     gridPreview.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                 End If
                                                             End Sub
        previewLayout.Controls.Add(gridPreview, 0, 1)

        root.Controls.Add(previewLayout, 0, 2)

        Dim statusPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 8, 0, 0),
            .Padding = New Padding(10, 4, 10, 4),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(statusPanel, Color.FromArgb(208, 214, 210))
        ' AutoEllipsis cuts long joined preview messages with an ellipsis instead of wrapping them
        ' out of the fixed 42 px row.
        lblStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True
        }
        statusPanel.Controls.Add(lblStatus)
        root.Controls.Add(statusPanel, 0, 3)

        ' Mapping edits clear the preview, except during ReloadColumns. SetColumnOptions raises
        ' MappingChanged there too, and the preview is rebuilt afterwards.
        AddHandler matchMappingEditor.MappingChanged, Sub()
                                                          If Not _isReloadingColumns Then
                                                              ClearPreview()
                                                          End If
                                                      End Sub
        AddHandler writeMappingEditor.MappingChanged, Sub()
                                                          If Not _isReloadingColumns Then
                                                              ClearPreview()
                                                          End If
                                                      End Sub
        ' Both sheet combos go through SheetSelectionChanged, which replaces a header pick with
        ' that workbook's first sheet and then rereads the columns.
        AddHandler cboSourceSheet.SelectedIndexChanged, Sub() SheetSelectionChanged(cboSourceSheet)
        AddHandler cboTargetSheet.SelectedIndexChanged, Sub() SheetSelectionChanged(cboTargetSheet)
        ' Any change to the start rows or options clears the preview. ExecuteSync then builds a
        ' fresh one before it can write.
        AddHandler nudSourceStart.ValueChanged, Sub() ClearPreview()
        AddHandler nudTargetStart.ValueChanged, Sub() ClearPreview()
        AddHandler chkPreserveFormula.CheckedChanged, Sub() ClearPreview()
        AddHandler chkSkipBlank.CheckedChanged, Sub() ClearPreview()
        AddHandler chkIgnoreSpace.CheckedChanged, Sub() ClearPreview()
        AddHandler chkFullHalfWidth.CheckedChanged, Sub() ClearPreview()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Entry point after construction. The combos stay empty until this runs, because ReloadSheets
    ''' returns while _app is Nothing.
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        _app = app
        ReloadSheets()
    End Sub

    ''' <summary>
    ''' Sheet combos are owner-drawn so workbook header items and indented sheet items can be drawn
    ''' differently; SheetComboBox_DrawItem does the drawing with fixed 24 px items and a 360 px
    ''' drop-down.
    ''' </summary>
    Private Sub ConfigureSheetComboBox(comboBox As ComboBox)
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(comboBox)
        comboBox.DrawMode = DrawMode.OwnerDrawFixed
        comboBox.ItemHeight = 24
        comboBox.IntegralHeight = False
        comboBox.DropDownHeight = 360
        AddHandler comboBox.DrawItem, AddressOf SheetComboBox_DrawItem
        ' Applies the shared drop-down window style each time the list opens.
        AddHandler comboBox.DropDown, Sub(sender, e)
                                          WinFormsDialogHelper.ApplyFeatureDropDownWindowStyle(comboBox, False)
                                      End Sub
    End Sub

    ''' <summary>
    ''' Draws one entry of a sheet combo. In the list, workbook headers get a green tint and bold
    ''' text; the closed edit area never uses header styling because isHeader is false there.
    ''' </summary>
    Private Sub SheetComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        Dim comboBox As ComboBox = TryCast(sender, ComboBox)
        If comboBox Is Nothing Then Return

        Dim index As Integer = e.Index
        ' The edit area can be drawn with index -1. Falling back to SelectedIndex keeps the
        ' current selection visible, and an empty or unselected combo draws nothing.
        If index < 0 Then index = comboBox.SelectedIndex
        If index < 0 OrElse index >= comboBox.Items.Count Then Return

        Dim item As SheetSelectorItem = TryCast(comboBox.Items(index), SheetSelectorItem)
        If item Is Nothing Then Return

        Dim isEditPart As Boolean = (e.State And DrawItemState.ComboBoxEdit) = DrawItemState.ComboBoxEdit
        Dim isSelected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        ' A header that somehow becomes the selection is drawn in the plain style in the edit
        ' area, like any sheet.
        Dim isHeader As Boolean = item.IsWorkbookHeader AndAlso Not isEditPart
        Dim itemBackColor As Color
        Dim itemForeColor As Color
        If isHeader Then
            itemBackColor = If(isSelected, Color.FromArgb(221, 238, 229), Color.FromArgb(244, 249, 246))
            itemForeColor = Color.FromArgb(33, 115, 70)
        Else
            itemBackColor = If(isSelected, SystemColors.Highlight, comboBox.BackColor)
            itemForeColor = If(isSelected, SystemColors.HighlightText, comboBox.ForeColor)
        End If

        ' The background is filled first so the text drawn afterwards sits on the selection or
        ' header colour.
        Using backgroundBrush As New SolidBrush(itemBackColor)
            e.Graphics.FillRectangle(backgroundBrush, e.Bounds)
        End Using

        ' In the list, header text starts 8 px in and sheet text 22 px in, so sheets read as
        ' children of the header above them; the edit part uses 4 px.
        Dim leftPadding As Integer = If(isHeader, 8, If(isEditPart, 4, 22))
        ' The width is clamped at 0 so narrow bounds cannot give a negative text width, and 4 px
        ' is kept free on the right.
        Dim textBounds As New Rectangle(e.Bounds.Left + leftPadding, e.Bounds.Top, Math.Max(0, e.Bounds.Width - leftPadding - 4), e.Bounds.Height)
        ' NoPrefix keeps an ampersand in a sheet name from turning into a mnemonic underline;
        ' EndEllipsis shortens long names.
        Dim textFlags As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter
        If isHeader Then
            ' The bold font is created per draw and disposed by Using, so no font object outlives
            ' the paint call.
            Using boldFont As New Font(comboBox.Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, item.DisplayText, boldFont, textBounds, itemForeColor, textFlags)
            End Using
        Else
            TextRenderer.DrawText(e.Graphics, item.DisplayText, comboBox.Font, textBounds, itemForeColor, textFlags)
        End If
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Shared section style with 30 px top padding inside the panel and a 10 px gap below each
    ''' section.
    ''' </summary>
    Private Shared Function CreateFeatureSectionPanel(title As String) As Panel
        Return WinFormsDialogHelper.CreateFeatureSectionPanel(title, New Padding(10, 30, 10, 10), New Padding(0, 0, 0, 10))
    End Function

    ''' <summary>
    ''' Row-number spinner bounded 1 to 100000, so a data start row of 0 or less can never reach
    ''' BuildOptions.
    ''' </summary>
    Private Shared Function CreateNumberBox(value As Integer) As NumericUpDown
        Return New NumericUpDown() With {
            .Dock = DockStyle.Left,
            .Minimum = 1,
            .Maximum = 100000,
            .Value = value,
            .Width = 90,
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .Margin = New Padding(0, 2, 8, 4)
        }
    End Function

    Private Shared Function CreateButton(caption As String) As Button
        ' The helper's second argument is True only for the 开始同步 caption, so only the sync button
        ' is created with that flag; every button gets the same 96x28 size.
        Dim button As RoundedButton = WinFormsDialogHelper.CreateFeatureButton(caption, String.Equals(caption, "开始同步", StringComparison.Ordinal))
        button.Size = New Size(96, 28)
        Return button
    End Function

    Private Shared Sub AddLabel(panel As TableLayoutPanel, caption As String, col As Integer, row As Integer)
        panel.Controls.Add(New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 0, 8, 0)
        }, col, row)
    End Sub

    ''' <summary>
    ''' Stacks a 24 px bold caption above the child control, which fills the rest of the cell; used
    ''' to title the two mapping editors.
    ''' </summary>
    Private Shared Function WrapWithCaption(title As String, child As Control) As Control
        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 8, 0),
            .Padding = New Padding(0)
        }
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        panel.Controls.Add(New Label() With {.Text = title, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(33, 115, 70), .Font = New Font("Microsoft YaHei UI", 8.75F, FontStyle.Bold), .BackColor = Color.Transparent}, 0, 0)
        panel.Controls.Add(child, 0, 1)
        Return panel
    End Function

    ''' <summary>
    ''' Auto-sized check box with a 112x26 minimum, so the four options line up at equal height in
    ''' the top-down panel.
    ''' </summary>
    Private Shared Function CreateOptionCheckBox(caption As String, checked As Boolean) As CheckBox
        Return New CheckBox() With {
            .Text = caption,
            .Checked = checked,
            .AutoSize = True,
            .MinimumSize = New Size(112, 26),
            .Margin = New Padding(0, 0, 0, 4),
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Microsoft YaHei UI", 9.0F),
            .BackColor = Color.Transparent
        }
    End Function

    ''' <summary>
    ''' Rebuilds both sheet combos from the worksheets open in Excel. The previous selections are
    ''' read before rebinding and matched back afterwards by workbook path and sheet name. A source
    ''' combo whose sheet vanished falls back to its first sheet; a target combo prefers a sheet
    ''' from another workbook. All selection changes happen under _isReloadingSheets, so columns are
    ''' read once, at the end.
    ''' </summary>
    Private Sub ReloadSheets()
        If _app Is Nothing Then Return
        Dim selectedSource As 价格同步.PriceSyncSheetRef = GetSelectedSheet(cboSourceSheet)
        Dim selectedTarget As 价格同步.PriceSyncSheetRef = GetSelectedSheet(cboTargetSheet)
        Dim sheets As List(Of 价格同步.PriceSyncSheetRef) = 价格同步.PriceSyncUseCase.GetOpenWorksheets(_app)
        Dim sheetItems As List(Of SheetSelectorItem) = BuildSheetSelectorItems(sheets)

        _isReloadingSheets = True
        Try
            ' DataSource is cleared before DisplayMember is set and the new list assigned, so
            ' rebinding always starts from an empty combo.
            cboSourceSheet.DataSource = Nothing
            cboTargetSheet.DataSource = Nothing
            cboSourceSheet.DisplayMember = "DisplayText"
            cboTargetSheet.DisplayMember = "DisplayText"
            ' Each combo gets its own copy of the list. Combos bound to the same list object share
            ' one binding position, which would force source and target onto the same item.
            cboSourceSheet.DataSource = New List(Of SheetSelectorItem)(sheetItems)
            cboTargetSheet.DataSource = New List(Of SheetSelectorItem)(sheetItems)

            ' Binding can auto-select the first item, which is a workbook header.
            ' RestoreSheetSelection resets to -1 before searching, so an unmatched sheet leaves no
            ' selection for the fallbacks below.
            RestoreSheetSelection(cboSourceSheet, selectedSource)
            RestoreSheetSelection(cboTargetSheet, selectedTarget)

            If cboSourceSheet.SelectedIndex < 0 AndAlso cboSourceSheet.Items.Count > 0 Then
                cboSourceSheet.SelectedIndex = FindFirstSheetIndex(cboSourceSheet, 0)
            End If
            ' The target default is chosen after the source so it can avoid the source's workbook.
            ' For example, with Book1 and Book2 open and source Book1/Sheet1, the target becomes
            ' Book2's first sheet.
            If cboTargetSheet.SelectedIndex < 0 AndAlso cboTargetSheet.Items.Count > 0 Then
                cboTargetSheet.SelectedIndex = FindDifferentSheetIndex(cboTargetSheet, GetSelectedSheet(cboSourceSheet))
            End If
        Finally
            _isReloadingSheets = False
        End Try

        UpdateSheetSelectorUi(cboSourceSheet)
        UpdateSheetSelectorUi(cboTargetSheet)
        ' Counts worksheets only; header items are not included.
        lblStatus.Text = "已读取工作表：" & sheets.Count.ToString()
        ' Runs after the flag is cleared, so it rereads the columns for the final selections.
        ReloadColumns()
    End Sub

    ''' <summary>
    ''' Variant used after opening a file. It rebuilds both combos, then moves the requested side to
    ''' the first sheet of the given workbook. ReloadColumns runs again because the inner
    ''' ReloadSheets read the columns before this reselection.
    ''' </summary>
    Private Sub ReloadSheets(preferredWorkbookFullName As String, sourceWorkbook As Boolean)
        ReloadSheets()

        Dim combo As ComboBox = If(sourceWorkbook, cboSourceSheet, cboTargetSheet)
        _isReloadingSheets = True
        Try
            ' A blank path, as when FullName could not be read, leaves the selection made by
            ' ReloadSheets unchanged.
            SelectFirstSheetInWorkbook(combo, preferredWorkbookFullName)
        Finally
            _isReloadingSheets = False
        End Try
        UpdateSheetSelectorUi(combo)
        ReloadColumns()
    End Sub

    ''' <summary>
    ''' Lets the user open one Excel file and selects its first sheet on the requested side.
    ''' Cancelling the file dialog changes nothing, and an exception from opening or reloading is
    ''' shown in an error box instead of the status line.
    ''' </summary>
    Private Sub LoadWorkbook(sourceWorkbook As Boolean)
        If _app Is Nothing Then Return
        Using dialog As New OpenFileDialog()
            dialog.Title = If(sourceWorkbook, "选择源工作簿", "选择目标工作簿")
            dialog.Filter = "Excel 工作簿|*.xlsx;*.xlsm;*.xlsb;*.xls"
            dialog.CheckFileExists = True
            dialog.Multiselect = False
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The side flag is also passed to OpenWorkbook.
                Dim workbook As Excel.Workbook = 价格同步.PriceSyncUseCase.OpenWorkbook(_app, dialog.FileName, sourceWorkbook)
                Dim workbookFullName As String = ""
                Dim workbookName As String = ""
                ' FullName and Name are read in separate Try blocks, so a failing property only
                ' empties its own string. An empty FullName means no sheet is preselected, and an
                ' empty Name shows as [] in the status.
                Try
                    workbookFullName = If(workbook.FullName, "")
                Catch
                End Try
                Try
                    workbookName = If(workbook.Name, "")
                Catch
                End Try
                ReloadSheets(workbookFullName, sourceWorkbook)
                If sourceWorkbook Then
                    lblStatus.Text = "已加载源工作簿：[" & workbookName & "]"
                Else
                    lblStatus.Text = "已加载目标工作簿：[" & workbookName & "]"
                End If
            Catch ex As Exception
                MessageBox.Show(Me, If(sourceWorkbook, "加载源工作簿失败：", "加载目标工作簿失败：") & ex.Message, "价格同步", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Passes the column lists of the selected source and target sheets to both mapping editors,
    ''' and empties the editors when either sheet is missing. If a preview existed, it is rebuilt
    ''' for the new sheets with the editors' kept mappings instead of being cleared; otherwise the
    ''' status reports the column counts.
    ''' </summary>
    Private Sub ReloadColumns()
        If _isReloadingSheets Then Return
        ' Read before the editors are reset. Their MappingChanged events are suppressed below, so
        ' the preview fields still show what existed on entry.
        Dim hadPreview As Boolean = (_previewOptions IsNot Nothing AndAlso _itemPreview IsNot Nothing)
        Dim previousOptions As 价格同步.PriceSyncOptions = _previewOptions
        Dim sourceSheet As 价格同步.PriceSyncSheetRef = GetSelectedSheet(cboSourceSheet)
        Dim targetSheet As 价格同步.PriceSyncSheetRef = GetSelectedSheet(cboTargetSheet)
        ' The editors are emptied under _isReloadingColumns, so the preview fields survive even
        ' though no columns are available.
        If _app Is Nothing OrElse sourceSheet Is Nothing OrElse targetSheet Is Nothing Then
            _isReloadingColumns = True
            Try
                matchMappingEditor.SetColumnOptions(Nothing, Nothing)
                writeMappingEditor.SetColumnOptions(Nothing, Nothing)
            Finally
                _isReloadingColumns = False
            End Try
            Return
        End If

        ' Passes 0 as the third argument, the same value BuildOptions uses for both header rows.
        Dim sourceColumns As List(Of 价格同步.PriceSyncColumnOption) = 价格同步.PriceSyncUseCase.GetColumnOptions(_app, sourceSheet, 0)
        Dim targetColumns As List(Of 价格同步.PriceSyncColumnOption) = 价格同步.PriceSyncUseCase.GetColumnOptions(_app, targetSheet, 0)
        _isReloadingColumns = True
        Try
            matchMappingEditor.SetColumnOptions(sourceColumns, targetColumns)
            writeMappingEditor.SetColumnOptions(sourceColumns, targetColumns)
        Finally
            _isReloadingColumns = False
        End Try

        ' BuildOptions throws when a mapping row is half filled or duplicated, as GetMappings
        ' checks. The catch reports this in the status line, and the old preview fields stay as
        ' they were.
        If hadPreview Then
            Try
                Dim refreshedOptions As 价格同步.PriceSyncOptions = BuildOptions()
                ' Duplicate choices are keyed per match key and only stay meaningful for the same
                ' source sheet and identical mappings; PreserveDuplicateSourceChoices copies them
                ' only in that case.
                PreserveDuplicateSourceChoices(previousOptions, refreshedOptions)
                _previewOptions = refreshedOptions
                PopulatePreviewMatchColumns(_previewOptions)
                RebuildPreviewResults()
            Catch ex As Exception
                lblStatus.Text = "工作表已切换，刷新预览失败：" & ex.Message
            End Try
        Else
            lblStatus.Text = "已读取源表 " & sourceColumns.Count.ToString() & " 列、目标表 " & targetColumns.Count.ToString() & " 列，请手动设置匹配列和写入列。"
        End If
    End Sub

    ''' <summary>
    ''' Copies the user's duplicate source row picks from the old options into the new ones, but
    ''' only when the source sheet and both mapping lists are unchanged. Switching only the target
    ''' sheet therefore keeps the picks, and existing keys in the new dictionary are overwritten by
    ''' the old values.
    ''' </summary>
    Private Shared Sub PreserveDuplicateSourceChoices(previousOptions As 价格同步.PriceSyncOptions, refreshedOptions As 价格同步.PriceSyncOptions)
        If previousOptions Is Nothing OrElse refreshedOptions Is Nothing Then Return
        If Not (SameSheet(previousOptions.SourceSheet, refreshedOptions.SourceSheet) AndAlso
                SameMappings(previousOptions.MatchColumns, refreshedOptions.MatchColumns) AndAlso
                SameMappings(previousOptions.WriteColumns, refreshedOptions.WriteColumns)) Then
            Return
        End If

        For Each choice As KeyValuePair(Of String, Integer) In previousOptions.DuplicateSourceRowChoices
            refreshedOptions.DuplicateSourceRowChoices(choice.Key) = choice.Value
        Next
    End Sub

    ''' <summary>
    ''' Mappings are compared position by position on source and target index, so [1→3, 2→4] and
    ''' [2→4, 1→3] count as different. A Nothing list or entry makes the result False.
    ''' </summary>
    Private Shared Function SameMappings(leftMappings As List(Of 价格同步.PriceSyncColumnMapping), rightMappings As List(Of 价格同步.PriceSyncColumnMapping)) As Boolean
        If leftMappings Is Nothing OrElse rightMappings Is Nothing OrElse leftMappings.Count <> rightMappings.Count Then Return False
        For i As Integer = 0 To leftMappings.Count - 1
            If leftMappings(i) Is Nothing OrElse rightMappings(i) Is Nothing OrElse
               leftMappings(i).SourceColumnIndex <> rightMappings(i).SourceColumnIndex OrElse
               leftMappings(i).TargetColumnIndex <> rightMappings(i).TargetColumnIndex Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Handles a pick in either sheet combo. Choosing a workbook header moves the selection to that
    ''' header's first sheet, or to -1 if the group has none; the tooltip is then refreshed and the
    ''' columns reread.
    ''' </summary>
    Private Sub SheetSelectionChanged(comboBox As ComboBox)
        If _isReloadingSheets OrElse comboBox Is Nothing Then Return

        Dim selectedItem As SheetSelectorItem = TryCast(comboBox.SelectedItem, SheetSelectorItem)
        If selectedItem IsNot Nothing AndAlso selectedItem.IsWorkbookHeader Then
            _isReloadingSheets = True
            Try
                ' The flag stops this nested SelectedIndex change from re-entering the handler and
                ' reading columns twice.
                comboBox.SelectedIndex = FindFirstSheetIndexInGroup(comboBox, comboBox.SelectedIndex)
            Finally
                _isReloadingSheets = False
            End Try
        End If

        UpdateSheetSelectorUi(comboBox)
        ReloadColumns()
    End Sub

    ''' <summary>
    ''' The tooltip and accessible description show the workbook, the sheet and, when known, the
    ''' full path; a combo with nothing selected gets the prompt text.
    ''' </summary>
    Private Sub UpdateSheetSelectorUi(comboBox As ComboBox)
        If comboBox Is Nothing Then Return
        Dim selectedSheet As 价格同步.PriceSyncSheetRef = GetSelectedSheet(comboBox)
        Dim toolTipText As String = "请选择工作表。"
        If selectedSheet IsNot Nothing Then
            toolTipText = "工作簿：" & selectedSheet.WorkbookName & Environment.NewLine &
                           "工作表：" & selectedSheet.WorksheetName
            If Not String.IsNullOrWhiteSpace(selectedSheet.WorkbookFullName) Then
                toolTipText &= Environment.NewLine & "路径：" & selectedSheet.WorkbookFullName
            End If
        End If
        sheetSelectorToolTip.SetToolTip(comboBox, toolTipText)
        comboBox.AccessibleDescription = toolTipText
        WinFormsDialogHelper.ApplyFeatureDropDownWindowStyle(comboBox, False)
        ' Invalidate redraws the owner-drawn edit area with the new selection.
        comboBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Flattens the sheet list into combo items, adding a header whenever the workbook key differs
    ''' from the previous sheet's, ignoring case. For example, A/S1, A/S2, B/S1 becomes A header,
    ''' S1, S2, B header, S1; sheets of one workbook that are not adjacent would get a second
    ''' header. Nothing entries are skipped.
    ''' </summary>
    Private Shared Function BuildSheetSelectorItems(sheets As List(Of 价格同步.PriceSyncSheetRef)) As List(Of SheetSelectorItem)
        Dim items As New List(Of SheetSelectorItem)()
        If sheets Is Nothing Then Return items

        Dim currentWorkbookKey As String = Nothing
        For Each sheet As 价格同步.PriceSyncSheetRef In sheets
            If sheet Is Nothing Then Continue For
            Dim workbookKey As String = BuildWorkbookKey(sheet)
            If currentWorkbookKey Is Nothing OrElse Not String.Equals(currentWorkbookKey, workbookKey, StringComparison.OrdinalIgnoreCase) Then
                items.Add(SheetSelectorItem.CreateWorkbookHeader(sheet.WorkbookName, sheet.WorkbookFullName))
                currentWorkbookKey = workbookKey
            End If
            items.Add(SheetSelectorItem.CreateSheet(sheet))
        Next

        Return items
    End Function

    ''' <summary>
    ''' Prefers the full path, so two open workbooks with the same name get separate groups; falls
    ''' back to the name when the path is blank.
    ''' </summary>
    Private Shared Function BuildWorkbookKey(sheet As 价格同步.PriceSyncSheetRef) As String
        If sheet Is Nothing Then Return ""
        If Not String.IsNullOrWhiteSpace(sheet.WorkbookFullName) Then Return sheet.WorkbookFullName
        Return sheet.WorkbookName
    End Function

    ''' <summary>
    ''' Selects the item whose sheet equals selectedSheet by SameSheet; with no match, or no sheet
    ''' given, the combo stays at -1.
    ''' </summary>
    Private Shared Sub RestoreSheetSelection(comboBox As ComboBox, selectedSheet As 价格同步.PriceSyncSheetRef)
        If comboBox Is Nothing Then Return
        comboBox.SelectedIndex = -1
        If selectedSheet Is Nothing Then Return

        For i As Integer = 0 To comboBox.Items.Count - 1
            If SameSheet(GetSheetAt(comboBox, i), selectedSheet) Then
                comboBox.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects the first sheet item whose workbook path equals the given one, ignoring case.
    ''' Headers are skipped because GetSheetAt returns Nothing for them.
    ''' </summary>
    Private Shared Sub SelectFirstSheetInWorkbook(comboBox As ComboBox, workbookFullName As String)
        If comboBox Is Nothing OrElse String.IsNullOrWhiteSpace(workbookFullName) Then Return
        For i As Integer = 0 To comboBox.Items.Count - 1
            Dim sheet As 价格同步.PriceSyncSheetRef = GetSheetAt(comboBox, i)
            If sheet IsNot Nothing AndAlso String.Equals(sheet.WorkbookFullName, workbookFullName, StringComparison.OrdinalIgnoreCase) Then
                comboBox.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses a default target: first a sheet in a workbook other than the source's, then any
    ''' other sheet, and finally the first sheet even if it is the source itself. For example, items
    ''' Book1 header, Sheet1, Sheet2 with source Book1/Sheet1 fail the first loop and return index
    ''' 2. An empty combo gives -1.
    ''' </summary>
    Private Shared Function FindDifferentSheetIndex(comboBox As ComboBox, sourceSheet As 价格同步.PriceSyncSheetRef) As Integer
        If comboBox Is Nothing OrElse comboBox.Items.Count = 0 Then Return -1
        If sourceSheet Is Nothing Then Return FindFirstSheetIndex(comboBox, 0)

        For i As Integer = 0 To comboBox.Items.Count - 1
            Dim sheet As 价格同步.PriceSyncSheetRef = GetSheetAt(comboBox, i)
            If sheet IsNot Nothing AndAlso Not SameWorkbook(sheet, sourceSheet) Then
                Return i
            End If
        Next

        For i As Integer = 0 To comboBox.Items.Count - 1
            Dim sheet As 价格同步.PriceSyncSheetRef = GetSheetAt(comboBox, i)
            If sheet IsNot Nothing AndAlso Not SameSheet(sheet, sourceSheet) Then
                Return i
            End If
        Next

        Return FindFirstSheetIndex(comboBox, 0)
    End Function

    ''' <summary>
    ''' Scans forward from a header up to the next header and returns the first sheet item in that
    ''' group, or -1 when the group is empty.
    ''' </summary>
    Private Shared Function FindFirstSheetIndexInGroup(comboBox As ComboBox, headerIndex As Integer) As Integer
        If comboBox Is Nothing OrElse headerIndex < 0 Then Return -1
        For i As Integer = headerIndex + 1 To comboBox.Items.Count - 1
            Dim item As SheetSelectorItem = TryCast(comboBox.Items(i), SheetSelectorItem)
            If item Is Nothing Then Continue For
            If item.IsWorkbookHeader Then Exit For
            If item.Sheet IsNot Nothing Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first sheet index at or after startIndex, treating a negative start as 0, or -1
    ''' when only headers follow.
    ''' </summary>
    Private Shared Function FindFirstSheetIndex(comboBox As ComboBox, startIndex As Integer) As Integer
        If comboBox Is Nothing Then Return -1
        For i As Integer = Math.Max(0, startIndex) To comboBox.Items.Count - 1
            If GetSheetAt(comboBox, i) IsNot Nothing Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Maps a combo index to its sheet. It returns Nothing for an index out of range, including -1,
    ''' and for header items, so callers never treat a header as a selected sheet.
    ''' </summary>
    Private Shared Function GetSheetAt(comboBox As ComboBox, index As Integer) As 价格同步.PriceSyncSheetRef
        If comboBox Is Nothing OrElse index < 0 OrElse index >= comboBox.Items.Count Then Return Nothing
        Dim item As SheetSelectorItem = TryCast(comboBox.Items(index), SheetSelectorItem)
        If item Is Nothing OrElse item.IsWorkbookHeader Then Return Nothing
        Return item.Sheet
    End Function

    Private Shared Function GetSelectedSheet(comboBox As ComboBox) As 价格同步.PriceSyncSheetRef
        If comboBox Is Nothing Then Return Nothing
        Return GetSheetAt(comboBox, comboBox.SelectedIndex)
    End Function

    ''' <summary>
    ''' Compares full paths when both are present and workbook names otherwise, ignoring case both
    ''' times.
    ''' </summary>
    Private Shared Function SameWorkbook(leftSheet As 价格同步.PriceSyncSheetRef, rightSheet As 价格同步.PriceSyncSheetRef) As Boolean
        If leftSheet Is Nothing OrElse rightSheet Is Nothing Then Return False
        If Not String.IsNullOrWhiteSpace(leftSheet.WorkbookFullName) AndAlso
           Not String.IsNullOrWhiteSpace(rightSheet.WorkbookFullName) Then
            Return String.Equals(leftSheet.WorkbookFullName, rightSheet.WorkbookFullName, StringComparison.OrdinalIgnoreCase)
        End If
        Return String.Equals(leftSheet.WorkbookName, rightSheet.WorkbookName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Stricter than SameWorkbook: the full paths and the sheet names must both match, ignoring
    ''' case, with no fallback to names. Two blank paths compare equal.
    ''' </summary>
    Private Shared Function SameSheet(leftSheet As 价格同步.PriceSyncSheetRef, rightSheet As 价格同步.PriceSyncSheetRef) As Boolean
        If leftSheet Is Nothing OrElse rightSheet Is Nothing Then Return False
        Return String.Equals(leftSheet.WorkbookFullName, rightSheet.WorkbookFullName, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(leftSheet.WorksheetName, rightSheet.WorksheetName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Drops every preview field and empties the preview combo and grid. The binding flag keeps the
    ''' combo's SelectedIndexChanged from running RebuildPreviewResults while its data source is
    ''' removed. Clearing _previewOptions also discards the duplicate source row choices.
    ''' </summary>
    Private Sub ClearPreview()
        _preview = Nothing
        _previewOptions = Nothing
        _itemPreview = Nothing
        _isBindingPreview = True
        Try
            cboPreviewMatchColumn.DataSource = Nothing
            gridPreview.Rows.Clear()
            gridPreview.Columns.Clear()
        Finally
            _isBindingPreview = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new snapshot of all dialog inputs for the use case. Header rows are fixed at 0 and
    ''' the data start rows come from the spinners. GetMappings throws on incomplete or duplicated
    ''' rows, so this method can throw too; every caller catches it. Each call starts with an empty
    ''' duplicate choice dictionary.
    ''' </summary>
    Private Function BuildOptions() As 价格同步.PriceSyncOptions
        Dim options As New 价格同步.PriceSyncOptions() With {
            .SourceSheet = GetSelectedSheet(cboSourceSheet),
            .TargetSheet = GetSelectedSheet(cboTargetSheet),
            .SourceHeaderRow = 0,
            .TargetHeaderRow = 0,
            .SourceDataStartRow = Convert.ToInt32(nudSourceStart.Value),
            .TargetDataStartRow = Convert.ToInt32(nudTargetStart.Value),
            .PreserveFormulaCells = chkPreserveFormula.Checked,
            .SkipBlankSourceValues = chkSkipBlank.Checked,
            .IgnoreInnerWhitespace = chkIgnoreSpace.Checked,
            .NormalizeFullHalfWidth = chkFullHalfWidth.Checked
        }

        ' The name passed in becomes the prefix of GetMappings' error messages, so the user can
        ' tell which editor failed.
        options.MatchColumns.AddRange(matchMappingEditor.GetMappings("匹配列"))
        options.WriteColumns.AddRange(writeMappingEditor.GetMappings("写入列"))
        Return options
    End Function

    ''' <summary>
    ''' Fills cboPreviewMatchColumn with the distinct target columns of the match mappings, in
    ''' mapping order, skipping unset ones. For example, mappings 1→3, 2→3, 4→5 give items for
    ''' columns 3 and 5. The previous selection is kept if its column is still present; otherwise
    ''' the first item is selected.
    ''' </summary>
    Private Sub PopulatePreviewMatchColumns(options As 价格同步.PriceSyncOptions)
        Dim previousTargetColumn As Integer = 0
        Dim previousItem As PreviewMatchColumnItem = TryCast(cboPreviewMatchColumn.SelectedItem, PreviewMatchColumnItem)
        If previousItem IsNot Nothing Then
            previousTargetColumn = previousItem.TargetColumnIndex
        End If

        Dim items As New List(Of PreviewMatchColumnItem)()
        Dim addedColumns As New HashSet(Of Integer)()
        For Each mapping As 价格同步.PriceSyncColumnMapping In options.MatchColumns
            If mapping Is Nothing OrElse mapping.TargetColumnIndex <= 0 Then Continue For
            If addedColumns.Add(mapping.TargetColumnIndex) Then
                items.Add(New PreviewMatchColumnItem(mapping.TargetColumnIndex))
            End If
        Next

        _isBindingPreview = True
        Try
            cboPreviewMatchColumn.DataSource = Nothing
            cboPreviewMatchColumn.DisplayMember = "DisplayText"
            cboPreviewMatchColumn.DataSource = items
            If items.Count > 0 Then
                ' previousTargetColumn is 0 when nothing was selected. No item has index 0 because
                ' non-positive columns are skipped, so the fallback to the first item applies.
                Dim selectedIndex As Integer = items.FindIndex(Function(item) item.TargetColumnIndex = previousTargetColumn)
                cboPreviewMatchColumn.SelectedIndex = If(selectedIndex >= 0, selectedIndex, 0)
            End If
        Finally
            _isBindingPreview = False
        End Try
    End Sub

    ''' <summary>
    ''' Switching the displayed match column rebuilds both previews; changes made in code are
    ''' filtered out by _isBindingPreview.
    ''' </summary>
    Private Sub PreviewMatchColumn_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isBindingPreview OrElse _previewOptions Is Nothing Then Return
        RebuildPreviewResults()
    End Sub

    ''' <summary>
    ''' Requests the item preview for the selected target match column and the full preview, then
    ''' binds the grid. With no match column available, both previews are cleared and the user is
    ''' asked to pick one, which also makes ExecuteSync stop.
    ''' </summary>
    Private Sub RebuildPreviewResults()
        If _previewOptions Is Nothing Then Return

        Dim selectedItem As PreviewMatchColumnItem = TryCast(cboPreviewMatchColumn.SelectedItem, PreviewMatchColumnItem)
        If selectedItem Is Nothing Then
            _itemPreview = Nothing
            _preview = Nothing
            BindItemPreviewGrid(Nothing)
            lblStatus.Text = "请选择预览中要显示的目标匹配列。"
            Return
        End If

        _itemPreview = 价格同步.PriceSyncUseCase.BuildItemPreview(_app, _previewOptions, selectedItem.TargetColumnIndex)
        _preview = 价格同步.PriceSyncUseCase.BuildPreview(_app, _previewOptions)
        BindItemPreviewGrid(_itemPreview)
        UpdatePreviewStatus(True)
    End Sub

    ''' <summary>
    ''' Joins the item and full preview messages with two spaces into the status line. With
    ''' showEmptyMessage set, an item preview with no rows also shows that text in a box, if there
    ''' is any text. Refreshes after a source choice pass False, so only an explicit preview shows
    ''' the box.
    ''' </summary>
    Private Sub UpdatePreviewStatus(showEmptyMessage As Boolean)
        Dim messageParts As New List(Of String)()
        If _itemPreview IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_itemPreview.Message) Then
            messageParts.Add(_itemPreview.Message)
        End If
        If _preview IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_preview.Message) Then
            messageParts.Add(_preview.Message)
        End If
        lblStatus.Text = String.Join("  ", messageParts.ToArray())

        If showEmptyMessage Then
            If _itemPreview Is Nothing OrElse _itemPreview.Rows.Count = 0 Then
                If Not String.IsNullOrWhiteSpace(lblStatus.Text) Then
                    MessageBox.Show(Me, lblStatus.Text, "价格同步", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recreates the preview columns and rows from scratch. Layout: the match value, then a
    ''' source/target pair for each write mapping named SourceValue{i} and TargetValue{i}, then the
    ''' SourceChoice combo and a filling Message column. Two write mappings give 1 + 4 + 2 = 7
    ''' columns. The early Return still passes through Finally, so the flag is reset.
    ''' </summary>
    Private Sub BindItemPreviewGrid(preview As 价格同步.PriceSyncItemPreviewResult)
        _isBindingPreview = True
        Try
            gridPreview.Rows.Clear()
            gridPreview.Columns.Clear()
            If preview Is Nothing OrElse _previewOptions Is Nothing Then Return

            Dim selectedItem As PreviewMatchColumnItem = TryCast(cboPreviewMatchColumn.SelectedItem, PreviewMatchColumnItem)
            ' The header names the displayed target match column, since the grid holds rows for
            ' that column only.
            Dim matchColumnHeader As String = If(selectedItem Is Nothing, "匹配项", "目标 " & selectedItem.DisplayText)
            gridPreview.Columns.Add(CreatePreviewTextColumn("MatchValue", matchColumnHeader, 160, False))
            For i As Integer = 0 To _previewOptions.WriteColumns.Count - 1
                Dim mapping As 价格同步.PriceSyncColumnMapping = _previewOptions.WriteColumns(i)
                gridPreview.Columns.Add(CreatePreviewTextColumn("SourceValue" & i.ToString(), "源 " & 价格同步.PriceSyncUseCase.ColumnIndexToLetter(mapping.SourceColumnIndex), 130, False))
                gridPreview.Columns.Add(CreatePreviewTextColumn("TargetValue" & i.ToString(), "目标 " & 价格同步.PriceSyncUseCase.ColumnIndexToLetter(mapping.TargetColumnIndex), 130, False))
            Next

            ' The column's DisplayMember and ValueMember match those set per cell, so a cell value
            ' is a source row number while the list shows its ValueText.
            Dim sourceChoiceColumn As New DataGridViewComboBoxColumn() With {
                .Name = "SourceChoice",
                .HeaderText = "候选源数据",
                .Width = 230,
                .MinimumWidth = 180,
                .DisplayMember = "ValueText",
                .ValueMember = "SourceRow",
                .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
                .FlatStyle = FlatStyle.Flat,
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }
            gridPreview.Columns.Add(sourceChoiceColumn)
            gridPreview.Columns.Add(CreatePreviewTextColumn("Message", "说明", 280, True))

            For Each item As 价格同步.PriceSyncItemPreviewRow In preview.Rows
                Dim rowIndex As Integer = gridPreview.Rows.Add()
                Dim gridRow As DataGridViewRow = gridPreview.Rows(rowIndex)
                UpdateItemPreviewGridRow(gridRow, item)
            Next
        Finally
            _isBindingPreview = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes one preview item into a grid row and keeps the item in Tag. The choice handler and
    ''' the in-place refresh read Tag to learn the row's match key and target row. Source or target
    ''' values missing from the item's lists show as empty text.
    ''' </summary>
    Private Sub UpdateItemPreviewGridRow(gridRow As DataGridViewRow, item As 价格同步.PriceSyncItemPreviewRow)
        If gridRow Is Nothing OrElse item Is Nothing OrElse _previewOptions Is Nothing Then Return

        gridRow.Tag = item
        gridRow.Cells("MatchValue").Value = item.MatchDisplayText
        For i As Integer = 0 To _previewOptions.WriteColumns.Count - 1
            gridRow.Cells("SourceValue" & i.ToString()).Value = If(i < item.SourceValues.Count, item.SourceValues(i), "")
            gridRow.Cells("TargetValue" & i.ToString()).Value = If(i < item.TargetValues.Count, item.TargetValues(i), "")
        Next

        Dim sourceChoiceCell As DataGridViewComboBoxCell = TryCast(gridRow.Cells("SourceChoice"), DataGridViewComboBoxCell)
        ' A row needing a choice gets its own copy of the duplicate list with the current pick
        ' selected. A SelectedSourceRow of 0 or less leaves the value null, so the cell shows 请选择;
        ' other rows get a read-only cell with no button and no list.
        If item.RequiresSourceChoice AndAlso sourceChoiceCell IsNot Nothing Then
            sourceChoiceCell.DataSource = New List(Of 价格同步.PriceSyncDuplicateChoice)(item.DuplicateChoices)
            sourceChoiceCell.DisplayMember = "ValueText"
            sourceChoiceCell.ValueMember = "SourceRow"
            sourceChoiceCell.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
            sourceChoiceCell.ReadOnly = False
            sourceChoiceCell.Style.NullValue = "请选择"
            sourceChoiceCell.Value = If(item.SelectedSourceRow > 0, CObj(item.SelectedSourceRow), Nothing)
        ElseIf sourceChoiceCell IsNot Nothing Then
            sourceChoiceCell.Value = Nothing
            sourceChoiceCell.DataSource = Nothing
            sourceChoiceCell.DisplayStyle = DataGridViewComboBoxDisplayStyle.Nothing
            sourceChoiceCell.ReadOnly = True
            sourceChoiceCell.Style.NullValue = ""
        End If

        gridRow.Cells("Message").Value = item.Message
        ApplyPreviewRowColor(gridRow, item.Status)
    End Sub

    ''' <summary>
    ''' Text columns are read-only and cannot be sorted. The minimum width is the smaller of the
    ''' width and 120, so widths of 160, 130 and 280 all get a 120 px minimum. Fill makes the column
    ''' take any remaining width.
    ''' </summary>
    Private Shared Function CreatePreviewTextColumn(columnName As String, headerText As String, columnWidth As Integer, fillRemainingSpace As Boolean) As DataGridViewTextBoxColumn
        Dim column As New DataGridViewTextBoxColumn() With {
            .Name = columnName,
            .HeaderText = headerText,
            .ReadOnly = True,
            .MinimumWidth = Math.Min(columnWidth, 120),
            .Width = columnWidth,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        If fillRemainingSpace Then column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Return column
    End Function

    ''' <summary>
    ''' Colours rows by the status text from the use case; any other status, or Nothing, keeps the
    ''' grid's default style.
    ''' </summary>
    Private Shared Sub ApplyPreviewRowColor(row As DataGridViewRow, status As String)
        If row Is Nothing Then Return
        Select Case If(status, "")
            Case "待选择"
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 225)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(112, 76, 0)
            Case "未匹配"
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 238, 238)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(150, 45, 45)
            Case "无需写入"
                row.DefaultCellStyle.BackColor = Color.FromArgb(247, 247, 247)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(96, 96, 96)
            Case "待写入"
                row.DefaultCellStyle.BackColor = Color.FromArgb(240, 249, 244)
                row.DefaultCellStyle.ForeColor = Color.FromArgb(33, 90, 58)
        End Select
    End Sub

    ''' <summary>
    ''' Records a duplicate source row pick. Only edits in the SourceChoice column of rows that need
    ''' a choice count, and only a positive row number; clearing the cell leaves the stored choice
    ''' untouched. The choice is written into _previewOptions under the row's MatchKey, so every
    ''' later preview built from those options uses it.
    ''' </summary>
    Private Sub PreviewGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If _isBindingPreview OrElse _previewOptions Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If Not String.Equals(gridPreview.Columns(e.ColumnIndex).Name, "SourceChoice", StringComparison.Ordinal) Then Return

        Dim item As 价格同步.PriceSyncItemPreviewRow = TryCast(gridPreview.Rows(e.RowIndex).Tag, 价格同步.PriceSyncItemPreviewRow)
        If item Is Nothing OrElse Not item.RequiresSourceChoice Then Return

        Dim selectedSourceRow As Integer = 0
        Dim rawValue As Object = gridPreview.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        If rawValue IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(rawValue), selectedSourceRow) AndAlso selectedSourceRow > 0 Then
            _previewOptions.DuplicateSourceRowChoices(item.MatchKey) = selectedSourceRow
            ' The refresh is queued with BeginInvoke so the grid finishes the current commit
            ' before its rows are rewritten; without a window handle it runs at once.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(AddressOf RefreshPreviewAfterSourceChoice))
            Else
                RefreshPreviewAfterSourceChoice()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both previews with the new choice. If the row count changed, the grid is rebound
    ''' completely. Otherwise rows are updated in place, matched by TargetRow, keeping the current
    ''' cell and the scroll position.
    ''' </summary>
    Private Sub RefreshPreviewAfterSourceChoice()
        If _previewOptions Is Nothing Then Return

        Dim selectedItem As PreviewMatchColumnItem = TryCast(cboPreviewMatchColumn.SelectedItem, PreviewMatchColumnItem)
        If selectedItem Is Nothing Then Return

        Dim refreshedItemPreview As 价格同步.PriceSyncItemPreviewResult = 价格同步.PriceSyncUseCase.BuildItemPreview(_app, _previewOptions, selectedItem.TargetColumnIndex)
        Dim refreshedPreview As 价格同步.PriceSyncPreviewResult = 价格同步.PriceSyncUseCase.BuildPreview(_app, _previewOptions)

        ' In-place updating matches rows by target row number; a different count, or no preview,
        ' means a full rebind instead.
        If refreshedItemPreview Is Nothing OrElse refreshedItemPreview.Rows.Count <> gridPreview.Rows.Count Then
            _itemPreview = refreshedItemPreview
            _preview = refreshedPreview
            BindItemPreviewGrid(_itemPreview)
            UpdatePreviewStatus(False)
            Return
        End If

        ' If two refreshed rows shared a TargetRow, the later one would replace the earlier here.
        Dim rowsByTargetRow As New Dictionary(Of Integer, 价格同步.PriceSyncItemPreviewRow)()
        For Each refreshedItem As 价格同步.PriceSyncItemPreviewRow In refreshedItemPreview.Rows
            rowsByTargetRow(refreshedItem.TargetRow) = refreshedItem
        Next

        Dim selectedTargetRow As Integer = 0
        Dim selectedColumnIndex As Integer = -1
        If gridPreview.CurrentCell IsNot Nothing Then
            selectedColumnIndex = gridPreview.CurrentCell.ColumnIndex
            Dim currentPreviewRow As 价格同步.PriceSyncItemPreviewRow = TryCast(gridPreview.Rows(gridPreview.CurrentCell.RowIndex).Tag, 价格同步.PriceSyncItemPreviewRow)
            If currentPreviewRow IsNot Nothing Then selectedTargetRow = currentPreviewRow.TargetRow
        End If

        Dim scrollingRowIndex As Integer = -1
        ' Any exception from reading the first displayed row leaves -1, which skips restoring it
        ' below.
        Try
            scrollingRowIndex = gridPreview.FirstDisplayedScrollingRowIndex
        Catch
        End Try
        ' The horizontal offset is saved too, because with several write pairs the choice column
        ' may be scrolled into view on the right.
        Dim horizontalOffset As Integer = gridPreview.HorizontalScrollingOffset

        _itemPreview = refreshedItemPreview
        _preview = refreshedPreview
        ' The flag stops the rewritten SourceChoice cells from re-entering
        ' PreviewGrid_CellValueChanged and queuing another refresh.
        _isBindingPreview = True
        gridPreview.SuspendLayout()
        Try
            For Each gridRow As DataGridViewRow In gridPreview.Rows
                Dim item As 价格同步.PriceSyncItemPreviewRow = TryCast(gridRow.Tag, 价格同步.PriceSyncItemPreviewRow)
                If item Is Nothing Then Continue For

                Dim refreshedItem As 价格同步.PriceSyncItemPreviewRow = Nothing
                If rowsByTargetRow.TryGetValue(item.TargetRow, refreshedItem) Then
                    UpdateItemPreviewGridRow(gridRow, refreshedItem)
                End If
            Next

            ' The current cell is found again by target row and column index, and only when a data
            ' row was current and the column still exists.
            If selectedTargetRow > 0 AndAlso selectedColumnIndex >= 0 AndAlso selectedColumnIndex < gridPreview.Columns.Count Then
                For Each gridRow As DataGridViewRow In gridPreview.Rows
                    Dim selectedRowItem As 价格同步.PriceSyncItemPreviewRow = TryCast(gridRow.Tag, 价格同步.PriceSyncItemPreviewRow)
                    If selectedRowItem IsNot Nothing AndAlso selectedRowItem.TargetRow = selectedTargetRow Then
                        gridPreview.CurrentCell = gridRow.Cells(selectedColumnIndex)
                        Exit For
                    End If
                Next
            End If

            If scrollingRowIndex >= 0 AndAlso scrollingRowIndex < gridPreview.Rows.Count Then
                gridPreview.FirstDisplayedScrollingRowIndex = scrollingRowIndex
            End If
            gridPreview.HorizontalScrollingOffset = horizontalOffset
        Finally
            gridPreview.ResumeLayout()
            _isBindingPreview = False
        End Try

        UpdatePreviewStatus(False)
    End Sub

    ''' <summary>
    ''' Builds options from the controls, fills the match column selector and computes both
    ''' previews. Each click starts from a new options object, so earlier duplicate choices are
    ''' dropped. Any exception, including mapping validation errors, clears the three preview fields
    ''' and is shown in an error box; the grid is not cleared here.
    ''' </summary>
    Private Sub BuildPreview()
        Try
            _previewOptions = BuildOptions()
            PopulatePreviewMatchColumns(_previewOptions)
            RebuildPreviewResults()
        Catch ex As Exception
            _preview = Nothing
            _previewOptions = Nothing
            _itemPreview = Nothing
            MessageBox.Show(Me, "预览失败：" & ex.Message, "价格同步", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the sync from the stored preview. A missing preview is built first, and the method
    ''' stops if that fails. It refuses while duplicate choices are unresolved and does nothing when
    ''' no full-preview row has the status 待写入. It asks for confirmation before calling Execute with
    ''' the same options and preview that were displayed.
    ''' </summary>
    Private Sub ExecuteSync()
        Try
            If _previewOptions Is Nothing OrElse _preview Is Nothing OrElse _itemPreview Is Nothing Then
                BuildPreview()
            End If
            If _previewOptions Is Nothing OrElse _preview Is Nothing OrElse _itemPreview Is Nothing Then Return
            ' The unresolved count comes from the item preview, which covers only the match column
            ' currently chosen in cboPreviewMatchColumn.
            If _itemPreview.UnresolvedChoiceCount > 0 Then
                MessageBox.Show(Me, "还有 " & _itemPreview.UnresolvedChoiceCount.ToString() & " 个项目存在多个不同源数据，请先在预览中选择本次使用的数据。", "价格同步", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If _preview Is Nothing OrElse Not _preview.Rows.Exists(Function(row) String.Equals(row.Status, "待写入", StringComparison.OrdinalIgnoreCase)) Then
                Return
            End If
            If MessageBox.Show(Me, "确认将预览中的待写入内容同步到目标表？", "价格同步", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then
                Return
            End If

            ' A warning icon is used unless the result succeeded with a TagFailureCount of 0; the
            ' message also stays in the status line.
            Dim result As 价格同步.PriceSyncExecutionResult = 价格同步.PriceSyncUseCase.Execute(_app, _previewOptions, _preview)
            MessageBox.Show(Me, result.Message, "价格同步", MessageBoxButtons.OK,
                            If(result.Success AndAlso result.TagFailureCount = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
            lblStatus.Text = result.Message
        Catch ex As Exception
            MessageBox.Show(Me, "同步失败：" & ex.Message, "价格同步", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Preview selector entry for one target match column. Both ToString and the bound DisplayText
    ''' give the column letter from ColumnIndexToLetter.
    ''' </summary>
    Private NotInheritable Class PreviewMatchColumnItem
        Public Sub New(targetColumnIndex As Integer)
            Me.TargetColumnIndex = targetColumnIndex
            Me.DisplayText = 价格同步.PriceSyncUseCase.ColumnIndexToLetter(targetColumnIndex)
        End Sub

        Public ReadOnly Property TargetColumnIndex As Integer
        Public ReadOnly Property DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' Item in a sheet combo: either a workbook header with Sheet set to Nothing, or a sheet with
    ''' its PriceSyncSheetRef. The private constructor means items are only made through the two
    ''' factories.
    ''' </summary>
    Private NotInheritable Class SheetSelectorItem
        Private Sub New(displayText As String, workbookFullName As String, isWorkbookHeader As Boolean, sheet As 价格同步.PriceSyncSheetRef)
            Me.DisplayText = If(displayText, "")
            Me.WorkbookFullName = If(workbookFullName, "")
            Me.IsWorkbookHeader = isWorkbookHeader
            Me.Sheet = sheet
        End Sub

        Public Shared Function CreateWorkbookHeader(workbookName As String, workbookFullName As String) As SheetSelectorItem
            Dim displayText As String = If(workbookName, "").Trim()
            ' A blank workbook name still gets visible header text.
            If displayText.Length = 0 Then displayText = "未命名工作簿"
            Return New SheetSelectorItem(displayText, workbookFullName, True, Nothing)
        End Function

        Public Shared Function CreateSheet(sheet As 价格同步.PriceSyncSheetRef) As SheetSelectorItem
            ' BuildSheetSelectorItems skips Nothing entries before calling this, so the exception
            ' only guards other callers.
            If sheet Is Nothing Then Throw New ArgumentNullException(NameOf(sheet))
            Return New SheetSelectorItem(sheet.WorksheetName, sheet.WorkbookFullName, False, sheet)
        End Function

        Public ReadOnly Property DisplayText As String
        Public ReadOnly Property WorkbookFullName As String
        Public ReadOnly Property IsWorkbookHeader As Boolean
        Public ReadOnly Property Sheet As 价格同步.PriceSyncSheetRef

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>
    ''' Editable grid of source-to-target column pairs, with a delete button on each row and an add
    ''' button below. SetColumnOptions supplies the column lists, and GetMappings validates and
    ''' returns the filled rows. MappingChanged fires on add, delete, user cell edits and after each
    ''' SetColumnOptions call, but not for rows restored while _isLoading is set.
    ''' </summary>
    Private NotInheritable Class ColumnMappingEditor
        Inherits UserControl

        Private Const SourceColumnName As String = "SourceColumn"
        Private Const TargetColumnName As String = "TargetColumn"
        Private Const DeleteColumnName As String = "DeleteMapping"

        Private ReadOnly mappingGrid As DataGridView
        Private ReadOnly addButton As Button
        ''' <summary>
        ''' True only when both sides have at least one column; the add button and row restoration
        ''' depend on it.
        ''' </summary>
        Private _hasColumnOptions As Boolean
        ''' <summary>
        ''' Suppresses MappingChanged from CellValueChanged while rows are filled, removed or
        ''' cleared in code.
        ''' </summary>
        Private _isLoading As Boolean
        Public Event MappingChanged As EventHandler

        Public Sub New()
            Me.Dock = DockStyle.Fill
            Me.Margin = New Padding(0)
            Me.Padding = New Padding(0)
            Me.BackColor = Color.White

            Dim layoutPanel As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .BackColor = Color.White
            }
            layoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            Me.Controls.Add(layoutPanel)

            ' Only a vertical scroll bar is shown because the two combo columns fill the width and
            ' the delete column is fixed at 52 px.
            mappingGrid = New DataGridView() With {
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0, 0, 0, 4),
                .AutoGenerateColumns = False,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False,
                .RowHeadersVisible = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.CellSelect,
                .EditMode = DataGridViewEditMode.EditOnEnter,
                .ScrollBars = ScrollBars.Vertical,
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            }
            WinFormsDialogHelper.ApplyFeatureEditableGridStyle(mappingGrid)
            mappingGrid.RowHeadersVisible = False
            mappingGrid.AllowUserToResizeRows = False
            mappingGrid.RowTemplate.Height = 26
            mappingGrid.ColumnHeadersHeight = 26

            Dim sourceColumn As New DataGridViewComboBoxColumn() With {
                .Name = SourceColumnName,
                .HeaderText = "源表列",
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                .FillWeight = 50.0F,
                .FlatStyle = FlatStyle.Flat,
                .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
                .DisplayMember = "DisplayText",
                .ValueMember = "ColumnIndex",
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }
            ' NullValue shows 请选择 in an empty cell, so an unset side is visible before GetMappings
            ' rejects it.
            sourceColumn.DefaultCellStyle.NullValue = "请选择"

            Dim targetColumn As New DataGridViewComboBoxColumn() With {
                .Name = TargetColumnName,
                .HeaderText = "目标表列",
                .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                .FillWeight = 50.0F,
                .FlatStyle = FlatStyle.Flat,
                .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
                .DisplayMember = "DisplayText",
                .ValueMember = "ColumnIndex",
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }
            targetColumn.DefaultCellStyle.NullValue = "请选择"

            Dim deleteColumn As New DataGridViewButtonColumn() With {
                .Name = DeleteColumnName,
                .HeaderText = "",
                .Text = "删除",
                .UseColumnTextForButtonValue = True,
                .Width = 52,
                .MinimumWidth = 52,
                .FlatStyle = FlatStyle.Flat,
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }

            mappingGrid.Columns.Add(sourceColumn)
            mappingGrid.Columns.Add(targetColumn)
            mappingGrid.Columns.Add(deleteColumn)
            AddHandler mappingGrid.DataError, Sub(_sender, e)
                                                  e.ThrowException = False
                                              End Sub
            AddHandler mappingGrid.CellContentClick, AddressOf MappingGrid_CellContentClick
            AddHandler mappingGrid.CellValueChanged, AddressOf MappingGrid_CellValueChanged
            ' Commits each combo pick at once, so MappingChanged fires on selection and the dialog
            ' clears its preview straight away.
            AddHandler mappingGrid.CurrentCellDirtyStateChanged, Sub()
                                                                     If mappingGrid.IsCurrentCellDirty Then
                                                                         mappingGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                     End If
                                                                 End Sub
            layoutPanel.Controls.Add(mappingGrid, 0, 0)

            ' RightToLeft flow places the add button at the right edge of the footer.
            Dim footer As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .BackColor = Color.White
            }
            addButton = WinFormsDialogHelper.CreateFeatureButton("+ 添加列", False)
            addButton.Size = New Size(86, 26)
            addButton.Margin = New Padding(0)
            AddHandler addButton.Click, Sub()
                                            ' Adding does nothing while no columns are loaded,
                                            ' matching the disabled button.
                                            If _hasColumnOptions Then
                                                AddEmptyMappingRow()
                                                RaiseEvent MappingChanged(Me, EventArgs.Empty)
                                            End If
                                        End Sub
            footer.Controls.Add(addButton)
            layoutPanel.Controls.Add(footer, 0, 1)
        End Sub

        ''' <summary>
        ''' Replaces the columns the user can choose while keeping the current pairs. Current rows
        ''' are captured first, and any selected column missing from the new lists is added back as
        ''' an extra entry so the combo cells stay valid. For example, a pair 3→7 kept after
        ''' switching to a target sheet whose options end at column 5 still lists 7 as a target.
        ''' Without options on both sides the grid stays empty and adding is disabled.
        ''' </summary>
        Public Sub SetColumnOptions(sourceOptions As List(Of 价格同步.PriceSyncColumnOption), targetOptions As List(Of 价格同步.PriceSyncColumnOption))
            _isLoading = True
            Try
                Dim selectedMappings As List(Of 价格同步.PriceSyncColumnMapping) = CaptureMappingSelections()
                Dim sourceItems As List(Of ColumnChoiceItem) = BuildColumnChoiceItems(sourceOptions)
                Dim targetItems As List(Of ColumnChoiceItem) = BuildColumnChoiceItems(targetOptions)
                EnsureSelectedColumnsAvailable(sourceItems, selectedMappings, True)
                EnsureSelectedColumnsAvailable(targetItems, selectedMappings, False)
                ' Evaluated after the kept selections are added back, so a side with no options
                ' but with a kept selection still counts as available.
                _hasColumnOptions = sourceItems.Count > 0 AndAlso targetItems.Count > 0

                Dim sourceColumnControl As DataGridViewComboBoxColumn = TryCast(mappingGrid.Columns(SourceColumnName), DataGridViewComboBoxColumn)
                Dim targetColumnControl As DataGridViewComboBoxColumn = TryCast(mappingGrid.Columns(TargetColumnName), DataGridViewComboBoxColumn)
                sourceColumnControl.DataSource = sourceItems
                targetColumnControl.DataSource = targetItems

                ' Rows are cleared after the new lists are set and rebuilt from the captured
                ' values, so each restored cell is checked against the new lists.
                mappingGrid.Rows.Clear()
                If _hasColumnOptions Then
                    RestoreMappingRows(selectedMappings)
                End If
                addButton.Enabled = _hasColumnOptions
            Finally
                _isLoading = False
            End Try
            ' Raised outside the loading guard, once per call, even when nothing changed;
            ' ReloadColumns keeps this event from clearing the preview.
            RaiseEvent MappingChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' EndEdit runs first so a cell still being edited is included. Every row is captured, even
        ''' empty or half-filled ones, so the user's rows survive a reload.
        ''' </summary>
        Private Function CaptureMappingSelections() As List(Of 价格同步.PriceSyncColumnMapping)
            mappingGrid.EndEdit()
            Dim result As New List(Of 价格同步.PriceSyncColumnMapping)()
            For Each gridRow As DataGridViewRow In mappingGrid.Rows
                If gridRow.IsNewRow Then Continue For
                result.Add(New 价格同步.PriceSyncColumnMapping() With {
                    .SourceColumnIndex = CellValueToColumnIndex(gridRow.Cells(SourceColumnName).Value),
                    .TargetColumnIndex = CellValueToColumnIndex(gridRow.Cells(TargetColumnName).Value)
                })
            Next
            Return result
        End Function

        ''' <summary>
        ''' An empty capture gives one blank row, so the user always has a row to edit; only
        ''' positive indexes are written back.
        ''' </summary>
        Private Sub RestoreMappingRows(selections As List(Of 价格同步.PriceSyncColumnMapping))
            If selections Is Nothing OrElse selections.Count = 0 Then
                AddEmptyMappingRow()
                Return
            End If

            For Each mapping As 价格同步.PriceSyncColumnMapping In selections
                Dim rowIndex As Integer = mappingGrid.Rows.Add()
                If mapping.SourceColumnIndex > 0 Then
                    mappingGrid.Rows(rowIndex).Cells(SourceColumnName).Value = mapping.SourceColumnIndex
                End If
                If mapping.TargetColumnIndex > 0 Then
                    mappingGrid.Rows(rowIndex).Cells(TargetColumnName).Value = mapping.TargetColumnIndex
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds an item labelled by ColumnIndexToLetter for each selected index missing from items,
        ''' then sorts by index so added columns appear in column order.
        ''' </summary>
        Private Shared Sub EnsureSelectedColumnsAvailable(items As List(Of ColumnChoiceItem), selections As List(Of 价格同步.PriceSyncColumnMapping), useSourceColumn As Boolean)
            If items Is Nothing OrElse selections Is Nothing Then Return
            For Each mapping As 价格同步.PriceSyncColumnMapping In selections
                Dim columnIndex As Integer = If(useSourceColumn, mapping.SourceColumnIndex, mapping.TargetColumnIndex)
                If columnIndex > 0 AndAlso Not items.Exists(Function(item) item.ColumnIndex = columnIndex) Then
                    items.Add(New ColumnChoiceItem(columnIndex, 价格同步.PriceSyncUseCase.ColumnIndexToLetter(columnIndex)))
                End If
            Next
            items.Sort(Function(leftItem, rightItem) leftItem.ColumnIndex.CompareTo(rightItem.ColumnIndex))
        End Sub

        ''' <summary>
        ''' Returns the completed pairs in row order. Rows with neither side set are skipped, a row
        ''' with only one side throws with its 1-based row number, and a repeated source:target pair
        ''' throws. For example, rows 2→5, empty, 2→5 produce the key 2:5 twice and the duplicate
        ''' error. Different pairs that share one side, such as 2→5 and 2→6, are allowed.
        ''' </summary>
        Public Function GetMappings(mappingName As String) As List(Of 价格同步.PriceSyncColumnMapping)
            mappingGrid.EndEdit()
            Dim result As New List(Of 价格同步.PriceSyncColumnMapping)()
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)

            For rowIndex As Integer = 0 To mappingGrid.Rows.Count - 1
                Dim gridRow As DataGridViewRow = mappingGrid.Rows(rowIndex)
                If gridRow.IsNewRow Then Continue For

                Dim sourceColumnIndex As Integer = CellValueToColumnIndex(gridRow.Cells(SourceColumnName).Value)
                Dim targetColumnIndex As Integer = CellValueToColumnIndex(gridRow.Cells(TargetColumnName).Value)
                If sourceColumnIndex <= 0 AndAlso targetColumnIndex <= 0 Then Continue For
                If sourceColumnIndex <= 0 OrElse targetColumnIndex <= 0 Then
                    Throw New InvalidOperationException(mappingName & "第 " & (rowIndex + 1).ToString() & " 行必须同时选择源表列和目标表列。")
                End If

                ' The key holds both indexes separated by a colon, so 12→3 and 1→23 give different
                ' keys.
                Dim key As String = sourceColumnIndex.ToString() & ":" & targetColumnIndex.ToString()
                If Not seen.Add(key) Then
                    Throw New InvalidOperationException(mappingName & "中存在重复的列映射。")
                End If
                result.Add(New 价格同步.PriceSyncColumnMapping() With {
                    .SourceColumnIndex = sourceColumnIndex,
                    .TargetColumnIndex = targetColumnIndex
                })
            Next

            Return result
        End Function

        ''' <summary>
        ''' Adds a row, then makes its source cell current and scrolls it into view. Exceptions from
        ''' these display steps are ignored because the row itself is already added.
        ''' </summary>
        Private Sub AddEmptyMappingRow()
            Dim rowIndex As Integer = mappingGrid.Rows.Add()
            Try
                mappingGrid.ClearSelection()
                mappingGrid.CurrentCell = mappingGrid.Rows(rowIndex).Cells(SourceColumnName)
                mappingGrid.FirstDisplayedScrollingRowIndex = rowIndex
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Deletes a row when its button is clicked. The last remaining row is cleared instead of
        ''' removed, so the grid keeps one row. The guard stops these cell changes from raising
        ''' MappingChanged, and one event is raised afterwards.
        ''' </summary>
        Private Sub MappingGrid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse Not String.Equals(mappingGrid.Columns(e.ColumnIndex).Name, DeleteColumnName, StringComparison.Ordinal) Then Return

            _isLoading = True
            Try
                If mappingGrid.Rows.Count <= 1 Then
                    mappingGrid.Rows(0).Cells(SourceColumnName).Value = Nothing
                    mappingGrid.Rows(0).Cells(TargetColumnName).Value = Nothing
                Else
                    mappingGrid.Rows.RemoveAt(e.RowIndex)
                End If
            Finally
                _isLoading = False
            End Try
            RaiseEvent MappingChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Any user change to a source or target cell is reported; header cells and changes made
        ''' under _isLoading are ignored.
        ''' </summary>
        Private Sub MappingGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
            If _isLoading OrElse e.RowIndex < 0 Then Return
            RaiseEvent MappingChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Converts the use case's column options into combo items, skipping Nothing and
        ''' non-positive indexes and labelling each item with its ColumnLetter.
        ''' </summary>
        Private Shared Function BuildColumnChoiceItems(options As List(Of 价格同步.PriceSyncColumnOption)) As List(Of ColumnChoiceItem)
            Dim result As New List(Of ColumnChoiceItem)()
            If options Is Nothing Then Return result
            For Each columnOption As 价格同步.PriceSyncColumnOption In options
                If columnOption Is Nothing OrElse columnOption.ColumnIndex <= 0 Then Continue For
                result.Add(New ColumnChoiceItem(columnOption.ColumnIndex, columnOption.ColumnLetter))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads a combo cell value as a column index. Nothing, DBNull and non-numeric text give 0,
        ''' the value callers treat as not selected.
        ''' </summary>
        Private Shared Function CellValueToColumnIndex(value As Object) As Integer
            If value Is Nothing OrElse value Is DBNull.Value Then Return 0
            Dim columnIndex As Integer = 0
            If Integer.TryParse(Convert.ToString(value), columnIndex) Then
                Return columnIndex
            End If
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Combo entry for one column: ColumnIndex is the bound value and DisplayText the label shown
    ''' to the user.
    ''' </summary>
    Private NotInheritable Class ColumnChoiceItem
        Public Sub New(columnIndex As Integer, displayText As String)
            Me.ColumnIndex = columnIndex
            Me.DisplayText = If(displayText, "")
        End Sub

        Public ReadOnly Property ColumnIndex As Integer
        Public ReadOnly Property DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

End Class
