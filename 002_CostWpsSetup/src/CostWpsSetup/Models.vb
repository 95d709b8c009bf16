' Plain data classes hold what the setup tool reads about the machine and about itself: the
' environment check result, the recorded install state with snapshots of add-in registry keys,
' add-in conflicts, a diagnostic report, and online update details. Types nest rather than share
' state: DiagnosticReport embeds an EnvironmentStatus, EnvironmentStatus carries a list of
' AddinConflict, and InstallState keeps AddinRegistrationSnapshot entries that each embed a
' RegistryValueSnapshot. String properties start as empty strings and lists and nested objects are
' created up front, so a fresh instance has no Nothing members except the nullable LoadBehavior
' fields. Two exception types carry the offending requirements or conflicts in their Items.
Namespace CostWpsSetup
Friend NotInheritable Class EnvironmentRequirement

    Property Kind As EnvironmentRequirementKind

    Property DisplayName As String = String.Empty

    Property Description As String = String.Empty

    Property DownloadUrl As String = String.Empty

    Property IsInstalled As Boolean

    Property CanInstallAutomatically As Boolean

End Class

Friend NotInheritable Class EnvironmentStatus

    Property WpsPath As String = String.Empty

    Property WpsArchitecture As String = String.Empty
    Property IsWpsInstalled As Boolean

    Property IsDotNetFramework48Installed As Boolean

    Property DotNetFrameworkRelease As Integer

    Property IsVstoRuntimeInstalled As Boolean

    Property VstoRuntimeVersion As String = String.Empty

    Property IsWebView2RuntimeInstalled As Boolean

    Property WebView2RuntimeVersion As String = String.Empty

    Property IsPluginInstalled As Boolean

    Property IsOfficeRegistrationValid As Boolean

    Property IsWpsWhitelisted As Boolean

    ''' <summary>
    ''' Being nullable, Nothing here stays distinct from a LoadBehavior value of zero.
    ''' </summary>
    Property LoadBehavior As Integer?

    Property ManifestPath As String = String.Empty

    Property InstallDirectory As String = String.Empty

    Property IsWpsRunning As Boolean
    Property InstalledVersion As String = String.Empty
    Property AvailableVersion As String = String.Empty
    Property HasUpdateAvailable As Boolean
    Property IsInstalledVersionNewer As Boolean
    ''' <summary>
    ''' The list exists from construction, so conflicts can be added to it without a null check.
    ''' </summary>
    Property AddinConflicts As New List(Of AddinConflict)()

End Class

Friend NotInheritable Class InstallState

    Property InstalledVersion As String = String.Empty

    Property InstalledAtUtc As Date
    ''' <summary>
    ''' Pre-created like AddinConflicts, so an InstallState with no recorded registrations has an
    ''' empty list rather than Nothing.
    ''' </summary>
    Property PreviousConflictingRegistrations As New List(Of AddinRegistrationSnapshot)()

End Class

Friend NotInheritable Class AddinRegistrationSnapshot

    ''' <summary>
    ''' Needed because the string fields default to empty: without this flag an absent key and a key
    ''' with empty values would look the same.
    ''' </summary>
    Property KeyExisted As Boolean
    Property KeyName As String = String.Empty

    Property Description As String = String.Empty
    Property FriendlyName As String = String.Empty
    Property Manifest As String = String.Empty
    Property LoadBehavior As Integer?

    ''' <summary>
    ''' Starts as a new snapshot whose Existed is False, so a fresh instance reads as "value not
    ''' present".
    ''' </summary>
    Property WpsWhitelist As New RegistryValueSnapshot()

End Class

Friend NotInheritable Class AddinConflict

    Property KeyName As String = String.Empty

    Property FriendlyName As String = String.Empty

    Property Manifest As String = String.Empty

    Property IsPrimaryRegistration As Boolean

    Property IsMachineWide As Boolean
    ''' <summary>
    ''' Derived only from IsMachineWide: a per-user conflict (IsMachineWide False) reports True, a
    ''' machine-wide one reports False.
    ''' </summary>
    ReadOnly Property CanResolveAutomatically As Boolean
        Get
            Return Not IsMachineWide
        End Get
    End Property

End Class

Friend NotInheritable Class RegistryValueSnapshot

    ''' <summary>
    ''' Pairs with Value so a missing registry value can be told apart from one that exists but is
    ''' empty.
    ''' </summary>
    Property Existed As Boolean
    Property Value As String = String.Empty

End Class

Friend NotInheritable Class DiagnosticReport

    Property GeneratedAtUtc As Date
    ''' <summary>
    ''' Starts as a new EnvironmentStatus, so a report built without a check still has a non-Nothing
    ''' Environment.
    ''' </summary>
    Property Environment As New EnvironmentStatus()

    Property OfficeAddinRegistryPath As String = String.Empty

    Property WpsWhitelistRegistryPath As String = String.Empty

    Property InclusionRegistryPath As String = String.Empty

    Property ToolVersion As String = String.Empty

    Property OperatingSystem As String = String.Empty

    Property Is64BitOperatingSystem As Boolean

    Property IsTestMode As Boolean
End Class

Friend NotInheritable Class OnlineUpdateInfo

    Property InstallerVersion As String = String.Empty

    Property DownloadUrl As String = String.Empty

    Property Sha256 As String = String.Empty

    ''' <summary>
    ''' Long rather than Integer, so sizes above the Int32 limit of about 2 GB still fit.
    ''' </summary>
    Property Size As Long

    Property RuntimeIdentifier As String = String.Empty

    Property ReleaseNotes As String = String.Empty

End Class

Friend NotInheritable Class DownloadedUpdate

    Property Version As String = String.Empty

    Property FilePath As String = String.Empty

    Property Sha256 As String = String.Empty

End Class

Friend NotInheritable Class MissingEnvironmentException
    Inherits InvalidOperationException

    ''' <summary>
    ''' Filled once in the constructor and exposed read-only.
    ''' </summary>
    Public ReadOnly Property Items As IReadOnlyList(Of EnvironmentRequirement)

    Public Sub New(requirements As IEnumerable(Of EnvironmentRequirement))
        ' The message is fixed; UserMessageMapper.ToPublicError picks its text by this type, not
        ' by the message.
        MyBase.New("缺少必要的系统组件。")
        ' ToList copies the sequence at construction, so later changes to the caller's collection
        ' do not alter Items; passing Nothing makes ToList throw ArgumentNullException.
        Me.Items = requirements.ToList()
    End Sub

End Class

Friend NotInheritable Class AddinConflictException
    Inherits InvalidOperationException

    Public ReadOnly Property Items As IReadOnlyList(Of AddinConflict)

    Public Sub New(conflicts As IEnumerable(Of AddinConflict))
        MyBase.New("检测到另一个来源的同名表格加载项。")
        Items = conflicts.ToList()
    End Sub

End Class

End Namespace
