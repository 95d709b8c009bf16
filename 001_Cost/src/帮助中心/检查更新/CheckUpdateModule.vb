' Shows the update-check dialog modally over the host window, disposes it afterward, and always
' returns True.
Namespace 帮助中心.检查更新

    Friend Module CheckUpdateModule

        Public Function ShowCheckUpdateDialog() As Boolean
            Using dialog As New CheckUpdateDialog()
                dialog.ShowDialog(WinFormsDialogHelper.GetExcelOwnerWindow())
            End Using
            Return True
        End Function

    End Module

End Namespace
