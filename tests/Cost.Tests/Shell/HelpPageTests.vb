Imports Microsoft.Web.WebView2.WinForms
Imports Cost

Namespace ShellTests

Public Class HelpPageTests

    <Fact>
    Public Sub EachHelpCommandShowsItsAddressInTheDockedPane()
        ' Any help pane left visible is hidden first. Hiding removes the pane, as the end of this
        ' test shows, so the Single lookups below see only the pane opened here.
        ShellHost.App()
        ' A pane left open by an earlier test (perhaps by an add-in loaded before) is closed first.
        Dim openPane = TryCast(ShellHost.GetShared(Of Object)("帮助中心.网页入口.HelpWebViewModule", "_currentTaskPane"), Microsoft.Office.Tools.CustomTaskPane)
        If openPane IsNot Nothing Then openPane.Visible = False
        ' Each open command is paired with the address its pane must show.
        Dim pages As New List(Of Tuple(Of Func(Of Boolean), String)) From {
            Tuple.Create(Of Func(Of Boolean), String)(AddressOf 帮助中心.教程.TutorialModule.OpenTutorialPage, "https://help.example/wiki/tutorial"),
            Tuple.Create(Of Func(Of Boolean), String)(AddressOf 帮助中心.反馈.FeedbackModule.OpenFeedbackPage, "https://help.example/wiki/feedback"),
            Tuple.Create(Of Func(Of Boolean), String)(AddressOf 帮助中心.使用文档.UsageGuideModule.OpenUsageGuidePage, "https://docs.example/wiki/usage-guide")
        }

        For Each page In pages
            Assert.True(page.Item1.Invoke())
            ' Single fails if more than one help pane exists, so after each of the three commands
            ' there is exactly one.
            Dim pane = Globals.ThisAddIn.CustomTaskPanes.Single(Function(p) TypeOf p.Control Is HelpWebViewControl)
            Assert.True(pane.Visible)
            Assert.Equal(Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight, pane.DockPosition)
            ' The address is read from the control's private WebView2 Source.
            Dim webView = ShellHost.Field(Of WebView2)(pane.Control, "_webView")
            Assert.Equal(page.Item2, webView.Source.AbsoluteUri)
        Next

        ' Hiding the pane removes it; the next command builds a fresh one.
        Globals.ThisAddIn.CustomTaskPanes.Single(Function(p) TypeOf p.Control Is HelpWebViewControl).Visible = False
        Assert.DoesNotContain(Globals.ThisAddIn.CustomTaskPanes, Function(p) TypeOf p.Control Is HelpWebViewControl)
    End Sub

    <Fact>
    Public Sub NonWebAddressIsRefused()
        ShellHost.App()
        ' A file: address is refused, and OpenPage returns False.
        Assert.False(帮助中心.网页入口.HelpWebViewModule.OpenPage("本地文件", "file:///tmp/x.html"))
    End Sub
End Class
End Namespace
