Imports System.Windows.Forms
Imports Cost

Namespace ShellTests

''' <summary>
''' The licence gate and its dialog against the portal stand-in, which refuses every activation.
''' The add-in's settings folder points at a new temp folder whose LicenseActivation.config names
''' the stand-in as PortalBaseUrl.
''' </summary>
Public Class LicenseActivationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test. The data-folder override in force before the test
    ''' is kept here for Dispose to put back.
    ''' </summary>
    Private ReadOnly _previousFolder As Object

    Public Sub New()
        ShellHost.App()
        Dim folder = ShellHost.NewFolder("licence")
        File.WriteAllText(Path.Combine(folder, "LicenseActivation.config"), "PortalBaseUrl=" & ShellHost.PortalBaseUrl() & Environment.NewLine)
        _previousFolder = ShellHost.GetShared(Of Object)("AppDataSqliteDatabase", "DataFolderPathOverride")
        ShellHost.SetShared("AppDataSqliteDatabase", "DataFolderPathOverride", folder)
        ' The settings are read once per process; read them again from the new folder.
        ShellHost.SetShared("LicenseActivationService", "_loaded", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' _loaded is cleared again so the next read takes the settings from the restored folder.
        ShellHost.SetShared("AppDataSqliteDatabase", "DataFolderPathOverride", _previousFolder)
        ShellHost.SetShared("LicenseActivationService", "_loaded", False)
    End Sub

    <Fact>
    Public Sub FeatureGateOpensActivationDialogAndPortalRefusesTheCode()
        Dim dialogMessage As String = Nothing
        Dim gateResult As Boolean
        ' The answerer handles only LicenseActivationDialog and returns False for other forms. It
        ' enters a code, clicks 激活, keeps the message and cancels the dialog.
        Using closer As New ModalAnswerer(Function(f)
                                            If TypeOf f IsNot LicenseActivationDialog Then Return False
                                            ShellHost.Field(Of TextBox)(f, "txtActivationCode").Text = "ABCD-1234"
                                            ShellHost.Click(f, "btnActivate_Click")
                                            dialogMessage = ShellHost.Field(Of Label)(f, "lblMessage").Text
                                            f.DialogResult = DialogResult.Cancel
                                            Return True
                                        End Function)
            ' The gate shows a message naming the feature. After the dialog is cancelled it
            ' returns False.
            gateResult = LicenseActivationService.EnsureActivatedForFeature("一键 Round")
            Assert.Contains(closer.Messages, Function(m) m.Contains("一键 Round"))
        End Using

        Assert.False(gateResult)
        Assert.Equal("本地门户替身不签发授权，激活被拒绝。", dialogMessage)
        Assert.False(LicenseActivationService.GetStatus().IsActivated)
    End Sub

    <Fact>
    Public Sub DialogShowsMachineCodeAndAsksForACodeBeforeCallingThePortal()
        Using dialog As New LicenseActivationDialog()
            ' The machine code is four groups of six upper-case hex digits joined by hyphens.
            Assert.Equal(LicenseActivationService.GetMachineCode(), ShellHost.Field(Of TextBox)(dialog, "txtMachineCode").Text)
            Assert.Matches("^[0-9A-F]{6}(-[0-9A-F]{6}){3}$", LicenseActivationService.GetMachineCode())

            ' A code of only spaces is rejected with 请输入激活码 before the portal is called.
            ShellHost.Field(Of TextBox)(dialog, "txtActivationCode").Text = "   "
            ShellHost.Click(dialog, "btnActivate_Click")
            Assert.Equal("请输入激活码。", ShellHost.Field(Of Label)(dialog, "lblMessage").Text)

            ShellHost.Field(Of TextBox)(dialog, "txtLicensee").Text = "测试单位"
            ShellHost.Field(Of TextBox)(dialog, "txtContact").Text = "13800000000"
            ShellHost.Click(dialog, "btnSubmitRequest_Click")
            Assert.Equal("本地门户替身不受理激活申请。", ShellHost.Field(Of Label)(dialog, "lblMessage").Text)
        End Using
    End Sub
End Class
End Namespace
