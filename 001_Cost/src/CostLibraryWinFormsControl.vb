' Hosts a cost library browser inside an Excel add-in: a tree of library nodes on the left, a
' virtual-mode item grid on the right, and a toolbar for template, import, export, save, reload,
' row height, writeback settings and mode switching. The constructor starts with an empty library
' and item list, then tries the shared cache, settles Excel column options and keywords, and only
' then builds the controls, so those fields are ready before any control reads them. Filter text
' boxes feed debounced timers, and the auto-filter checkbox attaches or detaches an Excel
' sheet-selection handler on the application passed to SetExcelApp. Shared fields hold library
' data, per-file mappings, keywords and writeback settings for every instance in the process,
' while instance fields hold selection state and lookup caches. Data is loaded later, through
' EnsureLoaded or ReloadData.
Imports System.ComponentModel
Imports System.IO
Imports Cost.知识库.成本库
Imports Microsoft.Office.Interop

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

    ''' <summary>
    ''' Host Excel application; it is replaced only through SetExcelApp, and the auto-filter
    ''' selection handler is attached to whichever instance is stored here.
    ''' </summary>
    Private _excelApp As Excel.Application
    Private _libraryData As CostLibraryData
    Private _currentItems As BindingList(Of CostItem)
    Private _selectedNode As CostNode
    Private _selectedFileNode As FileNode
    Private _keywords As New List(Of String)()
    ''' <summary>
    ''' Per-instance writeback settings; they default to multi-column mode, header row 1 and no
    ''' quota columns, matching the defaults of the shared _cached* fields declared further down.
    ''' </summary>
    Private _writebackMode As WritebackMode = WritebackMode.MultiColumn
    Private _excelHeaderRowIndex As Integer = 1
    Private _quotaQuantityColumn As String = ""
    Private _quotaMaterialLossColumn As String = ""
    ''' <summary>
    ''' Shared fields are one copy for every instance of this control, so data loaded by one panel
    ''' can be reused by the next without reading files again.
    ''' </summary>
    Private Shared _cachedData As CostLibraryData
    ''' <summary>
    ''' Outer key is case-sensitive by default; each inner entry pairs a Boolean flag with a string
    ''' per field name.
    ''' </summary>
    Private Shared _cachedPerFileMapping As Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))
    Private Const SeedDataRelativePath As String = "SeedData\CostLibraryData.xml"
    Private Shared _cachedKeywords As List(Of String)
    Private splitMain As SplitContainer
    Private treeView As TreeView
    Private dataGrid As DataGridView
    Private txtTreeFilter As TextBox
    Private txtItemFilter As TextBox
    Private chkAutoFilter As CheckBox
    Private cmbFontSize As ComboBox
    Private btnDownloadTemplate As Button
    Private btnImport As Button
    Private btnExportXml As Button
    Private btnDelete As Button
    Private btnSave As Button
    Private btnLoad As Button
    Private btnAutoRowHeight As Button
    Private btnWritebackSettings As Button
    Private btnToggleMode As Button
    ''' <summary>
    ''' Row height adjustment starts off and auto filter starts on; chkAutoFilter is initialised
    ''' from _autoFilterEnabled, so changing this default also changes the checkbox's first state.
    ''' </summary>
    Private _autoRowHeightEnabled As Boolean = False
    Private _autoFilterEnabled As Boolean = True

    ''' <summary>
    ''' Public events that a hosting component can subscribe to for the mode and writeback-settings
    ''' requests.
    ''' </summary>
    Public Event RequestToggleMode As EventHandler
    Public Event RequestWritebackSettings As EventHandler

    ''' <summary>
    ''' Both timers debounce typing in the two filter boxes, so filtering runs once after the user
    ''' pauses rather than on every keystroke.
    ''' </summary>
    Private _treeFilterTimer As Timer
    Private _itemFilterTimer As Timer
    ''' <summary>
    ''' Raised around programmatic placeholder text changes so that those TextChanged events do not
    ''' restart the filter timers.
    ''' </summary>
    Private _suppressFilterEvents As Boolean = False
    Private _treeBoldFont As Font
    Private _loadingPanel As Panel
    Private _loadingLabel As Label
    Private _loadingProgressBar As ProgressBar
    ''' <summary>
    ''' Holds the toolbar buttons in right-to-left flow order; the first element ends up rightmost
    ''' on screen.
    ''' </summary>
    Private _toolbarButtons As Button()
    Private _toolbarBusy As Boolean
    Private _settingsDialog As Form
    Private _columnNames As New List(Of String)()

    ''' <summary>
    ''' Routes an action through AddInExecutionGuard.Run with a feature label; the context-menu
    ''' delete and grid double-click both go through here instead of calling their handlers
    ''' directly.
    ''' </summary>
    Private Sub RunProtectedAction(featureName As String, action As Action)
        AddInExecutionGuard.Run(featureName, action)
    End Sub

    ''' <summary>
    ''' The filter boxes show these strings as grey placeholder text, and the Enter handlers compare
    ''' against them by exact text to decide whether to clear the box.
    ''' </summary>
    Private Const TreeFilterPlaceholder As String = "筛选层级（模糊查找）"
    Private Const ItemFilterPlaceholder As String = "筛选明细（模糊查找）"
    ''' <summary>
    ''' Created lazily by the first CreateToolbarButton call and then reused by every button of
    ''' every instance.
    ''' </summary>
    Private Shared _sharedToolTip As ToolTip
    Private Const LAZY_DUMMY_TAG As String = "__LAZY_PLACEHOLDER__"
    ''' <summary>
    ''' Starts at DateTime.MinValue, which is earlier than any real file time, so it reads as no
    ''' timestamp recorded yet.
    ''' </summary>
    Private Shared _cachedLastWriteUtc As DateTime = DateTime.MinValue
    Private Shared _cachedWritebackMode As WritebackMode = WritebackMode.MultiColumn
    Private Shared _cachedHeaderRowIndex As Integer = 1
    Private Shared _cachedQuotaQuantityColumn As String = ""
    Private Shared _cachedQuotaMaterialLossColumn As String = ""

    ''' <summary>
    ''' Order matters: the cache and column options are settled before InitializeUI, so the controls
    ''' are built on top of whatever state those calls restored.
    ''' </summary>
    Public Sub New()
        _libraryData = New CostLibraryData()
        _currentItems = New BindingList(Of CostItem)()
        TryLoadFromCache()
        EnsureExcelColumnOptions(False)
        LoadKeywords()
        InitializeUI()
    End Sub

    ''' <summary>
    ''' The old handler is detached before the field is overwritten, so it is removed from the
    ''' previous application object; if the same object is passed again, no detach happens.
    ''' </summary>
    Public Sub SetExcelApp(app As Excel.Application)
        If Not Object.ReferenceEquals(_excelApp, app) Then
            DetachExcelSelectionEvent()
        End If
        _excelApp = app
        If _autoFilterEnabled Then
            AttachExcelSelectionEvent()
        End If
    End Sub

    ''' <summary>
    ''' AutoSize is switched off and both the minimum and actual sizes are 50x28, so longer captions
    ''' do not widen the button; corner rounding is applied only when the helper returns a
    ''' RoundedButton.
    ''' </summary>
    Private Shared Function CreateToolbarButton(text As String, tooltip As String, Optional isPrimary As Boolean = False) As Button
        Dim btn As Button = WinFormsDialogHelper.CreateFeatureButton(text, isPrimary)
        btn.Font = New Font("Microsoft YaHei UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        btn.Cursor = Cursors.Hand
        btn.AutoSize = False
        btn.MinimumSize = New Size(50, 28)
        btn.Size = New Size(50, 28)
        Dim rounded As RoundedButton = TryCast(btn, RoundedButton)
        If rounded IsNot Nothing Then
            rounded.CornerRadius = 4
        End If
        If _sharedToolTip Is Nothing Then
            _sharedToolTip = New ToolTip()
            _sharedToolTip.InitialDelay = 400
            _sharedToolTip.ReshowDelay = 200
        End If
        _sharedToolTip.SetToolTip(btn, tooltip)
        Return btn
    End Function

    ''' <summary>
    ''' Builds the whole layout in code and wires every handler; it runs once, from the constructor.
    ''' </summary>
    Private Sub InitializeUI()
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.White
        Me.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.Padding = New Padding(4, 4, 4, 4)

        btnDownloadTemplate = CreateToolbarButton("模板", "下载模板", False)
        btnImport = CreateToolbarButton("导入", "导入表格", True)
        btnExportXml = CreateToolbarButton("导出", "导出XML", False)
        btnSave = CreateToolbarButton("保存", "保存", True)
        btnLoad = CreateToolbarButton("重载", "重新加载", False)
        btnAutoRowHeight = CreateToolbarButton("行高", "自动行高", False)
        btnWritebackSettings = CreateToolbarButton("写回", "写回设置", False)
        btnToggleMode = CreateToolbarButton("模式", "切换模式", False)

        AddHandler btnSave.Click, AddressOf BtnSave_Click
        AddHandler btnLoad.Click, AddressOf BtnLoad_Click
        AddHandler btnExportXml.Click, AddressOf BtnExportXml_Click
        AddHandler btnImport.Click, AddressOf BtnImport_Click
        AddHandler btnDownloadTemplate.Click, AddressOf BtnDownloadTemplate_Click
        AddHandler btnAutoRowHeight.Click, AddressOf BtnAutoRowHeight_Click
        AddHandler btnWritebackSettings.Click, AddressOf BtnWritebackSettings_Click
        AddHandler btnToggleMode.Click, AddressOf BtnToggleMode_Click

        splitMain = New SplitContainer()
        splitMain.Dock = DockStyle.Fill
        splitMain.SplitterWidth = 3
        splitMain.FixedPanel = FixedPanel.None
        splitMain.BackColor = Color.FromArgb(228, 228, 228)
        splitMain.Panel1.BackColor = Color.White
        splitMain.Panel2.BackColor = Color.White

        Dim treeFilterPanel As New Panel()
        treeFilterPanel.Dock = DockStyle.Top
        treeFilterPanel.Height = 32
        treeFilterPanel.Padding = New Padding(0, 3, 0, 3)

        txtTreeFilter = New TextBox()
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtTreeFilter)
        txtTreeFilter.Text = TreeFilterPlaceholder
        txtTreeFilter.ForeColor = Color.FromArgb(160, 160, 160)
        txtTreeFilter.Dock = DockStyle.Fill
        txtTreeFilter.Font = New Font("Microsoft YaHei UI", 9.0F)
        treeFilterPanel.Controls.Add(txtTreeFilter)

        treeView = New TreeView()
        treeView.Dock = DockStyle.Fill
        treeView.HideSelection = False
        treeView.BorderStyle = BorderStyle.None
        treeView.Font = New Font("Microsoft YaHei UI", 9.0F)
        treeView.ItemHeight = 22
        treeView.Indent = 18
        treeView.ShowLines = True
        treeView.ShowPlusMinus = True
        treeView.ShowRootLines = True
        treeView.FullRowSelect = True

        Dim treeMenu As New ContextMenuStrip()
        Dim deleteItem As New ToolStripMenuItem("删除")
        deleteItem.Image = Nothing
        ' The menu's sender and arguments are captured and forwarded into the guarded call, so
        ' BtnDelete_Click receives the menu item as its sender.
        AddHandler deleteItem.Click, Sub(sender As Object, e As EventArgs)
                                         RunProtectedAction("成本库-删除节点", Sub() BtnDelete_Click(sender, e))
                                     End Sub
        treeMenu.Items.Add(deleteItem)
        treeView.ContextMenuStrip = treeMenu
        ' TreeView does not select a node on right-click by itself; selecting it here makes the
        ' context-menu delete act on the node under the cursor.
        AddHandler treeView.NodeMouseClick, Sub(s As Object, ev As TreeNodeMouseClickEventArgs)
                                                If ev.Button = MouseButtons.Right Then
                                                    treeView.SelectedNode = ev.Node
                                                End If
                                            End Sub

        ' Docking follows reverse add order: the filter panel, added last, claims the top strip
        ' first and the tree fills what remains.
        splitMain.Panel1.Controls.Add(treeView)
        splitMain.Panel1.Controls.Add(treeFilterPanel)
        splitMain.Panel1.Padding = New Padding(4, 0, 0, 0)

        Dim itemToolbar As New Panel()
        itemToolbar.Dock = DockStyle.Top
        itemToolbar.Height = 38
        itemToolbar.BackColor = Color.White

        txtItemFilter = New TextBox()
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtItemFilter)
        txtItemFilter.Text = ItemFilterPlaceholder
        txtItemFilter.ForeColor = Color.FromArgb(160, 160, 160)
        txtItemFilter.Font = New Font("Microsoft YaHei UI", 9.0F)
        txtItemFilter.Width = 180
        txtItemFilter.Location = New Point(0, 7)
        txtItemFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        chkAutoFilter = New CheckBox()
        chkAutoFilter.Text = "自动筛选"
        chkAutoFilter.AutoSize = True
        chkAutoFilter.ForeColor = Color.FromArgb(80, 80, 80)
        chkAutoFilter.Font = New Font("Microsoft YaHei UI", 9.0F)
        chkAutoFilter.Location = New Point(188, 9)
        chkAutoFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        chkAutoFilter.Checked = _autoFilterEnabled

        cmbFontSize = New ComboBox()
        WinFormsDialogHelper.ApplyFeatureComboBoxStyle(cmbFontSize)
        cmbFontSize.Items.AddRange(New Object() {"9", "10", "11", "12", "13", "14"})
        ' The default size is chosen before the SelectedIndexChanged handler is attached, so this
        ' initial selection does not replace the grid fonts set by the style helper.
        cmbFontSize.SelectedItem = "10"
        cmbFontSize.Width = 48
        cmbFontSize.Location = New Point(278, 7)
        cmbFontSize.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        Dim buttonPanel As New FlowLayoutPanel()
        ' Right-to-left flow reverses the array, so on screen the order from left to right is
        ' template, import, save, reload, export, row height, writeback, mode.
        buttonPanel.FlowDirection = FlowDirection.RightToLeft
        buttonPanel.Dock = DockStyle.Right
        buttonPanel.AutoSize = True
        buttonPanel.WrapContents = False
        buttonPanel.Padding = New Padding(0)
        buttonPanel.Margin = New Padding(0)
        buttonPanel.BackColor = Color.Transparent

        ' Every button is forced back to 50x28 with a 5-pixel left and top margin, whatever
        ' CreateToolbarButton set.
        _toolbarButtons = New Button() {btnToggleMode, btnWritebackSettings, btnAutoRowHeight, btnExportXml, btnLoad, btnSave, btnImport, btnDownloadTemplate}
        For Each toolbarButton As Button In _toolbarButtons
            toolbarButton.Size = New Size(50, 28)
            toolbarButton.Margin = New Padding(5, 5, 0, 0)
            buttonPanel.Controls.Add(toolbarButton)
        Next

        itemToolbar.Controls.Add(buttonPanel)
        itemToolbar.Controls.Add(txtItemFilter)
        itemToolbar.Controls.Add(chkAutoFilter)
        itemToolbar.Controls.Add(cmbFontSize)

        dataGrid = New DataGridView()
        dataGrid.Dock = DockStyle.Fill
        WinFormsDialogHelper.ApplyFeatureDataGridStyle(dataGrid)
        dataGrid.ReadOnly = True
        ' In virtual mode the grid keeps no bound data source; every visible cell asks
        ' DataGrid_CellValueNeeded for its value when it is painted.
        dataGrid.VirtualMode = True
        dataGrid.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        AddHandler dataGrid.CellValueNeeded, AddressOf DataGrid_CellValueNeeded
        ' Removing the Focus paint part stops the grid from drawing the dotted focus rectangle on
        ' the current row.
        AddHandler dataGrid.RowPrePaint, Sub(s As Object, ev As DataGridViewRowPrePaintEventArgs)
                                             ev.PaintParts = ev.PaintParts And Not DataGridViewPaintParts.Focus
                                         End Sub

        ' Added to Panel2 first, so it sits in front of the grid; making it visible covers the
        ' grid while data loads.
        _loadingPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Visible = False}
        ' Four rows: two 50% spacers around a 38-pixel label row and a 28-pixel bar row, which
        ' centres the label and bar vertically.
        Dim loadingLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(48, 28, 48, 28), .BackColor = Color.White}
        loadingLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        loadingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        loadingLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        loadingLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        _loadingLabel = New Label()
        _loadingLabel.Text = "正在加载数据..."
        _loadingLabel.Font = New Font("Microsoft YaHei UI", 12.0F)
        _loadingLabel.ForeColor = Color.FromArgb(120, 120, 120)
        _loadingLabel.BackColor = Color.White
        _loadingLabel.TextAlign = ContentAlignment.MiddleCenter
        _loadingLabel.Dock = DockStyle.Fill

        ' Marquee style animates continuously, so the Minimum and Maximum values do not drive what
        ' is shown.
        _loadingProgressBar = New ProgressBar() With {.Dock = DockStyle.Fill, .Minimum = 0, .Maximum = 100, .Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 24}
        loadingLayout.Controls.Add(_loadingLabel, 0, 1)
        loadingLayout.Controls.Add(_loadingProgressBar, 0, 2)
        _loadingPanel.Controls.Add(loadingLayout)

        splitMain.Panel2.Controls.Add(_loadingPanel)
        splitMain.Panel2.Controls.Add(dataGrid)
        splitMain.Panel2.Controls.Add(itemToolbar)
        splitMain.Panel2.Padding = New Padding(4, 0, 0, 0)

        Me.Controls.Add(splitMain)

        ' On every resize the splitter is reset to 20% of the width; for a width of 1000 the
        ' target is 200, applied only if it is at least Panel1MinSize and below 1000 minus
        ' Panel2MinSize. Any exception from SplitterDistance is swallowed, and a splitter position
        ' the user dragged is overwritten on the next resize.
        AddHandler splitMain.SizeChanged, Sub(s As Object, ev As EventArgs)
                                              Try
                                                  If splitMain.Width > 0 Then
                                                      Dim w As Integer = CInt(splitMain.Width * 0.2)
                                                      If w >= splitMain.Panel1MinSize AndAlso w < splitMain.Width - splitMain.Panel2MinSize Then
                                                          splitMain.SplitterDistance = w
                                                      End If
                                                  End If
                                              Catch ex As Exception
                                              End Try
                                          End Sub

        ' Each keystroke stops and restarts the timer, so the tick fires 250 ms after the last
        ' change.
        _treeFilterTimer = New Timer()
        _treeFilterTimer.Interval = 250
        AddHandler _treeFilterTimer.Tick, AddressOf TreeFilterTimer_Tick
        _itemFilterTimer = New Timer()
        _itemFilterTimer.Interval = 250
        AddHandler _itemFilterTimer.Tick, AddressOf ItemFilterTimer_Tick

        AddHandler txtTreeFilter.TextChanged, Sub(s As Object, e As EventArgs)
                                                  If Not _suppressFilterEvents Then
                                                      _treeFilterTimer.Stop()
                                                      _treeFilterTimer.Start()
                                                  End If
                                              End Sub
        AddHandler txtItemFilter.TextChanged, Sub(s As Object, e As EventArgs)
                                                  If Not _suppressFilterEvents Then
                                                      _itemFilterTimer.Stop()
                                                      _itemFilterTimer.Start()
                                                  End If
                                              End Sub

        AddHandler treeView.AfterSelect, AddressOf TreeView_AfterSelect
        AddHandler treeView.BeforeExpand, AddressOf TreeView_BeforeExpand

        ' Clears the placeholder under suppression so that emptying the box does not queue a
        ' filter run.
        AddHandler txtTreeFilter.Enter, Sub(s As Object, ev As EventArgs)
                                            If txtTreeFilter.Text = TreeFilterPlaceholder Then
                                                _suppressFilterEvents = True
                                                txtTreeFilter.Text = ""
                                                txtTreeFilter.ForeColor = Color.FromArgb(50, 50, 50)
                                                _suppressFilterEvents = False
                                            End If
                                        End Sub
        ' Whitespace-only text is replaced by the placeholder on leave; the restored grey (140) is
        ' slightly darker than the initial grey (160).
        AddHandler txtTreeFilter.Leave, Sub(s As Object, ev As EventArgs)
                                            If String.IsNullOrWhiteSpace(txtTreeFilter.Text) Then
                                                _suppressFilterEvents = True
                                                txtTreeFilter.Text = TreeFilterPlaceholder
                                                txtTreeFilter.ForeColor = Color.FromArgb(140, 140, 140)
                                                _suppressFilterEvents = False
                                            End If
                                        End Sub
        AddHandler txtItemFilter.Enter, Sub(s As Object, ev As EventArgs)
                                            ' Stays true while the item filter box has focus and
                                            ' is reset on Leave.
                                            _itemFilterUserEditing = True
                                            If txtItemFilter.Text = ItemFilterPlaceholder Then
                                                _suppressFilterEvents = True
                                                txtItemFilter.Text = ""
                                                txtItemFilter.ForeColor = Color.FromArgb(50, 50, 50)
                                                _suppressFilterEvents = False
                                            End If
                                        End Sub
        AddHandler txtItemFilter.Leave, Sub(s As Object, ev As EventArgs)
                                            _itemFilterUserEditing = False
                                            If String.IsNullOrWhiteSpace(txtItemFilter.Text) Then
                                                _suppressFilterEvents = True
                                                txtItemFilter.Text = ItemFilterPlaceholder
                                                txtItemFilter.ForeColor = Color.FromArgb(140, 140, 140)
                                                _suppressFilterEvents = False
                                            End If
                                        End Sub

        ' Turning auto filter on only attaches the Excel handler; turning it off detaches it and
        ' resets the item box to the placeholder. That reset is not wrapped in
        ' _suppressFilterEvents, so it restarts the item filter timer.
        AddHandler chkAutoFilter.CheckedChanged, Sub(s As Object, ev As EventArgs)
                                                     _autoFilterEnabled = chkAutoFilter.Checked
                                                     If _autoFilterEnabled Then
                                                         AttachExcelSelectionEvent()
                                                         Return
                                                     End If
                                                     DetachExcelSelectionEvent()
                                                     txtItemFilter.Text = ItemFilterPlaceholder
                                                     txtItemFilter.ForeColor = Color.FromArgb(140, 140, 140)
                                                 End Sub

        ' Only entries that parse as a number change the fonts; cell text uses the chosen size
        ' regular and headers the same size bold. Parse failures and font errors leave the grid
        ' unchanged.
        AddHandler cmbFontSize.SelectedIndexChanged, Sub(s As Object, ev As EventArgs)
                                                         Try
                                                             Dim selectedText As String = TryCast(cmbFontSize.SelectedItem, String)
                                                             Dim fontSize As Single
                                                             If Not String.IsNullOrWhiteSpace(selectedText) AndAlso Single.TryParse(selectedText, fontSize) Then
                                                                 dataGrid.DefaultCellStyle.Font = New Font("Microsoft YaHei UI", fontSize)
                                                                 dataGrid.ColumnHeadersDefaultCellStyle.Font = New Font("Microsoft YaHei UI", fontSize, FontStyle.Bold)
                                                             End If
                                                         Catch ex As Exception
                                                         End Try
                                                     End Sub

        AddHandler dataGrid.MouseDoubleClick, Sub(sender As Object, e As MouseEventArgs)
                                                  RunProtectedAction("成本库-双击写回", Sub() DataGrid_MouseDoubleClick(sender, e))
                                              End Sub
    End Sub

    ''' <summary>
    ''' EnsureLoaded and ReloadData differ only in the first argument passed to LoadDataAsync;
    ''' ReloadData passes True.
    ''' </summary>
    Public Sub EnsureLoaded()
        LoadDataAsync(False, False)
    End Sub

    Public Sub ReloadData()
        LoadDataAsync(True, False)
    End Sub

    ''' <summary>
    ''' Any error creating the folder is ignored, so callers cannot assume the folder exists after
    ''' this returns.
    ''' </summary>
    Private Shared Sub EnsureDataFolder()
        Try
            If Not Directory.Exists(PreferredDataFolder) Then
                Directory.CreateDirectory(PreferredDataFolder)
            End If
        Catch
            ' 如果保存位置不可用，程序仍然可以运行，只是无法持久化缓存文件。
        End Try
    End Sub

    ''' <summary>
    ''' Shared ReadOnly fields are initialised in the order they are written, so PreferredDataFolder
    ''' must stay above SaveFilePath, which is built from it.
    ''' </summary>
    Private Shared ReadOnly PreferredDataFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cost")
    Private Shared ReadOnly SaveFilePath As String = Path.Combine(PreferredDataFolder, "CostLibraryData.xml")
    ''' <summary>
    ''' Builds the same LocalApplicationData\Cost folder on its own instead of reusing
    ''' PreferredDataFolder.
    ''' </summary>
    Private Shared ReadOnly KeywordsFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cost", "CostLibraryKeywords.txt")
    Private Shared ReadOnly DefaultKeywords As String() = New String() {"PVC卷材地板", "橡胶卷材地板", "304不锈钢板地面", "环氧树脂地面", "防滑地砖", "墙面轻钢龙骨", "墙面硅酸钙板", "顶面铝合金扣板", "医用气密门", "成品气密窗", "不锈钢扶手", "电源插座箱", "气体面板箱", "输液导轨", "拆除工程"}
    ''' <summary>
    ''' Covers both ASCII and full-width brackets, commas, semicolons and colons, plus the
    ''' ideographic space, so mixed-width Chinese text splits the same way.
    ''' </summary>
    Private Shared ReadOnly TokenDelimiters As Char() = New Char() {"("c, ")"c, "（"c, "）"c, " "c, ChrW(&H3000), ","c, "，"c, "+"c, "-"c, "/"c, "、"c, ";"c, "；"c, ":"c, "："c}
    ''' <summary>
    ''' Keyed by item object reference unless CostItem overrides equality; these caches stay valid
    ''' only while the same item instances are kept.
    ''' </summary>
    Private ReadOnly _itemToNodeMap As Dictionary(Of 知识库.成本库.CostItem, CostNode) = New Dictionary(Of 知识库.成本库.CostItem, CostNode)()
    Private ReadOnly _itemSearchTextCache As New Dictionary(Of 知识库.成本库.CostItem, String)()
    ''' <summary>
    ''' The ordinal comparer makes this cache case-sensitive and culture-independent: keys that
    ''' differ only in case get separate entries.
    ''' </summary>
    Private ReadOnly _fuzzyCandidateCache As New Dictionary(Of String, CostLibraryFuzzyCandidate)(StringComparer.Ordinal)
    Private _suppressTreeSelect As Boolean = False

    ' 自动筛选相关状态
    Private _selectionChangeHandler As Excel.AppEvents_SheetSelectionChangeEventHandler
    ''' <summary>
    ''' Set by the item filter box's Enter and Leave handlers, so it is true exactly while that box
    ''' has focus.
    ''' </summary>
    Private _itemFilterUserEditing As Boolean = False
    Private _excelHeaderNames As New List(Of String)()
    ''' <summary>
    ''' Header lookups ignore case, so headers differing only in case map to a single column entry.
    ''' </summary>
    Private _excelHeaderColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Also case-insensitive on its key; each key maps to its own list of field mapping rows.
    ''' </summary>
    Private _perFileMappingRows As New Dictionary(Of String, List(Of FieldMappingRow))(StringComparer.OrdinalIgnoreCase)

End Class
