' Detects and installs the runtimes an add-in setup needs: .NET Framework 4.8, the VSTO runtime
' and the WebView2 runtime. Each probe reads the registry and keeps the highest value it finds
' across registry views, and for WebView2 across both the machine and user hives. GetRequirements
' turns a caller-filled EnvironmentStatus into a fixed list of requirement descriptors.
' InstallRequirementAsync handles the three auto-installable kinds through one pipeline: download
' into a unique temp folder, optional SHA-256 check, signature check, elevated silent run,
' exit-code check and cleanup. After that pipeline it probes again, and throws if the runtime is
' still below its minimum.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Microsoft.Win32

Namespace CostWpsSetup
Partial Friend NotInheritable Class PrerequisiteService
    ''' <summary>
    ''' Threshold for the registry Release value. IsDotNetFramework48Installed compares with &gt;=,
    ''' so exactly 528040 counts as installed.
    ''' </summary>
    Private Const DotNetFramework48MinimumRelease As Integer = 528040
    Private Const WpsDownloadUrl As String = "https://www.wps.cn/product/wpswin"
    Private Const DotNetFramework48DownloadUrl As String = "https://go.microsoft.com/fwlink/?linkid=2085155&clcid=0x804"
    Private Const DotNetFramework48FallbackDownloadUrl As String = "https://download.visualstudio.microsoft.com/download/pr/2d6bb6b2-226a-4baa-bdec-798822606ff1/9b7b8746971ed51a1770ae4293618187/ndp48-web.exe"
    Private Const VstoDownloadUrl As String = "https://download.microsoft.com/download/5/d/2/5d24f8f8-efbb-4b63-aa33-3785e3104713/vstor_redist.exe"
    ''' <summary>
    ''' Upper-case hex with no separators, matching what ValidateFileHash builds. Only the VSTO
    ''' install passes a digest; the other installs pass an empty string, which skips the hash
    ''' check.
    ''' </summary>
    Private Const VstoExpectedSha256 As String = "CFE1A40BBE4A50022DB2164ABDB0154984E2CECB761A23CDC81CB5754F6E0A18"
    Private Const WebView2DownloadUrl As String = "https://go.microsoft.com/fwlink/p/?LinkId=2124703"
    Private Const WebView2FallbackDownloadUrl As String = "https://msedge.sf.dl.delivery.mp.microsoft.com/filestreamingservice/files/67ea10bf-049f-4ee6-ade4-ffb14d45b7d1/MicrosoftEdgeWebview2Setup.exe"
    ''' <summary>
    ''' Appended to the EdgeUpdate\Clients key path, whose "pv" value holds the installed runtime
    ''' version.
    ''' </summary>
    Private Const WebView2ClientId As String = "{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"
    <DllImport("wintrust.dll", EntryPoint:="WinVerifyTrust", ExactSpelling:=True, SetLastError:=True)>
    Private Shared Function WinVerifyTrust(windowHandle As IntPtr, ByRef actionId As Guid, trustData As IntPtr) As Integer
    End Function
    Private Shared ReadOnly AuthenticodeAction As New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE")
    ''' <summary>
    ''' Version(10, 0, 50903) leaves Revision undefined (-1), so a registry value of "10.0.50903.0"
    ''' still compares as &gt;= this minimum.
    ''' </summary>
    Private Shared ReadOnly VstoMinimumVersion As New Version(10, 0, 50903)
    ''' <summary>
    ''' Compared with &gt;=: "147.0.3912.50" passes, while "147.0.3912.49" fails on the last
    ''' component.
    ''' </summary>
    Private Shared ReadOnly WebView2MinimumVersion As New Version(147, 0, 3912, 50)

    ''' <summary>
    ''' Reads Release under NDP\v4\Full in every registry view and returns the largest, or 0 when no
    ''' view has the key or value. A value that Convert.ToInt32 cannot convert throws, and nothing
    ''' here catches it.
    ''' </summary>
    Public Function GetDotNetFrameworkRelease() As Integer
        Dim highestRelease = 0

        For Each view In GetRegistryViews()
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                Using fullKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                    If fullKey Is Nothing Then Continue For

                    Dim releaseValue = fullKey.GetValue("Release")
                    If releaseValue IsNot Nothing Then
                        highestRelease = Math.Max(highestRelease, Convert.ToInt32(releaseValue, CultureInfo.InvariantCulture))
                    End If
                End Using
            End Using
        Next

        Return highestRelease
    End Function

    ''' <summary>
    ''' A probe result of 0, meaning nothing found, gives False, as does 528039.
    ''' </summary>
    Public Function IsDotNetFramework48Installed() As Boolean
        Return GetDotNetFrameworkRelease() >= DotNetFramework48MinimumRelease
    End Function

    ''' <summary>
    ''' For each view, checks the v4R key and then the v4 key. A v4R key counts only when
    ''' VSTORFeature_CLR40 equals 1; the v4 key has no such gate. Returns the highest parsable
    ''' Version found, or an empty string when none is found.
    ''' </summary>
    Public Function GetVstoRuntimeVersion() As String
        Dim highestVersion As Version = Nothing

        For Each view In GetRegistryViews()
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                For Each subKeyPath In {"SOFTWARE\Microsoft\VSTO Runtime Setup\v4R", "SOFTWARE\Microsoft\VSTO Runtime Setup\v4"}
                    Using versionKey = baseKey.OpenSubKey(subKeyPath)
                        If versionKey Is Nothing Then Continue For

                        ' A missing VSTORFeature_CLR40 value defaults to 0, so that v4R key is
                        ' skipped.
                        If subKeyPath.EndsWith("v4R", StringComparison.OrdinalIgnoreCase) AndAlso
                           Convert.ToInt32(versionKey.GetValue("VSTORFeature_CLR40", 0), CultureInfo.InvariantCulture) <> 1 Then
                            Continue For
                        End If

                        ' Convert.ToString turns a missing value into an empty string, and
                        ' ConsiderVersion ignores text it cannot parse.
                        ConsiderVersion(highestVersion, Convert.ToString(versionKey.GetValue("Version"), CultureInfo.InvariantCulture))
                    End Using
                Next
            End Using
        Next

        ' Version.ToString prints only the defined components, so "10.0.50903" comes back
        ' three-part.
        Return If(highestVersion Is Nothing, String.Empty, highestVersion.ToString())
    End Function

    Public Function IsVstoRuntimeInstalled() As Boolean
        Return IsVersionAtLeast(GetVstoRuntimeVersion(), VstoMinimumVersion)
    End Function

    ''' <summary>
    ''' On a 64-bit OS this checks four locations (two views times two hives); on 32-bit it checks
    ''' two. Returns the highest version as text, or an empty string.
    ''' </summary>
    Public Function GetWebView2RuntimeVersion() As String
        Dim highestVersion As Version = Nothing
        Dim registryHives As RegistryHive() = {RegistryHive.LocalMachine, RegistryHive.CurrentUser}

        For Each view In GetRegistryViews()
            For Each hive In registryHives
                Using baseKey = RegistryKey.OpenBaseKey(hive, view)
                    Using clientKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\EdgeUpdate\Clients\" & WebView2ClientId)
                        ' Continue For here moves to the next hive of the inner loop; the Using
                        ' blocks still dispose their keys.
                        If clientKey Is Nothing Then Continue For
                        ConsiderVersion(highestVersion, Convert.ToString(clientKey.GetValue("pv"), CultureInfo.InvariantCulture))
                    End Using
                End Using
            Next
        Next

        Return If(highestVersion Is Nothing, String.Empty, highestVersion.ToString())
    End Function

    Public Function IsWebView2RuntimeInstalled() As Boolean
        Return IsVersionAtLeast(GetWebView2RuntimeVersion(), WebView2MinimumVersion)
    End Function

    ''' <summary>
    ''' Builds the list from the status passed in and does no probing itself, so the caller must
    ''' have filled status beforehand. The four entries come in a fixed order, and the first is the
    ''' only one flagged as not installable automatically. The description texts repeat the numeric
    ''' minimums and must be kept in step with the constants.
    ''' </summary>
    Public Function GetRequirements(status As EnvironmentStatus) As IReadOnlyList(Of EnvironmentRequirement)
        Return New List(Of EnvironmentRequirement) From {
            New EnvironmentRequirement With {
                .Kind = EnvironmentRequirementKind.WpsOffice,
                .DisplayName = "WPS Office",
                .Description = "兼容的表格应用，需要用户单独安装",
                .DownloadUrl = WpsDownloadUrl,
                .IsInstalled = status.IsWpsInstalled,
                .CanInstallAutomatically = False
            },
            New EnvironmentRequirement With {
                .Kind = EnvironmentRequirementKind.DotNetFramework48,
                .DisplayName = ".NET Framework 4.8",
                .Description = "Cost 目标版本，Release 528040 或更高",
                .DownloadUrl = DotNetFramework48DownloadUrl,
                .IsInstalled = status.IsDotNetFramework48Installed,
                .CanInstallAutomatically = True
            },
            New EnvironmentRequirement With {
                .Kind = EnvironmentRequirementKind.VstoRuntime,
                .DisplayName = "Microsoft VSTO Runtime 4.0",
                .Description = "Cost 所需最低版本 10.0.50903",
                .DownloadUrl = VstoDownloadUrl,
                .IsInstalled = status.IsVstoRuntimeInstalled,
                .CanInstallAutomatically = True
            },
            New EnvironmentRequirement With {
                .Kind = EnvironmentRequirementKind.WebView2Runtime,
                .DisplayName = "Microsoft Edge WebView2 Runtime",
                .Description = "Cost SDK 1.0.3912.50 要求 147.0.3912.50 或更高",
                .DownloadUrl = WebView2DownloadUrl,
                .IsInstalled = status.IsWebView2RuntimeInstalled,
                .CanInstallAutomatically = True
            }
        }
    End Function

    ''' <summary>
    ''' Each branch returns early when its runtime already meets the minimum. After the installer
    ''' runs, the branch probes the registry again and throws if the runtime is still short, so a
    ''' clean exit code alone is not taken as success. Any other kind, including the manual-only
    ''' entry, throws. Only VSTO supplies a hash; WebView2 and .NET supply a fallback URL instead.
    ''' </summary>
    Public Async Function InstallRequirementAsync(kind As EnvironmentRequirementKind, progress As Action(Of String), cancellationToken As CancellationToken) As Task
        Select Case kind
            Case EnvironmentRequirementKind.VstoRuntime
                If IsVstoRuntimeInstalled() Then Return
                Await DownloadAndRunMicrosoftInstallerAsync({VstoDownloadUrl}, "vstor_redist.exe", "/q /norestart", "Microsoft VSTO Runtime 4.0", VstoExpectedSha256, progress, cancellationToken)
                If Not IsVstoRuntimeInstalled() Then Throw New InvalidOperationException("VSTO Runtime 安装后仍未达到 10.0.50903。")
            Case EnvironmentRequirementKind.WebView2Runtime
                If IsWebView2RuntimeInstalled() Then Return
                Await DownloadAndRunMicrosoftInstallerAsync(
                    {WebView2DownloadUrl, WebView2FallbackDownloadUrl},
                    "MicrosoftEdgeWebView2Setup.exe",
                    "/silent /install",
                    "Microsoft Edge WebView2 Runtime",
                    String.Empty,
                    progress,
                    cancellationToken
                )
                If Not IsWebView2RuntimeInstalled() Then Throw New InvalidOperationException("WebView2 Runtime 安装后仍未达到 147.0.3912.50。")
            Case EnvironmentRequirementKind.DotNetFramework48
                If IsDotNetFramework48Installed() Then Return
                Await DownloadAndRunMicrosoftInstallerAsync(
                    {DotNetFramework48DownloadUrl, DotNetFramework48FallbackDownloadUrl},
                    "NDP48-Web.exe",
                    "/q /norestart /ChainingPackage FullX64Bootstrapper /lcid 1033",
                    ".NET Framework 4.8",
                    String.Empty,
                    progress,
                    cancellationToken
                )
                If Not IsDotNetFramework48Installed() Then Throw New InvalidOperationException(".NET Framework 4.8 安装后仍未达到 Release 528040。")
            Case Else
                Throw New InvalidOperationException("此项目不支持后台自动安装。")
        End Select
    End Function

    Private Async Function DownloadAndRunMicrosoftInstallerAsync(
        downloadUrls As IEnumerable(Of String),
        fileName As String,
        arguments As String,
        displayName As String,
        expectedSha256 As String,
        progress As Action(Of String),
        cancellationToken As CancellationToken
    ) As Task
        ' A per-call GUID folder under the temp path keeps repeated or overlapping runs from
        ' sharing an installer file. The Finally block removes the folder whether the install
        ' succeeds, fails or is cancelled.
        Dim workingDirectory = Path.Combine(Path.GetTempPath(), "CostWpsSetup", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(workingDirectory)
        Dim installerPath = Path.Combine(workingDirectory, fileName)

        Try
            progress.Invoke($"正在后台下载 {displayName}...")
            Await DownloadFirstAvailableAsync(downloadUrls, installerPath, displayName, cancellationToken)

            ' Both checks run before anything is executed. Either one throws InvalidDataException,
            ' which aborts before launch.
            ValidateFileHash(installerPath, expectedSha256, displayName)
            ValidateMicrosoftSignature(installerPath, displayName)

            progress.Invoke($"正在后台安装 {displayName}，可能出现系统授权窗口...")
            ' UseShellExecute must be True for the "runas" verb to request elevation. If the
            ' elevation prompt is declined, Process.Start throws, and the exception propagates
            ' through the Finally block.
            Dim processStartInfo As New ProcessStartInfo(installerPath, arguments) With {
                .UseShellExecute = True,
                .Verb = "runas",
                .WorkingDirectory = workingDirectory,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            Using installerProcess = Process.Start(processStartInfo)
                If installerProcess Is Nothing Then
                    Throw New InvalidOperationException($"无法启动 {displayName} 安装程序。")
                End If
                ' WaitForExit runs on a pool thread and races an endless delay tied to the token.
                ' If the token fires first, the next line throws without waiting for the installer
                ' to finish.
                Await Task.WhenAny(Task.Run(Sub() installerProcess.WaitForExit()), Task.Delay(-1, cancellationToken))
                cancellationToken.ThrowIfCancellationRequested()
                ' Exit codes 0, 1641 and 3010 are accepted; any other code throws with the code in
                ' the message.
                If installerProcess.ExitCode <> 0 AndAlso installerProcess.ExitCode <> 1641 AndAlso installerProcess.ExitCode <> 3010 Then
                    Throw New InvalidOperationException($"{displayName} 安装失败，退出代码：{installerProcess.ExitCode}。")
                End If
            End Using

            progress.Invoke($"{displayName} 已安装，正在重新检测...")
        Finally
            TryDeleteDirectory(workingDirectory)
        End Try
    End Function

    ''' <summary>
    ''' A null, empty or whitespace digest skips the check. BitConverter yields "AB-CD-..." in upper
    ''' case, so removing the dashes gives 64 hex characters, and the comparison ignores case
    ''' anyway.
    ''' </summary>
    Private Shared Sub ValidateFileHash(filePath As String, expectedSha256 As String, displayName As String)
        If String.IsNullOrWhiteSpace(expectedSha256) Then Return

        Using hashAlgorithm = SHA256.Create()
            Using stream = File.OpenRead(filePath)
                Dim actualHash = BitConverter.ToString(hashAlgorithm.ComputeHash(stream)).Replace("-", "")
                If Not String.Equals(actualHash, expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException($"{displayName} 的 SHA-256 校验失败。")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Calls VerifyAuthenticodeSignature first, then requires the signer certificate's Subject to
    ''' contain "Microsoft" as a plain substring. InvalidDataException is rethrown unchanged so its
    ''' specific message survives. Any other exception, such as CreateFromSignedFile failing on an
    ''' unsigned file, is wrapped in InvalidDataException.
    ''' </summary>
    Private Shared Sub ValidateMicrosoftSignature(filePath As String, displayName As String)
        Try
            VerifyAuthenticodeSignature(filePath, displayName)
            Dim certificate = X509Certificate.CreateFromSignedFile(filePath)
            Using certificate2 As New X509Certificate2(certificate)
                If certificate2.Subject.IndexOf("Microsoft", StringComparison.OrdinalIgnoreCase) < 0 Then
                    Throw New InvalidDataException($"下载的 {displayName} 不是由 Microsoft 签名的文件。")
                End If
            End Using
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException($"无法验证 {displayName} 的 Microsoft 数字签名。", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts as a ByRef accumulator shared by the version probes. Starting from Nothing, the inputs
    ''' "10.0.50903", "abc" and "10.0.60000" leave 10.0.60000: the unparsable text is ignored, and a
    ''' value replaces the current one only when strictly greater.
    ''' </summary>
    Private Shared Sub ConsiderVersion(ByRef highestVersion As Version, versionText As String)
        Dim parsedVersion As Version = Nothing
        If Version.TryParse(versionText, parsedVersion) AndAlso
           (highestVersion Is Nothing OrElse parsedVersion > highestVersion) Then
            highestVersion = parsedVersion
        End If
    End Sub

    ''' <summary>
    ''' An empty or unparsable text gives False, so a missing runtime reads as not installed.
    ''' </summary>
    Private Shared Function IsVersionAtLeast(versionText As String, minimumVersion As Version) As Boolean
        Dim parsedVersion As Version = Nothing
        Return Version.TryParse(versionText, parsedVersion) AndAlso parsedVersion >= minimumVersion
    End Function

    ''' <summary>
    ''' On a 64-bit OS both views are yielded so that 32-bit and 64-bit registrations are both seen.
    ''' A 32-bit OS has only the default view.
    ''' </summary>
    Private Shared Iterator Function GetRegistryViews() As IEnumerable(Of RegistryView)
        If Environment.Is64BitOperatingSystem Then
            Yield RegistryView.Registry32
            Yield RegistryView.Registry64
        Else
            Yield RegistryView.Default
        End If
    End Function

    ''' <summary>
    ''' Errors are swallowed, for example when a file is still locked, so a failed cleanup never
    ''' replaces the install result or its exception.
    ''' </summary>
    Private Shared Sub TryDeleteDirectory(directoryPath As String)
        Try
            If Directory.Exists(directoryPath) Then Directory.Delete(directoryPath, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sequential layout with native-sized fields; the field order and types must match the layout
    ''' WinVerifyTrust reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WinTrustFileInfo
        Public StructureSize As UInteger
        Public FilePath As IntPtr
        Public FileHandle As IntPtr
        Public KnownSubject As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WinTrustData
        Public StructureSize As UInteger
        Public PolicyCallbackData As IntPtr
        Public SipClientData As IntPtr
        Public UiChoice As UInteger
        Public RevocationChecks As UInteger
        Public UnionChoice As UInteger
        Public FileInfo As IntPtr
        Public StateAction As UInteger
        Public StateData As IntPtr
        Public UrlReference As IntPtr
        Public ProviderFlags As UInteger
        Public UiContext As UInteger
    End Structure

    ''' <summary>
    ''' Tries the URLs in order and returns after the first complete download. A failed attempt
    ''' records its exception and deletes the partial file before the next URL is tried. When every
    ''' URL fails, or the sequence is empty, it throws HttpRequestException with the last error
    ''' (possibly Nothing) as the inner exception.
    ''' </summary>
    Private Async Function DownloadFirstAvailableAsync(
        downloadUrls As IEnumerable(Of String),
        installerPath As String,
        displayName As String,
        cancellationToken As CancellationToken
    ) As Task
        Dim lastError As Exception = Nothing

        For Each downloadUrl In downloadUrls
            cancellationToken.ThrowIfCancellationRequested()

            Try
                ' A fresh handler and client are created per URL, with redirects followed.
                Dim handler As New HttpClientHandler With {.AllowAutoRedirect = True}
                Using httpClient As New HttpClient(handler)
                    httpClient.Timeout = TimeSpan.FromMinutes(20)
                    ' ResponseHeadersRead lets the body stream to disk instead of being buffered
                    ' in memory first.
                    Using response = Await httpClient.GetAsync(downloadUrl, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                        response.EnsureSuccessStatusCode()
                        Using responseStream = Await response.Content.ReadAsStreamAsync()
                            ' FileMode.Create truncates any file left by an earlier attempt at the
                            ' same path.
                            Using fileStream As New FileStream(installerPath, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                                Await responseStream.CopyToAsync(fileStream, 81920, cancellationToken)
                            End Using
                        End Using
                    End Using
                End Using
                Return
            Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
                Throw
            Catch ex As Exception
                lastError = ex
                Try
                    If File.Exists(installerPath) Then File.Delete(installerPath)
                Catch
                End Try
            End Try
        Next

        Throw New HttpRequestException($"无法从 Microsoft 官方地址下载 {displayName}。", lastError)
    End Function
End Class
End Namespace
