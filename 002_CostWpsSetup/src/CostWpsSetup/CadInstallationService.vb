' Detects whether the AutoCAD 2026 executable and the COST plugin are present, and installs or
' removes the plugin by extracting an embedded installer to a temp folder and running it elevated.
' GetStatus combines executable discovery with an uninstall-registry check and a plugin-bundle
' folder check, and LaunchAutoCad relies on it. Install and uninstall share RunInstallerAsync and
' differ only in their arguments and progress message. Executable lookup tries the 64-bit registry
' view, then the 32-bit view, then a Program Files path. A file is accepted only if its product
' version starts with the expected prefix.
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32

Namespace CostWpsSetup
Friend NotInheritable Class CadInstallationService
    ''' <summary>
    ''' This must match the embedded resource's manifest name exactly, or RunInstallerAsync throws
    ''' InvalidDataException before anything runs.
    ''' </summary>
    Private Const PayloadResourceName As String = "CostWpsSetup.CadSetup.exe"
    Private Const UninstallRegistryPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\COST"
    Private Const AutoCad2026DownloadUrl As String = "https://downloads.example/autocad-2026"
    ''' <summary>
    ''' This is compared case-insensitively against the start of ProductVersion only, so the text
    ''' appearing elsewhere in the version does not match.
    ''' </summary>
    Private Const AutoCad2026VersionPrefix As String = "R25.1."

    ''' <summary>
    ''' Raised once, synchronously, at the start of each install or uninstall, before the payload is
    ''' extracted; no event signals completion.
    ''' </summary>
    Public Event ProgressChanged(message As String)

    Public Function GetStatus() As CadStatus
        Dim executablePath = FindAutoCadExecutable()
        Dim status = New CadStatus With {
            .AutoCadExecutablePath = executablePath,
            .IsAutoCadInstalled = Not String.IsNullOrWhiteSpace(executablePath)
        }

        ' If the key is missing, InstalledVersion stays empty and detection falls through to the
        ' bundle-folder check.
        Using uninstallKey = Registry.LocalMachine.OpenSubKey(UninstallRegistryPath, False)
            If uninstallKey IsNot Nothing Then
                status.InstalledVersion = Convert.ToString(uninstallKey.GetValue("DisplayVersion", String.Empty))
                Dim installLocation = Convert.ToString(uninstallKey.GetValue("InstallLocation", String.Empty))
                ' An uninstall entry whose InstallLocation no longer exists on disk counts as not
                ' installed.
                status.IsPluginInstalled = Not String.IsNullOrWhiteSpace(installLocation) AndAlso Directory.Exists(installLocation)
            End If
        End Using

        If Not status.IsPluginInstalled Then
            Dim bundlePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                          "Autodesk", "ApplicationPlugins", "COST.bundle")
            status.IsPluginInstalled = Directory.Exists(bundlePath)
        End If

        Return status
    End Function

    Public Function InstallAsync(cancellationToken As Threading.CancellationToken) As Task
        ' With an empty array, String.Join yields an empty Arguments string, so the installer
        ' starts with no command-line arguments.
        Return RunInstallerAsync(Array.Empty(Of String)(), "正在安装 CAD 提量插件...", cancellationToken)
    End Function

    Public Function UninstallAsync(cancellationToken As Threading.CancellationToken) As Task
        Return RunInstallerAsync({"/uninstall"}, "正在卸载 CAD 提量插件...", cancellationToken)
    End Function

    ''' <summary>
    ''' Status is re-read on each call rather than cached, so an AutoCAD installed after startup is
    ''' still found.
    ''' </summary>
    Public Sub LaunchAutoCad()
        Dim status = GetStatus()
        If Not status.IsAutoCadInstalled Then Throw New InvalidOperationException("未找到 AutoCAD 2026，请先完成安装。")
        Process.Start(New ProcessStartInfo(status.AutoCadExecutablePath) With {.UseShellExecute = True})
    End Sub

    Public Sub OpenAutoCad2026Download()
        Process.Start(New ProcessStartInfo(AutoCad2026DownloadUrl) With {.UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' The first match wins. For each view, App Paths is checked before the Autodesk product keys,
    ''' and every candidate must pass the version check. Returns an empty string, not Nothing, when
    ''' nothing is found.
    ''' </summary>
    Private Shared Function FindAutoCadExecutable() As String
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)

                Using appPathKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\acad.exe")
                    If appPathKey IsNot Nothing Then
                        Dim registeredPath = Convert.ToString(appPathKey.GetValue(String.Empty, String.Empty))
                        If IsAutoCad2026Executable(registeredPath) Then Return registeredPath
                    End If
                End Using

                Dim autodeskPath = FindAutoCadFromAutodeskRegistry(baseKey)
                If Not String.IsNullOrWhiteSpace(autodeskPath) Then Return autodeskPath
            End Using
        Next

        ' In a 32-bit process, ProgramFiles resolves to the x86 folder, so this fallback looks
        ' only under that process's Program Files.
        Dim fallbackPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
                                       "Autodesk", "AutoCAD 2026", "acad.exe")
        Return If(IsAutoCad2026Executable(fallbackPath), fallbackPath, String.Empty)
    End Function

    Private Shared Function FindAutoCadFromAutodeskRegistry(baseKey As RegistryKey) As String
        Using autoCadKey = baseKey.OpenSubKey("SOFTWARE\Autodesk\AutoCAD")
            If autoCadKey Is Nothing Then Return String.Empty

            ' The descending string order tries higher-sorting version keys first, for example
            ' "R25.1" before "R24.3". A key that sorts first but fails the version check is simply
            ' skipped.
            For Each versionName In autoCadKey.GetSubKeyNames().OrderByDescending(Function(name) name)
                Using versionKey = autoCadKey.OpenSubKey(versionName)
                    If versionKey Is Nothing Then Continue For

                    For Each localeName In versionKey.GetSubKeyNames()
                        Using localeKey = versionKey.OpenSubKey(localeName)
                            If localeKey Is Nothing Then Continue For

                            Dim installLocation = Convert.ToString(localeKey.GetValue("ACADLOCATION", String.Empty))
                            If String.IsNullOrWhiteSpace(installLocation) Then Continue For

                            Dim candidate = Path.Combine(installLocation, "acad.exe")
                            If IsAutoCad2026Executable(candidate) Then Return candidate
                        End Using
                    Next
                End Using
            Next
        End Using

        Return String.Empty
    End Function

    Private Shared Function IsAutoCad2026Executable(candidate As String) As Boolean
        ' This returns False for blank paths, missing files, blank or non-matching versions, and
        ' any exception while reading the version info.
        If String.IsNullOrWhiteSpace(candidate) OrElse Not File.Exists(candidate) Then Return False

        Try
            Dim productVersion = FileVersionInfo.GetVersionInfo(candidate).ProductVersion
            Return Not String.IsNullOrWhiteSpace(productVersion) AndAlso
                   productVersion.StartsWith(AutoCad2026VersionPrefix, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Async Function RunInstallerAsync(arguments() As String, progressMessage As String, cancellationToken As Threading.CancellationToken) As Task
        RaiseEvent ProgressChanged(progressMessage)

        ' A GUID in "N" format (32 hex digits, no hyphens) gives each call its own folder, so
        ' overlapping runs never share installer files.
        Dim tempDirectory = Path.Combine(Path.GetTempPath(), "ZaojiaToolbox", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempDirectory)
        Dim installerPath = Path.Combine(tempDirectory, "COST_Setup.exe")

        Try
            Using payload = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
                If payload Is Nothing Then Throw New InvalidDataException("安装工具中缺少 CAD 插件载荷。")
                Using output = File.Create(installerPath)
                    ' Cancelling during the copy throws here, and the Finally block still removes
                    ' the partly written folder.
                    Await payload.CopyToAsync(output, 81920, cancellationToken)
                End Using
            End Using

            ' Checked again before starting the process, so a cancellation after the copy avoids
            ' the elevation prompt.
            cancellationToken.ThrowIfCancellationRequested()
            Dim startInfo = New ProcessStartInfo(installerPath) With {
                .UseShellExecute = True,
                .Verb = "runas",
                .Arguments = String.Join(" ", arguments),
                .WorkingDirectory = tempDirectory
            }

            Using installerProcess = Process.Start(startInfo)
                If installerProcess Is Nothing Then Throw New InvalidOperationException("CAD 插件安装程序未能启动。")
                ' Task.Delay(-1, token) completes only on cancellation, so this waits for
                ' whichever comes first: the installer exiting or the token being cancelled. On
                ' cancellation the next line throws, but the installer process itself is not
                ' stopped.
                Await Task.WhenAny(Task.Run(Sub() installerProcess.WaitForExit()), Task.Delay(-1, cancellationToken))
                cancellationToken.ThrowIfCancellationRequested()
                If installerProcess.ExitCode <> 0 Then
                    Throw New InvalidOperationException($"CAD 插件安装程序返回错误代码 {installerProcess.ExitCode}。")
                End If
            End Using
        Finally
            ' Cleanup errors are swallowed, for example when files are still in use, so they never
            ' replace an exception already thrown above.
            Try
                If Directory.Exists(tempDirectory) Then Directory.Delete(tempDirectory, True)
            Catch
            End Try
        End Try
    End Function
End Class
End Namespace
