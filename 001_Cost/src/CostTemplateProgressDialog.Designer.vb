Partial Class CostTemplateProgressDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblStatus As System.Windows.Forms.Label
    Private ReadOnly progressBar As System.Windows.Forms.ProgressBar

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CostTemplateProgressDialog))
        Me.SuspendLayout()
        '
        'CostTemplateProgressDialog
        '
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "CostTemplateProgressDialog"
        Me.ResumeLayout(False)

    End Sub
End Class
