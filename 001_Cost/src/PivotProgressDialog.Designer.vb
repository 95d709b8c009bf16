Imports System.Windows.Forms

Partial Friend Class PivotProgressDialog
    Inherits Form

    Private ReadOnly lblStatus As Label
    Private ReadOnly progressBar As ProgressBar
End Class
