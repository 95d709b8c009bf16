' A plain result object filled by GetStatus; its strings default to empty instead of Nothing.
Namespace CostWpsSetup
Friend NotInheritable Class CadStatus
Public Property IsAutoCadInstalled As Boolean
Public Property AutoCadExecutablePath As String = String.Empty
Public Property IsPluginInstalled As Boolean
Public Property InstalledVersion As String = String.Empty
End Class
End Namespace
