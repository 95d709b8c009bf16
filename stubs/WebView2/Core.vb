' Stand-in for the Microsoft.Web.WebView2.Core types that the WebView2 WinForms control hands out
' (environment, navigation-completed and web-message event arguments). No browser engine.
Namespace Microsoft.Web.WebView2.Core
    Public Class CoreWebView2Environment
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Both folders are ignored and the task never fails, whereas the real CreateAsync fails
        ''' when no WebView2 runtime is installed.
        ''' </summary>
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs

        Friend Sub New(navigationId As ULong, isSuccess As Boolean)
            Me.NavigationId = navigationId
            Me.IsSuccess = isSuccess
        End Sub

        Public ReadOnly Property NavigationId As ULong
        Public ReadOnly Property IsSuccess As Boolean
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs

        Private ReadOnly _message As String

        Friend Sub New(message As String, source As String)
            _message = message
            Me.Source = source
        End Sub

        Public ReadOnly Property Source As String

        Public Function TryGetWebMessageAsString() As String
            Return _message
        End Function
    End Class
End Namespace
