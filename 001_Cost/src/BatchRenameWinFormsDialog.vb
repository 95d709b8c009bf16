' Shows a dialog that previews and performs batch renaming of worksheets through a view model,
' which owns the rule, the preview items, the selection and the rename itself. The constructor
' styles the form, builds the controls, then fills the grid from the view model. Each rule button
' and each edit of the proposed-name column pushes a change into the view model, and the grid is
' then redrawn from its PreviewItems. Grid rows are matched to PreviewItems by index. Clicking a
' row asks the view model to activate that sheet, and OK runs the rename behind a progress dialog
' and reports the counts from its result.
Imports System.Text

Public Class BatchRenameWinFormsDialog

    ''' <summary>
    ''' Source of the rule, preview items, selection and rename; every handler checks it for Nothing
    ''' before use.
    ''' </summary>
    Private ReadOnly _vm As 工作表工具.工作表导航.批量重命名.BatchRenameViewModel

    ''' <summary>
    ''' Re-entry guard for RefreshPreviewUI, so a nested call during a rebuild returns at once
    ''' instead of clearing the grid mid-loop.
    ''' </summary>
    Private _isRefreshingPreview As Boolean

    Public Sub New(vm As 工作表工具.工作表导航.批量重命名.BatchRenameViewModel)
        _vm = vm
        ' The title is set first because the base style call receives Me.Text as its caption.
        Me.Text = TitleText()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(760, 560), New Size(620, 420), Nothing, True, True)
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        Me.TopMost = True
        Me.ShowInTaskbar = False

        ' Controls are built before the sizing and font-scaling helpers run, so those helpers see
        ' the finished control tree.
        BuildUI()
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(Me, New Size(760, 560), Me.MinimumSize, New Size(760, 560), True, 48, 72, True)
        Dim fontScale = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(760, 560), 0.9F, 1.08F)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8.0F, 10.5F)

        ' First fill of the banner, grid and summary; it needs the controls created by BuildUI.
        RefreshPreviewUI()

        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
    End Sub

    ''' <summary>
    ''' Builds a string by appending each integer as one UTF-16 code unit through ChrW. Every
    ''' visible text in this dialog is produced this way, so changing a caption means changing its
    ''' code list.
    ''' </summary>
    Private Shared Function T(ParamArray codes As Integer()) As String
        Dim sb As New StringBuilder()
        For Each code In codes
            sb.Append(ChrW(code))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function TitleText() As String
        Return T(25209, 37327, 37325, 21629, 21517)
    End Function

    ''' <summary>
    ''' Status value compared against each item's StatusText to recognise rows that will be renamed;
    ''' it also prefixes the summary label.
    ''' </summary>
    Private Shared Function CanRenameText() As String
        Return T(21487, 37325, 21629, 21517)
    End Function

    ''' <summary>
    ''' Status value that ApplyStatusCellStyle shows in grey; any status other than this one and
    ''' CanRenameText is shown in red.
    ''' </summary>
    Private Shared Function NoChangeText() As String
        Return T(26080, 38656, 26356, 25913)
    End Function

    Private Sub BuildUI()
        Me.SuspendLayout()

        ' Six rows: info banner (0), spacer, a rule bar that auto-sizes to its wrapped content
        ' (2), spacer, the grid taking all remaining height (4), and a fixed-height button bar
        ' (5).
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 12, 16, 16),
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 6,
            .Margin = New Padding(0)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 10))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 10))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        Me.Controls.Add(layout)

        Dim infoPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(10, 6, 10, 6),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(infoPanel, Color.FromArgb(33, 115, 70))
        _lblInfo = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Bold)
        }
        infoPanel.Controls.Add(_lblInfo)
        layout.Controls.Add(infoPanel, 0, 0)

        Dim rulePanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        Dim lblRuleChoose As Label = New Label() With {
            .Text = T(36873, 25321, 37325, 21629, 21517, 35268, 21017, 65306),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(34, 34, 34),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 8, 0)
        }
        rulePanel.Controls.Add(lblRuleChoose)

        ' Each preset button passes an enum member name and its fixed delimiter to ApplyRule; its
        ' caption joins the code-built text with that same delimiter.
        _btnHongYe = WinFormsDialogHelper.CreateFeatureButton(T(23439, 19994, 65288) & "\" & T(65289), True)
        _btnHongYe.Size = New Size(120, 28)
        _btnHongYe.Margin = New Padding(0, 0, 8, 8)
        AddHandler _btnHongYe.Click, Sub() ApplyRule("HongYe", "\")
        rulePanel.Controls.Add(_btnHongYe)

        _btnSiWeiEr = WinFormsDialogHelper.CreateFeatureButton(T(26031, 32500, 23572, 65288) & "-" & T(65289), False)
        _btnSiWeiEr.Size = New Size(120, 28)
        _btnSiWeiEr.Margin = New Padding(0, 0, 16, 8)
        AddHandler _btnSiWeiEr.Click, Sub() ApplyRule("SiWeiEr", "-")
        rulePanel.Controls.Add(_btnSiWeiEr)

        Dim lblCustomDelimiter As Label = New Label() With {
            .Text = T(33258, 23450, 20041, 20998, 38548, 31526, 65306),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 8, 0)
        }
        rulePanel.Controls.Add(lblCustomDelimiter)

        _txtDelimiter = New TextBox() With {
            .Text = "",
            .Size = New Size(90, 24),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 2, 8, 8)
        }
        rulePanel.Controls.Add(_txtDelimiter)

        _btnCustom = WinFormsDialogHelper.CreateFeatureButton(T(24212, 29992), False)
        _btnCustom.Size = New Size(60, 28)
        _btnCustom.Margin = New Padding(0, 0, 0, 8)
        ' The custom delimiter is trimmed, so surrounding spaces are dropped and a whitespace-only
        ' entry gets a message instead of reaching the view model.
        AddHandler _btnCustom.Click, Sub()
                                         Dim delimiter = If(_txtDelimiter.Text, "").Trim()
                                         If String.IsNullOrWhiteSpace(delimiter) Then
                                             MessageBox.Show(T(35831, 36755, 20837, 33258, 23450, 20041, 20998, 38548, 31526, 12290), T(25552, 31034), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                             Return
                                         End If
                                         ApplyRule("Custom", delimiter)
                                     End Sub
        rulePanel.Controls.Add(_btnCustom)

        layout.Controls.Add(rulePanel, 0, 2)

        ' EditOnEnter with single-cell selection lets the user type straight into ProposedName,
        ' the only editable column. With AutoGenerateColumns off, the columns keep the order 0
        ' SheetName, 1 ProposedName, 2 StatusText, which the handlers index by number.
        _list = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .EditMode = DataGridViewEditMode.EditOnEnter,
            .RowHeadersVisible = False,
            .AutoGenerateColumns = False
        }
        WinFormsDialogHelper.ApplyFeatureEditableGridStyle(_list)
        _list.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "SheetName",
            .HeaderText = T(24037, 20316, 34920),
            .Width = 200,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _list.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ProposedName",
            .HeaderText = T(26032, 21517, 31216),
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        _list.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "StatusText",
            .HeaderText = T(29366, 24577),
            .Width = 180,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        })
        ' A click activates a sheet; ending an edit sends the typed name to the view model.
        AddHandler _list.CellClick, AddressOf OnListCellClick
        AddHandler _list.CellEndEdit, AddressOf OnListCellEndEdit
        layout.Controls.Add(_list, 0, 4)

        ' The first column takes the spare width for the status text, which pushes the two
        ' auto-sized buttons to the right edge.
        Dim bottomBar As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomBar.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _lblStatus = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(120, 120, 120),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 6, 12, 0)
        }
        bottomBar.Controls.Add(_lblStatus, 0, 0)

        _btnCancel = WinFormsDialogHelper.CreateFeatureButton(T(21462, 28040), False)
        _btnCancel.Size = New Size(90, 28)
        _btnCancel.Anchor = AnchorStyles.Right
        _btnCancel.Margin = New Padding(0, 4, 8, 0)
        AddHandler _btnCancel.Click, Sub()
                                         Me.DialogResult = DialogResult.Cancel
                                         Me.Close()
                                     End Sub
        bottomBar.Controls.Add(_btnCancel, 1, 0)

        _btnOk = WinFormsDialogHelper.CreateFeatureButton(T(24320, 22987, 37325, 21629, 21517), True)
        _btnOk.Size = New Size(90, 28)
        _btnOk.Anchor = AnchorStyles.Right
        _btnOk.Margin = New Padding(0, 4, 0, 0)
        AddHandler _btnOk.Click, AddressOf OnOk
        bottomBar.Controls.Add(_btnOk, 2, 0)

        layout.Controls.Add(bottomBar, 0, 5)

        ' Enter and Esc map to OK and Cancel.
        Me.AcceptButton = _btnOk
        Me.CancelButton = _btnCancel

        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Resolves ruleName case-insensitively against whatever enum type the current Rule's RuleType
    ''' has, then calls SetRule(value, delimiter) on the view model by late binding. For example,
    ''' "custom" still matches a member named Custom. If the name is not a member or SetRule throws,
    ''' the exception is swallowed and the preview is not redrawn.
    ''' </summary>
    Private Sub ApplyRule(ruleName As String, delimiter As String)
        ' Without a current Rule there is no enum type to parse against, so nothing is applied.
        If _vm Is Nothing OrElse _vm.Rule Is Nothing Then Return
        Try
            Dim enumType = _vm.Rule.RuleType.GetType()
            Dim e = [Enum].Parse(enumType, ruleName, True)
            CallByName(_vm, "SetRule", CallType.Method, e, delimiter)
            RefreshPreviewUI()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the info banner, every grid row and the summary from the view model. The banner is
    ''' updated in its own Try block, so a failure there does not stop the grid rebuild.
    ''' </summary>
    Private Sub RefreshPreviewUI()
        If _isRefreshingPreview Then Return

        _isRefreshingPreview = True
        Try
            Dim selectedSheetNames As List(Of String) = Nothing
            If _vm IsNot Nothing Then
                selectedSheetNames = _vm.GetSelectedSheetNames()
            End If

            ' A missing view model or a Nothing list counts as zero; with 3 selected sheets the
            ' banner reads its first text, " 3 ", then the second text.
            Dim selectedCount As Integer = If(selectedSheetNames Is Nothing, 0, selectedSheetNames.Count)
            _lblInfo.Text = T(24050, 36873) & " " & selectedCount.ToString() & " " & T(20010, 24037, 20316, 34920, 65292, 21487, 25353, 35268, 21017, 25209, 37327, 37325, 21629, 21517, 12290)
        Catch
        End Try

        Try
            _list.SuspendLayout()
            ' Rows are cleared before the early return, so with no view model or no PreviewItems
            ' the grid stays empty. The Finally block still resumes layout and clears the guard.
            _list.Rows.Clear()
            If _vm Is Nothing OrElse _vm.PreviewItems Is Nothing Then
                Return
            End If

            For Each item In _vm.PreviewItems
                ' Nothing values become empty strings, so every cell holds text and the status
                ' comparison has a value to test.
                Dim rowIndex = _list.Rows.Add(If(item.SheetName, ""), If(item.ProposedName, ""), If(item.StatusText, ""))
                Dim row = _list.Rows(rowIndex)
                ApplyStatusCellStyle(row, If(item.StatusText, ""))
            Next
            ' The summary is recomputed only after all rows are added.
            RefreshStatusSummary()
        Catch
            ' A failure mid-loop leaves the rows added so far in place, and Finally still runs.
            Return
        Finally
            Try
                _list.ResumeLayout()
            Catch
            End Try
            ' Reset in Finally so that every exit path, including the early Return, lets the next
            ' refresh run.
            _isRefreshingPreview = False
        End Try
    End Sub

    ''' <summary>
    ''' Colours only the status cell (index 2): green for the rename status, grey for the no-change
    ''' status, and red for anything else, including an empty status. Rows with fewer than three
    ''' cells are left untouched.
    ''' </summary>
    Private Sub ApplyStatusCellStyle(row As DataGridViewRow, statusText As String)
        If row Is Nothing Then Return
        If row.Cells Is Nothing OrElse row.Cells.Count <= 2 Then Return

        If String.Equals(statusText, CanRenameText(), StringComparison.OrdinalIgnoreCase) Then
            row.Cells(2).Style.ForeColor = Color.FromArgb(33, 115, 70)
        ElseIf String.Equals(statusText, NoChangeText(), StringComparison.OrdinalIgnoreCase) Then
            row.Cells(2).Style.ForeColor = Color.FromArgb(120, 120, 120)
        Else
            row.Cells(2).Style.ForeColor = Color.FromArgb(180, 60, 60)
        End If
    End Sub

    ''' <summary>
    ''' Counts PreviewItems whose status equals CanRenameText and compares that with the total. For
    ''' example, 5 items with 3 renameable show the rename text, then 3, then 5, separated by
    ''' code-built punctuation. If reading the items throws, the counts gathered so far are shown.
    ''' </summary>
    Private Sub RefreshStatusSummary()
        If _lblStatus Is Nothing OrElse _lblStatus.IsDisposed Then Return

        Dim renameCount As Integer = 0
        Dim totalCount As Integer = 0
        Try
            If _vm IsNot Nothing AndAlso _vm.PreviewItems IsNot Nothing Then
                totalCount = _vm.PreviewItems.Count
                For Each item In _vm.PreviewItems
                    If String.Equals(If(item.StatusText, ""), CanRenameText(), StringComparison.OrdinalIgnoreCase) Then
                        renameCount += 1
                    End If
                Next
            End If
        Catch
        End Try

        _lblStatus.Text = CanRenameText() & T(65306) & renameCount.ToString() &
                          T(65292, 24635, 35745, 65306) & totalCount.ToString()
    End Sub

    ''' <summary>
    ''' Refreshes one grid row in place from the item at the same index, which relies on rows and
    ''' PreviewItems sharing the same order. If either list has no entry at rowIndex, for example
    ''' because the view model changed its item count after the edit, it falls back to a full
    ''' rebuild.
    ''' </summary>
    Private Sub UpdatePreviewRow(rowIndex As Integer)
        If _list Is Nothing OrElse _list.IsDisposed Then Return
        If _vm Is Nothing OrElse _vm.PreviewItems Is Nothing Then Return
        If rowIndex < 0 Then Return
        If rowIndex >= _list.Rows.Count OrElse rowIndex >= _vm.PreviewItems.Count Then
            RefreshPreviewUI()
            Return
        End If

        Dim item = _vm.PreviewItems(rowIndex)
        Dim row = _list.Rows(rowIndex)
        row.Cells(0).Value = If(item.SheetName, "")
        row.Cells(1).Value = If(item.ProposedName, "")
        row.Cells(2).Value = If(item.StatusText, "")
        ApplyStatusCellStyle(row, If(item.StatusText, ""))
        RefreshStatusSummary()
    End Sub

    ''' <summary>
    ''' Only edits to column 1 are forwarded. The view model receives the sheet name from column 0
    ''' and the typed text, so the change is keyed by sheet name rather than by row.
    ''' </summary>
    Private Sub OnListCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If e Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return
        If _vm Is Nothing OrElse _list Is Nothing Then Return

        Try
            Dim rowIndex = e.RowIndex
            Dim sheetName As String = ""
            Dim proposedName As String = ""

            If _list.Rows(e.RowIndex).Cells(0).Value IsNot Nothing Then
                sheetName = _list.Rows(e.RowIndex).Cells(0).Value.ToString()
            End If

            If _list.Rows(e.RowIndex).Cells(1).Value IsNot Nothing Then
                proposedName = _list.Rows(e.RowIndex).Cells(1).Value.ToString()
            End If

            _vm.SetManualProposedName(sheetName, proposedName)

            ' The row update is posted with BeginInvoke so it runs after the grid has finished
            ' ending the edit, instead of rewriting cells from inside CellEndEdit. Without a
            ' window handle nothing can be posted, so the update runs directly.
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New MethodInvoker(Sub() UpdatePreviewRow(rowIndex)))
            Else
                UpdatePreviewRow(rowIndex)
            End If
        Catch
        End Try
    End Sub

    Private Sub OnListCellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e Is Nothing OrElse e.RowIndex < 0 Then Return
        If _vm Is Nothing OrElse _list Is Nothing Then Return

        If e.RowIndex >= _list.Rows.Count Then Return

        Try
            ' Reads the cell by column name; Convert.ToString turns a Nothing cell value into an
            ' empty string.
            Dim sheetName As String = Convert.ToString(_list.Rows(e.RowIndex).Cells("SheetName").Value)
            _vm.ActivateSheet(sheetName)
        Catch
            ' 忽略激活失败
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modeless progress dialog and runs ExecuteRename on this thread, with a callback that
    ''' passes each status text and progress value to that dialog. The progress dialog is closed in
    ''' every case. An exception is reported and leaves this dialog open.
    ''' </summary>
    Private Sub OnOk(sender As Object, e As EventArgs)
        If _vm IsNot Nothing Then
            Dim progressDialog As ExportProgressDialog = New ExportProgressDialog(TitleText())
            progressDialog.Show()

            Dim result As Object = Nothing
            Try
                result = _vm.ExecuteRename(Sub(statusText As String, progress As Integer) progressDialog.UpdateStatus(statusText, progress))
            Catch ex As Exception
                MessageBox.Show(T(25191, 34892, 22833, 36133, 65306) & ex.Message,
                                T(38169, 35823),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            Finally
                Try
                    progressDialog.Close()
                Catch
                End Try
            End Try

            ' A Nothing result, including the one left after an exception, keeps the dialog open
            ' so the user can adjust or cancel.
            If result IsNot Nothing Then
                Dim renamed As Integer = 0
                Dim skipped As Integer = 0
                Dim failed As Integer = 0

                Try
                    ' Each count is read by property name through late binding. A missing or
                    ' non-numeric property leaves that count at 0 and does not affect the other
                    ' two.
                    renamed = CInt(CallByName(result, "RenamedCount", CallType.Get))
                Catch
                End Try
                Try
                    skipped = CInt(CallByName(result, "SkippedCount", CallType.Get))
                Catch
                End Try
                Try
                    failed = CInt(CallByName(result, "FailedCount", CallType.Get))
                Catch
                End Try

                ' For example, 4 renamed, 1 skipped and 0 failed produce the code-built text
                ' segments interleaved with 4, 1 and 0, after which the dialog closes with OK.
                MessageBox.Show(T(23436, 25104, 65306, 37325, 21629, 21517) & " " & renamed.ToString() & " " & T(20010, 65292, 36339, 36807) & " " & skipped.ToString() & " " & T(20010, 65292, 22833, 36133) & " " & failed.ToString() & " " & T(20010, 12290),
                                TitleText(),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

End Class
