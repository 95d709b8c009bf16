' Three WinForms dialogs: a text prompt with a grey placeholder, a progress window for batch CAD
' attribute extraction, and a CAD connection progress window with a cancel flag. Each builds a
' single-column TableLayoutPanel and then hands sizing, font scaling and text backgrounds to
' WinFormsDialogHelper. The prompt returns its text through InputValue, which is filled in during
' FormClosing only when the dialog closes with OK. The two progress windows are driven by the
' caller through UpdateStatus or UpdateProgress, which clamp the percent to 0..100, repaint at
' once and swallow any error.
Imports System.Drawing
Imports System.Windows.Forms


''' <summary>
''' Modal prompt: the caller shows it, checks for DialogResult.OK, then reads InputValue.
''' </summary>
Public Class InputDialog
    Inherits Form

    Private txtInput As TextBox
    Private btnOK As Button
    Private btnCancel As Button
    Private pnlInput As Panel
    ''' <summary>
    ''' Starts empty and is assigned only when the dialog closes with OK, so after Cancel it still
    ''' holds its earlier value.
    ''' </summary>
    Public Property InputValue As String = ""

    Public Sub New(prompt As String, watermark As String)
        InitializeUI(prompt, watermark)
        ' Runs after InitializeUI so that every control built there already exists when
        ' backgrounds are adjusted.
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Sub InitializeUI(prompt As String, watermark As String)
        Me.Text = prompt
        ' The property assignments below come after this helper call, so they take effect even if
        ' the helper sets the same properties.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(360, 128), New Size(320, 120))
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.AutoScroll = True
        Me.TopMost = True
        Me.ShowInTaskbar = False

        Dim rootLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(14, 12, 14, 12),
            .BackColor = Color.White
        }
        ' Prompt row fits its label, the input row is fixed at 34 px to hold the 26 px text panel,
        ' and the button row takes the remaining height.
        rootLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Me.Controls.Add(rootLayout)

        Dim lblPrompt As New Label With {
            .Text = prompt,
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 9),
            .Margin = New Padding(0, 0, 0, 6)
        }
        rootLayout.Controls.Add(lblPrompt, 0, 0)

        txtInput = New TextBox()
        SetWatermark(txtInput, watermark)
        ' The TextBox is wrapped in a helper-built panel, and that panel, not the TextBox, is what
        ' goes into the layout.
        pnlInput = WinFormsDialogHelper.CreateFeatureTextBoxPanel(txtInput, 100, 26)
        pnlInput.Dock = DockStyle.Fill
        pnlInput.Margin = New Padding(0, 0, 0, 10)
        rootLayout.Controls.Add(pnlInput, 0, 1)

        Dim pnlButtons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .AutoSize = False,
            .Margin = New Padding(0),
            .Padding = Padding.Empty
        }
        rootLayout.Controls.Add(pnlButtons, 0, 2)

        btnOK = WinFormsDialogHelper.CreateFeatureButton("确定", True)
        btnOK.Size = New Size(80, 30)
        btnOK.Margin = New Padding(8, 4, 0, 0)
        btnOK.DialogResult = DialogResult.OK

        btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnCancel.Size = New Size(80, 30)
        btnCancel.Margin = New Padding(8, 4, 0, 0)
        btnCancel.DialogResult = DialogResult.Cancel

        ' With right-to-left flow the first control added sits at the far right, so Cancel ends up
        ' rightmost and OK to its left.
        pnlButtons.Controls.Add(btnCancel)
        pnlButtons.Controls.Add(btnOK)

        ' Enter and Esc trigger these buttons, and because each button has a DialogResult,
        ' clicking either one closes the modal dialog with that result.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel

        ' Bounds and font scale are applied only after all controls exist, so the scaling reaches
        ' every child.
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(Me, New Size(360, 128), Me.MinimumSize, New Size(360, 128), True, 48, 72, True)
        Dim dialogFontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(360, 128), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, dialogFontScale, 8.0F, 10.5F)

        ' The text is read while the form is closing, before its controls go away, and only for
        ' OK. If the box was never focused, Text still holds the placeholder: with watermark
        ' "name" and an untouched box, Text is "name", so InputValue becomes "". Typing exactly
        ' the placeholder text gives "" as well.
        AddHandler Me.FormClosing, Sub(s As Object, e As FormClosingEventArgs)
                                       If Me.DialogResult = DialogResult.OK Then
                                           Me.InputValue = If(Me.txtInput.Text, "").Trim()
                                           ' If it's watermark text, treat as empty
                                           If Me.InputValue = watermark Then Me.InputValue = ""
                                       End If
                                   End Sub
    End Sub

    ''' <summary>
    ''' Imitates a placeholder through Text and ForeColor. The isWatermark flag is captured by all
    ''' three lambdas, so they share one state per TextBox.
    ''' </summary>
    Private Sub SetWatermark(txt As TextBox, watermarkText As String)
        Dim isWatermark As Boolean = True
        Dim setWatermarkAction As Action =
            Sub()
                If isWatermark Then
                    txt.Text = watermarkText
                    txt.ForeColor = Color.Gray
                End If
            End Sub

        ' With no TextBox given, no placeholder is shown and no handlers are attached.
        If txt IsNot Nothing Then
            setWatermarkAction.Invoke()

            ' Clears the box only while the placeholder is showing, so text the user typed
            ' survives later focus changes.
            AddHandler txt.Enter, Sub(s, e)
                                      If isWatermark Then
                                          txt.Text = ""
                                          txt.ForeColor = Color.Black
                                          isWatermark = False
                                      End If
                                  End Sub

            ' An empty or whitespace-only box gets the grey placeholder back, which replaces any
            ' whitespace the user typed.
            AddHandler txt.Leave, Sub(s, e)
                                      If String.IsNullOrWhiteSpace(txt.Text) Then
                                          isWatermark = True
                                          setWatermarkAction.Invoke()
                                      End If
                                  End Sub
        End If
    End Sub
End Class

' ====== CAD批量提取属性进度对话框 ======
Friend Class CadExtractProgressDialog
    Inherits Form

    ''' <summary>
    ''' Status line and bar, updated only through UpdateStatus.
    ''' </summary>
    Private ReadOnly lblStatus As Label
    Private ReadOnly progressBar As ProgressBar
    Private ReadOnly _rootLayout As TableLayoutPanel

    ''' <summary>
    ''' The ControlBox is hidden, so the title bar has no close box and the caller is the one that
    ''' closes this window.
    ''' </summary>
    Public Sub New()
        Me.Text = "CAD提取"
        Me.StartPosition = FormStartPosition.Manual
        Me.ControlBox = False
        Me.TopMost = True

        _rootLayout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(20, 16, 20, 18),
            .BackColor = Color.White
        }
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        Me.Controls.Add(_rootLayout)

        lblStatus = New Label With {
            .Text = "准备中...",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 0, 0, 8)
        }
        _rootLayout.Controls.Add(lblStatus, 0, 0)

        progressBar = New ProgressBar With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous,
            .Margin = New Padding(0)
        }
        _rootLayout.Controls.Add(progressBar, 0, 1)
        ' Positioning of the label and bar and the window size are left to the helper, with
        ' 430x120 as the preferred size and 330x120 as the minimum.
        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(
            Me,
            lblStatus,
            progressBar,
            New Size(430, 120),
            New Size(330, 120))
        Dim progressFontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(430, 120), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, progressFontScale, 8.0F, 11.0F)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Called by the caller as work advances. Refresh repaints at once instead of waiting for the
    ''' message loop, so the new text and value show even while the calling thread stays busy.
    ''' </summary>
    Public Sub UpdateStatus(statusText As String, percent As Integer)
        If Me.IsDisposed Then Return
        Try
            lblStatus.Text = statusText
            ' ProgressBar.Value throws outside Minimum..Maximum, so the value is clamped first:
            ' 130 becomes 100 and -5 becomes 0.
            If percent < 0 Then percent = 0
            If percent > 100 Then percent = 100
            progressBar.Value = percent
            Me.Refresh()
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Connection progress window with a title, status, bar, hint and a Cancel button that only raises
''' a flag.
''' </summary>
Friend Class CadStartupProgressDialog
    Inherits Form

    Private ReadOnly lblTitle As Label
    Private ReadOnly lblStatus As Label
    Private ReadOnly lblTip As Label
    Private ReadOnly progressBar As ProgressBar
    Private ReadOnly btnCancel As Button
    Private ReadOnly _rootLayout As TableLayoutPanel
    Private ReadOnly _buttonPanel As FlowLayoutPanel
    ''' <summary>
    ''' Set only by the Cancel button and never cleared. The window stays open, so the caller has to
    ''' poll this flag to stop its work.
    ''' </summary>
    Public Property IsCancelled As Boolean = False

    Public Sub New()
        Me.Text = "CAD 连接"
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(460, 190), New Size(340, 180))
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ControlBox = False
        Me.TopMost = True
        Me.ShowInTaskbar = False

        _rootLayout = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(20, 14, 20, 16),
            .BackColor = Color.White
        }
        ' Title and status take 28 px each, the bar 26 px and the button row 36 px, while the hint
        ' row absorbs any extra height.
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        Me.Controls.Add(_rootLayout)

        lblTitle = New Label With {
            .Text = "正在连接 AutoCAD",
            .Dock = DockStyle.Fill,
            .Font = New Font("Microsoft YaHei UI", 11, FontStyle.Bold),
            .ForeColor = Color.FromArgb(33, 33, 33),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0)
        }
        _rootLayout.Controls.Add(lblTitle, 0, 0)

        lblStatus = New Label With {
            .Text = "准备中...",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(80, 80, 80),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0)
        }
        _rootLayout.Controls.Add(lblStatus, 0, 1)

        progressBar = New ProgressBar With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous,
            .Margin = New Padding(0, 2, 0, 4)
        }
        _rootLayout.Controls.Add(progressBar, 0, 2)

        lblTip = New Label With {
            .Text = "首次启动可能需要 30~60 秒，请耐心等待",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(160, 160, 160),
            .Font = New Font("Microsoft YaHei UI", 8.5F),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 4, 0, 4)
        }
        _rootLayout.Controls.Add(lblTip, 0, 3)

        _buttonPanel = New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = New Padding(0),
            .Padding = Padding.Empty
        }
        _rootLayout.Controls.Add(_buttonPanel, 0, 4)

        btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        btnCancel.Size = New Size(80, 30)
        btnCancel.Margin = New Padding(8, 3, 0, 0)
        ' Sets no DialogResult and does not close the form. It marks the request, shows a
        ' cancelling message and disables itself so repeated clicks do nothing.
        AddHandler btnCancel.Click,
            Sub(s As Object, ev As EventArgs)
                Me.IsCancelled = True
                lblStatus.Text = "正在取消..."
                btnCancel.Enabled = False
            End Sub
        _buttonPanel.Controls.Add(btnCancel)
        ' Uses 460x190 as the preferred size and 340x180 as the minimum, the same sizes given to
        ' the base style above.
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(Me, New Size(460, 190), New Size(340, 180))
        Dim progressFontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(460, 190), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, progressFontScale, 8.0F, 11.0F)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' A Nothing or empty title keeps the current title, while the status text is always replaced.
    ''' Pulse is reached only when the earlier lines succeed, so an exception in the update skips
    ''' it.
    ''' </summary>
    Public Sub UpdateProgress(title As String, statusText As String, percent As Integer)
        If Me.IsDisposed Then Return
        Try
            If Not String.IsNullOrEmpty(title) Then lblTitle.Text = title
            lblStatus.Text = statusText
            If percent < 0 Then percent = 0
            If percent > 100 Then percent = 100
            progressBar.Value = percent
            Me.Refresh()
            AddInExecutionGuard.Pulse()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Passes Nothing as the title, so the current title stays and only the status and bar change.
    ''' </summary>
    Public Sub UpdateStatus(statusText As String, percent As Integer)
        UpdateProgress(Nothing, statusText, percent)
    End Sub
End Class
