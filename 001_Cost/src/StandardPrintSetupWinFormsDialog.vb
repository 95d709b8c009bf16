' Collects print-preparation options for a set of worksheets, previews their effect on each sheet
' in a checkable list, and applies them to the checked sheets. Every option control feeds
' OnOptionsChanged, which pushes all control values into the view model through
' PushOptionsToViewModel and then has RefreshPreviewUI rebuild the list from the view model's
' preview items and recompute whether the apply button is enabled. The _isUpdatingUI flag is
' raised whenever code writes controls or rebuilds the list, so the events those writes raise are
' not echoed back. Check state is kept by sheet name in _uncheckedSheetNames so it survives each
' rebuild. Per-sheet title rows are edited in a text box laid over the list cell, and OnOk runs
' the apply under AddInExecutionGuard with a progress dialog.
Imports Cost.工作表工具.工作表导航.标准打印准备

Public Class StandardPrintSetupWinFormsDialog

    ''' <summary>
    ''' Source of options, preview items, validation and the apply itself; most methods test it for
    ''' Nothing before use.
    ''' </summary>
    Private ReadOnly _vm As StandardPrintSetupViewModel

    ''' <summary>
    ''' Debounces resizing: each SizeChanged restarts this 120 ms timer, so column widths are
    ''' recomputed once after the user stops dragging rather than on every size step.
    ''' </summary>
    Private _resizeColumnTimer As Timer
    ''' <summary>
    ''' True while code is writing controls or rebuilding the list; OnOptionsChanged and
    ''' OnListItemCheck exit early, otherwise loading options would push half-loaded values to the
    ''' view model and a rebuild would record every item's check state.
    ''' </summary>
    Private _isUpdatingUI As Boolean = False
    ''' <summary>
    ''' Sheet whose title-row cell is being edited inline; empty means no edit is active, and
    ''' CommitTitleRowsInlineEdit then only hides the editor.
    ''' </summary>
    Private _editingSheetName As String = ""
    ''' <summary>
    ''' Re-entry guard: committing rebuilds the list, which hides the editor and can raise
    ''' LostFocus, which would otherwise commit a second time.
    ''' </summary>
    Private _isCommittingTitleRowsEdit As Boolean = False
    ''' <summary>
    ''' Created on the first overridden title-row cell, reused across rebuilds, and disposed when
    ''' the dialog is disposed.
    ''' </summary>
    Private _boldListFont As Font
    ''' <summary>
    ''' Stores unchecked rather than checked names so any sheet not seen before shows as checked;
    ''' names compare case-insensitively.
    ''' </summary>
    Private _uncheckedSheetNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Sub-item index of the "设置后标题行" column; sub-item 0 is the sheet name, so the seven columns
    ''' are 0 to 6.
    ''' </summary>
    Private Const EditableTitleRowsColumnIndex As Integer = 4
    ''' <summary>
    ''' Client-area sizes; ApplyAdaptivePresentation converts the minimum into an outer-window
    ''' MinimumSize.
    ''' </summary>
    Private Shared ReadOnly PreferredDialogClientSize As New Size(1080, 620)
    Private Shared ReadOnly MinimumDialogClientSize As New Size(780, 440)
    ''' <summary>
    ''' One entry per list column, used only as proportions; they sum to 1082.
    ''' </summary>
    Private Shared ReadOnly PreviewColumnBaseWidths() As Integer = {192, 160, 110, 160, 120, 190, 150}
    ''' <summary>
    ''' Per-column floors for the scaled widths; they sum to 818, below which columns stop
    ''' shrinking.
    ''' </summary>
    Private Shared ReadOnly PreviewColumnMinimumWidths() As Integer = {140, 120, 84, 120, 96, 150, 108}

    ''' <summary>
    ''' Order matters: BuildUI creates the controls that the sizing, loading and refresh steps
    ''' touch, and options are loaded before the first preview so the list reflects them.
    ''' </summary>
    Public Sub New(ByVal vm As StandardPrintSetupViewModel)
        _vm = vm

        _resizeColumnTimer = New Timer() With {.Interval = 120}
        AddHandler _resizeColumnTimer.Tick, AddressOf OnResizeColumnTimerTick

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "标准打印/PDF准备",
            PreferredDialogClientSize,
            MinimumDialogClientSize,
            Nothing,
            True,
            True)

        Me.MinimizeBox = True
        Me.Padding = Padding.Empty

        BuildUI()
        ApplyAdaptivePresentation()
        ' LoadOptionsFromViewModel writes controls under _isUpdatingUI, so nothing is pushed back;
        ' RefreshPreviewUI then builds the list once.
        LoadOptionsFromViewModel()
        RefreshPreviewUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)

        ' Attached after the construction-time sizing, so that sizing does not start the timer;
        ' ApplyAdaptivePresentation already set column widths directly.
        AddHandler Me.SizeChanged, AddressOf OnDialogSizeChanged
        AddHandler Me.Disposed,
            Sub()
                If _boldListFont IsNot Nothing Then _boldListFont.Dispose()
            End Sub
    End Sub

    ''' <summary>
    ''' Sizes the window, then scales fonts, then fits the columns, since font and size changes
    ''' alter the list's client width.
    ''' </summary>
    Private Sub ApplyAdaptivePresentation()
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(
            Me,
            PreferredDialogClientSize,
            MinimumDialogClientSize,
            PreferredDialogClientSize,
            True,
            48,
            72,
            True)

        ' MinimumSize is measured on the outer window, so the border and caption size is added to
        ' keep the client area at least 780 x 440; with 16 px of chrome width and 39 px of height
        ' the minimum becomes 796 x 479.
        Dim chromeWidth As Integer = Math.Max(0, Me.Width - Me.ClientSize.Width)
        Dim chromeHeight As Integer = Math.Max(0, Me.Height - Me.ClientSize.Height)
        Me.MinimumSize = New Size(MinimumDialogClientSize.Width + chromeWidth,
                                  MinimumDialogClientSize.Height + chromeHeight)

        ' Font scale is derived from the dialog against the preferred size, passing 0.9 and 1.08
        ' as its bounds.
        Dim uiScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(
            Me,
            PreferredDialogClientSize,
            0.9F,
            1.08F)

        WinFormsDialogHelper.ApplyResponsiveFontScaling(
            Me,
            uiScale,
            8.0F,
            10.5F)

        ApplyPreviewColumnWidths()
    End Sub

    ''' <summary>
    ''' Lets the caller replace the sheet selection while the dialog is open; _uncheckedSheetNames
    ''' is not cleared, so a sheet unchecked earlier stays unchecked if it reappears.
    ''' </summary>
    Public Sub UpdateSelectedSheets(ByVal sheetNames As IEnumerable(Of String))
        If _vm IsNot Nothing Then
            _vm.UpdateSelectedSheetNames(sheetNames)
            RefreshPreviewUI()
        End If
    End Sub

    ''' <summary>
    ''' Root layout has six rows: info bar (38 px), spacer, options area (156 px), spacer, preview
    ''' list taking the remaining height, and the button bar (54 px).
    ''' </summary>
    Private Sub BuildUI()
        Me.SuspendLayout()

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 12, 16, 16),
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 6,
            .Margin = Padding.Empty
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 10.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 156.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 10.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        Me.Controls.Add(root)

        Dim infoPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .Padding = New Padding(10, 6, 10, 6),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(infoPanel, Color.FromArgb(33, 115, 70))
        _lblInfo = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
        }
        infoPanel.Controls.Add(_lblInfo)
        root.Controls.Add(infoPanel, 0, 0)

        ' Auto-scrolls so options that wrap past the fixed 156 px row stay reachable when the
        ' dialog is narrow.
        Dim optionScroller As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }

        ' Docked top and auto-sized, so its height follows the wrapped content and the scroller
        ' above shows a scrollbar when needed.
        Dim topPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Color.White,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        topPanel.MinimumSize = New Size(0, 132)
        topPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        topPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        topPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        topPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        topPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim lblDesc As New Label() With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 0, 0, 8),
            .Text = "系统会先自动识别有数据的实际区域作为打印区域，再统一设置 A4、重复表头、100% 打印和页码。若勾选""调用自动列宽""，会额外调用该功能按当前工作表页面设置处理列宽。"
        }
        topPanel.Controls.Add(lblDesc, 0, 0)

        Dim actionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = Padding.Empty
        }
        _btnLoadActive = WinFormsDialogHelper.CreateFeatureButton("读取活动表设置", False)
        _btnLoadActive.Size = New Size(128, 28)
        _btnLoadActive.Margin = New Padding(0, 0, 8, 0)
        AddHandler _btnLoadActive.Click, AddressOf OnLoadActiveClick
        actionsPanel.Controls.Add(_btnLoadActive)

        _btnClearRows = WinFormsDialogHelper.CreateFeatureButton("清空标题行", False)
        _btnClearRows.Size = New Size(108, 28)
        _btnClearRows.Margin = Padding.Empty
        AddHandler _btnClearRows.Click, AddressOf OnClearRowsClick
        actionsPanel.Controls.Add(_btnClearRows)
        topPanel.Controls.Add(actionsPanel, 0, 1)

        Dim titleRowsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = Padding.Empty
        }
        Dim lblRows As New Label() With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 8, 0),
            .Text = "每页重复表头行："
        }
        titleRowsPanel.Controls.Add(lblRows)

        _txtRows = New TextBox() With {
            .Size = New Size(140, 24),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 2, 8, 0)
        }
        ' Each keystroke pushes options and rebuilds the preview.
        AddHandler _txtRows.TextChanged, AddressOf OnOptionsChanged
        titleRowsPanel.Controls.Add(_txtRows)

        Dim lblRowsExample As New Label() With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 0, 0),
            .Text = "示例：1、1:3；设置后会在每一页顶部重复显示；留空表示清空。下方双击""设置后标题行""可改单个工作表。"
        }
        titleRowsPanel.Controls.Add(lblRowsExample)
        topPanel.Controls.Add(titleRowsPanel, 0, 2)

        Dim marginTip As New ToolTip() With {
            .AutoPopDelay = 12000,
            .InitialDelay = 300,
            .ReshowDelay = 100,
            .ShowAlways = True
        }
        Dim marginTipText As String =
            "常规：左右 0.7 英寸，上下 0.75 英寸，页眉/页脚 0.3 英寸" & Environment.NewLine &
            "宽：上下左右 1.0 英寸，页眉/页脚 0.5 英寸" & Environment.NewLine &
            "窄：上下左右 0.25 英寸，页眉/页脚 0.3 英寸"

        Dim optionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }

        _chkPageNumber = New CheckBox() With {
            .Text = "页脚显示页码（居中显示，并自动预留安全底边距）",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 16, 0)
        }
        AddHandler _chkPageNumber.CheckedChanged, AddressOf OnOptionsChanged
        optionsPanel.Controls.Add(_chkPageNumber)

        Dim lblOrientationLabel As New Label() With {
            .Text = "纸张方向：",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Margin = New Padding(10, 5, 4, 0)
        }
        optionsPanel.Controls.Add(lblOrientationLabel)

        ' Item order must match the index mapping in LoadOptionsFromViewModel and
        ' PushOptionsToViewModel: 0 automatic, 1 portrait, 2 landscape.
        _cmbOrientation = WinFormsDialogHelper.CreateFeatureDropDown(
            DockStyle.None,
            New Padding(0, 2, 16, 0),
            ComboBoxStyle.DropDownList)
        _cmbOrientation.Size = New Size(72, 24)
        _cmbOrientation.Items.Add("自动")
        _cmbOrientation.Items.Add("纵向")
        _cmbOrientation.Items.Add("横向")
        _cmbOrientation.SelectedIndex = 0
        AddHandler _cmbOrientation.SelectedIndexChanged, AddressOf OnOptionsChanged
        optionsPanel.Controls.Add(_cmbOrientation)

        _chkInvokeBeautifyColumnWidth = New CheckBox() With {
            .Text = "调用自动列宽（按当前工作表页面设置执行）",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 0, 0)
        }
        ' Keeps the margin choice enabled only while column-width beautifying is checked; during
        ' LoadOptionsFromViewModel this still runs, but OnOptionsChanged exits on the flag.
        AddHandler _chkInvokeBeautifyColumnWidth.CheckedChanged,
            Sub(s, ev)
                If _cmbBeautifyMargin IsNot Nothing Then
                    _cmbBeautifyMargin.Enabled = _chkInvokeBeautifyColumnWidth.Checked
                End If
                OnOptionsChanged(s, ev)
            End Sub
        optionsPanel.Controls.Add(_chkInvokeBeautifyColumnWidth)

        Dim lblMarginLabel As New Label() With {
            .Text = "页边距：",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Margin = New Padding(10, 5, 4, 0)
        }
        marginTip.SetToolTip(lblMarginLabel, marginTipText)
        optionsPanel.Controls.Add(lblMarginLabel)

        _cmbBeautifyMargin = WinFormsDialogHelper.CreateFeatureDropDown(
            DockStyle.None,
            New Padding(0, 2, 0, 0),
            ComboBoxStyle.DropDownList)
        _cmbBeautifyMargin.Size = New Size(72, 24)
        ' Starts disabled because the column-width checkbox starts unchecked.
        _cmbBeautifyMargin.Enabled = False
        ' Order must match the margin mapping: 0 normal, 1 wide, 2 narrow.
        _cmbBeautifyMargin.Items.Add("常规")
        _cmbBeautifyMargin.Items.Add("宽")
        _cmbBeautifyMargin.Items.Add("窄")
        _cmbBeautifyMargin.SelectedIndex = 0
        AddHandler _cmbBeautifyMargin.SelectedIndexChanged, AddressOf OnOptionsChanged
        marginTip.SetToolTip(_cmbBeautifyMargin, marginTipText)
        optionsPanel.Controls.Add(_cmbBeautifyMargin)

        _chkInvokeBeautifyRowHeight = New CheckBox() With {
            .Text = "调用增加行高",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(16, 5, 0, 0)
        }
        ' Enables both row-height inputs together with the checkbox before pushing options.
        AddHandler _chkInvokeBeautifyRowHeight.CheckedChanged,
            Sub(s, ev)
                If _nudRowHeightDelta IsNot Nothing Then
                    _nudRowHeightDelta.Enabled = _chkInvokeBeautifyRowHeight.Checked
                End If
                If _nudRowHeightStartRow IsNot Nothing Then
                    _nudRowHeightStartRow.Enabled = _chkInvokeBeautifyRowHeight.Checked
                End If
                OnOptionsChanged(s, ev)
            End Sub
        optionsPanel.Controls.Add(_chkInvokeBeautifyRowHeight)

        Dim lblRowHeightDelta As New Label() With {
            .Text = "磅数：",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Margin = New Padding(6, 5, 4, 0)
        }
        optionsPanel.Controls.Add(lblRowHeightDelta)

        ' Range 1 to 200; LoadOptionsFromViewModel clamps into the same range because assigning a
        ' Value outside Minimum..Maximum throws.
        _nudRowHeightDelta = New NumericUpDown() With {
            .Minimum = 1D,
            .Maximum = 200D,
            .Value = 20D,
            .DecimalPlaces = 0,
            .Size = New Size(62, 24),
            .Margin = New Padding(0, 2, 0, 0),
            .Enabled = False
        }
        AddHandler _nudRowHeightDelta.ValueChanged, AddressOf OnOptionsChanged
        optionsPanel.Controls.Add(_nudRowHeightDelta)

        Dim lblRowHeightStart As New Label() With {
            .Text = "起始行：",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Margin = New Padding(8, 5, 4, 0)
        }
        optionsPanel.Controls.Add(lblRowHeightStart)

        ' Upper bound is the worksheet row limit of 1048576.
        _nudRowHeightStartRow = New NumericUpDown() With {
            .Minimum = 1D,
            .Maximum = 1048576D,
            .Value = 3D,
            .DecimalPlaces = 0,
            .Size = New Size(72, 24),
            .Margin = New Padding(0, 2, 0, 0),
            .Enabled = False
        }
        AddHandler _nudRowHeightStartRow.ValueChanged, AddressOf OnOptionsChanged
        optionsPanel.Controls.Add(_nudRowHeightStartRow)

        topPanel.Controls.Add(optionsPanel, 0, 3)

        optionScroller.Controls.Add(topPanel)
        root.Controls.Add(optionScroller, 0, 2)

        _list = New ListView() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .HideSelection = False
        }
        WinFormsDialogHelper.ApplyStandardListViewStyle(
            _list,
            ColumnHeaderStyle.Nonclickable,
            True)
        _list.CheckBoxes = True
        _list.ShowItemToolTips = True
        ' ItemCheck is raised before the item's Checked value changes; OnListItemCheck relies on
        ' this.
        AddHandler _list.ItemCheck, AddressOf OnListItemCheck
        _list.Columns.Add("工作表", 192)
        _list.Columns.Add("当前打印区域", 160)
        _list.Columns.Add("当前标题行", 110)
        _list.Columns.Add("设置后区域", 160)
        _list.Columns.Add("设置后标题行（双击可改）", 120)
        _list.Columns.Add("页面设置", 190)
        _list.Columns.Add("状态", 150)
        AddHandler _list.MouseDoubleClick, AddressOf OnPreviewListMouseDoubleClick
        AddHandler _list.SizeChanged, AddressOf OnPreviewListLayoutChanged
        root.Controls.Add(_list, 0, 4)

        ' Hosted as a child of the list so sub-item Bounds, which are in list client coordinates,
        ' can be used directly to place it.
        _titleRowsEditBox = New TextBox() With {
            .Visible = False,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White
        }
        ' Marking Enter and Escape as input keys sends them to KeyDown here instead of letting the
        ' form act on them as AcceptButton and CancelButton.
        AddHandler _titleRowsEditBox.PreviewKeyDown,
            Sub(s, ev)
                If ev.KeyCode = Keys.Enter OrElse ev.KeyCode = Keys.Escape Then
                    ev.IsInputKey = True
                End If
            End Sub
        AddHandler _titleRowsEditBox.KeyDown, AddressOf OnTitleRowsEditorKeyDown
        ' Leaving the editor commits the edit, the same as pressing Enter.
        AddHandler _titleRowsEditBox.LostFocus, AddressOf OnTitleRowsEditorLostFocus
        _list.Controls.Add(_titleRowsEditBox)

        Dim bottomPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = Color.White,
            .Padding = Padding.Empty
        }
        bottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        bottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _lblStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(120, 120, 120),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 6, 12, 0)
        }
        bottomPanel.Controls.Add(_lblStatus, 0, 0)

        _btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        _btnCancel.Size = New Size(90, 28)
        _btnCancel.Anchor = AnchorStyles.Right
        _btnCancel.Margin = New Padding(0, 4, 8, 0)
        AddHandler _btnCancel.Click,
            Sub()
                Me.DialogResult = DialogResult.Cancel
                Me.Close()
            End Sub
        bottomPanel.Controls.Add(_btnCancel, 1, 0)

        _btnOk = WinFormsDialogHelper.CreateFeatureButton("应用设置", True)
        _btnOk.Size = New Size(90, 28)
        _btnOk.Anchor = AnchorStyles.Right
        _btnOk.Margin = New Padding(0, 4, 0, 0)
        AddHandler _btnOk.Click, AddressOf OnOk
        bottomPanel.Controls.Add(_btnOk, 2, 0)
        root.Controls.Add(bottomPanel, 0, 5)

        ' Enter and Escape reach these buttons everywhere except in the inline editor, which
        ' claims them through PreviewKeyDown.
        Me.AcceptButton = _btnOk
        Me.CancelButton = _btnCancel
        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Stop then Start restarts the countdown on each size step; the inline editor is hidden
    ''' because the cell it covers moves.
    ''' </summary>
    Private Sub OnDialogSizeChanged(sender As Object, e As EventArgs)
        If _resizeColumnTimer Is Nothing Then
            ApplyPreviewColumnWidths()
            Return
        End If
        _resizeColumnTimer.Stop()
        _resizeColumnTimer.Start()
        HideTitleRowsInlineEditor()
    End Sub

    ''' <summary>
    ''' Stopping first makes each timer run fire once.
    ''' </summary>
    Private Sub OnResizeColumnTimerTick(sender As Object, e As EventArgs)
        If _resizeColumnTimer IsNot Nothing Then _resizeColumnTimer.Stop()
        ApplyPreviewColumnWidths()
    End Sub

    ''' <summary>
    ''' Any list resize moves cell bounds, so an open editor would no longer cover its cell.
    ''' </summary>
    Private Sub OnPreviewListLayoutChanged(sender As Object, e As EventArgs)
        HideTitleRowsInlineEditor()
    End Sub

    ''' <summary>
    ''' Scales the base widths by effectiveWidth / 1082, applies each floor, and gives the last
    ''' column whatever is left. With an effective width of 1200, scale is about 1.109, the first
    ''' six columns get 213, 177, 122, 177, 133 and 211 (1033), and the last gets 167.
    ''' </summary>
    Private Sub ApplyPreviewColumnWidths()
        If _list Is Nothing OrElse _list.Columns Is Nothing Then Exit Sub
        ' Guards the array indexing below against a different column count.
        If _list.Columns.Count <> PreviewColumnBaseWidths.Length Then Exit Sub

        ' Subtracting the vertical scrollbar width and 8 px keeps the columns inside the visible
        ' area when a vertical scrollbar appears.
        Dim effectiveWidth As Integer = Math.Max(0, _list.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 8)
        If effectiveWidth <= 0 Then Exit Sub

        Dim baseWidth As Integer = 0
        For Each width As Integer In PreviewColumnBaseWidths
            baseWidth += width
        Next
        If baseWidth <= 0 Then Exit Sub

        Dim scale As Double = CDbl(effectiveWidth) / CDbl(baseWidth)
        Dim remainingWidth As Integer = effectiveWidth
        For i As Integer = 0 To _list.Columns.Count - 1
            Dim nextWidth As Integer = CInt(PreviewColumnBaseWidths(i) * scale)
            nextWidth = Math.Max(PreviewColumnMinimumWidths(i), nextWidth)
            If i = _list.Columns.Count - 1 Then
                ' Floors on earlier columns can make remainingWidth small or negative; the last
                ' column then falls back to its own floor and the total exceeds the visible width.
                nextWidth = Math.Max(PreviewColumnMinimumWidths(i), remainingWidth)
            End If
            _list.Columns(i).Width = nextWidth
            remainingWidth -= nextWidth
        Next
    End Sub

    ''' <summary>
    ''' Writes the view model's options into the controls under _isUpdatingUI; when there are no
    ''' options it restores the same defaults BuildUI sets.
    ''' </summary>
    Private Sub LoadOptionsFromViewModel()
        _isUpdatingUI = True
        Try
            Dim options As StandardPrintSetupOptions = If(_vm Is Nothing, Nothing, _vm.Options)
            If options Is Nothing Then
                _txtRows.Text = ""
                _chkPageNumber.Checked = False
                If _cmbOrientation IsNot Nothing Then
                    _cmbOrientation.SelectedIndex = 0
                End If
                _chkInvokeBeautifyColumnWidth.Checked = False
                If _cmbBeautifyMargin IsNot Nothing Then
                    _cmbBeautifyMargin.SelectedIndex = 0
                    _cmbBeautifyMargin.Enabled = False
                End If
                If _chkInvokeBeautifyRowHeight IsNot Nothing Then
                    _chkInvokeBeautifyRowHeight.Checked = False
                End If
                If _nudRowHeightDelta IsNot Nothing Then
                    _nudRowHeightDelta.Value = 20D
                    _nudRowHeightDelta.Enabled = False
                End If
                If _nudRowHeightStartRow IsNot Nothing Then
                    _nudRowHeightStartRow.Value = 3D
                    _nudRowHeightStartRow.Enabled = False
                End If
            Else
                ' A null title-rows string shows as an empty box.
                _txtRows.Text = If(options.PrintTitleRows, "")
                _chkPageNumber.Checked = options.EnablePageNumber
                If _cmbOrientation IsNot Nothing Then
                    Dim orientationIndex As Integer = 0
                    Select Case options.OrientationMode
                        Case StandardPrintOrientationMode.Portrait
                            orientationIndex = 1
                        Case StandardPrintOrientationMode.Landscape
                            orientationIndex = 2
                        Case Else
                            orientationIndex = 0
                    End Select
                    _cmbOrientation.SelectedIndex = orientationIndex
                End If
                _chkInvokeBeautifyColumnWidth.Checked = options.InvokeBeautifyColumnWidth
                If _chkInvokeBeautifyRowHeight IsNot Nothing Then
                    _chkInvokeBeautifyRowHeight.Checked = options.InvokeBeautifyRowHeight
                End If
                If _nudRowHeightDelta IsNot Nothing Then
                    ' Clamped before assignment because NumericUpDown rejects out-of-range values:
                    ' 0 becomes 1 and 350 becomes 200.
                    _nudRowHeightDelta.Value = CDec(Math.Max(1.0, Math.Min(200.0, options.BeautifyRowHeightDelta)))
                    _nudRowHeightDelta.Enabled = options.InvokeBeautifyRowHeight
                End If
                If _nudRowHeightStartRow IsNot Nothing Then
                    _nudRowHeightStartRow.Value = CDec(Math.Max(1, Math.Min(1048576, options.BeautifyRowHeightStartRow)))
                    _nudRowHeightStartRow.Enabled = options.InvokeBeautifyRowHeight
                End If
                If _cmbBeautifyMargin IsNot Nothing Then
                    Dim marginIndex As Integer = 0
                    Select Case options.MarginMode
                        Case StandardPrintMarginMode.Wide
                            marginIndex = 1
                        Case StandardPrintMarginMode.Narrow
                            marginIndex = 2
                        Case Else
                            marginIndex = 0
                    End Select
                    _cmbBeautifyMargin.SelectedIndex = marginIndex
                    ' Mirrors the checkbox-to-dropdown enabling rule in BuildUI.
                    _cmbBeautifyMargin.Enabled = options.InvokeBeautifyColumnWidth
                End If
            End If
        Finally
            _isUpdatingUI = False
        End Try
    End Sub

    ''' <summary>
    ''' Every user edit takes the same path: push all options, then rebuild the preview.
    ''' </summary>
    Private Sub OnOptionsChanged(sender As Object, e As EventArgs)
        If _isUpdatingUI Then Exit Sub
        PushOptionsToViewModel()
        RefreshPreviewUI()
    End Sub

    ''' <summary>
    ''' Reads every option control and maps combo indexes back to enums; any unexpected index maps
    ''' to Auto or Normal, and missing numeric controls fall back to 20 and 3. The title-rows text
    ''' is passed unvalidated; ValidateOptions decides whether it is acceptable.
    ''' </summary>
    Private Sub PushOptionsToViewModel()
        If _vm Is Nothing Then Exit Sub

        Dim orientationMode As StandardPrintOrientationMode = StandardPrintOrientationMode.Auto
        If _cmbOrientation IsNot Nothing Then
            Select Case _cmbOrientation.SelectedIndex
                Case 1
                    orientationMode = StandardPrintOrientationMode.Portrait
                Case 2
                    orientationMode = StandardPrintOrientationMode.Landscape
                Case Else
                    orientationMode = StandardPrintOrientationMode.Auto
            End Select
        End If

        Dim marginMode As StandardPrintMarginMode = StandardPrintMarginMode.Normal
        If _cmbBeautifyMargin IsNot Nothing Then
            Select Case _cmbBeautifyMargin.SelectedIndex
                Case 1
                    marginMode = StandardPrintMarginMode.Wide
                Case 2
                    marginMode = StandardPrintMarginMode.Narrow
                Case Else
                    marginMode = StandardPrintMarginMode.Normal
            End Select
        End If

        Dim invokeBeautifyRowHeight As Boolean = _chkInvokeBeautifyRowHeight IsNot Nothing AndAlso _chkInvokeBeautifyRowHeight.Checked
        Dim beautifyRowHeightDelta As Double = If(_nudRowHeightDelta Is Nothing, 20.0, Convert.ToDouble(_nudRowHeightDelta.Value))
        Dim beautifyRowHeightStartRow As Integer = If(_nudRowHeightStartRow Is Nothing, 3, Convert.ToInt32(_nudRowHeightStartRow.Value))
        _vm.SetOptions(
            _txtRows.Text,
            _chkPageNumber.Checked,
            _chkInvokeBeautifyColumnWidth.Checked,
            marginMode,
            orientationMode,
            invokeBeautifyRowHeight,
            beautifyRowHeightDelta,
            beautifyRowHeightStartRow)
    End Sub

    ''' <summary>
    ''' Loads under the flag, so no push occurs, then refreshes once explicitly.
    ''' </summary>
    Private Sub OnLoadActiveClick(sender As Object, e As EventArgs)
        If _vm Is Nothing Then Exit Sub
        _vm.LoadOptionsFromActiveWorksheet()
        LoadOptionsFromViewModel()
        RefreshPreviewUI()
    End Sub

    ''' <summary>
    ''' Clearing under the flag suppresses the TextChanged-driven push and refresh, so they run
    ''' exactly once below.
    ''' </summary>
    Private Sub OnClearRowsClick(sender As Object, e As EventArgs)
        _isUpdatingUI = True
        Try
            _txtRows.Text = ""
        Finally
            _isUpdatingUI = False
        End Try
        PushOptionsToViewModel()
        RefreshPreviewUI()
    End Sub


    ''' <summary>
    ''' Hides the editor first, because the rebuild discards the item it was placed over. Errors
    ''' while filling the info label are swallowed so they do not prevent the list rebuild.
    ''' </summary>
    Private Sub RefreshPreviewUI()
        HideTitleRowsInlineEditor()

        Dim selectedSheetNames As List(Of String) = Nothing
        Dim selectedSheetCount As Integer = 0
        Try
            If _vm IsNot Nothing Then
                selectedSheetNames = _vm.GetSelectedSheetNames()
            End If
            selectedSheetCount = If(selectedSheetNames Is Nothing, 0, selectedSheetNames.Count)
            _lblInfo.Text = "已选 " & selectedSheetCount.ToString() & " 个工作表。系统会自动识别打印区域并按 100% 打印；若勾选""调用自动列宽""，则会额外调用该功能处理列宽。"
        Catch
        End Try

        Try
            ' BeginUpdate stops repainting during the rebuild; EndUpdate is in the outer Finally
            ' so painting resumes even on an exception.
            _list.BeginUpdate()
            _list.Items.Clear()
            Dim appliedCount As Integer = 0
            Dim skippedCount As Integer = 0
            Dim failedCount As Integer = 0
            Dim pendingCount As Integer = 0
            ' Suppresses OnListItemCheck for any check events raised while items are added, so the
            ' rebuild does not overwrite _uncheckedSheetNames.
            _isUpdatingUI = True
            Try
                If _vm IsNot Nothing AndAlso _vm.PreviewItems IsNot Nothing Then
                    For Each item As StandardPrintPreviewItem In _vm.PreviewItems
                        Dim listItem As New ListViewItem(If(item.SheetName, ""))
                        listItem.UseItemStyleForSubItems = False
                        listItem.SubItems.Add(If(item.CurrentPrintArea, ""))
                        listItem.SubItems.Add(If(item.CurrentTitleRows, ""))
                        listItem.SubItems.Add(If(item.NewPrintArea, ""))
                        listItem.SubItems.Add(If(item.NewTitleRows, ""))
                        listItem.SubItems.Add(If(item.PageSummary, ""))
                        listItem.SubItems.Add(If(item.StatusText, ""))
                        ' Restores the user's check choice for this sheet by name across rebuilds.
                        listItem.Checked = Not _uncheckedSheetNames.Contains(If(item.SheetName, ""))
                        ' The tooltip repeats every column, since narrow columns may truncate the
                        ' text.
                        listItem.ToolTipText = String.Join(Environment.NewLine, New String() {
                            "工作表：" & item.SheetName,
                            "当前打印区域：" & item.CurrentPrintArea,
                            "当前标题行：" & item.CurrentTitleRows,
                            "设置后区域：" & item.NewPrintArea,
                            "设置后标题行：" & item.NewTitleRows,
                            "页面设置：" & item.PageSummary,
                            "状态：" & item.StatusText
                        })

                        ' Sheets with a per-sheet title-row override show that cell in bold blue.
                        If item.IsTitleRowsOverridden AndAlso listItem.SubItems.Count > EditableTitleRowsColumnIndex Then
                            listItem.SubItems(EditableTitleRowsColumnIndex).ForeColor = Color.FromArgb(0, 102, 204)
                            If _boldListFont Is Nothing Then _boldListFont = New Font(_list.Font, FontStyle.Bold)
                            listItem.SubItems(EditableTitleRowsColumnIndex).Font = _boldListFont
                        End If

                        ' Classifies by exact status text: "将更新" and "待应用" are green, "无需更改" is
                        ' counted as skipped, and any other text is red and counted as a failure.
                        ' Only checked items are counted.
                        If String.Equals(item.StatusText, "将更新", StringComparison.OrdinalIgnoreCase) Then
                            listItem.ForeColor = Color.FromArgb(33, 115, 70)
                            If listItem.Checked Then appliedCount += 1
                        ElseIf String.Equals(item.StatusText, "无需更改", StringComparison.OrdinalIgnoreCase) Then
                            If listItem.Checked Then skippedCount += 1
                        ElseIf String.Equals(item.StatusText, "待应用", StringComparison.OrdinalIgnoreCase) Then
                            listItem.ForeColor = Color.FromArgb(33, 115, 70)
                            If listItem.Checked Then pendingCount += 1
                        Else
                            listItem.ForeColor = Color.FromArgb(180, 60, 60)
                            If listItem.Checked Then failedCount += 1
                        End If

                        _list.Items.Add(listItem)
                    Next
                End If
            Finally
                _isUpdatingUI = False
            End Try

            Dim validationMessage As String = ""
            Dim checkedCount As Integer = 0
            For Each item As ListViewItem In _list.Items
                If item.Checked Then checkedCount += 1
            Next
            ' Validation is skipped when nothing is checked; otherwise ValidateOptions supplies
            ' the message shown when it returns False.
            Dim canOk As Boolean = checkedCount > 0 AndAlso _vm IsNot Nothing AndAlso _vm.ValidateOptions(validationMessage)
            _btnOk.Enabled = canOk
            If checkedCount = 0 Then
                _lblStatus.Text = "请至少勾选一个工作表。"
            ElseIf canOk Then
                ' When every checked sheet is still pending, a shorter message replaces the full
                ' breakdown of counts.
                If pendingCount > 0 AndAlso appliedCount = 0 AndAlso skippedCount = 0 AndAlso failedCount = 0 Then
                    _lblStatus.Text = "已勾选 " & checkedCount.ToString() & " 个；应用时将逐表自动识别打印区域。"
                Else
                    _lblStatus.Text = "已勾选 " & checkedCount.ToString() & " 个；待应用 " & pendingCount.ToString() & " 个，将更新 " & appliedCount.ToString() & " 个，跳过 " & skippedCount.ToString() & " 个，异常 " & failedCount.ToString() & " 个。"
                End If
            Else
                _lblStatus.Text = validationMessage
            End If
        Catch ex As Exception
            _btnOk.Enabled = False
            _lblStatus.Text = ex.Message
        Finally
            Try
                _list.EndUpdate()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Records the new check state by sheet name and recomputes the apply button and status without
    ''' rebuilding the list. Because ItemCheck precedes the change, the changing index is counted
    ''' from e.NewValue and the others from Checked; with three checked items and index 1 being
    ''' unchecked, the count is 2.
    ''' </summary>
    Private Sub OnListItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _isUpdatingUI Then Exit Sub

        Dim targetListView As ListView = TryCast(sender, ListView)
        If targetListView Is Nothing Then targetListView = _list
        If targetListView Is Nothing Then Exit Sub
        If e.Index < 0 OrElse e.Index >= targetListView.Items.Count Then Exit Sub

        Dim checkedItem As ListViewItem = targetListView.Items(e.Index)
        If checkedItem Is Nothing Then Exit Sub

        Dim sheetName As String = If(checkedItem.Text, "").Trim()
        If sheetName.Length = 0 Then Exit Sub

        If e.NewValue = CheckState.Unchecked Then
            _uncheckedSheetNames.Add(sheetName)
        Else
            _uncheckedSheetNames.Remove(sheetName)
        End If

        Dim selectedCount As Integer = 0
        For i As Integer = 0 To targetListView.Items.Count - 1
            Dim isCheckedAfterChange As Boolean = (i = e.Index)
            Dim item As ListViewItem = targetListView.Items(i)
            If item Is Nothing Then Continue For
            If If(isCheckedAfterChange, e.NewValue = CheckState.Checked, item.Checked) Then
                selectedCount += 1
            End If
        Next

        Dim validationMessage As String = ""
        ' Only the checked total is shown here, because the per-status counts from
        ' RefreshPreviewUI are not recomputed.
        Dim canOk As Boolean = selectedCount > 0 AndAlso _vm IsNot Nothing AndAlso _vm.ValidateOptions(validationMessage)
        If _btnOk IsNot Nothing Then
            _btnOk.Enabled = canOk
        End If
        If _lblStatus IsNot Nothing Then
            If selectedCount = 0 Then
                _lblStatus.Text = "请至少勾选一个工作表。"
            ElseIf canOk Then
                _lblStatus.Text = "已勾选 " & selectedCount.ToString() & " 个工作表。"
            Else
                _lblStatus.Text = validationMessage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the inline editor only for a double-click that lands on the title-row column of an
    ''' item.
    ''' </summary>
    Private Sub OnPreviewListMouseDoubleClick(sender As Object, e As MouseEventArgs)
        If _list Is Nothing OrElse _vm Is Nothing Then Exit Sub

        Dim hit As ListViewHitTestInfo = _list.HitTest(e.Location)
        If hit Is Nothing OrElse hit.Item Is Nothing OrElse hit.SubItem Is Nothing Then Exit Sub
        If GetSubItemIndex(hit.Item, hit.SubItem) <> EditableTitleRowsColumnIndex Then Exit Sub

        ShowTitleRowsInlineEditor(hit.Item)
    End Sub

    ''' <summary>
    ''' HitTest returns the sub-item object, not its position, so the index is found by reference;
    ''' -1 means not found.
    ''' </summary>
    Private Function GetSubItemIndex(item As ListViewItem, subItem As ListViewItem.ListViewSubItem) As Integer
        If item Is Nothing OrElse subItem Is Nothing Then Return -1

        For i As Integer = 0 To item.SubItems.Count - 1
            If ReferenceEquals(item.SubItems(i), subItem) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Covers the title-row cell with the editor, prefilled with the view model's effective title
    ''' rows for the sheet. Cells 8 px wide or narrower, or 4 px high or lower, are skipped as too
    ''' small to edit, and the editor is at least 64 px wide.
    ''' </summary>
    Private Sub ShowTitleRowsInlineEditor(item As ListViewItem)
        If item Is Nothing OrElse item.SubItems.Count <= EditableTitleRowsColumnIndex Then Exit Sub
        If _titleRowsEditBox Is Nothing OrElse _vm Is Nothing Then Exit Sub

        Dim sheetName As String = If(item.Text, "").Trim()
        If sheetName.Length = 0 Then Exit Sub

        Dim cellBounds As Rectangle = item.SubItems(EditableTitleRowsColumnIndex).Bounds
        If cellBounds.Width <= 8 OrElse cellBounds.Height <= 4 Then Exit Sub

        _editingSheetName = sheetName
        _titleRowsEditBox.Text = _vm.GetEffectiveSheetTitleRows(sheetName)
        _titleRowsEditBox.SetBounds(cellBounds.Left, cellBounds.Top, Math.Max(64, cellBounds.Width), cellBounds.Height)
        _titleRowsEditBox.Visible = True
        _titleRowsEditBox.BringToFront()
        _titleRowsEditBox.Focus()
        _titleRowsEditBox.SelectAll()
    End Sub

    ''' <summary>
    ''' Clearing the name before hiding means the LostFocus raised by hiding finds no active edit,
    ''' so Escape discards the text instead of committing it.
    ''' </summary>
    Private Sub HideTitleRowsInlineEditor()
        If _titleRowsEditBox Is Nothing Then Exit Sub
        _editingSheetName = ""
        _titleRowsEditBox.Visible = False
    End Sub

    ''' <summary>
    ''' Stores the trimmed text as the sheet's override and rebuilds the preview; the rebuild hides
    ''' the editor and clears _editingSheetName.
    ''' </summary>
    Private Sub CommitTitleRowsInlineEdit()
        If _titleRowsEditBox Is Nothing OrElse _vm Is Nothing Then Exit Sub
        If _editingSheetName.Length = 0 Then
            HideTitleRowsInlineEditor()
            Exit Sub
        End If
        If _isCommittingTitleRowsEdit Then Exit Sub

        _isCommittingTitleRowsEdit = True
        Try
            Dim editedValue As String = _titleRowsEditBox.Text.Trim()
            _vm.SetSheetTitleRowsOverride(_editingSheetName, editedValue)
            RefreshPreviewUI()
        Finally
            _isCommittingTitleRowsEdit = False
        End Try
    End Sub

    ''' <summary>
    ''' SuppressKeyPress stops the key from also being handled as typed input.
    ''' </summary>
    Private Sub OnTitleRowsEditorKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            CommitTitleRowsInlineEdit()
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            HideTitleRowsInlineEditor()
        End If
    End Sub

    ''' <summary>
    ''' Ignored while a commit is already running, since the commit itself can move focus.
    ''' </summary>
    Private Sub OnTitleRowsEditorLostFocus(sender As Object, e As EventArgs)
        If _isCommittingTitleRowsEdit Then Exit Sub
        CommitTitleRowsInlineEdit()
    End Sub


    ''' <summary>
    ''' Validates again, collects the checked sheet names from the list, and runs the apply with a
    ''' progress dialog; the dialog closes with OK only when a result comes back.
    ''' </summary>
    Private Sub OnOk(sender As Object, e As EventArgs)
        If _vm IsNot Nothing Then
            Dim err As String = ""
            If Not _vm.ValidateOptions(err) Then
                MessageBox.Show(err, "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Shown before the names are collected, so every later exit path closes it.
            Dim progressForm As New ExportProgressDialog("标准打印/PDF准备")
            progressForm.Show()

            ' Names are taken from the checked list items, trimmed, with empty names dropped.
            Dim selectedSheetNames As New List(Of String)()
            For Each lvi As ListViewItem In _list.Items
                If Not lvi.Checked Then Continue For
                Dim sheetName As String = If(lvi.Text, "").Trim()
                If sheetName.Length > 0 Then
                    selectedSheetNames.Add(sheetName)
                End If
            Next

            If selectedSheetNames.Count = 0 Then
                Try
                    progressForm.Close()
                Catch
                End Try
                MessageBox.Show("请至少勾选一个工作表。", "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim result As StandardPrintSetupResult = Nothing
            Try
                ' The progress callback updates the progress form and pulses the guard; pulse
                ' errors are swallowed so they cannot abort the apply.
                AddInExecutionGuard.Run(
                    "标准打印/PDF准备",
                    Sub()
                        result = _vm.ExecuteApplyForSheets(
                            selectedSheetNames,
                            Sub(text, percent)
                                progressForm.UpdateStatus(text, percent)
                                Try
                                    AddInExecutionGuard.Pulse()
                                Catch
                                End Try
                            End Sub)
                    End Sub)
            Finally
                ' Closes the progress form whether or not the apply threw.
                Try
                    progressForm.Close()
                Catch
                End Try
            End Try

            ' With no result the dialog stays open. The summary shows the counts, the number of
            ' print copies when above zero, and the first detail message; with five messages the
            ' first is shown and the remaining four are counted.
            If result IsNot Nothing Then
                Dim message As String = "完成：已设置 " & result.AppliedCount.ToString() &
                                        " 个，跳过 " & result.SkippedCount.ToString() &
                                        " 个，失败 " & result.FailedCount.ToString() & " 个。"
                If result.CreatedPrintCopiesCount > 0 Then
                    message &= Environment.NewLine & "已生成打印副本 " & result.CreatedPrintCopiesCount.ToString() & " 个。"
                End If
                If result.Messages IsNot Nothing AndAlso result.Messages.Count > 0 Then
                    message &= Environment.NewLine & Environment.NewLine & result.Messages(0)
                    If result.Messages.Count > 1 Then
                        message &= Environment.NewLine & "另有 " & (result.Messages.Count - 1).ToString() & " 条详细信息。"
                    End If
                End If
                MessageBox.Show(message, "标准打印/PDF准备", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' DialogResult is set before Close so the caller of ShowDialog sees OK.
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

End Class
