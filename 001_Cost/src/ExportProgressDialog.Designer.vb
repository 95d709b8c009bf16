Imports System.Windows.Forms

Partial Public Class ExportProgressDialog
    Inherits Form

    Private ReadOnly _lblStatus As Label
    Private ReadOnly _progressBar As ProgressBar
    Private ReadOnly _rootLayout As TableLayoutPanel

End Class
