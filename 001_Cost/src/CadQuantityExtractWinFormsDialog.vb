' Pulls quantities (lengths, areas, counts, text and tables) out of an AutoCAD drawing over COM
' and writes them into the selected Excel cell, inside a two-column WinForms dialog. The left
' column holds the extraction-type radio buttons, the unit and scale inputs and a static rules
' note. The right column holds the action buttons, a trace grid and a details box. The host must
' call SetExcelApp first, because every handler returns early while _excelApp is Nothing. The
' AutoCAD reference is shared by the extraction, trace-back and hyperlink handlers, created on
' demand by ConnectWithStartupProgress and dropped after COM-looking errors. Trace records loaded
' for a cell are cached so the grid's double-click can zoom to the matching entity.
Imports System.Drawing.Drawing2D
Imports Cost.提量工具箱.CAD提量

Public Class CadQuantityExtractWinFormsDialog

    ' 统一强调色：微软 Fluent 风格绿
    Private Shared ReadOnly ExcelGreen As Color = Color.FromArgb(33, 115, 70)
    Private Shared ReadOnly GrayText As Color = Color.FromArgb(96, 96, 96)
    ''' <summary>
    ''' Kept as its own field even though it has the same RGB as ExcelGreen. All five section panels
    ''' built in InitializeUI pass it to CreateFeatureSectionPanel, so changing it recolours every
    ''' border at once.
    ''' </summary>
    Private Shared ReadOnly SectionBorderColor As Color = Color.FromArgb(33, 115, 70)

    ''' <summary>
    ''' Win32 call used only by BringExcelToFront to raise the Excel window from its handle. Its
    ''' Boolean result is ignored there.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Assigned only through SetExcelApp. Each click handler returns immediately while it is
    ''' Nothing, so the dialog does nothing until the host supplies it.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Late-bound AutoCAD application shared by extraction, double-click zoom and hyperlink zoom.
    ''' Each of them passes it to ValidateAcadApp and treats Nothing afterwards as not connected. It
    ''' is set back to Nothing when an exception message contains "AutoCAD" or "RPC", so the next
    ''' action reconnects.
    ''' </summary>
    Private _acadApp As Object = Nothing
    ''' <summary>
    ''' Read through the cancel delegate handed to ConnectToAutoCAD. It is reset to False at the
    ''' start of every ConnectWithStartupProgress call.
    ''' </summary>
    Private _connectCancelled As Boolean = False

    ' ===== 反查缓存（跨操作保持） =====
    Private _traceRecords As List(Of TraceRecord)

    ' ===== 布局常量 =====
    Private Const SecTypeBaseHeight As Integer = 142   ' 类型组基础高度（含 RadioButton、说明文字和 padding）
    ''' <summary>
    ''' Also used as the trace grid's row height. Changing it alters both the sub-option spacing in
    ''' UpdateSubOptions and the grid rows.
    ''' </summary>
    Private Const SubOptionHeight As Integer = 26      ' 每个子选项的高度（含缩进）
    ''' <summary>
    ''' Vertical gap between the stacked left-column sections and between the two right-column
    ''' panels.
    ''' </summary>
    Private Const SecTypeGap As Integer = 10           ' 组间距

    ''' <summary>
    ''' All controls are created in InitializeUI before the transparent-background helper is called,
    ''' so the helper receives the fully built form.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' No other code in this class assigns _excelApp, so this must be called before any button can
    ''' act.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
    End Sub

    ''' <summary>
    ''' Every button's Click handler is routed through here, passing a per-action feature name
    ''' together with the body to AddInExecutionGuard.Run.
    ''' </summary>
    Private Sub RunProtectedAction(featureName As String, action As Action)
        AddInExecutionGuard.Run(featureName, action)
    End Sub

    Private Sub InitializeUI()
        ' ===== 窗体初始化（左右两栏） =====
        Me.Text = "CAD提量"
        ' Applies the shared dialog style with a 750×660 design size. The layout numbers below are
        ' computed from the ClientSize this produces. ApplyAdaptiveDialogBounds may adjust the
        ' form at the end of this method.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(750, 660), New Size(680, 520), New Size(), True, True)
        Me.StartPosition = FormStartPosition.Manual
        Me.AutoScroll = False
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        ' The dialog stays above other windows. ConnectWithStartupProgress clears this flag only
        ' for the duration of a connection and restores it afterwards.
        Me.TopMost = True
        Me.ShowInTaskbar = True

        ' ===== 布局参数：选择类型 | 开始提取→已选明细(分析) =====
        Dim outerMargin As Integer = 16
        Dim colGap As Integer = 14
        Dim colW1 As Integer = 340
        ' The right column gets what remains after the left column and three margins. For example,
        ' a client width of 734 gives 734 − 340 − 48 = 346, so the column spans x = 370 to 716.
        Dim colW2 As Integer = Me.ClientSize.Width - colW1 - outerMargin * 3

        ' ===== 主内容区（两栏使用 WinForms 布局，底部状态栏由 TableLayoutPanel 承载） =====
        Dim rootLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .RowCount = 2,
            .ColumnCount = 1
        }
        ' Row 0 stretches and row 1 sizes to the status strip. This pins the strip to the bottom
        ' while pnlMain scrolls its absolutely positioned sections.
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.Controls.Add(rootLayout)

        ' The sections below use fixed Locations, so AutoScroll is what keeps them reachable when
        ' the form is shrunk below the layout size.
        Dim pnlMain As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True
        }
        rootLayout.Controls.Add(pnlMain, 0, 0)

        ' 副标题
        Dim lblSub As New Label() With {
            .Text = "通过 COM 连接 AutoCAD，选择实体提取工程量到 Excel",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = GrayText,
            .Location = New Point(outerMargin, 10),
            .Size = New Size(Me.ClientSize.Width - outerMargin * 2, 18)
        }
        pnlMain.Controls.Add(lblSub)

        ' ===== 顶部两栏区域 =====
        Dim yTop As Integer = 34
        Dim col1X As Integer = outerMargin
        Dim col2X As Integer = outerMargin + colW1 + colGap

        ' ============================================================
        '  左栏：① 提取类型 + ② 单位设置 + ③ 提取规则
        ' ============================================================

        Dim colBottomMargin As Integer = 24    ' 左栏底行距底部
        Dim sectionGap As Integer = 10          ' 组间距
        ' Height available under the subtitle: ClientSize.Height − 34 − 24 − 10. It is used only
        ' to size the details panel in the right column.
        Dim availH As Integer = Me.ClientSize.Height - yTop - colBottomMargin - sectionGap
        Dim offsetY As Integer = 0

        ' — ① 提取类型（Panel 容器 + RadioButton 直接放入） —
        secType = CreateFeatureSectionPanel(col1X, yTop + offsetY, colW1, SecTypeBaseHeight, SectionBorderColor)
        ' secType starts at SecTypeBaseHeight, but UpdateSubOptions overwrites that height as soon
        ' as it runs. With Length selected it becomes 172.
        AddSectionTitle(secType, "1. 提取类型")

        ' Length is checked by default. It is also what GetExtractType returns when none of the
        ' other four type buttons is checked.
        rbLength = New RadioButton() With {
            .Text = "长度（线段、多段线、弧线）",
            .Location = New Point(14, 30),
            .Size = New Size(310, 22),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Checked = True
        }
        secType.Controls.Add(rbLength)

        ' 长度子选项（默认隐藏）
        pnlLengthMode = New Panel() With {
            .Location = New Point(14, 50),
            .Size = New Size(colW1 - 28, 24),
            .Visible = False
        }
        ' Select-entity is preselected. btnSelectInCAD_Click reads rbLengthDraw only when the type
        ' is Length, so this pair has no effect on the other types.
        rbLengthSelect = New RadioButton() With {
            .Text = "选择图元",
            .Location = New Point(16, 2),
            .Size = New Size(80, 18),
            .Font = New Font("Microsoft YaHei UI", 8.0F),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Checked = True
        }
        rbLengthDraw = New RadioButton() With {
            .Text = "描绘测量",
            .Location = New Point(100, 2),
            .Size = New Size(80, 18),
            .Font = New Font("Microsoft YaHei UI", 8.0F),
            .ForeColor = Color.FromArgb(80, 80, 80)
        }
        ' These two buttons live in pnlLengthMode rather than in secType. They therefore form
        ' their own exclusive group, and picking one does not uncheck the type buttons.
        pnlLengthMode.Controls.Add(rbLengthSelect)
        pnlLengthMode.Controls.Add(rbLengthDraw)
        secType.Controls.Add(pnlLengthMode)

        ' The Location given here is provisional. UpdateSubOptions restacks rbArea, rbCount,
        ' rbText and rbTable below whichever sub-option panel is visible.
        rbArea = New RadioButton() With {
            .Text = "面积（填充、闭合多段线、圆）",
            .Location = New Point(14, 54),
            .Size = New Size(310, 22),
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        secType.Controls.Add(rbArea)

        ' 面积子选项（默认隐藏）
        pnlAreaMode = New Panel() With {
            .Location = New Point(14, 74),
            .Size = New Size(colW1 - 28, 24),
            .Visible = False
        }
        rbAreaSelect = New RadioButton() With {
            .Text = "选择图元",
            .Location = New Point(16, 2),
            .Size = New Size(80, 18),
            .Font = New Font("Microsoft YaHei UI", 8.0F),
            .ForeColor = Color.FromArgb(80, 80, 80),
            .Checked = True
        }
        ' Same grouping as the length pair: the draw option here belongs only to the area panel
        ' and is read only when Area is the selected type.
        rbAreaDraw = New RadioButton() With {
            .Text = "描绘测量（封闭）",
            .Location = New Point(100, 2),
            .Size = New Size(110, 18),
            .Font = New Font("Microsoft YaHei UI", 8.0F),
            .ForeColor = Color.FromArgb(80, 80, 80)
        }
        pnlAreaMode.Controls.Add(rbAreaSelect)
        pnlAreaMode.Controls.Add(rbAreaDraw)
        secType.Controls.Add(pnlAreaMode)

        rbCount = New RadioButton() With {
            .Text = "数量（文字标注识别）",
            .Location = New Point(14, 78),
            .Size = New Size(310, 22),
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        secType.Controls.Add(rbCount)

        rbText = New RadioButton() With {
            .Text = "文本（TEXT / MTEXT / 块属性）",
            .Location = New Point(14, 100),
            .Size = New Size(310, 22),
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        secType.Controls.Add(rbText)

        rbTable = New RadioButton() With {
            .Text = "表格（按坐标自动排列为行列）",
            .Location = New Point(14, 120),
            .Size = New Size(310, 22),
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        secType.Controls.Add(rbTable)

        ' All five type buttons share one handler. It fires for both the button being unchecked
        ' and the one being checked, and each call recomputes the whole layout from scratch, so
        ' the repeat is harmless.
        AddHandler rbLength.CheckedChanged, AddressOf UpdateSubOptions
        AddHandler rbArea.CheckedChanged, AddressOf UpdateSubOptions
        AddHandler rbCount.CheckedChanged, AddressOf UpdateSubOptions
        AddHandler rbText.CheckedChanged, AddressOf UpdateSubOptions
        AddHandler rbTable.CheckedChanged, AddressOf UpdateSubOptions
        ' The direct UpdateSubOptions call that follows applies the initial layout, with the
        ' Length sub-panel shown. secUnit and secRules are still Nothing at that point, so only
        ' secType is repositioned and resized.
        pnlMain.Controls.Add(secType)

        ' 初始化子选项可见性
        UpdateSubOptions(Nothing, EventArgs.Empty)

        ' — ② 单位设置 —
        offsetY = secType.Height + SecTypeGap
        ' offsetY comes from secType's height after UpdateSubOptions has set it. For example, 172
        ' + 10 = 182 with Length selected.
        secUnit = CreateFeatureSectionPanel(col1X, yTop + offsetY, colW1, 100, SectionBorderColor)
        AddSectionTitle(secUnit, "2. 单位设置")

        ' btnSelectInCAD_Click reads this flag. Draw-measure results are divided by 1000 or
        ' 1,000,000 there, while the selection path passes the flag on to CalculateQuantity.
        chkConvertToMeter = New CheckBox() With {
            .Text = "自动换算 mm→m / mm²→m²",
            .Location = New Point(140, 6),
            .Size = New Size(190, 20),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Checked = True,
            .Font = New Font("Microsoft YaHei UI", 8.5F)
        }
        secUnit.Controls.Add(chkConvertToMeter)

        ' 单位设置里的图上/现实距离 + 缩放比例（分两行）
        secUnit.Controls.Add(New Label() With {
            .Text = "图上距离：",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Location = New Point(14, 34),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        ' Both distance boxes start at "1", which gives a scale factor of exactly 1. Every edit to
        ' either box re-runs UpdateScaleDisplay.
        txtDrawDist = New TextBox() With {.TextAlign = HorizontalAlignment.Center, .Text = "1"}
        Dim pnlDraw = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtDrawDist, 50, 24)
        pnlDraw.Location = New Point(82, 32)
        AddHandler txtDrawDist.TextChanged, AddressOf UpdateScaleDisplay
        secUnit.Controls.Add(pnlDraw)

        secUnit.Controls.Add(New Label() With {
            .Text = "实际距离：",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Location = New Point(140, 34),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        txtRealDist = New TextBox() With {.TextAlign = HorizontalAlignment.Center, .Text = "1"}
        Dim pnlReal = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtRealDist, 50, 24)
        pnlReal.Location = New Point(208, 32)
        AddHandler txtRealDist.TextChanged, AddressOf UpdateScaleDisplay
        secUnit.Controls.Add(pnlReal)

        secUnit.Controls.Add(New Label() With {
            .Text = "(mm)",
            .Font = New Font("Microsoft YaHei UI", 7.5F),
            .ForeColor = Color.FromArgb(140, 140, 140),
            .Location = New Point(262, 34),
            .Size = New Size(35, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        })

        secUnit.Controls.Add(New Label() With {
            .Text = "比例因子：",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Location = New Point(14, 64),
            .Size = New Size(68, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        })
        ' Shows the factor from GetScaleFactor. It is green for exactly 1:1 and orange with the
        ' length and area multipliers otherwise.
        lblScaleResult = New Label() With {
            .Text = "1:1（无缩放）",
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Bold),
            .ForeColor = ExcelGreen,
            .Location = New Point(82, 64),
            .Size = New Size(240, 22),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        secUnit.Controls.Add(lblScaleResult)

        pnlMain.Controls.Add(secUnit)

        ' — ③ 提取规则（WinForms 面板） —
        offsetY += 110
        Dim secRulesH As Integer = 100
        ' Placed 110 px below secUnit's initial top, which is secUnit's 100-px height plus the
        ' 10-px gap. UpdateSubOptions later recomputes the same position from secUnit.Height.
        secRules = CreateFeatureSectionPanel(col1X, yTop + offsetY, colW1, secRulesH, SectionBorderColor)
        AddSectionTitle(secRules, "3. 提取规则")

        secRules.Controls.Add(New Label() With {
            .Text = "长度/面积：选择图元 → 右键确认 → 直接写入" & vbCrLf &
                    "数量：点选标注 → 框选范围 → 统计相同文字个数",
            .Font = New Font("Microsoft YaHei UI", 8.25F),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .Location = New Point(14, 28),
            .Size = New Size(colW1 - 28, 36)
        })

        pnlMain.Controls.Add(secRules)

        ' ===== 右栏：④ 提取操作 + ⑤ 选择明细（WinForms 面板） =====
        Dim execY As Integer = 0
        Dim execH As Integer = 260
        ' The action panel has a fixed 260-px height at the top of the right column. The details
        ' panel below takes the remaining height.
        Dim pnlExec As Panel = CreateFeatureSectionPanel(col2X, yTop + execY, colW2, execH, SectionBorderColor)
        AddSectionTitle(pnlExec, "4. 提取操作")

        btnSelectInCAD = WinFormsDialogHelper.CreateFeatureButton("选择并提取", True)
        btnSelectInCAD.Size = New Size(120, 28)
        btnSelectInCAD.Location = New Point(14, 32)
        ' The lambda defers to the real click method inside RunProtectedAction, so each button
        ' runs under its own feature name.
        AddHandler btnSelectInCAD.Click, Sub(sender, e) RunProtectedAction("CAD提量-选择并提取", Sub() btnSelectInCAD_Click(sender, e))
        pnlExec.Controls.Add(btnSelectInCAD)

        btnTraceBack = WinFormsDialogHelper.CreateFeatureButton("反查定位", False)
        btnTraceBack.Size = New Size(90, 28)
        btnTraceBack.Location = New Point(140, 32)
        AddHandler btnTraceBack.Click, Sub(sender, e) RunProtectedAction("CAD提量-反查定位", Sub() btnTraceBack_Click(sender, e))
        pnlExec.Controls.Add(btnTraceBack)

        btnExportTrace = WinFormsDialogHelper.CreateFeatureButton("下载数据", False)
        btnExportTrace.Size = New Size(90, 28)
        btnExportTrace.Location = New Point(236, 32)
        AddHandler btnExportTrace.Click, Sub(sender, e) RunProtectedAction("CAD提量-下载数据", Sub() btnExportTrace_Click(sender, e))
        pnlExec.Controls.Add(btnExportTrace)

        ' Holds either the summary of the last write or, after a trace lookup, the DWG file name
        ' of the records shown.
        lblPreview = New Label() With {
            .Text = "",
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .ForeColor = ExcelGreen,
            .Location = New Point(8, 68),
            .Size = New Size(colW2 - 16, 20),
            .TextAlign = ContentAlignment.MiddleCenter
        }
        pnlExec.Controls.Add(lblPreview)

        ' The grid is read-only and single-row. Rows are filled only by btnTraceBack_Click and
        ' OnSheetFollowHyperlink, and double-clicking one zooms AutoCAD to that record.
        grdTraceItems = New DataGridView() With {
            .Location = New Point(8, 92),
            .Size = New Size(colW2 - 18, 136),
            .Font = New Font("Microsoft YaHei UI", 8),
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .AllowUserToResizeColumns = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .ReadOnly = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(grdTraceItems)
        grdTraceItems.DefaultCellStyle.Font = New Font("Microsoft YaHei UI", 8)
        grdTraceItems.ColumnHeadersDefaultCellStyle.Font = New Font("Microsoft YaHei UI", 8, FontStyle.Bold)
        ' Uses the same 26-px constant as the sub-option spacing.
        grdTraceItems.RowTemplate.Height = SubOptionHeight
        grdTraceItems.ColumnHeadersHeight = 28
        grdTraceItems.Columns.Add("Label", "标签")
        grdTraceItems.Columns.Add("Value", "数值")
        grdTraceItems.Columns.Add("Handle", "图元ID")
        grdTraceItems.Columns.Add("Time", "时间")
        ' The weights 18, 18, 24 and 40 add up to 100, so in Fill mode each column takes that
        ' share of the grid width.
        grdTraceItems.Columns(0).FillWeight = 18
        grdTraceItems.Columns(1).FillWeight = 18
        grdTraceItems.Columns(2).FillWeight = 24
        grdTraceItems.Columns(3).FillWeight = 40
        AddHandler grdTraceItems.DoubleClick, AddressOf grdTraceItems_DoubleClick
        pnlExec.Controls.Add(grdTraceItems)

        pnlMain.Controls.Add(pnlExec)

        ' ===== ⑤ 选择明细（WinForms 面板，自动垂直铺满剩余空间） =====
        execY += (execH + SecTypeGap)
        ' The details panel starts 270 px below the right column's top, which is the 260-px action
        ' panel plus the 10-px gap.
        Dim detailsY As Integer = yTop + execY
        ' Fills the rest of availH. For example, an availH of 500 gives 500 − 270 = 230. Anything
        ' under 120 is raised to 120 so the text box keeps a usable height.
        Dim detailsH As Integer = (availH - execY)
        If detailsH < 120 Then detailsH = 120
        Dim pnlDetails As Panel = CreateFeatureSectionPanel(col2X, detailsY, colW2, detailsH, SectionBorderColor)
        AddSectionTitle(pnlDetails, "5. 选择明细（自动分析）")

        ' The box is 40 px shorter than its panel, which leaves room for the painted section title
        ' above it.
        txtDetails = New TextBox() With {
            .Location = New Point(8, 30),
            .Size = New Size(colW2 - 18, detailsH - 40),
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .BackColor = Color.FromArgb(250, 250, 250),
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Font = New Font("Microsoft YaHei UI", 8.25F),
            .Text = "选择完成后自动显示分组明细...",
            .BorderStyle = BorderStyle.FixedSingle
        }
        pnlDetails.Controls.Add(txtDetails)

        pnlMain.Controls.Add(pnlDetails)

        ' ===== 状态栏 =====
        statusStrip = New StatusStrip() With {.Dock = DockStyle.Bottom, .BackColor = Color.FromArgb(245, 247, 245)}
        lblStatus = New ToolStripStatusLabel("就绪，请先在 Excel 中选中目标单元格") With {.ForeColor = GrayText}
        statusStrip.Items.Add(lblStatus)
        ' The status strip sits in the AutoSize row of rootLayout, outside the scrolling pnlMain,
        ' so it stays visible while the sections scroll.
        rootLayout.Controls.Add(statusStrip, 0, 1)

        ' Bounds are adapted only after every section exists. The positions computed earlier from
        ' ClientSize stay as they are, and pnlMain scrolls if the form ends up smaller.
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(Me, New Size(750, 660), Me.MinimumSize, New Size(750, 660), True, 48, 72, True)

        ' Font scaling runs last, after all labels, boxes and the grid are created, so every
        ' control receives the same factor.
        Dim fontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(750, 660), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8.0F, 10.5F)
    End Sub

    ''' <summary>
    ''' Checks Area, Count, Text and Table in that order and falls back to Length. Length is
    ''' therefore returned both when rbLength is checked and when no button is.
    ''' </summary>
    Private Function GetExtractType() As CadQuantityExtractModule.ExtractType
        If rbArea.Checked Then Return CadQuantityExtractModule.ExtractType.Area
        If rbCount.Checked Then Return CadQuantityExtractModule.ExtractType.Count
        If rbText.Checked Then Return CadQuantityExtractModule.ExtractType.Text
        If rbTable.Checked Then Return CadQuantityExtractModule.ExtractType.Table
        Return CadQuantityExtractModule.ExtractType.Length
    End Function

    ''' 选择提取类型时，自动展开/折叠子选项（选择图元 / 描绘测量）
    Private Sub UpdateSubOptions(sender As Object, e As EventArgs)
        ' The Nothing checks let this run during construction, before every control or the later
        ' sections exist.
        Dim showLength As Boolean = rbLength IsNot Nothing AndAlso rbLength.Checked
        Dim showArea As Boolean = rbArea IsNot Nothing AndAlso rbArea.Checked
        Dim showCount As Boolean = rbCount IsNot Nothing AndAlso rbCount.Checked

        ' A hidden sub-panel is also skipped in the stacking below, so the buttons under it close
        ' the gap.
        If pnlLengthMode IsNot Nothing Then pnlLengthMode.Visible = showLength
        If pnlAreaMode IsNot Nothing Then pnlAreaMode.Visible = showArea

        ' 重新定位所有子元素，累积当前Y偏移
        Dim curY As Integer = 30  ' 从第一个子元素开始（标题区约28px后第一个RadioButton=30）
        ' rbLength 自身高度
        curY += 22  ' rbLength(22px)
        ' Trace with Length selected: the sub-panel goes to 52, rbArea to 78, rbCount to 102,
        ' rbText to 124 and rbTable to 146, ending at 168 for a height of 172. With Count, Text or
        ' Table selected nothing expands, and the height is 146.
        If showLength Then
            If pnlLengthMode IsNot Nothing Then pnlLengthMode.Location = New Point(14, curY)
            curY += SubOptionHeight
        End If
        ' rbArea
        If rbArea IsNot Nothing Then rbArea.Location = New Point(14, curY)
        curY += 24  ' rbArea高度+2px间距
        If showArea Then
            If pnlAreaMode IsNot Nothing Then pnlAreaMode.Location = New Point(14, curY)
            curY += SubOptionHeight
        End If
        ' rbCount
        If rbCount IsNot Nothing Then rbCount.Location = New Point(14, curY)
        curY += 22
        If rbText IsNot Nothing Then rbText.Location = New Point(14, curY)
        curY += 22
        If rbTable IsNot Nothing Then rbTable.Location = New Point(14, curY)
        curY += 22

        ' Adds 4 px of bottom padding. Invalidate is needed because the rounded border and title
        ' are painted from the panel's current size.
        Dim newH As Integer = curY + 4
        If secType IsNot Nothing Then secType.Height = newH
        If secType IsNot Nothing Then secType.Invalidate()

        ' 同步下方面板的 Top 位置
        Dim afterY As Integer = secType.Top + newH + SecTypeGap
        ' secUnit and secRules follow secType's new height, so the left column keeps its 10-px
        ' gaps whenever a sub-panel opens or closes.
        If secUnit IsNot Nothing Then
            secUnit.Top = afterY
            afterY = secUnit.Top + secUnit.Height + SecTypeGap
        End If
        If secRules IsNot Nothing Then secRules.Top = afterY
    End Sub

    ' ===== 实时更新缩放比例预览 =====
    Private Sub UpdateScaleDisplay(sender As Object, e As EventArgs)
        ' The comparison with 1.0 is exact. Only a ratio of exactly 1, or the fallback for invalid
        ' input, shows the no-scale text.
        Dim sf = GetScaleFactor()
        If sf = 1.0 Then
            lblScaleResult.Text = "1:1（无缩放）"
            lblScaleResult.ForeColor = ExcelGreen
        Else
            ' Lengths scale by the factor and areas by its square. For example, drawing 1 and real
            ' 100 shows ×100, with length ×100 and area ×10000.
            lblScaleResult.Text = $"×{sf:0.######}（长度×{sf:0.###}，面积×{sf * sf:0.###}）"
            lblScaleResult.ForeColor = Color.FromArgb(200, 120, 0)
        End If
    End Sub

    ' ===== 从用户输入的两个距离计算缩放因子（不依赖 AutoCAD 变量） =====
    Private Function GetScaleFactor() As Double
        ' A failed TryParse leaves 0, and the > 0 test below then falls back to 1. Blank,
        ' non-numeric, zero or negative input in either box therefore means no scaling.
        Dim draw As Double = 0
        Dim real As Double = 0
        Double.TryParse(txtDrawDist.Text.Trim(), draw)
        Double.TryParse(txtRealDist.Text.Trim(), real)
        ' The factor is the real distance divided by the drawing distance. For example, drawing 2
        ' and real 50 give 25.
        If draw > 0 AndAlso real > 0 Then
            Return real / draw
        End If
        Return 1.0
    End Function

    ''' <summary>
    ''' The guard allows calls before the status label has been created.
    ''' </summary>
    Private Sub UpdateStatus(text As String, color As Color)
        If lblStatus IsNot Nothing Then
            lblStatus.Text = text
            lblStatus.ForeColor = color
        End If
    End Sub

    Private Sub btnSelectInCAD_Click(sender As Object, e As EventArgs)
        Dim progressDlg As CadExtractProgressDialog = Nothing
        ' Flow: read the target cell, make sure AutoCAD is connected, push the scale and draw-mode
        ' settings into the module, let the user pick in CAD, compute a result, fill the details
        ' box, then write the cell and summarise. Once the progress dialog and module callback
        ' exist, every exit path, including the Catch, closes and clears them.
        Try
            ' Does nothing until SetExcelApp has been called.
            If _excelApp Is Nothing Then Return

            ' 获取 Excel 选中单元格（不切换焦点）
            Dim activeCell As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                ' The selection may be a chart or shape rather than a Range, or reading it may
                ' throw. Both cases leave activeCell Nothing and lead to the prompt below.
                activeCell = TryCast(_excelApp.Selection, Microsoft.Office.Interop.Excel.Range)
            Catch
            End Try

            If activeCell Is Nothing Then
                MessageBox.Show("请先在 Excel 中选中一个单元格。", "CAD提量", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If

            ' Only the top-left cell of a multi-cell selection is used as the write anchor.
            activeCell = activeCell.Cells(1, 1)

            ' 清空预览
            lblPreview.Text = ""

            ' 检查/连接 AutoCAD
            CadQuantityExtractModule.ValidateAcadApp(_acadApp)
            ' Nothing after validation means there is no usable connection, so the code connects
            ' to or starts AutoCAD. ConnectWithStartupProgress returns False only on cancellation,
            ' and other connection errors reach the Catch below.
            If _acadApp Is Nothing Then
                If Not ConnectWithStartupProgress() Then
                    UpdateStatus("已取消连接", Color.FromArgb(200, 120, 0))
                    Return
                End If
                UpdateStatus("AutoCAD 已就绪", ExcelGreen)
            Else
                UpdateStatus("已连接 AutoCAD", ExcelGreen)
            End If

            AddInExecutionGuard.Pulse()

            ' 获取用户选择
            Dim extractType = GetExtractType()

            ' 设置缩放因子
            CadQuantityExtractModule.ScaleFactor = GetScaleFactor()

            ' 描绘测量模式判断
            Dim useDrawMode As Boolean = False
            ' Draw mode applies only to Length and Area, and only when that type's draw sub-option
            ' is checked. For Count, Text and Table it is always False.
            If extractType = CadQuantityExtractModule.ExtractType.Length AndAlso rbLengthDraw IsNot Nothing AndAlso rbLengthDraw.Checked Then
                useDrawMode = True
            ElseIf extractType = CadQuantityExtractModule.ExtractType.Area AndAlso rbAreaDraw IsNot Nothing AndAlso rbAreaDraw.Checked Then
                useDrawMode = True
            End If
            ' ScaleFactor and DrawMode are module-level settings, so both must be assigned before
            ' SelectInCAD and CalculateQuantity run.
            CadQuantityExtractModule.DrawMode = useDrawMode

            ' 更新状态提示
            If extractType = CadQuantityExtractModule.ExtractType.Count Then
                ' Count is a two-step interaction in CAD: pick a label first, then window the area
                ' to count in.
                UpdateStatus("请在 CAD 中完成2步操作...", GrayText)
                txtDetails.Text = "第1步：点选标注文字" & vbCrLf & "第2步：框选统计范围"
            ElseIf useDrawMode Then
                Dim measureLabel As String = If(extractType = CadQuantityExtractModule.ExtractType.Area, "面积（封闭）", "长度")
                UpdateStatus($"请在 CAD 中逐点描绘（{measureLabel}），右键结束...", GrayText)
                txtDetails.Text = "逐点左键取点，右键结束描绘"
            Else
                Dim typeLabel As String
                Select Case extractType
                    Case CadQuantityExtractModule.ExtractType.Length : typeLabel = "长度"
                    Case CadQuantityExtractModule.ExtractType.Area : typeLabel = "面积"
                    Case CadQuantityExtractModule.ExtractType.Text : typeLabel = "文本"
                    Case CadQuantityExtractModule.ExtractType.Table : typeLabel = "表格"
                    Case Else : typeLabel = "提取"
                End Select
                UpdateStatus($"请在 CAD 中选择图元（{typeLabel}提取）...", GrayText)
                txtDetails.Text = "请选择需要提取的图元，右键确认"
            End If

            AddInExecutionGuard.Pulse()

            ' 框选/描绘/读取标注
            Dim selectedObjects = CadQuantityExtractModule.SelectInCAD(_acadApp, extractType)

            ' ====== 实时进度弹窗 ======
            progressDlg = New CadExtractProgressDialog()
            ' The progress window opens only after SelectInCAD returns, so it covers calculation
            ' and writing but not the user's picking in CAD. Setting Owner keeps it above this
            ' dialog.
            progressDlg.Owner = Me
            progressDlg.Show()
            progressDlg.BringToFront()
            AddInExecutionGuard.Pulse()
            ' 注册进度回调（写入弹窗）
            CadQuantityExtractModule.ProgressCallback = Sub(msg, pct)
                                                            ' If the progress window has already been closed or
                                                            ' disposed, the callback only pulses the guard.
                                                            If progressDlg IsNot Nothing AndAlso Not progressDlg.IsDisposed Then
                                                                progressDlg.UpdateStatus(msg, pct)
                                                            End If
                                                            AddInExecutionGuard.Pulse()
                                                        End Sub

            ' ====== 描绘测量快速路径：直接使用描绘结果 ======
            Dim result As ExtractResult
            ' When SelectInCAD already returns an ExtractResult (the draw-measure path), it is
            ' used directly. Any other object is treated as a raw selection and handed to
            ' CalculateQuantity.
            If TypeOf selectedObjects Is ExtractResult Then
                result = DirectCast(selectedObjects, ExtractResult)
                ' 描绘结果也做 mm→m 等单位换算
                If chkConvertToMeter.Checked AndAlso result.Values IsNot Nothing AndAlso result.Values.Count > 0 Then
                    ' Each value is divided here. For example, a length of 2500 becomes 2.5 and an
                    ' area of 3,000,000 becomes 3. On the other path, conversion is left to
                    ' CalculateQuantity through the flag.
                    Dim convertFactor As Double = If(extractType = CadQuantityExtractModule.ExtractType.Area, 1000000.0, 1000.0)
                    For i As Integer = 0 To result.Values.Count - 1
                        result.Values(i) = result.Values(i) / convertFactor
                    Next
                End If
            Else
                ' 标准路径：文本标注识别 + 批量属性读取
                Dim convertToMeter As Boolean = chkConvertToMeter.Checked
                result = CadQuantityExtractModule.CalculateQuantity(selectedObjects, extractType, convertToMeter, _acadApp)
            End If

            ' 构建已选明细（自动填入右侧面板）
            Dim detailText As String = ""
            ' 1. 选中的实体信息
            If Not String.IsNullOrEmpty(CadQuantityExtractModule.LastEntityInfo) Then
                ' LastEntityInfo and the LastAnnotation values are read from the module after the
                ' calls above. Empty ones are left out of the details text.
                detailText &= "图元：" & CadQuantityExtractModule.LastEntityInfo & vbCrLf
            End If
            ' 2. 标注文本
            If Not String.IsNullOrEmpty(CadQuantityExtractModule.LastAnnotationText) Then
                detailText &= $"标注：「{CadQuantityExtractModule.LastAnnotationText}」(图层:{CadQuantityExtractModule.LastAnnotationLayer})" & vbCrLf
            End If
            ' The blank separator line is added only when at least one header line was written.
            If Not String.IsNullOrEmpty(detailText) Then detailText &= vbCrLf
            ' 3. 各实体明细
            detailText &= If(Not String.IsNullOrEmpty(result.Details), result.Details, "")
            txtDetails.Text = detailText

            ' With no matching entities, the progress window and callback are cleared and the cell
            ' is left untouched. Excel is raised first and this dialog brought back in front
            ' afterwards.
            If result.EntityCount = 0 Then
                If progressDlg IsNot Nothing AndAlso Not progressDlg.IsDisposed Then progressDlg.Close()
                progressDlg = Nothing
                CadQuantityExtractModule.ProgressCallback = Nothing
                ' 提取失败时激活 Excel（让用户知道未选中实体）
                BringExcelToFront()
                UpdateStatus("未选中匹配的实体。", Color.OrangeRed)
                Me.BringToFront()
                Return
            End If

            ' 写入 Excel
            CadQuantityExtractModule.WriteToCell(activeCell, result, extractType)

            ' 自动激活 Excel 并显示写入位置
            BringExcelToFront()

            ' typeStr is used only in the numeric summary. Text and Table have their own preview
            ' wording below.
            Dim typeStr As String
            Select Case extractType
                Case CadQuantityExtractModule.ExtractType.Length : typeStr = "长度"
                Case CadQuantityExtractModule.ExtractType.Area : typeStr = "面积"
                Case CadQuantityExtractModule.ExtractType.Count : typeStr = "数量"
                Case CadQuantityExtractModule.ExtractType.Text : typeStr = "文本"
                Case CadQuantityExtractModule.ExtractType.Table : typeStr = "表格"
                Case Else : typeStr = "值"
            End Select

            ' 写入完成，关闭进度弹窗
            If progressDlg IsNot Nothing AndAlso Not progressDlg.IsDisposed Then
                progressDlg.UpdateStatus("完成", 100)
            End If
            ' The callback is cleared before the window closes, so no later module report is
            ' routed to it.
            CadQuantityExtractModule.ProgressCallback = Nothing
            If progressDlg IsNot Nothing AndAlso Not progressDlg.IsDisposed Then progressDlg.Close()
            progressDlg = Nothing

            ' Address(False, False) gives a relative A1-style address such as B3, without dollar
            ' signs.
            UpdateStatus($"已写入 {activeCell.Address(False, False)}，{result.EntityCount} 个实体", ExcelGreen)

            ' lblPreview：与写入结果一致
            If extractType = CadQuantityExtractModule.ExtractType.Text Then
                ' The preview follows the shape of what was written. Text counts entries, tables
                ' report rows by the widest row, and the other types show the value count and
                ' total.
                Dim textCount As Integer = If(result.TextValues IsNot Nothing, result.TextValues.Count, 0)
                lblPreview.Text = $"提取 {textCount} 条文本，写入 {activeCell.Address(False, False)} 起"
            ElseIf extractType = CadQuantityExtractModule.ExtractType.Table Then
                Dim rowCount As Integer = If(result.TableRows IsNot Nothing, result.TableRows.Count, 0)
                Dim colCount As Integer = 0
                ' The column count is the longest row's length, since rows can differ. For
                ' example, rows of 3, 5 and 4 cells report 5 columns.
                If result.TableRows IsNot Nothing AndAlso result.TableRows.Count > 0 Then
                    For Each r In result.TableRows
                        If r.Count > colCount Then colCount = r.Count
                    Next
                End If
                lblPreview.Text = $"提取 {rowCount} 行 × {colCount} 列，写入 {activeCell.Address(False, False)} 起"
            Else
                Dim unitSuffix As String = ""
                ' A unit suffix is shown only when conversion is on, and only for Length and Area.
                ' Count totals never get one.
                If chkConvertToMeter.Checked Then
                    If extractType = CadQuantityExtractModule.ExtractType.Length Then unitSuffix = " m"
                    If extractType = CadQuantityExtractModule.ExtractType.Area Then unitSuffix = " m²"
                End If
                Dim valueCount As Integer = If(result.Values IsNot Nothing, result.Values.Count, 0)
                lblPreview.Text = $"{typeStr} {valueCount} 个值，合计：{result.Total:0.###}{unitSuffix}（点击数值可反查）"
            End If

            Me.BringToFront()

        Catch ex As Exception
            ' Clears the callback and progress window the same way as the success path, so a
            ' failure mid-extraction leaves nothing open.
            CadQuantityExtractModule.ProgressCallback = Nothing
            If progressDlg IsNot Nothing AndAlso Not progressDlg.IsDisposed Then progressDlg.Close()
            progressDlg = Nothing
            UpdateStatus($"失败：{ex.Message}", Color.Red)
            lblPreview.Text = ""
            ' 若是 COM 通信异常，清除缓存的 AutoCAD 引用
            If ex.Message.Contains("AutoCAD") OrElse ex.Message.Contains("RPC") Then
                _acadApp = Nothing
            End If
            Me.BringToFront()
        End Try
    End Sub

    ''' 自动将 Excel 窗口激活并置顶，确保用户能看到写入位置
    Private Sub BringExcelToFront()
        ' Visible is forced on first, then Excel's window handle is passed to SetForegroundWindow.
        ' Failures are swallowed, so a write that already succeeded is not reported as an error.
        Try
            If _excelApp IsNot Nothing Then
                _excelApp.Visible = True
                SetForegroundWindow(New IntPtr(_excelApp.Hwnd))
            End If
        Catch
        End Try
    End Sub

    ''' 连接 AutoCAD，连接进度显示在当前窗口的状态提示中
    Private Function ConnectWithStartupProgress() As Boolean
        ' Reset on every call, so a previous cancellation never carries over into a new connection
        ' attempt.
        _connectCancelled = False
        ' 临时取消对话框置顶，确保后续 AutoCAD 弹窗不被盖住
        Dim wasTopMost As Boolean = Me.TopMost
        Try
            ' TopMost is lowered for the whole connection and restored in Finally, even when the
            ' connection throws.
            Me.TopMost = False
            AddInExecutionGuard.Pulse()

            ' 判断是连接已运行的 AutoCAD 还是新启动
            If CadQuantityExtractModule.IsAutoCADRunning() Then
                UpdateStatus("检测到 AutoCAD 进程，正在建立连接...", GrayText)
            Else
                UpdateStatus("未检测到 AutoCAD，正在启动...", GrayText)
            End If

            AddInExecutionGuard.Pulse()
            ' The progress delegate writes "[pct%] msg" into this dialog's status label. The
            ' cancel delegate reports _connectCancelled.
            _acadApp = CadQuantityExtractModule.ConnectToAutoCAD(
                Sub(msg, pct)
                    UpdateStatus($"[{pct}%] {msg}", GrayText)
                End Sub,
                Function() _connectCancelled
            )

            ' Returns True whenever ConnectToAutoCAD returns without throwing. _acadApp then holds
            ' whatever it returned.
            Return True
        Catch ex As OperationCanceledException
            ' 用户取消或 AutoCAD 不可用
            _acadApp = Nothing
            ' Only OperationCanceledException becomes False. Any other exception leaves this
            ' method for the caller's Catch, after Finally has restored TopMost.
            Return False
        Finally
            Me.TopMost = wasTopMost
        End Try
    End Function

    Private Sub btnTraceBack_Click(sender As Object, e As EventArgs)
        Try
            ' 清空上一次选择的明细
            grdTraceItems.Rows.Clear()
            ' The grid and cache are cleared first, so a failed or empty lookup leaves no stale
            ' rows for double-click to act on.
            _traceRecords = Nothing

            If _excelApp Is Nothing Then Return

            Dim activeCell As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                activeCell = TryCast(_excelApp.Selection, Microsoft.Office.Interop.Excel.Range)
            Catch
            End Try

            If activeCell Is Nothing Then
                lblStatus.Text = "请先在 Excel 中选中一个已提取的单元格"
                lblStatus.ForeColor = Color.FromArgb(200, 120, 0)
                Return
            End If

            activeCell = activeCell.Cells(1, 1)

            ' Trace records are looked up per workbook by a "Sheet!Cell" key built from the
            ' relative address, for example Sheet1!B3. OnSheetFollowHyperlink builds the same key
            ' format.
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = DirectCast(activeCell.Worksheet.Parent, Microsoft.Office.Interop.Excel.Workbook)
            Dim sheetCellKey As String = activeCell.Worksheet.Name & "!" & activeCell.Address(False, False)
            Dim records = CadQuantityExtractModule.LoadTraceRecords(wb, sheetCellKey)

            ' An empty result only updates the status. _traceRecords stays Nothing, so
            ' double-click does nothing.
            If records.Count = 0 Then
                lblStatus.Text = $"单元格 {activeCell.Address(False, False)} 无反查数据"
                lblStatus.ForeColor = Color.FromArgb(200, 120, 0)
                Return
            End If

            ' 缓存记录供双击定位使用
            _traceRecords = records

            ' 在 DataGridView 中显示明细，每行：标签 | 数值 | 图元ID | 时间
            For Each r In records
                ' Each row's Tag stores that record's position in the list, and
                ' grdTraceItems_DoubleClick reads it back to pick the record.
                Dim rowIdx As Integer = grdTraceItems.Rows.Add(r.Label, CadQuantityExtractModule.FormatValue(r.Value), r.Handle, r.ExtractTime)
                grdTraceItems.Rows(rowIdx).Tag = records.IndexOf(r)
            Next

            lblStatus.Text = $"找到 {records.Count} 条反查记录，双击定位到 CAD"
            lblStatus.ForeColor = ExcelGreen
            ' Shows only the file name of the first record's DWG path. A Nothing path becomes an
            ' empty name.
            lblPreview.Text = $"DWG: {System.IO.Path.GetFileName(If(records(0).DwgPath, ""))}"

        Catch ex As Exception
            lblStatus.Text = $"反查失败：{ex.Message}"
            lblStatus.ForeColor = Color.Red
        End Try
    End Sub

    ''' ===== 双击反查明细行：连接 AutoCAD + 缩放到对应图元 =====
    Private Sub grdTraceItems_DoubleClick(sender As Object, e As EventArgs)
        Try
            ' 获取用户双击的行
            If _traceRecords Is Nothing OrElse grdTraceItems.CurrentRow Is Nothing Then Return
            ' Each grid row keeps its index into _traceRecords in Tag, so the lookup still matches
            ' after the rows are sorted by a column.
            Dim idx As Integer = CInt(grdTraceItems.CurrentRow.Tag)
            ' Tags are set by the same two loaders that fill _traceRecords, so the index refers to
            ' the current list. An index past its end is ignored.
            If idx >= _traceRecords.Count Then Return

            Dim record = _traceRecords(idx)
            ' Zooming needs the entity handle, so a record without one stops here with a status
            ' message.
            If String.IsNullOrEmpty(record.Handle) Then
                lblStatus.Text = "该记录无 Handle 信息"
                lblStatus.ForeColor = Color.Red
                Return
            End If

            ' 确保 AutoCAD 已连接
            CadQuantityExtractModule.ValidateAcadApp(_acadApp)
            ' Connects on demand, the same way extraction does. Cancellation stops with a status
            ' message, and other errors go to the Catch.
            If _acadApp Is Nothing AndAlso Not ConnectWithStartupProgress() Then
                UpdateStatus("已取消连接", Color.FromArgb(200, 120, 0))
                Return
            End If

            lblStatus.Text = $"正在定位 [{record.Label}]..."
            lblStatus.ForeColor = GrayText

            AddInExecutionGuard.Pulse()
            ' 按 Handle 缩放定位
            CadQuantityExtractModule.ZoomToEntity(_acadApp, record.Handle)

            ' The status reports the handle that was passed to ZoomToEntity.
            lblStatus.Text = $"已定位到 [{record.Label}] Handle:{record.Handle}"
            lblStatus.ForeColor = ExcelGreen

        Catch ex As Exception
            lblStatus.Text = $"定位失败：{ex.Message}"
            lblStatus.ForeColor = Color.Red
            ' Uses the same message test as extraction to drop a broken AutoCAD reference.
            If ex.Message.Contains("AutoCAD") OrElse ex.Message.Contains("RPC") Then
                _acadApp = Nothing
            End If
        End Try
    End Sub

    ' ===== 导出反查数据：将工作簿的反查记录导出到专用工作表 =====
    Private Sub btnExportTrace_Click(sender As Object, e As EventArgs)
        Try
            If _excelApp Is Nothing Then Return

            Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Try
                ' Reading ActiveWorkbook can throw when no workbook is open. That case is folded
                ' into the Nothing check below.
                wb = _excelApp.ActiveWorkbook
            Catch
            End Try
            If wb Is Nothing Then
                lblStatus.Text = "请先打开一个工作簿"
                lblStatus.ForeColor = Color.FromArgb(200, 120, 0)
                Return
            End If

            ' ExportTraceData returns the number of records exported. Zero is shown as "no trace
            ' data" rather than as an error.
            Dim count As Integer = CadQuantityExtractModule.ExportTraceData(wb)

            If count = 0 Then
                lblStatus.Text = "当前工作簿无反查数据"
                lblStatus.ForeColor = Color.FromArgb(200, 120, 0)
            Else
                lblStatus.Text = $"已导出 {count} 条反查记录到「CAD提量反查数据」工作表"
                lblStatus.ForeColor = ExcelGreen
            End If

        Catch ex As Exception
            lblStatus.Text = $"导出失败：{ex.Message}"
            lblStatus.ForeColor = Color.Red
        End Try
    End Sub

    ' ===== 点击工作表中的超链接时，定位到 CAD 图元并更新反查列表 =====
    Private Sub OnSheetFollowHyperlink(sh As Object, target As Microsoft.Office.Interop.Excel.Hyperlink)
        Try
            ' Builds the same "Sheet!Cell" key as btnTraceBack_Click from the hyperlink's range,
            ' so a click finds the records stored for that cell.
            Dim r = target.Range
            If r Is Nothing Then Return
            Dim wsName As String = r.Worksheet.Name
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = DirectCast(r.Worksheet.Parent, Microsoft.Office.Interop.Excel.Workbook)
            Dim cellAddr As String = r.Address(False, False)
            Dim sheetCellKey As String = $"{wsName}!{cellAddr}"

            Dim records = CadQuantityExtractModule.LoadTraceRecords(wb, sheetCellKey)
            If records.Count = 0 Then Return

            ' 取第一条进行定位
            Dim rec = records(0)
            ' Only the first record is used for zooming. If it has no handle, the click does
            ' nothing, even when later records have one.
            If String.IsNullOrEmpty(rec.Handle) Then Return

            ' 连接 AutoCAD（按需）
            CadQuantityExtractModule.ValidateAcadApp(_acadApp)
            If _acadApp Is Nothing AndAlso Not ConnectWithStartupProgress() Then
                UpdateStatus("已取消连接", Color.FromArgb(200, 120, 0))
                Return
            End If

            lblStatus.Text = $"正在定位 [{rec.Label}]..."
            lblStatus.ForeColor = GrayText

            AddInExecutionGuard.Pulse()
            ' 缩放到 CAD 图纸
            CadQuantityExtractModule.ZoomToEntity(_acadApp, rec.Handle)

            ' Here the value is formatted to up to three decimals, while the grid rows use
            ' FormatValue.
            lblStatus.Text = $"已定位 [{rec.Label}] {rec.Value:0.###}"
            lblStatus.ForeColor = ExcelGreen

            ' 同步更新右侧反查面板
            grdTraceItems.Rows.Clear()
            ' The grid and cache are replaced only after the zoom succeeds. An exception before
            ' this point leaves the previous trace list in place.
            _traceRecords = records
            For Each rr In records
                Dim rowIdx As Integer = grdTraceItems.Rows.Add(rr.Label, CadQuantityExtractModule.FormatValue(rr.Value), rr.Handle, rr.ExtractTime)
                grdTraceItems.Rows(rowIdx).Tag = records.IndexOf(rr)
            Next

            lblPreview.Text = $"DWG: {System.IO.Path.GetFileName(If(rec.DwgPath, ""))}"

        Catch ex As Exception
            lblStatus.Text = $"反查失败：{ex.Message}"
            lblStatus.ForeColor = Color.Red
            If ex.Message.Contains("AutoCAD") OrElse ex.Message.Contains("RPC") Then
                _acadApp = Nothing
            End If
        End Try
    End Sub

    ' ===== 分组面板工具函数 =====

    ''' 创建分组面板：白色背景 + 细边框
    Private Function CreateFeatureSectionPanel(x As Integer, y As Integer, w As Integer, h As Integer, borderColor As Color) As Panel
        ' Each section is a plain white panel. Its rounded border and title are drawn by Paint
        ' handlers, not by child controls.
        Dim pnl As New Panel() With {
            .Location = New Point(x, y),
            .Size = New Size(w, h),
            .BackColor = Color.White
        }
        AddFeatureBorder(pnl, borderColor)
        Return pnl
    End Function

    ''' 在分组面板顶部添加粗体标题
    Private Sub AddSectionTitle(pnl As Panel, title As String)
        If pnl Is Nothing OrElse String.IsNullOrWhiteSpace(title) Then Return
        ' The title is painted in a 22-px band 10 px from the left. Long titles are cut with an
        ' ellipsis at the panel width minus 20. This handler runs after the border handler added
        ' in CreateFeatureSectionPanel.
        AddHandler pnl.Paint, Sub(_sender, ev)
                                  Using titleFont As New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold, GraphicsUnit.Point)
                                      TextRenderer.DrawText(ev.Graphics, title, titleFont, New Rectangle(10, 6, Math.Max(0, pnl.ClientSize.Width - 20), 22), Color.FromArgb(50, 50, 50), TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
                                  End Using
                              End Sub
    End Sub

    Private Sub AddFeatureBorder(pnl As Panel, borderColor As Color)
        ' The border is drawn on every paint from the panel's current size, which is why
        ' UpdateSubOptions invalidates secType after changing its height.
        AddHandler pnl.Paint, Sub(s, ev)
                                  Dim g = ev.Graphics
                                  g.SmoothingMode = SmoothingMode.AntiAlias

                                  ' Width − 1 and Height − 1 keep the right and bottom strokes
                                  ' inside the visible area.
                                  Dim rect As New Rectangle(0, 0, pnl.Width - 1, pnl.Height - 1)
                                  Dim radius As Integer = 8

                                  Using path As New GraphicsPath()
                                      Dim d As Integer = radius * 2

                                      ' Each arc covers 90° of a 16-px square in one corner.
                                      ' Starting at 180° in the top-left corner, the arcs go
                                      ' clockwise, and CloseFigure joins them with straight edges.
                                      path.AddArc(rect.X, rect.Y, d, d, 180, 90)
                                      path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
                                      path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
                                      path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
                                      path.CloseFigure()

                                      Using borderPen As New Pen(borderColor, 1.2F)
                                          g.DrawPath(borderPen, path)
                                      End Using
                                  End Using
                              End Sub
    End Sub
End Class
