Imports System.ComponentModel

Partial Class ParameterExtractWinFormsDialog
    Inherits Form

    Private Sub InitializeComponent()
        Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(ParameterExtractWinFormsDialog))
        SuspendLayout()
        ClientSize = New Size(284, 261)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Name = "ParameterExtractWinFormsDialog"
        ResumeLayout(False)
    End Sub
End Class
