' Exposes a shared entry point that simply calls OneClickQuantityUseCase.Execute.
Namespace 工作表工具.一键提量
    Public Class OneClickQuantityModule
        Public Shared Sub Execute()
            OneClickQuantityUseCase.Execute()
        End Sub
    End Class
End Namespace
