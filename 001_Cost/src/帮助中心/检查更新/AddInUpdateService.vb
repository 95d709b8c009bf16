' Checks a release endpoint for a newer build of the add-in, downloads and verifies its installer,
' and launches it. The public methods are meant to run in order. CheckForUpdate queries the server
' and compares versions. PrepareUpdate then either updates in place through ClickOnce for the
' "excel" host or downloads the installer, and StartInstaller runs the file that PrepareUpdate
' produced. Each public method overwrites the shared lastCheckResult, and PrepareUpdate reuses it
' to skip a second check. Exceptions are turned into Failed results rather than thrown to the
' caller.
Imports System.Deployment.Application
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace 帮助中心.检查更新
    Friend Class AddInUpdateService
        ''' <summary>
        ''' Used when neither the constructor argument nor the COST_UPDATE_API_URL environment
        ''' variable supplies an address.
        ''' </summary>
        Private Const DefaultUpdateApiUrl As String = "https://portal.example/api/plugin/update/"
        ''' <summary>
        ''' 15 seconds, applied to both the connect timeout and the read/write timeout of the
        ''' metadata request; the installer download sets its own 60-second values.
        ''' </summary>
        Private Const RequestTimeoutMilliseconds As Integer = 15000
        ''' <summary>
        ''' 512 MiB = 536,870,912 bytes, checked against the declared Content-Length and again
        ''' against the bytes actually copied.
        ''' </summary>
        Private Const MaximumInstallerBytes As Long = 512L * 1024L * 1024L

        Private ReadOnly updateApiUrl As String
        ''' <summary>
        ''' Most recent outcome of any public method; PrepareUpdate reads it to avoid a second
        ''' server round-trip.
        ''' </summary>
        Private lastCheckResult As AddInUpdateCheckResult

        Public Shared ReadOnly PortalReleaseUrl As String = "https://portal.example/releases/"

        Public Sub New()
            Me.New(ResolveUpdateApiUrl())
        End Sub

        ''' <summary>
        ''' Lets a caller inject an endpoint; Nothing or whitespace falls back to the default, so
        ''' updateApiUrl is never empty afterwards.
        ''' </summary>
        Friend Sub New(apiUrl As String)
            updateApiUrl = If(apiUrl, "").Trim()
            If updateApiUrl.Length = 0 Then
                updateApiUrl = DefaultUpdateApiUrl
            End If
        End Sub

        Public Function GetCurrentVersion() As Version
            Try
                Dim deployment = GetNetworkDeployment()
                If deployment IsNot Nothing Then
                    Return CType(deployment.CurrentVersion, Version)
                End If
            Catch
            End Try

            ' Reached when the add-in is not network deployed or the deployment API throws;
            ' neither case is treated as an error.
            Dim localVersion = ReadLocalDeploymentVersion()
            If localVersion IsNot Nothing Then
                Return localVersion
            End If

            Dim fileVersion = ReadExecutingAssemblyFileVersion()
            If fileVersion IsNot Nothing Then
                Return fileVersion
            End If

            Try
                Return Assembly.GetExecutingAssembly().GetName().Version
            Catch
                Return New Version(0, 0, 0, 0)
            End Try
        End Function

        ''' <summary>
        ''' Sets HostKind on every path, so the caller always knows which host was checked. Network
        ''' and parsing exceptions become a Failed result carrying the exception.
        ''' </summary>
        Public Function CheckForUpdate() As AddInUpdateCheckResult
            Dim currentVersion = GetCurrentVersion()
            Dim hostKind = DetectHostKind()

            Try
                Dim release = FetchRelease(hostKind)
                ' A non-ok reply uses the server's own message when it sent one, and a generic
                ' message otherwise.
                If release Is Nothing OrElse Not release.Ok Then
                    Dim message = If(release Is Nothing OrElse String.IsNullOrWhiteSpace(release.Message),
                        "更新服务器没有返回有效版本信息。",
                        release.Message)
                    lastCheckResult = AddInUpdateCheckResult.Failed(currentVersion, message, Nothing)
                    lastCheckResult.HostKind = hostKind
                    Return lastCheckResult
                End If

                Dim availableVersion As Version = Nothing
                If Not Version.TryParse(release.Version, availableVersion) Then
                    lastCheckResult = AddInUpdateCheckResult.Failed(currentVersion, "更新服务器返回的版本号无效。", Nothing)
                    lastCheckResult.HostKind = hostKind
                    Return lastCheckResult
                End If

                Dim mandatory = release.Mandatory
                Dim minimumVersion As Version = Nothing
                If Version.TryParse(release.MinimumVersion, minimumVersion) AndAlso currentVersion < minimumVersion Then
                    mandatory = True
                End If

                ' The pending-restart version lets an already installed ClickOnce update count as
                ' done instead of being offered again.
                lastCheckResult = ResolveVersionState(currentVersion, availableVersion, GetPendingRestartVersion(currentVersion), mandatory)
                ApplyReleaseMetadata(lastCheckResult, release, hostKind)
                Return lastCheckResult

            Catch ex As Exception
                lastCheckResult = AddInUpdateCheckResult.Failed(currentVersion, "检查更新失败。请确认网络连接和门户发布文件是否可访问。", ex)
                lastCheckResult.HostKind = hostKind
                Return lastCheckResult
            End Try
        End Function

        ''' <summary>
        ''' Re-runs CheckForUpdate when lastCheckResult is missing or reports no update. If that
        ''' still finds nothing, the check result is returned unchanged.
        ''' </summary>
        Public Function PrepareUpdate() As AddInUpdateCheckResult
            Dim currentVersion = GetCurrentVersion()
            Dim hostKind = DetectHostKind()

            Try
                Dim result = lastCheckResult
                If result Is Nothing OrElse Not result.HasUpdate Then
                    result = CheckForUpdate()
                End If

                If result Is Nothing OrElse Not result.HasUpdate Then
                    Return result
                End If

                ' ClickOnce can keep Excel's existing update behavior for VSTO hosts.
                If String.Equals(hostKind, "excel", StringComparison.OrdinalIgnoreCase) Then
                    ' When a ClickOnce deployment exists, Update() installs in place and the
                    ' result is Updated with no download. A missing deployment or any exception
                    ' here falls through to the installer path.
                    Try
                        Dim deployment = GetNetworkDeployment()
                        If deployment IsNot Nothing Then
                            Dim beforeVersion = CType(deployment.CurrentVersion, Version)
                            deployment.Update()

                            Dim updatedVersion = CType(deployment.UpdatedVersion, Version)
                            If updatedVersion Is Nothing OrElse updatedVersion <= beforeVersion Then
                                updatedVersion = result.AvailableVersion
                            End If

                            lastCheckResult = AddInUpdateCheckResult.Updated(beforeVersion, updatedVersion)
                            CopyReleaseMetadata(lastCheckResult, result, hostKind)
                            Return lastCheckResult
                        End If
                    Catch
                        ' Fall back to downloading the installer.
                    End Try
                End If

                ' Without a download address nothing can be fetched, so the installer path ends
                ' here.
                If String.IsNullOrWhiteSpace(result.DownloadUrl) Then
                    Return AddInUpdateCheckResult.Failed(currentVersion, "更新服务器没有提供安装程序下载地址。", Nothing)
                End If

                ' Throws on an untrusted address, an oversized file or a hash mismatch; the outer
                ' Catch turns each of these into a Failed result.
                Dim installerPath = DownloadInstaller(result)
                lastCheckResult = AddInUpdateCheckResult.InstallerReady(currentVersion, result.AvailableVersion, hostKind, installerPath)
                CopyReleaseMetadata(lastCheckResult, result, hostKind)
                Return lastCheckResult

            Catch ex As Exception
                lastCheckResult = AddInUpdateCheckResult.Failed(currentVersion, "下载安装程序失败。请稍后重试，或从门户下载中心手动安装。", ex)
                lastCheckResult.HostKind = hostKind
                Return lastCheckResult
            End Try
        End Function

        ''' <summary>
        ''' Expects the result returned by PrepareUpdate and accepts only the InstallerReady state.
        ''' It launches the installer without waiting for it; InstallerStarted keeps the prepared
        ''' versions and host kind, while a failure uses freshly detected ones.
        ''' </summary>
        Public Function StartInstaller(preparedResult As AddInUpdateCheckResult) As AddInUpdateCheckResult
            Dim currentVersion = GetCurrentVersion()
            Dim hostKind = DetectHostKind()

            Try
                ' Calls from a non-STA thread are rejected before anything is launched.
                If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
                    Throw New InvalidOperationException("更新安装程序必须从界面线程启动。")
                End If

                If preparedResult Is Nothing OrElse preparedResult.State <> AddInUpdateState.InstallerReady Then
                    Throw New InvalidOperationException("没有可启动的更新安装程序。")
                End If

                Dim installerPath = preparedResult.InstallerPath
                ' Re-validates the file at launch time, because time may pass between preparing
                ' and starting: it must still exist and have a .exe extension.
                If String.IsNullOrWhiteSpace(installerPath) OrElse Not File.Exists(installerPath) OrElse
                   Not String.Equals(Path.GetExtension(installerPath), ".exe", StringComparison.OrdinalIgnoreCase) Then
                    Throw New FileNotFoundException("更新安装程序不存在。", installerPath)
                End If

                ' UseShellExecute hands the launch to the shell, including any elevation prompt
                ' the installer requests; the working directory is the download folder.
                Process.Start(New ProcessStartInfo() With {
                    .FileName = installerPath,
                    .UseShellExecute = True,
                    .WorkingDirectory = Path.GetDirectoryName(installerPath)
                })

                lastCheckResult = AddInUpdateCheckResult.InstallerStarted(preparedResult.CurrentVersion, preparedResult.AvailableVersion, preparedResult.HostKind, installerPath)
                CopyReleaseMetadata(lastCheckResult, preparedResult, preparedResult.HostKind)
                Return lastCheckResult

            Catch ex As Exception
                lastCheckResult = AddInUpdateCheckResult.Failed(currentVersion, "安装程序无法启动。请从门户下载中心手动运行安装程序。", ex)
                lastCheckResult.HostKind = hostKind
                Return lastCheckResult
            End Try
        End Function

        ''' <summary>
        ''' Decides purely from versions, so it runs without the network. A pending restart wins
        ''' when it is newer than current and at least the available version: current 1.2, pending
        ''' 1.3 and available 1.3 give Updated(1.2, 1.3), while available 1.4 falls through to
        ''' UpdateAvailable(1.2, 1.4).
        ''' </summary>
        Friend Shared Function ResolveVersionState(currentVersion As Version, availableVersion As Version, pendingRestartVersion As Version, isRequired As Boolean) As AddInUpdateCheckResult
            If pendingRestartVersion IsNot Nothing AndAlso currentVersion IsNot Nothing AndAlso pendingRestartVersion > currentVersion Then
                If availableVersion Is Nothing OrElse pendingRestartVersion >= availableVersion Then
                    Return AddInUpdateCheckResult.Updated(currentVersion, pendingRestartVersion)
                End If
            End If

            ' When currentVersion is Nothing, any non-Nothing available version counts as an
            ' update.
            If availableVersion Is Nothing OrElse (currentVersion IsNot Nothing AndAlso availableVersion <= currentVersion) Then
                Return AddInUpdateCheckResult.NoUpdate(currentVersion)
            End If

            Return AddInUpdateCheckResult.UpdateAvailable(currentVersion, availableVersion, isRequired)
        End Function

        ''' <summary>
        ''' A process name equal to "et" or containing "wps", compared case-insensitively, gives
        ''' "wps"; any other name, or a failure reading the process, gives "excel".
        ''' </summary>
        Friend Shared Function DetectHostKind() As String
            Try
                Dim processName = Process.GetCurrentProcess().ProcessName
                If String.Equals(processName, "et", StringComparison.OrdinalIgnoreCase) OrElse processName.IndexOf("wps", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return "wps"
                End If
            Catch
            End Try

            Return "excel"
        End Function

        Private Function FetchRelease(hostKind As String) As ReleaseMetadata
            ' Adds TLS 1.2 to the process-wide protocol set without removing others, so it also
            ' affects later requests made anywhere in the process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

            ' Parameters extend any existing query: a base with no "?" becomes
            ' base?host=excel&arch=x64, and a base with "?a=1" becomes
            ' base?a=1&host=excel&arch=x64. arch reflects this process's bitness, not the
            ' operating system's.
            Dim separator = If(updateApiUrl.IndexOf("?"c) >= 0, "&", "?")
            Dim arch = If(Environment.Is64BitProcess, "x64", "x86")
            Dim request = CType(WebRequest.Create(updateApiUrl & separator & "host=" & Uri.EscapeDataString(hostKind) & "&arch=" & Uri.EscapeDataString(arch)), HttpWebRequest)
            request.Method = "GET"
            request.Accept = "application/json"
            request.UserAgent = "TorveMexTools/" & GetCurrentVersion().ToString()
            request.Timeout = RequestTimeoutMilliseconds
            request.ReadWriteTimeout = RequestTimeoutMilliseconds
            ' NoCacheNoStore makes each check reach the server instead of returning a cached
            ' reply.
            request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

            Try
                Using response = CType(request.GetResponse(), HttpWebResponse)
                    Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Return ParseReleaseMetadata(reader.ReadToEnd())
                    End Using
                End Using
            Catch ex As WebException
                ' Error statuses arrive as WebException; when one carries a body, that body is
                ' parsed so the server's message reaches the user.
                Dim response = TryCast(ex.Response, HttpWebResponse)
                If response IsNot Nothing Then
                    Using response
                        Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                            Dim release = ParseReleaseMetadata(reader.ReadToEnd())
                            If release IsNot Nothing Then
                                Return release
                            End If
                        End Using
                    End Using
                End If

                ' Rethrown when there is no HTTP response at all, such as a timeout or a
                ' name-resolution failure; CheckForUpdate catches it.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Downloads into a ".download" file and renames it to the final name only after the hash
        ''' check passes, so an incomplete or mismatching file never sits at the returned path.
        ''' </summary>
        Private Function DownloadInstaller(result As AddInUpdateCheckResult) As String
            Dim downloadUri As Uri = Nothing
            If Not Uri.TryCreate(result.DownloadUrl, UriKind.Absolute, downloadUri) OrElse Not IsTrustedDownloadUri(downloadUri) Then
                Throw New InvalidDataException("更新安装程序地址不是受信任的 HTTPS 地址。")
            End If

            ' The file name comes from the server's fileName, then the last segment of the URL
            ' path, then a fixed default; each candidate must pass the sanitizer.
            Dim fileName = SanitizeInstallerFileName(result.InstallerFileName)
            If fileName.Length = 0 Then
                fileName = SanitizeInstallerFileName(Path.GetFileName(downloadUri.LocalPath))
            End If
            If fileName.Length = 0 Then
                fileName = "CostUpdateSetup.exe"
            End If

            Dim versionText = If(result.AvailableVersion Is Nothing, "latest", result.AvailableVersion.ToString())
            ' One folder per version under the temp directory keeps downloads of different
            ' versions apart; "latest" is used when no version is known.
            Dim updateDirectory = Path.Combine(Path.GetTempPath(), "TorveMexTools", "Updates", versionText)
            Directory.CreateDirectory(updateDirectory)

            Dim targetPath = Path.Combine(updateDirectory, fileName)
            Dim partialPath = targetPath & ".download"

            Dim request = CType(WebRequest.Create(downloadUri), HttpWebRequest)
            request.Method = "GET"
            request.UserAgent = "TorveMexTools/" & GetCurrentVersion().ToString()
            request.Timeout = 60000
            request.ReadWriteTimeout = 60000

            Try
                Using response = CType(request.GetResponse(), HttpWebResponse)
                    ' ContentLength is -1 when the server omits it, which passes this check;
                    ' CopyWithLimit still enforces the limit while copying.
                    If response.ContentLength > MaximumInstallerBytes Then
                        Throw New InvalidDataException("更新安装程序超过允许的文件大小。")
                    End If

                    Using responseStream = response.GetResponseStream()
                        Using fileStream = New FileStream(partialPath, FileMode.Create, FileAccess.Write, FileShare.None)
                            CopyWithLimit(responseStream, fileStream, MaximumInstallerBytes)
                        End Using
                    End Using
                End Using

                ValidateInstallerHash(partialPath, result.Sha256)
                ' A file of the same name, such as one from an earlier download of the same
                ' version, is replaced.
                If File.Exists(targetPath) Then
                    File.Delete(targetPath)
                End If
                File.Move(partialPath, targetPath)
                Return targetPath
            Finally
                If File.Exists(partialPath) Then
                    Try
                        File.Delete(partialPath)
                    Catch
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' Counts bytes before writing, so the chunk that crosses the limit is never written. With
        ''' the 81,920-byte buffer, a stream of limit + 1 bytes fails on its last read.
        ''' </summary>
        Private Shared Sub CopyWithLimit(input As Stream, output As Stream, maximumBytes As Long)
            Dim buffer(81919) As Byte
            Dim total As Long = 0
            Do
                Dim bytesRead = input.Read(buffer, 0, buffer.Length)
                If bytesRead <= 0 Then Exit Do
                total += bytesRead
                If total > maximumBytes Then
                    Throw New InvalidDataException("更新安装程序超过允许的文件大小。")
                End If
                output.Write(buffer, 0, bytesRead)
            Loop
        End Sub

        Private Shared Sub ValidateInstallerHash(filePath As String, expectedHash As String)
            ' Trims the expected hash, removes hyphens and uppercases it; it must then be exactly
            ' 64 hex characters, so a missing sha256 field rejects the download before any
            ' hashing.
            Dim normalizedHash = If(expectedHash, "").Trim().Replace("-", "").ToUpperInvariant()
            If Not Regex.IsMatch(normalizedHash, "^[A-F0-9]{64}$") Then
                Throw New InvalidDataException("更新服务器没有提供有效的 SHA-256 校验值。")
            End If

            Using hasher = SHA256.Create()
                Using stream = File.OpenRead(filePath)
                    ' BitConverter.ToString gives uppercase hex pairs joined by hyphens; removing
                    ' the hyphens yields the same 64-character form as the normalized expectation.
                    Dim actualHash = BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", "")
                    If Not String.Equals(actualHash, normalizedHash, StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidDataException("下载的安装程序校验失败，文件可能不完整。")
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loopback hosts may use HTTP or HTTPS. Any other host needs HTTPS and must equal the
        ''' portal host below or be a subdomain of it; a host that shares only the trailing text,
        ''' without the dot before it, fails.
        ''' </summary>
        Private Shared Function IsTrustedDownloadUri(candidateUri As Uri) As Boolean
            If candidateUri Is Nothing Then Return False
            If candidateUri.IsLoopback Then
                Return candidateUri.Scheme = Uri.UriSchemeHttp OrElse candidateUri.Scheme = Uri.UriSchemeHttps
            End If

            Return candidateUri.Scheme = Uri.UriSchemeHttps AndAlso
                (String.Equals(candidateUri.Host, "portal.example", StringComparison.OrdinalIgnoreCase) OrElse
                 candidateUri.Host.EndsWith(".portal.example", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Path.GetFileName strips any directory part, so "..\setup.exe" becomes "setup.exe". The
        ''' rest must be letters, digits, dot, underscore or hyphen ending in .exe, otherwise "" is
        ''' returned, as for "my setup.exe".
        ''' </summary>
        Private Shared Function SanitizeInstallerFileName(value As String) As String
            Dim fileName = Path.GetFileName((If(value, "")).Trim())
            Return If(Regex.IsMatch(fileName, "^[A-Za-z0-9._-]+\.exe$", RegexOptions.IgnoreCase), fileName, "")
        End Function

        ''' <summary>
        ''' Extracts fields with regular expressions rather than a JSON parser: each key takes its
        ''' first occurrence anywhere in the text, including inside nested objects. Keys match
        ''' case-insensitively, a missing key gives "" or False, and an object is always returned.
        ''' </summary>
        Private Shared Function ParseReleaseMetadata(json As String) As ReleaseMetadata
            Dim result = New ReleaseMetadata() With {
                .Ok = FirstJsonBoolean(json, "ok"),
                .HostKind = FirstJsonString(json, "host"),
                .Version = FirstJsonString(json, "version"),
                .MinimumVersion = FirstJsonString(json, "minimumVersion"),
                .DownloadUrl = FirstJsonString(json, "downloadUrl"),
                .FileName = FirstJsonString(json, "fileName"),
                .Sha256 = FirstJsonString(json, "sha256"),
                .ReleaseNotes = FirstJsonString(json, "releaseNotes"),
                .Message = FirstJsonString(json, "message"),
                .Mandatory = FirstJsonBoolean(json, "mandatory")
            }

            ' Falls back to an "error" field when "message" is absent or blank.
            If String.IsNullOrWhiteSpace(result.Message) Then
                result.Message = FirstJsonString(json, "error")
            End If

            Return result
        End Function

        Private Shared Function FirstJsonString(json As String, name As String) As String
            If String.IsNullOrWhiteSpace(json) Then Return ""
            ' Matches a quoted string that may contain escaped quotes, or null; null succeeds with
            ' an empty group and so returns "". A number or boolean value does not match and also
            ' gives "".
            Dim pattern = """" & Regex.Escape(name) & """\s*:\s*(?:""(?<v>(?:\\""|[^""])*)""|null)"
            Dim match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
            If Not match.Success Then Return ""
            ' Regex.Unescape turns escapes such as \" and \n back into characters.
            Return Regex.Unescape(match.Groups("v").Value)
        End Function

        Private Shared Function FirstJsonBoolean(json As String, name As String) As Boolean
            If String.IsNullOrWhiteSpace(json) Then Return False
            ' Only a literal true or false counts, so "mandatory": "true" written as a string, or
            ' 1, reads as False.
            Dim pattern = """" & Regex.Escape(name) & """\s*:\s*(?<v>true|false)"
            Dim match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
            Return match.Success AndAlso String.Equals(match.Groups("v").Value, "true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Carries download details from the server metadata onto a new result; CopyReleaseMetadata
        ''' does the same from one result to the next.
        ''' </summary>
        Private Shared Sub ApplyReleaseMetadata(result As AddInUpdateCheckResult, release As ReleaseMetadata, hostKind As String)
            If result Is Nothing OrElse release Is Nothing Then Return
            result.HostKind = hostKind
            result.DownloadUrl = release.DownloadUrl
            result.InstallerFileName = release.FileName
            result.Sha256 = release.Sha256
            result.ReleaseNotes = release.ReleaseNotes
        End Sub

        Private Shared Sub CopyReleaseMetadata(target As AddInUpdateCheckResult, source As AddInUpdateCheckResult, hostKind As String)
            If target Is Nothing OrElse source Is Nothing Then Return
            target.HostKind = hostKind
            target.DownloadUrl = source.DownloadUrl
            target.InstallerFileName = source.InstallerFileName
            target.Sha256 = source.Sha256
            target.ReleaseNotes = source.ReleaseNotes
        End Sub

        ''' <summary>
        ''' An UpdatedVersion above the running version means ClickOnce has a newer build installed
        ''' that loads on the next start. Every other case, including errors, gives Nothing.
        ''' </summary>
        Private Shared Function GetPendingRestartVersion(currentVersion As Version) As Version
            Try
                Dim deployment = GetNetworkDeployment()
                If deployment Is Nothing Then Return Nothing

                Dim updatedVersion = CType(deployment.UpdatedVersion, Version)
                If updatedVersion IsNot Nothing AndAlso currentVersion IsNot Nothing AndAlso updatedVersion > currentVersion Then
                    Return updatedVersion
                End If
            Catch
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' The ClickOnce deployment, or Nothing when the add-in was not installed through ClickOnce.
        ''' Only this method names ApplicationDeployment, so a runtime without it (Mono) fails here,
        ''' inside the callers' Try blocks.
        ''' </summary>
        Private Shared Function GetNetworkDeployment() As Object
            If Not ApplicationDeployment.IsNetworkDeployed Then Return Nothing
            Return ApplicationDeployment.CurrentDeployment
        End Function

        ''' <summary>
        ''' Returns the version of the assemblyIdentity element named Cost.vsto in the manifest
        ''' beside the assembly. Elements are matched by local name, so any XML namespace is
        ''' accepted; a missing file, no match or a load error gives Nothing.
        ''' </summary>
        Private Shared Function ReadLocalDeploymentVersion() As Version
            Try
                Dim assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                If String.IsNullOrWhiteSpace(assemblyDirectory) Then
                    Return Nothing
                End If

                Dim manifestPath = Path.Combine(assemblyDirectory, "Cost.vsto")
                If Not File.Exists(manifestPath) Then
                    Return Nothing
                End If

                Dim document = XDocument.Load(manifestPath)
                For Each element In document.Descendants()
                    If element.Name.LocalName = "assemblyIdentity" Then
                        Dim nameAttribute = element.Attribute("name")
                        Dim versionAttribute = element.Attribute("version")
                        If nameAttribute IsNot Nothing AndAlso versionAttribute IsNot Nothing AndAlso String.Equals(nameAttribute.Value, "Cost.vsto", StringComparison.OrdinalIgnoreCase) Then
                            Dim parsed As Version = Nothing
                            If Version.TryParse(versionAttribute.Value, parsed) Then
                                Return parsed
                            End If
                        End If
                    End If
                Next
            Catch
            End Try

            Return Nothing
        End Function

        Private Shared Function ReadExecutingAssemblyFileVersion() As Version
            Try
                Dim location = Assembly.GetExecutingAssembly().Location
                If String.IsNullOrWhiteSpace(location) Then
                    Return Nothing
                End If

                ' A FileVersion string that Version.TryParse cannot read, for example one with
                ' extra text, gives Nothing.
                Dim fileVersionText = FileVersionInfo.GetVersionInfo(location).FileVersion
                Dim fileVersion As Version = Nothing
                If Version.TryParse(fileVersionText, fileVersion) Then
                    Return fileVersion
                End If
            Catch
            End Try

            Return Nothing
        End Function

        Private Shared Function ResolveUpdateApiUrl() As String
            ' When COST_UPDATE_API_URL is set and not blank, its trimmed value overrides the
            ' default endpoint.
            Dim configuredUrl = Environment.GetEnvironmentVariable("COST_UPDATE_API_URL")
            If Not String.IsNullOrWhiteSpace(configuredUrl) Then
                Return configuredUrl.Trim()
            End If

            Return DefaultUpdateApiUrl
        End Function

        ''' <summary>
        ''' Holds the server fields as raw strings; versions are parsed only later, in
        ''' CheckForUpdate.
        ''' </summary>
        Private NotInheritable Class ReleaseMetadata
            Public Property Ok As Boolean
            Public Property HostKind As String
            Public Property Version As String
            Public Property MinimumVersion As String
            Public Property DownloadUrl As String
            Public Property FileName As String
            Public Property Sha256 As String
            Public Property ReleaseNotes As String
            Public Property Message As String
            Public Property Mandatory As Boolean
        End Class
    End Class
End Namespace
