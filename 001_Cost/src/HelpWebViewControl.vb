Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' 帮助中心网页控件：WebView2 显示网页，顶部显示标题和加载状态。
''' 放在任务窗格（HelpWebViewModule）或 HelpWebViewForm 中使用。
''' </summary>
Public Class HelpWebViewControl
    Inherits UserControl

    ''' <summary>
    ''' Shared by every instance, so the WebView2 environment is created once per process.
    ''' </summary>
    Private Shared _environmentTask As Task(Of CoreWebView2Environment)

    Private ReadOnly _webView As WebView2
    Private ReadOnly _statusLabel As Label
    Private _ownerForm As HelpWebViewForm
    Private _pageHandler As 帮助中心.网页入口.IHelpWebViewPageHandler
    Private _pageTitle As String = ""

    Public Sub New()
        _statusLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Padding = New Padding(8, 0, 8, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Regular),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        _webView = New WebView2() With {.Dock = DockStyle.Fill}
        AddHandler _webView.NavigationCompleted, AddressOf WebView_NavigationCompleted
        AddHandler _webView.WebMessageReceived, AddressOf WebView_WebMessageReceived

        Me.BackColor = Color.White
        ' The Fill view is added before the Top label, so docking gives the label its 28-pixel
        ' strip first and the view takes the rest. In the opposite order the view would cover the
        ' label.
        Me.Controls.Add(_webView)
        Me.Controls.Add(_statusLabel)
    End Sub

    ''' <summary>
    ''' 预热 WebView2 运行环境；只创建一次，失败时下次再试。
    ''' </summary>
    Public Shared Sub WarmUpWebViewEnvironment()
        ' A running or finished task is kept. Only a faulted one is replaced, so a failed creation
        ' is retried on the next call.
        If _environmentTask IsNot Nothing AndAlso Not _environmentTask.IsFaulted Then Return
        _environmentTask = CoreWebView2Environment.CreateAsync()
    End Sub

    ''' <summary>
    ''' Passed to the page handler with each web message, and stays Nothing until this is called.
    ''' </summary>
    Public Sub SetOwnerForm(ownerForm As HelpWebViewForm)
        _ownerForm = ownerForm
    End Sub

    ''' <summary>
    ''' The previous hosted-page handler gets OnClosed before the new URL loads. pageUrl must be
    ''' absolute, or the Uri constructor throws.
    ''' </summary>
    Public Sub NavigateToPage(pageTitle As String, pageUrl As String)
        ReleasePageHandler()
        ShowLoading(pageTitle)
        _webView.Source = New Uri(pageUrl, UriKind.Absolute)
    End Sub

    Public Sub NavigateToHostedPage(pageTitle As String, pageHandler As 帮助中心.网页入口.IHelpWebViewPageHandler)
        ReleasePageHandler()
        ' The handler is set before navigation so that messages from the new page reach it. A
        ' Nothing handler loads an empty page.
        _pageHandler = pageHandler
        ShowLoading(pageTitle)
        _webView.NavigateToString(If(pageHandler Is Nothing, "", pageHandler.GetInitialHtml()))
    End Sub

    ''' <summary>
    ''' 窗格或窗体关闭时调用：通知页面处理器。
    ''' </summary>
    Public Sub NotifyClosed()
        ReleasePageHandler()
    End Sub

    ''' <summary>
    ''' The field is cleared before OnClosed runs, so a re-entrant call cannot close the same
    ''' handler twice. Exceptions from the handler are ignored.
    ''' </summary>
    Private Sub ReleasePageHandler()
        Dim handler = _pageHandler
        _pageHandler = Nothing
        If handler IsNot Nothing Then
            Try
                handler.OnClosed()
            Catch
            End Try
        End If
    End Sub

    Private Sub ShowLoading(pageTitle As String)
        _pageTitle = If(pageTitle, "").Trim()
        _statusLabel.Text = _pageTitle & "  正在加载…"
    End Sub

    Private Sub WebView_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        If e.IsSuccess Then
            ' The title set by ShowLoading stays, and only the status suffix changes with the
            ' result.
            _statusLabel.Text = _pageTitle
        Else
            _statusLabel.Text = _pageTitle & "  页面加载失败，请检查网络后重试。"
        End If
    End Sub

    Private Sub WebView_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' Messages that arrive without a handler are dropped, and handler exceptions are swallowed
        ' so they never reach WebView2.
        If _pageHandler Is Nothing Then Return
        Try
            _pageHandler.OnWebMessage(_ownerForm, e.TryGetWebMessageAsString())
        Catch
        End Try
    End Sub
End Class
