''' <summary>
''' Hosts one docked HelpWebViewControl in a resizable window and forwards page requests to it,
''' either by URL or through a page handler. Both public constructors chain to the private one
''' first, so the control exists and is added before any navigation.
''' </summary>
Public Class HelpWebViewForm
    Inherits Form

    Private ReadOnly _content As HelpWebViewControl

    Public Sub New(pageTitle As String, pageUrl As String)
        Me.New()
        NavigateToPage(pageTitle, pageUrl)
    End Sub

    Public Sub New(pageTitle As String, pageHandler As 帮助中心.网页入口.IHelpWebViewPageHandler)
        Me.New()
        NavigateToHostedPage(pageTitle, pageHandler)
    End Sub

    Private Sub New()
        Me.Text = "帮助中心"
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(1100, 720), New Size(900, 600), Nothing, True, True)
        Me.MaximizeBox = True
        Me.MinimizeBox = False

        _content = New HelpWebViewControl() With {
            .Dock = DockStyle.Fill
        }
        _content.SetOwnerForm(Me)
        Me.Controls.Add(_content)
    End Sub

    Public Shared Sub WarmUpWebViewEnvironment()
        HelpWebViewControl.WarmUpWebViewEnvironment()
    End Sub

    Public Sub NavigateToPage(pageTitle As String, pageUrl As String)
        ' A title of "  " trims to empty, so the caption set by the constructor or an earlier call
        ' stays, while the untrimmed title still goes to the control.
        Dim t = (If(pageTitle, "")).Trim()
        If t.Length > 0 Then
            Me.Text = t
        End If
        _content.NavigateToPage(pageTitle, pageUrl)
    End Sub

    Public Sub NavigateToHostedPage(pageTitle As String, pageHandler As 帮助中心.网页入口.IHelpWebViewPageHandler)
        Dim t = (If(pageTitle, "")).Trim()
        If t.Length > 0 Then
            Me.Text = t
        End If
        _content.NavigateToHostedPage(pageTitle, pageHandler)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Runs before MyBase.OnFormClosed raises FormClosed, so the control is notified ahead of
        ' the form's own FormClosed handlers.
        _content.NotifyClosed()
        MyBase.OnFormClosed(e)
    End Sub
End Class
