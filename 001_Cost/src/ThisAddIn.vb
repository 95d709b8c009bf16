''' <summary>
''' Ties Excel add-in start and stop to the app's services. Startup installs the exception guard
''' before undo support, and shutdown tears them down in the reverse order after the navigation
''' cleanup. Each automation request returns a new service object.
''' </summary>
Public Class ThisAddIn

    ''' <summary>
    ''' 加载项启动：安装全局异常处理、撤回支持，并预热帮助中心网页环境。
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        AddInExecutionGuard.InstallGlobalHandlers()
        AddInUndoSupport.Install()
        帮助中心.网页入口.HelpWebViewModule.WarmUp()
    End Sub

    ''' <summary>
    ''' 加载项关闭：清理导航任务窗格、撤回记录和执行保护状态。
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        工作表工具.工作表导航.WorksheetNavigationModule.CleanupAll()
        AddInUndoSupport.Shutdown()
        AddInExecutionGuard.Shutdown()
    End Sub

    ''' <summary>
    ''' COM 自动化客户端通过 COMAddIn.Object 拿到的对象。
    ''' </summary>
    Protected Overrides Function RequestComAddInAutomationService() As Object
        Return New CostAddInAutomationService()
    End Function

End Class
