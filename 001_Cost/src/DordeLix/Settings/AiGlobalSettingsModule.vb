' Opens the AI settings dialog modally and disposes it afterwards. Any exception raised while
' creating or showing it is reported in an error message box and does not propagate.
Namespace DordeLix.Settings
    Public NotInheritable Class AiGlobalSettingsModule
        Private Sub New()
        End Sub

        Public Shared Sub Execute()
            Try
                Using dlg As New AiGlobalSettingsDialog()
                    dlg.ShowDialog()
                End Using
            Catch ex As Exception
                MessageBox.Show("打开 AI 设置失败：" & ex.Message, "AI设置", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Class
End Namespace
