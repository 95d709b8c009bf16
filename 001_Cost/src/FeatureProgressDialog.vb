' A topmost progress window that shows a status line above a 0–100 bar and cannot be closed by the
' user. The caller shows it, then calls UpdateStatus repeatedly while doing its work on the same
' thread; each call repaints and pumps pending messages so the window stays drawn.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class FeatureProgressDialog
    Inherits Form

    Private ReadOnly _statusLabel As Label
    Private ReadOnly _progressBar As ProgressBar

    Public Sub New(title As String)
        MyBase.New()

        ' A null or whitespace title falls back to a default caption.
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, If(String.IsNullOrWhiteSpace(title), "处理中", title), New Size(420, 120), New Size(320, 120), New Size(), False, True)
        TopMost = True
        ShowInTaskbar = False
        ' Hiding the control box removes the title-bar close button, so the user cannot dismiss
        ' the dialog mid-task.
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False

        ' The first row gives the label all leftover height; the second is a fixed 26-pixel row
        ' for the bar.
        Dim rootLayout = WinFormsDialogHelper.CreateFeatureRootLayout(New Padding(20, 16, 20, 18),
                                                                      New RowStyle(SizeType.Percent, 100.0F),
                                                                      New RowStyle(SizeType.Absolute, 26.0F))
        Controls.Add(rootLayout)

        _statusLabel = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True,
            .Text = "正在处理..."
        }
        rootLayout.Controls.Add(_statusLabel, 0, 0)

        _progressBar = New ProgressBar() With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        rootLayout.Controls.Add(_progressBar, 0, 1)

        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' Calls after the dialog has been disposed are ignored instead of touching disposed
        ' controls.
        If IsDisposed Then Return

        ' ProgressBar.Value throws outside Minimum..Maximum, so the percent is clamped first: -5
        ' becomes 0 and 130 becomes 100.
        If percent < 0 Then percent = 0
        If percent > 100 Then percent = 100

        _statusLabel.Text = If(statusText, "")
        _progressBar.Value = percent
        Refresh()
        ' DoEvents processes queued paint and input messages, which can re-enter other handlers
        ' during the update.
        Application.DoEvents()
    End Sub
End Class
