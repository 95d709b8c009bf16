' Manages one-machine-one-code licensing: it derives a stable machine code from OS and hardware
' identifiers, keeps activation state in a key=value settings file, and exchanges JSON with a
' licensing portal over HTTP POST. Entry points call LoadSettingsIfNeeded first, which builds the
' shared _settings once under SyncRoot; every later write to _settings happens under that lock and
' ends with SaveSettings rewriting the whole file. GetStatus turns the stored fields into a
' LicenseStatus from the last server status, the machine match, expiry and a seven-day offline
' grace window. EnsureActivatedForFeature combines that status with ValidateOnline and the
' activation dialog to gate a feature. Replies are read with regular expressions, and failures
' classed as authoritative (most 4xx responses) can clear or overwrite the local activation.
Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

Friend NotInheritable Class LicenseActivationService
    ''' <summary>
    ''' Picks which of the two base URLs becomes DefaultPortalBaseUrl, which is also the value
    ''' NormalizeBaseUrl falls back to for an unusable URL.
    ''' </summary>
    Private Const UseLocalDevelopmentPortal As Boolean = True
    Private Const LocalDevelopmentPortalBaseUrl As String = "http://localhost:3000"
    Private Const ProductionPortalBaseUrl As String = "https://portal.example"
    Private Const SettingsFileName As String = "LicenseActivation.config"
    ''' <summary>
    ''' Marks a stored value as DPAPI-protected Base64. Values without it are read as plain text on
    ''' load and flagged so the file is rewritten in protected form.
    ''' </summary>
    Private Const ProtectedTokenPrefix As String = "dpapi:"
    ''' <summary>
    ''' Days after LastValidatedAt that a token counts as activated without a successful online
    ''' check; GetStatus adds it to get OfflineValidUntil.
    ''' </summary>
    Private Const OfflineGraceDays As Integer = 7
    ''' <summary>
    ''' Read only by IsOnlineValidationDue: a check is due once at least 24 hours have passed since
    ''' LastValidatedAt.
    ''' </summary>
    Private Const OnlineValidationIntervalHours As Double = 24
    ''' <summary>
    ''' After a failed background validation, QueueBackgroundValidation refuses new attempts until
    ''' this many minutes have passed.
    ''' </summary>
    Private Const FailedOnlineValidationRetryMinutes As Integer = 30
    ''' <summary>
    ''' Used for both Timeout and ReadWriteTimeout in PostJson, so a slow portal makes each phase of
    ''' a request give up after about three seconds.
    ''' </summary>
    Private Const OnlineValidationTimeoutMilliseconds As Integer = 3000

    ''' <summary>
    ''' In-memory mirror of the settings file: each property matches one key=value line written by
    ''' SaveSettings and read back by LoadSettingsIfNeeded. DateTime fields hold UTC, and
    ''' DateTime.MinValue means not set.
    ''' </summary>
    Private NotInheritable Class LicenseSettings
        Public Property PortalBaseUrl As String
        Public Property MachineCode As String
        Public Property ActivationCode As String
        Public Property ActivationToken As String
        Public Property Licensee As String
        Public Property ExpiresAt As DateTime
        Public Property LastValidatedAt As DateTime
        Public Property LastServerStatus As String
        Public Property LastServerMessage As String
    End Class

    ''' <summary>
    ''' Guards loading of _settings, every change to it and the file write that follows.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    ''' <summary>
    ''' Separate from SyncRoot so ClearLocalActivation can call GetMachineCode while already holding
    ''' SyncRoot.
    ''' </summary>
    Private Shared ReadOnly MachineCodeSyncRoot As New Object()
    ''' <summary>
    ''' Guards the two background-validation fields below so only one background check runs at a
    ''' time.
    ''' </summary>
    Private Shared ReadOnly BackgroundValidationSyncRoot As New Object()
    Private Shared ReadOnly DefaultPortalBaseUrl As String = If(UseLocalDevelopmentPortal, LocalDevelopmentPortalBaseUrl, ProductionPortalBaseUrl)
    ''' <summary>
    ''' When False, EnsureActivatedForFeature lets every feature through with no check at all.
    ''' </summary>
    Private Shared _featureActivationEnforcementEnabled As Boolean = True
    ''' <summary>
    ''' Set only after _settings has been fully populated, so the unlocked check at the top of
    ''' LoadSettingsIfNeeded skips loading only once the data is in place.
    ''' </summary>
    Private Shared _loaded As Boolean
    Private Shared _settings As LicenseSettings
    Private Shared _machineCode As String = ""
    Private Shared _machineCodeInitialized As Boolean
    Private Shared _backgroundValidationInProgress As Boolean
    ''' <summary>
    ''' DateTime.MinValue lets a background attempt start at once; after a failure it holds the
    ''' earliest retry time.
    ''' </summary>
    Private Shared _nextBackgroundValidationAttemptUtc As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Computed once per process and cached. The identity string is hashed with SHA-256, rendered
    ''' as 64 upper-case hex digits, and the first 24 are grouped in blocks of six: hex beginning
    ''' 0123456789ABCDEF01234567 gives 012345-6789AB-CDEF01-234567. Any change in the identity parts
    ''' yields a different code.
    ''' </summary>
    Public Shared Function GetMachineCode() As String
        SyncLock MachineCodeSyncRoot
            If _machineCodeInitialized Then
                Return _machineCode
            End If

            Dim identity As String = GetMachineIdentity()

            Using sha As SHA256 = SHA256.Create()
                ' BitConverter.ToString separates bytes with dashes; removing them leaves the
                ' plain 64-character hex string the Substring calls index into.
                Dim hashHex As String = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(identity))).Replace("-", "")
                _machineCode = String.Join("-", hashHex.Substring(0, 6), hashHex.Substring(6, 6), hashHex.Substring(12, 6), hashHex.Substring(18, 6))
            End Using

            _machineCodeInitialized = True
            Return _machineCode
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the token only when the saved machine code matches this computer and GetStatus
    ''' reports activation; in every other case it returns an empty string, never Nothing.
    ''' </summary>
    Friend Shared Function GetActivationTokenForTelemetry() As String
        LoadSettingsIfNeeded()
        If _settings Is Nothing Then
            Return ""
        End If
        If Not String.Equals(_settings.MachineCode, GetMachineCode(), StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        If Not GetStatus().IsActivated Then
            Return ""
        End If
        Return If(_settings.ActivationToken, "").Trim()
    End Function

    ''' <summary>
    ''' Unlike the telemetry getter, this checks only the machine match, not activation, so a code
    ''' survives a cleared or expired activation and can be offered again.
    ''' </summary>
    Public Shared Function GetSavedActivationCode() As String
        LoadSettingsIfNeeded()
        If _settings Is Nothing Then
            Return ""
        End If
        If Not String.Equals(_settings.MachineCode, GetMachineCode(), StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        Return If(_settings.ActivationCode, "").Trim()
    End Function

    ''' <summary>
    ''' Decides the local license state without contacting the server. Checks run in order, and the
    ''' first that applies sets the message and returns: a stored non-active server status, no
    ''' token, token saved for another machine, expiry reached, grace window elapsed. Only when all
    ''' pass is IsActivated set. Example: validated at 10:00 on day 1, the status stays activated
    ''' until 10:00 on day 8 and then reports that online validation is required.
    ''' </summary>
    Public Shared Function GetStatus() As LicenseStatus
        LoadSettingsIfNeeded()

        Dim status As New LicenseStatus()
        status.MachineCode = GetMachineCode()
        status.PortalBaseUrl = _settings.PortalBaseUrl
        status.Licensee = _settings.Licensee
        status.ExpiresAt = _settings.ExpiresAt
        status.LastValidatedAt = _settings.LastValidatedAt
        status.Message = "未激活"
        ' A stored status such as revoked or expired overrides everything below, even a valid
        ' token inside the grace window; empty or "active" leaves the later checks in charge.
        ApplyServerStatus(status, _settings.LastServerStatus, _settings.LastServerMessage)
        If status.ServerStatusApplied Then
            Return status
        End If

        If String.IsNullOrWhiteSpace(_settings.ActivationToken) Then
            Return status
        End If

        If Not String.Equals(_settings.MachineCode, status.MachineCode, StringComparison.OrdinalIgnoreCase) Then
            status.Message = "本地激活信息不属于当前电脑"
            Return status
        End If

        ' Stays MinValue when the token was never validated, and the check below then forces
        ' online validation.
        status.OfflineValidUntil = If(status.LastValidatedAt = DateTime.MinValue, DateTime.MinValue, status.LastValidatedAt.AddDays(OfflineGraceDays))

        ' ExpiresAt of MinValue means the server gave no expiry, so the license never expires
        ' locally.
        If status.ExpiresAt <> DateTime.MinValue AndAlso DateTime.UtcNow >= status.ExpiresAt.ToUniversalTime() Then
            status.Message = "授权已过期"
            Return status
        End If

        If status.LastValidatedAt = DateTime.MinValue OrElse DateTime.UtcNow > status.OfflineValidUntil Then
            status.RequiresOnlineValidation = True
            status.Message = "需要联网校验"
            Return status
        End If

        status.IsActivated = True
        status.Message = "已激活"
        Return status
    End Function

    ''' <summary>
    ''' Returns True when the feature may run. A stale status triggers an online check and then the
    ''' dialog; an activated status still calls ValidateOnline on every use, which can block for the
    ''' request timeout; a stored server status with a token gets one resync. Whenever the dialog is
    ''' shown, the result is re-read from GetStatus after it closes, so activating inside the dialog
    ''' lets the feature run.
    ''' </summary>
    Public Shared Function EnsureActivatedForFeature(featureName As String) As Boolean
        If Not _featureActivationEnforcementEnabled Then
            Return True
        End If

        ' When this returns True, the license check is skipped entirely.
        If InternalMacAuthorizationService.EnsureAuthorizedOrChecked() Then
            Return True
        End If

        Dim status = GetStatus()

        If status.RequiresOnlineValidation Then
            Dim onlineResult = ValidateOnline()
            If onlineResult.Ok Then
                Return True
            End If

            MessageBox.Show(onlineResult.Message, "一机一码认证", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ShowActivationDialog()
            Return GetStatus().IsActivated
        End If

        If status.IsActivated Then
            Dim onlineResult = ValidateOnline()
            If onlineResult.Ok Then
                Return True
            End If

            ' Network errors, 5xx, 408 and 429 are tolerated while the grace window lasts; an
            ' authoritative rejection goes to the dialog even inside the window.
            If Not onlineResult.IsAuthoritativeFailure AndAlso DateTime.UtcNow <= status.OfflineValidUntil Then
                Return True
            End If

            MessageBox.Show(onlineResult.Message, "一机一码认证", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ShowActivationDialog()
            Return GetStatus().IsActivated
        End If

        ' A non-active server status with a token still held gets one online check, in case the
        ' server has since reactivated the license.
        If status.ServerStatusApplied AndAlso Not String.IsNullOrWhiteSpace(_settings.ActivationToken) Then
            Dim syncResult = ValidateOnline()
            If syncResult.Ok Then
                Return True
            End If

            ' ValidateOnline may have rewritten or cleared the settings, so the status is read
            ' again rather than reused.
            status = GetStatus()
            If status.IsActivated Then
                Return True
            End If
        End If

        MessageBox.Show("请先完成一机一码激活后再使用：" & featureName, "一机一码认证", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ShowActivationDialog()
        Return GetStatus().IsActivated
    End Function

    ''' <summary>
    ''' Sends the machine code, trimmed activation code, licensee, contact and app version. On
    ''' success the token, expiry and server status are saved and LastValidatedAt is set to now,
    ''' which starts a fresh grace window; on an authoritative failure with an invalidating code the
    ''' local activation is cleared.
    ''' </summary>
    Public Shared Function Activate(activationCode As String, licensee As String, contact As String) As LicenseApiResult
        LoadSettingsIfNeeded()

        Dim machineCode As String = GetMachineCode()
        Dim payload As String = "{" &
            JsonPair("machineCode", machineCode, True) &
            JsonPair("activationCode", If(activationCode, "").Trim(), False) &
            JsonPair("licensee", If(licensee, "").Trim(), False) &
            JsonPair("contact", If(contact, "").Trim(), False) &
            JsonPair("appVersion", GetAppVersion(), False) &
            "}"

        Dim result = PostJson(BuildApiUrl("/api/plugin/license/activate/"), payload)

        ' A success reply without a token is turned into an authoritative failure, so no
        ' activation without a token is ever stored.
        If result.Ok AndAlso String.IsNullOrWhiteSpace(result.Token) Then
            result.Ok = False
            result.Message = "认证服务器未返回有效令牌"
            result.IsAuthoritativeFailure = True
        End If

        If result.Ok Then
            SyncLock SyncRoot
                _settings.MachineCode = machineCode
                _settings.ActivationCode = If(activationCode, "").Trim()
                _settings.ActivationToken = result.Token
                _settings.Licensee = If(result.Licensee, If(licensee, "").Trim())
                _settings.ExpiresAt = result.ExpiresAt
                _settings.LastValidatedAt = DateTime.UtcNow
                ' An empty licenseStatus is stored as "active", which ApplyServerStatus treats as
                ' no override.
                _settings.LastServerStatus = If(String.IsNullOrWhiteSpace(result.LicenseStatus), "active", result.LicenseStatus)
                _settings.LastServerMessage = result.Message
                SaveSettings()
            End SyncLock
        ElseIf ShouldInvalidateAfterActivation(result) Then
            ClearLocalActivation()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends a request for a code without an activation code and changes no local state;
    ''' BuildApiUrl still loads the settings to obtain the portal URL.
    ''' </summary>
    Public Shared Function SubmitActivationRequest(licensee As String, contact As String, note As String) As LicenseApiResult
        Dim payload As String = "{" &
            JsonPair("machineCode", GetMachineCode(), True) &
            JsonPair("licensee", If(licensee, "").Trim(), False) &
            JsonPair("contact", If(contact, "").Trim(), False) &
            JsonPair("note", If(note, "").Trim(), False) &
            JsonPair("appVersion", GetAppVersion(), False) &
            "}"

        Return PostJson(BuildApiUrl("/api/plugin/license/request/"), payload)
    End Function

    ''' <summary>
    ''' Returns Nothing, not a failed result, when no token is stored, so callers must handle
    ''' Nothing.
    ''' </summary>
    Public Shared Function SyncStatusForDialog() As LicenseApiResult
        LoadSettingsIfNeeded()
        If String.IsNullOrWhiteSpace(_settings.ActivationToken) Then
            Return Nothing
        End If

        Return ValidateOnline()
    End Function

    ''' <summary>
    ''' Three outcomes change state: success refreshes the validation time, licensee, expiry and
    ''' status; an authoritative failure that ShouldInvalidateAfterValidation accepts clears the
    ''' activation; any other authoritative failure records the server status. Non-authoritative
    ''' failures such as timeouts leave the settings untouched. Example: a 403 with code
    ''' license_revoked and no licenseStatus stores "revoked", and GetStatus then reports the
    ''' license as stopped.
    ''' </summary>
    Public Shared Function ValidateOnline() As LicenseApiResult
        LoadSettingsIfNeeded()

        If String.IsNullOrWhiteSpace(_settings.ActivationToken) Then
            Return New LicenseApiResult() With {.Ok = False, .Message = "当前电脑尚未激活", .ErrorCode = "not_activated"}
        End If

        Dim payload As String = "{" &
            JsonPair("machineCode", GetMachineCode(), True) &
            JsonPair("activationToken", _settings.ActivationToken, False) &
            JsonPair("appVersion", GetAppVersion(), False) &
            "}"

        Dim result = PostJson(BuildApiUrl("/api/plugin/license/validate/"), payload)
        If result.Ok Then
            SyncLock SyncRoot
                _settings.LastValidatedAt = DateTime.UtcNow
                _settings.Licensee = If(result.Licensee, _settings.Licensee)
                ' A reply without expiresAt stores MinValue here, which GetStatus reads as no
                ' expiry.
                _settings.ExpiresAt = result.ExpiresAt
                _settings.LastServerStatus = If(String.IsNullOrWhiteSpace(result.LicenseStatus), "active", result.LicenseStatus)
                _settings.LastServerMessage = result.Message
                SaveSettings()
            End SyncLock
        ElseIf ShouldInvalidateAfterValidation(result) Then
            ClearLocalActivation()
        ElseIf result.IsAuthoritativeFailure Then
            SyncLock SyncRoot
                ' The timestamp is refreshed even on rejection; the stored server status then
                ' takes priority in GetStatus anyway.
                _settings.LastValidatedAt = DateTime.UtcNow
                ' An unrecognised error code maps to an empty status, which ApplyServerStatus
                ' treats the same as active.
                _settings.LastServerStatus = If(String.IsNullOrWhiteSpace(result.LicenseStatus), MapErrorCodeToServerStatus(result.ErrorCode), result.LicenseStatus)
                _settings.LastServerMessage = result.Message
                If result.ExpiresAt <> DateTime.MinValue Then
                    _settings.ExpiresAt = result.ExpiresAt
                End If
                SaveSettings()
            End SyncLock
        End If

        Return result
    End Function

    ''' <summary>
    ''' Shows the dialog modally and disposes it when it closes; callers re-read the status
    ''' afterwards.
    ''' </summary>
    Public Shared Sub ShowActivationDialog()
        Using dialog As New LicenseActivationDialog()
            dialog.ShowDialog()
        End Using
    End Sub

    Friend Shared Function GetPortalBaseUrlForInternalAuthorization() As String
        LoadSettingsIfNeeded()
        Return _settings.PortalBaseUrl
    End Function

    ''' <summary>
    ''' Double-checked load: the unlocked test skips the lock once loaded, and the test inside the
    ''' lock stops two threads loading twice. Defaults come first, then each line of the file
    ''' overrides them; keys are case-insensitive and a later duplicate key wins. Read or parse
    ''' errors are swallowed, keeping whatever was parsed before the failure.
    ''' </summary>
    Private Shared Sub LoadSettingsIfNeeded()
        If _loaded Then
            Return
        End If

        SyncLock SyncRoot
            If _loaded Then
                Return
            End If

            _settings = New LicenseSettings() With {.PortalBaseUrl = DefaultPortalBaseUrl}
            Dim settingsPath As String = GetSettingsFilePath()
            Dim shouldPersistNormalizedSettings As Boolean = False

            Try
                If File.Exists(settingsPath) Then
                    For Each raw In File.ReadAllLines(settingsPath, Encoding.UTF8)
                        Dim line As String = If(raw, "").Trim()
                        ' Blank lines and lines starting with # are comments, including the header
                        ' line SaveSettings writes.
                        If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then
                            Continue For
                        End If

                        Dim index As Integer = line.IndexOf("="c)
                        ' Skips lines with no '=' and lines with an empty key (an '=' at position
                        ' 0).
                        If index <= 0 Then
                            Continue For
                        End If

                        Dim key As String = line.Substring(0, index).Trim().ToLowerInvariant()
                        ' Only the first '=' splits the line, so '=' padding at the end of Base64
                        ' protected values stays in the value.
                        Dim value As String = line.Substring(index + 1).Trim()

                        Select Case key
                            Case "portalbaseurl"
                                Dim normalizedPortal As String = NormalizeBaseUrl(value)
                                If Not String.Equals(normalizedPortal, value.Trim().TrimEnd("/"c), StringComparison.OrdinalIgnoreCase) Then
                                    shouldPersistNormalizedSettings = True
                                End If
                                _settings.PortalBaseUrl = normalizedPortal
                            Case "machinecode"
                                _settings.MachineCode = value
                            Case "activationtoken"
                                ' Plain-text tokens are accepted but flagged, so the rewrite below
                                ' stores them protected.
                                _settings.ActivationToken = UnprotectActivationToken(value)
                                If value.Length > 0 AndAlso Not value.StartsWith(ProtectedTokenPrefix, StringComparison.OrdinalIgnoreCase) Then
                                    shouldPersistNormalizedSettings = True
                                End If
                            Case "activationcode"
                                ' The activation code is stored with the same protection as the
                                ' token.
                                _settings.ActivationCode = UnprotectActivationToken(value)
                                If value.Length > 0 AndAlso Not value.StartsWith(ProtectedTokenPrefix, StringComparison.OrdinalIgnoreCase) Then
                                    shouldPersistNormalizedSettings = True
                                End If
                            Case "licensee"
                                _settings.Licensee = value
                            Case "expiresat"
                                _settings.ExpiresAt = ParseUtc(value)
                            Case "lastvalidatedat"
                                _settings.LastValidatedAt = ParseUtc(value)
                            Case "lastserverstatus"
                                _settings.LastServerStatus = value
                            Case "lastservermessage"
                                _settings.LastServerMessage = value
                        End Select
                    Next
                End If
            Catch
            End Try

            If String.Equals(_settings.PortalBaseUrl, ProductionPortalBaseUrl, StringComparison.OrdinalIgnoreCase) Then
                _settings.PortalBaseUrl = LocalDevelopmentPortalBaseUrl
                shouldPersistNormalizedSettings = True
            End If

            ' Covers a file with no PortalBaseUrl line or one whose value normalized to blank.
            If String.IsNullOrWhiteSpace(_settings.PortalBaseUrl) Then
                _settings.PortalBaseUrl = DefaultPortalBaseUrl
                shouldPersistNormalizedSettings = True
            End If

            ' Set before saving, so if SaveSettings throws, the loaded values stay in memory and
            ' are not read again.
            _loaded = True
            If shouldPersistNormalizedSettings Then
                SaveSettings()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' TrimEnd avoids a double slash, since every relative path passed here starts with '/'.
    ''' </summary>
    Private Shared Function BuildApiUrl(relativePath As String) As String
        LoadSettingsIfNeeded()
        Return _settings.PortalBaseUrl.TrimEnd("/"c) & relativePath
    End Function

    ''' <summary>
    ''' Turns any outcome into a LicenseApiResult and never throws. IsAuthoritativeFailure is set
    ''' only when the server answered, its body lacks "ok":true and the status is an authoritative
    ''' 4xx; a success status with a failure body is a failure that does not count as authoritative.
    ''' </summary>
    Private Shared Function PostJson(url As String, payload As String) As LicenseApiResult
        Try
            ' OR-ing in TLS 1.2 keeps protocols already enabled; the setting applies to the whole
            ' process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(payload)
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.UserAgent = "ValdeFen/" & GetAppVersion()
            request.Timeout = OnlineValidationTimeoutMilliseconds
            request.ReadWriteTimeout = OnlineValidationTimeoutMilliseconds
            request.ContentLength = bytes.Length

            Using requestStream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using

            Using response = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    Dim apiResult As LicenseApiResult = ParseApiResult(reader.ReadToEnd())
                    apiResult.HttpStatusCode = CInt(response.StatusCode)
                    apiResult.IsAuthoritativeFailure = Not apiResult.Ok AndAlso IsAuthoritativeStatus(response.StatusCode)
                    Return apiResult
                End Using
            End Using
        Catch ex As WebException
            ' HttpWebRequest throws for 4xx and 5xx responses; reading the attached body lets the
            ' server's code and message reach the caller.
            Try
                Dim response = TryCast(ex.Response, HttpWebResponse)
                If response IsNot Nothing Then
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Dim apiResult As LicenseApiResult = ParseApiResult(reader.ReadToEnd())
                        apiResult.HttpStatusCode = CInt(response.StatusCode)
                        apiResult.IsAuthoritativeFailure = Not apiResult.Ok AndAlso IsAuthoritativeStatus(response.StatusCode)
                        Return apiResult
                    End Using
                End If
            Catch
            End Try

            ' No usable response (DNS failure, refused connection, timeout), so the result is not
            ' authoritative and callers may fall back on the grace window.
            Return New LicenseApiResult() With {.Ok = False, .Message = "连接认证服务器失败：" & ex.Message}
        Catch ex As Exception
            Return New LicenseApiResult() With {.Ok = False, .Message = "认证请求失败：" & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Reads fields by regular expression instead of a JSON parser, so the first occurrence of a
    ''' name anywhere in the text is used, regardless of nesting. Missing fields become empty
    ''' strings or MinValue; the message falls back to "error" and then to a generic success or
    ''' failure text.
    ''' </summary>
    Private Shared Function ParseApiResult(json As String) As LicenseApiResult
        Dim result As New LicenseApiResult()
        result.Ok = Regex.IsMatch(If(json, ""), """ok""\s*:\s*true", RegexOptions.IgnoreCase)
        result.Message = FirstJsonString(json, "message")
        If String.IsNullOrWhiteSpace(result.Message) Then
            result.Message = FirstJsonString(json, "error")
        End If
        If String.IsNullOrWhiteSpace(result.Message) Then
            result.Message = If(result.Ok, "操作成功", "操作失败")
        End If
        result.ErrorCode = FirstJsonString(json, "code")
        result.LicenseStatus = FirstJsonString(json, "licenseStatus")
        result.Token = FirstJsonString(json, "activationToken")
        result.Licensee = FirstJsonString(json, "licensee")
        result.ExpiresAt = ParseUtc(FirstJsonString(json, "expiresAt"))
        Return result
    End Function

    ''' <summary>
    ''' 401, 403 and 404 count as authoritative; 408 and 429 are treated as temporary, and 5xx and
    ''' 2xx are never authoritative.
    ''' </summary>
    Private Shared Function IsAuthoritativeStatus(statusCode As HttpStatusCode) As Boolean
        Dim value As Integer = CInt(statusCode)
        Return value >= 400 AndAlso value < 500 AndAlso value <> 408 AndAlso value <> 429
    End Function

    ''' <summary>
    ''' An authoritative failure with no error code also clears, as do the four listed codes; other
    ''' codes leave the existing activation in place.
    ''' </summary>
    Private Shared Function ShouldInvalidateAfterActivation(result As LicenseApiResult) As Boolean
        If result Is Nothing OrElse Not result.IsAuthoritativeFailure Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(result.ErrorCode) Then
            Return True
        End If

        Select Case result.ErrorCode.Trim().ToLowerInvariant()
            Case "invalid_activation_code", "license_not_found", "license_revoked", "license_expired"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Narrower than the activation rule: revoked or expired licenses are not cleared here but
    ''' recorded as a server status by ValidateOnline.
    ''' </summary>
    Private Shared Function ShouldInvalidateAfterValidation(result As LicenseApiResult) As Boolean
        If result Is Nothing OrElse Not result.IsAuthoritativeFailure Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(result.ErrorCode) Then
            Return True
        End If

        Select Case result.ErrorCode.Trim().ToLowerInvariant()
            Case "license_not_found", "invalid_token"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Translates error codes into the status names ApplyServerStatus understands; license_inactive
    ''' becomes "issued", which shows as not activated.
    ''' </summary>
    Private Shared Function MapErrorCodeToServerStatus(errorCode As String) As String
        Select Case If(errorCode, "").Trim().ToLowerInvariant()
            Case "license_revoked"
                Return "revoked"
            Case "license_expired"
                Return "expired"
            Case "license_inactive"
                Return "issued"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Empty or "active" leaves the status unchanged; any other value forces a non-activated state
    ''' with no online-validation request. Unknown statuses show the server's message when it has
    ''' one.
    ''' </summary>
    Private Shared Sub ApplyServerStatus(status As LicenseStatus, serverStatus As String, serverMessage As String)
        Dim normalized As String = If(serverStatus, "").Trim().ToLowerInvariant()
        If normalized.Length = 0 OrElse normalized = "active" Then
            Return
        End If

        status.ServerStatus = normalized
        status.ServerStatusApplied = True
        status.IsActivated = False
        status.RequiresOnlineValidation = False

        Select Case normalized
            Case "revoked"
                status.Message = "已停用"
            Case "expired"
                status.Message = "授权已过期"
            Case "pending", "issued"
                status.Message = "未激活"
            Case Else
                status.Message = If(String.IsNullOrWhiteSpace(serverMessage), "未激活", serverMessage)
        End Select
    End Sub

    ''' <summary>
    ''' Keeps ActivationCode and PortalBaseUrl, so GetSavedActivationCode can still offer the code,
    ''' and rebinds the settings to the current machine code.
    ''' </summary>
    Private Shared Sub ClearLocalActivation()
        LoadSettingsIfNeeded()

        SyncLock SyncRoot
            If _settings Is Nothing Then
                Return
            End If

            _settings.MachineCode = GetMachineCode()
            _settings.ActivationToken = ""
            _settings.Licensee = ""
            _settings.ExpiresAt = DateTime.MinValue
            _settings.LastValidatedAt = DateTime.MinValue
            _settings.LastServerStatus = ""
            _settings.LastServerMessage = ""
            SaveSettings()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matches "name": followed by a quoted string or null. The value alternation accepts \" inside
    ''' the string, so an escaped quote does not end it early. Numbers, booleans and objects do not
    ''' match and give an empty string, as does null.
    ''' </summary>
    Private Shared Function FirstJsonString(json As String, name As String) As String
        If String.IsNullOrEmpty(json) Then
            Return ""
        End If

        Dim pattern As String = """" & Regex.Escape(name) & """\s*:\s*(?:""(?<v>(?:\\""|[^""])*)""|null)"
        Dim jsonMatch As Match = Regex.Match(json, pattern, RegexOptions.IgnoreCase)
        If Not jsonMatch.Success Then
            Return ""
        End If
        Return JsonUnescape(jsonMatch.Groups("v").Value)
    End Function

    ''' <summary>
    ''' Produces one quoted member with a leading comma unless first is True; JsonPair("a", "x",
    ''' False) yields ,"a":"x".
    ''' </summary>
    Private Shared Function JsonPair(name As String, value As String, first As Boolean) As String
        Return If(first, "", ",") & """" & JsonEscape(name) & """:""" & JsonEscape(value) & """"
    End Function

    Private Shared Function JsonEscape(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If

        Dim sb As New StringBuilder(value.Length + 8)
        For Each ch As Char In value
            Select Case ch
                Case """"c
                    sb.Append("\""")
                Case "\"c
                    sb.Append("\\")
                Case ControlChars.Back
                    sb.Append("\b")
                Case ControlChars.FormFeed
                    sb.Append("\f")
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ControlChars.Tab
                    sb.Append("\t")
                Case Else
                    If ch < " "c Then
                        sb.Append("\u")
                        sb.Append(AscW(ch).ToString("x4", CultureInfo.InvariantCulture))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reverses only the \" and \\ escapes; other sequences such as \n stay as written.
    ''' </summary>
    Private Shared Function JsonUnescape(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        Return value.Replace("\""", """").Replace("\\", "\")
    End Function

    Private Shared Function NormalizeBaseUrl(value As String) As String
        Dim trimmed As String = If(value, "").Trim().TrimEnd("/"c)
        Dim parsedUri As Uri = Nothing
        If Uri.TryCreate(trimmed, UriKind.Absolute, parsedUri) Then
            If String.Equals(parsedUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                Return parsedUri.GetLeftPart(UriPartial.Authority)
            End If
            If parsedUri.IsLoopback AndAlso String.Equals(parsedUri.Scheme, Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) Then
                Return parsedUri.GetLeftPart(UriPartial.Authority)
            End If
        End If
        Return DefaultPortalBaseUrl
    End Function

    ''' <summary>
    ''' Joins machine name, domain, Windows MachineGuid and the board and BIOS serial numbers with
    ''' '|'. Empty values are skipped, so a part that cannot be read changes the string and
    ''' therefore the machine code.
    ''' </summary>
    Private Shared Function GetMachineIdentity() As String
        Dim parts As New List(Of String)()
        AddPart(parts, Environment.MachineName)
        AddPart(parts, Environment.UserDomainName)
        AddPart(parts, ReadRegistryValue("SOFTWARE\Microsoft\Cryptography", "MachineGuid"))
        AddPart(parts, ReadWmiValue("Win32_BaseBoard", "SerialNumber"))
        AddPart(parts, ReadWmiValue("Win32_BIOS", "SerialNumber"))
        Return String.Join("|", parts.ToArray())
    End Function

    Private Shared Sub AddPart(parts As List(Of String), value As String)
        Dim normalized As String = If(value, "").Trim()
        If normalized.Length > 0 Then
            parts.Add(normalized)
        End If
    End Sub

    ''' <summary>
    ''' Opens the key under HKEY_LOCAL_MACHINE; a missing key, missing value or access error gives
    ''' an empty string.
    ''' </summary>
    Private Shared Function ReadRegistryValue(subKey As String, name As String) As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(subKey)
                If key Is Nothing Then
                    Return ""
                End If
                Return Convert.ToString(key.GetValue(name, ""))
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the property of the first object returned; no objects or any WMI error gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function ReadWmiValue(className As String, propertyName As String) As String
        Try
            Using searcher As New ManagementObjectSearcher("SELECT " & propertyName & " FROM " & className)
                For Each item As ManagementObject In searcher.Get()
                    Return Convert.ToString(item(propertyName))
                Next
            End Using
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' A missing status or one never validated counts as due.
    ''' </summary>
    Private Shared Function IsOnlineValidationDue(status As LicenseStatus) As Boolean
        If status Is Nothing OrElse status.LastValidatedAt = DateTime.MinValue Then
            Return True
        End If

        Return DateTime.UtcNow.Subtract(status.LastValidatedAt).TotalHours >= OnlineValidationIntervalHours
    End Function

    ''' <summary>
    ''' The check and the flag update happen under one lock, so two callers cannot both start a run
    ''' or start one inside the retry delay. If queuing fails, the flag is reset and the retry delay
    ''' applied.
    ''' </summary>
    Private Shared Sub QueueBackgroundValidation()
        SyncLock BackgroundValidationSyncRoot
            If _backgroundValidationInProgress OrElse DateTime.UtcNow < _nextBackgroundValidationAttemptUtc Then
                Return
            End If

            _backgroundValidationInProgress = True
        End SyncLock

        Try
            If Not ThreadPool.QueueUserWorkItem(AddressOf RunBackgroundValidation) Then
                CompleteBackgroundValidation(False)
            End If
        Catch
            CompleteBackgroundValidation(False)
        End Try
    End Sub

    ''' <summary>
    ''' Finally always releases the in-progress flag, even if ValidateOnline throws.
    ''' </summary>
    Private Shared Sub RunBackgroundValidation(state As Object)
        Dim succeeded As Boolean = False

        Try
            succeeded = ValidateOnline().Ok
        Catch
            succeeded = False
        Finally
            CompleteBackgroundValidation(succeeded)
        End Try
    End Sub

    ''' <summary>
    ''' Success allows the next attempt at once; failure blocks attempts for the retry interval, for
    ''' example until 10:30 after a failure at 10:00.
    ''' </summary>
    Private Shared Sub CompleteBackgroundValidation(succeeded As Boolean)
        SyncLock BackgroundValidationSyncRoot
            _backgroundValidationInProgress = False
            _nextBackgroundValidationAttemptUtc = If(succeeded, DateTime.MinValue, DateTime.UtcNow.AddMinutes(FailedOnlineValidationRetryMinutes))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolved again on every load and save rather than cached.
    ''' </summary>
    Private Shared Function GetSettingsFilePath() As String
        Dim folder As String = ""
        Try
            ' If the data folder call throws or returns blank, the file goes under
            ' %AppData%\ValdeFen instead.
            folder = AppDataSqliteDatabase.GetDataFolderPath()
        Catch
        End Try

        If String.IsNullOrWhiteSpace(folder) Then
            folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValdeFen")
        End If

        Return Path.Combine(folder, SettingsFileName)
    End Function

    ''' <summary>
    ''' Rewrites the whole file from _settings; every caller holds SyncRoot. IO and DPAPI exceptions
    ''' are not caught here and reach the caller. Token and code are protected afresh on each save.
    ''' </summary>
    Private Shared Sub SaveSettings()
        Dim settingsPath As String = GetSettingsFilePath()
        Dim folder As String = Path.GetDirectoryName(settingsPath)
        If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If

        File.WriteAllLines(settingsPath, New String() {
            "# 表格造价工具箱一机一码认证配置",
            "PortalBaseUrl=" & _settings.PortalBaseUrl,
            "MachineCode=" & _settings.MachineCode,
            "ActivationCode=" & ProtectActivationToken(_settings.ActivationCode),
            "ActivationToken=" & ProtectActivationToken(_settings.ActivationToken),
            "Licensee=" & _settings.Licensee,
            "ExpiresAt=" & FormatUtc(_settings.ExpiresAt),
            "LastValidatedAt=" & FormatUtc(_settings.LastValidatedAt),
            "LastServerStatus=" & _settings.LastServerStatus,
            "LastServerMessage=" & _settings.LastServerMessage
        }, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' A value without an offset is read as UTC, one with an offset is converted to UTC; blank or
    ''' unparsable text gives MinValue.
    ''' </summary>
    Private Shared Function ParseUtc(value As String) As DateTime
        Dim dt As DateTime
        If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dt) Then
            Return dt.ToUniversalTime()
        End If
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' MinValue is written as an empty string, which ParseUtc reads back as MinValue; other values
    ''' use the round-trip "o" format.
    ''' </summary>
    Private Shared Function FormatUtc(value As DateTime) As String
        If value = DateTime.MinValue Then
            Return ""
        End If
        Return value.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Prefers the version in the assemblyIdentity element named Cost.vsto in the deployment
    ''' manifest beside the assembly, then the assembly version, then an empty string. The manifest
    ''' is read on every call.
    ''' </summary>
    Private Shared Function GetAppVersion() As String
        Try
            Dim assemblyFolder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
            Dim vstoPath As String = If(String.IsNullOrWhiteSpace(assemblyFolder), "", Path.Combine(assemblyFolder, "Cost.vsto"))
            If File.Exists(vstoPath) Then
                Dim document As XDocument = XDocument.Load(vstoPath)
                For Each node In document.Descendants()
                    If node.Name.LocalName = "assemblyIdentity" Then
                        Dim nameAttribute As XAttribute = node.Attribute("name")
                        Dim versionAttribute As XAttribute = node.Attribute("version")
                        If nameAttribute IsNot Nothing AndAlso versionAttribute IsNot Nothing AndAlso String.Equals(nameAttribute.Value, "Cost.vsto", StringComparison.OrdinalIgnoreCase) Then
                            Return versionAttribute.Value
                        End If
                    End If
                Next
            End If
        Catch
        End Try

        Try
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            If assemblyVersion IsNot Nothing Then
                Return assemblyVersion.ToString()
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Empty values stay empty and unprefixed. CurrentUser scope with fixed entropy means only the
    ''' same Windows user can decrypt the stored value.
    ''' </summary>
    Private Shared Function ProtectActivationToken(value As String) As String
        Dim token As String = If(value, "").Trim()
        If token.Length = 0 Then
            Return ""
        End If

        Dim entropy As Byte() = Encoding.UTF8.GetBytes("ValdeFen.LicenseActivation.v1")
        Dim protectedBytes As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(token), entropy, DataProtectionScope.CurrentUser)
        Return ProtectedTokenPrefix & Convert.ToBase64String(protectedBytes)
    End Function

    ''' <summary>
    ''' Unprefixed values are returned as plain text. A bad Base64 string or a failed decryption,
    ''' such as when another user runs the program, gives an empty string, so the activation then
    ''' reads as missing.
    ''' </summary>
    Private Shared Function UnprotectActivationToken(value As String) As String
        Dim storedValue As String = If(value, "").Trim()
        If storedValue.Length = 0 Then
            Return ""
        End If

        If Not storedValue.StartsWith(ProtectedTokenPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return storedValue
        End If

        Try
            Dim encrypted As Byte() = Convert.FromBase64String(storedValue.Substring(ProtectedTokenPrefix.Length))
            Dim entropy As Byte() = Encoding.UTF8.GetBytes("ValdeFen.LicenseActivation.v1")
            Dim clearBytes As Byte() = ProtectedData.Unprotect(encrypted, entropy, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(clearBytes)
        Catch
            Return ""
        End Try
    End Function

End Class
