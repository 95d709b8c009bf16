''' <summary>
''' 一机一码激活窗口：显示本机机器码和授权状态，可输入激活码激活，或提交激活申请。
''' 结果消息显示在窗口内，不另弹消息框。
''' </summary>
Friend Class LicenseActivationDialog

    ''' <summary>
    ''' The constructor fills every field from locally stored values only. The server sync is left
    ''' to OnShown, so the window can appear before any network call is made.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "一机一码激活", New Size(560, 400), New Size(480, 360), Nothing, False, True)

        txtMachineCode.Text = LicenseActivationService.GetMachineCode()
        txtActivationCode.Text = LicenseActivationService.GetSavedActivationCode()
        ShowStatus(LicenseActivationService.GetStatus())
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Refresh paints the window before SyncStatus blocks the UI thread. Without it, the user
        ' would wait on an unpainted window.
        Me.Refresh()
        SyncStatus()
    End Sub

    ''' <summary>
    ''' 打开时与服务器同步一次授权状态；本地没有令牌时不联网。
    ''' </summary>
    Private Sub SyncStatus()
        ' The result starts as Nothing. When the sync throws, only the exception text is shown,
        ' and the status label is still re-read afterwards.
        Dim result As LicenseApiResult = Nothing
        Try
            Me.Cursor = Cursors.WaitCursor
            result = LicenseActivationService.SyncStatusForDialog()
        Catch ex As Exception
            ShowMessage("同步授权状态失败：" & ex.Message, True)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' A Nothing result leaves the message label as it was. The status label below is refreshed
        ' in every case.
        If result IsNot Nothing Then
            ShowMessage(result.Message, Not result.Ok)
        End If
        ShowStatus(LicenseActivationService.GetStatus())
    End Sub

    Private Sub ShowStatus(status As LicenseStatus)
        If status Is Nothing Then
            lblStatus.Text = ""
            Return
        End If

        ' Message may be Nothing. For an activated status, the trimmed licensee goes in full-width
        ' parentheses, e.g. "已激活" plus " ABC " gives "已激活（ABC）". Date.MinValue stands for no
        ' recorded expiry and adds nothing.
        Dim text As String = If(status.Message, "")
        If status.IsActivated Then
            If Not String.IsNullOrWhiteSpace(status.Licensee) Then
                text &= "（" & status.Licensee.Trim() & "）"
            End If
            If status.ExpiresAt <> Date.MinValue Then
                ' ToLocalTime treats a Utc or Unspecified value as UTC and leaves a Local value
                ' unchanged before formatting.
                text &= "，有效期至 " & status.ExpiresAt.ToLocalTime().ToString("yyyy-MM-dd")
            End If
        End If
        lblStatus.Text = text
        ' The colours mirror ShowMessage: green for activated, red otherwise.
        lblStatus.ForeColor = If(status.IsActivated, Color.FromArgb(33, 115, 70), Color.FromArgb(192, 0, 0))
    End Sub

    Private Sub ShowMessage(message As String, isError As Boolean)
        lblMessage.Text = If(message, "")
        lblMessage.ForeColor = If(isError, Color.FromArgb(192, 0, 0), Color.FromArgb(33, 115, 70))
    End Sub

    Private Sub btnCopyMachineCode_Click(sender As Object, e As EventArgs)
        Try
            ' Clipboard.SetText throws on empty text or a busy clipboard. Both cases end in the
            ' error message below.
            Clipboard.SetText(txtMachineCode.Text)
            ShowMessage("机器码已复制。", False)
        Catch ex As Exception
            ShowMessage("复制失败：" & ex.Message, True)
        End Try
    End Sub

    Private Sub btnActivate_Click(sender As Object, e As EventArgs)
        ' Trimming means a code of only spaces is rejected before the service is called.
        Dim activationCode As String = txtActivationCode.Text.Trim()
        If activationCode.Length = 0 Then
            ShowMessage("请输入激活码。", True)
            txtActivationCode.Focus()
            Return
        End If

        ' There is no Catch here: an exception from Activate still propagates, but only after the
        ' cursor has been restored.
        Dim result As LicenseApiResult
        Try
            Me.Cursor = Cursors.WaitCursor
            result = LicenseActivationService.Activate(activationCode, txtLicensee.Text, txtContact.Text)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ShowMessage(result.Message, Not result.Ok)
        ' The status is re-read from the service, so the label shows whatever Activate stored.
        ShowStatus(LicenseActivationService.GetStatus())
    End Sub

    Private Sub btnSubmitRequest_Click(sender As Object, e As EventArgs)
        ' Licensee and contact must both be non-blank, while the note may be empty. The untrimmed
        ' texts are what get passed on.
        If txtLicensee.Text.Trim().Length = 0 OrElse txtContact.Text.Trim().Length = 0 Then
            ShowMessage("提交申请前请填写使用单位/姓名和联系方式。", True)
            Return
        End If

        Dim result As LicenseApiResult
        Try
            Me.Cursor = Cursors.WaitCursor
            result = LicenseActivationService.SubmitActivationRequest(txtLicensee.Text, txtContact.Text, txtNote.Text)
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' A submitted request shows only its message. The status label is not refreshed.
        ShowMessage(result.Message, Not result.Ok)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

End Class
