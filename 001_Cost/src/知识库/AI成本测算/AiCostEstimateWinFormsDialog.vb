' Runs the AI cost estimate against an Excel application and shows one grid row per result, with
' status text and percent progress in the footer. StartEstimate runs
' AiCostEstimateExecutor.Execute on a pool thread, posts each progress callback back to
' UpdateProgress on the UI thread, and for the length of the run points PipelineTracer's sink at
' the trace window. _cts serves as the in-progress flag: it is set at start and cleared in
' Finally, which blocks a second start and gives Cancel something to signal. Settings load once at
' construction. The settings button stays disabled during a run, so the object handed to the
' executor is not edited mid-run.
Imports System.Windows.Forms
Imports Application = Microsoft.Office.Interop.Excel.Application
Imports Cost.知识库.AI成本测算.Diagnostics

Namespace 知识库.AI成本测算
Public Class AiCostEstimateWinFormsDialog
    Inherits Form

    Private ReadOnly _app As Application
    ''' <summary>
    ''' The same object the settings dialog edits in place, and the one passed to the executor.
    ''' </summary>
    Private _settings As AiMatchSettings
    ''' <summary>
    ''' Non-Nothing only while a run is active.
    ''' </summary>
    Private _cts As Threading.CancellationTokenSource

    Private ReadOnly grid As DataGridView
    Private ReadOnly lblStatus As Label
    Private ReadOnly progress As ProgressBar
    Private ReadOnly btnStart As Button
    Private ReadOnly btnCancel As Button
    Private ReadOnly btnSettings As Button

    ''' <summary>
    ''' Created on demand and recreated after the user closes it.
    ''' </summary>
    Private _traceWindow As PipelineTraceWindow

    Public Sub New(app As Application)
        _app = app
        _settings = AiMatchSettingsStore.Load()

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "AI 成本测算", New Drawing.Size(1180, 740), New Drawing.Size(980, 620), Nothing, True, True)
        Me.MinimizeBox = True
        DoubleBuffered = True

        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .RowCount = 3,
            .ColumnCount = 1,
            .Padding = New Padding(12, 10, 12, 12),
            .BackColor = Drawing.Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        Controls.Add(root)

        Dim toolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .BackColor = Drawing.Color.White,
            .Padding = New Padding(0, 2, 0, 8)
        }
        btnStart = CreateToolbarButton("开始测算", 96, True)
        btnCancel = CreateToolbarButton("取消", 80, False)
        ' Cancel only becomes usable once a run starts.
        btnCancel.Enabled = False
        btnSettings = CreateToolbarButton("设置", 80)
        Dim btnTrace = CreateToolbarButton("跟踪", 80)
        AddHandler btnStart.Click, AddressOf StartEstimate
        AddHandler btnCancel.Click, AddressOf CancelEstimate
        AddHandler btnSettings.Click, AddressOf OpenSettings
        AddHandler btnTrace.Click, AddressOf OpenTrace
        toolbar.Controls.AddRange(New Control() {btnStart, btnCancel, btnSettings, btnTrace})
        root.Controls.Add(toolbar, 0, 0)

        grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Drawing.Color.White
        }
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(grid)
        ' This column order must match the argument order of grid.Rows.Add in UpdateProgress.
        grid.Columns.Add("RowIndex", "行号")
        grid.Columns.Add("Name", "项目名称")
        grid.Columns.Add("Status", "状态")
        grid.Columns.Add("Confidence", "置信度")
        grid.Columns.Add("Message", "说明")
        root.Controls.Add(grid, 0, 1)

        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .BackColor = Drawing.Color.White,
            .Padding = New Padding(0, 8, 0, 0)
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The status label takes the remaining width and the progress bar a fixed 220 pixels.
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))
        lblStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Text = "就绪",
            .ForeColor = Drawing.Color.FromArgb(96, 96, 96),
            .Font = New Drawing.Font("Microsoft YaHei UI", 8.5F),
            .BackColor = Drawing.Color.Transparent
        }
        progress = New ProgressBar() With {.Dock = DockStyle.Fill}
        footer.Controls.Add(lblStatus, 0, 0)
        footer.Controls.Add(progress, 1, 0)
        root.Controls.Add(footer, 0, 2)
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    Private Shared Function CreateToolbarButton(text As String, width As Integer, Optional isPrimary As Boolean = False) As Button
        Dim button = WinFormsDialogHelper.CreateFeatureButton(text, isPrimary)
        button.Size = New Drawing.Size(width, 28)
        button.Margin = New Padding(0, 0, 8, 0)
        Return button
    End Function

    Private Sub OpenSettings(sender As Object, e As EventArgs)
        Using dlg As New AiCostEstimateSettingsDialog(_settings)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Reassigning picks up the replacement object the dialog creates when it was given
                ' Nothing.
                _settings = dlg.Settings
                lblStatus.Text = "设置已保存"
            End If
        End Using
    End Sub

    Private Sub OpenTrace(sender As Object, e As EventArgs)
        EnsureTraceWindow()
        ' Show(Me) opens the window modelessly and owned by this form; Activate brings an already
        ' open window to the front.
        _traceWindow.Show(Me)
        _traceWindow.Activate()
    End Sub

    Private Sub EnsureTraceWindow()
        ' A closed modeless form is disposed, so a new one is built rather than showing a disposed
        ' instance.
        If _traceWindow Is Nothing OrElse _traceWindow.IsDisposed Then
            _traceWindow = New PipelineTraceWindow()
        End If
    End Sub

    Private Sub CancelEstimate(sender As Object, e As EventArgs)
        ' This only signals the token; the run ends once the token is observed, and
        ' StartEstimate's Finally clears _cts.
        If _cts IsNot Nothing Then _cts.Cancel()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke. With done 3 and total 8, 3 * 100.0 / 8 = 37.5 and
    ''' CInt rounds it to 38. The clamp keeps the bar within 0–100, and a total of 0 leaves the bar
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateProgress(done As Integer, total As Integer, rowResult As RowMatchResult)
        If total > 0 Then
            progress.Value = Math.Max(0, Math.Min(100, CInt(done * 100.0 / total)))
        End If
        If rowResult IsNot Nothing Then
            Dim name = ""
            If rowResult.BillRow IsNot Nothing Then
                name = rowResult.BillRow.Name
            End If
            Dim mr = rowResult.MatchResult
            ' A missing match result counts as a miss with confidence 0.
            Dim ok = mr IsNot Nothing AndAlso mr.IsSuccess
            Dim conf = If(mr Is Nothing, 0.0, mr.Confidence)
            Dim msg = ""
            ' The message comes from the skip reason for skipped rows, otherwise from Reason
            ' falling back to ErrorMessage; if it is still empty, the joined SkipReasons are used.
            If rowResult.IsSkipped Then
                msg = rowResult.SkippedReason
            ElseIf mr IsNot Nothing Then
                msg = If(String.IsNullOrEmpty(mr.Reason), mr.ErrorMessage, mr.Reason)
            End If
            If msg.Length = 0 AndAlso rowResult.SkipReasons IsNot Nothing AndAlso rowResult.SkipReasons.Count > 0 Then
                msg = String.Join("; ", rowResult.SkipReasons.ToArray())
            End If

            grid.Rows.Add(rowResult.RowIndex, name, If(ok, "成功", "未命中"), conf.ToString("0.00"), msg)
        End If
        ' Shows the raw counts even when total is 0 and the bar was not moved.
        lblStatus.Text = "进度：" & done.ToString() & "/" & total.ToString()
    End Sub

    ''' <summary>
    ''' Async Sub because it is an event handler; every exception is caught inside, so none escapes
    ''' to the message loop.
    ''' </summary>
    Private Async Sub StartEstimate(sender As Object, e As EventArgs)
        ' Ignores clicks while a run is in progress.
        If _cts IsNot Nothing Then Return
        _cts = New Threading.CancellationTokenSource()

        btnStart.Enabled = False
        btnCancel.Enabled = True
        btnSettings.Enabled = False

        ' Clears the previous run's results before new ones stream in.
        grid.Rows.Clear()
        progress.Value = 0
        lblStatus.Text = "正在测算..."

        EnsureTraceWindow()
        ' Trace events reach the window through AddEvent, which marshals itself onto the UI
        ' thread.
        PipelineTracer.SetSink(Sub(evt) _traceWindow.AddEvent(evt))

        Try
            Dim token = _cts.Token
            ' The executor runs on a pool thread so the form stays responsive. Progress is posted
            ' with BeginInvoke; the worker waits on the UI only to record the undo step at the end.
            ' The same token is passed to StartNew, so a cancel before the task starts also ends
            ' as cancellation.
            Dim values = Await Task(Of List(Of RowMatchResult)).Factory.StartNew(
                Function() AiCostEstimateExecutor.Execute(_app, _settings, Sub(d, t, r) BeginInvoke(New Action(Sub() UpdateProgress(d, t, r))), Nothing, token, True, Sub(a) Invoke(a)),
                token)
            ' After the await, execution resumes on the UI thread, so the controls can be touched
            ' directly.
            lblStatus.Text = "完成：" & values.Count.ToString() & " 行"
        Catch ex As OperationCanceledException
            lblStatus.Text = "已取消"
        Catch ex As Exception
            MessageBox.Show(Me, "AI 成本测算失败：" & ex.Message, "AI 成本测算", MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblStatus.Text = "失败"
        Finally
            ' The sink is detached first so trace events stop reaching the window, then _cts is
            ' disposed and cleared so a new run can start.
            PipelineTracer.SetSink(Nothing)
            _cts.Dispose()
            _cts = Nothing
            btnStart.Enabled = True
            btnCancel.Enabled = False
            btnSettings.Enabled = True
        End Try
    End Sub
End Class
End Namespace
