' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2 (the WebView2 WinForms control).
' No browser engine runs here: the control shows the address it was sent to (or the text of the
' HTML it was given) and raises NavigationCompleted once the navigation has been taken.
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control

        Private ReadOnly _addressBox As TextBox
        Private ReadOnly _contentBox As TextBox
        Private _source As Uri
        Private _navigationId As ULong

        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        ' Raised by a page's postMessage; without a script engine no page sends one here.
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        Public Sub New()
            _contentBox = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White}
            _addressBox = New TextBox() With {.Dock = DockStyle.Top, .ReadOnly = True}
            Controls.Add(_contentBox)
            Controls.Add(_addressBox)
        End Sub

        ''' <summary>The address of the current page; setting it navigates there.</summary>
        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                If value Is Nothing Then
                    Throw New ArgumentNullException(NameOf(value))
                End If
                _source = value
                _addressBox.Text = value.AbsoluteUri
                _contentBox.Text = "(页面内容需在浏览器中查看) " & value.AbsoluteUri
                CompleteNavigation(value.IsAbsoluteUri AndAlso (value.Scheme = Uri.UriSchemeHttp OrElse value.Scheme = Uri.UriSchemeHttps))
            End Set
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            Return Task.FromResult(0)
        End Function

        ''' <summary>Loads the HTML as a new document: its text is shown, the address becomes about:blank.</summary>
        Public Sub NavigateToString(htmlContent As String)
            _source = New Uri("about:blank")
            _addressBox.Text = _source.AbsoluteUri
            _contentBox.Text = System.Text.RegularExpressions.Regex.Replace(If(htmlContent, ""), "<[^>]*>", " ").Trim()
            CompleteNavigation(True)
        End Sub

        Private Sub CompleteNavigation(isSuccess As Boolean)
            _navigationId = _navigationId + 1UL
            Dim args As New CoreWebView2NavigationCompletedEventArgs(_navigationId, isSuccess)
            If IsHandleCreated Then
                BeginInvoke(New Action(Sub() RaiseEvent NavigationCompleted(Me, args)))
            Else
                RaiseEvent NavigationCompleted(Me, args)
            End If
        End Sub
    End Class
End Namespace
