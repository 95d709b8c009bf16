' Defines eight Friend-scoped update states, from NotNetworkDeployed through Failed.
Namespace 帮助中心.检查更新
    Friend Enum AddInUpdateState
        NotNetworkDeployed
        NoUpdate
        UpdateAvailable
        UpdateRequired
        InstallerReady
        InstallerStarted
        Updated
        Failed
    End Enum
End Namespace
