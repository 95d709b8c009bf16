' Runs a Windows Forms setup tool that reads command-line switches and takes one of three paths:
' applying an update, running a headless command, or opening the interactive installer window. The
' update path runs first and takes no lock. Every other mode first takes a named mutex, so only
' one copy proceeds per user session, or per test install in test mode. The exit code reports the
' outcome: 0 for success, 1 for failure, 2 for a failed layout check and 3 when another instance
' holds the mutex.
Imports Cost
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Namespace CostWpsSetup
Module Program
    <STAThread>
    Public Sub Main(args As String())
        ' CatchException sends UI-thread exceptions to the ThreadException handler below instead
        ' of the default crash dialog, so each one is logged and shown as a mapped user message.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(sender, eventArgs)
            WriteStartupError(eventArgs.Exception)
            MessageBox.Show(UserMessageMapper.ToPublicError(eventArgs.Exception), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim options = CommandLineOptions.Parse(args)
        Dim paths = SetupPaths.CreateFromEnvironment()
        Dim setupService As New InstallationService(paths)
        Dim shortcutService As New DesktopShortcutService(paths)
        Dim updateService As New OnlineUpdateService(paths)

        ' The update path returns before the mutex section, so it never waits on or blocks another
        ' instance. Any failure is recorded and turned into exit code 1 rather than escaping Main.
        If options.Mode = CommandMode.ApplyUpdate Then
            Try
                updateService.ApplyCurrentExecutableAsync(options.WaitProcessId, options.ExpectedSha256, CancellationToken.None).GetAwaiter().GetResult()
                Environment.ExitCode = 0
            Catch ex As Exception
                setupService.RecordSupportError(ex)
                Environment.ExitCode = 1
            End Try
            Return
        End If

        ' The Local\ prefix scopes the mutex name to the current session, so different logged-on
        ' sessions do not see each other.
        Dim environmentMutexName = "Local\ZaojiaToolbox.EnvironmentManager"
        If paths.IsTestMode Then
            Dim testInstallIdentity = Environment.GetEnvironmentVariable("COST_WPS_SETUP_TEST_ID")
            If String.IsNullOrWhiteSpace(testInstallIdentity) Then
                testInstallIdentity = paths.InstallRoot
            End If

            ' The identity comes from the environment variable, or from the install root when that
            ' is blank. Its SHA-256 becomes 16 hex characters, so separate test installs get
            ' distinct mutex names and do not block one another.
            Dim testInstallHash = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(testInstallIdentity))).Replace("-", "").Substring(0, 16)

            environmentMutexName = environmentMutexName & ".Test." & testInstallHash
        End If

        Dim environmentCreatedNew As Boolean
        ' The mutex is requested as initially owned, and the Using block lasts until Main
        ' finishes. The lock therefore covers the whole installer window run or headless command.
        Using New Mutex(True, environmentMutexName, environmentCreatedNew)
            If Not environmentCreatedNew Then
                ' Only interactive launches explain the conflict in a dialog. Headless commands
                ' exit with code 3 and show nothing.
                If options.Mode = CommandMode.Interactive Then
                    MessageBox.Show("造价工具箱已在运行，请先关闭已有窗口后重试。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Environment.ExitCode = 3
                Return
            End If

            If options.Mode <> CommandMode.Interactive Then
                Environment.ExitCode = CommandRunner.RunAsync(setupService, shortcutService, options).GetAwaiter().GetResult()
                Return
            End If

            Try
                Try
                    ' A failure to create the shortcut is logged but not fatal, so the installer
                    ' window still opens.
                    shortcutService.EnsureShortcut()
                Catch ex As Exception
                    setupService.RecordSupportError(ex)
                End Try

                Application.Run(New InstallerForm(setupService, updateService))
            Catch ex As Exception
                WriteStartupError(ex)
                MessageBox.Show("程序未能正常启动，请联系技术支持。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Environment.ExitCode = 1
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes to a fixed support.log under local application data without going through any
    ''' service. Every error is swallowed, so reporting a failure can never raise a second
    ''' exception.
    ''' </summary>
    Private Sub WriteStartupError(exception As Exception)
        Try
            Dim logDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cost")
            Directory.CreateDirectory(logDirectory)
            File.AppendAllText(Path.Combine(logDirectory, "support.log"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} FATAL {exception}{Environment.NewLine}")
        Catch
        End Try
    End Sub
End Module

Friend NotInheritable Class CommandLineOptions
    Public Property Mode As CommandMode = CommandMode.Interactive
    Public Property OutputPath As String = String.Empty
    Public Property WaitProcessId As Integer
    Public Property ExpectedSha256 As String = String.Empty

    Public Shared Function Parse(args As String()) As CommandLineOptions
        Dim options As New CommandLineOptions()

        ' Switches are matched case-insensitively and unknown arguments are ignored. Mode switches
        ' overwrite each other, so "--install --uninstall" yields Uninstall.
        For index = 0 To args.Length - 1
            Dim argument = args(index).ToLowerInvariant()

            Select Case argument
                Case "--install", "--repair"
                    options.Mode = CommandMode.Install
                Case "--uninstall"
                    options.Mode = CommandMode.Uninstall
                Case "--diagnose"
                    options.Mode = CommandMode.Diagnose
                Case "--layout-check"
                    options.Mode = CommandMode.LayoutCheck
                Case "--render-preview"
                    options.Mode = CommandMode.RenderPreview
                Case "--create-shortcut"
                    options.Mode = CommandMode.CreateShortcut
                Case "--apply-update"
                    options.Mode = CommandMode.ApplyUpdate
                Case "--wait-pid"
                    ' A value switch takes the next argument only if one exists. For "--wait-pid
                    ' abc", TryParse fails and WaitProcessId becomes 0.
                    If index + 1 < args.Length Then
                        index += 1
                        Integer.TryParse(args(index), options.WaitProcessId)
                    End If
                Case "--sha256"
                    If index + 1 < args.Length Then
                        index += 1
                        options.ExpectedSha256 = args(index)
                    End If
                Case "--output"
                    If index + 1 < args.Length Then
                        index += 1
                        options.OutputPath = args(index)
                    End If
            End Select
        Next

        Return options
    End Function
End Class

Friend Module CommandRunner
    ''' <summary>
    ''' Maps the parsed mode to one service call. Interactive has no case here and falls through to
    ''' 0. The result is 0 on success, 2 when the layout check fails, and 1 on any exception.
    ''' </summary>
    Public Async Function RunAsync(service As InstallationService, shortcutService As DesktopShortcutService, options As CommandLineOptions) As Task(Of Integer)
        Try
            Select Case options.Mode
                Case CommandMode.Uninstall
                    Await service.UninstallAsync(CancellationToken.None)
                Case CommandMode.Diagnose
                    Dim report = service.CreateDiagnosticReport()
                    Dim outputPath = options.OutputPath
                    If String.IsNullOrWhiteSpace(outputPath) Then
                        ' Without --output, the report goes to a fixed file name in the current
                        ' working directory, replacing any existing file.
                        outputPath = Path.Combine(Environment.CurrentDirectory, "Cost-diagnostics.json")
                    End If

                    File.WriteAllText(outputPath, report)
                Case CommandMode.LayoutCheck
                    Dim outputPath = options.OutputPath
                    If String.IsNullOrWhiteSpace(outputPath) Then
                        outputPath = Path.Combine(Environment.CurrentDirectory, "Cost-layout-report.json")
                    End If

                    If Not CommercialLayoutVerifier.Verify(service, outputPath) Then
                        Return 2
                    End If
                Case CommandMode.RenderPreview
                    Dim outputPath = options.OutputPath
                    If String.IsNullOrWhiteSpace(outputPath) Then
                        outputPath = Path.Combine(Environment.CurrentDirectory, "Cost-ui-preview")
                    End If

                    CommercialLayoutVerifier.RenderPreviews(service, outputPath)
                Case CommandMode.CreateShortcut
                    shortcutService.EnsureShortcut()
                    If Not String.IsNullOrWhiteSpace(options.OutputPath) Then
                        ' The output file gets exactly two lines: the shortcut path first, then
                        ' the target path.
                        File.WriteAllLines(options.OutputPath, New String() {shortcutService.ShortcutPath, shortcutService.TargetPath})
                    End If
                Case CommandMode.Install
                    Await service.InstallAsync(True, CancellationToken.None)
            End Select

            Return 0
        Catch ex As Exception
            ' When an output path was given, the error text is written there instead of showing a
            ' dialog, so a headless caller can read it. If that write fails, the error goes to the
            ' support log instead.
            If Not String.IsNullOrWhiteSpace(options.OutputPath) Then
                Try
                    File.WriteAllText(options.OutputPath, ex.ToString())
                Catch
                    service.RecordSupportError(ex)
                End Try
            Else
                service.RecordSupportError(ex)
                MessageBox.Show(UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            Return 1
        End Try
    End Function
End Module
End Namespace
