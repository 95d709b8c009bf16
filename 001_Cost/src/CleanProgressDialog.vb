' A small always-on-top window that shows one status line and a 0–100 progress bar while cleaning
' runs. The constructor builds the two controls, and UpdateStatus is the only way the caller
' changes them.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class CleanProgressDialog
    Inherits Form

    Private ReadOnly lblStatus As Label
    Private ReadOnly progressBar As ProgressBar

    Public Sub New()
        Me.Text = "清单数据清洗"
        Me.Width = 400
        Me.Height = 130
        Me.FormBorderStyle = FormBorderStyle.Sizable
        ' With Manual start position the window opens at whatever Location is set before it is
        ' shown, not centred on the screen or owner.
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' Hiding the control box removes the title-bar close button, so the user cannot dismiss
        ' the window while work is still running.
        Me.ControlBox = False
        Me.BackColor = Color.White
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.Font = New Font("Microsoft YaHei UI", 9)
        Me.AutoScaleMode = AutoScaleMode.Dpi

        lblStatus = New Label() With {
            .Text = "准备中...",
            .Location = New Point(20, 16),
            .Size = New Size(350, 24),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True,
            .AutoSize = False
        }
        Me.Controls.Add(lblStatus)

        progressBar = New ProgressBar() With {
            .Location = New Point(20, 48),
            .Size = New Size(350, 22),
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        Me.Controls.Add(progressBar)
        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, lblStatus, progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' Once the form is closed, setting control properties would throw ObjectDisposedException,
        ' so late calls do nothing.
        If Me.IsDisposed Then
            Return
        End If
        ' Any failure here is swallowed, so a status update can never interrupt the caller's work.
        Try
            lblStatus.Text = statusText
            ' ProgressBar.Value throws outside 0–100, so the value is clamped first: 120 becomes
            ' 100 and -5 becomes 0.
            If percent < 0 Then percent = 0
            If percent > 100 Then percent = 100
            progressBar.Value = percent
            ' Refresh repaints at once, so the new text and bar show even while the UI thread is
            ' busy with the work loop.
            Me.Refresh()
        Catch
        End Try
    End Sub
End Class
