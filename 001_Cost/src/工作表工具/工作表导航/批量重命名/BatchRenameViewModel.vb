' Builds and executes a batch rename of worksheets in the active workbook. The constructor keeps
' the non-blank sheet names it is given, sets a default rule and fills PreviewItems. SetRule and
' SetManualProposedName change the rule or a per-sheet override and rebuild the preview each time.
' RefreshPreview and ExecuteRename both decide names through TryResolveTargetName, so preview and
' rename follow the same logic, with a manual name winning over the rule-based one. ExecuteRename
' renames sheet by sheet with Excel events, screen updating and alerts off, restoring them
' afterwards.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.批量重命名
Public Class BatchRenameViewModel

    Private ReadOnly _excelApp As Excel.Application
    Private ReadOnly _sheetNames As List(Of String)
    ''' <summary>
    ''' Manual override names keyed by sheet name, ignoring case; an entry replaces the rule-based
    ''' name for that sheet.
    ''' </summary>
    Private ReadOnly _manualNames As Dictionary(Of String, String)

    Public Property Rule As BatchRenameRule
    ''' <summary>
    ''' The list is created once in the constructor through the backing field; RefreshPreview clears
    ''' and refills that same instance, so anyone holding the reference sees each rebuild.
    ''' </summary>
    Public ReadOnly Property PreviewItems As List(Of BatchRenamePreviewItem)

    Public Sub New(app As Excel.Application, sheetNames As IEnumerable(Of String))
        _excelApp = app
        _sheetNames = New List(Of String)()
        _manualNames = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If sheetNames IsNot Nothing Then
            For Each name In sheetNames
                If Not String.IsNullOrWhiteSpace(name) Then
                    _sheetNames.Add(name)
                End If
            Next
        End If

        Rule = New BatchRenameRule(BatchRenameRuleType.HongYe, "\")
        _PreviewItems = New List(Of BatchRenamePreviewItem)()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Builds a string from UTF-16 code values via ChrW; the status functions below and the
    ''' messages in ExecuteRename get their text this way.
    ''' </summary>
    Private Shared Function T(ParamArray codes() As Integer) As String
        Dim sb As New System.Text.StringBuilder()
        For Each code In codes
            sb.Append(ChrW(code))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function StatusCanRename() As String
        Return T(21487, 37325, 21629, 21517)
    End Function

    Private Shared Function StatusNoChange() As String
        Return T(26080, 38656, 26356, 25913)
    End Function

    Private Shared Function StatusSheetMissing() As String
        Return T(24037, 20316, 34920, 19981, 23384, 22312)
    End Function

    Private Shared Function StatusInvalidManualName() As String
        Return T(25163, 21160, 21517, 31216, 26080, 25928)
    End Function

    Private Shared Function StatusParseFailed() As String
        Return T(35299, 26512, 22833, 36133)
    End Function

    ''' <summary>
    ''' Returns a copy, so callers cannot change the list the view model iterates.
    ''' </summary>
    Public Function GetSelectedSheetNames() As List(Of String)
        Return New List(Of String)(_sheetNames)
    End Function

    Public Sub SetRule(ruleType As BatchRenameRuleType, delimiter As String)
        Rule = New BatchRenameRule(ruleType, delimiter)
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Keys are trimmed and blank keys ignored; a blank proposed name removes the override,
    ''' returning that sheet to the rule-based name.
    ''' </summary>
    Public Sub SetManualProposedName(sheetName As String, proposedName As String)
        Dim key As String = If(sheetName, "").Trim()
        If key.Length = 0 Then Exit Sub

        Dim value As String = If(proposedName, "").Trim()
        If value.Length = 0 Then
            If _manualNames.ContainsKey(key) Then
                _manualNames.Remove(key)
            End If
        Else
            _manualNames(key) = value
        End If

        RefreshPreview()
    End Sub

    ''' <summary>
    ''' A missing sheet or any COM error is swallowed, so this does nothing rather than throw.
    ''' </summary>
    Public Sub ActivateSheet(sheetName As String)
        Dim key As String = If(sheetName, "").Trim()
        If key.Length = 0 Then Exit Sub
        If _excelApp Is Nothing Then Exit Sub

        Try
            Dim wb As Workbook = _excelApp.ActiveWorkbook
            If wb Is Nothing Then Exit Sub
            Dim ws As Worksheet = TryCast(wb.Worksheets(key), Worksheet)
            If ws IsNot Nothing Then
                ws.Activate()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When no active workbook can be obtained, the list is left empty. Sheets no longer found get
    ''' the missing status with an empty target; the others get whatever TryResolveTargetName
    ''' decides, with an empty target on failure.
    ''' </summary>
    Public Sub RefreshPreview()
        PreviewItems.Clear()

        Dim wb As Workbook = Nothing
        Try
            If _excelApp IsNot Nothing Then wb = _excelApp.ActiveWorkbook
        Catch
        End Try
        If wb Is Nothing Then Exit Sub

        For Each originalName In _sheetNames
            Dim ws As Worksheet = Nothing
            Try
                ws = TryCast(wb.Worksheets(originalName), Worksheet)
            Catch
            End Try

            If ws Is Nothing Then
                PreviewItems.Add(New BatchRenamePreviewItem(originalName, "", StatusSheetMissing(), ""))
                Continue For
            End If

            Dim target As String = ""
            Dim sourceText As String = ""
            Dim status As String = ""
            If TryResolveTargetName(wb, ws, target, sourceText, status) Then
                PreviewItems.Add(New BatchRenamePreviewItem(ws.Name, target, status, sourceText))
            Else
                PreviewItems.Add(New BatchRenamePreviewItem(ws.Name, "", status, sourceText))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The override lookup uses the sheet's current name. A manual name is sanitized and rejected
    ''' if nothing remains; otherwise rule-based extraction supplies the name or a failure reason.
    ''' Either candidate goes through EnsureUniqueSheetName with the sheet's own name, and a result
    ''' equal to the current name, ignoring case, still returns True with the no-change status.
    ''' </summary>
    Private Function TryResolveTargetName(wb As Workbook,
                                          ws As Worksheet,
                                          ByRef targetName As String,
                                          ByRef sourceText As String,
                                          ByRef statusText As String) As Boolean
        targetName = ""
        sourceText = ""
        statusText = ""

        If wb Is Nothing OrElse ws Is Nothing Then
            statusText = StatusSheetMissing()
            Return False
        End If

        Dim manualInput As String = ""
        If _manualNames.TryGetValue(ws.Name, manualInput) Then
            sourceText = manualInput
            Dim cleaned As String = BatchRenameService.SanitizeSheetName(manualInput)
            If String.IsNullOrWhiteSpace(cleaned) Then
                statusText = StatusInvalidManualName()
                Return False
            End If

            targetName = BatchRenameService.EnsureUniqueSheetName(wb, cleaned, ws.Name)
            statusText = If(String.Equals(targetName, ws.Name, StringComparison.OrdinalIgnoreCase), StatusNoChange(), StatusCanRename())
            Return True
        End If

        Dim parsed As String = ""
        Dim source As String = ""
        Dim reason As String = ""
        Dim ok As Boolean = BatchRenameService.TryExtractProposedSheetName(ws, Rule, parsed, source, reason)
        sourceText = source

        If Not ok Then
            ' A blank reason from the service falls back to the generic parse-failed status.
            statusText = If(String.IsNullOrWhiteSpace(reason), StatusParseFailed(), reason)
            Return False
        End If

        targetName = BatchRenameService.EnsureUniqueSheetName(wb, parsed, ws.Name)
        statusText = If(String.Equals(targetName, ws.Name, StringComparison.OrdinalIgnoreCase), StatusNoChange(), StatusCanRename())
        Return True
    End Function

    ''' <summary>
    ''' Reports problems through counts and messages rather than by throwing. When given, progress
    ''' receives a text and a percentage for each sheet; e.g. with 3 sheets it gets 33, 67 and 100,
    ''' since CInt rounds 100*(i+1)/3.
    ''' </summary>
    Public Function ExecuteRename(Optional progress As Action(Of String, Integer) = Nothing) As BatchRenameResult
        Dim result As New BatchRenameResult()

        Dim wb As Workbook = Nothing
        Try
            If _excelApp IsNot Nothing Then wb = _excelApp.ActiveWorkbook
        Catch
        End Try
        ' Without an active workbook, every listed sheet counts as failed and no Excel setting is
        ' touched.
        If wb Is Nothing Then
            result.FailedCount = _sheetNames.Count
            result.Messages.Add(T(26410, 26816, 27979, 21040, 27963, 21160, 24037, 20316, 31807, 12290))
            Return result
        End If

        Dim oldEnableEvents As Boolean = True
        Dim oldScreenUpdating As Boolean = True
        Dim oldDisplayAlerts As Boolean = True
        ' Each setting is read in its own Try, so one failing property does not stop the others
        ' from being saved; a failed read leaves True to be restored.
        Try
            oldEnableEvents = _excelApp.EnableEvents
        Catch
        End Try
        Try
            oldScreenUpdating = _excelApp.ScreenUpdating
        Catch
        End Try
        Try
            oldDisplayAlerts = _excelApp.DisplayAlerts
        Catch
        End Try

        Try
            Try
                _excelApp.ScreenUpdating = False
            Catch
            End Try
            Try
                _excelApp.EnableEvents = False
            Catch
            End Try
            Try
                _excelApp.DisplayAlerts = False
            Catch
            End Try

            For i As Integer = 0 To _sheetNames.Count - 1
                Dim sheetName As String = _sheetNames(i)
                Dim pct As Integer = 0
                If _sheetNames.Count > 0 Then
                    pct = CInt(100 * (i + 1) / _sheetNames.Count)
                End If

                Dim ws As Worksheet = Nothing
                Try
                    ws = TryCast(wb.Worksheets(sheetName), Worksheet)
                Catch
                End Try
                If ws Is Nothing Then
                    result.FailedCount += 1
                    result.Messages.Add(StatusSheetMissing() & T(65306) & sheetName)
                    If progress IsNot Nothing Then
                        progress.Invoke(T(36339, 36807, 65306) & sheetName, pct)
                    End If
                    Continue For
                End If

                Dim target As String = ""
                Dim sourceText As String = ""
                Dim statusText As String = ""
                ' Names are resolved again here rather than taken from PreviewItems, so
                ' EnsureUniqueSheetName sees the workbook with the earlier renames in this loop
                ' already applied.
                If Not TryResolveTargetName(wb, ws, target, sourceText, statusText) Then
                    result.SkippedCount += 1
                    result.Messages.Add(T(36339, 36807, 65306) & ws.Name & T(65292) & statusText)
                    If progress IsNot Nothing Then
                        progress.Invoke(T(36339, 36807, 65306) & ws.Name, pct)
                    End If
                    Continue For
                End If

                ' A target equal to the current name is counted as skipped and adds no message.
                If String.Equals(target, ws.Name, StringComparison.OrdinalIgnoreCase) Then
                    result.SkippedCount += 1
                    If progress IsNot Nothing Then
                        progress.Invoke(T(26080, 38656, 37325, 21629, 21517, 65306) & ws.Name, pct)
                    End If
                    Continue For
                End If

                Try
                    If progress IsNot Nothing Then
                        progress.Invoke(T(27491, 22312, 37325, 21629, 21517, 65306) & ws.Name & " -> " & target, pct)
                    End If
                    ' An exception here counts as a failure, recorded with the originally listed
                    ' name and the exception text, and the loop moves on to the next sheet.
                    ws.Name = target
                    result.RenamedCount += 1
                Catch ex As Exception
                    result.FailedCount += 1
                    result.Messages.Add(T(37325, 21629, 21517, 22833, 36133, 65306) & sheetName & T(65292, 21407, 22240, 65306) & ex.Message)
                End Try
            Next

        Finally
            ' The Finally restores the saved settings even if the loop throws.
            Try
                _excelApp.EnableEvents = oldEnableEvents
            Catch
            End Try
            Try
                _excelApp.ScreenUpdating = oldScreenUpdating
            Catch
            End Try
            Try
                _excelApp.DisplayAlerts = oldDisplayAlerts
            Catch
            End Try
        End Try

        Return result
    End Function
End Class
End Namespace
