Namespace 帮助中心.检查更新

    ''' <summary>
    ''' 检查更新窗口：打开后向门户查询新版本；有新版本时“立即更新”下载安装程序（校验 SHA-256）后启动它。
    ''' 结果显示在窗口内，不另弹消息框。
    ''' </summary>
    Friend Class CheckUpdateDialog

        ''' <summary>
        ''' The service calls run synchronously on the UI thread. Each action disables the update
        ''' button, shows a progress text and a wait cursor, and calls Refresh so that state is
        ''' painted before the blocking call. Every result goes through ShowResult, whether it comes
        ''' from checking, preparing or starting the installer, and ShowResult alone decides whether
        ''' the update button is enabled again.
        ''' </summary>
        Private ReadOnly _service As AddInUpdateService
        Private _lastResult As AddInUpdateCheckResult

        Public Sub New()
            InitializeComponent()
            WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "检查更新", New Size(520, 340), New Size(460, 300), Nothing, False, False)

            _service = New AddInUpdateService()
            lblCurrentVersion.Text = "当前版本：" & _service.GetCurrentVersion().ToString()
            lblAvailableVersion.Text = "最新版本：—"
            lblMessage.Text = "正在检查更新…"
            btnUpdate.Enabled = False
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' Paints the window before the blocking check; without it the window would stay
            ' unpainted until the check returns.
            Me.Refresh()
            CheckNow()
        End Sub

        Private Sub CheckNow()
            btnUpdate.Enabled = False
            lblMessage.Text = "正在检查更新…"
            Me.Cursor = Cursors.WaitCursor
            Try
                ShowResult(_service.CheckForUpdate())
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Sub

        Private Sub ShowResult(result As AddInUpdateCheckResult)
            _lastResult = result
            ' A null result leaves the labels and the disabled button as the caller last set them.
            If result Is Nothing Then Return

            If result.AvailableVersion IsNot Nothing Then
                lblAvailableVersion.Text = "最新版本：" & result.AvailableVersion.ToString()
            End If
            lblMessage.Text = If(result.Message, "")
            lblMessage.ForeColor = If(result.State = AddInUpdateState.Failed, Color.FromArgb(192, 0, 0), Color.FromArgb(50, 50, 50))
            ' Notes from an earlier result stay when a later result has none.
            If Not String.IsNullOrWhiteSpace(result.ReleaseNotes) Then
                txtReleaseNotes.Text = result.ReleaseNotes
            End If
            btnUpdate.Enabled = result.HasUpdate
        End Sub

        Private Sub btnUpdate_Click(sender As Object, e As EventArgs)
            btnUpdate.Enabled = False
            lblMessage.Text = "正在下载安装程序…"
            Me.Cursor = Cursors.WaitCursor
            Try
                Me.Refresh()
                Dim prepared = _service.PrepareUpdate()
                ShowResult(prepared)
                If prepared IsNot Nothing AndAlso prepared.State = AddInUpdateState.InstallerReady Then
                    ' Runs only after PrepareUpdate reports InstallerReady. Its result replaces
                    ' the preparation message, so the window ends on the outcome of starting the
                    ' installer.
                    ShowResult(_service.StartInstaller(prepared))
                End If
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Sub

        Private Sub btnCheck_Click(sender As Object, e As EventArgs)
            CheckNow()
        End Sub

        Private Sub btnOpenPortal_Click(sender As Object, e As EventArgs)
            Try
                Process.Start(New ProcessStartInfo(AddInUpdateService.PortalReleaseUrl) With {.UseShellExecute = True})
            Catch ex As Exception
                ' A failure to open the release page is reported in the message label only.
                lblMessage.Text = "无法打开下载中心：" & ex.Message
            End Try
        End Sub

        Private Sub btnClose_Click(sender As Object, e As EventArgs)
            Me.Close()
        End Sub

    End Class

End Namespace
