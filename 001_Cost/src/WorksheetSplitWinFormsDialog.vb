' Builds and runs a Windows Forms dialog that splits Excel data in one of two modes, chosen by the
' selected tab. SetExcelApp stores the application, resolves the active worksheet and its
' workbook, picks a default output folder, and fills _columnOptions from the sheet's used columns.
' Every column combo box and the quantity grid are then populated from that shared list. The run
' button sends the cost-template settings to WorksheetSplitUseCase for the active sheet, or sends
' the ordinary settings to OrdinaryWorksheetSplitUseCase, which first analyses and then executes
' against the whole source workbook. Every run and every preview re-resolves the source sheet
' before building options, and _suppressSettingChanged silences change handlers while the lists
' are reloaded.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表拆分

Partial Public Class WorksheetSplitWinFormsDialog
    Inherits Form


    ''' <summary>
    ''' Excel application passed in through SetExcelApp. Every source lookup goes through its
    ''' ActiveSheet, so until it is set the dialog shows no source and offers no columns.
    ''' </summary>
    Private _excelApp As Excel.Application
    ''' <summary>
    ''' Worksheet that was active when RefreshActiveSheet last ran. It is Nothing when no
    ''' application is set, when the active sheet is not a worksheet, or when the COM lookup failed.
    ''' The cost-template split reads from it, and its last used column decides how many entries
    ''' _columnOptions gets.
    ''' </summary>
    Private _sourceSheet As Excel.Worksheet
    ''' <summary>
    ''' Parent workbook of _sourceSheet, which the ordinary split and its preview analyse.
    ''' RefreshActiveSheet always resets it together with _sourceSheet, so the two never point at
    ''' different sources.
    ''' </summary>
    Private _sourceWorkbook As Excel.Workbook
    ''' <summary>
    ''' Column choices shared by every combo box and by the quantity grid. Each ColumnIndex is
    ''' 1-based. LoadColumnOptions clears and refills this list in place, so the field reference
    ''' never changes.
    ''' </summary>
    Private ReadOnly _columnOptions As List(Of ColumnOptionItem) = New List(Of ColumnOptionItem)()
    ''' <summary>
    ''' True while LoadColumnOptions repopulates controls. It keeps the resulting programmatic
    ''' selection changes from overwriting the status line in AnySettingChanged and from clearing
    ''' the preview in OrdinarySettingChanged.
    ''' </summary>
    Private _suppressSettingChanged As Boolean

#Region "初始化"
    ''' <summary>
    ''' Builds the whole control tree, including every named control field, before anything else can
    ''' touch those controls. EnableTransparentTextBackgrounds is called only after the tree exists.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Entry point after construction, and the order of the calls matters. RefreshActiveSheet sets
    ''' _sourceSheet; ResolveDefaultOutputFolder reads that sheet's workbook path; LoadColumnOptions
    ''' needs the sheet to count its columns.
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        RefreshActiveSheet()
        ' Only an empty box is filled, so a folder the user already typed or browsed survives a
        ' repeated call.
        If String.IsNullOrWhiteSpace(txtOutputFolder.Text) Then
            txtOutputFolder.Text = ResolveDefaultOutputFolder()
        End If
        LoadColumnOptions()
    End Sub

    Private Sub InitializeUI()
        ' Window title and sizing come from the shared helper. The 880×680 size passed here is
        ' also the reference size for the font scaling at the end of this method.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "工作表拆分", New Size(880, 680), New Size(720, 560), Nothing, True, True)
        MinimizeBox = True
        DoubleBuffered = True

        ' Four stacked rows: the source panel at 88 px, the mode tabs taking all remaining height,
        ' output settings at 112 px and the footer at 52 px. Only the tab area grows when the
        ' window is resized.
        Dim root As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        Controls.Add(root)

        root.Controls.Add(BuildSourcePanel(), 0, 0)
        root.Controls.Add(BuildModeTabs(), 0, 1)
        root.Controls.Add(BuildOutputPanel(), 0, 2)
        root.Controls.Add(BuildFooterPanel(), 0, 3)

        ' Scaling is applied after all four sections have been added, so the scaling call receives
        ' the full control tree. The factor is computed against the same 880×680 design size, with
        ' 0.9 and 1.08 passed alongside it.
        Dim fontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(880, 680), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8.0F, 10.5F)
    End Sub
#End Region

#Region "界面构建"
    ''' <summary>
    ''' The tab order defines the mode. IsOrdinaryMode treats SelectedIndex 1 as the ordinary split,
    ''' so the cost-template tab must stay first and the ordinary tab second.
    ''' </summary>
    Private Function BuildModeTabs() As Control
        tabModes = New TabControl() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(8, 0, 8, 0),
            .Padding = New Point(18, 6)
        }

        Dim costTab As TabPage = New TabPage("成本模板拆分") With {
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        costTab.Controls.Add(BuildColumnPanel())

        Dim ordinaryTab As TabPage = New TabPage("普通工作表按列拆分") With {
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        ordinaryTab.Controls.Add(BuildOrdinaryColumnPanel())

        tabModes.TabPages.Add(costTab)
        tabModes.TabPages.Add(ordinaryTab)
        ' Switching tabs only swaps the output-mode controls and the status hint through
        ' SplitModeChanged. It does not reload columns or clear any selection.
        AddHandler tabModes.SelectedIndexChanged, AddressOf SplitModeChanged
        Return tabModes
    End Function

    Private Function BuildSourcePanel() As Control
        Dim panel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel("1. 源工作簿与当前表", New Padding(12, 30, 12, 10), New Padding(1, 1, 1, 9))
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 112.0F))

        lblActiveSheet = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = WinFormsDialogHelper.FeatureMutedTextColor,
            .AutoEllipsis = True,
            .BackColor = Color.Transparent,
            .Text = "当前源表：未连接"
        }
        layout.Controls.Add(lblActiveSheet, 0, 0)

        Dim btnRefreshSource As Button = WinFormsDialogHelper.CreateFeatureButton("刷新源表", False)
        btnRefreshSource.Size = New Size(88, 28)
        btnRefreshSource.Anchor = AnchorStyles.None
        btnRefreshSource.Margin = New Padding(8, 4, 0, 4)
        ' Re-reads whichever sheet is active now and rebuilds every column list. Earlier
        ' selections are restored wherever the same column index still exists on the new sheet.
        AddHandler btnRefreshSource.Click, Sub(sender, e)
                                               RefreshActiveSheet()
                                               LoadColumnOptions()
                                           End Sub
        layout.Controls.Add(btnRefreshSource, 1, 0)

        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' Cost-template settings: five base-column combos, the quantity-column grid, and the unit-name
    ''' and data-start rows. Every change here goes to AnySettingChanged, which only rewrites the
    ''' status text.
    ''' </summary>
    Private Function BuildColumnPanel() As Control
        Dim panel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel("2. 列与行设置", New Padding(12, 30, 12, 10), New Padding(1, 0, 1, 9))
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 86.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))

        cmbSequenceColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbProjectCodeColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbItemNameColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbFeatureColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbUnitColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        ' The defaults place unit-project names on row 5 and detail data from row 6 onward. The
        ' user can change both between 1 and Excel's row limit.
        numUnitNameRow = CreateRowNumber(5)
        numDataStartRow = CreateRowNumber(6)
        AddHandler cmbSequenceColumn.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler cmbProjectCodeColumn.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler cmbItemNameColumn.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler cmbFeatureColumn.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler cmbUnitColumn.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler numUnitNameRow.ValueChanged, AddressOf AnySettingChanged
        AddHandler numDataStartRow.ValueChanged, AddressOf AnySettingChanged

        Dim columnsPanel As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' Five equal 20% columns, one for each base-column selector.
        For i As Integer = 1 To 5
            columnsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))
        Next
        columnsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        columnsPanel.Controls.Add(CreateColumnSelector("序号列", cmbSequenceColumn), 0, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("项目名称列", cmbItemNameColumn), 1, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("项目特征描述列", cmbFeatureColumn), 2, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("计量单位列", cmbUnitColumn), 3, 0)
        ' The four selectors above were placed in cells 0 to 3. Controls(1) to Controls(3) are the
        ' item-name, feature and unit hosts, in insertion order. Each moves one cell right so the
        ' project-code selector added next can take cell 1. The visible order becomes sequence,
        ' project code, item name, feature, unit. Changing the insertion order above would change
        ' which host each index refers to.
        columnsPanel.SetColumn(columnsPanel.Controls(1), 2)
        columnsPanel.SetColumn(columnsPanel.Controls(2), 3)
        columnsPanel.SetColumn(columnsPanel.Controls(3), 4)
        columnsPanel.Controls.Add(CreateColumnSelector("项目编码列", cmbProjectCodeColumn), 1, 0)
        layout.Controls.Add(columnsPanel, 0, 0)

        layout.Controls.Add(BuildQuantityColumnPanel(), 0, 1)

        ' Wrapping flow row for the two row numbers and the hint. AutoScroll keeps the controls
        ' reachable when the dialog is narrow.
        Dim utilityRow As FlowLayoutPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 5, 0, 0),
            .AutoScroll = True
        }
        utilityRow.Controls.Add(CreateInlineLabel("单位工程名称行"))
        utilityRow.Controls.Add(numUnitNameRow)
        utilityRow.Controls.Add(CreateInlineLabel("明细起始行"))
        utilityRow.Controls.Add(numDataStartRow)
        utilityRow.Controls.Add(CreateInlineMutedLabel("工程名称取该行与每个单位工程工程量所在列交叉的单元格。"))
        layout.Controls.Add(utilityRow, 0, 2)

        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' Ordinary-mode settings: seven column combos in a 4×2 grid, the data start row, a preview
    ''' button and a read-only preview grid. Every change goes to OrdinarySettingChanged, which
    ''' empties the preview so it never shows groups computed from outdated settings.
    ''' </summary>
    Private Function BuildOrdinaryColumnPanel() As Control
        Dim panel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel("2. 按列拆分设置", New Padding(12, 30, 12, 10), New Padding(1, 0, 1, 9))
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 154.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        cmbOrdinaryGroupColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinarySequenceColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinaryProjectCodeColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinaryItemNameColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinaryFeatureColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinaryUnitColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        cmbOrdinaryQuantityColumn = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.Fill, Nothing, ComboBoxStyle.DropDownList)
        ' Same default start row of 6 as the cost-template mode, but a separate control, so the
        ' two modes keep independent values.
        numOrdinaryDataStartRow = CreateRowNumber(6)

        ' All seven combos share one handler, because any column change makes the last preview
        ' stale.
        For Each combo As ComboBox In New ComboBox() {
            cmbOrdinaryGroupColumn, cmbOrdinarySequenceColumn, cmbOrdinaryProjectCodeColumn,
            cmbOrdinaryItemNameColumn, cmbOrdinaryFeatureColumn, cmbOrdinaryUnitColumn, cmbOrdinaryQuantityColumn
        }
            AddHandler combo.SelectedIndexChanged, AddressOf OrdinarySettingChanged
        Next
        AddHandler numOrdinaryDataStartRow.ValueChanged, AddressOf OrdinarySettingChanged

        Dim columnsPanel As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        For i As Integer = 0 To 3
            columnsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        columnsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        columnsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        columnsPanel.Controls.Add(CreateColumnSelector("拆分依据列", cmbOrdinaryGroupColumn), 0, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("序号列", cmbOrdinarySequenceColumn), 1, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("项目编码列", cmbOrdinaryProjectCodeColumn), 2, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("项目名称列", cmbOrdinaryItemNameColumn), 3, 0)
        columnsPanel.Controls.Add(CreateColumnSelector("项目特征描述列", cmbOrdinaryFeatureColumn), 0, 1)
        columnsPanel.Controls.Add(CreateColumnSelector("计量单位列", cmbOrdinaryUnitColumn), 1, 1)
        columnsPanel.Controls.Add(CreateColumnSelector("工程量列", cmbOrdinaryQuantityColumn), 2, 1)
        layout.Controls.Add(columnsPanel, 0, 0)

        Dim rowOptions As FlowLayoutPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 2, 0, 0)
        }
        rowOptions.Controls.Add(CreateInlineLabel("数据起始行"))
        rowOptions.Controls.Add(numOrdinaryDataStartRow)
        rowOptions.Controls.Add(CreateInlineMutedLabel("扫描当前工作簿的所有可见工作表；同名拆分值合并到同一结果工作簿。"))
        ' The preview analyses the workbook without requiring an output folder; see
        ' RefreshOrdinaryPreview.
        Dim btnPreview As Button = WinFormsDialogHelper.CreateFeatureButton("刷新分组预览", False)
        btnPreview.Size = New Size(112, 28)
        btnPreview.Margin = New Padding(12, 3, 0, 0)
        AddHandler btnPreview.Click, AddressOf RefreshOrdinaryPreview
        rowOptions.Controls.Add(btnPreview)
        layout.Controls.Add(rowOptions, 0, 1)

        ' Read-only grid with one row per group: its name and its row count.
        ' RefreshOrdinaryPreview fills it. It is emptied whenever the ordinary settings or the
        ' column list change.
        dgvOrdinaryPreview = New DataGridView()
        WinFormsDialogHelper.ApplyFeatureDataGridStyle(dgvOrdinaryPreview)
        dgvOrdinaryPreview.AllowUserToAddRows = False
        dgvOrdinaryPreview.AllowUserToDeleteRows = False
        dgvOrdinaryPreview.ReadOnly = True
        dgvOrdinaryPreview.MultiSelect = False
        dgvOrdinaryPreview.RowHeadersVisible = False
        dgvOrdinaryPreview.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "GroupName",
            .HeaderText = "拆分值",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 240
        })
        dgvOrdinaryPreview.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "RowCount",
            .HeaderText = "有效行数",
            .Width = 110,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight}
        })
        layout.Controls.Add(dgvOrdinaryPreview, 0, 2)

        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' Editable grid with one row per unit-project quantity column. Each combo cell stores the
    ''' display-name string from BuildColumnDisplayName, not a column index.
    ''' ReadQuantityColumnIndices maps the names back to indices through _columnOptions.
    ''' </summary>
    Private Function BuildQuantityColumnPanel() As Control
        Dim panel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel("单位工程工程量所在列", New Padding(12, 28, 12, 8), New Padding(0, 4, 0, 0))
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))

        dgvQuantityColumns = New DataGridView()
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(dgvQuantityColumns)
        dgvQuantityColumns.AllowUserToAddRows = False
        dgvQuantityColumns.AllowUserToDeleteRows = False
        Dim quantityColumn As DataGridViewComboBoxColumn = New DataGridViewComboBoxColumn() With {
            .Name = "QuantityColumn",
            .HeaderText = "单位工程工程量所在列",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .FlatStyle = FlatStyle.Flat
        }
        dgvQuantityColumns.Columns.Add(quantityColumn)
        AddHandler dgvQuantityColumns.CellValueChanged, AddressOf QuantityGridChanged
        ' Commits a combo edit as soon as the cell becomes dirty. CellValueChanged, and with it
        ' the status line, therefore updates on selection instead of waiting for the cell to lose
        ' focus.
        AddHandler dgvQuantityColumns.CurrentCellDirtyStateChanged, Sub(sender, e)
                                                                         If dgvQuantityColumns IsNot Nothing AndAlso dgvQuantityColumns.IsCurrentCellDirty Then
                                                                             dgvQuantityColumns.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                         End If
                                                                     End Sub
        ' Suppresses the grid's data errors instead of letting them surface. One case is a cell
        ' whose stored text is not in the column's Items list after the options are rebuilt.
        AddHandler dgvQuantityColumns.DataError, Sub(sender, e) e.ThrowException = False

        Dim actions As FlowLayoutPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        Dim btnAdd As Button = WinFormsDialogHelper.CreateFeatureButton("添加", False)
        btnAdd.Size = New Size(58, 26)
        btnAdd.Margin = New Padding(0, 3, 6, 0)
        AddHandler btnAdd.Click, AddressOf AddQuantityColumnRow
        Dim btnDelete As Button = WinFormsDialogHelper.CreateFeatureButton("删除", False)
        btnDelete.Size = New Size(58, 26)
        btnDelete.Margin = New Padding(0, 3, 6, 0)
        AddHandler btnDelete.Click, AddressOf RemoveSelectedQuantityRows
        actions.Controls.Add(btnAdd)
        actions.Controls.Add(btnDelete)
        layout.Controls.Add(dgvQuantityColumns, 0, 0)
        layout.Controls.Add(actions, 0, 1)

        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' The output folder and the open-after-done check box are shared by both modes. The radio
    ''' buttons apply only to the cost-template split and are hidden in ordinary mode.
    ''' </summary>
    Private Function BuildOutputPanel() As Control
        Dim panel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel("3. 输出设置", New Padding(12, 30, 12, 10), New Padding(1, 0, 1, 9))
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 116.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        txtOutputFolder = CreateTextBox("")
        AddHandler txtOutputFolder.TextChanged, AddressOf AnySettingChanged
        layout.Controls.Add(CreateLabel("输出文件夹"), 0, 0)
        layout.Controls.Add(txtOutputFolder, 1, 0)
        Dim btnBrowse As Button = WinFormsDialogHelper.CreateFeatureButton("选择文件夹", False)
        btnBrowse.Size = New Size(96, 28)
        btnBrowse.Margin = New Padding(8, 4, 0, 0)
        AddHandler btnBrowse.Click, AddressOf BrowseOutputFolder
        layout.Controls.Add(btnBrowse, 2, 0)

        Dim outputLine As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        outputLine.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        outputLine.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230.0F))

        ' costModePanel stacks the radio-button panel and the ordinary-mode label, both docked to
        ' fill. SplitModeChanged keeps exactly one of them visible.
        Dim costModePanel As Panel = New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0)
        }
        pnlCostOutputModes = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 3, 0, 0)
        }
        ' A single workbook is the default choice. TryBuildOptions maps the radio state to
        ' WorksheetSplitOutputMode.
        radSingleWorkbook = New RadioButton() With {
            .Text = "一个工作簿多张表",
            .AutoSize = True,
            .Checked = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 22, 0)
        }
        radMultipleWorkbooks = New RadioButton() With {
            .Text = "多个工作簿",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 22, 0)
        }
        ' A single check box serves both modes; each options builder copies its state into
        ' OpenOutputAfterDone.
        chkOpenOutput = WinFormsDialogHelper.CreateCheckBox("完成后打开输出文件夹", 0, 0, True)
        chkOpenOutput.AutoSize = True
        chkOpenOutput.Anchor = AnchorStyles.Left
        chkOpenOutput.Margin = New Padding(0, 5, 0, 0)
        AddHandler radSingleWorkbook.CheckedChanged, AddressOf AnySettingChanged
        AddHandler radMultipleWorkbooks.CheckedChanged, AddressOf AnySettingChanged
        AddHandler chkOpenOutput.CheckedChanged, AddressOf AnySettingChanged
        pnlCostOutputModes.Controls.Add(radSingleWorkbook)
        pnlCostOutputModes.Controls.Add(radMultipleWorkbooks)
        costModePanel.Controls.Add(pnlCostOutputModes)
        lblOrdinaryOutputMode = New Label() With {
            .Text = "每个拆分值生成一个工作簿",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = WinFormsDialogHelper.FeatureMutedTextColor,
            .BackColor = Color.Transparent,
            .Visible = False
        }
        costModePanel.Controls.Add(lblOrdinaryOutputMode)
        outputLine.Controls.Add(costModePanel, 0, 0)
        outputLine.Controls.Add(chkOpenOutput, 1, 0)
        lblOutputMode = CreateLabel("默认方式")
        layout.Controls.Add(lblOutputMode, 0, 1)
        layout.Controls.Add(outputLine, 1, 1)
        ' outputLine spans both the text-box column and the browse-button column, so the check box
        ' sits under the browse button.
        layout.SetColumnSpan(outputLine, 2)

        panel.Controls.Add(layout)
        Return panel
    End Function

    ''' <summary>
    ''' lblStatus is the dialog's single feedback line. Most handlers below overwrite it, so the
    ''' last writer in any sequence of calls decides what the user sees.
    ''' </summary>
    Private Function BuildFooterPanel() As Control
        lblStatus = New Label() With {
            .Text = "请从下拉框选择基础列和单位工程工程量所在列。"
        }
        btnRun = WinFormsDialogHelper.CreateFeatureButton("开始拆分", True)
        btnRun.Size = New Size(86, 30)
        AddHandler btnRun.Click, AddressOf RunSplit
        Return WinFormsDialogHelper.CreateFeatureFooterPanel(lblStatus, New Control() {btnRun}, 104)
    End Function
#End Region

#Region "数据加载"
    ''' <summary>
    ''' Resolves the source from the sheet that is active right now. Both fields are cleared first,
    ''' so a failed lookup never leaves a stale sheet behind. A chart sheet fails the TryCast, and
    ''' any COM exception also ends with both fields Nothing.
    ''' </summary>
    Private Sub RefreshActiveSheet()
        _sourceSheet = Nothing
        _sourceWorkbook = Nothing
        If _excelApp Is Nothing Then
            If lblActiveSheet IsNot Nothing Then lblActiveSheet.Text = "当前源表：未连接"
            Return
        End If
        Try
            _sourceSheet = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
            If _sourceSheet IsNot Nothing Then
                _sourceWorkbook = TryCast(_sourceSheet.Parent, Excel.Workbook)
            End If
        Catch
            _sourceSheet = Nothing
            _sourceWorkbook = Nothing
        End Try
        If lblActiveSheet IsNot Nothing Then
            If _sourceSheet Is Nothing Then
                lblActiveSheet.Text = "当前源表：未找到活动工作表"
            Else
                ' Shows the source as "[workbook] sheet". A name that cannot be read appears as
                ' empty text rather than an error.
                lblActiveSheet.Text = "当前源表：[" & SafeWorkbookName(TryCast(_sourceSheet.Parent, Excel.Workbook)) & "] " & SafeWorksheetName(_sourceSheet)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds _columnOptions from the active sheet and repopulates every combo and the quantity
    ''' grid, restoring selections by column index. The previous indices are read before anything is
    ''' cleared. A combo with no selection reads as 0 and later receives a positional default.
    ''' </summary>
    Private Sub LoadColumnOptions()
        Dim previousSequence As Integer = GetSelectedColumnIndex(cmbSequenceColumn)
        Dim previousProjectCode As Integer = GetSelectedColumnIndex(cmbProjectCodeColumn)
        Dim previousItemName As Integer = GetSelectedColumnIndex(cmbItemNameColumn)
        Dim previousFeature As Integer = GetSelectedColumnIndex(cmbFeatureColumn)
        Dim previousUnit As Integer = GetSelectedColumnIndex(cmbUnitColumn)
        Dim previousQuantities As List(Of Integer) = ReadQuantityColumnIndices(False)
        Dim previousOrdinaryGroup As Integer = GetSelectedColumnIndex(cmbOrdinaryGroupColumn)
        Dim previousOrdinarySequence As Integer = GetSelectedColumnIndex(cmbOrdinarySequenceColumn)
        Dim previousOrdinaryProjectCode As Integer = GetSelectedColumnIndex(cmbOrdinaryProjectCodeColumn)
        Dim previousOrdinaryItemName As Integer = GetSelectedColumnIndex(cmbOrdinaryItemNameColumn)
        Dim previousOrdinaryFeature As Integer = GetSelectedColumnIndex(cmbOrdinaryFeatureColumn)
        Dim previousOrdinaryUnit As Integer = GetSelectedColumnIndex(cmbOrdinaryUnitColumn)
        Dim previousOrdinaryQuantity As Integer = GetSelectedColumnIndex(cmbOrdinaryQuantityColumn)

        _suppressSettingChanged = True
        Try
            _columnOptions.Clear()
            If _sourceSheet IsNot Nothing Then
                ' Columns 1 through lastColumn become options. An empty sheet or a missing source
                ' sheet yields no options, which leaves every combo empty and makes
                ' GetSelectedColumnIndex return 0.
                Dim lastColumn As Integer = GetLastUsedColumn(_sourceSheet)
                For columnIndex As Integer = 1 To lastColumn
                    _columnOptions.Add(New ColumnOptionItem(columnIndex, BuildColumnDisplayName(columnIndex)))
                Next
            End If

            ' Example: on a first load, a sheet whose last used column is 4 gets four options.
            ' Sequence, project code, item name and feature select columns 1 to 4. The unit
            ' default of 5 is not found, so SelectColumn falls back to the first option.
            RefreshBaseColumnCombo(cmbSequenceColumn, If(previousSequence > 0, previousSequence, 1))
            RefreshBaseColumnCombo(cmbProjectCodeColumn, If(previousProjectCode > 0, previousProjectCode, 2))
            RefreshBaseColumnCombo(cmbItemNameColumn, If(previousItemName > 0, previousItemName, 3))
            RefreshBaseColumnCombo(cmbFeatureColumn, If(previousFeature > 0, previousFeature, 4))
            RefreshBaseColumnCombo(cmbUnitColumn, If(previousUnit > 0, previousUnit, 5))
            RefreshQuantityGridOptions(previousQuantities)
            ' The ordinary defaults run 1 to 7 in the same order as the ordinary selectors are
            ' laid out.
            RefreshBaseColumnCombo(cmbOrdinaryGroupColumn, If(previousOrdinaryGroup > 0, previousOrdinaryGroup, 1))
            RefreshBaseColumnCombo(cmbOrdinarySequenceColumn, If(previousOrdinarySequence > 0, previousOrdinarySequence, 2))
            RefreshBaseColumnCombo(cmbOrdinaryProjectCodeColumn, If(previousOrdinaryProjectCode > 0, previousOrdinaryProjectCode, 3))
            RefreshBaseColumnCombo(cmbOrdinaryItemNameColumn, If(previousOrdinaryItemName > 0, previousOrdinaryItemName, 4))
            RefreshBaseColumnCombo(cmbOrdinaryFeatureColumn, If(previousOrdinaryFeature > 0, previousOrdinaryFeature, 5))
            RefreshBaseColumnCombo(cmbOrdinaryUnitColumn, If(previousOrdinaryUnit > 0, previousOrdinaryUnit, 6))
            RefreshBaseColumnCombo(cmbOrdinaryQuantityColumn, If(previousOrdinaryQuantity > 0, previousOrdinaryQuantity, 7))
        Finally
            _suppressSettingChanged = False
        End Try
        ' The preview is emptied here explicitly, because OrdinarySettingChanged was suppressed
        ' during the reload and the old groups may no longer match the columns.
        If dgvOrdinaryPreview IsNot Nothing Then dgvOrdinaryPreview.Rows.Clear()

        ' This status is written after the reload. It replaces anything UpdateQuantityColumnStatus
        ' wrote while quantity rows were being recreated, since that handler is not covered by the
        ' suppression flag.
        If lblStatus IsNot Nothing Then
            If _columnOptions.Count = 0 Then
                lblStatus.Text = "当前源表未读取到可选列。"
            Else
                lblStatus.Text = "已读取源表列 " & _columnOptions.Count.ToString(CultureInfo.InvariantCulture) & " 个。"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Combos hold ColumnOptionItem objects, displayed through their ToString, so a selection can
    ''' be read back directly as a column index.
    ''' </summary>
    Private Sub RefreshBaseColumnCombo(combo As ComboBox, preferredColumnIndex As Integer)
        If combo Is Nothing Then Return
        combo.Items.Clear()
        For Each item As ColumnOptionItem In _columnOptions
            combo.Items.Add(item)
        Next
        SelectColumn(combo, preferredColumnIndex)
    End Sub

    ''' <summary>
    ''' The combo-cell column takes display-name strings rather than items. Rows are cleared and
    ''' recreated from the saved indices, and an index with no current option is dropped. Duplicate
    ''' indices come back as duplicate rows.
    ''' </summary>
    Private Sub RefreshQuantityGridOptions(previousQuantities As List(Of Integer))
        If dgvQuantityColumns Is Nothing OrElse dgvQuantityColumns.Columns.Count = 0 Then Return
        Dim quantityColumn As DataGridViewComboBoxColumn = TryCast(dgvQuantityColumns.Columns("QuantityColumn"), DataGridViewComboBoxColumn)
        If quantityColumn Is Nothing Then Return
        quantityColumn.Items.Clear()
        For Each optionItem As ColumnOptionItem In _columnOptions
            quantityColumn.Items.Add(optionItem.DisplayName)
        Next
        dgvQuantityColumns.Rows.Clear()
        If previousQuantities Is Nothing Then Return
        For Each columnIndex As Integer In previousQuantities
            Dim item As ColumnOptionItem = FindColumnOptionByIndex(columnIndex)
            If item IsNot Nothing Then
                Dim rowIndex As Integer = dgvQuantityColumns.Rows.Add()
                dgvQuantityColumns.Rows(rowIndex).Cells("QuantityColumn").Value = item.DisplayName
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects the item whose ColumnIndex matches, and otherwise the first item. A non-positive
    ''' index or an empty combo leaves the current selection as it is.
    ''' </summary>
    Private Sub SelectColumn(combo As ComboBox, columnIndex As Integer)
        If combo Is Nothing OrElse columnIndex <= 0 Then Return
        For index As Integer = 0 To combo.Items.Count - 1
            Dim option1 As ColumnOptionItem = TryCast(combo.Items(index), ColumnOptionItem)
            If option1 IsNot Nothing AndAlso option1.ColumnIndex = columnIndex Then
                combo.SelectedIndex = index
                Return
            End If
        Next
        If combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' This label is also the lookup key for the quantity grid. It must therefore stay one-to-one
    ''' with the column index, or FindColumnOptionByDisplayName would return the wrong column.
    ''' </summary>
    Private Function BuildColumnDisplayName(columnIndex As Integer) As String
        Return WorksheetSplitUseCase.ColumnIndexToLetter(columnIndex) & " 列"
    End Function
#End Region

#Region "列表管理"
    ''' <summary>
    ''' A new row starts on the first option, so it is never blank while options exist. With no
    ''' options the cell stays empty and ReadQuantityColumnIndices skips it. Making the row current
    ''' lets the user open its drop-down straight away.
    ''' </summary>
    Private Sub AddQuantityColumnRow(sender As Object, e As EventArgs)
        If dgvQuantityColumns Is Nothing Then Return
        Dim newIndex As Integer = dgvQuantityColumns.Rows.Add()
        If _columnOptions.Count > 0 Then
            dgvQuantityColumns.Rows(newIndex).Cells("QuantityColumn").Value = _columnOptions(0).DisplayName
        End If
        If newIndex >= 0 Then
            dgvQuantityColumns.CurrentCell = dgvQuantityColumns.Rows(newIndex).Cells("QuantityColumn")
        End If
        UpdateQuantityColumnStatus()
    End Sub

    ''' <summary>
    ''' When no full row is selected, the current row is removed instead. The grid's new-row
    ''' placeholder is never removed. Either path recomputes the status.
    ''' </summary>
    Private Sub RemoveSelectedQuantityRows(sender As Object, e As EventArgs)
        If dgvQuantityColumns Is Nothing Then Return
        If dgvQuantityColumns.SelectedRows.Count = 0 AndAlso dgvQuantityColumns.CurrentRow IsNot Nothing Then
            If Not dgvQuantityColumns.CurrentRow.IsNewRow Then
                dgvQuantityColumns.Rows.Remove(dgvQuantityColumns.CurrentRow)
            End If
            UpdateQuantityColumnStatus()
            Return
        End If
        For Each row As DataGridViewRow In dgvQuantityColumns.SelectedRows
            If Not row.IsNewRow Then
                dgvQuantityColumns.Rows.Remove(row)
            End If
        Next
        UpdateQuantityColumnStatus()
    End Sub

    ''' <summary>
    ''' A cell change both marks the settings as changed and lists the chosen quantity columns. The
    ''' second call runs last, so its text is what remains on the status line.
    ''' </summary>
    Private Sub QuantityGridChanged(sender As Object, e As EventArgs)
        AnySettingChanged(sender, e)
        UpdateQuantityColumnStatus()
    End Sub
#End Region

#Region "输出设置"
    ''' <summary>
    ''' The browser starts in the current folder only when that folder exists. Cancelling leaves the
    ''' text box untouched. Setting the text fires AnySettingChanged first, and the selection
    ''' message then replaces that status.
    ''' </summary>
    Private Sub BrowseOutputFolder(sender As Object, e As EventArgs)
        Using dialog As FolderBrowserDialog = New FolderBrowserDialog()
            dialog.Description = "选择工作表拆分结果保存位置"
            dialog.ShowNewFolderButton = True
            If Not String.IsNullOrWhiteSpace(txtOutputFolder.Text) AndAlso Directory.Exists(txtOutputFolder.Text) Then
                dialog.SelectedPath = txtOutputFolder.Text
            End If
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                txtOutputFolder.Text = dialog.SelectedPath
                If lblStatus IsNot Nothing Then lblStatus.Text = "已选择输出文件夹。"
            End If
        End Using
    End Sub
#End Region

#Region "拆分执行"
    ''' <summary>
    ''' Dispatches by the selected tab. Both paths re-read the active sheet before building and
    ''' validating their options.
    ''' </summary>
    Private Sub RunSplit(sender As Object, e As EventArgs)
        If IsOrdinaryMode() Then
            RunOrdinarySplit()
            Return
        End If
        RunCostTemplateSplit()
    End Sub

    ''' <summary>
    ''' Cost-template run: the source is refreshed, options are built and validated, and nothing
    ''' executes unless the user confirms the summary. Only the source is refreshed here; the combo
    ''' selections are reused as plain column indices.
    ''' </summary>
    Private Sub RunCostTemplateSplit()
        RefreshActiveSheet()
        Dim options As WorksheetSplitOptions = Nothing
        If Not TryBuildOptions(options, True) Then Return

        Dim outputText As String = If(options.OutputMode = WorksheetSplitOutputMode.SingleWorkbook, "一个工作簿多张表", "多个工作簿")
        Dim confirmText As String =
            "将按 " & options.QuantityColumnIndices.Count.ToString(CultureInfo.InvariantCulture) & " 个单位工程工程量所在列生成结果。" & Environment.NewLine &
            "工作表名称和工程名称取自：单位工程名称行 × 对应单位工程工程量所在列。" & Environment.NewLine &
            "保存方式：" & outputText & Environment.NewLine &
            "输出文件夹：" & options.OutputFolderPath
        If MessageBox.Show(Me, confirmText, "确认工作表拆分", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return

        ' The run button is disabled and a wait cursor shown for the duration. Finally restores
        ' both even if the use case throws, in which case the exception continues past this
        ' method.
        btnRun.Enabled = False
        Cursor.Current = Cursors.WaitCursor
        Dim result As WorksheetSplitExecutionResult = Nothing
        Try
            ' The use case runs inside the lambda given to AddInExecutionGuard.RunWithoutUndo,
            ' right after undo history is invalidated for this operation. result is assigned only
            ' inside the lambda, so it stays Nothing if the lambda does not complete.
            AddInExecutionGuard.RunWithoutUndo("工作表拆分", Sub()
                                                              AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("工作表拆分", "")
                                                              result = WorksheetSplitUseCase.Execute(_excelApp, _sourceSheet, options)
                                                          End Sub)
        Finally
            Cursor.Current = Cursors.Default
            btnRun.Enabled = True
        End Try
        ' A Nothing result gets only a status message, with no message box. The dialog stays open
        ' so the user can try again.
        If result Is Nothing Then
            lblStatus.Text = "拆分未完成。"
            Return
        End If

        ' Newlines become "；" so a multi-line result fits the single status line, while the
        ' message box shows the full text. The dialog closes only on success, so the settings stay
        ' available for adjustment after a failure.
        lblStatus.Text = result.Message.Replace(Environment.NewLine, "；")
        MessageBox.Show(Me, result.Message, "工作表拆分", MessageBoxButtons.OK, If(result.Success, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        If result.Success Then Close()
    End Sub

    ''' <summary>
    ''' Ordinary run: the workbook is analysed first so the confirmation can show the group and row
    ''' counts. An analysis exception or an empty result stops here, before
    ''' OrdinaryWorksheetSplitUseCase.Execute is ever called.
    ''' </summary>
    Private Sub RunOrdinarySplit()
        RefreshActiveSheet()
        Dim options As OrdinaryWorksheetSplitOptions = Nothing
        If Not TryBuildOrdinaryOptions(options, True) Then Return

        Dim workbookAnalysis As OrdinaryWorksheetSplitAnalysis = Nothing
        Try
            workbookAnalysis = OrdinaryWorksheetSplitUseCase.AnalyzeWorkbook(_sourceWorkbook, options)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "普通工作表按列拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End Try
        ' Zero groups means there is nothing to write. The user is pointed at the group column,
        ' the six output columns and the start row.
        If workbookAnalysis.Groups.Count = 0 Then
            MessageBox.Show(Me, "没有找到可拆分的数据。请检查拆分依据列、六个输出列和数据起始行。", "普通工作表按列拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim confirmText As String =
            "将扫描当前工作簿的所有可见工作表。" & Environment.NewLine &
            "识别拆分值：" & workbookAnalysis.Groups.Count.ToString(CultureInfo.InvariantCulture) & " 个" & Environment.NewLine &
            "写入数据：" & workbookAnalysis.IncludedRowCount.ToString(CultureInfo.InvariantCulture) & " 行" & Environment.NewLine &
            "输出方式：每个拆分值一个工作簿" & Environment.NewLine &
            "输出文件夹：" & options.OutputFolderPath
        If MessageBox.Show(Me, confirmText, "确认普通工作表按列拆分", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return

        ' Same busy-state and Finally pattern as the cost-template run, with the workbook rather
        ' than the sheet passed to Execute.
        btnRun.Enabled = False
        Cursor.Current = Cursors.WaitCursor
        Dim result As WorksheetSplitExecutionResult = Nothing
        Try
            AddInExecutionGuard.RunWithoutUndo("普通工作表按列拆分", Sub()
                                                                      AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("普通工作表按列拆分", "")
                                                                      result = OrdinaryWorksheetSplitUseCase.Execute(_excelApp, _sourceWorkbook, options)
                                                                  End Sub)
        Finally
            Cursor.Current = Cursors.Default
            btnRun.Enabled = True
        End Try
        If result Is Nothing Then
            lblStatus.Text = "拆分未完成。"
            Return
        End If

        lblStatus.Text = result.Message.Replace(Environment.NewLine, "；")
        MessageBox.Show(Me, result.Message, "普通工作表按列拆分", MessageBoxButtons.OK, If(result.Success, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        If result.Success Then Close()
    End Sub

    ''' <summary>
    ''' TryBuildOrdinaryOptions is called with requireOutputFolder False, so groups can be previewed
    ''' before a folder is chosen. Only AnalyzeWorkbook runs here; nothing is executed or written.
    ''' </summary>
    Private Sub RefreshOrdinaryPreview(sender As Object, e As EventArgs)
        RefreshActiveSheet()
        Dim options As OrdinaryWorksheetSplitOptions = Nothing
        If Not TryBuildOrdinaryOptions(options, True, False) Then Return

        ' sender is the preview button when it was clicked. The button is disabled during the
        ' analysis and re-enabled in Finally.
        Dim previewButton As Button = TryCast(sender, Button)
        If previewButton IsNot Nothing Then previewButton.Enabled = False
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim analysis As OrdinaryWorksheetSplitAnalysis = OrdinaryWorksheetSplitUseCase.AnalyzeWorkbook(_sourceWorkbook, options)
            dgvOrdinaryPreview.Rows.Clear()
            For Each splitGroup As OrdinaryWorksheetSplitGroup In analysis.Groups
                ' One grid row per group, showing its name and its row count formatted with the
                ' invariant culture.
                dgvOrdinaryPreview.Rows.Add(splitGroup.GroupName, splitGroup.Rows.Count.ToString(CultureInfo.InvariantCulture))
            Next
            lblStatus.Text = "识别到 " & analysis.Groups.Count.ToString(CultureInfo.InvariantCulture) & " 个拆分值，共 " & analysis.IncludedRowCount.ToString(CultureInfo.InvariantCulture) & " 行。"
        Catch ex As Exception
            dgvOrdinaryPreview.Rows.Clear()
            lblStatus.Text = "分组预览失败。"
            MessageBox.Show(Me, ex.Message, "普通工作表按列拆分", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor.Current = Cursors.Default
            If previewButton IsNot Nothing Then previewButton.Enabled = True
        End Try
    End Sub
#End Region

#Region "参数采集"
    ''' <summary>
    ''' Builds ordinary options from the ordinary combos. options stays Nothing when there is no
    ''' workbook, and is set but rejected when validation fails. An empty string from
    ''' ValidateOptions means valid. requireOutputFolder is passed through so the preview can skip
    ''' the folder check. showMessage only decides whether the reason is shown.
    ''' </summary>
    Private Function TryBuildOrdinaryOptions(ByRef options As OrdinaryWorksheetSplitOptions,
                                             showMessage As Boolean,
                                             Optional requireOutputFolder As Boolean = True) As Boolean
        options = Nothing
        If _sourceWorkbook Is Nothing Then
            If showMessage Then MessageBox.Show(Me, "未找到当前源工作簿。", "普通工作表按列拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        options = New OrdinaryWorksheetSplitOptions() With {
            .GroupColumnIndex = GetSelectedColumnIndex(cmbOrdinaryGroupColumn),
            .SequenceColumnIndex = GetSelectedColumnIndex(cmbOrdinarySequenceColumn),
            .ProjectCodeColumnIndex = GetSelectedColumnIndex(cmbOrdinaryProjectCodeColumn),
            .ItemNameColumnIndex = GetSelectedColumnIndex(cmbOrdinaryItemNameColumn),
            .FeatureColumnIndex = GetSelectedColumnIndex(cmbOrdinaryFeatureColumn),
            .UnitColumnIndex = GetSelectedColumnIndex(cmbOrdinaryUnitColumn),
            .QuantityColumnIndex = GetSelectedColumnIndex(cmbOrdinaryQuantityColumn),
            .DataStartRowIndex = CInt(numOrdinaryDataStartRow.Value),
            .OutputFolderPath = If(txtOutputFolder.Text, "").Trim(),
            .OpenOutputAfterDone = chkOpenOutput.Checked
        }

        Dim validationMessage As String = OrdinaryWorksheetSplitUseCase.ValidateOptions(_sourceWorkbook, options, requireOutputFolder)
        If validationMessage.Length > 0 Then
            If showMessage Then MessageBox.Show(Me, validationMessage, "普通工作表按列拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds cost-template options. A missing sheet, or any base combo with no selection, fails
    ''' before ValidateOptions runs, and the prompt names only the first missing field.
    ''' </summary>
    Private Function TryBuildOptions(ByRef options As WorksheetSplitOptions, showMessage As Boolean) As Boolean
        options = Nothing
        If _sourceSheet Is Nothing Then
            If showMessage Then MessageBox.Show(Me, "未找到当前源工作表。", "工作表拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        ' The order of these five calls fixes the order of BaseColumnIndices: sequence, item name,
        ' feature, unit, then project code. This differs from the on-screen order, where project
        ' code is second.
        Dim baseColumns As New List(Of Integer)()
        If Not AddSelectedBaseColumn(baseColumns, cmbSequenceColumn, "序号列", showMessage) Then Return False
        If Not AddSelectedBaseColumn(baseColumns, cmbItemNameColumn, "项目名称列", showMessage) Then Return False
        If Not AddSelectedBaseColumn(baseColumns, cmbFeatureColumn, "项目特征描述列", showMessage) Then Return False
        If Not AddSelectedBaseColumn(baseColumns, cmbUnitColumn, "计量单位列", showMessage) Then Return False
        If Not AddSelectedBaseColumn(baseColumns, cmbProjectCodeColumn, "项目编码列", showMessage) Then Return False

        options = New WorksheetSplitOptions() With {
            .BaseColumnIndices = baseColumns,
            .QuantityColumnIndices = ReadQuantityColumnIndices(True),
            .UnitNameRowIndex = CInt(numUnitNameRow.Value),
            .DataStartRowIndex = CInt(numDataStartRow.Value),
            .OutputFolderPath = If(txtOutputFolder.Text, "").Trim(),
            .OutputMode = If(radSingleWorkbook.Checked, WorksheetSplitOutputMode.SingleWorkbook, WorksheetSplitOutputMode.MultipleWorkbooks),
            .OpenOutputAfterDone = chkOpenOutput.Checked
        }

        Dim validationMessage As String = WorksheetSplitUseCase.ValidateOptions(_sourceSheet, options)
        If validationMessage.Length > 0 Then
            If showMessage Then MessageBox.Show(Me, validationMessage, "工作表拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends the selected column index. A value of 0 means nothing is selected, which happens
    ''' when the combo has no options; building then stops with a prompt naming the field.
    ''' </summary>
    Private Function AddSelectedBaseColumn(baseColumns As List(Of Integer), combo As ComboBox, fieldName As String, showMessage As Boolean) As Boolean
        Dim columnIndex As Integer = GetSelectedColumnIndex(combo)
        If columnIndex <= 0 Then
            If showMessage Then MessageBox.Show(Me, "请选择" & fieldName & "。", "工作表拆分", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        baseColumns.Add(columnIndex)
        Return True
    End Function

    ''' <summary>
    ''' Maps each grid row's display name back to its column index through _columnOptions, in grid
    ''' order. The new-row placeholder, blank cells and names no longer in _columnOptions add
    ''' nothing, and duplicates are kept. Example: rows labelled for columns 6, 6 and 8 return {6,
    ''' 6, 8}.
    ''' </summary>
    Private Function ReadQuantityColumnIndices(ignoreBlankRows As Boolean) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If dgvQuantityColumns Is Nothing Then Return result
        For Each row As DataGridViewRow In dgvQuantityColumns.Rows
            If row.IsNewRow Then Continue For
            Dim displayName As String = Convert.ToString(row.Cells("QuantityColumn").Value, CultureInfo.CurrentCulture)
            If String.IsNullOrWhiteSpace(displayName) Then
                If ignoreBlankRows Then Continue For
            Else
                Dim option1 As ColumnOptionItem = FindColumnOptionByDisplayName(displayName)
                If option1 IsNot Nothing Then
                    result.Add(option1.ColumnIndex)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' 0 stands for "no selection" throughout this class; real column indices start at 1.
    ''' </summary>
    Private Function GetSelectedColumnIndex(combo As ComboBox) As Integer
        If combo Is Nothing Then Return 0
        Dim option1 As ColumnOptionItem = TryCast(combo.SelectedItem, ColumnOptionItem)
        If option1 Is Nothing Then Return 0
        Return option1.ColumnIndex
    End Function

    Private Function FindColumnOptionByIndex(columnIndex As Integer) As ColumnOptionItem
        For Each option1 As ColumnOptionItem In _columnOptions
            If option1.ColumnIndex = columnIndex Then Return option1
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Case-insensitive comparison against the cell text, which arrives as a string produced by
    ''' Convert.ToString.
    ''' </summary>
    Private Function FindColumnOptionByDisplayName(displayName As String) As ColumnOptionItem
        For Each option1 As ColumnOptionItem In _columnOptions
            If String.Equals(option1.DisplayName, displayName, StringComparison.OrdinalIgnoreCase) Then
                Return option1
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "状态提示"
    ''' <summary>
    ''' Only updates the status text; nothing is rebuilt or validated. It does nothing while
    ''' LoadColumnOptions holds the suppression flag.
    ''' </summary>
    Private Sub AnySettingChanged(sender As Object, e As EventArgs)
        If _suppressSettingChanged Then Return
        If lblStatus IsNot Nothing Then
            lblStatus.Text = "设置已更新，点击开始拆分。"
        End If
    End Sub

    ''' <summary>
    ''' Clears the preview because its groups were computed with the previous settings.
    ''' </summary>
    Private Sub OrdinarySettingChanged(sender As Object, e As EventArgs)
        If _suppressSettingChanged Then Return
        If dgvOrdinaryPreview IsNot Nothing Then dgvOrdinaryPreview.Rows.Clear()
        If lblStatus IsNot Nothing Then lblStatus.Text = "普通拆分设置已更新，请刷新分组预览。"
    End Sub

    ''' <summary>
    ''' Ordinary mode always writes one workbook per group, so the radio buttons give way to a fixed
    ''' label and the row caption changes. The radio state is kept while hidden and applies again
    ''' after switching back.
    ''' </summary>
    Private Sub SplitModeChanged(sender As Object, e As EventArgs)
        Dim ordinaryMode As Boolean = IsOrdinaryMode()
        If pnlCostOutputModes IsNot Nothing Then pnlCostOutputModes.Visible = Not ordinaryMode
        If lblOrdinaryOutputMode IsNot Nothing Then lblOrdinaryOutputMode.Visible = ordinaryMode
        If lblOutputMode IsNot Nothing Then lblOutputMode.Text = If(ordinaryMode, "输出方式", "默认方式")
        If lblStatus IsNot Nothing Then
            lblStatus.Text = If(ordinaryMode, "请选择拆分依据列和六个输出列，然后刷新分组预览。", "请选择基础列和单位工程工程量所在列。")
        End If
    End Sub

    ''' <summary>
    ''' Index 1 is the second page added in BuildModeTabs. The Nothing check covers calls made
    ''' before the tab control exists.
    ''' </summary>
    Private Function IsOrdinaryMode() As Boolean
        Return tabModes IsNot Nothing AndAlso tabModes.SelectedIndex = 1
    End Function

    ''' <summary>
    ''' Lists the chosen quantity columns in grid order, converted by ColumnIndexToLetter and joined
    ''' with "、". With no valid rows it prompts for at least one column instead.
    ''' </summary>
    Private Sub UpdateQuantityColumnStatus()
        If lblStatus Is Nothing OrElse dgvQuantityColumns Is Nothing Then Return
        Dim quantities As List(Of Integer) = ReadQuantityColumnIndices(True)
        If quantities.Count = 0 Then
            lblStatus.Text = "请添加至少 1 个单位工程工程量所在列。"
            Return
        End If
        Dim letters As New List(Of String)()
        For Each columnIndex As Integer In quantities
            letters.Add(WorksheetSplitUseCase.ColumnIndexToLetter(columnIndex))
        Next
        lblStatus.Text = "已选单位工程工程量所在列：" & String.Join("、", letters.ToArray())
    End Sub
#End Region

#Region "控件工具"
    Private Function CreateTextBox(text As String) As TextBox
        Return New TextBox() With {
            .Text = If(text, ""),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 5, 8, 3)
        }
    End Function

    ''' <summary>
    ''' The range is 1 to 1,048,576, Excel's maximum row count. Minimum and Maximum are assigned
    ''' before Value in the initializer, and the defaults passed in (5 and 6) lie inside that range.
    ''' </summary>
    Private Function CreateRowNumber(value As Integer) As NumericUpDown
        Return New NumericUpDown() With {
            .Minimum = 1D,
            .Maximum = 1048576D,
            .Value = value,
            .Width = 82,
            .Margin = New Padding(0, 3, 16, 3)
        }
    End Function

    Private Function CreateLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Color.Transparent,
            .AutoEllipsis = True
        }
    End Function

    Private Function CreateInlineLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 8, 8, 0)
        }
    End Function

    ''' <summary>
    ''' Same as an inline label, but greyed and with a left margin that separates the hint from the
    ''' control before it.
    ''' </summary>
    Private Function CreateInlineMutedLabel(text As String) As Label
        Dim mutedLabel As Label = CreateInlineLabel(text)
        mutedLabel.ForeColor = WinFormsDialogHelper.FeatureMutedTextColor
        mutedLabel.Margin = New Padding(8, 8, 0, 0)
        Return mutedLabel
    End Function

    ''' <summary>
    ''' Stacks a 24 px caption over the combo. Layout panels position the returned host rather than
    ''' the combo, which is why BuildColumnPanel moves hosts by their index in Controls.
    ''' </summary>
    Private Function CreateColumnSelector(caption As String, combo As ComboBox) As Control
        Dim host As TableLayoutPanel = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 0, 10, 6),
            .Padding = New Padding(0)
        }
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.Controls.Add(CreateLabel(caption), 0, 0)
        host.Controls.Add(combo, 0, 1)
        Return host
    End Function
#End Region

#Region "工作表信息"
    ''' <summary>
    ''' Returns the trimmed text of one cell, or "" for a missing sheet, non-positive indices, an
    ''' empty cell or any COM error. Value2 is converted with the current culture, so numbers use
    ''' the user's decimal separator.
    ''' </summary>
    Private Function ReadCellText(sheet As Excel.Worksheet, rowIndex As Integer, columnIndex As Integer) As String
        If sheet Is Nothing OrElse rowIndex <= 0 OrElse columnIndex <= 0 Then Return ""
        Try
            Dim range As Excel.Range = TryCast(sheet.Cells(rowIndex, columnIndex), Excel.Range)
            If range Is Nothing OrElse range.Value2 Is Nothing Then Return ""
            Return Convert.ToString(range.Value2, CultureInfo.CurrentCulture).Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Searches every cell for "*" by columns, backwards, looking in formulas. The first hit is
    ''' therefore in the right-most column holding any value or formula; cells that only carry
    ''' formatting do not match. Example: content in A1 and D20 gives 4. No match or an error gives
    ''' 0.
    ''' </summary>
    Private Function GetLastUsedColumn(sheet As Excel.Worksheet) As Integer
        If sheet Is Nothing Then Return 0
        Try
            Dim found As Excel.Range = sheet.Cells.Find("*", Type.Missing, Excel.XlFindLookIn.xlFormulas, Type.Missing,
                                                        Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlPrevious,
                                                        Type.Missing, Type.Missing, Type.Missing)
            If found Is Nothing Then Return 0
            Return found.Column
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Prefers the source workbook's folder. An unsaved workbook has an empty Path, and a missing
    ''' folder also falls through to My Documents, with "" as the last resort.
    ''' </summary>
    Private Function ResolveDefaultOutputFolder() As String
        Try
            Dim workbook As Excel.Workbook = Nothing
            If _sourceSheet IsNot Nothing Then
                workbook = TryCast(_sourceSheet.Parent, Excel.Workbook)
            End If
            Dim folder As String = ""
            If workbook IsNot Nothing Then
                folder = If(workbook.Path, "").Trim()
            End If
            If folder.Length > 0 AndAlso Directory.Exists(folder) Then
                Return folder
            End If
        Catch
        End Try
        Try
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the COM Name read yields "", so the source label can always be built.
    ''' </summary>
    Private Function SafeWorkbookName(workbook As Excel.Workbook) As String
        If workbook Is Nothing Then Return ""
        Try
            Return If(workbook.Name, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same guard for the worksheet name.
    ''' </summary>
    Private Function SafeWorksheetName(sheet As Excel.Worksheet) As String
        If sheet Is Nothing Then Return ""
        Try
            Return If(sheet.Name, "")
        Catch
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Immutable pair of a 1-based column index and its label. ToString returns the label so combo
    ''' boxes display it. Equality is by reference, so the lookups above compare ColumnIndex or
    ''' DisplayName explicitly.
    ''' </summary>
    Private NotInheritable Class ColumnOptionItem

        Private ReadOnly _columnIndex As Integer
        Private ReadOnly _displayName As String

        Public Sub New(columnIndex As Integer, displayName As String)
            _columnIndex = columnIndex
            ' A Nothing label becomes "", so DisplayName never returns Nothing to the grid or to
            ' the case-insensitive lookup.
            _displayName = If(displayName, "")
        End Sub

        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return _columnIndex
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

End Class
