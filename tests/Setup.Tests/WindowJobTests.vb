' The setup program's window (Cost.InstallerForm), opened as Program.Main opens it, driven through
' its buttons; its dialogs are answered by ModalAnswerer.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports CostWpsSetup

''' <summary>
''' ShowInstallerWindow installs a WinForms synchronisation context on the test thread. The window
''' therefore only progresses while PumpUntil or RunToEnd runs the message loop. Each wait below
''' polls until a control shows the expected state or 60 seconds pass.
''' </summary>
Public Class WindowJobTests
    <Fact>
    Public Sub Window_InstallsRepairsAndUninstalls()
        Using root As New SetupTestRoot()
            Using window = ShowInstallerWindow()
                Dim productState = FindControl(Of Label)(window, "ProductStateLabel")
                Dim install = FindControl(Of Button)(window, "InstallButton")
                ' The first status arrives asynchronously, so the label is awaited before the
                ' install button's caption is checked; that caption changes with the state.
                PumpUntil(Function() productState.Text = "尚未安装", "the first status")
                Assert.Equal("立即安装", install.Text)

                install.PerformClick()
                PumpUntil(Function() productState.Text = "已经安装", "the install")
                Assert.True(File.Exists(Path.Combine(root.Root, "Addin", "Cost.dll")))
                Assert.Equal("修复插件", install.Text)

                ' An older add-in in place: the refresh offers the packaged version and updates to it.
                Dim manifestPath = Path.Combine(root.Root, "Addin", "Cost.vsto")
                Dim packagedManifest = File.ReadAllText(manifestPath)
                File.WriteAllText(manifestPath, packagedManifest.Replace("name=""Cost.vsto"" version=""", "name=""Cost.vsto"" version=""0.0.0.1"" old="""))
                Using answers As New ModalAnswerer(window, Sub(dialog) dialog.DialogResult = DialogResult.Yes)
                    FindControl(Of Button)(window, "RefreshButton").PerformClick()
                    ' The wait needs both the single offer dialog, answered Yes, and the settled
                    ' label. The label alone may already read installed before the offer appears.
                    PumpUntil(Function() answers.Seen.Count = 1 AndAlso productState.Text = "已经安装", "the update")
                    Assert.Contains("新版本", answers.Seen(0))
                End Using
                ' Matching the packaged text proves the update rewrote the manifest.
                Assert.Equal(packagedManifest, File.ReadAllText(manifestPath))

                ' With the manifest gone, a refresh must report the damaged state, and the same
                ' install button then repairs it.
                File.Delete(manifestPath)
                FindControl(Of Button)(window, "RefreshButton").PerformClick()
                PumpUntil(Function() productState.Text = "需要修复", "the damaged status")
                install.PerformClick()
                PumpUntil(Function() productState.Text = "已经安装", "the repair")

                ' Uninstall opens two modal dialogs in turn, a confirmation and a notice, and both
                ' are answered Yes. Any handler failure is rethrown when the answerer is disposed.
                Using answers As New ModalAnswerer(window, Sub(dialog) dialog.DialogResult = DialogResult.Yes)
                    FindControl(Of Button)(window, "UninstallButton").PerformClick()
                    PumpUntil(Function() answers.Seen.Count = 2, "the confirmation and the notice")
                End Using
                PumpUntil(Function() productState.Text = "尚未安装", "the uninstall")
                Assert.False(Directory.Exists(Path.Combine(root.Root, "Addin")))
                Assert.Null(root.OpenKey("Microsoft\Office\Excel\Addins\Cost"))
                window.Close()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Window_LaunchesSpreadsheetAndClosesItWithoutSaving()
        Using root As New SetupTestRoot()
            ' The add-in is installed through the command line first so that the launch button
            ' becomes enabled.
            Assert.Equal(0, root.RunSetup("--install", "--output", Path.Combine(root.Root, "install.txt")))
            ' A separate InstallationService on the same environment checks whether the
            ' spreadsheet script is running, independently of the window.
            Dim service As New InstallationService(SetupPaths.CreateFromEnvironment())
            Try
                Using window = ShowInstallerWindow()
                    Dim launch = FindControl(Of Button)(window, "LaunchButton")
                    PumpUntil(Function() launch.Enabled, "the launch button")
                    launch.PerformClick()
                    PumpUntil(Function() service.GetStatus().IsWpsRunning, "the spreadsheet")

                    Dim activity = FindControl(Of Label)(window, "ActivityLabel")
                    ' The running-spreadsheet dialog is answered with its discard button. The wait
                    ' also requires the activity label to return to its idle text.
                    Using answers As New ModalAnswerer(window, Sub(dialog) FindControl(Of Button)(dialog, "DiscardButton").PerformClick())
                        FindControl(Of Button)(window, "RefreshButton").PerformClick()
                        PumpUntil(Function() answers.Seen.Count = 1 AndAlso activity.Text = "等待操作", "the running-spreadsheet dialog")
                        Assert.StartsWith("关闭正在运行的表格", answers.Seen(0))
                    End Using
                    Assert.False(service.GetStatus().IsWpsRunning)
                    window.Close()
                End Using
            Finally
                ' This sits in Finally so the spreadsheet process, which would otherwise sleep 120
                ' seconds, is stopped even when an assertion fails. RunToEnd pumps until the task
                ' completes, then rethrows any exception from it.
                RunToEnd(service.ForceCloseSpreadsheetAsync(CancellationToken.None))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Window_EnvironmentDialogListsMissingSpreadsheetUntilReady()
        Using root As New SetupTestRoot()
            ' Without the script the environment is incomplete. The environment button appears and
            ' install stays disabled.
            File.Delete(root.WpsPath)
            Using window = ShowInstallerWindow()
                Dim environmentButton = FindControl(Of Button)(window, "EnvironmentButton")
                PumpUntil(Function() environmentButton.Visible, "the environment button")
                Assert.False(FindControl(Of Button)(window, "InstallButton").Enabled)

                Dim listedSpreadsheet = False
                Dim readyAfterRefresh = False
                ' The handler runs inside the dialog's own message loop and only records flags.
                ' Assertions wait until after the answerer ends, because an exception in the
                ' handler would just close the dialog and surface only at Dispose.
                Using answers As New ModalAnswerer(window,
                    Sub(dialog)
                        listedSpreadsheet = dialog.Controls.Find("Requirement_WpsOffice", True).Any()
                        ' Rewriting the script between the two checks lets the dialog's refresh
                        ' move from listing the missing program to showing its ready state.
                        root.WriteSpreadsheet()
                        FindControl(Of Button)(dialog, "RefreshEnvironment").PerformClick()
                        readyAfterRefresh = dialog.Controls.Find("EnvironmentReadyState", True).Any()
                        FindControl(Of Button)(dialog, "CloseEnvironmentDialog").PerformClick()
                    End Sub)
                    environmentButton.PerformClick()
                    PumpUntil(Function() answers.Seen.Count = 1, "the environment dialog")
                    Assert.StartsWith("准备运行环境", answers.Seen(0))
                End Using
                Assert.True(listedSpreadsheet)
                Assert.True(readyAfterRefresh)
                ' After the dialog closes, the window must re-check the environment and enable
                ' install.
                PumpUntil(Function() FindControl(Of Button)(window, "InstallButton").Enabled, "the ready environment")
                window.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The CAD view shows what CadInstallationService finds, and the embedded plug-in installer
    ''' records its install where the view reads it (then removes it again).
    ''' </summary>
    <Fact>
    Public Sub Window_CadViewShowsAutoCadAndPluginState()
        Using root As New SetupTestRoot()
            ' Expectations come from CadInstallationService's own status, so the test holds
            ' whether or not the CAD program is present on the machine.
            Dim cadService As New CadInstallationService()
            Using window = ShowInstallerWindow()
                FindControl(Of Button)(window, "CadNavigation").PerformClick()
                Assert.True(FindControl(Of Control)(window, "CadFeatureView").Visible)
                Dim status = cadService.GetStatus()
                ' Install is enabled, and download is hidden, exactly when the CAD program is
                ' found. The expected label text is chosen by the same flag.
                Assert.Equal(status.IsAutoCadInstalled, FindControl(Of Button)(window, "CadInstallButton").Enabled)
                Assert.Equal(Not status.IsAutoCadInstalled, FindControl(Of Button)(window, "CadDownloadButton").Visible)
                Assert.Contains(If(status.IsAutoCadInstalled, "已找到 AutoCAD 2026", "请先安装 AutoCAD 2026"), AllTexts(window))
                window.Close()
            End Using

            ' The earlier plug-in state is kept so that the uninstall runs only if this test did
            ' the install; an existing install is left in place.
            Dim wasInstalled = cadService.GetStatus().IsPluginInstalled
            RunToEnd(cadService.InstallAsync(CancellationToken.None))
            Assert.True(cadService.GetStatus().IsPluginInstalled)
            If Not wasInstalled Then
                RunToEnd(cadService.UninstallAsync(CancellationToken.None))
                Assert.False(cadService.GetStatus().IsPluginInstalled)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub Window_OffersSelfUpdateDownloadedFromPortal()
        Using root As New SetupTestRoot()
            Dim release = Path.Combine(root.Root, "release.exe")
            File.Copy(Path.Combine(SetupTestRoot.AppDirectory, "App.exe"), release)
            ' The architecture name decides the file name the download is expected under and the
            ' runtime identifier written into the manifest.
            Dim arch = If(RuntimeInformation.ProcessArchitecture = Architecture.X64, "x64", "x86")
            Using portal As New UpdatePortal(release, "9.9.9", arch)
                ' This variable points the update check at the local portal, and
                ' SetupTestRoot.Dispose clears it.
                Environment.SetEnvironmentVariable("COST_WPS_SETUP_UPDATE_URL", portal.ManifestUrl)
                Using window = ShowInstallerWindow()
                    ' The offer is declined with No. The installer must still have been
                    ' downloaded, byte-identical to the release, and the window must stay open.
                    Using answers As New ModalAnswerer(window, Sub(dialog) dialog.DialogResult = DialogResult.No)
                        PumpUntil(Function() answers.Seen.Count = 1, "the update offer")
                        Assert.Contains("新版本 9.9.9", answers.Seen(0))
                    End Using
                    Dim downloaded = Path.Combine(root.Root, "Updates", $"ZaojiaToolbox-{arch}-9.9.9.exe")
                    Assert.Equal(File.ReadAllBytes(release), File.ReadAllBytes(downloaded))
                    Assert.True(window.Visible)
                    window.Close()
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>The update API on 127.0.0.1: the manifest and the installer file it names.</summary>
    Private NotInheritable Class UpdatePortal
        Implements IDisposable

        Private ReadOnly _listener As New HttpListener()
        Public ReadOnly Property ManifestUrl As String

        Public Sub New(filePath As String, version As String, architecture As String)
            ' Binding a TcpListener to port 0 makes the OS pick a free port. The probe is then
            ' stopped so that the HttpListener can take that port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim baseUrl = $"http://127.0.0.1:{DirectCast(probe.LocalEndpoint, IPEndPoint).Port}/"
            probe.Stop()
            ManifestUrl = baseUrl & $"api/plugin/update/?host=wps&arch={architecture}"
            ' Doubled braces in the interpolated string produce literal JSON braces. With
            ' architecture "x64" the runtimeIdentifier is "win-x64". The sha256 and size describe
            ' the served file, so a client that checks them against the download finds a match.
            Dim manifest = $"{{""installerVersion"":""{version}"",""downloadUrl"":""{baseUrl}downloads/update.exe"",""sha256"":""{CommandLineJobTests.Sha256Of(filePath)}"",""size"":{New FileInfo(filePath).Length},""runtimeIdentifier"":""win-{architecture}""}}"
            _listener.Prefixes.Add(baseUrl)
            _listener.Start()
            ' This is a background thread, so it never keeps the test process alive. GetContext
            ' blocks until a request arrives.
            Dim server As New Thread(
                Sub()
                    While _listener.IsListening
                        Try
                            Dim context = _listener.GetContext()
                            ' A path ending in update.exe gets the file's bytes. Every other
                            ' request, including the manifest URL with its ignored query, gets the
                            ' JSON.
                            Dim body = If(context.Request.Url.AbsolutePath.EndsWith("update.exe"), File.ReadAllBytes(filePath), Encoding.UTF8.GetBytes(manifest))
                            context.Response.ContentLength64 = body.Length
                            context.Response.OutputStream.Write(body, 0, body.Length)
                            context.Response.Close()
                        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                        End Try
                    End While
                End Sub) With {.IsBackground = True}
            server.Start()
        End Sub

        ''' <summary>
        ''' Closing the listener stops it, which ends the server thread's loop as described above.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class
End Class
