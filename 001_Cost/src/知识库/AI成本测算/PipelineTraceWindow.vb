' Modeless window that lists pipeline trace events in an upper grid (time, row, stage, summary)
' and shows the full detail of the selected event in a read-only text box below it. AddEvent may
' be called from any thread: it re-posts itself to the UI thread and stores each event's Detail in
' the new grid row's Tag, which ShowSelectedDetail reads back whenever the selection changes.
Imports System.Windows.Forms
Imports Cost.知识库.AI成本测算.Diagnostics

Namespace 知识库.AI成本测算
Public Class PipelineTraceWindow
    Inherits Form

    Private ReadOnly grid As DataGridView
    Private ReadOnly txtDetail As TextBox

    Public Sub New()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "AI 成本测算跟踪", New Drawing.Size(980, 640), New Drawing.Size(780, 520), Nothing, True, True)
        Me.MinimizeBox = True

        ' Horizontal orientation stacks the grid above the detail box, with the splitter 330
        ' pixels from the top.
        Dim root As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterDistance = 330,
            .BackColor = Drawing.Color.White,
            .Padding = New Padding(12, 10, 12, 12)
        }
        Controls.Add(root)

        grid = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        }
        WinFormsDialogHelper.ApplyFeaturePreviewGridStyle(grid)
        grid.Columns.Add("Time", "时间")
        grid.Columns.Add("RowIndex", "行")
        grid.Columns.Add("Stage", "阶段")
        grid.Columns.Add("Summary", "摘要")
        root.Panel1.Controls.Add(grid)

        txtDetail = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ScrollBars = ScrollBars.Both,
            .ReadOnly = True,
            .Font = New Drawing.Font("Microsoft YaHei UI", 9.0F),
            .BackColor = Drawing.Color.White
        }
        root.Panel2.Controls.Add(txtDetail)

        AddHandler grid.SelectionChanged, AddressOf ShowSelectedDetail
    End Sub

    Public Sub AddEvent(evt As PipelineTraceEvent)
        If evt Is Nothing Then Return
        ' A call from a worker thread is queued asynchronously so the caller is not blocked, and
        ' the same method then runs again on the UI thread.
        If InvokeRequired Then
            BeginInvoke(New Action(Of PipelineTraceEvent)(AddressOf AddEvent), evt)
            Return
        End If

        ' The UTC timestamp is converted to local time and shown to the second.
        Dim index = grid.Rows.Add(evt.TimestampUtc.ToLocalTime().ToString("HH:mm:ss"), evt.RowIndex, evt.Stage, evt.Summary)
        grid.Rows(index).Tag = evt.Detail
    End Sub

    Private Sub ShowSelectedDetail(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then Return
        ' Convert.ToString yields an empty string when the row's Tag is Nothing.
        txtDetail.Text = Convert.ToString(grid.SelectedRows(0).Tag)
    End Sub
End Class
End Namespace
