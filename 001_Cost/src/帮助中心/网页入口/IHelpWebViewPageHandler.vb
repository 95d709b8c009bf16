' Implementers supply the initial HTML, receive web messages with their form, and handle closing.
Namespace 帮助中心.网页入口
    Public Interface IHelpWebViewPageHandler
        Function GetInitialHtml() As String
        Sub OnWebMessage(form As HelpWebViewForm, message As String)
        Sub OnClosed()
    End Interface
End Namespace
