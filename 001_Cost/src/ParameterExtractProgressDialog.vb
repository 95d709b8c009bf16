' Shows a small always-on-top window with one status line and a 0–100 progress bar. The
' constructor builds both controls and hands sizing to WinFormsDialogHelper. Callers then call
' UpdateStatus as work advances, and it pumps pending messages so the window can repaint between
' calls.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class ParameterExtractProgressDialog
    Inherits Form

    Private ReadOnly _lblStatus As Label
    Private ReadOnly _progressBar As ProgressBar

    ''' <summary>
    ''' 初始化参数提取进度提示窗体。
    ''' </summary>
    Public Sub New()
        Text = "参数提取与价格回填"
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False
        MinimizeBox = False
        ' With no control box there is no title-bar close button, so the user cannot dismiss the
        ' window mid-operation.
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
        Me.Controls.Add(_lblStatus)

        _progressBar = New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        Me.Controls.Add(_progressBar)

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, _lblStatus, _progressBar, New Size(420, 120), New Size(320, 120))
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' 更新参数提取进度窗体的状态文本和进度条百分比。
    ''' </summary>
    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' Once the form is disposed, updates are silently ignored instead of touching disposed
        ' controls.
        If Me.IsDisposed Then Exit Sub
        ' Clamps to the bar's range because setting Value outside Minimum..Maximum throws; for
        ' example 150 becomes 100 and -5 becomes 0.
        Dim p = Math.Max(_progressBar.Minimum, Math.Min(_progressBar.Maximum, percent))
        _lblStatus.Text = If(String.IsNullOrWhiteSpace(statusText), "处理中...", statusText)
        _progressBar.Value = p
        _progressBar.Refresh()
        ' DoEvents processes queued messages, so other event handlers can run re-entrantly during
        ' this call.
        Application.DoEvents()
    End Sub

End Class
