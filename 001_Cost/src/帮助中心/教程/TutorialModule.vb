' Opens the tutorial page through the shared help web view module and returns that module's
' success flag.
Namespace 帮助中心.教程
''' <summary>
''' 教程页面入口，实际打开动作交给公共网页模块处理。
''' </summary>
Friend Module TutorialModule

    ' 教程网页地址。
    Private Const TutorialUrl As String = "https://help.example/wiki/tutorial"

    ''' <summary>
    ''' 打开教程页面，返回是否成功。
    ''' </summary>
    Public Function OpenTutorialPage() As Boolean
        Return 帮助中心.网页入口.HelpWebViewModule.OpenPage("教程", TutorialUrl)
    End Function

End Module
End Namespace
