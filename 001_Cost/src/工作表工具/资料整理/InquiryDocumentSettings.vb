Namespace 工作表工具.资料整理
    ''' <summary>
    ''' Persisted library root and classification mode, defaulting to empty root and shortcut index.
    ''' </summary>
    Public NotInheritable Class InquiryDocumentSettings
        Public Property RootFolderPath As String = ""
        Public Property Mode As InquiryClassificationMode = InquiryClassificationMode.ShortcutIndex
    End Class
End Namespace
