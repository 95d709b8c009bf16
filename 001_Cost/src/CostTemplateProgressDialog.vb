' A small progress window with a status line over a 0 to 100 bar, kept above other windows and
' absent from the taskbar. The constructor builds both controls and then hands them to
' WinFormsDialogHelper for layout. The caller then reports each step through UpdateStatus, which
' keeps the percentage in range and repaints at once.
Imports System.Drawing
Imports System.Windows.Forms

Public Class CostTemplateProgressDialog

    Public Sub New()
        Me.Text = "成本模板"
        Me.Width = 400
        Me.Height = 130
        Me.FormBorderStyle = FormBorderStyle.Sizable
        ' The constructor sets no Location, so the window appears wherever Location is set before
        ' it is shown.
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' With no control box the user cannot close the window from its caption, so the code that
        ' opened it must close it.
        Me.ControlBox = False
        Me.BackColor = Color.White
        Me.TopMost = True
        Me.ShowInTaskbar = False
        Me.Font = New Font("Microsoft YaHei UI", 9)
        Me.AutoScaleMode = AutoScaleMode.Dpi

        ' 状态文本标签
        lblStatus = New Label()
        lblStatus.Text = "准备中..."
        lblStatus.Location = New Point(20, 16)
        lblStatus.Size = New Size(350, 24)
        lblStatus.ForeColor = Color.FromArgb(50, 50, 50)
        lblStatus.AutoEllipsis = True
        lblStatus.AutoSize = False
        Me.Controls.Add(lblStatus)

        ' 进度条
        progressBar = New ProgressBar()
        progressBar.Location = New Point(20, 48)
        progressBar.Size = New Size(350, 22)
        progressBar.Minimum = 0
        progressBar.Maximum = 100
        progressBar.Value = 0
        progressBar.Style = ProgressBarStyle.Continuous
        Me.Controls.Add(progressBar)

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, lblStatus, progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' A call that arrives after the window is closed and disposed does nothing.
        If Me.IsDisposed Then Exit Sub

        Try
            lblStatus.Text = statusText
            ' Clamping keeps Value inside Minimum..Maximum, where an out-of-range value would
            ' throw; for example 120 becomes 100 and -5 becomes 0.
            If percent < 0 Then percent = 0
            If percent > 100 Then percent = 100
            progressBar.Value = percent
            ' Refresh paints right away instead of waiting for the message loop, so progress still
            ' shows while the calling thread is busy.
            Me.Refresh()
        Catch

        End Try
    End Sub
End Class
