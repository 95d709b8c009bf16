' A progress window for sheet merging with one status label and a 0–100 bar. Control placement is
' left to the shared layout helper. UpdateStatus clamps the percentage, fills in a placeholder for
' blank text, and pumps pending window messages so the window stays live during long work on the
' UI thread.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class MergeProgressDialog
    Inherits Form

    Private ReadOnly _lblStatus As Label
    Private ReadOnly _progressBar As ProgressBar

    Public Sub New()
        Text = "工作表合并"
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ControlBox = False
        BackColor = Color.White
        TopMost = True
        ShowInTaskbar = False
        Font = New Font("Microsoft YaHei UI", 9)
        AutoScaleMode = AutoScaleMode.Dpi

        _lblStatus = New Label() With {
            .Text = "准备中...",
            .AutoEllipsis = True,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoSize = False
        }
        Controls.Add(_lblStatus)

        _progressBar = New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        Controls.Add(_progressBar)
        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, _lblStatus, _progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        If IsDisposed Then
            Return
        End If
        ' The value is clamped to the bar's own range, so 150 becomes 100 and −3 becomes 0, and
        ' the Value setter never throws.
        Dim safe As Integer = Math.Max(_progressBar.Minimum, Math.Min(_progressBar.Maximum, percent))
        ' Blank or Nothing text is replaced with a fixed "processing" placeholder, so the label is
        ' never empty.
        _lblStatus.Text = If(String.IsNullOrWhiteSpace(statusText), "处理中...", statusText)
        _progressBar.Value = safe
        _progressBar.Refresh()
        ' DoEvents runs queued window messages here. That keeps the dialog painted, but other
        ' queued UI events can also run inside this call.
        Application.DoEvents()
    End Sub
End Class
