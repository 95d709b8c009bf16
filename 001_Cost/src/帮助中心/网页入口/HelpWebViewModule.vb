' Shows help content in at most one Excel custom task pane docked on the right. OpenPage checks
' the title and an absolute http or https address, while OpenHostedPage takes a content handler.
' Both then go through OpenTaskPanePage, which creates the pane and its control through
' EnsureTaskPane if needed, shows the pane and navigates it. When the user hides the pane,
' CleanupTaskPane removes the pane and disposes its control, so the next open starts fresh.
' Failures are returned as False rather than thrown.
Imports System.Windows.Forms
Imports Microsoft.Office.Tools

Namespace 帮助中心.网页入口
''' <summary>
''' 帮助中心网页的统一入口：集中管理网页显示、任务窗格创建和清理逻辑。
''' 教程、反馈等页面都通过这里打开，避免重复代码。
''' </summary>
Friend Module HelpWebViewModule

    Private _currentDialog As HelpWebViewForm
    ''' <summary>
    ''' The pane and its control are always set together and cleared together.
    ''' </summary>
    Private _currentTaskPane As CustomTaskPane
    Private _currentTaskPaneControl As HelpWebViewControl

    ''' <summary>
    ''' 预热 WebView2 运行环境。
    ''' </summary>
    Public Sub WarmUp()
        ' A warm-up failure is ignored; it is not reported to the caller.
        Try
            HelpWebViewControl.WarmUpWebViewEnvironment()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 打开帮助中心网页，返回是否成功。
    ''' 统一使用 Excel 右侧任务窗格展示。
    ''' </summary>
    Public Function OpenPage(pageTitle As String, pageUrl As String) As Boolean
        ' A null title or address counts as empty after trimming, and either one being empty
        ' returns False.
        Dim normalizedTitle = If(pageTitle, "").Trim()
        Dim normalizedUrl = If(pageUrl, "").Trim()
        If normalizedTitle.Length = 0 OrElse normalizedUrl.Length = 0 Then Return False

        Dim parsedUri As Uri = Nothing
        ' Relative or malformed addresses fail here. Addresses with any scheme other than http or
        ' https fail on the next line.
        If Not Uri.TryCreate(normalizedUrl, UriKind.Absolute, parsedUri) Then Return False
        If Not (String.Equals(parsedUri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(parsedUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)) Then Return False

        Try
            ' AbsoluteUri passes the parsed, normalised form of the address rather than the raw
            ' text.
            Return OpenTaskPanePage(normalizedTitle, Sub(control) control.NavigateToPage(normalizedTitle, parsedUri.AbsoluteUri))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 打开由外层处理器提供内容的网页。
    ''' </summary>
    Public Function OpenHostedPage(pageTitle As String, pageHandler As IHelpWebViewPageHandler) As Boolean
        Dim normalizedTitle = If(pageTitle, "").Trim()
        If normalizedTitle.Length = 0 OrElse pageHandler Is Nothing Then Return False

        Try
            Return OpenTaskPanePage(normalizedTitle, Sub(control) control.NavigateToHostedPage(normalizedTitle, pageHandler))
        Catch
            Return False
        End Try
    End Function

    Private Function OpenTaskPanePage(pageTitle As String, navigate As Action(Of HelpWebViewControl)) As Boolean
        If navigate Is Nothing Then Return False

        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Close()
                _currentDialog = Nothing
            End If

            EnsureTaskPane(pageTitle)
            If _currentTaskPaneControl Is Nothing OrElse _currentTaskPane Is Nothing Then Return False

            ' The pane is made visible before navigating, so the content loads into a shown pane.
            _currentTaskPane.Visible = True
            navigate(_currentTaskPaneControl)
            Return True

        Catch
            ' On any failure the pane is torn down, so the next call rebuilds it from scratch.
            CleanupTaskPane()
            Return False
        End Try
    End Function

    Private Sub EnsureTaskPane(pageTitle As String)
        ' An existing pane is reused as it is, so its title stays the one from the first page that
        ' created it.
        If _currentTaskPane IsNot Nothing AndAlso _currentTaskPaneControl IsNot Nothing Then Return

        Dim app = Globals.ThisAddIn.Application
        _currentTaskPaneControl = New HelpWebViewControl()

        ' The pane is attached to the active Excel window when there is one; otherwise the default
        ' window is used.
        If app IsNot Nothing AndAlso app.ActiveWindow IsNot Nothing Then
            _currentTaskPane = Globals.ThisAddIn.CustomTaskPanes.Add(_currentTaskPaneControl, pageTitle, app.ActiveWindow)
        Else
            _currentTaskPane = Globals.ThisAddIn.CustomTaskPanes.Add(_currentTaskPaneControl, pageTitle)
        End If

        _currentTaskPane.DockPosition = Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
        _currentTaskPane.Width = 520
        ' The handler is attached once per created pane and detached in CleanupTaskPane.
        AddHandler _currentTaskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged
    End Sub

    Private Sub TaskPane_VisibleChanged(sender As Object, e As EventArgs)
        Try
            Dim taskPane = TryCast(sender, CustomTaskPane)
            ' Only hiding the pane triggers cleanup; showing it does not.
            If taskPane Is Nothing OrElse taskPane.Visible Then Return

            CleanupTaskPane()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failure while removing the pane still lets the control be
    ''' disposed and the fields be reset.
    ''' </summary>
    Private Sub CleanupTaskPane()
        Try
            If _currentTaskPane IsNot Nothing Then
                ' The handler is detached before removal, so removing the pane cannot trigger this
                ' cleanup again.
                RemoveHandler _currentTaskPane.VisibleChanged, AddressOf TaskPane_VisibleChanged
                Globals.ThisAddIn.CustomTaskPanes.Remove(_currentTaskPane)
            End If
        Catch
        End Try

        Try
            If _currentTaskPaneControl IsNot Nothing Then
                ' The control is notified before it is disposed, while it is still usable.
                _currentTaskPaneControl.NotifyClosed()
                _currentTaskPaneControl.Dispose()
            End If
        Catch
        End Try

        _currentTaskPane = Nothing
        _currentTaskPaneControl = Nothing
    End Sub

End Module
End Namespace
