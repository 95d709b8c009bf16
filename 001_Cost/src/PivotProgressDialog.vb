' Shows a small topmost progress window, with a status label over a 0–100 bar and no control box,
' while a caller's long-running work runs. The caller reports progress through UpdateStatus.
Imports System.Windows.Forms
Imports System.Drawing

Friend Class PivotProgressDialog

    Public Sub New()
        Me.Text = "清单同类项合并"
        Me.ClientSize = New Size(420, 120)
        Me.MinimumSize = New Size(320, 120)
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ControlBox = False
        Me.BackColor = Color.White
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi

        lblStatus = New Label() With {
            .Text = "准备中...",
            .AutoEllipsis = True,
            .AutoSize = False,
            .ForeColor = Color.FromArgb(50, 50, 50)
        }
        progressBar = New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, lblStatus, progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Blank text falls back to a default message, and the percent is clamped, so 150 shows 100 and
    ''' -5 shows 0. Refresh and DoEvents let the window repaint while the caller's loop occupies the
    ''' UI thread. Any exception is swallowed so that reporting progress cannot interrupt the work
    ''' itself.
    ''' </summary>
    Public Sub UpdateStatus(statusText As String, percent As Integer)
        If IsDisposed Then Return
        Try
            lblStatus.Text = If(String.IsNullOrWhiteSpace(statusText), "处理中...", statusText)
            Dim boundedPercent = Math.Max(0, Math.Min(100, percent))
            progressBar.Value = boundedPercent
            Me.BringToFront()
            Me.Refresh()
            Application.DoEvents()
        Catch
        End Try
    End Sub
End Class
