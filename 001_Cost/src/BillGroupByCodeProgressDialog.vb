''' <summary>
''' Shows a small status window with a text line above a continuous 0–100 progress bar, with no
''' title-bar close button. Callers drive it by calling UpdateStatus repeatedly from their own loop.
''' Each call repaints the bar and pumps pending window messages, so the window keeps updating while
''' the work runs on the same thread.
''' </summary>
Friend Class BillGroupByCodeProgressDialog
    Inherits Form

    Private ReadOnly _lblStatus As Label
    Private ReadOnly _progressBar As ProgressBar

    Public Sub New()
        Text = "按编码创建分级"
        StartPosition = FormStartPosition.Manual
        ControlBox = False

        _lblStatus = New Label() With {
            .Text = "准备中...",
            .AutoEllipsis = True,
            .Dock = DockStyle.Top,
            .Height = 42,
            .Padding = New Padding(18, 14, 18, 0),
            .ForeColor = Color.FromArgb(50, 50, 50)
        }

        _progressBar = New ProgressBar() With {
            .Dock = DockStyle.Top,
            .Height = 22,
            .Minimum = 0,
            .Maximum = 100,
            .Style = ProgressBarStyle.Continuous,
            .Margin = New Padding(18, 0, 18, 0)
        }

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, _lblStatus, _progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        If IsDisposed Then Return

        ' Clamps to the bar's range, so 130 becomes 100 and -5 becomes 0, because assigning a
        ' Value outside Minimum..Maximum throws.
        Dim safePercent = Math.Max(_progressBar.Minimum, Math.Min(_progressBar.Maximum, percent))
        _lblStatus.Text = If(String.IsNullOrWhiteSpace(statusText), "处理中...", statusText)
        _progressBar.Value = safePercent
        _progressBar.Refresh()
        Application.DoEvents()
    End Sub
End Class
