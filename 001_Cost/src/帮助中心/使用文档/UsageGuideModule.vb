' Opens the usage guide page through HelpWebViewModule.OpenPage with a fixed title and address,
' and returns that call's Boolean result.
Imports Cost.帮助中心.网页入口

Namespace 帮助中心.使用文档
    Module UsageGuideModule
        Private Const UsageGuideUrl As String = "https://docs.example/wiki/usage-guide"

        Public Function OpenUsageGuidePage() As Boolean
            Return HelpWebViewModule.OpenPage("使用文档", UsageGuideUrl)
        End Function
    End Module
End Namespace
