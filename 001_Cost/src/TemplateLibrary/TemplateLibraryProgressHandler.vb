' Callback signature that reports progress as a status text plus an integer percent.
Namespace TemplateLibrary
Public Delegate Sub TemplateLibraryProgressHandler(statusText As String, percent As Integer)
End Namespace
