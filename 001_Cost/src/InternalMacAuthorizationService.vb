' Decides whether this machine is internally authorized by sending its network adapter MAC
' addresses and machine code to the licensing portal, then caching the outcome in a single SQLite
' row. EnsureAuthorizedOrChecked reads the cached state and, only when no completed check exists,
' gathers MACs, posts them through CheckWithPortal, parses the reply with regex helpers and
' persists it with SaveState. IsAuthorized only reads the cache and never contacts the portal.
' Both public state methods serialize on one shared lock, and the stored authorization ID is
' encrypted with DPAPI for the current Windows user.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Friend NotInheritable Class InternalMacAuthorizationService
    Private Const ProtectedValuePrefix As String = "dpapi:"
    Private Const RequestTimeoutMilliseconds As Integer = 3000
    ''' <summary>
    ''' Serializes the read-check-save sequence so two callers cannot both run a portal check or
    ''' interleave writes to the single row.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()

    Private Sub New()
    End Sub

    Public Shared Function IsAuthorized() As Boolean
        SyncLock SyncRoot
            Return ReadState().Authorized
        End SyncLock
    End Function

    ''' <summary>
    ''' A cached true returns at once, and after one completed check (authorized or not) the cached
    ''' false is returned without retrying. Network failures or a reply without "ok": true save
    ''' nothing, so the next call tries again.
    ''' </summary>
    Public Shared Function EnsureAuthorizedOrChecked() As Boolean
        SyncLock SyncRoot
            Dim state = ReadState()
            If state.Authorized Then Return True
            If state.CheckCompleted Then Return False

            Dim macAddresses = GetMacAddresses()
            ' With no usable adapter, no request is sent and no state is saved, so a later call
            ' retries.
            If macAddresses.Count = 0 Then Return False

            Dim result = CheckWithPortal(macAddresses)
            If Not result.RequestCompleted Then Return False

            ' State is saved only after a completed request, and the current machine code is
            ' recorded so ReadState can drop the authorization if the machine code later differs.
            SaveState(New InternalMacAuthorizationState With {
                .CheckCompleted = True,
                .Authorized = result.Authorized,
                .MachineCode = LicenseActivationService.GetMachineCode(),
                .MatchedMac = result.MatchedMac,
                .AuthorizationId = result.AuthorizationId,
                .EmployeeName = result.EmployeeName,
                .CheckedUtc = DateTime.UtcNow
            })
            Return result.Authorized
        End SyncLock
    End Function

    Public Shared Function GetMacAddresses() As List(Of String)
        ' The SortedSet removes case-insensitive duplicates and gives a stable order, so two
        ' adapters reporting the same address yield one entry.
        Dim addresses As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            Dim interfaces = NetworkInterface.GetAllNetworkInterfaces()
            For Each item In interfaces
                If item.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse
                   item.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then
                    Continue For
                End If

                Dim bytes = item.GetPhysicalAddress().GetAddressBytes()
                ' Only 6-byte addresses are kept, and adapters that report no address or another
                ' length are skipped.
                If bytes Is Nothing OrElse bytes.Length <> 6 Then Continue For

                Dim allZero = True
                For Each valueByte In bytes
                    If valueByte <> 0 Then
                        allZero = False
                        Exit For
                    End If
                Next
                If allZero Then Continue For

                ' Formats the address as uppercase hex pairs joined by dashes, e.g. bytes
                ' 0,26,43,60,77,94 become "00-1A-2B-3C-4D-5E".
                addresses.Add(String.Join("-", Array.ConvertAll(bytes, Function(value) value.ToString("X2", CultureInfo.InvariantCulture))))
            Next
        Catch
        End Try

        ' If enumeration throws, whatever was collected before the failure is returned, possibly
        ' an empty list.
        Return New List(Of String)(addresses)
    End Function

    Private Shared Function CheckWithPortal(macAddresses As IList(Of String)) As InternalMacCheckResult
        ' The body is built by hand as
        ' {"macAddresses":[...],"machineCode":"...","appVersion":"internal-check"}.
        Dim json As New StringBuilder("{""macAddresses"":[")
        For index = 0 To macAddresses.Count - 1
            If index > 0 Then json.Append(",")
            json.Append("""").Append(JsonEscape(macAddresses(index))).Append("""")
        Next
        json.Append("],""machineCode"":""")
        json.Append(JsonEscape(LicenseActivationService.GetMachineCode()))
        json.Append(""",""appVersion"":""internal-check""}")

        Try
            ' Adds TLS 1.2 to the process-wide allowed protocols without removing the ones already
            ' enabled.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim bytes = Encoding.UTF8.GetBytes(json.ToString())
            Dim req = DirectCast(WebRequest.Create(LicenseActivationService.GetPortalBaseUrlForInternalAuthorization().TrimEnd("/"c) & "/api/plugin/mac-license/check/"), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json; charset=utf-8"
            req.Accept = "application/json"
            ' Both the connection and the stream reads and writes are capped at three seconds.
            req.Timeout = RequestTimeoutMilliseconds
            req.ReadWriteTimeout = RequestTimeoutMilliseconds
            req.ContentLength = bytes.Length

            Using stream = req.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using

            Using resp = DirectCast(req.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Return ParseCheckResponse(reader.ReadToEnd())
                End Using
            End Using
        Catch webEx As WebException
            ' Error HTTP statuses raise WebException, but the response body may still carry a
            ' usable JSON reply, so it is parsed the same way. Otherwise the result keeps
            ' RequestCompleted false.
            Try
                Dim response As HttpWebResponse = TryCast(webEx.Response, HttpWebResponse)
                If response IsNot Nothing Then
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Return ParseCheckResponse(reader.ReadToEnd())
                    End Using
                End If
            Catch
            End Try
            Return New InternalMacCheckResult()
        Catch
            Return New InternalMacCheckResult()
        End Try
    End Function

    Private Shared Function ParseCheckResponse(json As String) As InternalMacCheckResult
        ' The text must contain "ok": true somewhere, or RequestCompleted stays false and nothing
        ' is cached. Matching is a case-insensitive regex over the raw text, so JSON nesting is
        ' not considered.
        If Not Regex.IsMatch(If(json, ""), """ok""\s*:\s*true", RegexOptions.IgnoreCase) Then
            Return New InternalMacCheckResult()
        End If

        Return New InternalMacCheckResult With {
            .RequestCompleted = True,
            .Authorized = Regex.IsMatch(json, """authorized""\s*:\s*true", RegexOptions.IgnoreCase),
            .MatchedMac = FirstJsonString(json, "matchedMac"),
            .AuthorizationId = FirstJsonString(json, "authorizationId"),
            .EmployeeName = FirstJsonString(json, "employeeName")
        }
    End Function

    ''' <summary>
    ''' Reads the single row with id 1. A missing row or any read error yields a default state with
    ''' CheckCompleted and Authorized false, which makes EnsureAuthorizedOrChecked run a fresh
    ''' check.
    ''' </summary>
    Private Shared Function ReadState() As InternalMacAuthorizationState
        Dim result As New InternalMacAuthorizationState()

        Try
            Using conn = AppDataSqliteDatabase.OpenConnection()
                Using cmd As New SQLiteCommand("SELECT check_completed, authorized, machine_code, matched_mac, authorization_id_protected, employee_name, checked_utc FROM internal_mac_authorization WHERE id = 1;", conn)
                    Using reader = cmd.ExecuteReader()
                        If Not reader.Read() Then Return result
                        result.CheckCompleted = reader.GetInt32(0) <> 0
                        result.Authorized = reader.GetInt32(1) <> 0
                        result.MachineCode = reader.GetString(2)
                        result.MatchedMac = reader.GetString(3)
                        ' If decryption fails, for example under another Windows user, the ID
                        ' comes back empty, and that empty ID revokes Authorized below.
                        result.AuthorizationId = UnprotectValue(reader.GetString(4))
                        result.EmployeeName = reader.GetString(5)
                        result.CheckedUtc = ParseUtc(reader.GetString(6))
                    End Using
                End Using
            End Using
        Catch
            Return New InternalMacAuthorizationState()
        End Try

        ' A cached authorization counts only if it was recorded for the current machine code and
        ' still has a matched MAC and a decryptable authorization ID. Otherwise it reads as not
        ' authorized while CheckCompleted stays true, so EnsureAuthorizedOrChecked does not run a
        ' new check.
        If result.Authorized AndAlso
           (Not String.Equals(result.MachineCode, LicenseActivationService.GetMachineCode(), StringComparison.OrdinalIgnoreCase) OrElse
            String.IsNullOrWhiteSpace(result.MatchedMac) OrElse
            String.IsNullOrWhiteSpace(result.AuthorizationId)) Then
            result.Authorized = False
        End If

        Return result
    End Function

    Private Shared Sub SaveState(state As InternalMacAuthorizationState)
        Using conn = AppDataSqliteDatabase.OpenConnection()
            ' INSERT OR REPLACE on the fixed id 1 keeps at most one row. Unlike in ReadState,
            ' database exceptions here propagate to the caller.
            Using cmd As New SQLiteCommand("INSERT OR REPLACE INTO internal_mac_authorization (id, check_completed, authorized, machine_code, matched_mac, authorization_id_protected, employee_name, checked_utc) VALUES (1, @completed, @authorized, @machineCode, @matchedMac, @authorizationId, @employeeName, @checkedUtc);", conn)
                cmd.Parameters.AddWithValue("@completed", If(state.CheckCompleted, 1, 0))
                cmd.Parameters.AddWithValue("@authorized", If(state.Authorized, 1, 0))
                cmd.Parameters.AddWithValue("@machineCode", If(state.MachineCode, ""))
                cmd.Parameters.AddWithValue("@matchedMac", If(state.MatchedMac, ""))
                cmd.Parameters.AddWithValue("@authorizationId", ProtectValue(state.AuthorizationId))
                cmd.Parameters.AddWithValue("@employeeName", If(state.EmployeeName, ""))
                cmd.Parameters.AddWithValue("@checkedUtc", FormatUtc(state.CheckedUtc))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Uses CurrentUser scope plus fixed entropy, so only the same Windows user can decrypt the
    ''' value. The stored form is the prefix followed by Base64, and a blank value is stored as
    ''' empty.
    ''' </summary>
    Private Shared Function ProtectValue(value As String) As String
        Dim plain = If(value, "").Trim()
        If plain.Length = 0 Then Return ""

        Dim entropy = Encoding.UTF8.GetBytes("HKCostTools.InternalMacAuthorization.v1")
        Return ProtectedValuePrefix & Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(plain), entropy, DataProtectionScope.CurrentUser))
    End Function

    Private Shared Function UnprotectValue(value As String) As String
        Dim protectedText = If(value, "").Trim()
        ' Text without the prefix, including the empty string stored for a blank ID, is treated as
        ' absent rather than as plain text.
        If Not protectedText.StartsWith(ProtectedValuePrefix, StringComparison.OrdinalIgnoreCase) Then Return ""

        Try
            Dim entropy = Encoding.UTF8.GetBytes("HKCostTools.InternalMacAuthorization.v1")
            Dim bytes = ProtectedData.Unprotect(Convert.FromBase64String(protectedText.Substring(ProtectedValuePrefix.Length)), entropy, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(bytes)
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function FirstJsonString(json As String, propertyName As String) As String
        ' Captures the first string value of the named property anywhere in the text, allowing
        ' escaped characters. For example, "employeeName": "A \"B\"" gives A "B" after unescaping.
        ' Non-string values do not match and return empty.
        Dim match = Regex.Match(If(json, ""), """" & Regex.Escape(propertyName) & """\s*:\s*""((?:\\.|[^""\\])*)""", RegexOptions.IgnoreCase)
        If Not match.Success Then Return ""
        Return Regex.Unescape(match.Groups(1).Value)
    End Function

    Private Shared Function JsonEscape(value As String) As String
        ' Backslashes are escaped before quotes so the backslashes added for quotes are not
        ' doubled. No other characters are escaped.
        Return (If(value, "")).Replace("\", "\\").Replace("""", "\""")
    End Function

    Private Shared Function ParseUtc(value As String) As Date
        Dim parsed As Date
        ' Text without an offset is taken as UTC, and unparsable or empty text yields
        ' Date.MinValue.
        If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, parsed) Then
            Return parsed.ToUniversalTime()
        End If
        Return Date.MinValue
    End Function

    Private Shared Function FormatUtc(value As Date) As String
        ' MinValue is stored as an empty string, which ParseUtc maps back to MinValue. Other
        ' values use the round-trip "o" format in UTC.
        If value = Date.MinValue Then Return ""
        Return value.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' In-memory copy of the cached row, with AuthorizationId held decrypted.
    ''' </summary>
    Private NotInheritable Class InternalMacAuthorizationState
        Public Property CheckCompleted As Boolean
        Public Property Authorized As Boolean
        Public Property MachineCode As String
        Public Property MatchedMac As String
        Public Property AuthorizationId As String
        Public Property EmployeeName As String
        Public Property CheckedUtc As Date
    End Class

    ''' <summary>
    ''' A default instance has RequestCompleted false, which marks a missing or unusable portal
    ''' reply.
    ''' </summary>
    Private NotInheritable Class InternalMacCheckResult
        Public Property RequestCompleted As Boolean
        Public Property Authorized As Boolean
        Public Property MatchedMac As String
        Public Property AuthorizationId As String
        Public Property EmployeeName As String
    End Class
End Class
