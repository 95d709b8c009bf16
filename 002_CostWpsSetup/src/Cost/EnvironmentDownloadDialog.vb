' Shows the environment requirements that the installation service reports as unmet, and lets the
' user act on each one. The constructor builds a fixed four-row layout, subscribes to the
' service's progress event and fills the list through RefreshRequirements. Each missing item gets
' a row whose button either starts an automatic install through RunEnvironmentOperationAsync or
' opens an HTTPS page in the default browser. While an install runs, SetBusy disables the rows and
' footer buttons and OnFormClosing refuses to close. Each operation that starts ends by clearing
' the busy state and querying the service again, so the list shows the result.
Namespace Cost
Friend NotInheritable Class EnvironmentDownloadDialog
    Inherits Form


    ''' <summary>
    ''' Supplies requirement data, progress events, install operations and error recording; its
    ''' ProgressChanged handler is removed in OnFormClosed so the service stops calling into a
    ''' closed form.
    ''' </summary>
    Private ReadOnly _service As CostWpsSetup.InstallationService
    ''' <summary>
    ''' Single-column table that RefreshRequirements rebuilds from scratch: one fixed-height row per
    ''' missing requirement, plus a trailing percent row that takes the spare height.
    ''' </summary>
    Private ReadOnly _requirementsLayout As TableLayoutPanel
    Private ReadOnly _summaryLabel As Label
    Private ReadOnly _activityLabel As Label
    Private ReadOnly _progressBar As PortalProgressBar
    Private ReadOnly _refreshButton As PortalButton
    Private ReadOnly _closeButton As PortalButton
    ''' <summary>
    ''' Exists only while an operation runs: RunEnvironmentOperationAsync creates it, and its
    ''' Finally block disposes it and sets it back to Nothing.
    ''' </summary>
    Private _operationCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Set only through SetBusy. It stops a second operation from starting, blocks closing
    ''' mid-install and is read when row buttons are built.
    ''' </summary>
    Private _isBusy As Boolean

    Public Sub New(service As CostWpsSetup.InstallationService)
        _service = service

        Text = "准备运行环境"
        Icon = PortalTheme.CreateApplicationIcon()
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        MinimumSize = New Size(680, 540)
        Size = New Size(800, 600)
        BackColor = PortalTheme.PageBackground
        Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        AutoScaleMode = AutoScaleMode.Dpi

        ' The three fixed rows total 76 + 38 + 72 = 186px, so the requirements list gets whatever
        ' client height is left after those and the 40px of vertical padding.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(26, 20, 26, 20),
            .Margin = New Padding(0),
            .BackColor = PortalTheme.PageBackground
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))

        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.PageBackground
        }
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        header.Controls.Add(New Label() With {
            .Text = "运行环境",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 18.0F, FontStyle.Bold, GraphicsUnit.Point)
        }, 0, 0)
        _summaryLabel = New Label() With {
            .Name = "EnvironmentSummary",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }
        header.Controls.Add(_summaryLabel, 0, 1)

        _requirementsLayout = New TableLayoutPanel() With {
            .Name = "EnvironmentRequirements",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 0,
            .Margin = New Padding(0),
            .AutoScroll = True,
            .BackColor = PortalTheme.PageBackground
        }
        _requirementsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim status As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 4, 0, 0),
            .BackColor = PortalTheme.PageBackground
        }
        status.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        status.RowStyles.Add(New RowStyle(SizeType.Absolute, 4.0F))
        _activityLabel = New Label() With {
            .Name = "EnvironmentActivity",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Regular, GraphicsUnit.Point),
            .AutoEllipsis = True
        }
        _progressBar = New PortalProgressBar() With {
            .Name = "EnvironmentProgress",
            .Dock = DockStyle.Fill,
            .Height = 4
        }
        status.Controls.Add(_activityLabel, 0, 0)
        status.Controls.Add(_progressBar, 0, 1)

        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0, 12, 0, 0),
            .BackColor = PortalTheme.PageBackground
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        ' With RightToLeft flow the first control added sits at the right edge, so Close ends up
        ' rightmost and Re-detect sits to its left.
        Dim footerActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.PageBackground
        }
        _closeButton = UiFactory.CreateButton("CloseEnvironmentDialog", "关闭", PortalButtonStyle.Secondary, 86, PortalIconKind.None)
        _refreshButton = UiFactory.CreateButton("RefreshEnvironment", "重新检测", PortalButtonStyle.Secondary, 110, PortalIconKind.Refresh)
        ' DialogResult closes the form when it is shown with ShowDialog, and the explicit Close
        ' handler covers a form shown with Show; both paths go through OnFormClosing.
        _closeButton.DialogResult = DialogResult.OK
        AddHandler _closeButton.Click, Sub() Close()
        AddHandler _refreshButton.Click, AddressOf OnRefreshClick
        footerActions.Controls.Add(_closeButton)
        footerActions.Controls.Add(_refreshButton)
        footer.Controls.Add(footerActions, 1, 0)

        root.Controls.Add(header, 0, 0)
        root.Controls.Add(_requirementsLayout, 0, 1)
        root.Controls.Add(status, 0, 2)
        root.Controls.Add(footer, 0, 3)
        Controls.Add(root)

        ' Enter triggers a re-detection and Escape maps to the close button, which is disabled
        ' while busy.
        AcceptButton = _refreshButton
        CancelButton = _closeButton

        ' OnProgressChanged accepts calls from any thread and re-posts them to the UI thread
        ' itself.
        AddHandler _service.ProgressChanged, AddressOf OnProgressChanged
        ' The first population queries the service synchronously on the UI thread while the form
        ' is being constructed.
        RefreshRequirements()
    End Sub

    ''' <summary>
    ''' Refusing to close while busy keeps the controls alive for the pending operation's
    ''' continuation, which still writes _activityLabel and rebuilds the list; this also covers the
    ''' title-bar close box and Alt+F4.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(eventArgs As FormClosingEventArgs)
        If _isBusy Then
            eventArgs.Cancel = True
            Return
        End If

        MyBase.OnFormClosing(eventArgs)
    End Sub

    Protected Overrides Sub OnFormClosed(eventArgs As FormClosedEventArgs)
        RemoveHandler _service.ProgressChanged, AddressOf OnProgressChanged
        ' Null-conditional because the source exists only during an operation, and closing is
        ' refused while one runs.
        _operationCancellation?.Dispose()
        MyBase.OnFormClosed(eventArgs)
    End Sub

    Private Sub OnRefreshClick(sender As Object, eventArgs As EventArgs)
        RefreshRequirements()
    End Sub

    ''' <summary>
    ''' The optional list lets PrepareForLayoutVerification inject fixed data; otherwise the service
    ''' is queried with a Nothing argument. Only items with IsInstalled False get rows.
    ''' </summary>
    Private Sub RefreshRequirements(Optional requirementsOverride As IReadOnlyList(Of CostWpsSetup.EnvironmentRequirement) = Nothing)
        Dim requirements = (If(requirementsOverride, _service.GetEnvironmentRequirements(Nothing))).ToList()
        Dim missing = requirements.Where(Function(item) Not item.IsInstalled).ToList()

        _requirementsLayout.SuspendLayout()
        ' Disposing a child removes it from its parent's Controls collection, so disposing index 0
        ' repeatedly empties the table.
        While _requirementsLayout.Controls.Count > 0
            _requirementsLayout.Controls(0).Dispose()
        End While
        _requirementsLayout.RowStyles.Clear()
        ' The count is the missing rows plus one filler row, and never below 1. For example, 2
        ' missing gives rows 0 and 1 at 76px and row 2 as filler; 0 missing gives a single row
        ' that holds the ready panel.
        _requirementsLayout.RowCount = Math.Max(1, missing.Count + 1)

        For index As Integer = 0 To missing.Count - 1
            _requirementsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))
            _requirementsLayout.Controls.Add(CreateRequirementRow(missing(index)), 0, index)
        Next

        ' The trailing 100% row keeps the 76px cards packed at the top instead of letting them
        ' stretch.
        _requirementsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        If missing.Count = 0 Then
            _requirementsLayout.Controls.Add(CreateEnvironmentReadyState(), 0, 0)
        End If
        _requirementsLayout.ResumeLayout(True)

        ' Equals missing.Count. For example, 3 requirements with 1 not installed produce the "1
        ' item not yet met" summary and the prompt to use the download buttons.
        Dim missingCount = requirements.Where(Function(item) Not item.IsInstalled).Count()
        _summaryLabel.Text = If(missingCount = 0,
                                "当前设备已具备全部运行条件",
                                $"检测到 {missingCount} 项运行条件尚未满足")
        _activityLabel.Text = If(missingCount = 0,
                                 "环境检测通过，可以关闭此窗口",
                                 "请逐项点击缺失环境右侧的下载按钮")
    End Sub

    ''' <summary>
    ''' The 50% / 42px / 50% rows centre the message vertically, and Anchor None centres the
    ''' auto-sized flow panel horizontally in the middle cell.
    ''' </summary>
    Private Function CreateEnvironmentReadyState() As Control
        Dim state As New PortalSurface() With {
            .Name = "EnvironmentReadyState",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(24)
        }

        Dim content As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.SurfaceColor
        }
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim message As New FlowLayoutPanel() With {
            .Anchor = AnchorStyles.None,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .BackColor = PortalTheme.SurfaceColor,
            .Margin = New Padding(0)
        }
        message.Controls.Add(New PortalStatusIndicator() With {
            .BackColor = PortalTheme.SuccessColor,
            .Margin = New Padding(0, 12, 12, 0)
        })
        message.Controls.Add(New Label() With {
            .Name = "EnvironmentReadyTitle",
            .Text = "运行环境已准备完成",
            .AutoSize = True,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 14.0F, FontStyle.Bold, GraphicsUnit.Point),
            .Margin = New Padding(0, 5, 0, 0)
        })
        content.Controls.Add(message, 0, 1)
        state.Controls.Add(content)
        Return state
    End Function

    ''' <summary>
    ''' One card has three columns: a 28px indicator, a stretching text column and a 146px action
    ''' column. Control names embed requirement.Kind, so they differ only between kinds.
    ''' </summary>
    Private Function CreateRequirementRow(requirement As CostWpsSetup.EnvironmentRequirement) As Control
        Dim surface As New PortalSurface() With {
            .Name = $"Requirement_{requirement.Kind}",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .Padding = New Padding(16, 7, 14, 7)
        }
        Dim content As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.SurfaceColor
        }
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 28.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 146.0F))

        Dim indicatorHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.SurfaceColor
        }
        Dim indicator As New PortalStatusIndicator() With {
            .BackColor = If(requirement.IsInstalled, PortalTheme.SuccessColor, PortalTheme.WarningColor)
        }
        indicatorHost.Controls.Add(indicator)
        ' The indicator is recentred on each resize; integer division and Max(0) pin it to the top
        ' or left edge when the host is smaller. For example, a 28x62 host with a 12x12 indicator
        ' places it at (8, 25).
        AddHandler indicatorHost.Resize, Sub()
                                             indicator.Location = New Point(
                                                 Math.Max(0, (indicatorHost.ClientSize.Width - indicator.Width) \ 2),
                                                 Math.Max(0, (indicatorHost.ClientSize.Height - indicator.Height) \ 2))
                                         End Sub

        Dim text As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .BackColor = PortalTheme.SurfaceColor
        }
        text.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        text.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        text.Controls.Add(New Label() With {
            .Name = $"RequirementState_{requirement.Kind}",
            .Text = If(requirement.IsInstalled, "运行条件已满足", "运行条件待准备"),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 10.0F, FontStyle.Bold, GraphicsUnit.Point)
        }, 0, 0)
        text.Controls.Add(New Label() With {
            .Name = $"RequirementDetail_{requirement.Kind}",
            .Text = If(requirement.IsInstalled,
                       "检测通过，无需处理",
                       If(requirement.CanInstallAutomatically, "请点击右侧按钮下载并静默安装", "需要通过官方页面单独完成准备")),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Regular, GraphicsUnit.Point)
        }, 0, 1)

        ' Three states choose the label and icon: installed gives "ready" and Success,
        ' automatically installable gives Download, and anything else gives External for the
        ' browser page.
        Dim actionText = If(requirement.IsInstalled,
                            "已就绪",
                            If(requirement.CanInstallAutomatically, "下载并安装", "打开准备页面"))
        Dim actionIcon = If(requirement.IsInstalled,
                            PortalIconKind.Success,
                            If(requirement.CanInstallAutomatically, PortalIconKind.Download, PortalIconKind.External))
        Dim action = UiFactory.CreateButton($"EnvironmentAction_{requirement.Kind}",
                                            actionText,
                                            PortalButtonStyle.Secondary,
                                            136,
                                            actionIcon)
        action.Dock = DockStyle.Fill
        action.Margin = New Padding(10, 4, 0, 4)
        ' RunEnvironmentOperationAsync clears busy before it calls RefreshRequirements, so rebuilt
        ' buttons come back enabled unless the item is now installed.
        action.Enabled = Not _isBusy AndAlso Not requirement.IsInstalled
        If Not requirement.IsInstalled Then
            If requirement.CanInstallAutomatically Then
                ' The Async Sub awaits the shared runner, which catches the operation's own
                ' failures and cancellation, so those do not surface in this handler.
                AddHandler action.Click, Async Sub(sender, eventArgs) Await InstallRequirementAsync(requirement.Kind)
            Else
                ' The lambda captures this requirement object, so the URL used is the one from the
                ' snapshot taken at the last refresh.
                AddHandler action.Click, Sub() OpenOfficialDownload(requirement)
            End If
        End If

        content.Controls.Add(indicatorHost, 0, 0)
        content.Controls.Add(text, 1, 0)
        content.Controls.Add(action, 2, 0)
        surface.Controls.Add(content)
        Return surface
    End Function

    Private Sub OpenOfficialDownload(requirement As CostWpsSetup.EnvironmentRequirement)
        Try
            Dim downloadUri As Uri = Nothing
            ' Only absolute HTTPS addresses are opened. Nothing, a relative path or any other
            ' scheme throws here, so it follows the same reporting path as a failed shell launch.
            If Not Uri.TryCreate(requirement.DownloadUrl, UriKind.Absolute, downloadUri) OrElse Not downloadUri.Scheme = Uri.UriSchemeHttps Then
                Throw New InvalidOperationException("下载地址无效。")
            End If

            ' UseShellExecute hands the address to the shell so the default browser opens it
            ' instead of the URL being treated as a program to run.
            Dim startInfo As New ProcessStartInfo(downloadUri.AbsoluteUri) With {
                .UseShellExecute = True
            }
            Process.Start(startInfo)
            _activityLabel.Text = "已打开官方准备页面"
        Catch ex As Exception
            _service.RecordSupportError(ex)
            _activityLabel.Text = "未能打开官方网站"
            MessageBox.Show(Me,
                            "无法打开官方网站，请检查系统的默认浏览器设置后重试。",
                            "造价工具箱",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Disabling the requirements table disables every row button inside it, whatever each button's
    ''' own Enabled value is.
    ''' </summary>
    Private Sub SetBusy(isBusy As Boolean)
        _isBusy = isBusy
        _requirementsLayout.Enabled = Not isBusy
        _refreshButton.Enabled = Not isBusy
        _closeButton.Enabled = Not isBusy
        _progressBar.IsActive = isBusy
        UseWaitCursor = isBusy
    End Sub

    ''' <summary>
    ''' IsDisposed is checked first, since BeginInvoke on a disposed form throws. The re-posted call
    ''' runs this check again on the UI thread before it writes the mapped message.
    ''' </summary>
    Private Sub OnProgressChanged(sender As Object, message As String)
        If IsDisposed Then
            Return
        End If

        If InvokeRequired Then
            BeginInvoke(New Action(Sub() OnProgressChanged(sender, message)))
            Return
        End If

        ' Raw service text is never shown directly; it is passed through ToPublicProgress with
        ' False first.
        _activityLabel.Text = CostWpsSetup.UserMessageMapper.ToPublicProgress(message, False)
    End Sub

    ''' <summary>
    ''' Binds the requirement kind into a token-taking delegate so the install goes through the
    ''' shared busy and cancellation handling.
    ''' </summary>
    Private Async Function InstallRequirementAsync(kind As CostWpsSetup.EnvironmentRequirementKind) As Task
        Await RunEnvironmentOperationAsync(Function(token) _service.InstallEnvironmentRequirementAsync(kind, token))
    End Function

    Private Async Function RunEnvironmentOperationAsync(operation As Func(Of Threading.CancellationToken, Task)) As Task
        ' An early return while busy means a second click during an install does nothing rather
        ' than starting a parallel operation.
        If _isBusy Then
            Return
        End If

        SetBusy(True)
        _operationCancellation = New Threading.CancellationTokenSource()
        Try
            Await operation(_operationCancellation.Token)
            _activityLabel.Text = "环境安装完成，检测结果已更新"
        Catch ex As OperationCanceledException
            _activityLabel.Text = "环境安装已取消"
        Catch ex As Exception
            _service.RecordSupportError(ex)
            _activityLabel.Text = "环境安装未完成"
            MessageBox.Show(Me, CostWpsSetup.UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Disposal and the reset to Nothing happen before SetBusy(False), so OnFormClosed
            ' never sees a source that belongs to a finished operation.
            _operationCancellation.Dispose()
            _operationCancellation = Nothing
            SetBusy(False)
            ' The list is rebuilt after every outcome, failures included, so the rows match what
            ' the service now reports.
            RefreshRequirements()
        End Try
    End Function

    ''' <summary>
    ''' Swaps in a single missing WebView2 runtime item that can install automatically, without
    ''' querying the service, then forces handle creation and a layout pass so control bounds are
    ''' computed.
    ''' </summary>
    Friend Sub PrepareForLayoutVerification()
        Dim missingItem = New CostWpsSetup.EnvironmentRequirement() With {
            .Kind = CostWpsSetup.EnvironmentRequirementKind.WebView2Runtime,
            .IsInstalled = False,
            .CanInstallAutomatically = True
        }
        RefreshRequirements(
            New List(Of CostWpsSetup.EnvironmentRequirement) From {
                missingItem
            })
        CreateControl()
        PerformLayout()
    End Sub

End Class
End Namespace
