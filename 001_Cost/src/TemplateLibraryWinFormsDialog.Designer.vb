Imports System.Windows.Forms

Partial Public Class TemplateLibraryWinFormsDialog
    Inherits Form

    Private _templatesPanel As FlowLayoutPanel
    Private _emptyLabel As Label
    Private _statusLabel As Label

End Class
