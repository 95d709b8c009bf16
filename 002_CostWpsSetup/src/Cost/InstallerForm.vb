' Runs the setup window for two features: a spreadsheet add-in managed through InstallationService
' and a CAD plug-in managed through CadInstallationService, with a left navigation column
' switching between their pages. The constructor builds the whole control tree first, storing the
' status labels, indicators and buttons in fields, and only then wires the event handlers to those
' fields. Each page reads a status snapshot from its service and renders it into two status cards
' and a set of button states. Install and uninstall run through RunOperationAsync or
' RunCadOperationAsync, which lock the controls, await the service, restore the controls and
' re-render the status. Service progress events can arrive on any thread and are marshalled back
' to the UI thread before labels are touched. Once the window is shown, it refreshes the
' spreadsheet status (possibly asking to close a running spreadsheet or to update the add-in) and
' then checks for a self-update of the toolbox.
Imports System.ComponentModel
Imports CostWpsSetup

Namespace Cost
''' <summary>
''' Every card label, indicator and button field below is assigned while the constructor builds the
''' layout, so handlers and render methods can assume they are set once construction finishes.
''' </summary>
Friend NotInheritable Class InstallerForm
    Inherits Form

    Private ReadOnly _service As InstallationService
    Private ReadOnly _updateService As OnlineUpdateService
    ''' <summary>
    ''' Unlike the other two services, the CAD service is always created here and cannot be supplied
    ''' by a caller.
    ''' </summary>
    Private ReadOnly _cadService As CadInstallationService
    Private _shellLayout As TableLayoutPanel
    Private _featureHost As Panel
    ''' <summary>
    ''' Both feature views are docked Fill inside the same host panel; ShowFeature keeps exactly one
    ''' of them visible.
    ''' </summary>
    Private _spreadsheetView As Control
    Private _cadView As Control
    Private _statusLayout As TableLayoutPanel
    ''' <summary>
    ''' These two card tables switch between side-by-side and stacked arrangements;
    ''' ApplyStatusLayout rebuilds their rows and columns when the width threshold is crossed.
    ''' </summary>
    Private _cadStatusLayout As TableLayoutPanel
    Private _devicePanel As Panel
    Private _productPanel As Panel
    Private _cadDevicePanel As Panel
    Private _cadProductPanel As Panel
    Private _spreadsheetNavButton As PortalNavigationButton
    Private _cadNavButton As PortalNavigationButton
    Private _installButton As PortalButton
    Private _uninstallButton As PortalButton
    Private _launchButton As PortalButton
    Private _refreshButton As PortalButton
    Private _environmentButton As PortalButton
    Private _cadInstallButton As PortalButton
    Private _cadUninstallButton As PortalButton
    Private _cadLaunchButton As PortalButton
    Private _cadDownloadButton As PortalButton
    Private _cadDeviceStateLabel As Label
    Private _cadDeviceDetailLabel As Label
    Private _cadDeviceIndicator As Panel
    Private _cadProductStateLabel As Label
    Private _cadProductDetailLabel As Label
    Private _cadProductIndicator As Panel
    Private _cadActivityLabel As Label
    Private _cadProgressBar As PortalProgressBar
    Private _deviceStateLabel As Label
    Private _deviceDetailLabel As Label
    Private _deviceIndicator As Panel
    Private _productStateLabel As Label
    Private _productDetailLabel As Label
    Private _productIndicator As Panel
    Private _progressBar As PortalProgressBar
    Private _activityLabel As Label
    ''' <summary>
    ''' Set only while RunOperationAsync is running and reset to Nothing in its Finally block;
    ''' OnFormClosed cancels whatever operation is current when the window closes.
    ''' </summary>
    Private _operationCancellation As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Selects uninstall wording for progress text and for the completion message;
    ''' RunOperationAsync resets it to False after every operation.
    ''' </summary>
    Private _isUninstalling As Boolean
    ''' <summary>
    ''' Re-entrancy guard for EnsureSpreadsheetClosedAsync, so a second request made while the close
    ''' dialog is open returns False instead of opening another dialog.
    ''' </summary>
    Private _isResolvingSpreadsheet As Boolean
    ''' <summary>
    ''' Set by PrepareForLayoutVerification so that HandleShown skips the status prompts and the
    ''' online update check.
    ''' </summary>
    Private _isLayoutVerification As Boolean
    ''' <summary>
    ''' Holds the last add-in version offered in the update prompt, so each available version is
    ''' offered at most once during the window's lifetime; the comparison ignores case.
    ''' </summary>
    Private _lastPromptedUpdateVersion As String = String.Empty
    ''' <summary>
    ''' Last arrangement applied to the spreadsheet cards; ApplyStatusLayout rebuilds the table only
    ''' when the requested arrangement differs from this value.
    ''' </summary>
    Private _isStatusLayoutStacked As Boolean
    Private _isCadStatusLayoutStacked As Boolean

    ''' <summary>
    ''' Convenience overload that builds the update service from paths resolved from the
    ''' environment.
    ''' </summary>
    Public Sub New(service As InstallationService)
        Me.New(service, New OnlineUpdateService(SetupPaths.CreateFromEnvironment()))
    End Sub

    ''' <summary>
    ''' The order matters: the Create* functions assign the button and label fields, so all
    ''' AddHandler calls must come after the shell is built, or they would attach to Nothing.
    ''' </summary>
    Public Sub New(service As InstallationService, updateService As OnlineUpdateService)
        _service = service
        _updateService = updateService
        _cadService = New CadInstallationService()
        Text = ProductIdentity.WindowTitle
        Icon = PortalTheme.CreateApplicationIcon()
        StartPosition = FormStartPosition.CenterScreen
        ' The minimum 800x560 size is also what the hidden CAD view is created at before docking
        ' takes over.
        MinimumSize = New Size(800, 560)
        Size = New Size(1100, 680)
        FormBorderStyle = FormBorderStyle.Sizable
        BackColor = PortalTheme.PageBackground
        Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        ' With DPI scaling, the fixed pixel sizes used throughout the layout are scaled together
        ' with the fonts on high-DPI displays.
        AutoScaleMode = AutoScaleMode.Dpi
        _shellLayout = New TableLayoutPanel() With {
            .Name = "ShellLayout",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = PortalTheme.PageBackground
        }
        ' Column styles for the shell are left out here on purpose; ApplyResponsiveLayout adds
        ' them, so the navigation width depends on the window width.
        _shellLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        _shellLayout.Controls.Add(CreateNavigationArea(), 0, 0)
        _shellLayout.Controls.Add(CreateFeatureArea(), 1, 0)
        Controls.Add(_shellLayout)
        ' Service progress may be raised off the UI thread; OnProgressChanged marshals it back
        ' before updating the label.
        AddHandler _service.ProgressChanged, AddressOf OnProgressChanged
        AddHandler Shown, AddressOf HandleShown
        AddHandler Resize, AddressOf OnResponsiveLayoutChanged
        AddHandler _installButton.Click, AddressOf OnInstallClick
        AddHandler _uninstallButton.Click, AddressOf OnUninstallClick
        AddHandler _launchButton.Click, AddressOf OnLaunchClick
        AddHandler _refreshButton.Click, AddressOf OnRefreshClick
        AddHandler _environmentButton.Click, AddressOf OnEnvironmentClick
        ' Navigation clicks only swap pages; busy states disable both navigation buttons so the
        ' page cannot change during an operation.
        AddHandler _spreadsheetNavButton.Click, Sub() ShowFeature(True)
        AddHandler _cadNavButton.Click, Sub() ShowFeature(False)
        AddHandler _cadInstallButton.Click, AddressOf OnCadInstallClick
        AddHandler _cadUninstallButton.Click, AddressOf OnCadUninstallClick
        AddHandler _cadLaunchButton.Click, AddressOf OnCadLaunchClick
        AddHandler _cadDownloadButton.Click, AddressOf OnCadDownloadClick
        AddHandler _cadService.ProgressChanged, AddressOf OnCadProgressChanged
        ' Runs once before the first show so the shell columns and card arrangements exist even if
        ' no Resize event ever fires.
        ApplyResponsiveLayout()
        ' Opens on the spreadsheet page; the CAD status is first read when the user switches to
        ' the CAD page.
        ShowFeature(True)
    End Sub

    ''' <summary>
    ''' Cancels any running spreadsheet operation and detaches from both services' progress events
    ''' so they stop calling into this window after it has closed.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(eventArgs As FormClosedEventArgs)
        _operationCancellation?.Cancel()
        _operationCancellation?.Dispose()
        RemoveHandler _service.ProgressChanged, AddressOf OnProgressChanged
        RemoveHandler _cadService.ProgressChanged, AddressOf OnCadProgressChanged
        MyBase.OnFormClosed(eventArgs)
    End Sub

    ''' <summary>
    ''' Builds the left column: brand, section caption, the two navigation buttons, a version footer
    ''' and a one-pixel divider on the right edge.
    ''' </summary>
    Private Function CreateNavigationArea() As Control
        Dim area As New Panel() With {
            .Name = "NavigationArea",
            .Dock = DockStyle.Fill,
            .BackColor = PortalTheme.SurfaceColor,
            .Padding = Padding.Empty,
            .Margin = Padding.Empty
        }
        Dim divider As New Panel() With {
            .Dock = DockStyle.Right,
            .Width = 1,
            .BackColor = PortalTheme.BorderColor
        }
        Dim brand As New Label() With {
            .Name = "ToolboxName",
            .Text = "造价工具箱",
            .Dock = DockStyle.Top,
            .Height = 82,
            .Padding = New Padding(20, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 15.0F, FontStyle.Bold, GraphicsUnit.Point)
        }
        Dim sectionTitle As New Label() With {
            .Text = "功能",
            .Dock = DockStyle.Top,
            .Height = 34,
            .Padding = New Padding(20, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.FaintTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.0F, FontStyle.Regular, GraphicsUnit.Point)
        }
        _spreadsheetNavButton = New PortalNavigationButton("SpreadsheetNavigation", "表格造价工具箱", PortalIconKind.Spreadsheet)
        _cadNavButton = New PortalNavigationButton("CadNavigation", "COSTCAD提量插件", PortalIconKind.Cad)
        ' Footer text comes from ProductIdentity.DisplayVersion, so it shows the running toolbox
        ' build rather than the installed add-in version.
        Dim version As New Label() With {
            .Name = "NavigationVersion",
            .Text = "VERSION  " & ProductIdentity.DisplayVersion,
            .Dock = DockStyle.Bottom,
            .Height = 52,
            .Padding = New Padding(20, 0, 10, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.FaintTextColor,
            .Font = New Font("Segoe UI", 7.5F, FontStyle.Regular, GraphicsUnit.Point)
        }
        ' WinForms docks controls starting from the last one added, so the divider takes the right
        ' edge first, the version takes the bottom, the brand the top and the section caption sits
        ' below the brand, and the navigation buttons are placed after those.
        area.Controls.Add(_cadNavButton)
        area.Controls.Add(_spreadsheetNavButton)
        area.Controls.Add(sectionTitle)
        area.Controls.Add(brand)
        area.Controls.Add(version)
        area.Controls.Add(divider)
        Return area
    End Function

    ''' <summary>
    ''' Hosts both feature views in one panel; visibility and BringToFront decide which one is
    ''' shown.
    ''' </summary>
    Private Function CreateFeatureArea() As Control
        _featureHost = New Panel() With {
            .Name = "FeatureHost",
            .Dock = DockStyle.Fill,
            .BackColor = PortalTheme.PageBackground,
            .Margin = Padding.Empty
        }
        _spreadsheetView = CreateSpreadsheetView()
        _cadView = CreateCadView()
        _featureHost.Controls.Add(_cadView)
        _featureHost.Controls.Add(_spreadsheetView)
        Return _featureHost
    End Function

    ''' <summary>
    ''' Four rows: 82-pixel header, status cards filling the remaining height, a 72-pixel progress
    ''' strip and a 68-pixel button bar.
    ''' </summary>
    Private Function CreateSpreadsheetView() As Control
        Dim view As New TableLayoutPanel() With {
            .Name = "SpreadsheetFeatureView",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(28, 20, 28, 18),
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.PageBackground
        }
        view.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
        view.Controls.Add(CreateFeatureHeader(), 0, 0)
        view.Controls.Add(CreateStatusArea(), 0, 1)
        view.Controls.Add(CreateProgressArea(), 0, 2)
        view.Controls.Add(CreateActionArea(), 0, 3)
        Return view
    End Function

    ''' <summary>
    ''' Uses a two-by-two grid: title and subtitle on the left, and a 38-pixel column on the right
    ''' for the refresh button.
    ''' </summary>
    Private Function CreateFeatureHeader() As Control
        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.PageBackground
        }
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 38.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim titleLabel As New Label() With {
            .Text = "表格造价工具箱",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 18.0F, FontStyle.Bold, GraphicsUnit.Point)
        }
        Dim subtitleLabel As New Label() With {
            .Text = "安装、更新和维护表格功能",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }
        _refreshButton = UiFactory.CreateIconButton("RefreshButton", "刷新状态", PortalIconKind.Refresh)
        _refreshButton.Size = New Size(36, 36)
        _refreshButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        header.Controls.Add(titleLabel, 0, 0)
        header.Controls.Add(subtitleLabel, 0, 1)
        header.Controls.Add(_refreshButton, 1, 0)
        ' Spanning both rows keeps the 36-pixel button out of the title row's height, so it stays
        ' pinned to the top right through its anchor.
        header.SetRowSpan(_refreshButton, 2)

        Return header
    End Function

    ''' <summary>
    ''' No column styles are added here. The first ApplyStatusLayout call sees zero column styles
    ''' and builds either the two-column or the stacked arrangement.
    ''' </summary>
    Private Function CreateStatusArea() As Control
        _statusLayout = New TableLayoutPanel() With {
            .Name = "StatusCards",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 12),
            .BackColor = PortalTheme.PageBackground
        }
        _devicePanel = CreateStatusPanel("Device", "设备状态", "01")
        _productPanel = CreateStatusPanel("Product", "产品状态", "02")
        _statusLayout.Controls.Add(_devicePanel, 0, 0)
        _statusLayout.Controls.Add(_productPanel, 1, 0)
        Return _statusLayout
    End Function

    ''' <summary>
    ''' Builds one spreadsheet status card with a caption row, an indicator and state row, and a
    ''' wrapping detail line, and stores its labels in the matching fields.
    ''' </summary>
    Private Function CreateStatusPanel(prefix As String, caption As String, index As String) As Panel
        Dim panel As New PortalSurface() With {
            .Name = prefix & "StatusCard",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(22, 12, 22, 12)
        }
        Dim stack As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.SurfaceColor
        }
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        stack.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim captionLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.SurfaceColor
        }
        captionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))
        captionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        captionLayout.Controls.Add(New Label() With {
            .Text = index,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.FaintTextColor,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold, GraphicsUnit.Point)
        }, 0, 0)
        captionLayout.Controls.Add(New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }, 1, 0)

        Dim stateLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.SurfaceColor
        }
        stateLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 24.0F))
        stateLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim indicator As New PortalStatusIndicator() With {
            .Name = prefix & "Indicator",
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, 10, 0),
            .BackColor = PortalTheme.FaintTextColor
        }
        Dim stateLabel As New Label() With {
            .Name = prefix & "StateLabel",
            .Text = "检测中",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 15.0F, FontStyle.Bold, GraphicsUnit.Point),
            .AutoEllipsis = True
        }
        stateLayout.Controls.Add(indicator, 0, 0)
        stateLayout.Controls.Add(stateLabel, 1, 0)

        Dim detailLabel As New Label() With {
            .Name = prefix & "DetailLabel",
            .Text = "正在确认当前状态",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point),
            .AutoEllipsis = False
        }

        stack.Controls.Add(captionLayout, 0, 0)
        stack.Controls.Add(stateLayout, 0, 1)
        stack.Controls.Add(detailLabel, 0, 2)
        panel.Controls.Add(stack)

        ' Only the prefix "Device" fills the device fields; any other prefix fills the product
        ' fields.
        If prefix = "Device" Then
            _deviceStateLabel = stateLabel
            _deviceDetailLabel = detailLabel
            _deviceIndicator = indicator
        Else
            _productStateLabel = stateLabel
            _productDetailLabel = detailLabel
            _productIndicator = indicator
        End If
        Return panel
    End Function

    ''' <summary>
    ''' The activity text sits at the top and a 4-pixel progress bar at the bottom;
    ''' SetOperationState turns the bar on and off.
    ''' </summary>
    Private Function CreateProgressArea() As Control
        Dim area As New PortalSurface() With {
            .Name = "OperationArea",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20, 12, 20, 12),
            .Margin = New Padding(0, 0, 0, 10)
        }
        _activityLabel = New Label() With {
            .Name = "ActivityLabel",
            .Text = "等待操作",
            .Dock = DockStyle.Top,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point),
            .AutoEllipsis = True
        }
        _progressBar = New PortalProgressBar() With {
            .Name = "OperationProgress",
            .Dock = DockStyle.Bottom,
            .Height = 4
        }
        area.Controls.Add(_activityLabel)
        area.Controls.Add(_progressBar)
        Return area
    End Function

    ''' <summary>
    ''' With right-to-left flow, the first button added is placed at the far right: install, then
    ''' launch, uninstall and the environment download button on the left. WrapContents is off, so a
    ''' narrow window clips buttons rather than wrapping them.
    ''' </summary>
    Private Function CreateActionArea() As Control
        Dim actions As New FlowLayoutPanel() With {
            .Name = "FeatureActions",
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 8, 0, 0),
            .BackColor = PortalTheme.PageBackground
        }
        _installButton = UiFactory.CreateButton("InstallButton", "立即安装", PortalButtonStyle.Primary, 132, PortalIconKind.Install)
        _launchButton = UiFactory.CreateButton("LaunchButton", "启动功能", PortalButtonStyle.Secondary, 112, PortalIconKind.Launch)
        _uninstallButton = UiFactory.CreateButton("UninstallButton", "卸载插件", PortalButtonStyle.Danger, 118, PortalIconKind.Uninstall)
        _environmentButton = UiFactory.CreateButton("EnvironmentButton", "手动下载环境", PortalButtonStyle.Secondary, 150, PortalIconKind.Install)
        actions.Controls.Add(_installButton)
        actions.Controls.Add(_launchButton)
        actions.Controls.Add(_uninstallButton)
        actions.Controls.Add(_environmentButton)
        Return actions
    End Function

    ''' <summary>
    ''' Mirrors the spreadsheet page's four-row layout. It starts hidden and has no refresh button,
    ''' because its status is re-read every time the page is shown and after each operation.
    ''' </summary>
    Private Function CreateCadView() As Control
        Dim view As New TableLayoutPanel() With {
            .Name = "CadFeatureView",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(28, 20, 28, 18),
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.PageBackground,
            .Size = New Size(800, 560),
            .Visible = False
        }
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
        view.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))

        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.PageBackground
        }
        header.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        header.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        header.Controls.Add(New Label() With {
            .Text = "COSTCAD提量插件",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 18.0F, FontStyle.Bold, GraphicsUnit.Point)
        }, 0, 0)
        header.Controls.Add(New Label() With {
            .Text = "安装、启动和维护 AutoCAD 2026 提量功能",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }, 0, 1)

        _cadStatusLayout = New TableLayoutPanel() With {
            .Name = "CadStatusCards",
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 0, 12),
            .BackColor = PortalTheme.PageBackground
        }
        ' Because this table already has two column styles, the first non-stacked
        ' ApplyStatusLayout call returns early, and the 6-pixel margins set in
        ' CreateCadStatusPanel stay until the table is stacked once and switched back.
        _cadStatusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        _cadStatusLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        _cadDevicePanel = CreateCadStatusPanel("CadDevice", "CAD 环境", "01")
        _cadProductPanel = CreateCadStatusPanel("CadProduct", "插件状态", "02")
        _cadStatusLayout.Controls.Add(_cadDevicePanel, 0, 0)
        _cadStatusLayout.Controls.Add(_cadProductPanel, 1, 0)

        Dim operation As New PortalSurface() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20, 12, 20, 12),
            .Margin = New Padding(0, 0, 0, 10)
        }
        _cadActivityLabel = New Label() With {
            .Text = "等待操作",
            .Dock = DockStyle.Top,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }
        _cadProgressBar = New PortalProgressBar() With {
            .Dock = DockStyle.Bottom,
            .Height = 4
        }
        operation.Controls.Add(_cadActivityLabel)
        operation.Controls.Add(_cadProgressBar)

        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 8, 0, 0),
            .BackColor = PortalTheme.PageBackground
        }
        ' The install button's caption and icon switch to repair in RenderCadStatus once the
        ' plug-in is detected.
        _cadInstallButton = UiFactory.CreateButton("CadInstallButton", "立即安装", PortalButtonStyle.Primary, 112, PortalIconKind.Install)
        _cadLaunchButton = UiFactory.CreateButton("CadLaunchButton", "启动 AutoCAD", PortalButtonStyle.Secondary, 122, PortalIconKind.Launch)
        _cadUninstallButton = UiFactory.CreateButton("CadUninstallButton", "卸载插件", PortalButtonStyle.Danger, 108, PortalIconKind.Uninstall)
        _cadDownloadButton = UiFactory.CreateButton("CadDownloadButton", "下载 AutoCAD 2026", PortalButtonStyle.Secondary, 150, PortalIconKind.Install)
        actions.Controls.Add(_cadInstallButton)
        actions.Controls.Add(_cadLaunchButton)
        actions.Controls.Add(_cadUninstallButton)
        actions.Controls.Add(_cadDownloadButton)

        view.Controls.Add(header, 0, 0)
        view.Controls.Add(_cadStatusLayout, 0, 1)
        view.Controls.Add(operation, 0, 2)
        view.Controls.Add(actions, 0, 3)
        Return view
    End Function

    ''' <summary>
    ''' CAD version of the status card. It joins index and caption into a single label and stores
    ''' its controls in the CadDevice or CadProduct fields according to the prefix.
    ''' </summary>
    Private Function CreateCadStatusPanel(prefix As String, caption As String, index As String) As Panel
        Dim panel As New PortalSurface() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(22, 12, 22, 12)
        }
        ' The CadDevice card gets a right margin of 6 and the other card a left margin of 6, which
        ' leaves a 12-pixel gap between them in the side-by-side arrangement.
        panel.Margin = New Padding(If(prefix = "CadDevice", 0, 6), 0, If(prefix = "CadDevice", 6, 0), 0)
        Dim stack As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.SurfaceColor
        }
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        stack.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        stack.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        stack.Controls.Add(New Label() With {
            .Text = index & "    " & caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point)
        }, 0, 0)

        Dim row As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .BackColor = PortalTheme.SurfaceColor
        }
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 24.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim indicator As New PortalStatusIndicator() With {
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, 10, 0)
        }
        Dim stateLabel As New Label() With {
            .Text = "检测中",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = PortalTheme.TextColor,
            .Font = New Font("Microsoft YaHei UI", 15.0F, FontStyle.Bold, GraphicsUnit.Point),
            .AutoEllipsis = True
        }
        Dim detail As New Label() With {
            .Text = "正在检测",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.TopLeft,
            .ForeColor = PortalTheme.MutedTextColor,
            .Font = New Font("Microsoft YaHei UI", 8.5F, FontStyle.Regular, GraphicsUnit.Point),
            .AutoEllipsis = False
        }
        row.Controls.Add(indicator, 0, 0)
        row.Controls.Add(stateLabel, 1, 0)
        stack.Controls.Add(row, 0, 1)
        stack.Controls.Add(detail, 0, 2)
        panel.Controls.Add(stack)

        If prefix = "CadDevice" Then
            _cadDeviceStateLabel = stateLabel
            _cadDeviceDetailLabel = detail
            _cadDeviceIndicator = indicator
        Else
            _cadProductStateLabel = stateLabel
            _cadProductDetailLabel = detail
            _cadProductIndicator = indicator
        End If
        Return panel
    End Function

    ''' <summary>
    ''' Swaps selection, visibility and z-order together. Switching to the CAD page re-reads the CAD
    ''' status each time; switching back to the spreadsheet page keeps the last rendered spreadsheet
    ''' status.
    ''' </summary>
    Private Sub ShowFeature(spreadsheetSelected As Boolean)
        _spreadsheetNavButton.IsSelected = spreadsheetSelected
        _cadNavButton.IsSelected = Not spreadsheetSelected
        _spreadsheetView.Visible = spreadsheetSelected
        _cadView.Visible = Not spreadsheetSelected
        If spreadsheetSelected Then
            _spreadsheetView.BringToFront()
        Else
            _cadView.BringToFront()
            RenderCadStatus()
        End If
    End Sub

    ''' <summary>
    ''' On success, the activity line tells the user to run the COST command inside the CAD
    ''' application; any failure is shown as a mapped warning and the status cards are not changed.
    ''' </summary>
    Private Sub OnCadLaunchClick(sender As Object, eventArgs As EventArgs)
        Try
            _cadService.LaunchAutoCad()
            _cadActivityLabel.Text = "AutoCAD 已启动；进入后运行 COST 命令打开插件"
        Catch ex As Exception
            MessageBox.Show(Me, UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Any exception gives the same fixed message; the exception details are not shown to the user.
    ''' </summary>
    Private Sub OnCadDownloadClick(sender As Object, eventArgs As EventArgs)
        Try
            _cadService.OpenAutoCad2026Download()
            _cadActivityLabel.Text = "已打开 AutoCAD 2026 下载页面"
        Catch
            _cadActivityLabel.Text = "下载页面未能打开"
            MessageBox.Show(Me, "无法打开 AutoCAD 2026 下载页面，请检查默认浏览器设置后重试。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Re-posts itself to the UI thread with BeginInvoke when raised from a worker thread, so the
    ''' label is only touched on the thread that owns it.
    ''' </summary>
    Private Sub OnCadProgressChanged(message As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf OnCadProgressChanged), message)
            Return
        End If
        _cadActivityLabel.Text = message
    End Sub

    ''' <summary>
    ''' Locks the CAD buttons and both navigation buttons while busy. The spreadsheet buttons and
    ''' the wait cursor are left alone. Releasing the lock enables every CAD button, so
    ''' RenderCadStatus must run afterwards to apply the status-based rules.
    ''' </summary>
    Private Sub SetCadOperationState(isBusy As Boolean, activity As String)
        _cadInstallButton.Enabled = Not isBusy
        _cadUninstallButton.Enabled = Not isBusy
        _cadLaunchButton.Enabled = Not isBusy
        _cadDownloadButton.Enabled = Not isBusy
        _spreadsheetNavButton.Enabled = Not isBusy
        _cadNavButton.Enabled = Not isBusy
        _cadProgressBar.IsActive = isBusy
        _cadActivityLabel.Text = activity
    End Sub

    ''' <summary>
    ''' Reads a fresh status and derives the button matrix from two flags. For example, with the CAD
    ''' application present but no plug-in, install is enabled as a fresh install, uninstall is
    ''' hidden, launch is visible but disabled and download is hidden.
    ''' </summary>
    Private Sub RenderCadStatus()
        Dim status = _cadService.GetStatus()
        If status.IsAutoCadInstalled Then
            SetStatusBlock(_cadDeviceStateLabel, _cadDeviceDetailLabel, _cadDeviceIndicator, "检查通过", "已找到 AutoCAD 2026", PortalTheme.SuccessColor)
        Else
            SetStatusBlock(_cadDeviceStateLabel, _cadDeviceDetailLabel, _cadDeviceIndicator, "需要准备", "请先安装 AutoCAD 2026", PortalTheme.WarningColor)
        End If

        If status.IsPluginInstalled Then
            ' A blank installed version falls back to a generic "installed and usable" detail
            ' instead of an empty version string.
            Dim version = If(String.IsNullOrWhiteSpace(status.InstalledVersion), "插件已安装并可以使用", $"当前版本 {status.InstalledVersion}")
            SetStatusBlock(_cadProductStateLabel, _cadProductDetailLabel, _cadProductIndicator, "已经安装", version, PortalTheme.SuccessColor)
        Else
            SetStatusBlock(_cadProductStateLabel, _cadProductDetailLabel, _cadProductIndicator, "尚未安装", "可以在本机安装该插件", PortalTheme.FaintTextColor)
        End If

        _cadInstallButton.Text = If(status.IsPluginInstalled, "修复插件", "立即安装")
        _cadInstallButton.SetIcon(If(status.IsPluginInstalled, PortalIconKind.Repair, PortalIconKind.Install))
        ' Installing or repairing needs the CAD application to be present; uninstalling only needs
        ' the plug-in to be present.
        _cadInstallButton.Enabled = status.IsAutoCadInstalled
        _cadUninstallButton.Enabled = status.IsPluginInstalled
        _cadLaunchButton.Enabled = status.IsAutoCadInstalled AndAlso status.IsPluginInstalled
        _cadDownloadButton.Visible = Not status.IsAutoCadInstalled
        _cadDownloadButton.Enabled = Not status.IsAutoCadInstalled
        _cadLaunchButton.Visible = status.IsAutoCadInstalled
        _cadUninstallButton.Visible = status.IsPluginInstalled
    End Sub

    Private Sub OnResponsiveLayoutChanged(sender As Object, eventArgs As EventArgs)
        ApplyResponsiveLayout()
    End Sub

    ''' <summary>
    ''' Sets the navigation width (170 below a client width of 980, otherwise 205) and stacks the
    ''' cards when the content width falls under 620. Example: at a width of 900 the column is 170
    ''' and the content width is 900-170-56=674, so the cards stay side by side; at 800 it is 574,
    ''' so they stack.
    ''' </summary>
    Private Sub ApplyResponsiveLayout()
        ' Returns quietly if it is called before the shell table exists.
        If _shellLayout Is Nothing Then
            Return
        End If
        Dim compact = ClientSize.Width < 980
        ' The shell columns are cleared and rebuilt on every call because the navigation width can
        ' change with each resize.
        _shellLayout.ColumnStyles.Clear()
        _shellLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(compact, 170, 205)))
        _shellLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        If _statusLayout IsNot Nothing Then
            ' The 56 subtracted matches the 28-pixel left and right padding of each feature view;
            ' Math.Max keeps the result from going negative on very small windows.
            Dim contentWidth = Math.Max(0, ClientSize.Width - CInt(_shellLayout.ColumnStyles(0).Width) - 56)
            Dim stacked = contentWidth < 620
            ApplyStatusLayout(_statusLayout, _devicePanel, _productPanel, stacked, _isStatusLayoutStacked)
            ' Both pages use the same stacked decision, so the hidden CAD page is already arranged
            ' correctly when it is shown.
            ApplyStatusLayout(_cadStatusLayout, _cadDevicePanel, _cadProductPanel, stacked, _isCadStatusLayoutStacked)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a two-card table as one column with two rows or as two columns with one row, and
    ''' records the applied arrangement through the ByRef flag so the caller's field stays current.
    ''' </summary>
    Private Shared Sub ApplyStatusLayout(layout As TableLayoutPanel, firstPanel As Panel, secondPanel As Panel, shouldStack As Boolean, ByRef isStacked As Boolean)
        If layout Is Nothing OrElse firstPanel Is Nothing OrElse secondPanel Is Nothing Then
            Return
        End If
        ' Skips the work when the arrangement is unchanged. The column-count check forces the
        ' first build for a table that has no column styles yet.
        If shouldStack = isStacked AndAlso layout.ColumnStyles.Count > 0 Then
            Return
        End If
        isStacked = shouldStack

        ' Suspending layout while styles are cleared avoids laying out an intermediate table with
        ' no styles; ResumeLayout(True) then performs one layout pass.
        layout.SuspendLayout()
        layout.ColumnStyles.Clear()
        layout.RowStyles.Clear()
        If shouldStack Then
            layout.ColumnCount = 1
            layout.RowCount = 2
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
            ' Moving both panels explicitly matters because they keep their old cells when the row
            ' and column counts change.
            layout.SetCellPosition(firstPanel, New TableLayoutPanelCellPosition(0, 0))
            layout.SetCellPosition(secondPanel, New TableLayoutPanelCellPosition(0, 1))
            firstPanel.Margin = New Padding(0, 0, 0, 5)
            secondPanel.Margin = New Padding(0, 5, 0, 0)
        Else
            layout.ColumnCount = 2
            layout.RowCount = 1
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            layout.SetCellPosition(firstPanel, New TableLayoutPanelCellPosition(0, 0))
            layout.SetCellPosition(secondPanel, New TableLayoutPanelCellPosition(1, 0))
            firstPanel.Margin = New Padding(0, 0, 7, 0)
            secondPanel.Margin = New Padding(7, 0, 0, 0)
        End If
        layout.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Returns True when there are no conflicts. If any conflict is machine-wide, it warns and
    ''' returns False, so the user has to remove that copy through the system. Otherwise it asks
    ''' Yes/No with No as the default.
    ''' </summary>
    Private Function ConfirmRegistrationSwitch(status As EnvironmentStatus) As Boolean
        If status.AddinConflicts.Count = 0 Then
            Return True
        End If
        If status.AddinConflicts.Any(Function(conflict) conflict.IsMachineWide) Then
            MessageBox.Show(Me, "检测到由其他安装程序部署的同名旧版本。请先在系统的已安装应用中卸载后，再继续安装。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return MessageBox.Show(Me,
                               "检测到另一来源的同名旧版本。继续安装将清理旧配置并切换到当前版本。是否继续？",
                               "造价工具箱",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Failures are written to the support log before the mapped message is shown.
    ''' </summary>
    Private Sub OnLaunchClick(sender As Object, eventArgs As EventArgs)
        Try
            _service.LaunchWps()
        Catch ex As Exception
            _service.RecordSupportError(ex)
            MessageBox.Show(Me, UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog is modal and disposed when it closes; callers refresh the status afterwards
    ''' because the user may have installed requirements meanwhile.
    ''' </summary>
    Private Sub ShowEnvironmentDownloads()
        Using dialog As New EnvironmentDownloadDialog(_service)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The device card checks conditions in order: missing spreadsheet application (error), missing
    ''' runtimes (warning with a count), spreadsheet running (passed, warning colour), otherwise
    ''' passed.
    ''' </summary>
    Private Sub RenderStatus(status As EnvironmentStatus)
        Dim environmentReady = IsEnvironmentReady(status)
        If Not status.IsWpsInstalled Then
            SetStatusBlock(_deviceStateLabel, _deviceDetailLabel, _deviceIndicator, "暂不可用", "缺少兼容的表格应用，请先完成安装", PortalTheme.ErrorColor)
        ElseIf Not environmentReady Then
            ' The missing count comes from the service's requirement list, not from the four flags
            ' tested in IsEnvironmentReady.
            Dim missingCount = _service.GetEnvironmentRequirements(status).Where(Function(requirement) Not requirement.IsInstalled).Count()
            SetStatusBlock(_deviceStateLabel, _deviceDetailLabel, _deviceIndicator, "需要准备", $"缺少 {missingCount} 项运行环境，请逐项下载安装", PortalTheme.WarningColor)
        ElseIf status.IsWpsRunning Then
            SetStatusBlock(_deviceStateLabel, _deviceDetailLabel, _deviceIndicator, "检查通过", "请选择保存方式关闭正在运行的表格", PortalTheme.WarningColor)
        Else
            SetStatusBlock(_deviceStateLabel, _deviceDetailLabel, _deviceIndicator, "检查通过", "设备满足功能运行要求", PortalTheme.SuccessColor)
        End If

        ' The feature counts as usable only when the plug-in is installed, its registration is
        ' valid and it is whitelisted. For example, installed and registered but not whitelisted
        ' with no conflicts falls through to "needs repair".
        Dim registrationAvailable = status.IsOfficeRegistrationValid AndAlso status.IsWpsWhitelisted
        Dim featureAvailable = status.IsPluginInstalled AndAlso registrationAvailable
        ' The product card checks conditions in order: update available, newer version installed
        ' and usable, usable, conflicts needing cleanup, leftover traces needing repair, otherwise
        ' not installed.
        If status.HasUpdateAvailable Then
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "发现更新",
                           $"已安装 {status.InstalledVersion}，可更新至 {status.AvailableVersion}", PortalTheme.AccentColor)
        ElseIf status.IsInstalledVersionNewer AndAlso featureAvailable Then
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "已经安装", $"当前版本 {status.InstalledVersion}", PortalTheme.SuccessColor)
        ElseIf featureAvailable Then
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "已经安装", "插件已安装并可以使用", PortalTheme.SuccessColor)
        ElseIf status.AddinConflicts.Count > 0 Then
            Dim machineWide = status.AddinConflicts.Any(Function(conflict) conflict.IsMachineWide)
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "需要清理",
                           If(machineWide, "检测到系统范围的同名旧版本", "检测到另一来源，可使用清理旧版本移除"), PortalTheme.WarningColor)
        ElseIf status.IsPluginInstalled OrElse registrationAvailable OrElse status.LoadBehavior.HasValue Then
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "需要修复", "检测到插件组件状态异常", PortalTheme.WarningColor)
        Else
            SetStatusBlock(_productStateLabel, _productDetailLabel, _productIndicator, "尚未安装", "可以在本机安装该插件", PortalTheme.FaintTextColor)
        End If
        ' The install button doubles as update and repair, depending on what the status reports.
        If status.HasUpdateAvailable Then
            _installButton.Text = "立即更新"
            _installButton.SetIcon(PortalIconKind.Refresh)
        ElseIf status.IsPluginInstalled Then
            _installButton.Text = "修复插件"
            _installButton.SetIcon(PortalIconKind.Repair)
        Else
            _installButton.Text = "立即安装"
            _installButton.SetIcon(PortalIconKind.Install)
        End If
        ' Disabled when the environment is incomplete or when the installed version is newer than
        ' the package, which blocks a downgrade; BeginInstallationAsync checks the newer-version
        ' case again.
        _installButton.Enabled = environmentReady AndAlso Not status.IsInstalledVersionNewer
        _environmentButton.Visible = Not environmentReady
        _environmentButton.Enabled = Not environmentReady
        ' Any trace of the add-in (files, registration, load behaviour, whitelist entry or a
        ' conflict) makes the uninstall button usable.
        Dim canUninstall = status.IsPluginInstalled OrElse registrationAvailable OrElse _
                          status.LoadBehavior.HasValue OrElse status.IsWpsWhitelisted OrElse _
                          status.AddinConflicts.Count > 0
        ' The caption becomes "clean up old version" when conflicts exist or traces remain without
        ' an installed plug-in. For example, a lone LoadBehavior value with nothing installed
        ' shows that caption.
        _uninstallButton.Text = If(status.AddinConflicts.Count > 0 OrElse (canUninstall AndAlso Not status.IsPluginInstalled), "清理旧版本", "卸载插件")
        _uninstallButton.Enabled = canUninstall
        _launchButton.Enabled = status.IsWpsInstalled AndAlso featureAvailable
        ' Every render resets the activity line, so text written just before a refresh is replaced
        ' by the waiting text or by the close-spreadsheet hint.
        _activityLabel.Text = If(status.IsWpsRunning, "请保存并关闭正在运行的表格后继续", "等待操作")
    End Sub

    ''' <summary>
    ''' Sets the verification flag, renders the status without prompts, creates the handle and lays
    ''' out the CAD page and then the spreadsheet page, so both control trees have been laid out and
    ''' the spreadsheet page ends up visible.
    ''' </summary>
    Friend Sub PrepareForLayoutVerification()
        _isLayoutVerification = True
        ' With both prompt flags False, RefreshStatusAsync reaches no Await, so its task is
        ' already complete and GetResult does not block the UI thread.
        RefreshStatusAsync().GetAwaiter().GetResult()
        ApplyResponsiveLayout()
        CreateControl()
        ShowFeature(False)
        PerformLayoutTree(Me)
        ShowFeature(True)
        PerformLayoutTree(Me)
    End Sub

    ''' <summary>
    ''' Leaves the CAD page visible and laid out; ShowFeature also renders the CAD status first.
    ''' </summary>
    Friend Sub ShowCadForLayoutVerification()
        ShowFeature(False)
        CreateControl()
        PerformLayoutTree(Me)
    End Sub

    ''' <summary>
    ''' Performs layout depth-first, parent before children, so nested tables size themselves from
    ''' their parent's fresh bounds.
    ''' </summary>
    Private Shared Sub PerformLayoutTree(parent As Control)
        parent.PerformLayout()
        For Each child As Control In parent.Controls
            PerformLayoutTree(child)
        Next
    End Sub

    ''' <summary>
    ''' The state text colour is always reset to the normal text colour; only the indicator carries
    ''' the status colour.
    ''' </summary>
    Private Shared Sub SetStatusBlock(stateLabel As Label, detailLabel As Label, indicator As Panel, stateText As String, detailText As String, color As Color)
        stateLabel.Text = stateText
        stateLabel.ForeColor = PortalTheme.TextColor
        detailLabel.Text = detailText
        indicator.BackColor = color
    End Sub

    ''' <summary>
    ''' All four requirements must be present; a missing spreadsheet application alone also makes
    ''' the environment not ready.
    ''' </summary>
    Private Shared Function IsEnvironmentReady(status As EnvironmentStatus) As Boolean
        Return status.IsWpsInstalled _
            AndAlso status.IsDotNetFramework48Installed _
            AndAlso status.IsVstoRuntimeInstalled _
            AndAlso status.IsWebView2RuntimeInstalled
    End Function

    ''' <summary>
    ''' Locks every spreadsheet-page button and both navigation buttons and shows the wait cursor.
    ''' Releasing the lock enables every button, including a hidden environment button, so a status
    ''' render must follow to restore the rule-based states.
    ''' </summary>
    Private Sub SetOperationState(isBusy As Boolean, activity As String)
        _installButton.Enabled = Not isBusy
        _uninstallButton.Enabled = Not isBusy
        _launchButton.Enabled = Not isBusy
        _refreshButton.Enabled = Not isBusy
        _environmentButton.Enabled = Not isBusy
        _spreadsheetNavButton.Enabled = Not isBusy
        _cadNavButton.Enabled = Not isBusy
        _progressBar.IsActive = isBusy
        _activityLabel.Text = activity
        UseWaitCursor = isBusy
    End Sub

    ''' <summary>
    ''' Drops messages after disposal and re-posts from worker threads through a closure. The text
    ''' passes through UserMessageMapper together with _isUninstalling, so the same raw message can
    ''' read differently during an uninstall.
    ''' </summary>
    Private Sub OnProgressChanged(sender As Object, message As String)
        If IsDisposed Then
            Return
        End If
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() OnProgressChanged(sender, message)))
            Return
        End If
        _activityLabel.Text = UserMessageMapper.ToPublicProgress(message, _isUninstalling)
    End Sub

    ''' <summary>
    ''' Refuses to start while any process named "acad" exists, because installing or repairing
    ''' requires the CAD application to be closed.
    ''' </summary>
    Private Async Sub OnCadInstallClick(sender As Object, eventArgs As EventArgs)
        If Process.GetProcessesByName("acad").Length > 0 Then
            MessageBox.Show(Me, "请先关闭正在运行的 AutoCAD，再安装或修复插件。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Await RunCadOperationAsync(Function(token) _cadService.InstallAsync(token), "正在准备 CAD 插件安装...")
    End Sub

    ''' <summary>
    ''' Requires the CAD application to be closed and an explicit Yes (the default is No) before
    ''' uninstalling.
    ''' </summary>
    Private Async Sub OnCadUninstallClick(sender As Object, eventArgs As EventArgs)
        If Process.GetProcessesByName("acad").Length > 0 Then
            MessageBox.Show(Me, "请先关闭正在运行的 AutoCAD，再卸载插件。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show(Me, "确定从本机卸载 CAD 提量插件？", "造价工具箱", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Await RunCadOperationAsync(Function(token) _cadService.UninstallAsync(token), "正在准备卸载 CAD 插件...")
    End Sub

    ''' <summary>
    ''' Uses a local cancellation source that is not stored in _operationCancellation, so closing
    ''' the form does not cancel a CAD operation. Native error 1223 is reported as the administrator
    ''' prompt being declined, without a message box; other errors show a mapped error but are not
    ''' written to the support log.
    ''' </summary>
    Private Async Function RunCadOperationAsync(operation As Func(Of System.Threading.CancellationToken, Task), activity As String) As Task
        SetCadOperationState(True, activity)
        Using cancellation As New System.Threading.CancellationTokenSource()
            Try
                Await operation(cancellation.Token)
                _cadActivityLabel.Text = "操作完成"
            Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
                _cadActivityLabel.Text = "已取消管理员授权"
            Catch ex As Exception
                _cadActivityLabel.Text = "操作未完成"
                MessageBox.Show(Me, UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Passing the current label text keeps the completion or failure message;
                ' RenderCadStatus does not touch the activity line.
                SetCadOperationState(False, _cadActivityLabel.Text)
                RenderCadStatus()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' In normal runs, the status refresh (with its close and update prompts) finishes first, and
    ''' only then does the online self-update check run.
    ''' </summary>
    Private Async Sub HandleShown(sender As Object, eventArgs As EventArgs)
        If _isLayoutVerification Then
            Return
        End If
        Await RefreshStatusAsync(True, True)
        Await CheckForToolboxUpdateAsync()
    End Sub

    ''' <summary>
    ''' Nothing from the update check means no update is ready. Disposal is checked again because
    ''' the window may have closed while the download was awaited.
    ''' </summary>
    Private Async Function CheckForToolboxUpdateAsync() As Task
        Try
            Dim update = Await _updateService.CheckAndDownloadAsync(System.Threading.CancellationToken.None)
            If update Is Nothing OrElse IsDisposed Then
                Return
            End If
            If MessageBox.Show(Me,
                               $"新版本 {update.Version} 已在后台准备完成，是否立即重启更新？",
                               "造价工具箱",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Information,
                               MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
                Return
            End If
            ' The update is started before closing, so the window exits only after the apply step
            ' has been handed off.
            _updateService.BeginApply(update)
            Close()
        Catch ex As Exception
            ' 自动更新不影响首屏使用，失败原因仅进入本地支持日志。
            _service.RecordSupportError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a fresh status at click time rather than using the last rendered one.
    ''' </summary>
    Private Async Sub OnInstallClick(sender As Object, eventArgs As EventArgs)
        Await BeginInstallationAsync(_service.GetStatus())
    End Sub

    ''' <summary>
    ''' When the environment is ready, it refuses a downgrade, confirms any conflict switch and
    ''' requires the spreadsheet to be closed. When it is not ready, it only opens the downloads
    ''' dialog and refreshes; no install is attempted in that case.
    ''' </summary>
    Private Async Function BeginInstallationAsync(status As EnvironmentStatus) As Task
        If IsEnvironmentReady(status) Then
            If status.IsInstalledVersionNewer Then
                MessageBox.Show(Me, "本机安装的版本比当前安装包更新。为避免降级，本次操作已取消。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If Not ConfirmRegistrationSwitch(status) Then
                Return
            End If
            If Not Await EnsureSpreadsheetClosedAsync() Then
                Await RefreshStatusAsync()
                Return
            End If
        Else
            ShowEnvironmentDownloads()
            Await RefreshStatusAsync()
            Return
        End If

        ' Cleared so progress and completion text use install wording, even if an earlier path
        ' left it set.
        _isUninstalling = False
        Dim activity = If(status.HasUpdateAvailable, "正在更新插件...", "正在准备安装...")
        Await RunOperationAsync(activity, Function(token) _service.InstallAsync(True, token))
    End Function

    ''' <summary>
    ''' Blocks only when machine-wide conflicts are the sole trace. Example: no local plug-in,
    ''' registration or load behaviour and only machine-wide conflicts triggers the warning and
    ''' stops; adding one per-user conflict lets cleanup proceed with an extra note in the prompt.
    ''' </summary>
    Private Async Sub OnUninstallClick(sender As Object, eventArgs As EventArgs)
        Dim status = _service.GetStatus()
        Dim hasInstallerConflict = status.AddinConflicts.Any(Function(conflict) conflict.IsMachineWide)
        Dim canRemoveLegacy = If(status.IsPluginInstalled OrElse status.IsOfficeRegistrationValid OrElse status.IsWpsWhitelisted OrElse _
                                 status.LoadBehavior.HasValue, True, status.AddinConflicts.Any(Function(conflict) Not conflict.IsMachineWide))
        If hasInstallerConflict AndAlso Not canRemoveLegacy Then
            MessageBox.Show(Me, "检测到系统范围的同名旧版本。请在系统的已安装应用中卸载它的来源程序；本工具不会静默删除其他程序的全局安装。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim prompt = "确定清理当前账户下所有表格造价工具箱旧版本？此操作会删除其他来源的相关配置，无法由本工具自动恢复。"
        If hasInstallerConflict Then
            prompt &= Environment.NewLine & Environment.NewLine & "同时检测到系统范围的同名旧版本，本次只能清理当前账户项目；系统项目仍需从已安装应用中卸载。"
        End If
        If MessageBox.Show(Me, prompt, "造价工具箱", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        ' Cleanup needs the spreadsheet closed as well; if the user declines or closing fails, the
        ' status is refreshed and nothing is removed.
        If Not Await EnsureSpreadsheetClosedAsync() Then
            Await RefreshStatusAsync()
            Return
        End If

        ' Set before the run so progress text and the completion message use cleanup wording;
        ' RunOperationAsync resets it afterwards.
        _isUninstalling = True
        If Await RunOperationAsync("正在清理同名旧版本...", Function(token) _service.UninstallSpreadsheetFeatureAsync(token)) Then
            MessageBox.Show(Me, "当前账户下的同名旧版本及相关配置已经清理。", "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Same prompts as on first show; _lastPromptedUpdateVersion keeps an already declined version
    ''' from being offered again.
    ''' </summary>
    Private Async Sub OnRefreshClick(sender As Object, eventArgs As EventArgs)
        Await RefreshStatusAsync(True, True)
    End Sub

    Private Async Sub OnEnvironmentClick(sender As Object, eventArgs As EventArgs)
        ShowEnvironmentDownloads()
        Await RefreshStatusAsync()
    End Sub

    ''' <summary>
    ''' Returns True only when the operation completes. Cancellation just updates the label; any
    ''' other error is logged and shown. The Finally block releases the source and the busy state,
    ''' and the status is re-read afterwards in every case.
    ''' </summary>
    Private Async Function RunOperationAsync(activity As String, operation As Func(Of System.Threading.CancellationToken, Task)) As Task(Of Boolean)
        SetOperationState(True, activity)
        _operationCancellation = New System.Threading.CancellationTokenSource()
        Dim succeeded = False
        Try
            Await operation(_operationCancellation.Token)
            succeeded = True
            _activityLabel.Text = If(_isUninstalling, "同名旧版本已清理", "插件已就绪")
        Catch ex As System.OperationCanceledException
            _activityLabel.Text = "操作已取消"
        Catch ex As Exception
            _service.RecordSupportError(ex)
            _activityLabel.Text = "操作未完成"
            MessageBox.Show(Me, UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            _operationCancellation.Dispose()
            _operationCancellation = Nothing
            ' Passing the current label text keeps the outcome visible until the
            ' RefreshStatusAsync call below renders again.
            SetOperationState(False, _activityLabel.Text)
            _isUninstalling = False
        End Try
        ' Runs outside the Try block so the status is re-read after both success and failure; no
        ' prompts are requested here.
        Await RefreshStatusAsync()
        Return succeeded
    End Function

    ''' <summary>
    ''' Renders the status, optionally resolves a running spreadsheet and re-renders, then
    ''' optionally offers an update once per version. Example: after 2.1 has been offered and
    ''' declined, later refreshes stay silent until a different version is reported.
    ''' </summary>
    Private Async Function RefreshStatusAsync(Optional promptForRunningSpreadsheet As Boolean = False, Optional promptForUpdate As Boolean = False) As Task
        Dim status = _service.GetStatus()
        RenderStatus(status)
        If promptForRunningSpreadsheet AndAlso status.IsWpsRunning Then
            Await EnsureSpreadsheetClosedAsync()
            status = _service.GetStatus()
            RenderStatus(status)
        End If
        If promptForUpdate AndAlso status.HasUpdateAvailable AndAlso
            Not String.Equals(_lastPromptedUpdateVersion, status.AvailableVersion, StringComparison.OrdinalIgnoreCase) Then
            ' Recorded before the dialog, so declining also suppresses the prompt for this
            ' version.
            _lastPromptedUpdateVersion = status.AvailableVersion
            If MessageBox.Show(Me,
                               $"检测到表格造价工具箱新版本 {status.AvailableVersion}，是否立即更新？",
                               "造价工具箱",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Information,
                               MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                ' BeginInstallationAsync only calls RefreshStatusAsync with the default arguments,
                ' so accepting the update cannot trigger a nested prompt.
                Await BeginInstallationAsync(status)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when no spreadsheet is running or the user's choice led to it closing; returns
    ''' False on re-entry, on any other dialog result or on failure. The guard is cleared in Finally
    ''' on every path.
    ''' </summary>
    Private Async Function EnsureSpreadsheetClosedAsync() As Task(Of Boolean)
        If _isResolvingSpreadsheet Then
            Return False
        End If
        ' The running check uses a fresh status, so a spreadsheet closed since the last render
        ' does not open the dialog.
        If Not _service.GetStatus().IsWpsRunning Then
            Return True
        End If

        _isResolvingSpreadsheet = True
        Try
            Dim choice As SpreadsheetCloseChoice
            Using dialog As New SpreadsheetRunningDialog()
                dialog.ShowDialog(Me)
                choice = dialog.Selection
            End Using

            ' The Discard path locks the controls during the forced close; the inner Finally
            ' releases them even if the close throws, and the outer Catch then reports the error.
            If choice = SpreadsheetCloseChoice.Discard Then
                SetOperationState(True, "正在关闭表格...")
                Try
                    Await _service.ForceCloseSpreadsheetAsync(System.Threading.CancellationToken.None)
                    _activityLabel.Text = "表格已关闭"
                    Return True
                Finally
                    SetOperationState(False, _activityLabel.Text)
                End Try
            End If

            If choice = SpreadsheetCloseChoice.Save Then
                _activityLabel.Text = "请在表格窗口完成保存并关闭"
                ' The outcome of the save path is whatever the service reports after asking the
                ' spreadsheet to close.
                Return Await _service.RequestSpreadsheetCloseAsync(System.Threading.CancellationToken.None)
            End If

            ' Any selection other than Discard or Save, including dismissing the dialog, counts as
            ' not closed.
            Return False
        Catch ex As Exception
            _service.RecordSupportError(ex)
            _activityLabel.Text = "未能关闭正在运行的表格"
            MessageBox.Show(Me, UserMessageMapper.ToPublicError(ex), "造价工具箱", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Finally
            _isResolvingSpreadsheet = False
        End Try
    End Function
End Class
End Namespace
