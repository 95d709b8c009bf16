' Runs a cross-workbook copy tool: while active, it listens to Excel application events and, when
' the user double-clicks in any workbook other than the chosen target, writes the clicked data
' into a cell recorded earlier in the target workbook. The dropdown supplies the target workbook
' name, StartInteraction hooks the events, and selection changes inside the target keep
' _lastTargetSelection pointing at the top-left cell chosen there. A double-click is dispatched by
' _mode to single-cell, selection-shaped or column-mapped writing. Each path checks locked
' columns, opens an undo capture, writes each cell through TryWriteValueToCell (direct write,
' numeric sum formula or text concatenation), logs to the grid and can advance the recorded
' target. Settings are loaded in the constructor and saved on close and after the mapping dialog.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class WorksheetInteractionWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Stays Nothing until SetExcelApp runs; most Excel-facing methods return early or show "(无)"
    ''' while it is Nothing, so the dialog can be built and shown before an application is attached.
    ''' </summary>
    Private _excelApp As Excel.Application
    ''' <summary>
    ''' Changed only by StartInteraction and StopInteraction. It guards every Excel event handler,
    ''' stops handlers being attached twice, and blocks dropdown refreshes while an interaction is
    ''' running.
    ''' </summary>
    Private _isActive As Boolean = False
    ''' <summary>
    ''' Holds the target workbook name as picked in the dropdown. Every comparison against it
    ''' ignores case, and a blank value never counts as the target in IsTargetWorkbook.
    ''' </summary>
    Private _targetWorkbookName As String = ""
    Private _targetSheetName As String = ""
    ''' <summary>
    ''' Used only for the status line; EnsureSourceWorkbookContext fills it with the last non-target
    ''' workbook seen after a target cell was recorded.
    ''' </summary>
    Private _sourceWorkbookName As String = ""

    ''' <summary>
    ''' Counts double-click operations that wrote at least one cell, not individual cells: a
    ''' selection write of 12 cells adds 1. The clear-log button resets it to zero.
    ''' </summary>
    Private _writeCount As Integer = 0
    Private _targetCellToolTip As ToolTip
    Private _targetSheetToolTip As ToolTip
    ''' <summary>
    ''' Re-entrancy guard for the DropDown handler, which rebuilds the item list of the same combo
    ''' box that raised the event.
    ''' </summary>
    Private _suppressTargetDropDownRefresh As Boolean = False
    ''' <summary>
    ''' Workbook count seen at the last list rebuild; -1 means not yet read or the read failed.
    ''' ShouldRefreshTargetWorkbookList compares the live count against it.
    ''' </summary>
    Private _lastWorkbookComCount As Integer = -1

    ' ★ 多列字段
    Private _columnMappings As New List(Of 工作表工具.跨工作簿交互.ColumnMappingRow)

    ''' <summary>
    ''' Starts as Cell so a missing or invalid stored mode still leaves a usable default.
    ''' LoadSettings overwrites it, and ModeRadio_CheckedChanged keeps it in step with the radio
    ''' buttons.
    ''' </summary>
    Private _mode As 工作表工具.跨工作簿交互.WorksheetInteractionMode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Cell

    ' 防止程序化切换 RadioButton 时触发 CheckedChanged 回调
    Private _suppressModeChange As Boolean = False


    ' ★ 多行选区交互第一步选择的源范围
    Private _lastSourceSelection As Excel.Range = Nothing

    ' 目标工作簿中记录的目标单元格
    Private _lastTargetSelection As Excel.Range

    ''' <summary>
    ''' Y position of the log caption in the layout used by Cell and Selection modes; ApplyModeUi
    ''' measures its 30px MultiColumn shift from here, so it must be set before ApplyModeUi first
    ''' runs.
    ''' </summary>
    Private _logBaseY As Integer = 0

    ''' <summary>
    ''' Controls must exist before LoadSettings, because loading writes the connector text, the
    ''' checkbox and the radio states straight into them and then calls ApplyModeUi.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Builds the form top to bottom with a running y offset, a 16px left margin (x) and widths
    ''' taken from the client width. Right-anchored controls stretch or move when the form is
    ''' resized.
    ''' </summary>
    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "跨工作簿交互", New Size(620, 620), New Size(540, 480), Nothing, True, True)
        MinimizeBox = True

        Dim x As Integer = 16
        Dim y As Integer = 12
        Dim w As Integer = ClientSize.Width

        ' === 标题 ===
        lblTitle = New Label() With {
            .Text = "跨工作簿交互",
            .Location = New Point(x, y),
            .Size = New Size(w - 32, 24),
            .Font = New Font("Microsoft YaHei UI", 11, FontStyle.Bold),
            .ForeColor = Color.FromArgb(33, 115, 70),
            .BackColor = Color.Transparent,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lblTitle)

        y += 28

        ' === 使用说明（浅色横幅，3行） ===
        Dim bannerPanel As New Panel() With {
            .Location = New Point(x, y),
            .Size = New Size(w - 32, 44),
            .BackColor = Color.FromArgb(245, 250, 247),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        WinFormsDialogHelper.AddFeatureBorder(bannerPanel, Color.FromArgb(200, 220, 210))
        lblHint = New Label() With {
            .Text = "选择目标工作簿 → 启动交互 → 切到目标簿选单元格 → 回源簿双击写入" & ControlChars.CrLf & "数值累加 | 文字拼接 | 仅跨工作簿",
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(80, 100, 90),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .Padding = New Padding(8, 4, 8, 4),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        bannerPanel.Controls.Add(lblHint)
        Controls.Add(bannerPanel)

        ' The banner is 44px tall, but y only advances 28 here and 24 below; together they place
        ' the next row 52px below the banner top, leaving 8px of space.
        y += 28

        ' === 功能区 ===
        y += 24

        ' === 目标工作簿（下拉优先，设置按钮与字符串分隔符同一行） ===
        lblTargetSheet = New Label() With {
            .Text = "目标工作簿：",
            .Location = New Point(x, y + 4),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(lblTargetSheet)

        ' Shared left edge for the input controls of each row, 90px to the right of the labels, so
        ' the dropdown, connector box, checkbox and radios line up.
        Dim targetCtrlX As Integer = x + 90
        cmbTargetSheet = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, New Padding(0), ComboBoxStyle.DropDownList)
        cmbTargetSheet.Location = New Point(targetCtrlX, y)
        ' The width leaves 96px on the right: 88 for the start button plus an 8px gap, so both
        ' controls end at the same right margin.
        cmbTargetSheet.Size = New Size(w - targetCtrlX - x - 96, 24)
        cmbTargetSheet.IntegralHeight = False
        cmbTargetSheet.MaxDropDownItems = 16
        cmbTargetSheet.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(cmbTargetSheet)

        btnSetTarget = WinFormsDialogHelper.CreateFeatureButton("启动交互", True)
        btnSetTarget.Size = New Size(88, 28)
        btnSetTarget.Location = New Point(w - x - 88, y - 2)
        btnSetTarget.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btnSetTarget)

        y += 34

        ' === 字符串分隔符（复位按钮右对齐，与启动交互同右边缘） ===
        Dim lblConn As New Label() With {
            .Text = "文字连接符：",
            .Location = New Point(x, y + 4),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(lblConn)

        ' The connector is used only when a write falls into the text-joining branch;
        ' GetStringConnector falls back to "+" if the user clears the box.
        txtStringConnector = New TextBox() With {
            .Text = "+",
            .Font = New Font("Microsoft YaHei UI", 9),
            .TextAlign = HorizontalAlignment.Center
        }
        Dim connPanel As Panel = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtStringConnector, 56, 28)
        connPanel.Location = New Point(targetCtrlX, y - 2)
        connPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(connPanel)

        Dim connNote As New Label() With {
            .Text = "仅影响文字拼接",
            .Location = New Point(targetCtrlX + 56, y + 4),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(160, 160, 160),
            .Font = New Font("Microsoft YaHei UI", 8),
            .BackColor = Color.Transparent
        }
        Controls.Add(connNote)

        ' === 清空日志按钮（与文字行位置一致，右对齐，与启动交互同右边缘） ===
        btnClear = WinFormsDialogHelper.CreateFeatureButton("清空日志", False)
        btnClear.Size = New Size(88, 28)
        btnClear.Location = New Point(w - x - btnClear.Width, y - 2)
        btnClear.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btnClear)

        y += 32

        ' === 写入后可选（与文字连接符同一行，整行右对齐） ===
        Dim lblPostWrite As New Label() With {
            .Text = "写入后：",
            .Location = New Point(x, y + 4),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(lblPostWrite)

        ' When checked, each successful write moves the recorded target down (one row, or the
        ' source selection's row count in Selection mode), so repeated double-clicks fill a
        ' column.
        chkMoveTargetCellDown = WinFormsDialogHelper.CreateCheckBox("单元格下移", targetCtrlX, y + 2, False)
        chkMoveTargetCellDown.AutoSize = True
        chkMoveTargetCellDown.Font = New Font("Microsoft YaHei UI", 9)
        Controls.Add(chkMoveTargetCellDown)

        y += 28

        ' === 模式选择 ===
        Dim lblMode As New Label() With {
            .Text = "交互模式：",
            .Location = New Point(x, y + 4),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(lblMode)

        ' Cell is checked by default to match the initial _mode. LoadSettings later sets all three
        ' radios with _suppressModeChange raised so the mapping dialog does not open during load.
        rbModeCell = New RadioButton() With {
            .Text = "单元格交互",
            .Location = New Point(targetCtrlX, y + 2),
            .AutoSize = True,
            .Checked = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(rbModeCell)
        rbModeSelection = New RadioButton() With {
            .Text = "选区交互",
            .Location = New Point(targetCtrlX + 100, y + 2),
            .AutoSize = True,
            .Checked = False,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(rbModeSelection)
        rbModeMulti = New RadioButton() With {
            .Text = "多列交互（源行 → 目标行）",
            .Location = New Point(targetCtrlX + 190, y + 2),
            .AutoSize = True,
            .Checked = False,
            .Font = New Font("Microsoft YaHei UI", 9),
            .BackColor = Color.Transparent
        }
        Controls.Add(rbModeMulti)

        ' 事件绑定（三个 radio 共用一个处理函数）
        AddHandler rbModeCell.CheckedChanged, AddressOf ModeRadio_CheckedChanged
        AddHandler rbModeSelection.CheckedChanged, AddressOf ModeRadio_CheckedChanged
        AddHandler rbModeMulti.CheckedChanged, AddressOf ModeRadio_CheckedChanged

        y += 28

        ' === 分隔线（浅灰单线，细） ===
        Dim line1 As New Label() With {
            .Location = New Point(x, y),
            .Size = New Size(w - x * 2, 1),
            .BackColor = Color.FromArgb(230, 230, 230),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(line1)

        y += 8

        ' === 状态面板（突出显示，浅灰背景 + 边框） ===
        Dim statusPanel As New Panel() With {
            .Location = New Point(x, y),
            .Size = New Size(w - x * 2, 32),
            .BackColor = Color.FromArgb(248, 248, 248),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        WinFormsDialogHelper.AddFeatureBorder(statusPanel, Color.FromArgb(200, 200, 200))
        lblStatus = New Label() With {
            .Text = "状态：未启动",
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(120, 120, 120),
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold),
            .Padding = New Padding(12, 0, 12, 0),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        statusPanel.Controls.Add(lblStatus)
        Controls.Add(statusPanel)

        y += 38

        ' === 目标单元格状态（突出显示，白色背景 + 边框） ===
        Dim targetPanel As New Panel() With {
            .Location = New Point(x, y),
            .Size = New Size(w - x * 2, 28),
            .BackColor = Color.White,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        WinFormsDialogHelper.AddFeatureBorder(targetPanel, Color.FromArgb(220, 220, 220))
        lblTargetCell = New Label() With {
            .Text = "目标：(请先启动交互)",
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(130, 130, 130),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .AutoEllipsis = True,
            .Padding = New Padding(8, 0, 8, 0),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        targetPanel.Controls.Add(lblTargetCell)
        Controls.Add(targetPanel)

        y += 36

        ' === 列映射快捷按钮 + 摘要（仅多列模式可见） ===
        _btnOpenMapping = WinFormsDialogHelper.CreateSystemButton("列映射设置…", 100, 26)
        _btnOpenMapping.Location = New Point(x, y)
        _btnOpenMapping.Visible = False
        AddHandler _btnOpenMapping.Click, AddressOf BtnOpenMapping_Click
        Controls.Add(_btnOpenMapping)

        _lblMappingSummary = New Label() With {
            .Text = "",
            .Location = New Point(x + 106, y + 4),
            .Size = New Size(w - x * 2 - 106, 20),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Visible = False
        }
        Controls.Add(_lblMappingSummary)

        ' === 交互日志 ===
        _lblLog = New Label() With {
            .Text = "交互日志",
            .Location = New Point(x, y),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .BackColor = Color.Transparent
        }
        Controls.Add(_lblLog)
        _logBaseY = y

        ' 已写入计数（在「交互日志」右侧）
        lblWriteCount = New Label() With {
            .Text = "已写入 0 次",
            .Location = New Point(x + 70, y + 1),
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = Color.FromArgb(160, 160, 160),
            .BackColor = Color.Transparent
        }
        Controls.Add(lblWriteCount)

        y += 22

        ' === 日志列表 ===
        dgvLog = New DataGridView()
        dgvLog.Location = New Point(x, y)
        dgvLog.Size = New Size(w - x * 2, 220)
        dgvLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(dgvLog, DockStyle.None)
        dgvLog.ReadOnly = True
        dgvLog.AllowUserToAddRows = False
        dgvLog.AllowUserToDeleteRows = False
        dgvLog.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgvLog.RowHeadersVisible = False

        ' 手动设置列宽模式，避免 Fill+Fill 挤压隐藏 AutoSize 列（标题截断）
        dgvLog.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        dgvLog.Columns.Add("Time", "时间")
        dgvLog.Columns.Add("Source", "源工作表")
        dgvLog.Columns.Add("SourceCell", "源单元格")
        dgvLog.Columns.Add("Value", "写入值")
        dgvLog.Columns.Add("TargetCell", "目标单元格")
        dgvLog.Columns.Add("Result", "结果")

        ' AutoSize 列根据标题文字自适应，确保头不截断
        dgvLog.Columns("Time").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        dgvLog.Columns("Source").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        dgvLog.Columns("SourceCell").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        dgvLog.Columns("Value").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        dgvLog.Columns("TargetCell").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader

        ' Fill 列自动填充剩余空间
        dgvLog.Columns("Result").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        ' 配置各列填充权重，Result 权重最大
        dgvLog.Columns("Time").FillWeight = 12
        dgvLog.Columns("Source").FillWeight = 16
        dgvLog.Columns("SourceCell").FillWeight = 12
        dgvLog.Columns("Value").FillWeight = 18
        dgvLog.Columns("TargetCell").FillWeight = 14
        dgvLog.Columns("Result").FillWeight = 28

        ' 标题不换行（DisableResizing 会固定总行高，Wrap 会导致 cell 撑高）
        dgvLog.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        dgvLog.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        ' 设置最小列宽，防止极端情况下标题被挤压
        dgvLog.Columns("Time").MinimumWidth = 56
        dgvLog.Columns("Source").MinimumWidth = 90
        dgvLog.Columns("SourceCell").MinimumWidth = 68
        dgvLog.Columns("Value").MinimumWidth = 80
        dgvLog.Columns("TargetCell").MinimumWidth = 110
        dgvLog.Columns("Result").MinimumWidth = 120

        ' Double-clicking a log row reopens the matching Excel cell: the left three columns go to
        ' the source cell, the rest to the target cell.
        AddHandler dgvLog.CellDoubleClick, AddressOf DgvLog_CellDoubleClick

        ' 为日志表格添加操作提示
        Dim logTooltip As ToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()
        logTooltip.SetToolTip(dgvLog, "双击行可跳转到对应 Excel 单元格")

        ' 初始化目标单元格 ToolTip 并存储引用
        _targetCellToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()
        _targetCellToolTip.SetToolTip(lblTargetCell, lblTargetCell.Text)
        _targetSheetToolTip = WinFormsDialogHelper.CreateFeatureCellToolTip()
        _targetSheetToolTip.SetToolTip(cmbTargetSheet, "")

        Controls.Add(dgvLog)

        y += 226

        ' === 事件绑定 ===
        AddHandler btnSetTarget.Click, AddressOf BtnSetTarget_Click
        ' Clearing the log also resets the write counter, so the counter always refers to the
        ' entries the user has kept since the last clear.
        AddHandler btnClear.Click, Sub(s As Object, e As EventArgs)
                                       dgvLog.Rows.Clear()
                                       _writeCount = 0
                                       lblWriteCount.Text = "已写入 0 次"
                                   End Sub
        ' The list is refreshed when the dropdown opens, not on a timer, so workbooks opened after
        ' the dialog appear the next time the user expands it.
        AddHandler cmbTargetSheet.DropDown, AddressOf cmbTargetSheet_DropDown
        AddHandler cmbTargetSheet.SelectedIndexChanged, AddressOf cmbTargetSheet_SelectedIndexChanged

        AddHandler SizeChanged, AddressOf WorksheetInteractionWinFormsDialog_SizeChanged

        ' Applies the default mode layout once the controls exist; LoadSettings calls it again
        ' after it restores the saved mode.
        ApplyModeUi()
    End Sub

    ''' <summary>
    ''' Attaches the Excel application, then fills the workbook list and the target label. It does
    ''' not hook any events; that happens only in StartInteraction.
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        Me._excelApp = app
        LoadWorksheets()
        UpdateTargetCellDisplay()
    End Sub

    ''' <summary>
    ''' Fills the dropdown with names of open workbooks, skipping add-ins, workbooks with no visible
    ''' window, and blank or case-insensitive duplicate names. Selection priority is preserveKey if
    ''' still listed, then the active workbook, then the first item. Any failure leaves whatever was
    ''' added so far, and the Finally block always ends the update and refreshes the tooltip and
    ''' width.
    ''' </summary>
    Private Sub LoadWorksheets(Optional preserveKey As String = Nothing)
        If cmbTargetSheet Is Nothing Then Return
        cmbTargetSheet.BeginUpdate()
        cmbTargetSheet.Items.Clear()
        If _excelApp Is Nothing Then
            cmbTargetSheet.EndUpdate()
            UpdateTargetSheetDropDownUI()
            Return
        End If
        Try
            Dim globalSheets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' 先把“重建下拉前的 Workbook 数量”记下来，便于活动簿前置判断
            _lastWorkbookComCount = GetWorkbookComCount()

            ' 用 COM 直接遍历 Workbooks，避免 VSTO 包装器枚举导致已关闭簿累积
            For Each wb As Excel.Workbook In _excelApp.Workbooks
                If wb Is Nothing Then Continue For

                Dim isAddin As Boolean = False
                ' Each COM property read sits in its own Try so one bad workbook skips or keeps
                ' its default instead of aborting the whole list.
                Try : isAddin = wb.IsAddin : Catch : End Try
                If isAddin Then Continue For

                ' 检查至少有一个可见的应用程序窗口属于此工作簿
                Dim hasVisibleWin As Boolean = False
                Try
                    If wb.Windows IsNot Nothing AndAlso wb.Windows.Count > 0 Then
                        For i As Integer = 1 To wb.Windows.Count
                            Dim w As Excel.Window = Nothing
                            Try : w = wb.Windows(i) : Catch : End Try
                            If w IsNot Nothing Then
                                ' Visibility defaults to True when the Visible read fails, so an
                                ' unreadable window still makes the workbook eligible. A
                                ' single-line If runs both statements after Then, so the loop
                                ' exits on the first visible window.
                                Dim visible As Boolean = True
                                Try : visible = w.Visible : Catch : End Try
                                If visible Then hasVisibleWin = True : Exit For
                            End If
                        Next
                    End If
                Catch
                End Try
                If Not hasVisibleWin Then Continue For

                Dim wbName As String = ""
                Try
                    wbName = wb.Name
                Catch
                    Continue For
                End Try

                ' HashSet.Add returns False for a name already seen, so the case-insensitive set
                ' drops duplicates while keeping first-seen order.
                If Not String.IsNullOrWhiteSpace(wbName) AndAlso globalSheets.Add(wbName) Then
                    cmbTargetSheet.Items.Add(wbName)
                End If
            Next

            Dim selected As Boolean = False
            If Not String.IsNullOrWhiteSpace(preserveKey) Then
                Dim idx As Integer = cmbTargetSheet.Items.IndexOf(preserveKey)
                If idx >= 0 Then
                    cmbTargetSheet.SelectedIndex = idx
                    selected = True
                End If
            End If

            If Not selected AndAlso _excelApp.ActiveWorkbook IsNot Nothing Then
                Dim activeWbName As String = ""
                Try
                    activeWbName = _excelApp.ActiveWorkbook.Name
                Catch
                    activeWbName = ""
                End Try

                If Not String.IsNullOrWhiteSpace(activeWbName) Then
                    Dim idx As Integer = cmbTargetSheet.Items.IndexOf(activeWbName)
                    If idx >= 0 Then
                        cmbTargetSheet.SelectedIndex = idx
                        selected = True
                    End If
                End If
            End If

            ' Reached when neither preserveKey nor the active workbook matched, for example when
            ' the active workbook is hidden or an add-in, so the list never has items with nothing
            ' selected.
            If cmbTargetSheet.SelectedIndex < 0 AndAlso cmbTargetSheet.Items.Count > 0 Then
                cmbTargetSheet.SelectedIndex = 0
            End If

        Catch
        Finally
            cmbTargetSheet.EndUpdate()
            UpdateTargetSheetDropDownUI()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while an interaction is running, which freezes the list during use. It
    ''' preserves the current selection across a rebuild and raises the guard flag so the rebuild
    ''' cannot re-enter this handler.
    ''' </summary>
    Private Sub cmbTargetSheet_DropDown(sender As Object, e As EventArgs)
        If _suppressTargetDropDownRefresh OrElse cmbTargetSheet Is Nothing OrElse _excelApp Is Nothing OrElse _isActive Then Return

        Dim preservedWorkbookName As String = ""
        Try
            If cmbTargetSheet.SelectedItem IsNot Nothing Then
                preservedWorkbookName = cmbTargetSheet.SelectedItem.ToString()
            End If
        Catch
        End Try

        Try
            _suppressTargetDropDownRefresh = True
            If ShouldRefreshTargetWorkbookList() Then
                LoadWorksheets(preservedWorkbookName)
            Else
                UpdateTargetSheetDropDownUI()
            End If
        Catch
        Finally
            _suppressTargetDropDownRefresh = False
        End Try

        ' 延迟到下一轮 UI 消息泵再处理 Z 序，避免 DropDown 首次打开时立刻访问弹出窗口句柄。
        Try
            ' Deferred with BeginInvoke so the window-style call runs after the dropdown has
            ' actually opened, on the next pass of the message loop.
            BeginInvoke(New Action(Sub()
                                       UpdateTargetSheetDropDownUI()
                                       EnsureTargetSheetDropDownTopMost()
                                   End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An empty list always rebuilds. An unreadable count does not, so a failing COM call keeps the
    ''' existing list. Otherwise it rebuilds on any change: last rebuild saw 3 workbooks, the user
    ''' opens one, 4 differs from 3 and the list is reloaded.
    ''' </summary>
    Private Function ShouldRefreshTargetWorkbookList() As Boolean
        If cmbTargetSheet Is Nothing OrElse cmbTargetSheet.Items.Count = 0 Then Return True

        Dim currentCount As Integer = GetWorkbookComCount()
        If currentCount < 0 Then Return False

        Return currentCount <> _lastWorkbookComCount
    End Function

    ''' <summary>
    ''' Returns -1 both when no application is attached and when reading Workbooks.Count throws;
    ''' callers treat -1 as "unknown".
    ''' </summary>
    Private Function GetWorkbookComCount() As Integer
        If _excelApp Is Nothing Then Return -1

        Try
            Return _excelApp.Workbooks.Count
        Catch
            Return -1
        End Try
    End Function

    Private Sub cmbTargetSheet_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateTargetSheetToolTip()
    End Sub

    Private Sub WorksheetInteractionWinFormsDialog_SizeChanged(sender As Object, e As EventArgs)
        UpdateTargetSheetDropDownWidth()
    End Sub

    Private Sub UpdateTargetSheetDropDownUI()
        UpdateTargetSheetToolTip()
        UpdateTargetSheetDropDownWidth()
    End Sub

    Private Sub UpdateTargetSheetToolTip()
        If cmbTargetSheet Is Nothing OrElse _targetSheetToolTip Is Nothing Then Return

        Dim text As String = ""
        Try
            If cmbTargetSheet.SelectedItem IsNot Nothing Then text = cmbTargetSheet.SelectedItem.ToString()
        Catch
        End Try

        Try
            _targetSheetToolTip.SetToolTip(cmbTargetSheet, text)
        Catch
        End Try
    End Sub

    Private Sub UpdateTargetSheetDropDownWidth()
        WinFormsDialogHelper.ApplyFeatureDropDownWindowStyle(cmbTargetSheet, False)
    End Sub

    Private Sub EnsureTargetSheetDropDownTopMost()
        WinFormsDialogHelper.ApplyFeatureDropDownWindowStyle(cmbTargetSheet, False)
    End Sub

    ''' <summary>
    ''' Splits log text of the form "[wb]sheet". For "[Book1.xlsx]Sheet1" the ']' is at index 11,
    ''' wbName is Substring(1, 10) = "Book1.xlsx" and wsName is "Sheet1". It assumes the first
    ''' character is the opening bracket; a ']' at index 0 or 1 means no workbook name and returns
    ''' False.
    ''' </summary>
    Private Function ParseTargetSelection(item As String, ByRef wbName As String, ByRef wsName As String) As Boolean
        wbName = "" : wsName = ""
        If String.IsNullOrEmpty(item) Then Return False
        Dim idx As Integer = item.IndexOf("]"c)
        If idx < 2 Then Return False
        wbName = item.Substring(1, idx - 1)
        wsName = item.Substring(idx + 1)
        Return Not String.IsNullOrEmpty(wbName) AndAlso Not String.IsNullOrEmpty(wsName)
    End Function

    ''' <summary>
    ''' Returns the trimmed dropdown text; False when nothing is selected or the text is blank,
    ''' which BtnSetTarget_Click reports to the user.
    ''' </summary>
    Private Function TryGetSelectedTargetWorkbookName(ByRef workbookName As String) As Boolean
        workbookName = ""
        If cmbTargetSheet Is Nothing OrElse cmbTargetSheet.SelectedItem Is Nothing Then
            Return False
        End If

        Try
            workbookName = cmbTargetSheet.SelectedItem.ToString().Trim()
        Catch
            workbookName = ""
        End Try

        Return Not String.IsNullOrWhiteSpace(workbookName)
    End Function

    ''' <summary>
    ''' Builds the "[wb]sheet" label used in the target display. The argument wins over the stored
    ''' _targetSheetName; with no sheet it returns "[wb]", and with no target workbook it returns an
    ''' empty string.
    ''' </summary>
    Private Function GetTargetDisplayName(Optional fallbackSheetName As String = Nothing) As String
        Dim workbookName As String = If(_targetWorkbookName, "")
        If String.IsNullOrWhiteSpace(workbookName) Then Return ""

        Dim sheetName As String = fallbackSheetName
        If String.IsNullOrWhiteSpace(sheetName) Then sheetName = _targetSheetName
        If String.IsNullOrWhiteSpace(sheetName) Then Return $"[{workbookName}]"

        Return $"[{workbookName}]{sheetName}"
    End Function

    ''' <summary>
    ''' Toggles the interaction. Starting with a different workbook than last time clears the
    ''' recorded target cell, sheet and source name. Restarting with the same workbook keeps the
    ''' recorded cell, so writing resumes where it stopped.
    ''' </summary>
    Private Sub BtnSetTarget_Click(sender As Object, e As EventArgs)
        If _isActive Then
            StopInteraction()
        Else
            Dim selectedWorkbookName As String = ""
            If Not TryGetSelectedTargetWorkbookName(selectedWorkbookName) Then
                MessageBox.Show(Me, "请先选择目标工作簿。", "跨工作簿交互", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If Not String.Equals(_targetWorkbookName, selectedWorkbookName, StringComparison.OrdinalIgnoreCase) Then
                _lastTargetSelection = Nothing
                _targetSheetName = ""
                _sourceWorkbookName = ""
            End If

            _targetWorkbookName = selectedWorkbookName
            StartInteraction()
        End If
    End Sub

    ''' <summary>
    ''' 启动交互：挂接 Excel 事件，记录目标工作簿中当前选中的单元格。重复调用不会重复挂接。
    ''' </summary>
    Private Sub StartInteraction()
        ' Two handlers share SheetSelectionChange: one only refreshes the label, the other records
        ' target and source selections. The _isActive check keeps a second start from attaching
        ' every handler twice.
        If _excelApp Is Nothing Then Return
        If Not _isActive Then
            AddHandler _excelApp.SheetSelectionChange, AddressOf ExcelApp_SheetSelectionChange
            AddHandler _excelApp.SheetSelectionChange, AddressOf OnSheetSelectionChangeForTarget
            AddHandler _excelApp.SheetBeforeDoubleClick, AddressOf ExcelApp_SheetBeforeDoubleClick
            AddHandler _excelApp.SheetActivate, AddressOf OnSheetActivate
            AddHandler _excelApp.WorkbookActivate, AddressOf OnWorkbookActivate
            AddHandler _excelApp.WorkbookBeforeClose, AddressOf ExcelApp_WorkbookBeforeClose
        End If
        _isActive = True
        ' If the target workbook is already active when starting, its current selection becomes
        ' the recorded target at once, with no extra click needed.
        TrackTargetSelection()
        btnSetTarget.Text = "停止交互"
        UpdateInteractionStatus()
        UpdateTargetCellDisplay()
    End Sub

    ''' <summary>
    ''' 停止交互：解除 Excel 事件；记录的目标单元格保留，同一目标再次启动时沿用。
    ''' </summary>
    Private Sub StopInteraction()
        ' Removal runs only when handlers were attached (_isActive), matching the guard in
        ' StartInteraction. Failures are swallowed so the flag, button text and labels are still
        ' reset.
        If _isActive AndAlso _excelApp IsNot Nothing Then
            Try
                RemoveHandler _excelApp.SheetSelectionChange, AddressOf ExcelApp_SheetSelectionChange
                RemoveHandler _excelApp.SheetSelectionChange, AddressOf OnSheetSelectionChangeForTarget
                RemoveHandler _excelApp.SheetBeforeDoubleClick, AddressOf ExcelApp_SheetBeforeDoubleClick
                RemoveHandler _excelApp.SheetActivate, AddressOf OnSheetActivate
                RemoveHandler _excelApp.WorkbookActivate, AddressOf OnWorkbookActivate
                RemoveHandler _excelApp.WorkbookBeforeClose, AddressOf ExcelApp_WorkbookBeforeClose
            Catch
            End Try
        End If
        _isActive = False
        If btnSetTarget IsNot Nothing Then btnSetTarget.Text = "启动交互"
        UpdateInteractionStatus()
        UpdateTargetCellDisplay()
    End Sub

    ''' <summary>
    ''' Excel may raise events off the form's thread, so the refresh is marshalled with BeginInvoke
    ''' when InvokeRequired is set.
    ''' </summary>
    Private Sub ExcelApp_SheetSelectionChange(sh As Object, target As Excel.Range)
        If Not _isActive Then Return
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(AddressOf UpdateTargetCellDisplay))
            Else
                UpdateTargetCellDisplay()
            End If
        Catch
        End Try
    End Sub

    ' 更新 lblTargetCell 的显示内容
    Private Sub UpdateTargetCellDisplay()
        If _excelApp Is Nothing Then
            SetTargetCellDisplay("目标：(无)")
            Return
        End If

        If Not _isActive Then
            SetTargetCellDisplay("目标：(请先启动交互)")
            Return
        End If

        Try
            Dim activeWb As Excel.Workbook = _excelApp.ActiveWorkbook
            If activeWb IsNot Nothing AndAlso String.Equals(activeWb.Name, _targetWorkbookName, StringComparison.OrdinalIgnoreCase) Then
                Dim ws As Excel.Worksheet = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
                Dim wsName As String = ""
                Try
                    If ws IsNot Nothing Then wsName = ws.Name
                Catch
                End Try

                If ws IsNot Nothing Then
                    Dim sel As Excel.Range = TryCast(_excelApp.Selection, Excel.Range)
                    If sel IsNot Nothing Then
                        ' Only the top-left cell of the selection is shown, matching what
                        ' TrackTargetSelection records. A 50-character value shows 40 characters
                        ' plus "..." on the label, while the tooltip carries the full text.
                        Dim addr As String = sel.Cells(1, 1).Address(False, False)
                        Dim val As Object = sel.Cells(1, 1).Value2
                        Dim displayVal As String = If(val Is Nothing, "(空)", val.ToString())
                        Dim truncated As String = displayVal
                        If truncated.Length > 40 Then truncated = truncated.Substring(0, 40) & "..."
                        Dim targetDisplayName = GetTargetDisplayName(wsName)
                        Dim fullText As String = $"目标：{targetDisplayName}!{addr} = {displayVal}"
                        Dim displayText As String = $"目标：{targetDisplayName}!{addr} = {truncated}"
                        SetTargetCellDisplay(displayText, fullText)
                        lblTargetCell.ForeColor = Color.FromArgb(33, 115, 70)
                    Else
                        SetTargetCellDisplay($"目标：{GetTargetDisplayName(wsName)}!(未选择)")
                        lblTargetCell.ForeColor = Color.FromArgb(100, 100, 100)
                    End If
                Else
                    SetTargetCellDisplay($"目标：请切到 {GetTargetDisplayName()} 选择单元格")
                    lblTargetCell.ForeColor = Color.FromArgb(180, 120, 0)
                End If
            Else
                ' When away from the target workbook the label shows the stored reference rather
                ' than the live selection, because that stored cell is what the next double-click
                ' will write to.
                If _lastTargetSelection IsNot Nothing Then
                    Dim addr As String = ""
                    Try : addr = _lastTargetSelection.Address(False, False) : Catch : End Try
                    Dim sheetName As String = ""
                    Dim targetWs As Excel.Worksheet = Nothing
                    Try : targetWs = _lastTargetSelection.Worksheet : Catch : targetWs = Nothing : End Try
                    Try
                        If targetWs IsNot Nothing Then sheetName = targetWs.Name
                    Catch
                    End Try
                    Dim targetDisplayName = GetTargetDisplayName(sheetName)
                    SetTargetCellDisplay($"目标：{targetDisplayName}!{addr}（已记录）")
                    lblTargetCell.ForeColor = Color.FromArgb(33, 115, 70)
                Else
                    SetTargetCellDisplay($"目标：请先切到 {GetTargetDisplayName()} 选择单元格")
                    lblTargetCell.ForeColor = Color.FromArgb(180, 120, 0)
                End If
            End If

        Catch
            SetTargetCellDisplay("目标：(获取失败)")
            lblTargetCell.ForeColor = Color.FromArgb(200, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the label, then the tooltip from fullText when given, or else from the label text.
    ''' Tooltip text is capped at 500 characters plus "...", so a huge cell value cannot produce a
    ''' giant tooltip.
    ''' </summary>
    Private Sub SetTargetCellDisplay(displayText As String, Optional fullText As String = Nothing)
        If lblTargetCell Is Nothing Then Return
        lblTargetCell.Text = displayText
        Try
            If _targetCellToolTip Is Nothing Then Return
            Dim tipText = If(String.IsNullOrEmpty(fullText), displayText, fullText)
            If tipText IsNot Nothing AndAlso tipText.Length > 500 Then tipText = tipText.Substring(0, 500) & "..."
            _targetCellToolTip.SetToolTip(lblTargetCell, tipText)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for writes. Double-clicks in non-worksheet sheets or in the target workbook
    ''' itself are ignored and left to Excel. Otherwise the mode picks the handler, and cancel =
    ''' True stops Excel entering in-cell edit for handled clicks. Cell mode writes the first
    ''' clicked cell into the recorded target after empty-value, workbook, target-cell and
    ''' locked-column checks.
    ''' </summary>
    Private Sub ExcelApp_SheetBeforeDoubleClick(sh As Object, target As Excel.Range, ByRef cancel As Boolean)
        If Not _isActive OrElse _excelApp Is Nothing Then Return

        Try
            Dim sourceWs As Excel.Worksheet = TryCast(sh, Excel.Worksheet)
            If sourceWs Is Nothing Then
                Return
            End If

            Dim sourceSheetName As String = sourceWs.Name
            Dim sourceWbName As String = ""
            Try
                sourceWbName = CStr(sourceWs.Parent.Name)
            Catch
            End Try

            If String.Equals(sourceWbName, _targetWorkbookName, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            ' At this point this returns False only when inactive, which was already ruled out
            ' above, so the call mainly records the source workbook name for the status line.
            If Not EnsureSourceWorkbookContext(sourceWbName) Then Return

            If _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn Then
                cancel = True
                HandleMultiColumnDoubleClick(sourceWs, target, sourceWbName, sourceSheetName)
                Return
            ElseIf _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection Then
                cancel = True
                HandleSelectionDoubleClick(sourceWs, target, sourceWbName, sourceSheetName)
                Return
            End If

            cancel = True

            ' Only the first cell of the double-clicked range is used. The formula text is read
            ' alongside Value2 so formulas are carried over rather than their results.
            Dim sourceCell As Excel.Range = CType(target.Cells(1, 1), Excel.Range)
            Dim sourceValue As Object = sourceCell.Value2
            Dim sourceFormula As String = TryGetCellFormula(sourceCell)
            Dim sourceDisplay As String = GetSourceDisplayText(sourceValue, sourceFormula)
            Dim sourceAddress As String = sourceCell.Address(False, False)

            ' A cell with neither a value nor a formula is logged and skipped, so an accidental
            ' double-click on a blank cell changes nothing.
            If sourceValue Is Nothing AndAlso String.IsNullOrWhiteSpace(sourceFormula) Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, "(空)", "", "源单元格为空，跳过")
                Return
            End If

            Dim targetWb As Excel.Workbook = Nothing
            Try
                ' Indexing Workbooks by a name that is no longer open throws; the Catch leaves
                ' targetWb as Nothing, which is logged below.
                targetWb = _excelApp.Workbooks(_targetWorkbookName)
            Catch
            End Try

            If targetWb Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, sourceDisplay, "", "目标工作簿不存在")
                Return
            End If

            Dim targetCell As Excel.Range = Nothing
            Dim targetWs As Excel.Worksheet = Nothing
            Try
                If _lastTargetSelection IsNot Nothing Then
                    targetCell = _lastTargetSelection
                    Try
                        targetWs = targetCell.Worksheet
                    Catch
                        targetWs = Nothing
                    End Try
                Else
                    AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, sourceDisplay, "", "请先切到目标工作簿选择单元格")
                    Return
                End If
            Catch
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, sourceDisplay, "", "获取目标单元格失败")
                Return
            End Try

            If targetWs Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, sourceDisplay, "", "目标工作表不存在")
                Return
            End If

            Dim targetSheetName As String = ""
            Try
                targetSheetName = targetWs.Name
            Catch
                targetSheetName = _targetSheetName
            End Try

            If String.IsNullOrWhiteSpace(targetSheetName) Then targetSheetName = _targetSheetName

            Dim targetAddress As String = ""
            Try
                targetAddress = targetCell.Address(False, False)
            Catch
            End Try

            ' ---- 锁定列检查 ----
            Try
                ' Writes are blocked when the target cell's column appears in the lock list for
                ' the target sheet. If the lock lookup itself throws, the Catch lets the write
                ' continue.
                Dim lockedCols = 零星工具箱.锁定清单.LockListModule.GetLockedColumns(零星工具箱.锁定清单.LockListModule.MakeSheetKey(targetWs))
                If lockedCols IsNot Nothing AndAlso lockedCols.Contains(targetCell.Column) Then
                    AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, sourceDisplay, $"[{_targetWorkbookName}]{targetSheetName}!{targetAddress}", "目标列已锁定，写入已阻止")
                    MessageBox.Show(Me, $"目标单元格 {targetAddress} 所在列已被「锁定清单」锁定，无法写入。" & vbCrLf & "请先解锁该列后再操作。",
                                    "写入被阻止", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            Catch
            End Try
            ' ---- 锁定列检查结束 ----

            Dim feature As AddInUndoSupport.UndoCaptureContext = Nothing
            Try
                ' The undo capture is opened on the target cell before writing and completed only
                ' after a successful write; if opening it fails, the write still happens without
                ' it.
                feature = AddInUndoSupport.BeginSingleCellFeatureExecution("跨工作簿交互-双击写入", targetCell, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
            Catch
                feature = Nothing
            End Try
            Dim ok As Boolean = False
            Dim write As Boolean = False
            ' ok becomes True only if the delegate actually runs, so a False value afterwards
            ' means nothing was written and the rest of the method is skipped.
            AddInExecutionGuard.RunWithoutUndo("跨工作簿交互-双击写入", Sub()
                                                                          ok = True
                                                                          Dim resultText As String = ""
                                                                          write = TryWriteValueToCell(targetCell, sourceValue, sourceFormula, resultText)
                                                                          If write Then
                                                                              _writeCount += 1
                                                                              Try
                                                                                  If Me.InvokeRequired Then
                                                                                      Me.BeginInvoke(Sub()
                                                                                                         lblWriteCount.Text = $"已写入 {_writeCount} 次"
                                                                                                     End Sub)
                                                                                  Else
                                                                                      lblWriteCount.Text = $"已写入 {_writeCount} 次"
                                                                                  End If
                                                                              Catch
                                                                              End Try
                                                                          End If

                                                                          ' The log shows the formula when there is one,
                                                                          ' otherwise the value, cut to 30 characters plus
                                                                          ' "..." to keep grid rows short.
                                                                          Dim displayVal As String = GetSourceDisplayText(sourceValue, sourceFormula)
                                                                          If displayVal.Length > 30 Then displayVal = displayVal.Substring(0, 30) & "..."
                                                                          AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, displayVal, $"[{_targetWorkbookName}]{targetSheetName}!{targetAddress}", resultText)
                                                                      End Sub)
            If Not ok Then Return
            If write AndAlso feature IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(feature)
                Catch
                End Try
            End If
            ' Moving down only replaces the stored reference when the checkbox is on, so the next
            ' double-click writes one row below.
            If write Then
                MoveTargetSelectionDownIfEnabled(targetWs, targetCell)
            End If
            Try
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New Action(AddressOf UpdateTargetCellDisplay))
                Else
                    UpdateTargetCellDisplay()
                End If
            Catch
            End Try

        Catch ex As Exception
            Try
                AddLogEntry("", "", "", "", $"异常: {ex.Message}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns a trimmed name, or an empty string for a null workbook or a failed COM read, so
    ''' callers can compare without null checks.
    ''' </summary>
    Private Function GetWorkbookName(workbook As Excel.Workbook) As String
        If workbook Is Nothing Then Return ""

        Try
            Return If(workbook.Name, "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Whitespace-only or Nothing never counts as the target, even when _targetWorkbookName itself
    ''' is blank.
    ''' </summary>
    Private Function IsTargetWorkbook(workbookName As String) As Boolean
        Dim normalized As String = If(workbookName, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then Return False
        Return String.Equals(normalized, _targetWorkbookName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns False only when inactive; every other path returns True. As a side effect it stores
    ''' a non-target, non-blank workbook name as the source for the status line, but only after a
    ''' target cell has been recorded, and it redraws the status only when the name changes.
    ''' </summary>
    Private Function EnsureSourceWorkbookContext(workbookName As String) As Boolean
        If Not _isActive Then Return False

        Dim normalized As String = If(workbookName, "").Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return True
        End If

        If IsTargetWorkbook(normalized) Then Return True
        If _lastTargetSelection Is Nothing Then Return True

        If String.IsNullOrWhiteSpace(_sourceWorkbookName) Then
            _sourceWorkbookName = normalized
            UpdateInteractionStatus()
            Return True
        End If

        If String.Equals(_sourceWorkbookName, normalized, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        _sourceWorkbookName = normalized
        UpdateInteractionStatus()
        Return True
    End Function

    ''' <summary>
    ''' Shows "?" for a missing target and "…" until a source workbook has been seen, and tints the
    ''' parent panel green while active.
    ''' </summary>
    Private Sub UpdateInteractionStatus()
        If lblStatus Is Nothing Then Return

        If _isActive Then
            Dim targetText As String = If(String.IsNullOrWhiteSpace(_targetWorkbookName), "?", _targetWorkbookName)
            Dim sourceText As String = If(String.IsNullOrWhiteSpace(_sourceWorkbookName), "…", _sourceWorkbookName)
            lblStatus.Text = $"交互中  目标:{targetText}  来源:{sourceText}"
            lblStatus.ForeColor = Color.FromArgb(33, 115, 70)
            If lblStatus.Parent IsNot Nothing Then
                lblStatus.Parent.BackColor = Color.FromArgb(240, 250, 245)
            End If
        Else
            lblStatus.Text = "已停止"
            lblStatus.ForeColor = Color.FromArgb(120, 120, 120)
            If lblStatus.Parent IsNot Nothing Then
                lblStatus.Parent.BackColor = Color.FromArgb(248, 248, 248)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the target workbook is active. It records the active sheet's name and the
    ''' top-left cell of the selection, so a block selection D4:F9 records D4.
    ''' </summary>
    Private Sub TrackTargetSelection()
        If _excelApp Is Nothing Then Return

        Try
            Dim activeWb As Excel.Workbook = _excelApp.ActiveWorkbook
            If activeWb Is Nothing Then Return
            If Not String.Equals(activeWb.Name, _targetWorkbookName, StringComparison.OrdinalIgnoreCase) Then Return

            Dim ws As Excel.Worksheet = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
            If ws IsNot Nothing Then
                Try
                    _targetSheetName = ws.Name
                Catch
                End Try

                Dim sel As Excel.Range = TryCast(_excelApp.Selection, Excel.Range)
                If sel IsNot Nothing Then
                    _lastTargetSelection = CType(sel.Cells(1, 1), Excel.Range)
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub OnSheetActivate(sh As Object)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf UpdateTargetCellDisplay))
        Else
            UpdateTargetCellDisplay()
        End If
    End Sub

    Private Sub OnWorkbookActivate(wb As Excel.Workbook)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf HandleWorkbookActivate))
        Else
            HandleWorkbookActivate()
        End If
    End Sub

    ''' <summary>
    ''' Selections inside the target workbook update the recorded target. In Selection mode, a
    ''' single-area selection of more than one cell in any other workbook is remembered as the
    ''' candidate source range. CountLarge is read so very large ranges do not overflow. A later
    ''' single-cell click leaves the remembered range in place; ResolveSourceSelection then checks
    ''' whether the double-click falls inside it.
    ''' </summary>
    Private Sub OnSheetSelectionChangeForTarget(sh As Object, target As Excel.Range)
        If target Is Nothing Then Return

        Dim ws As Excel.Worksheet = TryCast(sh, Excel.Worksheet)
        If ws Is Nothing Then Return

        Dim workbookName As String = ""
        Try
            workbookName = GetWorkbookName(TryCast(ws.Parent, Excel.Workbook))
        Catch
        End Try

        If IsTargetWorkbook(workbookName) Then
            TrackTargetSelection()
            Return
        End If

        If _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection Then
            Try
                If target.Areas.Count = 1 AndAlso Convert.ToInt64(target.CountLarge) > 1 Then
                    _lastSourceSelection = target
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returning to the target workbook reselects the recorded cell so the user sees where the next
    ''' write lands; switching elsewhere may record a new source name. The label is refreshed in
    ''' both cases.
    ''' </summary>
    Private Sub HandleWorkbookActivate()
        Dim workbookName As String = ""

        Try
            workbookName = GetWorkbookName(_excelApp.ActiveWorkbook)
        Catch
            workbookName = ""
        End Try

        If IsTargetWorkbook(workbookName) Then
            RestoreTrackedTargetSelection()
        Else
            EnsureSourceWorkbookContext(workbookName)
        End If

        UpdateTargetCellDisplay()
    End Sub

    ''' <summary>
    ''' Activates the recorded cell's sheet before selecting it, since Select fails on an inactive
    ''' sheet. The selection then raises SelectionChange, which records the same cell again.
    ''' </summary>
    Private Sub RestoreTrackedTargetSelection()
        If _lastTargetSelection Is Nothing Then Return

        Try
            Dim targetWs As Excel.Worksheet = _lastTargetSelection.Worksheet
            If targetWs Is Nothing Then Return

            targetWs.Activate()
            _lastTargetSelection.Select()
            _targetSheetName = targetWs.Name
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only when the closing workbook is the target. cancel is left untouched so the close
    ''' goes ahead; each step is wrapped so a failure does not interfere with Excel's close.
    ''' </summary>
    Private Sub ExcelApp_WorkbookBeforeClose(wb As Excel.Workbook, ByRef cancel As Boolean)
        If Not _isActive OrElse _excelApp Is Nothing Then Return

        Dim closingName As String = ""
        Try
            closingName = wb.Name
        Catch
        End Try

        If Not String.IsNullOrWhiteSpace(closingName) AndAlso String.Equals(closingName, _targetWorkbookName, StringComparison.OrdinalIgnoreCase) Then

            ' 先停止交互（此时 Workbooks 还包含即将关闭的簿）
            Try : StopInteraction() : Catch : End Try

            ' 刷新下拉列表
            Try : LoadWorksheets() : Catch : End Try

            ' 自动停止提示
            Try
                MessageBox.Show(Me, "目标工作簿已关闭，已自动停止交互。", "跨工作簿交互", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Value2 returns numbers and dates as Double, so that case is checked first; other numeric
    ''' types are converted. Anything else goes through Double.TryParse on its trimmed text under
    ''' the current culture, so "12.5 " counts as 12.5 while a Boolean's "True" does not. Nothing
    ''' returns False with result 0.
    ''' </summary>
    Private Function IsNumericValue(value As Object, ByRef result As Double) As Boolean
        If value Is Nothing Then
            result = 0
            Return False
        End If

        If TypeOf value Is Double Then
            result = CDbl(value)
            Return True
        End If

        If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
            result = Convert.ToDouble(value)
            Return True
        End If

        Return Double.TryParse(value.ToString().Trim(), result)
    End Function

    ''' <summary>
    ''' The clicked column picks the direction. Target text such as "[Book2.xlsx]Sheet1!B7" is split
    ''' at the first '!' into the "[wb]sheet" part and the address. The workbook must still be open
    ''' and the sheet must exist; otherwise the click is ignored.
    ''' </summary>
    Private Sub DgvLog_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse _excelApp Is Nothing Then Return
        Try
            ' 根据双击单元格所在列，选择跳转方向
            Dim row As DataGridViewRow = dgvLog.Rows(e.RowIndex)
            Dim wbName As String = ""
            Dim wsName As String = ""
            Dim targetCellRef As String = ""

            If e.ColumnIndex >= 0 AndAlso e.ColumnIndex <= 2 Then
                ' 双击左半部（0=时间 1=源工作表 2=源单元格）→ 跳回源工作簿
                Dim sourceText As String = If(row.Cells("Source").Value?.ToString(), "")
                targetCellRef = If(row.Cells("SourceCell").Value?.ToString(), "")
                If Not ParseTargetSelection(sourceText, wbName, wsName) OrElse String.IsNullOrEmpty(targetCellRef) Then
                    Return
                End If
            Else
                ' 双击右半部（3=写入值 4=目标单元格 5=结果）→ 跳回目标工作簿
                Dim targetText As String = If(row.Cells("TargetCell").Value?.ToString(), "")
                If String.IsNullOrEmpty(targetText) Then Return
                Dim refIdx As Integer = targetText.IndexOf("!"c)
                If refIdx < 1 Then Return
                Dim infoPart As String = targetText.Substring(0, refIdx)
                targetCellRef = targetText.Substring(refIdx + 1)
                If Not ParseTargetSelection(infoPart, wbName, wsName) OrElse String.IsNullOrEmpty(targetCellRef) Then
                    Return
                End If
            End If

            Dim wb As Excel.Workbook = Nothing
            Try
                wb = _excelApp.Workbooks(wbName)
            Catch
            End Try
            If wb Is Nothing Then Return

            Dim targetWs As Excel.Worksheet = Nothing
            Try
                targetWs = TryCast(wb.Worksheets(wsName), Excel.Worksheet)
            Catch
            End Try
            If targetWs Is Nothing Then Return

            targetWs.Activate()

            Dim targetCell As Excel.Range = Nothing
            Try
                targetCell = targetWs.Range(targetCellRef)
            Catch
            End Try

            If targetCell IsNot Nothing Then
                Try
                    Dim win As Excel.Window = Nothing
                    Try : win = _excelApp.ActiveWindow : Catch : End Try
                    If win IsNot Nothing Then
                        Dim vr As Excel.Range = Nothing
                        Try : vr = win.VisibleRange : Catch : End Try
                        If vr IsNot Nothing Then
                            Dim rC As Integer = 0
                            Dim cC As Integer = 0
                            Try : rC = vr.Rows.Count : Catch : End Try
                            Try : cC = vr.Columns.Count : Catch : End Try
                            ' Centers the cell by scrolling back about half a window: with 30
                            ' visible rows and target row 100, dr = 14 and ScrollRow = 86. Row and
                            ' column are kept at 1 or more near the sheet's top-left edge.
                            Dim dr As Integer = Math.Max(0, rC \ 2 - 1)
                            Dim dc As Integer = Math.Max(0, cC \ 2 - 1)
                            Dim tr As Integer = Math.Max(1, targetCell.Row - dr)
                            Dim tc As Integer = Math.Max(1, targetCell.Column - dc)
                            Try : win.ScrollRow = tr : Catch : End Try
                            Try : win.ScrollColumn = tc : Catch : End Try
                        End If
                    End If
                Catch
                End Try
                targetCell.Select()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Can be called from any thread; it re-posts itself with BeginInvoke when off the UI thread.
    ''' The newest row is inserted at the top, and the oldest (last) row is removed once the count
    ''' passes 500, so the grid holds at most 500 rows.
    ''' </summary>
    Private Sub AddLogEntry(sourceSheet As String, sourceCell As String, value As String, targetCell As String, result As String)
        Try
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Of String, String, String, String, String)(AddressOf AddLogEntry), New Object() {sourceSheet, sourceCell, value, targetCell, result})
                Return
            End If
            Dim nowText As String = DateTime.Now.ToString("HH:mm:ss")
            dgvLog.Rows.Insert(0, New Object() {nowText, sourceSheet, sourceCell, value, targetCell, result})
            If dgvLog.Rows.Count > 500 Then
                dgvLog.Rows.RemoveAt(dgvLog.Rows.Count - 1)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Settings are saved before the interaction is stopped so the current connector, checkbox,
    ''' mode and mappings persist, and Excel handlers are detached so they cannot reach a closed
    ''' form.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        SaveSettings()
        If _isActive Then
            StopInteraction()
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Function GetStringConnector() As String
        If txtStringConnector Is Nothing Then Return "+"
        Dim text As String = txtStringConnector.Text
        If String.IsNullOrEmpty(text) Then Return "+"
        Return text
    End Function

    ''' <summary>
    ''' A missing settings object leaves the control defaults. An undefined stored mode falls back
    ''' to Cell, and a null mapping list becomes an empty list so later loops never see Nothing.
    ''' Radio changes run with _suppressModeChange raised so loading does not open the mapping
    ''' dialog.
    ''' </summary>
    Private Sub LoadSettings()
        Dim settings As 工作表工具.跨工作簿交互.WorksheetInteractionSettings = 工作表工具.跨工作簿交互.WorksheetInteractionSettingsStore.Load()
        If settings IsNot Nothing Then
            txtStringConnector.Text = settings.StringConnector
            If chkMoveTargetCellDown IsNot Nothing Then
                chkMoveTargetCellDown.Checked = settings.MoveTargetCellDownAfterWrite
            End If
            _suppressModeChange = True
            Try
                _mode = settings.Mode
                If Not [Enum].IsDefined(GetType(工作表工具.跨工作簿交互.WorksheetInteractionMode), _mode) Then
                    _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Cell
                End If
                If rbModeCell IsNot Nothing AndAlso rbModeSelection IsNot Nothing AndAlso rbModeMulti IsNot Nothing Then
                    rbModeCell.Checked = (_mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Cell)
                    rbModeSelection.Checked = (_mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection)
                    rbModeMulti.Checked = (_mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn)
                End If
            Finally
                _suppressModeChange = False
            End Try
            _columnMappings = If(settings.ColumnMappings, New List(Of 工作表工具.跨工作簿交互.ColumnMappingRow))

            ApplyModeUi()
        End If
    End Sub

    ''' <summary>
    ''' The mapping list is passed by reference into the settings object that is saved, and the
    ''' connector goes through GetStringConnector so an empty box saves as "+".
    ''' </summary>
    Private Sub SaveSettings()
        Dim settings As New 工作表工具.跨工作簿交互.WorksheetInteractionSettings() With {
            .StringConnector = GetStringConnector(),
            .MoveTargetCellDownAfterWrite = (chkMoveTargetCellDown IsNot Nothing AndAlso chkMoveTargetCellDown.Checked),
            .Mode = _mode,
            .ColumnMappings = _columnMappings
        }
        工作表工具.跨工作簿交互.WorksheetInteractionSettingsStore.Save(settings)
    End Sub

    ''' <summary>
    ''' Reads letters as base-26 digits with A = 1: "AB" gives 1 * 26 + 2 = 28. Blank input, or any
    ''' character outside A to Z after trimming and upper-casing, gives 0, which callers treat as an
    ''' invalid column.
    ''' </summary>
    Private Shared Function ColumnLetterToIndex(letters As String) As Integer
        If String.IsNullOrWhiteSpace(letters) Then Return 0
        Dim s As String = letters.Trim().ToUpperInvariant()
        Dim total As Integer = 0
        For Each ch As Char In s
            If ch < "A"c OrElse ch > "Z"c Then Return 0
            total = total * 26 + (Asc(ch) - Asc("A"c) + 1)
        Next
        Return total
    End Function

    ' ========== 模式切换 ==========

    Private Sub ModeRadio_CheckedChanged(sender As Object, e As EventArgs)
        If _suppressModeChange Then Return
        Dim prevMode = _mode
        If rbModeMulti IsNot Nothing AndAlso rbModeMulti.Checked Then
            _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn
        ElseIf rbModeSelection IsNot Nothing AndAlso rbModeSelection.Checked Then
            _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection
        Else
            _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.Cell
        End If
        ' A remembered source range is only meaningful in Selection mode, so it is dropped on any
        ' other mode and a stale range cannot be reused after switching back.
        If _mode <> 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection Then _lastSourceSelection = Nothing
        ApplyModeUi()
        If _mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn AndAlso prevMode <> 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn Then
            OpenMappingDialog()
        End If
    End Sub

    ''' <summary>
    ''' Shows the mapping controls only in MultiColumn mode and moves the log caption and grid down
    ''' 30px to make room, keeping the grid's bottom edge where it is. Example: caption base Y gives
    ''' grid top Y + 22; in MultiColumn it becomes Y + 52 and the height shrinks by 30, never below
    ''' 80. The hint banner is rewritten for the mode.
    ''' </summary>
    Private Sub ApplyModeUi()
        If _lblLog Is Nothing OrElse dgvLog Is Nothing Then Return

        Dim isMulti As Boolean = (_mode = 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn)

        ' ---- 映射快捷按钮 + 摘要显隐 ----
        If _btnOpenMapping IsNot Nothing Then
            _btnOpenMapping.Visible = isMulti
        End If
        If _lblMappingSummary IsNot Nothing Then
            _lblMappingSummary.Visible = isMulti
            If isMulti Then UpdateMappingSummary()
        End If

        ' ---- 多列模式下日志/网格下沉，为映射按钮留出位置 ----
        Dim logShiftY As Integer = 30

        Dim shift As Integer = If(isMulti, logShiftY, 0)
        Dim logY As Integer = _logBaseY + shift
        _lblLog.Top = logY
        If lblWriteCount IsNot Nothing Then lblWriteCount.Top = logY + 1

        ' 日志几乎紧贴「交互日志」标题行（间距 22px）
        Dim dgvY As Integer = logY + 22
        Dim bottomAnchor As Integer = dgvLog.Top + dgvLog.Height
        Dim gridH As Integer = Math.Max(80, bottomAnchor - dgvY)
        dgvLog.Top = dgvY
        dgvLog.Height = gridH

        ' ---- 更新顶部使用说明提示 ----
        If lblHint IsNot Nothing Then
            Select Case _mode
                Case 工作表工具.跨工作簿交互.WorksheetInteractionMode.MultiColumn
                    lblHint.Text = "选择目标工作簿 → 启动交互 → 在目标簿选单元格 → 回源簿双击行" & ControlChars.CrLf & "按列映射写入 | 空白跳过 | 仅跨工作簿"
                Case 工作表工具.跨工作簿交互.WorksheetInteractionMode.Selection
                    lblHint.Text = "选择目标工作簿 → 启动交互 → 在目标簿选起点 → 回源簿框选后双击选区" & ControlChars.CrLf & "保留行列形状 | 空白跳过 | 仅跨工作簿"
                Case Else
                    lblHint.Text = "选择目标工作簿 → 启动交互 → 切到目标簿选单元格 → 回源簿双击写入" & ControlChars.CrLf & "数值累加 | 文字拼接 | 仅跨工作簿"
            End Select
        End If
    End Sub

    Private Sub BtnOpenMapping_Click(sender As Object, e As EventArgs)
        OpenMappingDialog()
    End Sub

    ''' <summary>
    ''' Only OK with a non-null result replaces the mapping list, which is then saved at once, so a
    ''' crash before the form closes does not lose edited mappings. Cancel leaves the current list
    ''' untouched.
    ''' </summary>
    Private Sub OpenMappingDialog()
        Using dlg As New WorksheetInteractionMappingDialog(_columnMappings)
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.ResultMappings IsNot Nothing Then
                _columnMappings = dlg.ResultMappings
                UpdateMappingSummary()
                SaveSettings()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shows up to four valid enabled pairs, then a count of the rest: six valid pairs display the
    ''' first four and " +2条". A non-empty list with none enabled shows its total and "0 条启用".
    ''' </summary>
    Private Sub UpdateMappingSummary()
        If _lblMappingSummary Is Nothing Then Return
        If _columnMappings Is Nothing OrElse _columnMappings.Count = 0 Then
            _lblMappingSummary.Text = "（未配置映射）"
            Return
        End If

        Dim enabledCount As Integer = 0
        Dim pairs As New List(Of String)()
        For Each m In _columnMappings
            If m IsNot Nothing AndAlso m.Enabled AndAlso Not String.IsNullOrWhiteSpace(m.SourceColumn) AndAlso Not String.IsNullOrWhiteSpace(m.TargetColumn) Then
                enabledCount += 1
                If pairs.Count < 4 Then
                    pairs.Add($"{m.SourceColumn}→{m.TargetColumn}")
                End If
            End If
        Next

        If enabledCount = 0 Then
            _lblMappingSummary.Text = $"共 {_columnMappings.Count} 条（0 条启用）"
        Else
            Dim summary As String = String.Join("  ", pairs)
            Dim extra As String = If(enabledCount > 4, $" +{enabledCount - 4}条", "")
            _lblMappingSummary.Text = summary & extra
        End If
    End Sub

    ' ========== 选区交互处理 ==========
    ' 从目标起点开始，按源选区的行列形状写入：
    '   双击时用"目标起点 + 源选区大小"作为写入范围，绝不自动扩展。
    '   用户必须自行选好目标起点。

    Private Sub HandleSelectionDoubleClick(sourceWs As Excel.Worksheet, clickedCell As Excel.Range, sourceWbName As String, sourceSheetName As String)
        Try
            Dim sourceRange As Excel.Range = ResolveSourceSelection(sourceWs, clickedCell)
            If sourceRange Is Nothing Then
                Return
            End If

            Dim sourceAddress As String = ""
            Try
                sourceAddress = sourceRange.Address(False, False)
            Catch
            End Try

            If _lastTargetSelection Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, "", "", "请先切到目标工作簿选择目标起点")
                Return
            End If

            Dim targetStart As Excel.Range = Nothing
            Dim targetWs As Excel.Worksheet = Nothing
            Try
                targetStart = CType(_lastTargetSelection.Cells(1, 1), Excel.Range)
                targetWs = targetStart.Worksheet
            Catch
            End Try

            If targetStart Is Nothing OrElse targetWs Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, "", "", "目标工作表不存在")
                Return
            End If

            Dim srcRows As Integer = sourceRange.Rows.Count
            Dim srcCols As Integer = sourceRange.Columns.Count
            Dim endRow As Long = CLng(targetStart.Row) + CLng(srcRows) - 1
            Dim endCol As Long = CLng(targetStart.Column) + CLng(srcCols) - 1

            If endRow > targetWs.Rows.Count OrElse endCol > targetWs.Columns.Count Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, $"{srcRows}行×{srcCols}列", "", "从当前目标起点写入将超出工作表边界")
                Return
            End If

            Dim targetSheetName As String = ""
            Try
                targetSheetName = targetWs.Name
            Catch
                targetSheetName = _targetSheetName
            End Try

            Dim targetRange As Excel.Range = Nothing
            Dim targetAddress As String = ""
            Try
                Dim bottomCell As Excel.Range = TryCast(targetWs.Cells(CInt(endRow), CInt(endCol)), Excel.Range)
                targetRange = targetWs.Range(targetStart, bottomCell)
                targetAddress = targetRange.Address(False, False)
            Catch
            End Try

            If targetRange Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, "", "", "无法建立目标选区")
                Return
            End If

            ' ---- 锁定列检查 ----
            Try
                ' Every target column the block covers is checked; any locked column blocks the
                ' whole write and lists the locked column letters.
                Dim lockedCols = 零星工具箱.锁定清单.LockListModule.GetLockedColumns(零星工具箱.锁定清单.LockListModule.MakeSheetKey(targetWs))
                If lockedCols IsNot Nothing Then
                    Dim blockedLetters As New List(Of String)()
                    For c As Integer = 0 To srcCols - 1
                        Dim colIdx As Integer = targetStart.Column + c
                        If lockedCols.Contains(colIdx) Then
                            blockedLetters.Add(ColumnIndexToLetter(colIdx))
                        End If
                    Next
                    If blockedLetters.Count > 0 Then
                        Dim sp As String = String.Join(",", blockedLetters)
                        AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, $"{srcRows}行×{srcCols}列", $"[{_targetWorkbookName}]{targetSheetName}!{targetAddress}", $"目标列 {sp} 已锁定，写入已阻止")
                        MessageBox.Show(Me, $"目标列 {sp} 已被「锁定清单」锁定，无法写入。" & vbCrLf & "请先解锁后再操作。",
                                        "写入被阻止", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End If
            Catch
            End Try
            ' ---- 锁定列检查结束 ----

            Dim targetCells As New List(Of Excel.Range)
            ' The full target block is passed to the undo capture, including cells that will be
            ' skipped because their source is empty.
            For r As Integer = 0 To srcRows - 1
                For c As Integer = 0 To srcCols - 1
                    Dim cell As Excel.Range = TryCast(targetWs.Cells(targetStart.Row + r, targetStart.Column + c), Excel.Range)
                    If cell IsNot Nothing Then targetCells.Add(cell)
                Next
            Next

            Dim feature As AddInUndoSupport.UndoCaptureContext = Nothing
            Try
                feature = AddInUndoSupport.BeginRangeFeatureExecutionWithoutCellLimit("跨工作簿交互-选区写入", targetCells, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
            Catch
                feature = Nothing
            End Try

            Dim totalNonEmpty As Integer = 0
            Dim writeTotal As Integer = 0
            Dim writeFailed As Integer = 0
            Dim ok As Boolean = False
            AddInExecutionGuard.RunWithoutUndo("跨工作簿交互-选区双击写入", Sub()
                                                                                 ok = True
                                                                                 ' Cells map by offset: source (r+1, c+1) goes to
                                                                                 ' target row start+r and column start+c. Empty
                                                                                 ' source cells are skipped and leave the matching
                                                                                 ' target cell unchanged; each non-empty cell is
                                                                                 ' counted as written or failed.
                                                                                 For r As Integer = 0 To srcRows - 1
                                                                                     For c As Integer = 0 To srcCols - 1
                                                                                         Dim srcCell As Excel.Range = TryCast(sourceRange.Cells(r + 1, c + 1), Excel.Range)
                                                                                         Dim tgtCell As Excel.Range = TryCast(targetWs.Cells(targetStart.Row + r, targetStart.Column + c), Excel.Range)
                                                                                         Dim srcValue As Object = Nothing
                                                                                         Dim srcFormula As String = ""
                                                                                         Try : srcValue = srcCell.Value2 : Catch : End Try
                                                                                         srcFormula = TryGetCellFormula(srcCell)
                                                                                         If srcValue IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(srcFormula) Then
                                                                                             totalNonEmpty += 1
                                                                                             Dim resultText As String = ""
                                                                                             If TryWriteValueToCell(tgtCell, srcValue, srcFormula, resultText) Then
                                                                                                 writeTotal += 1
                                                                                             Else
                                                                                                 writeFailed += 1
                                                                                             End If
                                                                                         End If
                                                                                     Next
                                                                                 Next
                                                                             End Sub)
            If Not ok Then Return
            If writeTotal > 0 AndAlso feature IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(feature)
                Catch
                End Try
            End If

            ' The summary separates an all-empty source, a fully successful write and a partial
            ' failure, so the single log line says whether anything needs redoing.
            Dim resultSummary As String
            If totalNonEmpty = 0 Then
                resultSummary = "源选区全部为空，已跳过"
            ElseIf writeFailed = 0 Then
                resultSummary = $"成功写入 {writeTotal} 个单元格"
            Else
                resultSummary = $"成功 {writeTotal} 个，失败 {writeFailed} 个"
            End If

            AddLogEntry($"[{sourceWbName}]{sourceSheetName}", sourceAddress, $"{srcRows}行×{srcCols}列，{totalNonEmpty}个非空", $"[{_targetWorkbookName}]{targetSheetName}!{targetAddress}", resultSummary)

            If writeTotal > 0 Then
                _writeCount += 1
                lblWriteCount.Text = $"已写入 {_writeCount} 次"
                ' Advances by the block's row count: a 3-row block written at row 5 moves the
                ' recorded target to row 8, directly below the block.
                MoveTargetSelectionDownIfEnabled(targetWs, targetStart, srcRows)
            End If
            UpdateTargetCellDisplay()
        Catch ex As Exception
            Try
                AddLogEntry("", "", "", "", $"选区写入异常: {ex.Message}")
            Catch
            End Try
        End Try
    End Sub

    ' 解析选区交互的真实源范围
    ' 如果双击落在上一步记录的源选区中，优先使用它；否则才使用双击单元格。
    Private Function ResolveSourceSelection(sourceWs As Excel.Worksheet, clickedCell As Excel.Range) As Excel.Range
        If sourceWs Is Nothing OrElse clickedCell Is Nothing Then Return Nothing

        Dim lastSelection As Excel.Range = _lastSourceSelection
        If lastSelection IsNot Nothing Then
            Try
                Dim lastWs As Excel.Worksheet = lastSelection.Worksheet
                Dim sameSheet As Boolean = lastWs IsNot Nothing AndAlso
                    String.Equals(lastWs.Name, sourceWs.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(GetWorkbookName(TryCast(lastWs.Parent, Excel.Workbook)),
                                   GetWorkbookName(TryCast(sourceWs.Parent, Excel.Workbook)), StringComparison.OrdinalIgnoreCase)


                ' 双击单元格是否落在上一步源范围内（包含边界）
                Dim dr As Long = clickedCell.Row
                Dim dc As Long = clickedCell.Column
                Dim inRange As Boolean = (dr >= lastSelection.Row AndAlso dr < lastSelection.Row + lastSelection.Rows.Count AndAlso
                                          dc >= lastSelection.Column AndAlso dc < lastSelection.Column + lastSelection.Columns.Count)

                If sameSheet AndAlso lastSelection.Areas.Count = 1 AndAlso inRange Then
                    Return lastSelection
                End If
            Catch
            End Try
        End If

        ' 上一步不是源范围选择时，降级为只处理双击单元格。
        Return CType(clickedCell.Cells(1, 1), Excel.Range)
    End Function

    ''' <summary>
    ''' Inverse of ColumnLetterToIndex: subtracting 1 before each mod 26 gives A to Z digits with no
    ''' zero. For 28: col 27 gives 'B', then col 1 becomes 0 and gives 'A', yielding "AB". Values
    ''' below 1 return an empty string.
    ''' </summary>
    Private Shared Function ColumnIndexToLetter(columnIndex As Integer) As String
        If columnIndex < 1 Then Return ""
        Dim s As String = ""
        Dim col = columnIndex
        While col > 0
            col -= 1
            s = ChrW(AscW("A"c) + (col Mod 26)) & s
            col \= 26
        End While
        Return s
    End Function

    ' ========== 多列交互处理 ==========

    Private Sub HandleMultiColumnDoubleClick(sourceWs As Excel.Worksheet, target As Excel.Range, sourceWbName As String, sourceSheetName As String)
        Try
            ' --- 定位目标单元格 ---
            If _lastTargetSelection Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", "", "", "", "请先切到目标工作簿选择目标单元格")
                Return
            End If

            Dim targetWs As Excel.Worksheet = Nothing
            Try
                targetWs = _lastTargetSelection.Worksheet
            Catch
            End Try
            If targetWs Is Nothing Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", "", "", "", "目标工作表不存在")
                Return
            End If

            Dim targetSheetName As String = ""
            Try : targetSheetName = targetWs.Name : Catch : End Try
            If String.IsNullOrWhiteSpace(targetSheetName) Then targetSheetName = _targetSheetName

            Dim targetRow As Integer = 0
            Try : targetRow = target.Row : Catch : End Try
            Dim targetCellRow As Integer = 0
            Try : targetCellRow = _lastTargetSelection.Row : Catch : End Try
            If targetRow < 1 OrElse targetCellRow < 1 Then Return

            ' --- 已启用映射 ---
            Dim activeMappings As New List(Of 工作表工具.跨工作簿交互.ColumnMappingRow)()
            ' A mapping counts only when enabled and both letters parse to a column. Two mappings
            ' into the same target column both run in order, so the second adds to or joins onto
            ' the first's result.
            For Each m In _columnMappings
                If m IsNot Nothing AndAlso m.Enabled AndAlso ColumnLetterToIndex(m.SourceColumn) > 0 AndAlso ColumnLetterToIndex(m.TargetColumn) > 0 Then
                    activeMappings.Add(m)
                End If
            Next
            If activeMappings.Count = 0 Then
                AddLogEntry($"[{sourceWbName}]{sourceSheetName}", "", "", "", "未配置任何启用的列映射，已忽略")
                Return
            End If

            ' ---- 锁定列检查：涉及锁定列则阻止 ----
            Try
                Dim lockedCols = 零星工具箱.锁定清单.LockListModule.GetLockedColumns(零星工具箱.锁定清单.LockListModule.MakeSheetKey(targetWs))
                If lockedCols IsNot Nothing Then
                    Dim blockedTargetLetters As New List(Of String)()
                    For Each m In activeMappings
                        Dim tgtIdx As Integer = ColumnLetterToIndex(m.TargetColumn)
                        If lockedCols.Contains(tgtIdx) Then blockedTargetLetters.Add(m.TargetColumn)
                    Next
                    If blockedTargetLetters.Count > 0 Then
                        AddLogEntry($"[{sourceWbName}]{sourceSheetName}", "", "", $"[{_targetWorkbookName}]{targetSheetName}!{targetCellRow}", $"目标列 {String.Join(",", blockedTargetLetters)} 已锁定，写入已阻止")
                        MessageBox.Show(Me, $"目标列 {String.Join(",", blockedTargetLetters)} 已被「锁定清单」锁定，无法写入。" & vbCrLf & "请先解锁后再操作。",
                                        "写入被阻止", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End If
            Catch
            End Try
            ' ---- 锁定列检查结束 ----

            ' --- 写入 ---
            Dim targetCells As New List(Of Excel.Range)
            For Each m In activeMappings
                Dim tgtIdx As Integer = ColumnLetterToIndex(m.TargetColumn)
                Dim tgtC As Excel.Range = Nothing
                Try
                    tgtC = TryCast(targetWs.Cells(targetCellRow, tgtIdx), Excel.Range)
                Catch
                End Try
                If tgtC IsNot Nothing Then targetCells.Add(tgtC)
            Next
            Dim feature As AddInUndoSupport.UndoCaptureContext = Nothing
            Try
                feature = AddInUndoSupport.BeginRangeFeatureExecutionWithoutCellLimit("跨工作簿交互-多列写入", targetCells, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)
            Catch
                feature = Nothing
            End Try

            Dim writeTotal As Integer = 0
            Dim ok As Boolean = False
            AddInExecutionGuard.RunWithoutUndo("跨工作簿交互-多列双击写入", Sub()
                                                                                ok = True
                                                                                For Each m In activeMappings
                                                                                    Dim srcIdx As Integer = ColumnLetterToIndex(m.SourceColumn)
                                                                                    Dim tgtIdx As Integer = ColumnLetterToIndex(m.TargetColumn)

                                                                                    Dim srcCell As Excel.Range = Nothing
                                                                                    Dim tgtCell As Excel.Range = Nothing
                                                                                    Try : srcCell = TryCast(sourceWs.Cells(targetRow, srcIdx), Excel.Range) : Catch : End Try
                                                                                    Try : tgtCell = TryCast(targetWs.Cells(targetCellRow, tgtIdx), Excel.Range) : Catch : End Try

                                                                                    Dim srcAddress As String = ""
                                                                                    Dim tgtAddress As String = ""
                                                                                    Try : srcAddress = srcCell.Address(False, False) : Catch : End Try
                                                                                    Try : tgtAddress = tgtCell.Address(False, False) : Catch : End Try

                                                                                    Dim srcValue As Object = Nothing
                                                                                    Dim srcFormula As String = ""
                                                                                    If srcCell IsNot Nothing Then
                                                                                        Try : srcValue = srcCell.Value2 : Catch : End Try
                                                                                        srcFormula = TryGetCellFormula(srcCell)
                                                                                    End If

                                                                                    Dim srcDisplay As String = GetSourceDisplayText(srcValue, srcFormula)
                                                                                    If srcDisplay.Length > 30 Then srcDisplay = srcDisplay.Substring(0, 30) & "..."

                                                                                    ' Each mapping logs its own row, so skipped empty
                                                                                    ' sources and unavailable target cells appear beside
                                                                                    ' the successful writes.
                                                                                    If srcValue Is Nothing AndAlso String.IsNullOrWhiteSpace(srcFormula) Then
                                                                                        AddLogEntry($"[{sourceWbName}]{sourceSheetName}", srcAddress, "(空)", $"[{_targetWorkbookName}]{targetSheetName}!{tgtAddress}", "源为空，跳过")
                                                                                        Continue For
                                                                                    End If

                                                                                    If tgtCell Is Nothing Then
                                                                                        AddLogEntry($"[{sourceWbName}]{sourceSheetName}", srcAddress, srcDisplay, $"[{_targetWorkbookName}]{targetSheetName}!{tgtAddress}", "目标单元格不可用")
                                                                                        Continue For
                                                                                    End If

                                                                                    Dim resultText As String = ""
                                                                                    Dim write As Boolean = TryWriteValueToCell(tgtCell, srcValue, srcFormula, resultText)
                                                                                    AddLogEntry($"[{sourceWbName}]{sourceSheetName}", srcAddress, srcDisplay, $"[{_targetWorkbookName}]{targetSheetName}!{tgtAddress}", resultText)
                                                                                    If write Then writeTotal += 1
                                                                                Next
                                                                            End Sub)
            If Not ok Then Return
            If writeTotal > 0 AndAlso feature IsNot Nothing Then
                Try
                    AddInUndoSupport.CompleteFeatureExecution(feature)
                Catch
                End Try
            End If
            If writeTotal > 0 Then
                _writeCount += 1
                Try
                    If Me.InvokeRequired Then
                        Me.BeginInvoke(Sub() lblWriteCount.Text = $"已写入 {_writeCount} 次")
                    Else
                        lblWriteCount.Text = $"已写入 {_writeCount} 次"
                    End If
                Catch
                End Try
                ' Moves down by one row from the recorded target, keeping its column, so the next
                ' source row lands on the next target row.
                MoveTargetSelectionDownIfEnabled(targetWs, _lastTargetSelection)
            End If
            Try
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New Action(AddressOf UpdateTargetCellDisplay))
                Else
                    UpdateTargetCellDisplay()
                End If
            Catch
            End Try

        Catch ex As Exception
            Try
                AddLogEntry("", "", "", "", $"多列写入异常: {ex.Message}")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the stored reference and does not select anything in Excel; the target
    ''' workbook's selection changes when it is reactivated. The offset is at least 1, and no move
    ''' happens when it would pass the sheet's last row.
    ''' </summary>
    Private Sub MoveTargetSelectionDownIfEnabled(targetWs As Excel.Worksheet, currentTarget As Excel.Range, Optional rowOffset As Integer = 1)
        If chkMoveTargetCellDown Is Nothing OrElse Not chkMoveTargetCellDown.Checked OrElse targetWs Is Nothing OrElse currentTarget Is Nothing Then
            Return
        End If

        Try
            Dim offset As Integer = Math.Max(1, rowOffset)
            If CLng(currentTarget.Row) + CLng(offset) > targetWs.Rows.Count Then Return
            _lastTargetSelection = currentTarget.Offset(offset, 0)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Empty target (Nothing or whitespace text): the source formula or value is written directly.
    ''' Both numeric: target 10 plus source 5 becomes "=10+5", and target "=A1*2" plus source "=B3"
    ''' becomes "=A1*2+B3". Otherwise text is joined with the connector: "abc" and "xyz" become
    ''' "abc+xyz", or with a source formula the result is ="abc"&amp;"+"&amp;B3. A COM error returns
    ''' False with the message in resultText.
    ''' </summary>
    Private Function TryWriteValueToCell(targetCell As Excel.Range, sourceValue As Object, sourceFormula As String, ByRef resultText As String) As Boolean
        resultText = ""
        If targetCell Is Nothing Then
            resultText = "目标单元格为空"
            Return False
        End If

        Dim hasFormula As Boolean = Not String.IsNullOrWhiteSpace(sourceFormula)
        If sourceValue Is Nothing AndAlso Not hasFormula Then
            resultText = "源值为空，跳过"
            Return False
        End If

        Try
            Dim targetCurrentValue As Object = Nothing
            Try
                targetCurrentValue = targetCell.Value2
            Catch
            End Try

            ' Whitespace-only target text counts as empty and is overwritten instead of joined.
            If targetCurrentValue Is Nothing OrElse String.IsNullOrEmpty(targetCurrentValue.ToString().Trim()) Then
                If hasFormula Then
                    targetCell.Formula = sourceFormula
                    resultText = $"保留公式: {GetTruncatedText(sourceFormula, 40)}"
                Else
                    targetCell.Value2 = sourceValue
                    resultText = $"直接写入: {sourceValue}"
                End If
            Else
                Dim srcNumber As Double
                Dim targetNumber As Double
                Dim srcIsNumber As Boolean = IsNumericValue(sourceValue, srcNumber)
                Dim targetIsNumber As Boolean = IsNumericValue(targetCurrentValue, targetNumber)

                If srcIsNumber AndAlso targetIsNumber Then
                    Dim baseFormula As String = GetFormulaBaseForAppend(targetCell, targetNumber)
                    Dim sourceExpr As String = If(hasFormula, StripFormulaEquals(sourceFormula), ToFormulaNumberText(srcNumber))
                    Dim resultFormula As String = baseFormula & "+" & sourceExpr
                    targetCell.Formula = resultFormula
                    resultText = $"公式: {GetTruncatedText(resultFormula, 40)}"
                Else
                    Dim connector As String = GetStringConnector()
                    If hasFormula Then
                        Dim targetExpr As String = GetFormulaExpressionForTextAppend(targetCell, targetCurrentValue)
                        Dim resultFormula As String = "=" & targetExpr & "&" & QuoteFormulaString(connector) & "&" & StripFormulaEquals(sourceFormula)
                        targetCell.Formula = resultFormula
                        resultText = $"公式连接: {GetTruncatedText(resultFormula, 40)}"
                    Else
                        Dim targetStr As String = targetCurrentValue.ToString()
                        Dim sourceStr As String = GetSourceDisplayText(sourceValue, sourceFormula)
                        Dim result As String = targetStr & connector & sourceStr
                        targetCell.Value2 = result
                        resultText = $"连接: {GetTruncatedText(result, 40)}"
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            resultText = $"写入失败: {ex.Message}"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the formula only when HasFormula reads True and the text starts with "="; any failed
    ''' read returns an empty string, so callers treat the cell as holding a plain value.
    ''' </summary>
    Private Shared Function TryGetCellFormula(cell As Excel.Range) As String
        If cell Is Nothing Then Return ""

        Try
            If Not CBool(cell.HasFormula) Then Return ""
        Catch
            Return ""
        End Try

        Try
            Dim formulaValue As Object = cell.Formula
            If formulaValue Is Nothing Then Return ""

            Dim formulaText As String = Convert.ToString(formulaValue)
            If String.IsNullOrWhiteSpace(formulaText) OrElse Not formulaText.StartsWith("=", StringComparison.Ordinal) Then
                Return ""
            End If

            Return formulaText
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keeps an existing target formula so adding extends it instead of freezing it to its current
    ''' result; a plain number becomes "=" plus its invariant text.
    ''' </summary>
    Private Shared Function GetFormulaBaseForAppend(targetCell As Excel.Range, targetNum As Double) As String
        Dim targetFormula As String = TryGetCellFormula(targetCell)
        If Not String.IsNullOrEmpty(targetFormula) Then
            Return targetFormula
        End If

        Return "=" & ToFormulaNumberText(targetNum)
    End Function

    Private Shared Function StripFormulaEquals(formulaText As String) As String
        If String.IsNullOrWhiteSpace(formulaText) Then Return ""
        Dim text As String = formulaText.Trim()
        Return If(text.StartsWith("=", StringComparison.Ordinal), text.Substring(1), text)
    End Function

    ''' <summary>
    ''' Returns the target's formula without "=", or its current text as a quoted string literal, so
    ''' it can be joined with &amp; in a new formula.
    ''' </summary>
    Private Shared Function GetFormulaExpressionForTextAppend(targetCell As Excel.Range, targetCurrentValue As Object) As String
        Dim targetFormula As String = TryGetCellFormula(targetCell)
        If Not String.IsNullOrEmpty(targetFormula) Then
            Return StripFormulaEquals(targetFormula)
        End If

        Dim targetText As String = If(targetCurrentValue Is Nothing, "", targetCurrentValue.ToString())
        Return QuoteFormulaString(targetText)
    End Function

    ''' <summary>
    ''' Doubles embedded quotes and wraps the result in quotes: He said "hi" becomes "He said
    ''' ""hi""". A Nothing value becomes "".
    ''' </summary>
    Private Shared Function QuoteFormulaString(value As String) As String
        Return """" & If(value, "").Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Invariant culture keeps the decimal point as '.', so 1234.5 stays "1234.5" in the formula
    ''' even on systems whose locale writes a comma.
    ''' </summary>
    Private Shared Function ToFormulaNumberText(value As Double) As String
        Return value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formula text takes priority so logs and text joins show what was copied rather than its
    ''' calculated result.
    ''' </summary>
    Private Shared Function GetSourceDisplayText(sourceValue As Object, sourceFormula As String) As String
        If Not String.IsNullOrWhiteSpace(sourceFormula) Then
            Return sourceFormula
        End If

        Return If(sourceValue Is Nothing, "", sourceValue.ToString())
    End Function

    ''' <summary>
    ''' Keeps the first maxLength characters and appends "...": a 50-character formula with limit 40
    ''' becomes 40 characters plus "...". A limit of zero or less returns the text unchanged.
    ''' </summary>
    Private Shared Function GetTruncatedText(value As String, maxLength As Integer) As String
        If value Is Nothing Then Return ""
        If maxLength <= 0 OrElse value.Length <= maxLength Then Return value
        Return value.Substring(0, maxLength) & "..."
    End Function

End Class
