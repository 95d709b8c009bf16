' Shows a small progress window for a translation job and exposes it to the worker through
' ITranslateProgress, so the worker can push status text and poll for cancellation. Report may be
' called from any thread; it marshals itself onto the UI thread, switches the bar to marquee and
' redraws the status line. A 500 ms timer animates trailing dots and an elapsed-seconds counter on
' that same line, and is stopped and disposed on close. Cancellation is cooperative: the button
' only sets a flag that the caller must read.
Imports Cost.零星工具箱.翻译

Public Class TranslateProgressDialog
    Implements ITranslateProgress

    ''' <summary>
    ''' Captured at construction, so the elapsed seconds count from dialog creation, not from the
    ''' first Report.
    ''' </summary>
    Private ReadOnly _startedAt As DateTime = DateTime.Now
    Private _lastStatusText As String = ""
    ''' <summary>
    ''' Cycles 0 to 3 and sets how many dots follow the status text.
    ''' </summary>
    Private _animationFrame As Integer
    ''' <summary>
    ''' Set only by the cancel button and never reset, so once true it stays true for the dialog's
    ''' lifetime.
    ''' </summary>
    Private _cancelRequested As Boolean

    Public Sub New()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "正在翻译",
            New Size(380, 150),
            New Size(380, 150),
            New Size(),
            True,
            True)
        MaximizeBox = False
        MinimizeBox = False

        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.ColumnCount = 1
        layout.RowCount = 4
        layout.Padding = New Padding(14, 12, 14, 12)
        layout.BackColor = Color.White
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        Controls.Add(layout)

        _titleLabel = New Label()
        _titleLabel.Dock = DockStyle.Fill
        _titleLabel.Text = "正在翻译..."
        _titleLabel.TextAlign = ContentAlignment.MiddleLeft
        _titleLabel.AutoEllipsis = True
        layout.Controls.Add(_titleLabel, 0, 0)

        _countLabel = New Label()
        _countLabel.Dock = DockStyle.Fill
        _countLabel.Text = "AI 正在处理选区文本，请稍候。"
        _countLabel.TextAlign = ContentAlignment.MiddleLeft
        _countLabel.ForeColor = Color.FromArgb(85, 85, 85)
        layout.Controls.Add(_countLabel, 0, 1)

        _progressBar = New ProgressBar()
        _progressBar.Dock = DockStyle.Fill
        _progressBar.Minimum = 0
        _progressBar.Maximum = 100
        _progressBar.Value = 0
        ' Takes effect only after Report switches Style to Marquee; until then the bar sits at 0.
        _progressBar.MarqueeAnimationSpeed = 30
        layout.Controls.Add(_progressBar, 0, 2)

        Dim statusLayout As New TableLayoutPanel()
        statusLayout.Dock = DockStyle.Fill
        statusLayout.ColumnCount = 2
        statusLayout.BackColor = Color.White
        statusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Fixed 86-pixel column fits the 76-pixel cancel button; the status label takes the
        ' remaining width.
        statusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86))
        layout.Controls.Add(statusLayout, 0, 3)

        _statusLabel = New Label()
        _statusLabel.Dock = DockStyle.Fill
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusLabel.AutoEllipsis = True
        _statusLabel.ForeColor = Color.FromArgb(85, 85, 85)
        statusLayout.Controls.Add(_statusLabel, 0, 0)
        Dim cancelButton As Button = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        cancelButton.Size = New Size(76, 28)
        cancelButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Does not close the form or stop the work; disabling the button blocks repeat clicks
        ' until the worker sees the flag.
        AddHandler cancelButton.Click,
            Sub()
                _cancelRequested = True
                cancelButton.Enabled = False
                _statusLabel.Text = "正在取消..."
            End Sub
        statusLayout.Controls.Add(cancelButton, 1, 0)

        ' A Windows Forms Timer ticks on the UI thread, so the tick handler can touch controls
        ' without Invoke.
        _animationTimer = New Timer()
        _animationTimer.Interval = 500
        AddHandler _animationTimer.Tick, AddressOf AnimationTimerTick
        _animationTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopping before Dispose keeps Tick from firing on a closed form; errors are swallowed so the
    ''' base handler still runs.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            If _animationTimer IsNot Nothing Then
                _animationTimer.Stop()
                _animationTimer.Dispose()
            End If
        Catch
        End Try

        MyBase.OnFormClosed(e)
    End Sub

    Public ReadOnly Property IsCancellationRequested As Boolean Implements ITranslateProgress.IsCancellationRequested
        Get
            Return _cancelRequested
        End Get
    End Property

    Public Sub Report(current As Integer,
                      total As Integer,
                      batchIndex As Integer,
                      batchCount As Integer,
                      statusText As String) Implements ITranslateProgress.Report
        If IsDisposed Then Return

        ' From a worker thread the same call is queued asynchronously on the UI thread; a
        ' BeginInvoke failure while the form is closing is swallowed so reporting never throws
        ' into the worker.
        If InvokeRequired Then
            Try
                BeginInvoke(New Action(Of Integer, Integer, Integer, Integer, String)(AddressOf Report),
                            current, total, batchIndex, batchCount, statusText)
            Catch
            End Try
            Return
        End If

        ' The numeric arguments are not displayed; only statusText changes what is shown.
        If _progressBar.Style <> ProgressBarStyle.Marquee Then
            _progressBar.Style = ProgressBarStyle.Marquee
        End If
        _titleLabel.Text = "正在翻译..."
        _countLabel.Text = "AI 正在处理选区文本，请稍候。"
        ' Null is stored as empty so the status line falls back to the default text.
        _lastStatusText = If(statusText, "")
        UpdateAnimatedStatus()
        Try
            ' Forces an immediate repaint so the new text appears even if the UI thread is busy.
            Refresh()
        Catch
        End Try
    End Sub

    Private Sub AnimationTimerTick(sender As Object, e As EventArgs)
        If IsDisposed Then Return
        ' Frame 3 wraps to 0, so the dots run "", ".", "..", "..." and repeat every two seconds.
        _animationFrame = (_animationFrame + 1) Mod 4
        If _progressBar.Value > 0 AndAlso _progressBar.Value < 100 Then
            _progressBar.Value = Math.Min(100, _progressBar.Value)
        End If
        UpdateAnimatedStatus()
    End Sub

    Private Sub UpdateAnimatedStatus()
        If _statusLabel Is Nothing Then Return
        Dim elapsed As TimeSpan = DateTime.Now - _startedAt
        Dim dots As String = New String("."c, _animationFrame)
        ' The cancelling text overrides any worker status; blank status falls back to the default.
        Dim baseText As String =
            If(_cancelRequested, "正在取消",
               If(String.IsNullOrWhiteSpace(_lastStatusText), "正在翻译", _lastStatusText))
        ' E.g. status "batch 2", frame 2, 7.6 s elapsed gives "batch 2..  8s", since CInt rounds
        ' to nearest.
        _statusLabel.Text = baseText & dots & "  " & CInt(elapsed.TotalSeconds).ToString() & "s"
    End Sub
End Class
