' A small top-most window with no close button shows a status line above a 0–100 progress bar. The
' constructor builds a two-row layout and passes sizing and font scaling to WinFormsDialogHelper;
' callers then call UpdateStatus repeatedly as work advances.
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class ExportProgressDialog

    Public Sub New(title As String)
        Text = title
        ' With manual placement the window opens at whatever Location is set, not centred.
        StartPosition = FormStartPosition.Manual
        ControlBox = False
        TopMost = True

        _rootLayout = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(18, 14, 18, 16),
            .BackColor = Color.White
        }
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' Row 0 takes all remaining height for the label; row 1 holds the bar at a fixed 24
        ' pixels.
        _rootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        Controls.Add(_rootLayout)

        _lblStatus = New Label() With {
            .Text = "准备中...",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .BackColor = Color.White,
            .AutoEllipsis = True,
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 0, 0, 8)
        }
        _rootLayout.Controls.Add(_lblStatus, 0, 0)

        _progressBar = New ProgressBar() With {
            .Dock = DockStyle.Fill,
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous,
            .Margin = New Padding(0)
        }
        _rootLayout.Controls.Add(_progressBar, 0, 1)

        WinFormsDialogHelper.ApplySimpleProgressDialogLayout(Me, _lblStatus, _progressBar, New Size(420, 96), New Size(320, 110))
        Dim fontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(420, 96), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8.0F, 10.5F)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Public Sub UpdateStatus(statusText As String, percent As Integer)
        ' Updates that arrive after the dialog is disposed are ignored.
        If Me.IsDisposed Then
            Return
        End If

        ' Any exception here is swallowed, so a failed update never interrupts the caller.
        Try
            _lblStatus.Text = statusText
            ' ProgressBar.Value throws outside 0..100, so inputs are clamped first: -5 becomes 0
            ' and 130 becomes 100.
            If percent < 0 Then
                percent = 0
            End If
            If percent > 100 Then
                percent = 100
            End If
            _progressBar.Value = percent
            ' Refresh repaints at once, so changes show even while the caller keeps the UI thread
            ' busy.
            Me.Refresh()
            AddInExecutionGuard.Pulse()
        Catch
        End Try
    End Sub

End Class
