' Opens the feedback page through the shared help web view module and returns that module's
' success flag.
Namespace 帮助中心.反馈
''' <summary>
''' 反馈页面入口，实际打开动作交给公共网页模块处理。
''' </summary>
Friend Module FeedbackModule

    ' 反馈网页地址。
    Private Const FeedbackUrl As String = "https://help.example/wiki/feedback"

    ''' <summary>
    ''' 打开反馈页面，返回是否成功。
    ''' </summary>
    Public Function OpenFeedbackPage() As Boolean
        Return 帮助中心.网页入口.HelpWebViewModule.OpenPage("反馈", FeedbackUrl)
    End Function

End Module
End Namespace
