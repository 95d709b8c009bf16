Imports System.Windows.Forms

Partial Class CompareProgressDialog
    Inherits Form

    Private ReadOnly lblStatus As Label
    Private ReadOnly progressBar As ProgressBar

End Class
