' The setup program's command-line jobs, each run as "mono App.exe --job" in its own test root.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Microsoft.Win32

''' <summary>
''' Each test creates its own SetupTestRoot. Its constructor points the program's test-root and
''' test-id environment variables at a fresh temp directory and registry prefix, and its Dispose
''' deletes both. So every file and key asserted here lives under root.Root and
''' Software\CostSetup\Tests\{Id}, and no two tests share them.
''' </summary>
Public Class CommandLineJobTests
    ''' <summary>
    ''' These are the files the install job must extract into Addin. The install test checks each
    ''' one and passes the file name as the failure message, so a failure names the missing file.
    ''' </summary>
    Private Shared ReadOnly PayloadFiles As String() = {"Cost.vsto", "Cost.dll", "Cost.dll.manifest", "Office.dll", "Microsoft.Office.Interop.Excel.dll", "System.Data.SQLite.dll", "libe_sqlite3.so", "Microsoft.Web.WebView2.WinForms.dll"}

    <Fact>
    Public Sub Install_ExtractsPayloadAndRegistersAddin()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "install.txt")
            ' Every job runs out of process under mono through RunSetup and is judged by its exit
            ' code, 0 meaning success. Run kills the process and throws a TimeoutException after
            ' 180 seconds.
            Assert.Equal(0, root.RunSetup("--install", "--output", report))

            For Each fileName In PayloadFiles
                Assert.True(File.Exists(Path.Combine(root.Root, "Addin", fileName)), fileName)
            Next
            Dim manifestUri = New Uri(Path.Combine(root.Root, "Addin", "Cost.vsto")).AbsoluteUri
            Using addin = root.OpenKey("Microsoft\Office\Excel\Addins\Cost")
                Assert.Equal(manifestUri & "|vstolocal", CStr(addin.GetValue("Manifest")))
                Assert.Equal(3, CInt(addin.GetValue("LoadBehavior")))
            End Using
            ' The spreadsheet program's whitelist key must list the add-in as a value name; only
            ' the name is checked, not its data.
            Using whitelist = root.OpenKey("Kingsoft\Office\ET\AddinsWL")
                Assert.Contains("Cost", whitelist.GetValueNames())
            End Using
            Using trust = root.OpenKey("Microsoft\VSTO\Security\Inclusion\{4FD9C611-5480-4F34-BD6C-EBB627465F70}")
                Assert.Equal(manifestUri, CStr(trust.GetValue("Url")))
                ' The public key is stored as an RSAKeyValue XML string, and only its opening tags
                ' are checked.
                Assert.StartsWith("<RSAKeyValue><Modulus>", CStr(trust.GetValue("PublicKey")))
            End Using
            Using uninstall = root.OpenKey("Uninstall\Cost")
                ' The uninstall entry's command must end with the --uninstall switch, which is the
                ' job tested further down.
                Assert.EndsWith(" --uninstall", CStr(uninstall.GetValue("UninstallString")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Install_DisablesAConflictingRegistrationThatCameBack()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "install.txt")
            ' The conflicting registration is recreated before each of two installs. The second
            ' install must therefore remove it again rather than rely on cleanup done the first
            ' time.
            For pass = 1 To 2
                ' RegistryKeyPath puts the key under this test's own prefix, the same place
                ' OpenKey reads from in the assertions.
                Using conflict = Registry.CurrentUser.CreateSubKey(root.RegistryKeyPath("Microsoft\Office\Excel\Addins\OldCost"))
                    conflict.SetValue("FriendlyName", "表格造价工具箱")
                    conflict.SetValue("Manifest", "file:///opt/old/Cost.vsto|vstolocal")
                End Using
                Assert.Equal(0, root.RunSetup("--install", "--output", report))
                ' OpenKey returns Nothing when the subkey is absent, so Assert.Null proves the key
                ' was deleted, not merely emptied.
                Assert.Null(root.OpenKey("Microsoft\Office\Excel\Addins\OldCost"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Repair_RestoresRemovedFileAndWhitelist()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "repair.txt")
            Assert.Equal(0, root.RunSetup("--install", "--output", report))
            File.Delete(Path.Combine(root.Root, "Addin", "Cost.dll"))
            ' This removes the whole subtree that holds the whitelist key. DeleteSubKeyTree throws
            ' when the subtree is missing, so this call also confirms that the install wrote it.
            Registry.CurrentUser.DeleteSubKeyTree(root.RegistryKeyPath("Kingsoft"))

            ' Repair must restore both the deleted file and the whitelist entry on its own,
            ' without another install.
            Assert.Equal(0, root.RunSetup("--repair", "--output", report))

            Assert.True(File.Exists(Path.Combine(root.Root, "Addin", "Cost.dll")))
            Using whitelist = root.OpenKey("Kingsoft\Office\ET\AddinsWL")
                Assert.Contains("Cost", whitelist.GetValueNames())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Diagnose_WritesStatusReport()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "diagnostics.json")
            ' The install runs first so the report can show an installed, registered and
            ' whitelisted add-in. The diagnose run then overwrites the same output file with JSON.
            Assert.Equal(0, root.RunSetup("--install", "--output", report))
            Assert.Equal(0, root.RunSetup("--diagnose", "--output", report))

            Using document = JsonDocument.Parse(File.ReadAllText(report))
                Dim status = document.RootElement.GetProperty("Environment")
                ' IsTestMode is read from the root object; the other flags are read from its
                ' Environment object.
                Assert.True(document.RootElement.GetProperty("IsTestMode").GetBoolean())
                ' WpsPath must equal the script path that SetupTestRoot wrote. IsWpsRunning is
                ' expected to be false because nothing in this test starts that script.
                Assert.Equal(root.WpsPath, status.GetProperty("WpsPath").GetString())
                Assert.True(status.GetProperty("IsPluginInstalled").GetBoolean())
                Assert.True(status.GetProperty("IsOfficeRegistrationValid").GetBoolean())
                Assert.True(status.GetProperty("IsWpsWhitelisted").GetBoolean())
                Assert.False(status.GetProperty("IsWpsRunning").GetBoolean())
                Assert.Equal(0, status.GetProperty("AddinConflicts").GetArrayLength())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Diagnose_WithAnUnwritableOutputExits1()
        Using root As New SetupTestRoot()
            ' The parent directory "missing" is never created, so writing the report must fail.
            ' The job has to turn that failure into exit code 1 and write the exception's type
            ' name to setup.log under the test root.
            Dim report = Path.Combine(root.Root, "missing", "diagnostics.json")
            Assert.Equal(1, root.RunSetup("--diagnose", "--output", report))
            Assert.Contains("DirectoryNotFoundException", File.ReadAllText(Path.Combine(root.Root, "setup.log")))
        End Using
    End Sub

    <Fact>
    Public Sub LayoutCheck_ReportsEveryWindowSize()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "layout.json")
            Dim exitCode = root.RunSetup("--layout-check", "--output", report)

            Using document = JsonDocument.Parse(File.ReadAllText(report))
                Dim passed = document.RootElement.GetProperty("Passed").GetBoolean()
                ' The exit code must be 0 when the report says Passed and 2 otherwise, so the test
                ' holds whichever way the layout check comes out.
                Assert.Equal(If(passed, 0, 2), exitCode)
                Dim results = document.RootElement.GetProperty("Results").EnumerateArray().ToList()
                ' Ten results are expected. Indices 6 and 9 are identified by their dialog titles,
                ' and Skip(6) below leaves the four results at indices 6 through 9.
                Assert.Equal(10, results.Count)
                Assert.Equal("关闭正在运行的表格", results(6).GetProperty("WindowTitle").GetString())
                Assert.Equal("准备运行环境", results(9).GetProperty("WindowTitle").GetString())
                ' The dialogs have no hidden buttons, so they have nothing to report.
                For Each dialogResult In results.Skip(6)
                    Assert.Equal(0, dialogResult.GetProperty("Issues").GetArrayLength())
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RenderPreview_WritesPicturesOfTheWindows()
        Using root As New SetupTestRoot()
            Dim previewDirectory = Path.Combine(root.Root, "preview")
            ' Here --output names a directory, and the job writes one PNG per view into it.
            Assert.Equal(0, root.RunSetup("--render-preview", "--output", previewDirectory))

            For Each fileName In {"main-window.png", "compact-window.png", "cad-placeholder.png", "compact-cad.png", "spreadsheet-dialog.png", "environment-dialog.png"}
                Assert.True(File.Exists(Path.Combine(previewDirectory, fileName)), fileName)
            Next
            ' The picture shows the window's controls, not only its background.
            Using picture As New Bitmap(Path.Combine(previewDirectory, "main-window.png"))
                Assert.Equal(New Size(1100, 680), picture.Size)
                Dim colours As New HashSet(Of Integer)()
                ' Sampling every fourth pixel in both directions reads 275 × 170 = 46,750 pixels
                ' of the 1100 × 680 picture. More than five distinct ARGB values among them counts
                ' as a drawn window.
                For x = 0 To picture.Width - 1 Step 4
                    For y = 0 To picture.Height - 1 Step 4
                        colours.Add(picture.GetPixel(x, y).ToArgb())
                    Next
                Next
                Assert.True(colours.Count > 5, "the preview is blank")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CreateShortcut_CopiesManagerAndWritesShortcut()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "shortcut.txt")
            Assert.Equal(0, root.RunSetup("--create-shortcut", "--output", report))

            ' The manager goes into the test root and the shortcut into its Desktop folder, both
            ' under the same base name.
            Dim managerPath = Path.Combine(root.Root, "造价工具箱.exe")
            Dim shortcutPath = Path.Combine(root.Root, "Desktop", "造价工具箱.lnk")
            ' The report must contain exactly two lines: the shortcut path first, then the manager
            ' path.
            Assert.Equal({shortcutPath, managerPath}, File.ReadAllLines(report))
            ' The manager must be a byte-for-byte copy of the App.exe that sits beside the test
            ' assembly.
            Assert.Equal(File.ReadAllBytes(Path.Combine(SetupTestRoot.AppDirectory, "App.exe")), File.ReadAllBytes(managerPath))
            ' The shortcut file is read as text lines, and one of them must be exactly
            ' "TargetPath=" followed by the manager's path.
            Assert.Contains("TargetPath=" & managerPath, File.ReadAllLines(shortcutPath))
        End Using
    End Sub

    <Fact>
    Public Sub Uninstall_RemovesFilesAndKeys()
        Using root As New SetupTestRoot()
            Dim report = Path.Combine(root.Root, "uninstall.txt")
            ' Install and shortcut creation run first so that every artefact checked below exists
            ' before the uninstall. Each run overwrites the same report file.
            Assert.Equal(0, root.RunSetup("--install", "--output", report))
            Assert.Equal(0, root.RunSetup("--create-shortcut", "--output", report))

            Assert.Equal(0, root.RunSetup("--uninstall", "--output", report))

            Assert.False(Directory.Exists(Path.Combine(root.Root, "Addin")))
            Assert.False(File.Exists(Path.Combine(root.Root, "install-state.json")))
            Assert.False(File.Exists(Path.Combine(root.Root, "Desktop", "造价工具箱.lnk")))
            Assert.False(File.Exists(Path.Combine(root.Root, "造价工具箱.exe")))
            Assert.Null(root.OpenKey("Microsoft\Office\Excel\Addins\Cost"))
            Assert.Null(root.OpenKey("Microsoft\VSTO\Security\Inclusion\{4FD9C611-5480-4F34-BD6C-EBB627465F70}"))
            Assert.Null(root.OpenKey("Uninstall\Cost"))
            ' The whitelist key itself must survive, because OpenKey would return Nothing and
            ' GetValueNames would then throw. Only the add-in's value must be gone from it.
            Using whitelist = root.OpenKey("Kingsoft\Office\ET\AddinsWL")
                Assert.DoesNotContain("Cost", whitelist.GetValueNames())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The downloaded update (App.exe alone, in Updates\) waits for the old manager to end, then
    ''' puts itself in the manager's place, makes the shortcut and starts the new manager.
    ''' </summary>
    <Fact>
    Public Sub ApplyUpdate_ReplacesManagerWithVerifiedUpdate()
        Using root As New SetupTestRoot()
            ' PrepareUpdate copies App.exe into Updates, so the file being applied is the same
            ' program that runs the --apply-update job.
            Dim updatePath = PrepareUpdate(root)
            Dim managerPath = Path.Combine(root.Root, "造价工具箱.exe")
            File.WriteAllText(managerPath, "old manager")

            ' A process that sleeps for one second supplies the pid passed with --wait-pid.
            ' UseShellExecute False starts it directly.
            Using oldManager = Process.Start(New ProcessStartInfo("sleep", "1") With {.UseShellExecute = False})
                ' Run executes the update file itself rather than RunSetup's App.exe, and passes
                ' the file's real SHA-256. HasExited being true afterwards shows the job returned
                ' only after that pid had ended.
                Assert.Equal(0, SetupTestRoot.Run(updatePath, "--apply-update", "--wait-pid", oldManager.Id.ToString(), "--sha256", Sha256Of(updatePath)))
                Assert.True(oldManager.HasExited)
            End Using

            ' The manager file was seeded with text, and it must now hold exactly the update's
            ' bytes.
            Assert.Equal(File.ReadAllBytes(updatePath), File.ReadAllBytes(managerPath))
            Assert.True(File.Exists(Path.Combine(root.Root, "Desktop", "造价工具箱.lnk")))
            ' The new manager opens its window and stays; the test ends it.
            PumpUntil(Function() SetupTestRoot.FindProcess(managerPath) IsNot Nothing, "the new manager")
            SetupTestRoot.FindProcess(managerPath).Kill()
        End Using
    End Sub

    <Fact>
    Public Sub ApplyUpdate_WithWrongHashLeavesManagerAndExits1()
        Using root As New SetupTestRoot()
            Dim updatePath = PrepareUpdate(root)
            Dim managerPath = Path.Combine(root.Root, "造价工具箱.exe")
            File.WriteAllText(managerPath, "old manager")

            ' Per the test's name, the digest is wrong. The job must exit 1, leave the seeded
            ' manager text untouched and log InvalidDataException in setup.log.
            Assert.Equal(1, SetupTestRoot.Run(updatePath, "--apply-update", "--wait-pid", "0", "--sha256", New String("0"c, 64)))

            Assert.Equal("old manager", File.ReadAllText(managerPath))
            Assert.Contains("InvalidDataException", File.ReadAllText(Path.Combine(root.Root, "setup.log")))
        End Using
    End Sub

    ''' <summary>
    ''' Copies the built App.exe into root\Updates under a fixed x64 file name and returns the
    ''' copy's path. File.Copy throws if that file already exists, so this is called once per root.
    ''' </summary>
    Private Shared Function PrepareUpdate(root As SetupTestRoot) As String
        Dim updateDirectory = Path.Combine(root.Root, "Updates")
        Directory.CreateDirectory(updateDirectory)
        Dim updatePath = Path.Combine(updateDirectory, "ZaojiaToolbox-x64-9.9.9.exe")
        File.Copy(Path.Combine(SetupTestRoot.AppDirectory, "App.exe"), updatePath)
        Return updatePath
    End Function

    ''' <summary>
    ''' Returns the hex SHA-256 of the whole file. BitConverter.ToString yields uppercase byte pairs
    ''' joined by dashes, and removing the dashes leaves 64 characters. The update portal in
    ''' WindowJobTests also uses this to fill its manifest's sha256.
    ''' </summary>
    Friend Shared Function Sha256Of(filePath As String) As String
        Using hasher = SHA256.Create()
            Return BitConverter.ToString(hasher.ComputeHash(File.ReadAllBytes(filePath))).Replace("-", "")
        End Using
    End Function
End Class
