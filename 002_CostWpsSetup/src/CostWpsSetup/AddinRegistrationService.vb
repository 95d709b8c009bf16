' Finds, disables, restores and removes the current user's Excel add-in registrations for the Cost
' add-in and for any other key that looks like the same product. FindConflicts scans the per-user
' add-in root and, outside test mode, both machine registry views, and returns one entry per scope
' and key name. DisableUserConflicts snapshots and then deletes the per-user keys and WPS
' whitelist values of resolvable conflicts. RestoreUserConflicts writes those snapshots back, so
' the list returned by the first must be kept for the second. RemoveAllUserRegistrations is the
' full removal path and also clears matching trust inclusion entries.
Imports Microsoft.Win32

Namespace CostWpsSetup
Friend NotInheritable Class AddinRegistrationService

    ''' <summary>
    ''' Key name of the primary registration; a key with this name is treated as this product's own
    ''' entry whatever its values are.
    ''' </summary>
    Private Const AddinId As String = "Cost"

    Private ReadOnly _paths As SetupPaths

    Public Sub New(paths As SetupPaths)
        _paths = paths
    End Sub

    ''' <summary>
    ''' Collects conflicts from every scanned root into one list. The expected manifest URI is
    ''' compared as given, while stored manifests are normalized first.
    ''' </summary>
    Public Function FindConflicts(expectedManifestUri As String) As List(Of AddinConflict)
        Dim conflicts As New List(Of AddinConflict)()
        ScanRegistryRoot(Registry.CurrentUser, _paths.OfficeAddinsRegistryRoot, expectedManifestUri, False, conflicts)
        ' Test mode confines the scan to the configured per-user root and leaves the machine hive
        ' untouched.
        If Not _paths.IsTestMode Then
            For Each machineView In GetMachineRegistryViews()
                ' Each machine view is opened separately, and a view the process may not read is
                ' skipped silently instead of failing the whole scan.
                Try
                    Using machineKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, machineView)
                        ScanRegistryRoot(machineKey, "Software\Microsoft\Office\Excel\Addins", expectedManifestUri, True, conflicts)
                    End Using
                Catch ex As UnauthorizedAccessException
                Catch ex As Security.SecurityException
                End Try
            Next
        End If

        ' Entries are deduplicated case-insensitively by scope and key name, keeping the first one
        ' found; for example, the same key seen in both the 32-bit and 64-bit machine views yields
        ' one machine-wide conflict.
        Return conflicts.
            GroupBy(Function(conflict) $"{conflict.IsMachineWide}:{conflict.KeyName}", StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Only conflicts that can be resolved automatically and are not the primary key are handled,
    ''' and only the current user hive is modified. Returns the earlier snapshots plus the new ones,
    ''' ready for RestoreUserConflicts.
    ''' </summary>
    Public Function DisableUserConflicts(conflicts As IEnumerable(Of AddinConflict), existingSnapshots As IEnumerable(Of AddinRegistrationSnapshot)) As List(Of AddinRegistrationSnapshot)
        ' A null snapshot list is treated as empty, and ToList builds a new list, so the caller's
        ' sequence is not modified.
        Dim snapshots = If(existingSnapshots, Enumerable.Empty(Of AddinRegistrationSnapshot)()).ToList()
        For Each conflict In conflicts.Where(Function(item) item.CanResolveAutomatically AndAlso Not item.IsPrimaryRegistration)
            Dim item = conflict
            ' A key that already has a snapshot is not captured again, so the first captured values survive
            ' repeated disable passes instead of being replaced by an already-altered state.
            If Not snapshots.Any(Function(existing) String.Equals(existing.KeyName, item.KeyName, StringComparison.OrdinalIgnoreCase)) Then
                Dim snapshot = CaptureUserRegistration(item.KeyName)
                ' A key that has vanished by capture time produces an empty snapshot, which is
                ' dropped so that restore has nothing to recreate.
                If snapshot.KeyExisted Then
                    snapshots.Add(snapshot)
                End If
            End If

            ' Passing False for throwOnMissingSubKey makes an already-missing key a no-op rather
            ' than an error.
            Registry.CurrentUser.DeleteSubKeyTree(CombineRegistryPath(_paths.OfficeAddinsRegistryRoot, item.KeyName), False)

            Using whitelistKey = Registry.CurrentUser.OpenSubKey(_paths.WpsWhitelistRegistryPath, True)
                ' Without a whitelist key there is nothing more to remove for this conflict;
                ' Continue For still disposes the Using block.
                If whitelistKey Is Nothing Then Continue For
                whitelistKey.DeleteValue(item.KeyName, False)
            End Using
        Next

        Return snapshots
    End Function

    ''' <summary>
    ''' Recreates each key from its snapshot. Snapshots with no key name, or for keys that did not
    ''' exist, are skipped, and a null argument does nothing.
    ''' </summary>
    Public Sub RestoreUserConflicts(snapshots As IEnumerable(Of AddinRegistrationSnapshot))
        If snapshots Is Nothing Then Return

        For Each snapshot In snapshots.Where(Function(item) item.KeyExisted AndAlso Not String.IsNullOrWhiteSpace(item.KeyName))
            Dim addinPath = CombineRegistryPath(_paths.OfficeAddinsRegistryRoot, snapshot.KeyName)
            Using addinKey = Registry.CurrentUser.CreateSubKey(addinPath, True)
                If addinKey Is Nothing Then Continue For
                addinKey.SetValue("Description", snapshot.Description, RegistryValueKind.String)
                addinKey.SetValue("FriendlyName", snapshot.FriendlyName, RegistryValueKind.String)
                addinKey.SetValue("Manifest", snapshot.Manifest, RegistryValueKind.String)
                ' LoadBehavior is written back only when it was read as an integer, so a missing
                ' or unconvertible value stays absent.
                If snapshot.LoadBehavior.HasValue Then
                    addinKey.SetValue("LoadBehavior", snapshot.LoadBehavior.Value, RegistryValueKind.DWord)
                End If
            End Using

            ' The whitelist value is recreated only if it existed when captured.
            RestoreWhitelist(snapshot.KeyName, snapshot.WpsWhitelist)
        Next
    End Sub

    ''' <summary>
    ''' Returns the number of deleted add-in keys plus deleted trust entries; for example, the Cost
    ''' key, one matching extra key and one matching trust entry give 3. Whitelist values are
    ''' deleted for every candidate name but are not counted.
    ''' </summary>
    Public Function RemoveAllUserRegistrations(additionalKeyNames As IEnumerable(Of String)) As Integer
        Dim keyNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {AddinId}
        Dim manifestUrls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If additionalKeyNames IsNot Nothing Then
            For Each value In additionalKeyNames.Where(Function(item) Not String.IsNullOrWhiteSpace(item))
                keyNames.Add(value)
            Next
        End If

        ' Scans the user add-in root for further product keys and records their normalized
        ' manifest URLs, which later decide which trust entries are removed.
        Using officeKey = Registry.CurrentUser.OpenSubKey(_paths.OfficeAddinsRegistryRoot, False)
            If officeKey IsNot Nothing Then
                For Each keyName In officeKey.GetSubKeyNames()
                    Using addinKey = officeKey.OpenSubKey(keyName, False)
                        If addinKey Is Nothing Then Continue For
                        Dim manifest = Convert.ToString(addinKey.GetValue("Manifest"), Globalization.CultureInfo.InvariantCulture)
                        Dim friendlyName = Convert.ToString(addinKey.GetValue("FriendlyName"), Globalization.CultureInfo.InvariantCulture)
                        If String.Equals(keyName, AddinId, StringComparison.OrdinalIgnoreCase) OrElse
                            IsSameProductRegistration(keyName, friendlyName, manifest) Then
                            keyNames.Add(keyName)
                            Dim manifestUrl = NormalizeManifestUrl(manifest)
                            If Not String.IsNullOrWhiteSpace(manifestUrl) Then
                                manifestUrls.Add(manifestUrl)
                            End If
                        End If
                    End Using
                Next
            End If
        End Using

        Dim removedCount = 0
        For Each keyName In keyNames
            Dim addinPath = CombineRegistryPath(_paths.OfficeAddinsRegistryRoot, keyName)
            ' Existence is checked first so that removedCount counts only keys that were actually
            ' present.
            Dim exists As Boolean
            Using addinKey = Registry.CurrentUser.OpenSubKey(addinPath, False)
                exists = addinKey IsNot Nothing
            End Using
            If exists Then
                Registry.CurrentUser.DeleteSubKeyTree(addinPath, False)
                removedCount += 1
            End If

            Using whitelistKey = Registry.CurrentUser.OpenSubKey(_paths.WpsWhitelistRegistryPath, True)
                If whitelistKey Is Nothing Then Continue For
                whitelistKey.DeleteValue(keyName, False)
            End Using
        Next

        removedCount += RemoveMatchingTrustEntries(manifestUrls)
        Return removedCount
    End Function

    ''' <summary>
    ''' Returns an empty snapshot with KeyExisted False when the key is absent.
    ''' </summary>
    Private Function CaptureUserRegistration(keyName As String) As AddinRegistrationSnapshot
        Dim addinPath = CombineRegistryPath(_paths.OfficeAddinsRegistryRoot, keyName)
        Using key = Registry.CurrentUser.OpenSubKey(addinPath, False)
            If key Is Nothing Then
                Return New AddinRegistrationSnapshot()
            End If

            Return New AddinRegistrationSnapshot() With {
                .KeyExisted = True,
                .KeyName = keyName,
                .Description = Convert.ToString(key.GetValue("Description"), Globalization.CultureInfo.InvariantCulture),
                .FriendlyName = Convert.ToString(key.GetValue("FriendlyName"), Globalization.CultureInfo.InvariantCulture),
                .Manifest = Convert.ToString(key.GetValue("Manifest"), Globalization.CultureInfo.InvariantCulture),
                .LoadBehavior = ConvertNullableInteger(key.GetValue("LoadBehavior")),
                .WpsWhitelist = CaptureWhitelist(keyName)
            }
        End Using
    End Function

    ''' <summary>
    ''' Value names are matched case-insensitively. An absent value yields Existed False, so restore
    ''' will not create it.
    ''' </summary>
    Private Function CaptureWhitelist(valueName As String) As RegistryValueSnapshot
        Using key = Registry.CurrentUser.OpenSubKey(_paths.WpsWhitelistRegistryPath, False)
            If key Is Nothing OrElse Not key.GetValueNames().Contains(valueName, StringComparer.OrdinalIgnoreCase) Then
                Return New RegistryValueSnapshot()
            End If

            Return New RegistryValueSnapshot() With {
                .Existed = True,
                .Value = Convert.ToString(key.GetValue(valueName), Globalization.CultureInfo.InvariantCulture)
            }
        End Using
    End Function

    Private Sub RestoreWhitelist(valueName As String, snapshot As RegistryValueSnapshot)
        If snapshot Is Nothing OrElse Not snapshot.Existed Then Return

        Using key = Registry.CurrentUser.CreateSubKey(_paths.WpsWhitelistRegistryPath, True)
            If key Is Nothing Then Return
            key.SetValue(valueName, snapshot.Value, RegistryValueKind.String)
        End Using
    End Sub

    Private Shared Sub ScanRegistryRoot(baseKey As RegistryKey, rootPath As String, expectedManifestUri As String, isMachineWide As Boolean, result As ICollection(Of AddinConflict))
        Using officeKey = baseKey.OpenSubKey(rootPath, False)
            If officeKey Is Nothing Then Return

            For Each keyName In officeKey.GetSubKeyNames()
                Using addinKey = officeKey.OpenSubKey(keyName, False)
                    If addinKey Is Nothing Then Continue For

                    Dim manifest = Convert.ToString(addinKey.GetValue("Manifest"), Globalization.CultureInfo.InvariantCulture)
                    Dim friendlyName = Convert.ToString(addinKey.GetValue("FriendlyName"), Globalization.CultureInfo.InvariantCulture)
                    Dim isPrimary = String.Equals(keyName, AddinId, StringComparison.OrdinalIgnoreCase)
                    Dim manifestMatches = ManifestEquals(manifest, expectedManifestUri)
                    If (isPrimary AndAlso Not manifestMatches) OrElse
                        (Not isPrimary AndAlso IsSameProductRegistration(keyName, friendlyName, manifest)) Then
                        result.Add(New AddinConflict() With {
                            .KeyName = keyName,
                            .FriendlyName = friendlyName,
                            .Manifest = manifest,
                            .IsPrimaryRegistration = isPrimary,
                            .IsMachineWide = isMachineWide
                        })
                    End If
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Matches on the key name, the fixed friendly name, or a manifest containing Cost.vsto. Both
    ''' callers pass values from Convert.ToString, which yields an empty string for a missing
    ''' registry value, so the manifest is not Nothing here.
    ''' </summary>
    Private Shared Function IsSameProductRegistration(keyName As String, friendlyName As String, manifest As String) As Boolean
        Return String.Equals(keyName, AddinId, StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(friendlyName, "表格造价工具箱", StringComparison.OrdinalIgnoreCase) _
            OrElse manifest.IndexOf("Cost.vsto", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function ManifestEquals(value As String, expectedManifestUri As String) As Boolean
        Return String.Equals(NormalizeManifestUrl(value), expectedManifestUri, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Names are gathered first and deleted only after the trust root and its entries are closed.
    ''' An entry matches when its normalized URL is one of the collected manifests (a set built
    ''' case-insensitive by its caller) or contains Cost.vsto.
    ''' </summary>
    Private Function RemoveMatchingTrustEntries(manifestUrls As ISet(Of String)) As Integer
        Dim keyNamesToDelete As New List(Of String)()
        Using trustRoot = Registry.CurrentUser.OpenSubKey(_paths.InclusionRegistryRoot, False)
            If trustRoot IsNot Nothing Then
                For Each keyName In trustRoot.GetSubKeyNames()
                    Using entry = trustRoot.OpenSubKey(keyName, False)
                        If entry Is Nothing Then Continue For
                        Dim urlValue = NormalizeManifestUrl(Convert.ToString(entry.GetValue("Url"), Globalization.CultureInfo.InvariantCulture))
                        If manifestUrls.Contains(urlValue) OrElse urlValue.IndexOf("Cost.vsto", StringComparison.OrdinalIgnoreCase) >= 0 Then
                            keyNamesToDelete.Add(keyName)
                        End If
                    End Using
                Next
            End If
        End Using

        For Each keyName In keyNamesToDelete
            Registry.CurrentUser.DeleteSubKeyTree(CombineRegistryPath(_paths.InclusionRegistryRoot, keyName), False)
        Next

        Return keyNamesToDelete.Count
    End Function

    Private Shared Function NormalizeManifestUrl(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.EndsWith("|vstolocal", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring(0, normalized.Length - "|vstolocal".Length)
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' Trailing backslashes on the parent are trimmed first, so "Software\X\" and "Cost" give
    ''' "Software\X\Cost".
    ''' </summary>
    Private Shared Function CombineRegistryPath(parent As String, child As String) As String
        Return parent.TrimEnd("\"c) & "\" & child
    End Function

    ''' <summary>
    ''' Returns Nothing both for a missing value and for one that cannot be converted to Int32.
    ''' </summary>
    Private Shared Function ConvertNullableInteger(value As Object) As Integer?
        If value Is Nothing Then Return Nothing
        Try
            Return Convert.ToInt32(value, Globalization.CultureInfo.InvariantCulture)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The 32-bit view is always yielded; the 64-bit view is added only on a 64-bit operating
    ''' system.
    ''' </summary>
    Private Shared Iterator Function GetMachineRegistryViews() As IEnumerable(Of RegistryView)
        Yield RegistryView.Registry32
        If Environment.Is64BitOperatingSystem Then
            Yield RegistryView.Registry64
        End If
    End Function
End Class
End Namespace
