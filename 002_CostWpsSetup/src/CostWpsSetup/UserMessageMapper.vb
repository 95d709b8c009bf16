' Internal progress messages and exceptions are turned into fixed user-facing texts by ordered
' checks where the first match wins. Progress mapping looks for keywords in the message. Error
' mapping tests the two setup exception types first, then message keywords, then further exception
' types. Anything unmatched gets a generic text.
Option Strict On

Namespace CostWpsSetup
Friend Module UserMessageMapper

    Friend Function ToPublicProgress(internalMessage As String, isUninstalling As Boolean) As String
        ' The uninstall flag overrides the message entirely, so no keyword is checked during
        ' uninstall.
        If isUninstalling Then Return "正在安全移除产品，请稍候..."
        If String.IsNullOrWhiteSpace(internalMessage) Then Return "正在处理，请稍候..."
        ' Checked before the install keywords, so a message containing both the download and
        ' install words maps to the download text.
        If internalMessage.IndexOf("下载", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "正在获取必要组件..."
        ' OrdinalIgnoreCase only matters for Runtime and Framework; the Chinese keywords have no
        ' case.
        If internalMessage.IndexOf("安装", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           internalMessage.IndexOf("Runtime", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           internalMessage.IndexOf("Framework", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "正在配置设备运行环境..."
        End If

        If internalMessage.IndexOf("准备", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           internalMessage.IndexOf("插件文件", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "正在部署产品组件..."
        End If

        If internalMessage.IndexOf("完成", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           internalMessage.IndexOf("就绪", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "正在完成产品配置..."
        End If

        ' A non-empty message with no known keyword gets the same text as an empty one.
        Return "正在处理，请稍候..."
    End Function

    Friend Function ToPublicError(exception As Exception) As String
        ' Both setup exception types are matched before the message is read, so their fixed
        ' messages never reach the keyword checks below.
        If TypeOf exception Is AddinConflictException Then
            Return "检测到另一来源的同名旧版本。请确认切换后重试。"
        End If
        If TypeOf exception Is MissingEnvironmentException Then
            Return "运行环境尚未准备完整。请在主界面的【手动下载环境】中逐项完成配置后重试。"
        End If

        ' The exception must not be Nothing, since Message is read here.
        Dim message = exception.Message
        If message.IndexOf("正在运行", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "检测到表格应用正在运行。请保存文档并完全退出后重试。"
        If message.IndexOf("未检测到", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           message.IndexOf("未找到", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "未检测到兼容的表格应用，请先完成安装后重试。"
        End If

        ' HttpRequestException is matched by type; any other exception reaches this text only
        ' through a network or download keyword in its message.
        If TypeOf exception Is Net.Http.HttpRequestException OrElse
           message.IndexOf("下载", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           message.IndexOf("网络", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "必要组件获取失败，请检查网络连接后重试。"
        End If

        ' Message keywords are tested first, so an UnauthorizedAccessException whose message
        ' mentions something still running gets the running-application text instead.
        If TypeOf exception Is UnauthorizedAccessException OrElse
           TypeOf exception Is Security.SecurityException Then
            Return "安装目录当前不可写。请关闭正在运行的旧版造价工具箱，并检查安全软件是否拦截后重试。"
        End If

        ' Subclasses such as FileNotFoundException also land here unless an earlier keyword
        ' matched.
        If TypeOf exception Is IO.IOException Then
            Return "安装文件正在被旧版程序或表格应用占用，请关闭相关程序后重试。"
        End If

        Return "操作未能完成。请稍后重试；如问题持续，请联系技术支持。"
    End Function

End Module
End Namespace
