' Installs, inspects and removes a spreadsheet add-in for the current user, using an embedded zip
' payload and per-user registry entries. GetStatus collects registry values, file checks,
' prerequisite results and version numbers into one snapshot, which InstallAsync and the
' requirement queries then reuse. InstallAsync extracts the payload into a staging folder and
' validates it. It then swaps the staging folder in for the live add-in folder while keeping a
' backup, and writes the registry entries and a JSON install state. If any step fails, it restores
' the captured registry values and the backup. The uninstall paths remove the same keys and
' folders, and every folder deletion passes through DeleteManagedDirectory's path guard.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Xml.Linq
Imports Microsoft.Win32

Namespace CostWpsSetup
''' <summary>
''' The class has no mutable fields of its own, so each public call reads the disk and the registry
''' again instead of relying on earlier results.
''' </summary>
Friend NotInheritable Class InstallationService
    ''' <summary>
    ''' This is the value name written under the whitelist key. GetStatus later checks for the
    ''' presence of this name.
    ''' </summary>
    Private Const AddinId As String = "Cost"
    ''' <summary>
    ''' ExtractPayload and ReadPackagedPayloadVersion both open the embedded zip by this exact name,
    ''' so renaming the resource breaks installing and version reporting together.
    ''' </summary>
    Private Const PayloadResourceName As String = "CostWpsSetup.CostPayload.zip"
    ''' <summary>
    ''' Registration and status checks expect this file directly inside the add-in folder.
    ''' ReadPackagedPayloadVersion, however, matches it by file name at any depth in the archive.
    ''' </summary>
    Private Const RequiredManifestName As String = "Cost.vsto"
    Private Const RequiredAssemblyName As String = "Cost.dll"
    Private Const RequiredApplicationManifestName As String = "Cost.dll.manifest"

    Private ReadOnly _paths As SetupPaths
    Private ReadOnly _prerequisites As New PrerequisiteService()
    Private ReadOnly _spreadsheetProcesses As New SpreadsheetProcessManager()
    Private ReadOnly _registrations As AddinRegistrationService
    ''' <summary>
    ''' The same options serve the install-state file and the diagnostic report. Case-insensitive
    ''' property matching lets state files whose property names differ only in casing still load.
    ''' </summary>
    Private ReadOnly _jsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' This is only called from CompleteManagerCleanup, with a Nothing target and the delay flag,
    ''' so the named path is queued for removal at the next restart instead of being moved.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function MoveFileEx(existingFileName As String, newFileName As String, flags As Integer) As Boolean
    End Function

    Private Const MoveFileDelayUntilReboot As Integer = 4

    ''' <summary>
    ''' The event is raised synchronously on whichever thread called ReportProgress, including from
    ''' the prerequisite installer's callback.
    ''' </summary>
    Public Event ProgressChanged As EventHandler(Of String)

    Public Sub New(paths As SetupPaths)
        _paths = paths
        _registrations = New AddinRegistrationService(paths)
    End Sub

    ''' <summary>
    ''' Each field is computed from the live registry and disk, so two calls can differ if something
    ''' changes in between. Both version fields are read here so that the update flags can be
    ''' derived from them.
    ''' </summary>
    Public Function GetStatus() As EnvironmentStatus
        Dim wpsPath = FindWpsExecutable()
        Dim manifestPath = Path.Combine(_paths.AddinDirectory, RequiredManifestName)
        Dim registeredManifest = ReadRegistryString(_paths.OfficeAddinRegistryPath, "Manifest")
        Dim loadBehavior = ReadRegistryInteger(_paths.OfficeAddinRegistryPath, "LoadBehavior")
        Dim whitelistExists = RegistryValueExists(_paths.WpsWhitelistRegistryPath, AddinId)
        Dim trustedUrl = ReadRegistryString(_paths.InclusionRegistryPath, "Url")
        Dim expectedManifest = GetFileUri(manifestPath)
        Dim isPluginInstalled = ValidateInstalledPayload()
        ' The stored Manifest value must equal the file URI of the installed manifest plus
        ' "|vstolocal", which is the exact string RegisterAddin writes. LoadBehavior may be either
        ' 3 or 2.
        Dim isOfficeRegistrationValid =
            String.Equals(registeredManifest, expectedManifest & "|vstolocal", StringComparison.OrdinalIgnoreCase) AndAlso
            (loadBehavior.GetValueOrDefault() = 3 OrElse loadBehavior.GetValueOrDefault() = 2)
        Dim installedVersion = ReadInstalledVersion()
        Dim availableVersion = ReadPackagedPayloadVersion()
        Dim versionComparison = CompareVersions(availableVersion, installedVersion)

        Return New EnvironmentStatus() With {
            .WpsPath = wpsPath,
            .WpsArchitecture = If(File.Exists(wpsPath), ReadPeArchitecture(wpsPath), String.Empty),
            .IsWpsInstalled = File.Exists(wpsPath),
            .IsDotNetFramework48Installed = _paths.IsTestMode OrElse _prerequisites.IsDotNetFramework48Installed(),
            .DotNetFrameworkRelease = If(_paths.IsTestMode, Integer.MaxValue, _prerequisites.GetDotNetFrameworkRelease()),
            .IsVstoRuntimeInstalled = _paths.IsTestMode OrElse _prerequisites.IsVstoRuntimeInstalled(),
            .VstoRuntimeVersion = If(_paths.IsTestMode, "test-mode", _prerequisites.GetVstoRuntimeVersion()),
            .IsWebView2RuntimeInstalled = _paths.IsTestMode OrElse _prerequisites.IsWebView2RuntimeInstalled(),
            .WebView2RuntimeVersion = If(_paths.IsTestMode, "test-mode", _prerequisites.GetWebView2RuntimeVersion()),
            .IsPluginInstalled = isPluginInstalled,
            .IsOfficeRegistrationValid = isOfficeRegistrationValid,
            .IsWpsWhitelisted = whitelistExists AndAlso String.Equals(trustedUrl, expectedManifest, StringComparison.OrdinalIgnoreCase),
            .LoadBehavior = loadBehavior,
            .ManifestPath = registeredManifest,
            .InstallDirectory = _paths.AddinDirectory,
            .IsWpsRunning = _spreadsheetProcesses.IsRunning(),
            .InstalledVersion = installedVersion,
            .AvailableVersion = availableVersion,
            .HasUpdateAvailable = isPluginInstalled AndAlso versionComparison > 0,
            .IsInstalledVersionNewer = isPluginInstalled AndAlso versionComparison < 0,
            .AddinConflicts = _registrations.FindConflicts(expectedManifest)
        }
    End Function

    ''' <summary>
    ''' Callers that already hold a status can pass it in to avoid a second full registry and disk
    ''' scan.
    ''' </summary>
    Public Function GetEnvironmentRequirements(Optional status As EnvironmentStatus = Nothing) As IReadOnlyList(Of EnvironmentRequirement)
        If status Is Nothing Then
            status = GetStatus()
        End If

        Return _prerequisites.GetRequirements(status)
    End Function

    ''' <summary>
    ''' The work runs synchronously on the caller's thread and then returns an already completed
    ''' task. The token is checked only once, before any files or registry values are changed.
    ''' </summary>
    Public Function InstallAsync(resolveRegistrationConflicts As Boolean, cancellationToken As Threading.CancellationToken) As Task
        Dim status = GetStatus()

        ' A machine-wide conflict stops the install even when resolveRegistrationConflicts is
        ' True, because only per-user conflicts are disabled further down.
        If status.AddinConflicts.FirstOrDefault(Function(conflict) conflict.IsMachineWide) IsNot Nothing Then
            Throw New InvalidOperationException("检测到系统级的同名表格加载项。请先通过原安装程序卸载旧版本后再继续。")
        End If

        ' Per-user conflicts are reported back to the caller as an exception, so the caller can
        ' ask for confirmation and retry with the flag set.
        If status.AddinConflicts.Count > 0 AndAlso Not resolveRegistrationConflicts Then
            Throw New AddinConflictException(status.AddinConflicts)
        End If

        ' Test mode skips the prerequisite and running-process checks, so the install can run on a
        ' machine without the host or its runtimes.
        If Not _paths.IsTestMode Then
            Dim missingRequirements = GetEnvironmentRequirements(status) _
                .Where(Function(requirement) Not requirement.IsInstalled) _
                .ToList()

            If missingRequirements.Count > 0 Then
                Throw New MissingEnvironmentException(missingRequirements)
            End If

            If status.IsWpsRunning Then
                Throw New InvalidOperationException("WPS 正在运行。请保存文档并完全退出 WPS 后再安装。")
            End If
        End If

        cancellationToken.ThrowIfCancellationRequested()

        Directory.CreateDirectory(_paths.InstallRoot)
        ReportProgress("正在准备 Cost 插件文件...")

        ' A state file that is missing or unreadable is replaced by a fresh one and saved right
        ' away, so later steps always have a file to update.
        Dim installState = LoadInstallState()
        If installState Is Nothing Then
            installState = New InstallState() With {
                .InstalledAtUtc = DateTime.UtcNow
            }
            SaveInstallState(installState)
        End If

        ' These snapshots are taken before anything is written. The rollback in the second Catch
        ' returns the four registry values to exactly these states.
        Dim previousOfficeRegistration = CaptureOfficeRegistration()
        Dim previousWhitelistRegistration = CaptureRegistryValue(_paths.WpsWhitelistRegistryPath, AddinId)
        Dim previousTrustUrl = CaptureRegistryValue(_paths.InclusionRegistryPath, "Url")
        Dim previousTrustPublicKey = CaptureRegistryValue(_paths.InclusionRegistryPath, "PublicKey")
        ' This set holds the key names that earlier runs had already disabled. It is used to tell
        ' those apart from registrations disabled by this run.
        Dim disabledUserConflicts As New HashSet(Of String)(
            installState.PreviousConflictingRegistrations.Select(Function(snapshot) snapshot.KeyName),
            StringComparer.OrdinalIgnoreCase)
        installState.PreviousConflictingRegistrations =
            _registrations.DisableUserConflicts(status.AddinConflicts, installState.PreviousConflictingRegistrations)
        ' Only the snapshots disabled in this run are kept here. A rollback therefore re-enables
        ' just those, and registrations disabled by an earlier install stay disabled.
        Dim disabledUserConflictReferences As List(Of AddinRegistrationSnapshot) =
            installState.PreviousConflictingRegistrations _
                .Where(Function(snapshot) Not disabledUserConflicts.Contains(snapshot.KeyName)) _
                .ToList()
        ' The list of disabled registrations is saved before any file work begins, so it survives
        ' even if a later step fails or the process ends.
        SaveInstallState(installState)

        ' Random names keep leftovers from an interrupted run from colliding with each other.
        ' Because both folders sit under InstallRoot, DeleteManagedDirectory will accept them.
        Dim stagingDirectory = Path.Combine(_paths.InstallRoot, ".staging-" & Guid.NewGuid().ToString("N"))
        Dim backupDirectory = Path.Combine(_paths.InstallRoot, ".backup-" & Guid.NewGuid().ToString("N"))

        ' At this stage the live add-in folder and the registry are still untouched, so a failure
        ' only has to re-enable this run's disabled conflicts and remove the partial staging
        ' folder.
        Try
            ExtractPayload(stagingDirectory)
            ValidatePayloadDirectory(stagingDirectory)
        Catch
            _registrations.RestoreUserConflicts(disabledUserConflictReferences)

            If Directory.Exists(stagingDirectory) Then
                DeleteManagedDirectory(stagingDirectory)
            End If

            Throw
        End Try
        ' The flag stops the rollback from moving a backup folder back into place when no backup
        ' was ever made.
        Dim backupCreated = False

        Try
            ' Moving the old folder aside instead of deleting it is what lets the rollback bring
            ' back the previous version intact.
            If Directory.Exists(_paths.AddinDirectory) Then
                Directory.Move(_paths.AddinDirectory, backupDirectory)
                backupCreated = True
            End If

            Directory.Move(stagingDirectory, _paths.AddinDirectory)
            RegisterAddin()
            InstallManagerExecutable()
            RegisterUninstaller()

            ' The version is read after the move, so it comes from the newly installed manifest.
            installState.InstalledVersion = ReadPayloadVersion()
            installState.InstalledAtUtc = DateTime.UtcNow
            SaveInstallState(installState)
            CleanupLegacyInstallation()

            If Directory.Exists(backupDirectory) Then
                DeleteManagedDirectory(backupDirectory)
            End If
        Catch
            RestoreOfficeRegistration(previousOfficeRegistration)
            RestoreRegistryValue(_paths.WpsWhitelistRegistryPath, AddinId, previousWhitelistRegistration)
            RestoreRegistryValue(_paths.InclusionRegistryPath, "Url", previousTrustUrl)
            RestoreRegistryValue(_paths.InclusionRegistryPath, "PublicKey", previousTrustPublicKey)
            _registrations.RestoreUserConflicts(disabledUserConflictReferences)

            If Directory.Exists(_paths.AddinDirectory) Then
                DeleteManagedDirectory(_paths.AddinDirectory)
            End If

            If backupCreated AndAlso Directory.Exists(backupDirectory) Then
                Directory.Move(backupDirectory, _paths.AddinDirectory)
            End If

            Throw
        Finally
            If Directory.Exists(stagingDirectory) Then
                DeleteManagedDirectory(stagingDirectory)
            End If
        End Try

        ReportProgress("Cost 插件安装完成。")
        Return Task.CompletedTask
    End Function

    Public Function UninstallAsync(cancellationToken As Threading.CancellationToken) As Task
        Return UninstallCoreAsync(preserveManager:=False, cancellationToken)
    End Function

    Public Function UninstallSpreadsheetFeatureAsync(cancellationToken As Threading.CancellationToken) As Task
        Return UninstallCoreAsync(preserveManager:=True, cancellationToken)
    End Function

    ''' <summary>
    ''' The same steps serve both uninstall modes. When preserveManager is True, the uninstall
    ''' entry, the desktop shortcut, the manager program and its log files are all kept.
    ''' </summary>
    Private Function UninstallCoreAsync(preserveManager As Boolean, cancellationToken As Threading.CancellationToken) As Task
        cancellationToken.ThrowIfCancellationRequested()

        If Not _paths.IsTestMode AndAlso _spreadsheetProcesses.IsRunning() Then
            Throw New InvalidOperationException("WPS 正在运行。请保存文档并完全退出 WPS 后再卸载。")
        End If

        ReportProgress("正在移除 Cost 插件注册...")
        Dim installState = LoadInstallState()
        ' These are the key names recorded as disabled during installs, passed on so that the
        ' registrations service can deal with them as well.
        Dim userRegistrations = New List(Of String)()

        If installState IsNot Nothing AndAlso installState.PreviousConflictingRegistrations IsNot Nothing Then
            userRegistrations.AddRange(
                installState.PreviousConflictingRegistrations _
                    .Where(Function(snapshot) snapshot IsNot Nothing) _
                    .Select(Function(snapshot) snapshot.KeyName))
        End If

        _registrations.RemoveAllUserRegistrations(userRegistrations)
        ' The trust key is removed as a whole tree, so its Url and PublicKey values go with it.
        Registry.CurrentUser.DeleteSubKeyTree(_paths.InclusionRegistryPath, throwOnMissingSubKey:=False)

        If Not preserveManager Then
            Registry.CurrentUser.DeleteSubKeyTree(_paths.UninstallRegistryPath, throwOnMissingSubKey:=False)
        End If

        If Directory.Exists(_paths.AddinDirectory) Then
            DeleteManagedDirectory(_paths.AddinDirectory)
        End If

        If File.Exists(_paths.StateFilePath) Then
            File.Delete(_paths.StateFilePath)
        End If

        ' This path lets the uninstall avoid deleting the manager program file that the current
        ' process is running from.
        Dim currentProcessPath = Reflection.Assembly.GetEntryAssembly()?.Location

        If Not preserveManager Then
            If File.Exists(_paths.DesktopShortcutPath) Then
                File.Delete(_paths.DesktopShortcutPath)
            End If

            If File.Exists(_paths.ManagerExecutablePath) AndAlso
               Not String.Equals(currentProcessPath, _paths.ManagerExecutablePath, StringComparison.OrdinalIgnoreCase) Then
                File.Delete(_paths.ManagerExecutablePath)
            End If
        End If

        ReportProgress("同名 Cost 加载项已清理。")

        ' The final cleanup comes after the progress message, so the log file can be removed by
        ' that cleanup.
        If Not preserveManager Then
            CompleteManagerCleanup(currentProcessPath)
        End If

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' The registry paths get a HKEY_CURRENT_USER prefix because every registry read and write in
    ''' this class goes through Registry.CurrentUser.
    ''' </summary>
    Public Function CreateDiagnosticReport() As String
        Dim report As New DiagnosticReport() With {
            .GeneratedAtUtc = DateTime.UtcNow,
            .Environment = GetStatus(),
            .OfficeAddinRegistryPath = "HKEY_CURRENT_USER\" & _paths.OfficeAddinRegistryPath,
            .WpsWhitelistRegistryPath = "HKEY_CURRENT_USER\" & _paths.WpsWhitelistRegistryPath,
            .InclusionRegistryPath = "HKEY_CURRENT_USER\" & _paths.InclusionRegistryPath,
            .ToolVersion = GetType(InstallationService).Assembly.GetName().Version?.ToString(),
            .OperatingSystem = Environment.OSVersion.VersionString,
            .Is64BitOperatingSystem = Environment.Is64BitOperatingSystem,
            .IsTestMode = _paths.IsTestMode
        }

        Return JsonSerializer.Serialize(report, _jsonOptions)
    End Function

    ''' <summary>
    ''' The full exception text, including inner exceptions and stack trace, is appended. Any
    ''' failure to write is swallowed so that error reporting cannot throw a second error.
    ''' </summary>
    Public Sub RecordSupportError(exception As Exception)
        Try
            Directory.CreateDirectory(_paths.InstallRoot)
            File.AppendAllText(
                _paths.LogFilePath,
                $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} ERROR {exception}{Environment.NewLine}")
        Catch
        End Try
    End Sub

    Public Sub LaunchWps()
        Dim wpsPath = FindWpsExecutable()
        If Not File.Exists(wpsPath) Then
            Throw New FileNotFoundException("未找到 WPS 表格。")
        End If

        ' Shell execution starts the executable the same way opening it from the desktop would,
        ' instead of as a child process that shares this process's console.
        Process.Start(New ProcessStartInfo(wpsPath) With {.UseShellExecute = True})
    End Sub

    Public Function RequestSpreadsheetCloseAsync(cancellationToken As Threading.CancellationToken) As Task(Of Boolean)
        Return _spreadsheetProcesses.RequestGracefulCloseAsync(cancellationToken)
    End Function

    Public Function ForceCloseSpreadsheetAsync(cancellationToken As Threading.CancellationToken) As Task
        Return _spreadsheetProcesses.ForceCloseAsync(cancellationToken)
    End Function

    ''' <summary>
    ''' Three keys are written in order: the add-in key, the whitelist and the trust entry. A
    ''' failure partway through leaves earlier keys written, and InstallAsync's rollback cleans them
    ''' up.
    ''' </summary>
    Private Sub RegisterAddin()
        Dim manifestPath = Path.Combine(_paths.AddinDirectory, RequiredManifestName)
        Dim manifestUri = GetFileUri(manifestPath)

        Using addinKey = Registry.CurrentUser.CreateSubKey(_paths.OfficeAddinRegistryPath, writable:=True)
            If addinKey Is Nothing Then
                Throw New InvalidOperationException("无法创建 VSTO 加载项注册表项。")
            End If

            addinKey.SetValue("Description", "造价工具箱", RegistryValueKind.String)
            addinKey.SetValue("FriendlyName", "造价工具箱", RegistryValueKind.String)
            addinKey.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
            addinKey.SetValue("Manifest", manifestUri & "|vstolocal", RegistryValueKind.String)
        End Using

        Using whitelistKey = Registry.CurrentUser.CreateSubKey(_paths.WpsWhitelistRegistryPath, writable:=True)
            If whitelistKey Is Nothing Then
                Throw New InvalidOperationException("无法创建 WPS 加载项白名单。")
            End If

            ' Only the presence of the value name matters to GetStatus, so an empty string is
            ' stored.
            whitelistKey.SetValue(AddinId, String.Empty, RegistryValueKind.String)
        End Using

        Using trustKey = Registry.CurrentUser.CreateSubKey(_paths.InclusionRegistryPath, writable:=True)
            If trustKey Is Nothing Then
                Throw New InvalidOperationException("无法创建 VSTO 信任注册表项。")
            End If

            trustKey.SetValue("Url", manifestUri, RegistryValueKind.String)
            ' ReadManifestPublicKey throws when the manifest has no key, which makes the whole
            ' install fail and roll back.
            trustKey.SetValue("PublicKey", ReadManifestPublicKey(manifestPath), RegistryValueKind.String)
        End Using
    End Sub

    Private Sub RegisterUninstaller()
        Using key = Registry.CurrentUser.CreateSubKey(_paths.UninstallRegistryPath, writable:=True)
            If key Is Nothing Then
                Throw New InvalidOperationException("无法创建卸载信息。")
            End If

            key.SetValue("DisplayName", "造价工具箱", RegistryValueKind.String)
            key.SetValue("DisplayVersion", ReadPayloadVersion(), RegistryValueKind.String)
            key.SetValue("Publisher", "造价工具箱", RegistryValueKind.String)
            key.SetValue("InstallLocation", _paths.InstallRoot, RegistryValueKind.String)
            key.SetValue("DisplayIcon", _paths.ManagerExecutablePath, RegistryValueKind.String)
            ' For example, a manager at C:\R\m.exe produces "C:\R\m.exe" --uninstall, and the
            ' quotes keep paths that contain spaces intact.
            key.SetValue("UninstallString", Quote(_paths.ManagerExecutablePath) & " --uninstall", RegistryValueKind.String)
            key.SetValue("NoModify", 1, RegistryValueKind.DWord)
            key.SetValue("NoRepair", 1, RegistryValueKind.DWord)
        End Using
    End Sub

    ''' <summary>
    ''' The running setup program copies itself to the manager path so that a later uninstall has a
    ''' stable program to call.
    ''' </summary>
    Private Sub InstallManagerExecutable()
        If _paths.IsTestMode Then
            Return
        End If

        Dim sourcePath = Reflection.Assembly.GetEntryAssembly()?.Location
        ' Nothing is copied when the source cannot be found, or when the program is already
        ' running from the manager path, since a file cannot be copied over itself.
        If String.IsNullOrWhiteSpace(sourcePath) OrElse
           Not File.Exists(sourcePath) OrElse
           String.Equals(sourcePath, _paths.ManagerExecutablePath, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' A running older manager holds its file open, so the install stops here instead of
        ' failing halfway through replacing it.
        If IsExecutableRunning(_paths.ManagerExecutablePath) Then
            Throw New IOException("旧版造价工具箱仍在运行，无法更新管理程序。")
        End If

        Directory.CreateDirectory(_paths.InstallRoot)
        ' The copy goes to a ".new" file first, so the old manager is deleted only after a
        ' complete copy exists.
        Dim stagedPath = _paths.ManagerExecutablePath & ".new"

        Try
            If File.Exists(stagedPath) Then
                File.SetAttributes(stagedPath, FileAttributes.Normal)
                File.Delete(stagedPath)
            End If

            File.Copy(sourcePath, stagedPath, overwrite:=True)
            If File.Exists(_paths.ManagerExecutablePath) Then
                File.SetAttributes(_paths.ManagerExecutablePath, FileAttributes.Normal)
            End If

            If File.Exists(_paths.ManagerExecutablePath) Then File.Delete(_paths.ManagerExecutablePath)
            File.Move(stagedPath, _paths.ManagerExecutablePath)
        Finally
            If File.Exists(stagedPath) Then
                File.Delete(stagedPath)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Every archive entry is written beneath destinationDirectory, and any existing file with the
    ''' same name is overwritten.
    ''' </summary>
    Private Sub ExtractPayload(destinationDirectory As String)
        Directory.CreateDirectory(destinationDirectory)
        Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Using resourceStream = assembly.GetManifestResourceStream(PayloadResourceName)
            If resourceStream Is Nothing Then
                Throw New InvalidDataException("安装工具中缺少 Cost 插件载荷。")
            End If

            Using archive As New ZipArchive(resourceStream, ZipArchiveMode.Read, leaveOpen:=False)
                Dim root = Path.GetFullPath(destinationDirectory)
                ' The trailing separator makes the prefix test exact. Without it, an entry
                ' resolving to C:\x\stage2 would pass for the root C:\x\stage.
                Dim rootPrefix = root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

                For Each entry In archive.Entries
                    ' Zip entry names use forward slashes, so they are converted to the platform
                    ' separator before being combined with the root.
                    Dim relativePath = entry.FullName.Replace("/"c, Path.DirectorySeparatorChar)
                    Dim targetPath = Path.GetFullPath(Path.Combine(root, relativePath))

                    ' An entry whose normalised path leaves the root, for example through "..\"
                    ' segments, stops the whole extraction.
                    If Not targetPath.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidDataException("插件载荷包含不安全的文件路径。")
                    End If

                    ' Entries with an empty Name are folder entries whose FullName ends in a
                    ' slash. They only create a folder.
                    If String.IsNullOrEmpty(entry.Name) Then
                        Directory.CreateDirectory(targetPath)
                    Else
                        Dim targetDirectory = Path.GetDirectoryName(targetPath)
                        If Not String.IsNullOrWhiteSpace(targetDirectory) Then
                            Directory.CreateDirectory(targetDirectory)
                        End If

                        entry.ExtractToFile(targetPath, overwrite:=True)
                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' All five files must sit directly in the folder. The first missing one is named in the
    ''' exception message.
    ''' </summary>
    Private Shared Sub ValidatePayloadDirectory(directoryPath As String)
        Dim requiredFiles As String() = {
            RequiredManifestName,
            RequiredAssemblyName,
            RequiredApplicationManifestName,
            "Office.dll",
            "Microsoft.Office.Interop.Excel.dll"
        }

        For Each relativePath In requiredFiles
            If Not File.Exists(Path.Combine(directoryPath, relativePath)) Then
                Throw New InvalidDataException("Cost 插件载荷缺少文件：" & relativePath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This turns the validation exception into a yes-or-no answer so that status checks never
    ''' throw.
    ''' </summary>
    Private Function ValidateInstalledPayload() As Boolean
        Try
            ValidatePayloadDirectory(_paths.AddinDirectory)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the key is absent, the snapshot keeps its defaults, and RestoreOfficeRegistration then
    ''' deletes the key instead of rewriting it.
    ''' </summary>
    Private Function CaptureOfficeRegistration() As AddinRegistrationSnapshot
        Using key = Registry.CurrentUser.OpenSubKey(_paths.OfficeAddinRegistryPath, writable:=False)
            If key Is Nothing Then
                Return New AddinRegistrationSnapshot()
            Else
                Return New AddinRegistrationSnapshot() With {
                    .KeyExisted = True,
                    .Description = Convert.ToString(key.GetValue("Description"), CultureInfo.InvariantCulture),
                    .FriendlyName = Convert.ToString(key.GetValue("FriendlyName"), CultureInfo.InvariantCulture),
                    .Manifest = Convert.ToString(key.GetValue("Manifest"), CultureInfo.InvariantCulture),
                    .LoadBehavior = ConvertNullableInteger(key.GetValue("LoadBehavior"))
                }
            End If
        End Using
    End Function

    ''' <summary>
    ''' Value names are matched case-insensitively. Whatever kind the value has, it is captured as a
    ''' string.
    ''' </summary>
    Private Function CaptureRegistryValue(keyPath As String, valueName As String) As RegistryValueSnapshot
        Using key = Registry.CurrentUser.OpenSubKey(keyPath, writable:=False)
            If key Is Nothing OrElse Not key.GetValueNames().Contains(valueName, StringComparer.OrdinalIgnoreCase) Then
                Return New RegistryValueSnapshot()
            Else
                Return New RegistryValueSnapshot() With {
                    .Existed = True,
                    .Value = Convert.ToString(key.GetValue(valueName), CultureInfo.InvariantCulture)
                }
            End If
        End Using
    End Function

    ''' <summary>
    ''' An existing key has all four values rewritten from the snapshot. If LoadBehavior was absent
    ''' before, it is deleted so that the install's own value does not stay behind.
    ''' </summary>
    Private Sub RestoreOfficeRegistration(snapshot As AddinRegistrationSnapshot)
        If Not snapshot.KeyExisted Then
            Registry.CurrentUser.DeleteSubKeyTree(_paths.OfficeAddinRegistryPath, throwOnMissingSubKey:=False)
            Return
        End If

        Using key = Registry.CurrentUser.CreateSubKey(_paths.OfficeAddinRegistryPath, writable:=True)
            If key Is Nothing Then
                Return
            End If

            key.SetValue("Description", snapshot.Description, RegistryValueKind.String)
            key.SetValue("FriendlyName", snapshot.FriendlyName, RegistryValueKind.String)
            key.SetValue("Manifest", snapshot.Manifest, RegistryValueKind.String)
            If snapshot.LoadBehavior.HasValue Then
                key.SetValue("LoadBehavior", snapshot.LoadBehavior.Value, RegistryValueKind.DWord)
            Else
                key.DeleteValue("LoadBehavior", throwOnMissingValue:=False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' A value that existed is written back as a string. A value that did not exist is deleted, and
    ''' a missing key is simply left alone.
    ''' </summary>
    Private Shared Sub RestoreRegistryValue(keyPath As String, valueName As String, snapshot As RegistryValueSnapshot)
        If snapshot.Existed Then
            Using key = Registry.CurrentUser.CreateSubKey(keyPath, writable:=True)
                If key Is Nothing Then
                    Return
                End If

                key.SetValue(valueName, snapshot.Value, RegistryValueKind.String)
            End Using
        Else
            Using key = Registry.CurrentUser.OpenSubKey(keyPath, writable:=True)
                If key Is Nothing Then
                    Return
                End If

                key.DeleteValue(valueName, throwOnMissingValue:=False)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The current state file is preferred. The legacy file is read only when the current one is
    ''' missing, which carries old install records forward on the first new install.
    ''' </summary>
    Private Function LoadInstallState() As InstallState
        Dim stateFile = _paths.StateFilePath
        If Not File.Exists(stateFile) AndAlso
           Not String.IsNullOrWhiteSpace(_paths.LegacyStateFilePath) AndAlso
           File.Exists(_paths.LegacyStateFilePath) Then
            stateFile = _paths.LegacyStateFilePath
        End If

        If Not File.Exists(stateFile) Then
            Return Nothing
        End If

        Try
            ' Corrupt JSON is treated the same as no state file, so InstallAsync starts over with
            ' a new state.
            Return JsonSerializer.Deserialize(Of InstallState)(File.ReadAllText(stateFile), _jsonOptions)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub SaveInstallState(state As InstallState)
        Directory.CreateDirectory(_paths.InstallRoot)
        File.WriteAllText(_paths.StateFilePath, JsonSerializer.Serialize(state, _jsonOptions))
    End Sub

    ''' <summary>
    ''' The version comes from the version attribute on the first assemblyIdentity element of the
    ''' installed manifest, matched by local name so namespaces are ignored.
    ''' </summary>
    Private Function ReadPayloadVersion() As String
        Try
            Dim manifest = XDocument.Load(Path.Combine(_paths.AddinDirectory, RequiredManifestName))
            Dim assemblyIdentity = manifest.Descendants() _
                .FirstOrDefault(Function(element) element.Name.LocalName = "assemblyIdentity")
            Dim version = assemblyIdentity?.Attribute("version")?.Value

            If Not String.IsNullOrWhiteSpace(version) Then
                Return version
            End If
        Catch
        End Try

        ' If the manifest cannot be read or has no version, this falls back to the setup tool's
        ' own assembly version and then to "1.0.0".
        Return If(GetType(InstallationService).Assembly.GetName().Version?.ToString(), "1.0.0")
    End Function

    ''' <summary>
    ''' A valid installed folder is the source of truth. The version recorded in the state file is
    ''' used only when the folder is missing or incomplete.
    ''' </summary>
    Private Function ReadInstalledVersion() As String
        If ValidateInstalledPayload() Then
            Return ReadPayloadVersion()
        End If

        Dim state = LoadInstallState()
        If state IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(state.InstalledVersion) Then
            Return state.InstalledVersion
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' If either string is empty or malformed, the result is 0, which GetStatus reads as neither an
    ''' update nor a newer install.
    ''' </summary>
    Private Shared Function CompareVersions(availableVersion As String, installedVersion As String) As Integer
        Dim available As System.Version = Nothing
        Dim installed As System.Version = Nothing

        If Not System.Version.TryParse(availableVersion, available) OrElse
           Not System.Version.TryParse(installedVersion, installed) Then
            Return 0
        End If

        Return available.CompareTo(installed)
    End Function

    ''' <summary>
    ''' This reads the manifest straight out of the embedded zip without extracting it, so status
    ''' can be shown before anything is installed. Any error yields an empty string.
    ''' </summary>
    Private Function ReadPackagedPayloadVersion() As String
        Try
            Using resourceStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
                If resourceStream Is Nothing Then
                    Return String.Empty
                End If

                Using archive As New ZipArchive(resourceStream, ZipArchiveMode.Read, leaveOpen:=False)
                    Dim manifestEntry = archive.Entries _
                        .FirstOrDefault(Function(entry) String.Equals(Path.GetFileName(entry.FullName), RequiredManifestName, StringComparison.OrdinalIgnoreCase))

                    If manifestEntry Is Nothing Then
                        Return String.Empty
                    End If

                    Using manifestStream = manifestEntry.Open()
                        Dim manifest = XDocument.Load(manifestStream)
                        Dim assemblyIdentity = manifest.Descendants() _
                            .FirstOrDefault(Function(element) element.Name.LocalName = "assemblyIdentity")

                        Return If(assemblyIdentity?.Attribute("version")?.Value, String.Empty)
                    End Using
                End Using
            End Using
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' This rebuilds a bare RSAKeyValue XML string from the Modulus and Exponent found anywhere
    ''' under the manifest's first RSAKeyValue element, matching element names by local name.
    ''' </summary>
    Private Shared Function ReadManifestPublicKey(manifestPath As String) As String
        Dim manifest = XDocument.Load(manifestPath)
        Dim keyValue = manifest.Descendants() _
            .FirstOrDefault(Function(element) element.Name.LocalName = "RSAKeyValue")

        Dim modulus = keyValue?.Descendants() _
            .FirstOrDefault(Function(element) element.Name.LocalName = "Modulus")?.Value

        Dim exponent = keyValue?.Descendants() _
            .FirstOrDefault(Function(element) element.Name.LocalName = "Exponent")?.Value

        If String.IsNullOrWhiteSpace(modulus) OrElse String.IsNullOrWhiteSpace(exponent) Then
            Throw New InvalidDataException("Cost.vsto 中缺少清单签名公钥。")
        End If

        Return $"<RSAKeyValue><Modulus>{modulus}</Modulus><Exponent>{exponent}</Exponent></RSAKeyValue>"
    End Function

    ''' <summary>
    ''' The search order is: the test-mode path, then the install location recorded in the vendor's
    ''' per-user uninstall key, then a recursive search of the standard install folders. An empty
    ''' string means nothing was found, and callers test the result with File.Exists.
    ''' </summary>
    Private Function FindWpsExecutable() As String
        If _paths.IsTestMode Then
            Return Path.Combine(_paths.InstallRoot, "test-wps", "et.exe")
        End If

        Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\Kingsoft Office")
            If key IsNot Nothing Then
                Dim installedPath = Convert.ToString(key.GetValue("LocationRoot"), CultureInfo.InvariantCulture)
                If Not String.IsNullOrWhiteSpace(installedPath) Then
                    Dim wpsExecutablePath = Path.Combine(installedPath, "office6", "et.exe")
                    If File.Exists(wpsExecutablePath) Then
                        Return wpsExecutablePath
                    End If
                End If
            End If
        End Using

        ' The per-user local application data folder is searched first, ahead of the machine-wide
        ' program folders.
        Dim searchRoots As New List(Of String) From {
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Kingsoft", "WPS Office")
        }

        Dim programFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim programFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)

        searchRoots.Add(Path.Combine(programFiles, "Kingsoft", "WPS Office"))
        ' In a 32-bit process both special folders can resolve to the same path, and this check
        ' stops the same tree from being searched twice.
        If Not String.Equals(programFiles, programFilesX86, StringComparison.OrdinalIgnoreCase) Then
            searchRoots.Add(Path.Combine(programFilesX86, "Kingsoft", "WPS Office"))
        End If

        For Each root In searchRoots.Distinct(StringComparer.OrdinalIgnoreCase)
            If Not Directory.Exists(root) Then
                Continue For
            End If

            ' Folders that cannot be read during the recursive scan make that search root be
            ' skipped, and the search moves on to the next root.
            Try
                ' Prefer the most recently modified executable.
                Dim executable = Directory.EnumerateFiles(root, "et.exe", SearchOption.AllDirectories) _
                    .OrderByDescending(Function(path) File.GetLastWriteTimeUtc(path)) _
                    .FirstOrDefault()

                If Not String.IsNullOrWhiteSpace(executable) Then
                    Return executable
                End If
            Catch ex As UnauthorizedAccessException
            Catch ex As IOException
            End Try
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' This reads the machine field from the PE header of an executable. Any read error, or an
    ''' unlisted machine value, returns the same "unknown" text.
    ''' </summary>
    Private Shared Function ReadPeArchitecture(filePath As String) As String
        Try
            Using stream = File.OpenRead(filePath)
                Using reader As New BinaryReader(stream)
                    ' Offset 0x3C holds the offset of the PE signature. The four-byte signature is
                    ' skipped to reach the two-byte machine field.
                    stream.Position = &H3C
                    Dim peHeaderOffset = reader.ReadInt32()
                    stream.Position = peHeaderOffset + 4

                    Select Case reader.ReadUInt16()
                        Case &H14C
                            Return "x86"
                        Case &H8664
                            Return "x64"
                        Case &HAA64
                            Return "ARM64"
                        Case Else
                            Return "未知"
                    End Select
                End Using
            End Using
        Catch
            Return "未知"
        End Try
    End Function

    Private Shared Function GetFileUri(filePath As String) As String
        Return New Uri(Path.GetFullPath(filePath)).AbsoluteUri
    End Function

    Private Shared Function ReadRegistryString(keyPath As String, valueName As String) As String
        Using key = Registry.CurrentUser.OpenSubKey(keyPath, writable:=False)
            Return If(key Is Nothing, String.Empty, Convert.ToString(key.GetValue(valueName), CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>
    ''' A missing key and a value that cannot be converted both give an empty Integer?, which
    ''' GetStatus treats as not matching 3 or 2.
    ''' </summary>
    Private Shared Function ReadRegistryInteger(keyPath As String, valueName As String) As Integer?
        Using key = Registry.CurrentUser.OpenSubKey(keyPath, writable:=False)
            Return If(key Is Nothing, New Integer?(), ConvertNullableInteger(key.GetValue(valueName)))
        End Using
    End Function

    ''' <summary>
    ''' Any value Convert.ToInt32 accepts is converted, including numeric strings. Anything it
    ''' rejects returns Nothing instead of throwing.
    ''' </summary>
    Private Shared Function ConvertNullableInteger(value As Object) As Integer?
        If value Is Nothing Then
            Return Nothing
        End If

        Try
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function RegistryValueExists(keyPath As String, valueName As String) As Boolean
        Using key = Registry.CurrentUser.OpenSubKey(keyPath, writable:=False)
            Return key IsNot Nothing AndAlso key.GetValueNames().Contains(valueName, StringComparer.OrdinalIgnoreCase)
        End Using
    End Function

    Private Shared Function Quote(value As String) As String
        Return """" & value & """"
    End Function

    ''' <summary>
    ''' Logging failures are swallowed so that a locked or unwritable log never blocks installation.
    ''' The event is still raised after a failed write.
    ''' </summary>
    Private Sub ReportProgress(message As String)
        Try
            Directory.CreateDirectory(_paths.InstallRoot)
            File.AppendAllText(_paths.LogFilePath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {message}{Environment.NewLine}")
        Catch
        End Try

        RaiseEvent ProgressChanged(Me, message)
    End Sub

    ''' <summary>
    ''' Legacy cleanup runs only when a legacy state file exists, so machines that never had the old
    ''' layout are left untouched.
    ''' </summary>
    Private Sub CleanupLegacyInstallation()
        If _paths.IsTestMode OrElse
           String.IsNullOrWhiteSpace(_paths.LegacyInstallRoot) OrElse
           Not File.Exists(_paths.LegacyStateFilePath) Then
            Return
        End If

        If Directory.Exists(_paths.LegacyAddinDirectory) Then
            DeleteManagedDirectory(_paths.LegacyAddinDirectory)
        End If

        For Each legacyManagerPath In _paths.LegacyManagerExecutablePaths
            ' A legacy manager that is still running is skipped instead of causing a failure,
            ' because this runs inside InstallAsync's rollback scope.
            If File.Exists(legacyManagerPath) AndAlso Not IsExecutableRunning(legacyManagerPath) Then
                File.SetAttributes(legacyManagerPath, FileAttributes.Normal)
                File.Delete(legacyManagerPath)
            End If
        Next

        For Each legacyFile In {_paths.LegacyStateFilePath, Path.Combine(_paths.LegacyInstallRoot, "setup.log"), Path.Combine(_paths.LegacyInstallRoot, "support.log")}
            If File.Exists(legacyFile) Then
                File.SetAttributes(legacyFile, FileAttributes.Normal)
                File.Delete(legacyFile)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 仅允许删除当前工具箱或已经停止发布的旧目录；不存在任何路径能删除用户文档这类外部文件。
    ''' </summary>
    Private Sub DeleteManagedDirectory(directoryPath As String)
        ' The target must sit strictly under InstallRoot or be exactly the legacy add-in folder.
        ' Because of the trailing separator, InstallRoot itself does not pass the prefix test.
        Dim targetPath = Path.GetFullPath(directoryPath)
        Dim installRoot = Path.GetFullPath(_paths.InstallRoot).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim legacyDirectory = If(
            String.IsNullOrWhiteSpace(_paths.LegacyAddinDirectory),
            String.Empty,
            Path.GetFullPath(_paths.LegacyAddinDirectory))

        If Not targetPath.StartsWith(installRoot, StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(targetPath, legacyDirectory, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("拒绝清理不属于造价工具箱的目录。")
        End If

        If Directory.Exists(targetPath) Then
            ' Attributes such as read-only are cleared on every file first, since a recursive
            ' delete fails on read-only entries.
            For Each filePath In Directory.EnumerateFiles(targetPath, "*", SearchOption.AllDirectories)
                File.SetAttributes(filePath, FileAttributes.Normal)
            Next

            ' Subfolders are cleared deepest first, ordered by path length, before the top folder
            ' and then the whole tree are removed.
            For Each directoryToClear In Directory.EnumerateDirectories(targetPath, "*", SearchOption.AllDirectories) _
                .OrderByDescending(Function(path) path.Length)
                File.SetAttributes(directoryToClear, FileAttributes.Normal)
            Next

            File.SetAttributes(targetPath, FileAttributes.Normal)
            Directory.Delete(targetPath, recursive:=True)
        End If
    End Sub

    ''' <summary>
    ''' This compares full executable paths of all running processes. Processes whose modules cannot
    ''' be read, such as protected or already exited ones, are skipped.
    ''' </summary>
    Private Shared Function IsExecutableRunning(executablePath As String) As Boolean
        If String.IsNullOrWhiteSpace(executablePath) Then
            Return False
        End If

        Dim target = Path.GetFullPath(executablePath)
        For Each runningProcess In Process.GetProcesses()
            Try
                Dim processPath = runningProcess.MainModule?.FileName
                If Not String.IsNullOrWhiteSpace(processPath) AndAlso
                   String.Equals(Path.GetFullPath(processPath), target, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Catch ex As Win32Exception
            Catch ex As InvalidOperationException
            Finally
                runningProcess.Dispose()
            End Try
        Next

        Return False
    End Function

    ''' <summary>
    ''' This runs last during a full uninstall and swallows every error, so the uninstall as a whole
    ''' still reports success.
    ''' </summary>
    Private Sub CompleteManagerCleanup(currentProcessPath As String)
        If _paths.IsTestMode Then
            Return
        End If

        ' 日志和临时启动错误文件属于工具箱自身运行痕迹，卸载时应一并移除。
        Try
            If File.Exists(_paths.LogFilePath) Then
                File.Delete(_paths.LogFilePath)
            End If

            Dim startupErrorPath = Path.Combine(_paths.InstallRoot, "startup-error.log")
            If File.Exists(startupErrorPath) Then
                File.Delete(startupErrorPath)
            End If

            ' A process cannot delete its own executable, so the manager file and the install
            ' folder are queued for removal at the next restart instead.
            If String.Equals(currentProcessPath, _paths.ManagerExecutablePath, StringComparison.OrdinalIgnoreCase) Then
                MoveFileEx(_paths.ManagerExecutablePath, Nothing, MoveFileDelayUntilReboot)
                MoveFileEx(_paths.InstallRoot, Nothing, MoveFileDelayUntilReboot)
            ElseIf Directory.Exists(_paths.InstallRoot) AndAlso
                   Not Directory.EnumerateFileSystemEntries(_paths.InstallRoot).Any() Then
                Directory.Delete(_paths.InstallRoot)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' This installs one missing prerequisite by kind. It returns without doing anything in test
    ''' mode or when the prerequisite is already present.
    ''' </summary>
    Public Async Function InstallEnvironmentRequirementAsync(kind As EnvironmentRequirementKind,
                                                             cancellationToken As Threading.CancellationToken) As Task
        If _paths.IsTestMode Then
            Return
        End If

        ' The requirement list is rebuilt from a fresh status, so the installed state reflects the
        ' machine at this moment.
        Dim requirement = GetEnvironmentRequirements().FirstOrDefault(Function(item) item.Kind = kind)
        If requirement Is Nothing Then
            Throw New InvalidOperationException("未知的运行环境组件。")
        End If

        If requirement.IsInstalled Then
            Return
        End If

        If Not requirement.CanInstallAutomatically Then
            Throw New InvalidOperationException("此组件需要用户单独安装。")
        End If

        ' ReportProgress is passed as the callback, so the installer's messages are logged and
        ' raised through ProgressChanged just like this class's own.
        Await _prerequisites.InstallRequirementAsync(kind, AddressOf ReportProgress, cancellationToken)
    End Function
End Class
End Namespace
