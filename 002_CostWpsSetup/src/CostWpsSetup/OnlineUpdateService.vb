' Checks a JSON manifest for a newer installer build that matches the process architecture,
' downloads it into an Updates folder under the install root, verifies it by size and SHA-256, and
' then hands control to it. CheckAndDownloadAsync yields a DownloadedUpdate. BeginApply hashes
' that file again and launches it with --apply-update, this process's id and the expected hash.
' The launched copy runs ApplyCurrentExecutableAsync, which checks its own hash, waits for the old
' process to exit, replaces the manager executable, ensures the desktop shortcut and starts the
' new manager. The COST_WPS_SETUP_UPDATE_URL environment variable overrides the manifest address
' and is the only way to allow loopback HTTP.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json

Namespace CostWpsSetup

Friend NotInheritable Class OnlineUpdateService

    ''' <summary>
    ''' {0} is filled with "x64" or "x86" from GetArchitectureName, formatted with the invariant
    ''' culture.
    ''' </summary>
    Private Const DefaultManifestUrl As String = "https://updates.example/api/plugin/update/?host=wps&arch={0}"
    Private ReadOnly _paths As SetupPaths
    ''' <summary>
    ''' Case-insensitive matching lets manifest keys bind to OnlineUpdateInfo properties whatever
    ''' their letter case.
    ''' </summary>
    Private ReadOnly _jsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True
    }

    Public Sub New(paths As SetupPaths)
        _paths = paths
    End Sub

    ''' <summary>
    ''' Call this after CheckAndDownloadAsync. The file is hashed again here because it may have
    ''' changed on disk since the download. The method returns as soon as the process starts and
    ''' does not wait for it.
    ''' </summary>
    Public Sub BeginApply(update As DownloadedUpdate)
        If update Is Nothing OrElse Not File.Exists(update.FilePath) Then
            Throw New FileNotFoundException("已准备的更新文件不存在。")
        End If
        If Not String.Equals(ComputeSha256(update.FilePath), update.Sha256, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("已准备的更新文件校验失败。")
        End If

        ' The arguments carry this process id, so the new instance can wait for this process to
        ' exit before it overwrites the manager executable. They also carry the hash the new
        ' instance must find for its own file.
        Dim startInfo As New ProcessStartInfo(
            update.FilePath,
            $"--apply-update --wait-pid {Process.GetCurrentProcess().Id} --sha256 {update.Sha256}") With {
            .UseShellExecute = True,
            .WorkingDirectory = Path.GetDirectoryName(update.FilePath),
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        If Process.Start(startInfo) Is Nothing Then
            Throw New InvalidOperationException("无法启动更新程序。")
        End If
    End Sub

    ''' <summary>
    ''' Both strings must parse as System.Version. If either fails to parse, the result is False, so
    ''' a malformed manifest version means no update. Example: "1.2.10" against "1.2.9" gives True,
    ''' because the components are compared as numbers, not as text.
    ''' </summary>
    Friend Shared Function IsNewerVersion(availableVersion As String, currentVersion As String) As Boolean
        Dim available As Version = Nothing
        Dim current As Version = Nothing
        Return Version.TryParse(availableVersion, available) AndAlso
               Version.TryParse(currentVersion, current) AndAlso
               available > current
    End Function

    Private Shared Function GetArchitectureName() As String
        ' Every architecture other than X64, Arm64 included, maps to "x86".
        If RuntimeInformation.ProcessArchitecture = Architecture.X64 Then
            Return "x64"
        Else
            Return "x86"
        End If
    End Function

    Private Shared Function CreateHttpClient() As HttpClient
        Dim handler As New HttpClientHandler() With {
            .AllowAutoRedirect = True
        }
        ' A new client is created for each request phase. The same twenty-minute timeout applies
        ' to both the manifest request and the installer request.
        Return New HttpClient(handler) With {
            .Timeout = TimeSpan.FromMinutes(20)
        }
    End Function

    Private Shared Sub ValidateManifestUri(value As String)
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(value, UriKind.Absolute, parsedUri) Then
            Throw New InvalidDataException("更新地址无效。")
        End If
        Dim allowLoopback = Not String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("COST_WPS_SETUP_UPDATE_URL")) AndAlso
                           parsedUri.IsLoopback
        If parsedUri.Scheme <> Uri.UriSchemeHttps AndAlso Not allowLoopback Then
            Throw New InvalidDataException("更新地址必须使用安全连接。")
        End If
    End Sub

    Private Shared Sub ValidateDownloadMetadata(updateInfo As OnlineUpdateInfo)
        ValidateManifestUri(updateInfo.DownloadUrl)
        ' Size must be positive because ValidateFile compares the exact byte length.
        If updateInfo.Size <= 0 OrElse Not IsValidSha256(updateInfo.Sha256) Then
            Throw New InvalidDataException("更新清单缺少有效的文件校验信息。")
        End If
    End Sub

    ''' <summary>
    ''' The length is checked before hashing, so a file of the wrong size is rejected without
    ''' reading it in full.
    ''' </summary>
    Private Shared Function ValidateFile(filePath As String, updateInfo As OnlineUpdateInfo) As Boolean
        Dim info As New FileInfo(filePath)
        Return info.Exists AndAlso
               info.Length = updateInfo.Size AndAlso
               String.Equals(ComputeSha256(filePath), updateInfo.Sha256, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CreateDownloadedUpdate(updateInfo As OnlineUpdateInfo, filePath As String) As DownloadedUpdate
        Return New DownloadedUpdate With {
            .Version = updateInfo.InstallerVersion,
            .FilePath = filePath,
            .Sha256 = updateInfo.Sha256.ToUpperInvariant()
        }
    End Function

    Private Shared Function IsValidSha256(value As String) As Boolean
        ' Requires exactly 64 hex characters, which is 32 bytes; either letter case is accepted.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
               value.Length = 64 AndAlso
               value.All(Function(character) Uri.IsHexDigit(character))
    End Function

    Private Shared Function ComputeSha256(filePath As String) As String
        Using hasher = SHA256.Create()
            Using stream = File.OpenRead(filePath)
                ' BitConverter produces uppercase pairs joined by dashes, such as "AB-CD-…".
                ' Removing the dashes leaves 64 uppercase hex characters.
                Return BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Clears partial downloads left by earlier interrupted runs. Completed .exe files are kept so
    ''' they can be reused. A deletion failure is ignored, so a locked leftover does not stop the
    ''' check.
    ''' </summary>
    Private Shared Sub RemoveStaleDownloads(updateDirectory As String)
        For Each downloadPath In Directory.EnumerateFiles(updateDirectory, "*.download")
            Try
                File.Delete(downloadPath)
            Catch
            End Try
        Next
    End Sub

    Public Async Function CheckAndDownloadAsync(cancellationToken As Threading.CancellationToken) As Task(Of DownloadedUpdate)
        ' In test mode without an override, no network call is made and Nothing is returned.
        If _paths.IsTestMode AndAlso String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("COST_WPS_SETUP_UPDATE_URL")) Then
            Return Nothing
        End If

        Dim architecture = GetArchitectureName()
        Dim manifestUrl = Environment.GetEnvironmentVariable("COST_WPS_SETUP_UPDATE_URL")

        If String.IsNullOrWhiteSpace(manifestUrl) Then
            manifestUrl = String.Format(CultureInfo.InvariantCulture,
                                       DefaultManifestUrl,
                                       architecture)
        End If
        ValidateManifestUri(manifestUrl)

        Dim updateInfo As OnlineUpdateInfo
        Using httpClient = CreateHttpClient()
            Using manifestResponse = Await httpClient.GetAsync(manifestUrl, cancellationToken)
                manifestResponse.EnsureSuccessStatusCode()
                Using manifestStream = Await manifestResponse.Content.ReadAsStreamAsync()
                    updateInfo = Await JsonSerializer.DeserializeAsync(Of OnlineUpdateInfo)(manifestStream, _jsonOptions, cancellationToken)
                End Using
            End Using
        End Using
        ' Nothing means there is no update: either the manifest was null, or its version is not
        ' newer than ProductIdentity.DisplayVersion. A newer build for the wrong runtime throws
        ' instead.
        If updateInfo Is Nothing OrElse
           Not IsNewerVersion(updateInfo.InstallerVersion, ProductIdentity.DisplayVersion) Then
            Return Nothing
        End If
        ' For a 64-bit process the manifest must say "win-x64", in any letter case.
        If Not String.Equals(updateInfo.RuntimeIdentifier, "win-" & architecture, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("更新清单与当前设备不匹配。")
        End If
        ValidateDownloadMetadata(updateInfo)

        Dim updateDirectory = Path.Combine(_paths.InstallRoot, "Updates")
        Directory.CreateDirectory(updateDirectory)
        RemoveStaleDownloads(updateDirectory)
        Dim installerPath = Path.Combine(
            updateDirectory,
            $"ZaojiaToolbox-{architecture}-{updateInfo.InstallerVersion}.exe")
        ' A previously downloaded installer that matches both size and hash is reused, and the
        ' download is skipped.
        If File.Exists(installerPath) AndAlso ValidateFile(installerPath, updateInfo) Then
            Return CreateDownloadedUpdate(updateInfo, installerPath)
        End If

        ' The download goes to a side path, so a partial file never occupies installerPath.
        Dim temporaryPath = installerPath & ".download"
        Try
            Using httpClient = CreateHttpClient()
                ' ResponseHeadersRead streams the body to disk instead of buffering the whole
                ' installer in memory.
                Using response = Await httpClient.GetAsync(
                    updateInfo.DownloadUrl,
                    HttpCompletionOption.ResponseHeadersRead,
                    cancellationToken)
                    response.EnsureSuccessStatusCode()
                    Using responseStream = Await response.Content.ReadAsStreamAsync()
                        Using output As New FileStream(
                            temporaryPath,
                            FileMode.Create,
                            FileAccess.Write,
                            FileShare.None,
                            81920,
                            useAsync:=True)
                            Await responseStream.CopyToAsync(output, 81920, cancellationToken)
                        End Using
                    End Using
                End Using
            End Using
            If Not ValidateFile(temporaryPath, updateInfo) Then
                Throw New InvalidDataException("下载的更新文件校验失败。")
            End If
            ' An existing file here has already failed validation at the earlier check, so it is
            ' deleted before the move.
            If File.Exists(installerPath) Then File.Delete(installerPath)
            File.Move(temporaryPath, installerPath)
            Return CreateDownloadedUpdate(updateInfo, installerPath)
        Finally
            ' After a successful move the temporary file no longer exists. On validation failure,
            ' HTTP error or cancellation, the partial file is removed.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the launched installer. It refuses to proceed unless its own entry executable
    ''' hashes to the value passed by BeginApply.
    ''' </summary>
    Public Async Function ApplyCurrentExecutableAsync(
        waitProcessId As Integer,
        expectedSha256 As String,
        cancellationToken As Threading.CancellationToken) As Task

        Dim currentPath = Reflection.Assembly.GetEntryAssembly()?.Location
        If String.IsNullOrWhiteSpace(currentPath) OrElse Not File.Exists(currentPath) Then
            Throw New FileNotFoundException("无法定位更新文件。")
        End If
        If Not IsValidSha256(expectedSha256) OrElse
           Not String.Equals(ComputeSha256(currentPath), expectedSha256, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("更新文件校验失败。")
        End If
        ' Zero or a negative id skips the wait.
        If waitProcessId > 0 Then
            ' If the old process has already exited, GetProcessById throws ArgumentException. That
            ' exception is caught so the update proceeds.
            Try
                Using waitedProcess = Process.GetProcessById(waitProcessId)
                    ' Polled: the old manager is not a child of this process, and Mono cannot wait on those.
                    While Not waitedProcess.HasExited
                        Await Task.Delay(200, cancellationToken)
                    End While
                End Using
            Catch ex As ArgumentException
            End Try
        End If

        Directory.CreateDirectory(_paths.InstallRoot)
        ' The copy goes to a sibling path first, so the manager path is replaced only after the
        ' full copy has succeeded.
        Dim temporaryExecutablePath = _paths.ManagerExecutablePath & ".update-new"
        Try
            File.Copy(currentPath, temporaryExecutablePath, overwrite:=True)
            If File.Exists(_paths.ManagerExecutablePath) Then
                ' Clears a read-only attribute so that the following delete can succeed.
                File.SetAttributes(_paths.ManagerExecutablePath, FileAttributes.Normal)
            End If
            If File.Exists(_paths.ManagerExecutablePath) Then File.Delete(_paths.ManagerExecutablePath)
            File.Move(temporaryExecutablePath, _paths.ManagerExecutablePath)
        Finally
            If File.Exists(temporaryExecutablePath) Then File.Delete(temporaryExecutablePath)
        End Try
        ' The shortcut is ensured only after the new executable is in place.
        Dim shortcutService As New DesktopShortcutService(_paths)
        shortcutService.EnsureShortcut()

        Dim startInfo As New ProcessStartInfo(_paths.ManagerExecutablePath) With {
            .UseShellExecute = True,
            .WorkingDirectory = _paths.InstallRoot
        }
        ' Starts the replaced manager from the install root. The returned process is not checked.
        Process.Start(startInfo)
    End Function

End Class

End Namespace
