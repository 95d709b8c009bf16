''' <summary>
''' Plain data holders for licensing. LicenseStatus describes the machine's activation, licensee,
''' expiry and validation dates, while LicenseApiResult carries one portal response, including its
''' token, license status, error code and HTTP status. Neither class contains logic of its own.
''' </summary>
Friend NotInheritable Class LicenseStatus
    Public Property MachineCode As String
    Public Property PortalBaseUrl As String
    Public Property IsActivated As Boolean
    Public Property Licensee As String
    Public Property Message As String
    Public Property ExpiresAt As Date
    Public Property LastValidatedAt As Date
    Public Property OfflineValidUntil As Date
    Public Property RequiresOnlineValidation As Boolean
    Public Property ServerStatus As String
    Friend Property ServerStatusApplied As Boolean
End Class

Friend NotInheritable Class LicenseApiResult
    Public Property Ok As Boolean
    Public Property Message As String
    Public Property ErrorCode As String
    Public Property LicenseStatus As String
    Public Property Token As String
    Public Property Licensee As String
    Public Property ExpiresAt As Date
    Friend Property HttpStatusCode As Integer
    Friend Property IsAuthoritativeFailure As Boolean
End Class
