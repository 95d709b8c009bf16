Namespace 工作表工具.工作表对比
    Partial Public Class CompareResultWinFormsPanel

        Private WithEvents _lstEntries As ListView
        Private _lblTitle As Label
        Private _lblSummary As Label

        Private Sub InitializeComponent()
            Me._lblTitle = New Label()
            Me._lblSummary = New Label()
            Me._lstEntries = New ListView()
            Me.SuspendLayout()
            '
            '_lblTitle
            '
            Me._lblTitle.Dock = DockStyle.Top
            Me._lblTitle.Height = 28
            Me._lblTitle.Font = New Font("Microsoft YaHei UI", 10.0F, FontStyle.Bold)
            Me._lblTitle.ForeColor = Color.FromArgb(33, 115, 70)
            Me._lblTitle.TextAlign = ContentAlignment.MiddleLeft
            Me._lblTitle.Text = "对比结果"
            '
            '_lblSummary
            '
            Me._lblSummary.Dock = DockStyle.Top
            Me._lblSummary.Height = 72
            Me._lblSummary.Font = New Font("Microsoft YaHei UI", 9.0F)
            '
            '_lstEntries
            '
            Me._lstEntries.Dock = DockStyle.Fill
            Me._lstEntries.View = View.Details
            Me._lstEntries.FullRowSelect = True
            Me._lstEntries.MultiSelect = False
            Me._lstEntries.HideSelection = False
            Me._lstEntries.Font = New Font("Microsoft YaHei UI", 9.0F)
            Me._lstEntries.Columns.Add("单元格", 70)
            Me._lstEntries.Columns.Add("差异说明", 280)
            '
            'CompareResultWinFormsPanel
            '
            Me.BackColor = Color.White
            Me.Controls.Add(Me._lstEntries)
            Me.Controls.Add(Me._lblSummary)
            Me.Controls.Add(Me._lblTitle)
            Me.Name = "CompareResultWinFormsPanel"
            Me.Size = New Size(360, 600)
            Me.ResumeLayout(False)
        End Sub
    End Class
End Namespace
