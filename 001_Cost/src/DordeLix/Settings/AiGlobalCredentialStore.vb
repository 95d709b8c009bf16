Namespace DordeLix.Settings
    ''' <summary>
    ''' DordeLix 公共 API Key 存储：与 AI 成本测算共用同一个 DPAPI 加密文件（%APPDATA%\ValdeFen\siliconflow_key.dat）。
    ''' </summary>
    Public NotInheritable Class AiGlobalCredentialStore
        Private Sub New()
        End Sub

        Public Shared Function Load() As String
            Return 知识库.AI成本测算.AiCredentialStore.Load()
        End Function

        Public Shared Sub Save(apiKey As String)
            知识库.AI成本测算.AiCredentialStore.Save(apiKey)
        End Sub
    End Class
End Namespace
