Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports Cost.帮助中心.检查更新

Namespace ShellTests

''' <summary>
''' 检查更新 against the portal stand-in, which offers the installers in a releases folder; the
''' add-in reaches it through COST_UPDATE_API_URL.
''' </summary>
Public Class CheckUpdateTests

    <Fact>
    Public Sub FindsNewerVersionDownloadsItWithHashCheckedThenSaysWhenThereIsNone()
        ShellHost.App()
        Dim releases = ShellHost.ReleasesFolder
        For Each oldFile In Directory.GetFiles(releases)
            File.Delete(oldFile)
        Next
        ' The variable is set before the update service is created and cleared in Finally.
        Environment.SetEnvironmentVariable("COST_UPDATE_API_URL", ShellHost.PortalBaseUrl() & "/api/plugin/update/")
        Try
            Dim current = New AddInUpdateService().GetCurrentVersion()
            Dim newer = New Version(current.Major, current.Minor + 1, 0, 0)
            Dim installer = Path.Combine(releases, "CostSetup-" & newer.ToString() & ".exe")
            ' Arbitrary non-empty bytes let the downloaded copy be compared with the original byte
            ' for byte.
            File.WriteAllBytes(installer, Enumerable.Range(0, 4096).Select(Function(i) CByte(i Mod 251)).ToArray())
            ' The .txt with the installer's base name holds the release notes, and its two lines
            ' become the text box's two lines.
            File.WriteAllText(Path.ChangeExtension(installer, ".txt"), "修复一" & vbCrLf & "修复二")
            Dim downloaded = Path.Combine(Path.GetTempPath(), "TorveMexTools", "Updates", newer.ToString(), "CostSetup-" & newer.ToString() & ".exe")
            ' Any copy left from an earlier run is removed, so File.Exists afterwards shows this
            ' run downloaded it.
            If File.Exists(downloaded) Then File.Delete(downloaded)

            Using dialog As New CheckUpdateDialog()
                ShellHost.Call(dialog, "CheckNow")
                Assert.Equal("最新版本：" & newer.ToString(), ShellHost.Field(Of Label)(dialog, "lblAvailableVersion").Text)
                Assert.True(ShellHost.Field(Of Button)(dialog, "btnUpdate").Enabled)
                Assert.Equal({"修复一", "修复二"}, ShellHost.Field(Of TextBox)(dialog, "txtReleaseNotes").Lines)

                ShellHost.Click(dialog, "btnUpdate_Click")
                Assert.True(File.Exists(downloaded))
                Assert.Equal(File.ReadAllBytes(installer), File.ReadAllBytes(downloaded))

                ' Only the current version is left on the portal.
                File.Move(installer, Path.Combine(releases, "CostSetup-" & current.ToString() & ".exe"))
                ShellHost.Click(dialog, "btnCheck_Click")
                Assert.Equal("当前已是最新版本。", ShellHost.Field(Of Label)(dialog, "lblMessage").Text)
                Assert.False(ShellHost.Field(Of Button)(dialog, "btnUpdate").Enabled)
            End Using
        Finally
            Environment.SetEnvironmentVariable("COST_UPDATE_API_URL", Nothing)
        End Try
    End Sub
End Class
End Namespace
