' Builds one immutable set of install-folder, file and registry key paths for the setup, choosing
' between a test layout and the normal per-user layout. CreateFromEnvironment is the only way to
' get an instance, because the constructor is private. When the test-root environment variable is
' set, every path is moved under that root or under a per-test registry prefix, and no legacy
' paths are produced. Otherwise the paths sit under the local application data folder, and a
' second folder there supplies the legacy paths used to find an earlier install.
Imports System
Imports System.Collections.Generic
Imports System.IO

Namespace CostWpsSetup
    Friend NotInheritable Class SetupPaths
        ''' <summary>
        ''' Appended as the last segment of the inclusion key in both modes, so
        ''' InclusionRegistryRoot always ends at the key above it.
        ''' </summary>
        Private Const DefaultInclusionId As String = "{4FD9C611-5480-4F34-BD6C-EBB627465F70}"

        ''' <summary>
        ''' Every registry path passed in must contain a backslash, because the parent-key roots
        ''' below cut at the last one. Substring(0, -1) would throw ArgumentOutOfRangeException.
        ''' </summary>
        Private Sub New(
            installRoot As String,
            officeAddinRegistryPath As String,
            wpsWhitelistRegistryPath As String,
            inclusionRegistryPath As String,
            uninstallRegistryPath As String,
            isTestMode As Boolean,
            legacyInstallRoot As String)
            Me.InstallRoot = installRoot
            Me.AddinDirectory = Path.Combine(installRoot, "Addin")
            Me.ManagerExecutablePath = Path.Combine(installRoot, "造价工具箱.exe")
            ' In test mode the shortcut goes into a Desktop folder inside the test root, so a test
            ' run never writes to the user's real desktop.
            Dim desktopDirectory As String = If(
                isTestMode,
                Path.Combine(installRoot, "Desktop"),
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            Me.DesktopShortcutPath = Path.Combine(desktopDirectory, "造价工具箱.lnk")
            Me.StateFilePath = Path.Combine(installRoot, "install-state.json")
            Me.LogFilePath = Path.Combine(installRoot, "setup.log")
            Me.OfficeAddinRegistryPath = officeAddinRegistryPath
            ' Keeps everything before the last backslash. For example,
            ' "Software\Microsoft\Office\Excel\Addins\Cost" becomes "...\Excel\Addins". The slash
            ' replacement runs after the cut, so a path that uses only forward slashes still fails
            ' the search.
            Me.OfficeAddinsRegistryRoot = officeAddinRegistryPath.Substring(0, officeAddinRegistryPath.LastIndexOf("\"c)).Replace("/"c, "\"c)
            Me.WpsWhitelistRegistryPath = wpsWhitelistRegistryPath
            Me.InclusionRegistryPath = inclusionRegistryPath
            Me.InclusionRegistryRoot = inclusionRegistryPath.Substring(0, inclusionRegistryPath.LastIndexOf("\"c)).Replace("/"c, "\"c)
            Me.UninstallRegistryPath = uninstallRegistryPath
            Me.IsTestMode = isTestMode
            Me.LegacyInstallRoot = legacyInstallRoot
            ' A blank legacy root gives empty strings here rather than paths relative to the
            ' current directory, so callers must test for empty before using them.
            Me.LegacyAddinDirectory = If(
                String.IsNullOrWhiteSpace(legacyInstallRoot),
                String.Empty,
                Path.Combine(legacyInstallRoot, "Addin"))
            Me.LegacyStateFilePath = If(
                String.IsNullOrWhiteSpace(legacyInstallRoot),
                String.Empty,
                Path.Combine(legacyInstallRoot, "install-state.json"))
            ' Two older executable names are checked for an earlier install. With no legacy root
            ' the list is empty, so any loop over it does nothing.
            Me.LegacyManagerExecutablePaths = If(
                String.IsNullOrWhiteSpace(legacyInstallRoot),
                Array.Empty(Of String)(),
                {
                    Path.Combine(legacyInstallRoot, "CostManager.exe"),
                    Path.Combine(legacyInstallRoot, "表格造价工具箱环境安装.exe")
                })
        End Sub

        Public ReadOnly Property InstallRoot As String
        Public ReadOnly Property AddinDirectory As String
        Public ReadOnly Property ManagerExecutablePath As String
        Public ReadOnly Property DesktopShortcutPath As String
        Public ReadOnly Property StateFilePath As String
        Public ReadOnly Property LogFilePath As String
        Public ReadOnly Property OfficeAddinRegistryPath As String
        Public ReadOnly Property OfficeAddinsRegistryRoot As String
        Public ReadOnly Property WpsWhitelistRegistryPath As String
        Public ReadOnly Property InclusionRegistryPath As String
        Public ReadOnly Property InclusionRegistryRoot As String
        Public ReadOnly Property UninstallRegistryPath As String
        Public ReadOnly Property IsTestMode As Boolean
        Public ReadOnly Property LegacyInstallRoot As String
        Public ReadOnly Property LegacyAddinDirectory As String
        Public ReadOnly Property LegacyStateFilePath As String
        Public ReadOnly Property LegacyManagerExecutablePaths As IReadOnlyList(Of String)

        Public Shared Function CreateFromEnvironment() As SetupPaths
            Dim testRoot As String = Environment.GetEnvironmentVariable("COST_WPS_SETUP_TEST_ROOT")
            If Not String.IsNullOrWhiteSpace(testRoot) Then
                Dim testId As String = Environment.GetEnvironmentVariable("COST_WPS_SETUP_TEST_ID")
                If String.IsNullOrWhiteSpace(testId) Then
                    testId = "Default"
                End If

                ' The test id becomes a single registry key name. A backslash in it would
                ' otherwise add extra key levels under Tests.
                Dim safeTestId As String = SanitizeRegistrySegment(testId)
                Dim registryPrefix As String = $"Software\CostSetup\Tests\{safeTestId}"

                ' GetFullPath resolves a relative test root against the current directory, so
                ' every derived file path is absolute.
                Return New SetupPaths(
                    Path.GetFullPath(testRoot),
                    registryPrefix & "\Microsoft\Office\Excel\Addins\Cost",
                    registryPrefix & "\Kingsoft\Office\ET\AddinsWL",
                    registryPrefix & "\Microsoft\VSTO\Security\Inclusion\" & DefaultInclusionId,
                    registryPrefix & "\Uninstall\Cost",
                    True,
                    String.Empty)
            End If

            Dim localApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' The normal layout passes the legacy root as a separate folder under the same
            ' application data directory, which turns on the Legacy* paths.
            Return New SetupPaths(
                Path.Combine(localApplicationData, "ZaojiaToolbox", "EnvironmentManager"),
                "Software\Microsoft\Office\Excel\Addins\Cost",
                "Software\Kingsoft\Office\ET\AddinsWL",
                "Software\Microsoft\VSTO\Security\Inclusion\" & DefaultInclusionId,
                "Software\Microsoft\Windows\CurrentVersion\Uninstall\ZaojiaToolbox",
                False,
                Path.Combine(localApplicationData, "Cost"))
        End Function

        ''' <summary>
        ''' Each of the nine characters is replaced by an underscore and the length is kept, so
        ''' "a\b:c" becomes "a_b_c". A null value would throw on the first Replace.
        ''' </summary>
        Private Shared Function SanitizeRegistrySegment(value As String) As String
            Dim invalidCharacters As Char() = {"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}
            Dim sanitized As String = value
            For Each invalidCharacter As Char In invalidCharacters
                sanitized = sanitized.Replace(invalidCharacter, "_"c)
            Next

            Return sanitized
        End Function
    End Class
End Namespace
