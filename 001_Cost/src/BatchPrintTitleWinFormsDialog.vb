''' <summary>
''' Edits the print-title rows and columns applied to many worksheets at once, as a view over a
''' BatchPrintTitleViewModel that holds the options, the preview rows and the apply logic. Every
''' user edit goes through OnOptionsChanged. That handler pushes the checkbox and text values into
''' the view model with SetOptions, then rebuilds the preview list and status line from PreviewItems
''' and ValidateOptions. The _isUpdatingUI flag lets code set controls without their change events
''' writing back into the view model. On OK the options are validated again, ExecuteApply runs
''' behind a progress window, and a summary of the result is shown before the dialog closes with
''' DialogResult.OK.
''' </summary>
Public Class BatchPrintTitleWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' May be Nothing. Each method that reads it checks for that first, so the dialog then shows
    ''' empty options and a disabled OK button instead of failing.
    ''' </summary>
    Private ReadOnly _vm As 工作表工具.工作表导航.批量打印标题.BatchPrintTitleViewModel
    Private _lblInfo As Label
    Private _chkRows As CheckBox
    Private _txtRows As TextBox
    Private _chkColumns As CheckBox
    Private _txtColumns As TextBox
    Private _btnLoadActive As Button
    Private _btnClear As Button
    Private _list As ListView
    Private _lblStatus As Label
    Private _btnOk As Button
    Private _btnCancel As Button
    ''' <summary>
    ''' True while code is filling the controls. OnOptionsChanged returns early while it is set, so
    ''' loading or clearing fields does not send SetOptions calls built from half-updated controls.
    ''' </summary>
    Private _isUpdatingUI As Boolean = False

    Public Sub New(vm As 工作表工具.工作表导航.批量打印标题.BatchPrintTitleViewModel)
        _vm = vm

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(
            Me,
            "批量打印标题",
            New Size(920, 600),
            New Size(720, 520),
            Nothing,
            True,
            True)
        MaximizeBox = True
        MinimizeBox = False
        TopMost = True
        ShowInTaskbar = False

        ' Order matters: BuildUI must create the controls before LoadOptionsFromViewModel writes
        ' into them. The preview is refreshed last so the list and OK button match the loaded
        ' options.
        BuildUI()
        LoadOptionsFromViewModel()
        RefreshPreviewUI()
    End Sub

    Private Sub BuildUI()
        SuspendLayout()

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(16, 12, 16, 16),
            .BackColor = Color.White,
            .ColumnCount = 1,
            .RowCount = 6,
            .Margin = New Padding(0)
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Six rows: info bar, spacer, auto-sized options block, spacer, the list taking all
        ' remaining height, and the button bar.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 10))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 10))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        Controls.Add(root)

        Dim infoBar As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(10, 6, 10, 6),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        WinFormsDialogHelper.AddFeatureBorder(infoBar, Color.FromArgb(33, 115, 70))
        _lblInfo = New Label With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .BackColor = infoBar.BackColor,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Microsoft YaHei UI", 9, FontStyle.Bold)
        }
        infoBar.Controls.Add(_lblInfo)
        root.Controls.Add(infoBar, 0, 0)

        Dim optionsPanel As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        optionsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        optionsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        optionsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        optionsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        optionsPanel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim lblHint As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 0, 0, 8),
            .Text = "勾选要批量应用的打印标题项；留空表示清空对应打印标题。"
        }
        optionsPanel.Controls.Add(lblHint, 0, 0)

        Dim rowActionsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(0)
        }

        _btnLoadActive = WinFormsDialogHelper.CreateFeatureButton("读取当前活动表", False)
        _btnLoadActive.Size = New Size(120, 28)
        _btnLoadActive.Margin = New Padding(0, 0, 8, 0)
        AddHandler _btnLoadActive.Click, AddressOf OnLoadActiveClick
        rowActionsPanel.Controls.Add(_btnLoadActive)

        _btnClear = WinFormsDialogHelper.CreateFeatureButton("清空打印标题", False)
        _btnClear.Size = New Size(110, 28)
        _btnClear.Margin = New Padding(0)
        AddHandler _btnClear.Click, AddressOf OnClearClick
        rowActionsPanel.Controls.Add(_btnClear)
        optionsPanel.Controls.Add(rowActionsPanel, 0, 1)

        Dim rowPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(0)
        }

        _chkRows = New CheckBox With {
            .Text = "顶端标题行",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 8, 0)
        }
        ' The checkboxes and text boxes all share one handler, so each toggle or keystroke
        ' re-sends all four values and rebuilds the whole preview.
        AddHandler _chkRows.CheckedChanged, AddressOf OnOptionsChanged
        rowPanel.Controls.Add(_chkRows)

        _txtRows = New TextBox With {
            .Size = New Size(140, 24),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 2, 8, 0)
        }
        AddHandler _txtRows.TextChanged, AddressOf OnOptionsChanged
        rowPanel.Controls.Add(_txtRows)

        Dim lblRowExample As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 0, 0),
            .Text = "示例：1、1:3、$1:$3"
        }
        rowPanel.Controls.Add(lblRowExample)
        optionsPanel.Controls.Add(rowPanel, 0, 2)

        Dim columnPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.White,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }

        _chkColumns = New CheckBox With {
            .Text = "左侧标题列",
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 5, 8, 0)
        }
        AddHandler _chkColumns.CheckedChanged, AddressOf OnOptionsChanged
        columnPanel.Controls.Add(_chkColumns)

        _txtColumns = New TextBox With {
            .Size = New Size(140, 24),
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 2, 8, 0)
        }
        AddHandler _txtColumns.TextChanged, AddressOf OnOptionsChanged
        columnPanel.Controls.Add(_txtColumns)

        Dim lblColExample As New Label With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(96, 96, 96),
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 6, 0, 0),
            .Text = "示例：A、A:C、$A:$C"
        }
        columnPanel.Controls.Add(lblColExample)
        optionsPanel.Controls.Add(columnPanel, 0, 3)

        root.Controls.Add(optionsPanel, 0, 2)

        _list = New ListView With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .HideSelection = False
        }
        _list.Columns.Add("工作表", 180)
        _list.Columns.Add("当前标题行", 120)
        _list.Columns.Add("当前标题列", 120)
        _list.Columns.Add("设置后标题行", 140)
        _list.Columns.Add("设置后标题列", 140)
        _list.Columns.Add("状态", 180)
        root.Controls.Add(_list, 0, 4)

        Dim bottom As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .ColumnCount = 3,
            .RowCount = 1,
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottom.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _lblStatus = New Label With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(120, 120, 120),
            .BackColor = Color.Transparent,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 6, 12, 0)
        }
        bottom.Controls.Add(_lblStatus, 0, 0)

        _btnCancel = WinFormsDialogHelper.CreateFeatureButton("取消", False)
        _btnCancel.Size = New Size(90, 28)
        _btnCancel.Anchor = AnchorStyles.Right
        _btnCancel.Margin = New Padding(0, 4, 8, 0)
        ' Escape also reaches this handler, because CancelButton is set to this button further
        ' down.
        AddHandler _btnCancel.Click, Sub()
                                         DialogResult = DialogResult.Cancel
                                         Close()
                                     End Sub
        bottom.Controls.Add(_btnCancel, 1, 0)

        _btnOk = WinFormsDialogHelper.CreateFeatureButton("开始设置", True)
        _btnOk.Size = New Size(90, 28)
        _btnOk.Anchor = AnchorStyles.Right
        _btnOk.Margin = New Padding(0, 4, 0, 0)
        AddHandler _btnOk.Click, AddressOf OnOk
        bottom.Controls.Add(_btnOk, 2, 0)

        root.Controls.Add(bottom, 0, 5)

        ' Enter triggers OnOk through AcceptButton, and OnOk validates again before applying.
        AcceptButton = _btnOk
        CancelButton = _btnCancel

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Copies the view model's Options into the controls. When the view model or its Options is
    ''' Nothing, both boxes are unticked and both texts emptied. A Nothing title string becomes an
    ''' empty text.
    ''' </summary>
    Private Sub LoadOptionsFromViewModel()
        ' Without the flag, each Checked or Text assignment would fire OnOptionsChanged and push a
        ' partly loaded set of options. Finally clears the flag even if an assignment throws.
        _isUpdatingUI = True
        Try
            Dim opt = If(_vm Is Nothing, Nothing, _vm.Options)
            If opt Is Nothing Then
                _chkRows.Checked = False
                _txtRows.Text = ""
                _chkColumns.Checked = False
                _txtColumns.Text = ""
            Else
                _chkRows.Checked = opt.ApplyRows
                _txtRows.Text = If(opt.PrintTitleRows, "")
                _chkColumns.Checked = opt.ApplyColumns
                _txtColumns.Text = If(opt.PrintTitleColumns, "")
            End If
            ' Called directly because the suppressed change handler would otherwise be the one to
            ' update the enabled states.
            UpdateInputState()
        Finally
            _isUpdatingUI = False
        End Try
    End Sub

    ''' <summary>
    ''' Each text box is editable only while its checkbox is ticked. The null checks let this run
    ''' before BuildUI has created the controls.
    ''' </summary>
    Private Sub UpdateInputState()
        If _txtRows IsNot Nothing Then
            _txtRows.Enabled = (_chkRows IsNot Nothing AndAlso _chkRows.Checked)
        End If
        If _txtColumns IsNot Nothing Then
            _txtColumns.Enabled = (_chkColumns IsNot Nothing AndAlso _chkColumns.Checked)
        End If
    End Sub

    Private Sub OnOptionsChanged(sender As Object, e As EventArgs)
        If _isUpdatingUI Then Return
        UpdateInputState()
        PushOptionsToViewModel()
        RefreshPreviewUI()
    End Sub

    ''' <summary>
    ''' Always sends all four values together, so the view model gets a consistent set rather than
    ''' only the field that changed.
    ''' </summary>
    Private Sub PushOptionsToViewModel()
        If _vm Is Nothing Then Return
        _vm.SetOptions(_chkRows.Checked, _txtRows.Text, _chkColumns.Checked, _txtColumns.Text)
    End Sub

    ''' <summary>
    ''' The view model replaces its options with those read from the active worksheet. The controls
    ''' are then reloaded under the update flag, so the load does not push the same values straight
    ''' back.
    ''' </summary>
    Private Sub OnLoadActiveClick(sender As Object, e As EventArgs)
        If _vm Is Nothing Then Return
        _vm.LoadOptionsFromActiveWorksheet()
        LoadOptionsFromViewModel()
        ' Needed because LoadOptionsFromViewModel only fills the controls and does not rebuild the
        ' preview.
        RefreshPreviewUI()
    End Sub

    ''' <summary>
    ''' Ticks both boxes with empty text. Per the hint label, an empty value with its box ticked
    ''' means that print title is cleared.
    ''' </summary>
    Private Sub OnClearClick(sender As Object, e As EventArgs)
        _isUpdatingUI = True
        Try
            _chkRows.Checked = True
            _txtRows.Text = ""
            _chkColumns.Checked = True
            _txtColumns.Text = ""
            UpdateInputState()
        Finally
            _isUpdatingUI = False
        End Try
        ' Pushed once, after the flag is reset, with the complete cleared set rather than once per
        ' control change.
        PushOptionsToViewModel()
        RefreshPreviewUI()
    End Sub

    ''' <summary>
    ''' Rebuilds the header text, the preview list, the OK button state and the status line from the
    ''' view model.
    ''' </summary>
    Private Sub RefreshPreviewUI()
        ' The header update has its own Try, so a failure while counting selected sheets does not
        ' stop the list from being rebuilt.
        Try
            Dim selected = If(_vm Is Nothing, Nothing, _vm.GetSelectedSheetNames())
            Dim selectedCount = If(selected Is Nothing, 0, selected.Count)
            _lblInfo.Text = "已选 " & selectedCount.ToString() & " 个工作表，批量设置打印标题。"
        Catch
        End Try

        Try
            ' BeginUpdate stops repainting while items are cleared and re-added. The matching
            ' EndUpdate sits in Finally so the list is never left frozen if a step throws.
            _list.BeginUpdate()
            _list.Items.Clear()

            Dim changedCount As Integer = 0
            Dim unchangedCount As Integer = 0
            Dim invalidCount As Integer = 0

            If _vm IsNot Nothing AndAlso _vm.PreviewItems IsNot Nothing Then
                For Each p In _vm.PreviewItems
                    Dim item As New ListViewItem(If(p.SheetName, ""))
                    item.SubItems.Add(If(p.CurrentRows, ""))
                    item.SubItems.Add(If(p.CurrentColumns, ""))
                    item.SubItems.Add(If(p.NewRows, ""))
                    item.SubItems.Add(If(p.NewColumns, ""))
                    item.SubItems.Add(If(p.StatusText, ""))

                    ' Rows are classified by status text, compared case-insensitively. Exactly
                    ' "将更新" is coloured green and counted as changed. "无需更改" keeps the default
                    ' colour and is counted as skipped. Any other text, including Nothing, is
                    ' coloured red and counted as an anomaly. For example, statuses "将更新", "无需更改"
                    ' and an error message give counts 1, 1 and 1.
                    If String.Equals(p.StatusText, "将更新", StringComparison.OrdinalIgnoreCase) Then
                        item.ForeColor = Color.FromArgb(33, 115, 70)
                        changedCount += 1
                    ElseIf String.Equals(p.StatusText, "无需更改", StringComparison.OrdinalIgnoreCase) Then
                        unchangedCount += 1
                    Else
                        item.ForeColor = Color.FromArgb(180, 60, 60)
                        invalidCount += 1
                    End If

                    _list.Items.Add(item)
                Next
            End If

            ' ValidateOptions returns its message through this argument. When validation fails,
            ' that message replaces the counts in the status line and OK stays disabled.
            Dim canApply As String = ""
            Dim ok As Boolean = (_vm IsNot Nothing AndAlso _vm.ValidateOptions(canApply))
            _btnOk.Enabled = ok
            If ok Then
                ' For example, two changed sheets, one skipped and none failing give "将更新 2 个，跳过 1
                ' 个，异常 0 个。".
                _lblStatus.Text = "将更新 " & changedCount.ToString() & " 个，跳过 " & unchangedCount.ToString() & " 个，异常 " & invalidCount.ToString() & " 个。"
            Else
                _lblStatus.Text = canApply
            End If
        Catch
        Finally
            Try
                _list.EndUpdate()
            Catch
            End Try
        End Try
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        If _vm Is Nothing Then Return
        Dim msg As String = ""
        ' Validation runs again on OK, so pressing Enter with invalid options only shows the
        ' message and keeps the dialog open.
        If Not _vm.ValidateOptions(msg) Then
            MessageBox.Show(msg, "批量打印标题", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The progress window is shown modeless before ExecuteApply starts. The lambda forwards
        ' each status text and percent from the view model to it.
        Dim progress As New ExportProgressDialog("批量打印标题")
        progress.Show()
        Dim result As 工作表工具.工作表导航.批量打印标题.BatchPrintTitleResult = Nothing
        Try
            result = _vm.ExecuteApply(Sub(statusText, percent) progress.UpdateStatus(statusText, percent))
        Catch ex As Exception
            MessageBox.Show("执行失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Try
                progress.Close()
            Catch
            End Try
        End Try

        ' A Nothing result leaves the dialog open without a summary.
        If result Is Nothing Then Return

        Dim text = "完成：已设置 " & result.AppliedCount.ToString() & " 个，跳过 " & result.SkippedCount.ToString() & " 个，失败 " & result.FailedCount.ToString() & " 个。"
        ' Only the first message is shown in full and the rest are summarised by count. For
        ' example, four messages show the first one plus "另有 3 条详细信息。".
        If result.Messages IsNot Nothing AndAlso result.Messages.Count > 0 Then
            text &= Environment.NewLine & Environment.NewLine & result.Messages(0)
            If result.Messages.Count > 1 Then
                text &= Environment.NewLine & "另有 " & (result.Messages.Count - 1).ToString() & " 条详细信息。"
            End If
        End If
        MessageBox.Show(text, "批量打印标题", MessageBoxButtons.OK, MessageBoxIcon.Information)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
