' Builds the two WinForms windows for the automatic column width feature: a small always-on-top
' progress window that shows a status line and a clamped percentage, and a settings dialog for
' paper orientation, a margin preset and six margin values. The dialog keeps its data in a view
' model. Construction loads the two combo indexes from it. The OK click writes every control back,
' validates through the view model, raises OnConfirm and closes, after which Options returns the
' confirmed result. After SetExcelApp, the range label follows Excel's selection. All positions
' are computed by hand with SetBounds, and the window height is fixed to the measured content plus
' the footer.
Imports Cost.零星工具箱.美化表格

''' <summary>
''' Progress window with one status label above a 0–100 continuous bar; callers drive it only
''' through UpdateStatus.
''' </summary>
Friend Class BeautifyColumnWidthProgressDialog
    Inherits Form

    Private ReadOnly lblStatus As Label
    Private ReadOnly progressBar As ProgressBar

    Public Sub New()
        Me.Text = "自动列宽"
        Me.Width = 420
        Me.Height = 130
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' With ControlBox off the title bar has no close button, so the window stays up until its
        ' owner closes it.
        Me.ControlBox = False
        Me.BackColor = Color.White
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.Font = New Font("Microsoft YaHei UI", 9)
        Me.AutoScaleMode = AutoScaleMode.Dpi

        lblStatus = New Label With {
            .Text = "准备中...",
            .Location = New Point(20, 16),
            .Size = New Size(368, 24),
            .BackColor = Color.Transparent,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True,
            .AutoSize = False
        }
        Me.Controls.Add(lblStatus)

        progressBar = New ProgressBar With {
            .Location = New Point(20, 48),
            .Size = New Size(368, 22),
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        Me.Controls.Add(progressBar)
        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(
            Me,
            lblStatus,
            progressBar,
            New Size(420, 120),
            New Size(320, 120))

        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Updates the text and the bar, then calls Refresh so both repaint at once even while the UI
    ''' thread is busy between calls. The percent is clamped to 0..100 (120 shows 100, -5 shows 0),
    ''' because ProgressBar.Value throws outside Minimum..Maximum. Any exception from the update is
    ''' swallowed, so a progress call never interrupts the caller's work.
    ''' </summary>
    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' Once the window is disposed its controls must not be touched, so late updates are
        ' ignored.
        If Me.IsDisposed Then Return
        Try
            lblStatus.Text = statusText
            progressBar.Value = Math.Max(0, Math.Min(100, percent))
            Me.Refresh()
        Catch
        End Try
    End Sub

End Class

''' <summary>
''' Options dialog for automatic column width. It shows the current Excel selection, an orientation
''' choice, a margin preset and six editable margin boxes, and fires OnConfirm only after the view
''' model accepts the input.
''' </summary>
Public Class BeautifyColumnWidthWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Client size the layout is designed for; the adaptive helpers scale window size and fonts
    ''' relative to it.
    ''' </summary>
    Private Const DefaultClientWidth As Integer = 520
    Private Const DefaultClientHeight As Integer = 180
    ''' <summary>
    ''' Space kept free between the window and the screen edges when sizing the dialog.
    ''' </summary>
    Private Const HorizontalScreenMargin As Integer = 48
    Private Const VerticalScreenMargin As Integer = 72
    ''' <summary>
    ''' Padding around the range and section panels inside the content host, on all sides.
    ''' </summary>
    Private Const OuterMargin As Integer = 16

    ''' <summary>
    ''' Holds the form state, the selection address and the confirmed options; the dialog only
    ''' mirrors it.
    ''' </summary>
    Private ReadOnly _viewModel As New BeautifyColumnWidthViewModel()

    Private _contentHost As Panel
    Private _footerPanel As Panel
    Private _rangePanel As Panel
    Private _sectionPanel As Panel
    Private lblRangeDisplay As Label
    Private cmbOrientation As ComboBox
    Private cmbMargin As ComboBox
    Private txtLeftMargin As TextBox
    Private txtRightMargin As TextBox
    Private txtTopMargin As TextBox
    Private txtBottomMargin As TextBox
    Private txtHeaderMargin As TextBox
    Private txtFooterMargin As TextBox
    Private btnOK As Button
    Private _lblTip As Label
    Private _lblSelectionTip As Label
    ''' <summary>
    ''' Total height of the laid-out content, recomputed by every LayoutContent call and used to
    ''' size the window.
    ''' </summary>
    Private _contentHeight As Integer
    ''' <summary>
    ''' Stays false during construction so Resize events raised while sizing do not trigger layout;
    ''' ApplyAdaptiveWindowSize does its own layout passes.
    ''' </summary>
    Private _screenAdapted As Boolean = False
    Private _excelApp As Microsoft.Office.Interop.Excel.Application

    ''' <summary>
    ''' Returns the view model's confirmed options, which TryConfirm produces; read it from an
    ''' OnConfirm handler or after the dialog closes.
    ''' </summary>
    Public ReadOnly Property Options As BeautifyColumnWidthOptions
        Get
            Return _viewModel.ConfirmedOptions
        End Get
    End Property

    ''' <summary>
    ''' Raised only after validation passes, and before the dialog closes.
    ''' </summary>
    Public Event OnConfirm As EventHandler

    ''' <summary>
    ''' Controls must exist before sizing, because sizing measures them. Once sizing is done,
    ''' _screenAdapted is set so later resizes re-run layout. Only then is state loaded into the
    ''' controls.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        ApplyAdaptiveWindowSize()
        _screenAdapted = True
        LoadStateToControls()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Keeps the Excel reference, follows its selection until the dialog closes, and refreshes now.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        ' The selection handler fires only on changes, so the current selection is read once here.
        UpdateSelectionFromExcel()
    End Sub

    ''' <summary>
    ''' Reads the address without dollar signs in A1 style, e.g. B2:D10, and falls back to an empty
    ''' string if reading fails. The string is built before any marshalling, so the Range is only
    ''' used on the thread that raised the event. BeginInvoke then hands the string to the UI thread
    ''' when needed.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(sh As Object, target As Microsoft.Office.Interop.Excel.Range)
        Dim addr As String = ""
        If target IsNot Nothing Then
            Try
                addr = target.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
            Catch
                addr = ""
            End Try
        End If
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() UpdateSelectionAddress(addr)))
        Else
            UpdateSelectionAddress(addr)
        End If
    End Sub

    Private Sub InitializeUI()
        Dim themeColor = Color.FromArgb(33, 115, 70)
        Dim hintColor = Color.FromArgb(96, 96, 96)

        Me.Text = "自动列宽"
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            Me.Text,
            New Size(DefaultClientWidth, DefaultClientHeight),
            New Size(380, 220),
            Nothing,
            True,
            True)
        ' These settings come after the base style helper, so they override whatever it set for
        ' start position, boxes, taskbar and topmost.
        Me.StartPosition = FormStartPosition.Manual
        WinFormsDialogHelper.ApplyScreenSafeMinimumSize(
            Me,
            New Size(380, 220),
            HorizontalScreenMargin,
            VerticalScreenMargin)
        Me.MaximizeBox = False
        Me.MinimizeBox = True
        Me.ShowInTaskbar = True
        Me.TopMost = True

        _footerPanel = New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 44,
            .BackColor = Color.White,
            .Padding = New Padding(16, 6, 16, 6)
        }

        Dim footerLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        ' The stretching first column pushes the button into the auto-sized right column, so it
        ' stays right-aligned.
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footerLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        btnOK = WinFormsDialogHelper.CreateFeatureButton("开始自动列宽", True)
        btnOK.Size = New Size(118, 28)
        btnOK.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnOK.Margin = New Padding(0, 2, 0, 0)
        AddHandler btnOK.Click, AddressOf btnOK_Click

        footerLayout.Controls.Add(btnOK, 1, 0)
        _footerPanel.Controls.Add(footerLayout)
        Me.Controls.Add(_footerPanel)
        ' Pressing Enter runs btnOK_Click, with the same validation as a click.
        Me.AcceptButton = btnOK

        _contentHost = New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .AutoScroll = False
        }
        AddHandler _contentHost.Resize, AddressOf ContentHost_Resize
        Me.Controls.Add(_contentHost)

        ' Bounds of both panels are set in LayoutContent, not here.
        _rangePanel = New Panel With {
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(_rangePanel, themeColor)

        lblRangeDisplay = New Label With {
            .Text = "当前选择: (未选择)",
            .Dock = DockStyle.Fill,
            .BackColor = Color.Transparent,
            .ForeColor = themeColor,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold),
            .Padding = New Padding(10, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        _rangePanel.Controls.Add(lblRangeDisplay)
        _contentHost.Controls.Add(_rangePanel)

        _sectionPanel = New Panel With {
            .BackColor = Color.White
        }
        WinFormsDialogHelper.AddFeatureBorder(_sectionPanel, themeColor)
        WinFormsDialogHelper.AddSectionTitle(_sectionPanel, "1. 打印页面")
        _contentHost.Controls.Add(_sectionPanel)

        Dim orientationHint As New Label With {
            .Text = "纸张方向",
            .AutoSize = True,
            .ForeColor = hintColor,
            .BackColor = Color.Transparent
        }
        _sectionPanel.Controls.Add(orientationHint)

        ' Index 0 is portrait and 1 is landscape; the index, not the text, goes to the view model.
        cmbOrientation = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        cmbOrientation.Items.Add("A4 纵向")
        cmbOrientation.Items.Add("A4 横向")
        _sectionPanel.Controls.Add(cmbOrientation)

        Dim marginHint As New Label With {
            .Text = "页边距",
            .AutoSize = True,
            .ForeColor = hintColor,
            .BackColor = Color.Transparent
        }
        _sectionPanel.Controls.Add(marginHint)

        cmbMargin = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        ' Preset indexes 0 normal, 1 wide, 2 narrow must match the Select Case in
        ' FillMarginInputsFromPreset and in IsCustomMarginInput.
        cmbMargin.Items.Add("常规")
        cmbMargin.Items.Add("宽")
        cmbMargin.Items.Add("窄")
        ' Each preset change overwrites all six boxes, which discards manual edits.
        AddHandler cmbMargin.SelectedIndexChanged, AddressOf cmbMargin_SelectedIndexChanged
        _sectionPanel.Controls.Add(cmbMargin)

        txtLeftMargin = CreateMarginTextBox()
        txtRightMargin = CreateMarginTextBox()
        txtTopMargin = CreateMarginTextBox()
        txtBottomMargin = CreateMarginTextBox()
        txtHeaderMargin = CreateMarginTextBox()
        txtFooterMargin = CreateMarginTextBox()

        ' These labels have no fields. FindLabel finds them by exact text, so each text here must
        ' equal the labelText passed to LayoutMarginInputPair.
        _sectionPanel.Controls.AddRange(New Control() {
            CreateSmallMarginLabel("左"), txtLeftMargin,
            CreateSmallMarginLabel("右"), txtRightMargin,
            CreateSmallMarginLabel("上"), txtTopMargin,
            CreateSmallMarginLabel("下"), txtBottomMargin,
            CreateSmallMarginLabel("页眉"), txtHeaderMargin,
            CreateSmallMarginLabel("页脚"), txtFooterMargin
        })

        ' The numbers repeat the preset values in FillMarginInputsFromPreset; change both
        ' together.
        Dim marginTip = "常规：左右 1.78 cm，上下 1.91 cm，页眉/页脚 0.76 cm" & Environment.NewLine &
                        "宽：上下左右 2.54 cm，页眉/页脚 1.27 cm" & Environment.NewLine &
                        "窄：上下左右 0.64 cm，页眉/页脚 0.76 cm"
        Dim tip As New ToolTip With {
            .AutoPopDelay = 12000,
            .InitialDelay = 300,
            .ReshowDelay = 100,
            .ShowAlways = True
        }
        tip.SetToolTip(marginHint, marginTip)
        tip.SetToolTip(cmbMargin, marginTip)

        _lblTip = New Label With {
            .AutoSize = False,
            .ForeColor = hintColor,
            .BackColor = Color.Transparent,
            .Text = marginTip,
            .Visible = True
        }
        _sectionPanel.Controls.Add(_lblTip)

        ' Starts hidden. LayoutSectionPanel then gives it zero height and only adds a 10 px gap.
        _lblSelectionTip = New Label With {
            .AutoSize = False,
            .ForeColor = hintColor,
            .BackColor = Color.Transparent,
            .Text = "如果当前只选中一个单元格，系统会自动扩展到当前数据区域；如果是多区域选择，会按包围矩形统一处理。",
            .Visible = False
        }
        _sectionPanel.Controls.Add(_lblSelectionTip)

        AddHandler Me.Load, Sub()
                                If cmbOrientation IsNot Nothing Then cmbOrientation.Focus()
                            End Sub
    End Sub

    ''' <summary>
    ''' Skipped until construction-time sizing is done; afterwards any resize of the content host
    ''' re-runs layout.
    ''' </summary>
    Private Sub ContentHost_Resize(sender As Object, e As EventArgs)
        If _contentHost IsNot Nothing AndAlso _screenAdapted Then
            LayoutContent()
        End If
    End Sub

    Private Sub LoadStateToControls()
        Dim state = _viewModel.State
        ' A stored index of -1 maps to the first item through Math.Max.
        If cmbOrientation IsNot Nothing Then cmbOrientation.SelectedIndex = Math.Max(0, state.OrientationIndex)
        If cmbMargin IsNot Nothing Then cmbMargin.SelectedIndex = Math.Max(0, state.MarginIndex)
        ' Only the two indexes come from state. The margin boxes are always refilled from the
        ' selected preset, even if the SelectedIndexChanged event did not fire.
        FillMarginInputsFromPreset()
        UpdateSelectionDisplay()
    End Sub

    Private Sub UpdateSelectionFromExcel()
        ' Reads the current selection from the stored Excel reference and feeds it through the
        ' same path as selection events.
        Dim address = BeautifyColumnWidthExcelHelper.GetSelectionAddress(_excelApp)
        UpdateSelectionAddress(address)
    End Sub

    Private Sub UpdateSelectionAddress(address As String)
        _viewModel.UpdateSelectionAddress(address)
        UpdateSelectionDisplay()
    End Sub

    Private Sub UpdateSelectionDisplay()
        If lblRangeDisplay IsNot Nothing Then
            lblRangeDisplay.Text = _viewModel.GetSelectionDisplayText()
        End If
    End Sub

    ''' <summary>
    ''' Missing controls are sent as -1 or an empty string. The custom flag is true when any box
    ''' differs from the selected preset's text.
    ''' </summary>
    Private Sub SyncStateFromControls()
        _viewModel.UpdateFormState(
            If(cmbOrientation Is Nothing, -1, cmbOrientation.SelectedIndex),
            If(cmbMargin Is Nothing, -1, cmbMargin.SelectedIndex),
            IsCustomMarginInput(),
            If(txtLeftMargin Is Nothing, "", txtLeftMargin.Text),
            If(txtRightMargin Is Nothing, "", txtRightMargin.Text),
            If(txtTopMargin Is Nothing, "", txtTopMargin.Text),
            If(txtBottomMargin Is Nothing, "", txtBottomMargin.Text),
            If(txtHeaderMargin Is Nothing, "", txtHeaderMargin.Text),
            If(txtFooterMargin Is Nothing, "", txtFooterMargin.Text))
    End Sub

    ''' <summary>
    ''' Sizing happens in stages. First the client size comes from the helper and a layout pass
    ''' measures the content height. Bounds are then applied for that height, and layout runs again
    ''' for the new width. Fonts are scaled, and layout runs a third time because the new font
    ''' changes the measured tip heights. Finally the client height is set to exactly content plus
    ''' footer, and the size is frozen.
    ''' </summary>
    Private Sub ApplyAdaptiveWindowSize()
        Dim clientSize = WinFormsDialogHelper.GetAdaptiveClientSize(
            Me,
            New Size(DefaultClientWidth, DefaultClientHeight),
            New Size(360, 240),
            HorizontalScreenMargin,
            VerticalScreenMargin)

        Me.ClientSize = clientSize
        LayoutContent()

        Dim fullHeight = _contentHeight + _footerPanel.Height
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(
            Me,
            New Size(clientSize.Width, fullHeight),
            New Size(360, 200),
            Nothing,
            False,
            HorizontalScreenMargin,
            VerticalScreenMargin,
            True)

        LayoutContent()

        Dim fontScale = WinFormsDialogHelper.GetAdaptiveFontScale(
            Me,
            New Size(DefaultClientWidth, DefaultClientHeight),
            0.9!,
            1.08!)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8.0!, 10.5!)

        LayoutContent()

        Dim adaptedClientSize = Me.ClientSize
        Me.ClientSize = New Size(adaptedClientSize.Width, _contentHeight + _footerPanel.Height)
        ' Equal minimum and maximum size prevent the user from resizing the dialog.
        MinimumSize = Size
        MaximumSize = Size
    End Sub

    Private Sub LayoutContent()
        If _contentHost Is Nothing OrElse _rangePanel Is Nothing OrElse _sectionPanel Is Nothing Then Return

        ' Width is at least 300; e.g. a 520 px host gives 520 - 32 = 488.
        Dim contentWidth = Math.Max(300, _contentHost.ClientSize.Width - OuterMargin * 2)
        Dim currentY = OuterMargin

        ' The range bar is 34 px tall with a 10 px gap, so the section starts at y = 16 + 34 + 10
        ' = 60.
        _rangePanel.SetBounds(OuterMargin, currentY, contentWidth, 34)
        currentY += _rangePanel.Height + 10

        Dim sectionHeight = LayoutSectionPanel(contentWidth)
        _sectionPanel.SetBounds(OuterMargin, currentY, contentWidth, sectionHeight)
        currentY += sectionHeight + 8

        ' E.g. a 250 px section gives 60 + 250 + 8 + 16 = 334.
        _contentHeight = currentY + OuterMargin
    End Sub

    Private Function LayoutSectionPanel(contentWidth As Integer) As Integer
        Dim innerLeft As Integer = 18
        Dim comboLeft As Integer = 94
        ' At 460 px or more, the margin boxes sit to the right of the combos; below that they
        ' stack under the combos. Combo width example: 488 gives Min(180, Max(140, 368)) = 180.
        ' 400 gives Min(400 - 94 - 18 = 288, Max(140, 280)) = 280.
        Dim singleColumn As Boolean = contentWidth >= 460
        Dim comboWidth As Integer = Math.Min(If(singleColumn, 180, contentWidth - comboLeft - 18), Math.Max(140, contentWidth - 120))
        Dim innerWidth As Integer = Math.Max(240, contentWidth - 36)
        ' 96 is just below the margin combo, which ends at 62 + 26 = 88.
        Dim currentY As Integer = 96

        Dim orientationLabel = FindLabel("纸张方向")
        Dim marginLabel = FindLabel("页边距")
        If orientationLabel IsNot Nothing Then orientationLabel.Location = New Point(innerLeft, 36)
        If cmbOrientation IsNot Nothing Then cmbOrientation.SetBounds(comboLeft, 32, comboWidth, 26)
        If marginLabel IsNot Nothing Then marginLabel.Location = New Point(innerLeft, 66)
        If cmbMargin IsNot Nothing Then cmbMargin.SetBounds(comboLeft, 62, comboWidth, 26)

        Dim inputWidth As Integer = 42
        If singleColumn Then
            Dim marginColumnWidth As Integer = 190
            ' At 488 px this is Max(94 + 180 + 10 = 284, 488 - 190 = 298) = 298, and the stacked
            ' inputs start at 352.
            Dim rightMarginLeft As Integer = Math.Max(comboLeft + comboWidth + 10, contentWidth - marginColumnWidth)
            Dim rightInputLeft As Integer = rightMarginLeft + 54
            Dim fixedLabelWidth As Integer = 32

            ' The boxes are laid out like a page: header and top above, left and right side by
            ' side in the middle row, bottom and footer below.
            LayoutMarginInputPair("页眉", txtHeaderMargin, rightInputLeft, 30, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("上", txtTopMargin, rightInputLeft, 58, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("左", txtLeftMargin, rightMarginLeft, 86, inputWidth)
            LayoutMarginInputPair("右", txtRightMargin, rightMarginLeft + 122, 86, inputWidth)
            LayoutMarginInputPair("下", txtBottomMargin, rightInputLeft, 114, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("页脚", txtFooterMargin, rightInputLeft, 142, inputWidth, fixedLabelWidth)
            ' The right-hand block ends around 166, so text below starts at 176.
            currentY = Math.Max(currentY, 176)
        Else
            Dim leftMarginLeft As Integer = innerLeft
            Dim inputLeft As Integer = leftMarginLeft + 54
            Dim fixedLabelWidth As Integer = 32

            LayoutMarginInputPair("页眉", txtHeaderMargin, inputLeft, 96, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("上", txtTopMargin, inputLeft, 124, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("左", txtLeftMargin, leftMarginLeft, 152, inputWidth)
            LayoutMarginInputPair("右", txtRightMargin, leftMarginLeft + 122, 152, inputWidth)
            LayoutMarginInputPair("下", txtBottomMargin, inputLeft, 180, inputWidth, fixedLabelWidth)
            LayoutMarginInputPair("页脚", txtFooterMargin, inputLeft, 208, inputWidth, fixedLabelWidth)
            currentY = Math.Max(currentY, 242)
        End If

        ' A visible, non-blank tip gets its measured wrapped height; otherwise it collapses to
        ' zero height in place.
        If _lblTip IsNot Nothing AndAlso _lblTip.Visible AndAlso Not String.IsNullOrWhiteSpace(_lblTip.Text) Then
            Dim tipHeight = MeasureTextBlockHeight(_lblTip, innerWidth)
            _lblTip.SetBounds(innerLeft, currentY, innerWidth, tipHeight)
            currentY = _lblTip.Bottom + 6
        ElseIf _lblTip IsNot Nothing Then
            _lblTip.SetBounds(innerLeft, currentY, innerWidth, 0)
        End If

        If _lblSelectionTip IsNot Nothing AndAlso _lblSelectionTip.Visible AndAlso Not String.IsNullOrWhiteSpace(_lblSelectionTip.Text) Then
            Dim selectionTipHeight = MeasureTextBlockHeight(_lblSelectionTip, innerWidth)
            _lblSelectionTip.SetBounds(innerLeft, currentY, innerWidth, selectionTipHeight)
            currentY = _lblSelectionTip.Bottom + 10
        ElseIf _lblSelectionTip IsNot Nothing Then
            _lblSelectionTip.SetBounds(innerLeft, currentY, innerWidth, 0)
            currentY += 10
        End If

        ' The section is never shorter than 98 px.
        Return Math.Max(98, currentY)
    End Function

    Private Function CreateSmallMarginLabel(textValue As String) As Label
        Return New Label With {
            .Text = textValue,
            .AutoSize = False,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    Private Function CreateMarginTextBox() As TextBox
        Dim textBox As New TextBox With {
            .MaxLength = 5,
            .TextAlign = HorizontalAlignment.Center
        }
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(textBox)
        Return textBox
    End Function

    ''' <summary>
    ''' Label width is the fixed width if given; otherwise 32 for multi-character text and 18 for a
    ''' single character. The label is shifted down 4 px to center against the 24 px box. E.g. 左 at
    ''' 298: label 298..316, box at 320, 42 wide. 右 at 420: box at 442.
    ''' </summary>
    Private Sub LayoutMarginInputPair(labelText As String, textBox As TextBox, left As Integer, top As Integer, inputWidth As Integer, Optional fixedLabelWidth As Integer = 0)
        If textBox Is Nothing Then Return

        Dim labelWidth As Integer = If(fixedLabelWidth > 0, fixedLabelWidth, If(labelText.Length > 1, 32, 18))
        Dim label = FindLabel(labelText)
        If label IsNot Nothing Then
            label.SetBounds(left, top + 4, labelWidth, 18)
        End If

        textBox.SetBounds(left + labelWidth + 4, top, inputWidth, 24)
    End Sub

    Private Sub cmbMargin_SelectedIndexChanged(sender As Object, e As EventArgs)
        FillMarginInputsFromPreset()
    End Sub

    Private Sub FillMarginInputsFromPreset()
        ' A missing combo or an unknown index falls back to the normal preset.
        Select Case If(cmbMargin Is Nothing, 0, cmbMargin.SelectedIndex)
            Case 1
                SetMarginInputTexts("2.54", "2.54", "2.54", "2.54", "1.27", "1.27")
            Case 2
                SetMarginInputTexts("0.64", "0.64", "0.64", "0.64", "0.76", "0.76")
            Case Else
                SetMarginInputTexts("1.78", "1.78", "1.91", "1.91", "0.76", "0.76")
        End Select
    End Sub

    Private Sub SetMarginInputTexts(leftValue As String, rightValue As String, topValue As String, bottomValue As String, headerValue As String, footerValue As String)
        If txtLeftMargin IsNot Nothing Then txtLeftMargin.Text = leftValue
        If txtRightMargin IsNot Nothing Then txtRightMargin.Text = rightValue
        If txtTopMargin IsNot Nothing Then txtTopMargin.Text = topValue
        If txtBottomMargin IsNot Nothing Then txtBottomMargin.Text = bottomValue
        If txtHeaderMargin IsNot Nothing Then txtHeaderMargin.Text = headerValue
        If txtFooterMargin IsNot Nothing Then txtFooterMargin.Text = footerValue
    End Sub

    ''' <summary>
    ''' Compares trimmed text to the preset strings with an ordinal comparison. So 2.5 against 2.54
    ''' counts as custom, and so does 1.780 against 1.78, even though the numbers are equal.
    ''' </summary>
    Private Function IsCustomMarginInput() As Boolean
        Dim defaults As String()
        Select Case If(cmbMargin Is Nothing, 0, cmbMargin.SelectedIndex)
            Case 1
                defaults = New String() {"2.54", "2.54", "2.54", "2.54", "1.27", "1.27"}
            Case 2
                defaults = New String() {"0.64", "0.64", "0.64", "0.64", "0.76", "0.76"}
            Case Else
                defaults = New String() {"1.78", "1.78", "1.91", "1.91", "0.76", "0.76"}
        End Select

        Dim currentValues = New String() {
            If(txtLeftMargin Is Nothing, "", txtLeftMargin.Text.Trim()),
            If(txtRightMargin Is Nothing, "", txtRightMargin.Text.Trim()),
            If(txtTopMargin Is Nothing, "", txtTopMargin.Text.Trim()),
            If(txtBottomMargin Is Nothing, "", txtBottomMargin.Text.Trim()),
            If(txtHeaderMargin Is Nothing, "", txtHeaderMargin.Text.Trim()),
            If(txtFooterMargin Is Nothing, "", txtFooterMargin.Text.Trim())
        }

        For index = 0 To defaults.Length - 1
            If Not String.Equals(currentValues(index), defaults(index), StringComparison.Ordinal) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function FindLabel(textValue As String) As Label
        ' Returns the first label whose text matches exactly, in Controls order, or Nothing.
        For Each ctrl As Control In _sectionPanel.Controls
            Dim label = TryCast(ctrl, Label)
            If label IsNot Nothing AndAlso String.Equals(label.Text, textValue, StringComparison.Ordinal) Then
                Return label
            End If
        Next

        Return Nothing
    End Function

    Private Function MeasureTextBlockHeight(ctrl As Control, width As Integer) As Integer
        ' Measures with word wrapping at the given width and unbounded height. The result is never
        ' below one text line plus 4 px.
        Dim measured = TextRenderer.MeasureText(If(ctrl.Text, ""), ctrl.Font, New Size(Math.Max(1, width), Integer.MaxValue), TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)
        Return Math.Max(ctrl.Font.Height + 4, measured.Height + 2)
    End Function

    ''' <summary>
    ''' On validation failure the dialog shows the message and stays open. On success OnConfirm runs
    ''' before Close, so handlers can still read Options and the controls.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        SyncStateFromControls()

        Dim validation = _viewModel.TryConfirm()
        If Not validation.IsValid Then
            MessageBox.Show(validation.ErrorMessage, validation.ErrorCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        RaiseEvent OnConfirm(Me, EventArgs.Empty)
        Me.Close()
    End Sub

End Class
