' Shows a small status window with one text line above a 0 to 100 progress bar, sized and arranged
' by WinFormsDialogHelper. The calling code drives it by calling UpdateStatus repeatedly. Each
' call repaints the window and pumps pending messages, so progress stays visible while that work
' blocks the UI thread.
Imports System.Drawing
Imports System.Windows.Forms
Imports Application = System.Windows.Forms.Application

Friend Class CompareProgressDialog

    Public Sub New()
        MyBase.New()

        Me.Text = "工作表对比"
        Me.StartPosition = FormStartPosition.CenterParent
        ' Without a close box the user cannot dismiss the window while a comparison is still
        ' running.
        Me.ControlBox = False

        lblStatus = New Label() With {
            .Text = "准备中...",
            .Location = New Point(18, 16),
            .Size = New Size(384, 24),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .AutoEllipsis = True,
            .AutoSize = False
        }

        progressBar = New ProgressBar() With {
            .Location = New Point(18, 52),
            .Size = New Size(384, 22),
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, lblStatus, progressBar, New Size(420, 108), New Size(320, 108))
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        If Me.IsDisposed Then Return
        Try
            lblStatus.Text = If(statusText, "")
            ' Clamped because Value outside Minimum..Maximum throws; for example 130 becomes 100
            ' and -5 becomes 0.
            progressBar.Value = Math.Max(0, Math.Min(100, percent))

            Me.Activate()
            Me.BringToFront()

            Me.Refresh()
            ' Without DoEvents the label and bar would not repaint until the calling work yields
            ' the UI thread.
            Application.DoEvents()
        Catch
        End Try
    End Sub

End Class
