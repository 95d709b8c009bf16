' Provides a dialog that audits the active Excel worksheet. The user maps bill columns to letters,
' picks formula and data rule sets, scans, and then locates, highlights or traces each reported
' cell. The rule objects come from FormulaAuditEngine at construction, and two checklists toggle
' their Enabled flags. A scan builds an AuditColumnMapping from the combo boxes, saves it to a
' settings file and passes the active sheet's used range to FormulaAuditEngine.ScanRanges; the
' results fill a BindingList shown in the grid. Every fill or border highlight is recorded in
' _lastMarkedCells together with the formatting it replaced, and ClearLastMarks puts that back
' before each new batch of marks, before a new scan and on closing. All Excel work goes through
' the Application given to SetExcelApp.
Imports System.ComponentModel

Partial Public Class ProjectAuditWinFormsDialog
    Inherits Form

    Private Const MarkColorName As String = "Orange"
    Private Shared ReadOnly MarkColor As Color = System.Drawing.Color.Orange
    ''' <summary>
    ''' The OLE integer form is what Interior.Color accepts and returns, so ClearLastMarks can
    ''' compare a cell's current colour with it to tell whether the highlight is still in place.
    ''' </summary>
    Private Shared ReadOnly MarkColorOle As Integer = ColorTranslator.ToOle(MarkColor)
    ''' <summary>
    ''' Set only through SetExcelApp. While it is Nothing, scanning and marking show a notice and
    ''' stop, and ClearLastMarks just drops its records without touching any cell.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private clbRules As CheckedListBox
    Private btnScan As Button
    Private btnMark As Button
    Private dataGridView As DataGridView
    Private _contextMenu As ContextMenuStrip
    Private _splitContainer As SplitContainer
    Private chkFormulaAudit As CheckBox
    Private chkDataCheck As CheckBox
    Private _sectionFormulaRules As Panel
    Private _sectionDataRules As Panel
    Private clbDataRules As CheckedListBox
    Private cboColName As ComboBox
    Private cboColFeature As ComboBox
    Private cboColUnit As ComboBox
    Private cboColTotalQty As ComboBox
    Private cboColRangeStart As ComboBox
    Private lblRangePreview As Label
    Private nudStartRow As NumericUpDown

    ''' <summary>
    ''' Bound as the grid's DataSource, so Add and Clear here update the rows shown. Grid row
    ''' indexes equal indexes into this list, which dataGridView_CellClick relies on.
    ''' </summary>
    Private ReadOnly _issues As New BindingList(Of FormulaAuditIssueRow)
    ''' <summary>
    ''' Holds one record per highlight applied, with the sheet, address and original formatting, so
    ''' ClearLastMarks can undo it. The list is emptied after every clear.
    ''' </summary>
    Private ReadOnly _lastMarkedCells As New List(Of MarkedCellInfo)
    ''' <summary>
    ''' Shared by both checklists and the scan: checking or unchecking an item sets Enabled on the
    ''' rule object itself. ColumnValueCheckRule and UnitPriceConsistencyRule instances count as
    ''' data rules; every other rule counts as a formula rule.
    ''' </summary>
    Private ReadOnly _rules As List(Of IAuditRule)
    ''' <summary>
    ''' A plain key=value text file under the user's roaming application data folder. SaveSettings
    ''' writes it on each scan and LoadSettings reads it once, at construction.
    ''' </summary>
    Private Shared ReadOnly SettingsPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValdeFen", "ProjectAuditSettings.txt")
    ''' <summary>
    ''' Each index equals its column number (A is 1, Z is 26), and the empty string at index 0
    ''' stands for an unmapped column. Only columns A to Z can be chosen.
    ''' </summary>
    Private Shared ReadOnly ColLetters As String() = {"", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R",
        "S", "T", "U", "V", "W", "X", "Y", "Z"}

    Public Sub New()
        MyBase.New()
        ' The rules must exist before InitializeUI, which sizes and fills the two rule checklists
        ' from them. The controls must exist before LoadSettings, which writes saved values into
        ' them.
        _rules = FormulaAuditEngine.GetDefaultRules()
        InitializeUI()
        LoadSettings()
    End Sub

    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Try
            ' Puts back the original fill and borders so that no highlight stays in the workbook
            ' after the dialog closes. Any failure is ignored, so closing always proceeds to the
            ' base call.
            ClearLastMarks()
        Catch ex As Exception
        Finally
            MyBase.OnFormClosing(e)
        End Try
    End Sub

    ''' <summary>
    ''' Both overloads look up sheets through the helper with the stored Application: one from an
    ''' issue row, the other from the names kept in a mark record.
    ''' </summary>
    Private Function TryGetWorksheet(issue As FormulaAuditIssueRow) As Microsoft.Office.Interop.Excel.Worksheet
        Return FormulaAuditExcelHelper.TryGetIssueWorksheet(_excelApp, issue)
    End Function

    Private Function TryGetWorksheet(workbookName As String, worksheetName As String) As Microsoft.Office.Interop.Excel.Worksheet
        Return FormulaAuditExcelHelper.TryGetWorksheet(_excelApp, workbookName, worksheetName)
    End Function

    ''' <summary>
    ''' Rebuilds the range a mark record points to. It prefers the stored address, which for a
    ''' border mark can cover many cells, and falls back to the row and column. It returns Nothing
    ''' when the sheet cannot be found or both lookups fail.
    ''' </summary>
    Private Function TryGetRange(info As MarkedCellInfo) As Microsoft.Office.Interop.Excel.Range
        If info Is Nothing Then Return Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = TryGetWorksheet(info.WorkbookName, info.WorksheetName)
        If ws Is Nothing Then Return Nothing
        If Not String.IsNullOrWhiteSpace(info.RangeAddress) Then
            Try
                Dim r As Microsoft.Office.Interop.Excel.Range = ws.Range(info.RangeAddress)
                If r IsNot Nothing Then Return r
            Catch
            End Try
        End If
        If info.Row <= 0 OrElse info.Column <= 0 Then Return Nothing
        Try
            Return TryCast(ws.Cells(info.Row, info.Column), Microsoft.Office.Interop.Excel.Range)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-column layout. Its first row takes all spare height for the split view
    ''' (settings on the left, issue grid on the right), and its auto-sized second row holds the
    ''' scan and mark buttons.
    ''' </summary>
    Private Sub InitializeUI()
        Me.Text = "项目体检"
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, Me.Text, New Size(1100, 720), New Size(920, 600), Nothing, True, True)
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        ' Kept above other windows so the dialog stays visible while the user works in Excel
        ' behind it.
        Me.TopMost = True
        Me.ShowInTaskbar = True
        Me.Padding = New Padding(16, 12, 16, 12)

        Dim mainLayout As New TableLayoutPanel()
        mainLayout.Dock = DockStyle.Fill
        mainLayout.ColumnCount = 1
        mainLayout.RowCount = 2
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.Controls.Add(mainLayout)

        _splitContainer = New SplitContainer()
        _splitContainer.Dock = DockStyle.Fill
        _splitContainer.SplitterWidth = 8
        _splitContainer.BorderStyle = BorderStyle.None
        mainLayout.Controls.Add(_splitContainer, 0, 0)

        InitializeLeftPanel(_splitContainer.Panel1)
        InitializeRightPanel(_splitContainer.Panel2)

        Dim buttonPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.LeftToRight,
            .Height = 40,
            .Padding = Padding.Empty,
            .Margin = New Padding(0, 10, 0, 0),
            .WrapContents = False
        }

        btnScan = WinFormsDialogHelper.CreateFeatureButton("开始扫描", True)
        btnScan.Size = New Size(100, 30)
        btnScan.Margin = New Padding(0, 4, 8, 0)
        AddHandler btnScan.Click, AddressOf btnScan_Click

        btnMark = WinFormsDialogHelper.CreateFeatureButton("标记问题", False)
        btnMark.Size = New Size(100, 30)
        btnMark.Margin = New Padding(0, 4, 0, 0)
        AddHandler btnMark.Click, AddressOf btnMark_Click

        buttonPanel.Controls.AddRange(New Control() {btnScan, btnMark})
        mainLayout.Controls.Add(buttonPanel, 0, 1)

        ' The splitter is set at Load, once the form has its real width. At the default width of
        ' 1100 the left panel gets 308 pixels.
        AddHandler Me.Load, Sub()
                                _splitContainer.SplitterDistance = CInt(Me.Width * 0.28)
                            End Sub
    End Sub

    ''' <summary>
    ''' Stacks four section panels inside contentHost using a running y offset: column mapping,
    ''' check categories, formula rules and data rules. Section heights are computed from row
    ''' counts. The two category check boxes hide their rule section and restack the others.
    ''' </summary>
    Private Sub InitializeLeftPanel(panel As Panel)
        panel.AutoScroll = False
        panel.Padding = New Padding(0)

        Dim scrollHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True
        }
        ' The scroll properties are changed while AutoScroll is off and it is switched back on
        ' afterwards. The host keeps auto-scrolling with a horizontal maximum of zero.
        scrollHost.HorizontalScroll.Maximum = 0
        scrollHost.AutoScroll = False
        scrollHost.VerticalScroll.Visible = False
        scrollHost.AutoScroll = True
        panel.Controls.Add(scrollHost)

        Dim sectionAccent = Color.FromArgb(33, 115, 70)
        Dim sectionBorderWidth As Integer = 4
        Dim sectionPadding As Integer = 8
        Dim sectionLeft As Integer = 8
        Dim contentHost As New Panel() With {
            .Location = New Point(0, 0),
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowOnly
        }
        scrollHost.Controls.Add(contentHost)
        Dim y As Integer = 0

        Dim rowH As Integer = 22
        Dim rowGap As Integer = 3
        Dim lblW As Integer = 110
        Dim cboW As Integer = 54
        ' Made up of a 26-pixel title band, five mapping rows of 22 plus a 3-pixel gap, the
        ' 40-pixel preview, the start-row line and 6 pixels of bottom space: 26 + 125 + 40 + 25 +
        ' 6 = 222 pixels.
        Dim mapSecH As Integer = 26 + 5 * (rowH + rowGap) + 40 + (rowH + rowGap) + 6

        Dim mapSec = WinFormsDialogHelper.CreateFeatureSectionPanel(sectionBorderWidth, y, 260, mapSecH, sectionAccent)
        WinFormsDialogHelper.AddSectionTitle(mapSec, "1. 列映射配置")
        Dim mrY As Integer = 26
        cboColName = AddMappingRow(mapSec, mrY, sectionLeft, lblW, cboW, rowH, "项目名称", "B")
        mrY += rowH + rowGap
        cboColFeature = AddMappingRow(mapSec, mrY, sectionLeft, lblW, cboW, rowH, "项目特征描述", "C")
        mrY += rowH + rowGap
        cboColUnit = AddMappingRow(mapSec, mrY, sectionLeft, lblW, cboW, rowH, "计量单位", "D")
        mrY += rowH + rowGap
        ' The two required columns start unmapped (index 0, the empty letter), and AddMappingRow
        ' shows them in bold because their labels end in an asterisk. A scan will not run until
        ' both are chosen.
        cboColTotalQty = AddMappingRow(mapSec, mrY, sectionLeft, lblW, cboW, rowH, "合计工程量*", "")
        mrY += rowH + rowGap
        cboColRangeStart = AddMappingRow(mapSec, mrY, sectionLeft, lblW, cboW, rowH, "金额区起始列*", "")
        mrY += rowH + rowGap
        ' Each change of the range start rewrites the preview label, which lists the eight
        ' consecutive columns derived from it.
        AddHandler cboColRangeStart.SelectedIndexChanged, Sub() UpdateRangePreview()
        lblRangePreview = New Label() With {
            .Location = New Point(sectionLeft, mrY),
            .Size = New Size(240, 40),
            .Font = New Font("Microsoft YaHei UI", 7.5F),
            .ForeColor = Color.FromArgb(100, 100, 100)
        }
        mapSec.Controls.Add(lblRangePreview)
        mrY += 40
        Dim lRow As New Label() With {
            .Text = "数据起始行", .Location = New Point(sectionLeft, mrY + 2), .Size = New Size(lblW, 16), .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        mapSec.Controls.Add(lRow)
        ' Defaults to row 5. The 1 to 9999 bounds are the same ones LoadSettings checks before it
        ' restores a saved value.
        nudStartRow = New NumericUpDown() With {
            .Location = New Point(sectionLeft + lblW, mrY),
            .Size = New Size(cboW, rowH),
            .Minimum = 1, .Maximum = 9999, .Value = 5,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        mapSec.Controls.Add(nudStartRow)
        contentHost.Controls.Add(mapSec)
        y += mapSecH + sectionPadding

        Dim secChk As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(sectionBorderWidth, y, 260, 72, sectionAccent)
        WinFormsDialogHelper.AddSectionTitle(secChk, "2. 检查项目")
        chkFormulaAudit = New CheckBox() With {
            .Text = "公式体检", .Checked = True,
            .Location = New Point(sectionLeft, 26), .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        chkDataCheck = New CheckBox() With {
            .Text = "数据检查", .Checked = True,
            .Location = New Point(sectionLeft, 48), .AutoSize = True,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        secChk.Controls.AddRange(New Control() {chkFormulaAudit, chkDataCheck})
        contentHost.Controls.Add(secChk)
        y += secChk.Height + sectionPadding

        ' The formula section grows by 18 pixels per rule it lists. With five formula rules it is
        ' 28 + 90 + 6 = 124 pixels high, which leaves the list 124 - 34 = 90 pixels below the
        ' title.
        Dim fmRuleCount As Integer = _rules.Where(Function(r) Not TypeOf r Is ColumnValueCheckRule AndAlso Not TypeOf r Is UnitPriceConsistencyRule).Count()
        Dim fmRuleH As Integer = 28 + fmRuleCount * 18 + 6

        _sectionFormulaRules = WinFormsDialogHelper.CreateFeatureSectionPanel(sectionBorderWidth, y, 260, fmRuleH, sectionAccent)
        WinFormsDialogHelper.AddSectionTitle(_sectionFormulaRules, "3. 公式体检规则")
        clbRules = New CheckedListBox() With {
            .Location = New Point(sectionLeft, 28),
            .Size = New Size(236, fmRuleH - 34),
            .BorderStyle = BorderStyle.None,
            .CheckOnClick = True,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        ' Items are added in _rules order, each checked according to its rule's current Enabled
        ' flag. The ItemCheck handler is attached only after this fill, so the fill itself never
        ' writes back to the rules.
        For Each r In _rules
            If Not TypeOf r Is ColumnValueCheckRule AndAlso Not TypeOf r Is UnitPriceConsistencyRule Then
                clbRules.Items.Add(r.Name, r.Enabled)
            End If
        Next
        AddHandler clbRules.ItemCheck, AddressOf clbRules_ItemCheck
        _sectionFormulaRules.Controls.Add(clbRules)
        contentHost.Controls.Add(_sectionFormulaRules)
        y += _sectionFormulaRules.Height + sectionPadding

        Dim dataRuleCount As Integer = _rules.Where(Function(r) TypeOf r Is ColumnValueCheckRule OrElse TypeOf r Is UnitPriceConsistencyRule).Count()
        Dim dataRuleH As Integer = 28 + dataRuleCount * 18 + 6

        _sectionDataRules = WinFormsDialogHelper.CreateFeatureSectionPanel(sectionBorderWidth, y, 260, dataRuleH, sectionAccent)
        WinFormsDialogHelper.AddSectionTitle(_sectionDataRules, "4. 数据检查规则")
        clbDataRules = New CheckedListBox() With {
            .Location = New Point(sectionLeft, 28),
            .Size = New Size(236, dataRuleH - 34),
            .BorderStyle = BorderStyle.None,
            .CheckOnClick = True,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        For Each r In _rules
            If TypeOf r Is ColumnValueCheckRule OrElse TypeOf r Is UnitPriceConsistencyRule Then
                clbDataRules.Items.Add(r.Name, r.Enabled)
            End If
        Next
        AddHandler clbDataRules.ItemCheck, AddressOf clbDataRules_ItemCheck
        _sectionDataRules.Controls.Add(clbDataRules)
        contentHost.Controls.Add(_sectionDataRules)
        y += _sectionDataRules.Height + sectionPadding

        ' Hiding a category hides only its rule section. RelayoutLeftSections then moves the
        ' remaining visible sections up so that no gap is left.
        AddHandler chkFormulaAudit.CheckedChanged, Sub()
                                                       _sectionFormulaRules.Visible = chkFormulaAudit.Checked
                                                       RelayoutLeftSections(contentHost, sectionBorderWidth, sectionPadding)
                                                   End Sub
        AddHandler chkDataCheck.CheckedChanged, Sub()
                                                    _sectionDataRules.Visible = chkDataCheck.Checked
                                                    RelayoutLeftSections(contentHost, sectionBorderWidth, sectionPadding)
                                                End Sub

        ' Stretches every section to the panel width minus the border inset on both sides, a
        ' scrollbar width and 2 pixels, but never below 200. For a 300-pixel client area and a
        ' 17-pixel scrollbar that is 300 - 8 - 17 - 2 = 273, and each list gets 273 - 16 = 257.
        AddHandler panel.SizeChanged, Sub()
                                          Dim sz = panel.ClientSize
                                          Dim w As Integer = Math.Max(200, sz.Width - sectionBorderWidth * 2 - SystemInformation.VerticalScrollBarWidth - 2)
                                          For Each ctrl As Control In contentHost.Controls
                                              ctrl.Width = w
                                          Next
                                          clbRules.Width = w - sectionLeft * 2
                                          clbDataRules.Width = w - sectionLeft * 2
                                      End Sub
        ' Uses the same width formula as the SizeChanged handler, so contentHost starts out
        ' matching the panel before any resize.
        contentHost.Width = Math.Max(200, panel.ClientSize.Width - sectionBorderWidth * 2 - SystemInformation.VerticalScrollBarWidth - 2)
    End Sub

    ''' <summary>
    ''' Adds a label and a drop-down of column letters at the given vertical offset and returns the
    ''' drop-down. A default letter is selected only if ColLetters contains it. An empty default
    ''' selects index 0, the unmapped entry, and an unknown one leaves nothing selected; GetCboVal
    ''' reads both cases as empty.
    ''' </summary>
    Private Function AddMappingRow(sec As Panel, y As Integer, ip As Integer,
                                    lblW As Integer, cboW As Integer, rowH As Integer,
                                    labelText As String, defaultVal As String) As ComboBox
        Dim isRequired As Boolean = labelText.EndsWith("*")
        Dim lbl As New Label() With {
            .Text = labelText, .Location = New Point(ip, y + 2), .Size = New Size(lblW, 16),
            .Font = New Font("Microsoft YaHei UI", 8.25F, If(isRequired, FontStyle.Bold, FontStyle.Regular))
        }
        sec.Controls.Add(lbl)
        Dim cbo As New ComboBox() With {
            .Location = New Point(ip + lblW, y), .Size = New Size(cboW, rowH),
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Microsoft YaHei UI", 8.25F)
        }
        cbo.Items.AddRange(ColLetters)
        If Not String.IsNullOrEmpty(defaultVal) Then
            Dim idx = Array.IndexOf(ColLetters, defaultVal)
            If idx >= 0 Then cbo.SelectedIndex = idx
        Else
            cbo.SelectedIndex = 0
        End If
        sec.Controls.Add(cbo)
        Return cbo
    End Function

    ''' <summary>
    ''' Restacks the visible sections from the top in the container's control order, each one gap
    ''' pixels below the previous one. Hidden sections keep their old location but take up no space.
    ''' </summary>
    Private Sub RelayoutLeftSections(container As Panel, leftM As Integer, gap As Integer)
        Dim y As Integer = 0
        For Each c As Control In container.Controls
            If c.Visible Then
                c.Location = New Point(leftM, y)
                y += c.Height + gap
            End If
        Next
    End Sub

    Private Sub InitializeRightPanel(panel As Panel)
        panel.BackColor = Color.White
        panel.Padding = New Padding(8, 4, 8, 6)

        Dim lblIssues = New Label() With {
            .Text = "问题列表(点击行溯源定位)",
            .Dock = DockStyle.Top,
            .Height = 22,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Font = New Font("Microsoft YaHei UI", 10.0F, FontStyle.Bold)
        }

        ' A read-only grid whose columns bind by DataPropertyName to FormulaAuditIssueRow
        ' properties. The summary column fills whatever width the fixed-width columns leave.
        dataGridView = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True
        }
        WinFormsDialogHelper.ApplyFeatureDataGridStyle(dataGridView)
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Index", .HeaderText = "序号", .DataPropertyName = "Index", .Width = 45})
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Category", .HeaderText = "检查类别", .DataPropertyName = "Category", .Width = 70})
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Worksheet", .HeaderText = "工作表", .DataPropertyName = "WorksheetName", .Width = 90})
        dataGridView.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Address", .HeaderText = "单元格", .DataPropertyName = "Address", .Width = 70})
        Dim summaryCol As New DataGridViewTextBoxColumn() With {.Name = "Summary", .HeaderText = "说明", .DataPropertyName = "Summary", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        summaryCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dataGridView.Columns.Add(summaryCol)
        dataGridView.DataSource = _issues
        AddHandler dataGridView.CellClick, AddressOf dataGridView_CellClick

        _contextMenu = New ContextMenuStrip()
        ' Each context action works on the issue returned by GetSelectedIssue.
        _contextMenu.Items.Add("跳转到单元格", Nothing, AddressOf ContextMenu_JumpToCell)
        _contextMenu.Items.Add("溯源-前置引用(Precedents)", Nothing, AddressOf ContextMenu_ShowPrecedents)
        _contextMenu.Items.Add("溯源-被引用(Dependents)", Nothing, AddressOf ContextMenu_ShowDependents)
        _contextMenu.Items.Add(New ToolStripSeparator())
        _contextMenu.Items.Add("清除上次高亮", Nothing, AddressOf ContextMenu_ClearMarks)
        dataGridView.ContextMenuStrip = _contextMenu

        Dim gridPanel As New RoundedPanel()
        gridPanel.Dock = DockStyle.Fill
        gridPanel.Padding = New Padding(1)
        gridPanel.BorderColor = Color.FromArgb(220, 220, 220)
        gridPanel.CornerRadius = 6
        gridPanel.Controls.Add(dataGridView)
        panel.Controls.Add(gridPanel)
        panel.Controls.Add(lblIssues)
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so the new state comes from e.NewValue and
    ''' not from the list. The rule is matched by its display name, so when two rules share a name
    ''' only the first one is updated.
    ''' </summary>
    Private Sub clbRules_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _rules IsNot Nothing AndAlso e.Index >= 0 AndAlso e.Index < clbRules.Items.Count Then
            Dim ruleName As String = clbRules.Items(e.Index).ToString()
            For Each r In _rules
                If r.Name = ruleName Then
                    r.Enabled = (e.NewValue = CheckState.Checked)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors clbRules_ItemCheck for the data-rule list. It matches by name across all of _rules,
    ''' not just the data rules.
    ''' </summary>
    Private Sub clbDataRules_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _rules IsNot Nothing AndAlso e.Index >= 0 AndAlso e.Index < clbDataRules.Items.Count Then
            Dim ruleName As String = clbDataRules.Items(e.Index).ToString()
            For Each r In _rules
                If r.Name = ruleName Then
                    r.Enabled = (e.NewValue = CheckState.Checked)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Highlights all issue cells at once, after undoing the previous marks. Issues are skipped if
    ''' they have no sheet name, a row or column below 1, a sheet that cannot be found, or a lookup
    ''' that throws. The count shown covers only cells that reached MarkCell.
    ''' </summary>
    Private Sub btnMark_Click(sender As Object, e As EventArgs)
        Try
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            If _issues Is Nothing OrElse _issues.Count = 0 Then
                MessageBox.Show("没有可标记的问题。请先扫描。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Clearing first restores each cell before it is marked again, so a second click does
            ' not record the highlight colour as a cell's original fill.
            ClearLastMarks()

            Dim markedCount = 0
            For Each issue As FormulaAuditIssueRow In _issues
                If issue Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(issue.WorksheetName) Then Continue For
                If issue.Row <= 0 OrElse issue.Column <= 0 Then Continue For
                Try
                    Dim ws As Microsoft.Office.Interop.Excel.Worksheet = TryGetWorksheet(issue)
                    If ws Is Nothing Then Continue For
                    Dim cell As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Cells(issue.Row, issue.Column), Microsoft.Office.Interop.Excel.Range)
                    If cell Is Nothing Then Continue For
                    ' When two issues share a cell, the second record captures the highlight as
                    ' its original colour. ClearLastMarks restores records in order and only
                    ' touches a cell that still shows the highlight, so the first record's restore
                    ' is the one that holds.
                    MarkCell(cell)
                    markedCount += 1
                Catch
                End Try
            Next

            MessageBox.Show($"已标记 {markedCount} 个问题单元格。" & vbCrLf &
                            "提示：关闭项目体检窗口后会自动清除本次标记，也可通过右键菜单[清除上次高亮]立即恢复。",
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("标记失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function GetCboVal(cbo As ComboBox) As String
        ' Returns the selected letter. It returns the empty string when nothing is selected or the
        ' combo box is Nothing, and also for index 0, whose item is the empty string.
        Return If(cbo?.SelectedItem IsNot Nothing, cbo.SelectedItem.ToString(), "")
    End Function

    ''' <summary>
    ''' The eight price columns are consecutive from the chosen range start. With start J they map
    ''' to J (unit price), then K, L, M, N, O, P and Q (brand). Any letter past Z comes back empty,
    ''' which ValidateRequiredMappings rules out before a scan.
    ''' </summary>
    Private Function BuildColumnMapping() As AuditColumnMapping
        Dim mapping As New AuditColumnMapping() With {
            .ColName = GetCboVal(cboColName),
            .ColFeature = GetCboVal(cboColFeature),
            .ColUnit = GetCboVal(cboColUnit),
            .ColTotalQty = GetCboVal(cboColTotalQty)
        }
        Dim rangeStartLetter As String = GetCboVal(cboColRangeStart)
        mapping.ColUnitPrice = rangeStartLetter
        mapping.ColLossRate = OffsetColumnLetter(rangeStartLetter, 1)
        mapping.ColMaterialPrice = OffsetColumnLetter(rangeStartLetter, 2)
        mapping.ColOtherPrice = OffsetColumnLetter(rangeStartLetter, 3)
        mapping.ColMaterialTotal = OffsetColumnLetter(rangeStartLetter, 4)
        mapping.ColOtherTotal = OffsetColumnLetter(rangeStartLetter, 5)
        mapping.ColTotal = OffsetColumnLetter(rangeStartLetter, 6)
        mapping.ColBrand = OffsetColumnLetter(rangeStartLetter, 7)
        mapping.StartRow = Convert.ToInt32(nudStartRow.Value)
        Return mapping
    End Function

    ''' <summary>
    ''' Returns Nothing when the mapping is usable; otherwise it returns a message naming every
    ''' missing item. The range start must leave room for seven more columns: S passes because S + 7
    ''' is Z at index 26, but T fails because its end would be index 27.
    ''' </summary>
    Private Function ValidateRequiredMappings() As String
        Dim missing As New List(Of String)
        If String.IsNullOrEmpty(GetCboVal(cboColTotalQty)) Then missing.Add("合计工程量")
        Dim rangeStart = GetCboVal(cboColRangeStart)
        If String.IsNullOrEmpty(rangeStart) Then
            missing.Add("金额区起始列")
        Else
            Dim endCol = OffsetColumnLetter(rangeStart, 7)
            If String.IsNullOrEmpty(endCol) Then missing.Add("金额区起始列(范围超出Z列)")
        End If
        If missing.Count > 0 Then
            Return "以下必填列映射尚未选择：" & vbCrLf & String.Join("、", missing)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs one scan. It checks for an Excel instance, a ticked category and the required mappings,
    ''' then saves settings, builds the mapping, undoes old highlights, empties the list and scans.
    ''' Settings are saved before the scan, so the chosen mapping is kept even if the scan fails.
    ''' </summary>
    Private Sub btnScan_Click(sender As Object, e As EventArgs)
        Try
            If _excelApp Is Nothing Then
                MessageBox.Show("未获取到 Excel 实例。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim doFormulaAudit As Boolean = (chkFormulaAudit IsNot Nothing AndAlso chkFormulaAudit.Checked)
            Dim doDataCheck As Boolean = (chkDataCheck IsNot Nothing AndAlso chkDataCheck.Checked)

            If Not doFormulaAudit AndAlso Not doDataCheck Then
                MessageBox.Show("请至少勾选一个检查项目。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim validationError = ValidateRequiredMappings()
            If validationError IsNot Nothing Then
                MessageBox.Show(validationError, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            SaveSettings()

            Dim mapping = BuildColumnMapping()
            ' Old highlights are undone before the issue list is replaced. Their records are
            ' independent of the issues and would otherwise leave colour in the workbook.
            ClearLastMarks()
            _issues.Clear()

            ' Only the active worksheet's used range is scanned. If nothing is found, the method
            ' stops here with the issue list already empty.
            Dim ranges As List(Of Microsoft.Office.Interop.Excel.Range) = BuildScanRanges()
            If ranges.Count = 0 Then
                MessageBox.Show("未找到可扫描范围。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' An unticked category only leaves its rules out of this scan. The rules' Enabled
            ' flags stay as the rule lists set them, so ticking the category again brings them
            ' back.
            Dim scanRules As New List(Of IAuditRule)()
            For Each r In _rules
                If TypeOf r Is ColumnValueCheckRule OrElse TypeOf r Is UnitPriceConsistencyRule Then
                    If doDataCheck Then scanRules.Add(r)
                Else
                    If doFormulaAudit Then scanRules.Add(r)
                End If
            Next

            ' These defaults are used when a property cannot be read, so the Finally block always
            ' has a value to write back.
            Dim origScreenUpdating As Boolean = True
            Dim origEnableEvents As Boolean = True
            Dim origCalculation As Microsoft.Office.Interop.Excel.XlCalculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
            Dim origStatusBar As Object = Nothing
            Try
                Try
                    origScreenUpdating = _excelApp.ScreenUpdating
                Catch
                End Try
                Try
                    origEnableEvents = _excelApp.EnableEvents
                Catch
                End Try
                Try
                    origCalculation = _excelApp.Calculation
                Catch
                End Try
                Try
                    origStatusBar = _excelApp.StatusBar
                Catch
                End Try
                ' Screen updating, events and automatic calculation are switched off for the
                ' duration of the scan. Each change has its own Try, so one refusal does not stop
                ' the others.
                Try
                    _excelApp.ScreenUpdating = False
                Catch
                End Try
                Try
                    _excelApp.EnableEvents = False
                Catch
                End Try
                Try
                    _excelApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual
                Catch
                End Try

                ' Passed to the engine so it can show progress text in Excel's status bar.
                ' Failures to write the status bar are ignored so they cannot abort the scan.
                Dim updateStatus As Action(Of String) = Sub(msg)
                                                             Try
                                                                 _excelApp.StatusBar = msg
                                                             Catch
                                                             End Try
                                                         End Sub

                Dim issues As List(Of FormulaAuditIssueRow) = FormulaAuditEngine.ScanRanges(_excelApp, ranges, scanRules, New List(Of String)(), updateStatus, mapping)
                For Each issue In issues
                    _issues.Add(issue)
                Next
            Finally
                Try
                    _excelApp.ScreenUpdating = origScreenUpdating
                Catch
                End Try
                Try
                    _excelApp.EnableEvents = origEnableEvents
                Catch
                End Try
                Try
                    _excelApp.Calculation = origCalculation
                Catch
                End Try
                Try
                    _excelApp.StatusBar = origStatusBar
                Catch
                End Try
            End Try

            dataGridView.Refresh()
            MessageBox.Show("扫描完成：发现 " & _issues.Count & " 条问题。" & vbCrLf & "提示：点击列表行可定位并查看溯源信息。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("扫描失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at most one range: the used range of the active sheet when that sheet is a
    ''' Worksheet. It returns an empty list when no Excel instance is set, when the active sheet is
    ''' not a Worksheet, or when reading the sheet fails.
    ''' </summary>
    Private Function BuildScanRanges() As List(Of Microsoft.Office.Interop.Excel.Range)
        Dim ranges As New List(Of Microsoft.Office.Interop.Excel.Range)()
        If _excelApp Is Nothing Then Return ranges

        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = TryCast(_excelApp.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
        Catch
            ws = Nothing
        End Try

        If ws IsNot Nothing Then
            Try
                ranges.Add(ws.UsedRange)
            Catch
            End Try
        End If
        Return ranges
    End Function

    ''' <summary>
    ''' Selects the letter that matches a saved value after trimming and upper-casing it. An empty
    ''' or unknown value leaves the current selection, such as the constructor's default, unchanged.
    ''' </summary>
    Private Sub SetCboVal(cbo As ComboBox, val As String)
        If cbo Is Nothing OrElse String.IsNullOrEmpty(val) Then Return
        Dim idx = Array.IndexOf(ColLetters, val.Trim().ToUpper())
        If idx >= 0 Then cbo.SelectedIndex = idx
    End Sub

    ''' <summary>
    ''' Shifts a column letter by offset positions within ColLetters. An empty or unknown start, or
    ''' a result outside A to Z, gives the empty string. For example, J with 3 gives M, while X with
    ''' 7 reaches index 31 and gives the empty string.
    ''' </summary>
    Private Shared Function OffsetColumnLetter(startLetter As String, offset As Integer) As String
        If String.IsNullOrEmpty(startLetter) Then Return ""
        Dim idx = Array.IndexOf(ColLetters, startLetter.Trim().ToUpper())
        If idx <= 0 Then Return ""
        Dim newIdx = idx + offset
        If newIdx < 1 OrElse newIdx >= ColLetters.Length Then Return ""
        Return ColLetters(newIdx)
    End Function

    ''' <summary>
    ''' Lists the eight columns starting at the range start, four per line. If any of them would
    ''' pass Z, the preview shows an out-of-range notice instead of a partial list.
    ''' </summary>
    Private Sub UpdateRangePreview()
        If lblRangePreview Is Nothing Then Return
        Dim startLetter = GetCboVal(cboColRangeStart)
        If String.IsNullOrEmpty(startLetter) Then
            lblRangePreview.Text = ""
            Return
        End If
        Dim names = {"全费用综合单价", "损耗率", "主材单价(含税)", "其他费用单价", "主材合计", "其他费用合计", "合价", "品牌"}
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To 7
            Dim col = OffsetColumnLetter(startLetter, i)
            If String.IsNullOrEmpty(col) Then
                lblRangePreview.Text = "列范围超出！"
                Return
            End If
            If i > 0 Then sb.Append("  ")
            sb.Append(col & "=" & names(i))
            If i = 3 Then sb.AppendLine()
        Next
        lblRangePreview.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Writes one key=value line per mapping control plus the start row, and creates the folder on
    ''' first use. Any IO failure is ignored, so saving never blocks a scan.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim dir = IO.Path.GetDirectoryName(SettingsPath)
            If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
            Dim lines As New List(Of String)()
            lines.Add("ColName=" & GetCboVal(cboColName))
            lines.Add("ColFeature=" & GetCboVal(cboColFeature))
            lines.Add("ColUnit=" & GetCboVal(cboColUnit))
            lines.Add("ColTotalQty=" & GetCboVal(cboColTotalQty))
            lines.Add("ColRangeStart=" & GetCboVal(cboColRangeStart))
            lines.Add("StartRow=" & Convert.ToInt32(nudStartRow.Value).ToString())
            IO.File.WriteAllLines(SettingsPath, lines.ToArray(), System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file into a case-insensitive dictionary. A line counts only if it has an equals
    ''' sign after at least one key character, and a later line with the same key replaces an
    ''' earlier one. A missing file or values outside the lists leave the constructor's defaults in
    ''' place.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            If Not IO.File.Exists(SettingsPath) Then Return
            Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line In IO.File.ReadAllLines(SettingsPath, System.Text.Encoding.UTF8)
                Dim idx = line.IndexOf("="c)
                If idx > 0 Then dict(line.Substring(0, idx).Trim()) = line.Substring(idx + 1).Trim()
            Next
            Dim v As String = Nothing
            If dict.TryGetValue("ColName", v) Then SetCboVal(cboColName, v)
            If dict.TryGetValue("ColFeature", v) Then SetCboVal(cboColFeature, v)
            If dict.TryGetValue("ColUnit", v) Then SetCboVal(cboColUnit, v)
            If dict.TryGetValue("ColTotalQty", v) Then SetCboVal(cboColTotalQty, v)
            ' When there is no ColRangeStart entry, a ColUnitPrice entry is used as the range
            ' start; the unit-price column is the first column of that range.
            If dict.TryGetValue("ColRangeStart", v) Then
                SetCboVal(cboColRangeStart, v)
            ElseIf dict.TryGetValue("ColUnitPrice", v) Then
                SetCboVal(cboColRangeStart, v)
            End If
            ' Refreshes the preview so it matches whatever range start is now selected.
            UpdateRangePreview()
            Dim rowVal As Integer
            If dict.TryGetValue("StartRow", v) AndAlso Integer.TryParse(v, rowVal) Then
                ' Values outside the 1 to 9999 bounds are dropped, because setting
                ' NumericUpDown.Value out of range throws.
                If rowVal >= 1 AndAlso rowVal <= 9999 Then nudStartRow.Value = rowVal
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The header row has index -1 and is ignored. A click both selects the issue cell in Excel and
    ''' highlights it. Since MarkIssueCell clears earlier marks first, only that one cell stays
    ''' highlighted afterwards.
    ''' </summary>
    Private Sub dataGridView_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso e.RowIndex < _issues.Count Then
            Dim issue As FormulaAuditIssueRow = _issues(e.RowIndex)
            JumpToCell(issue)
            MarkIssueCell(issue)
        End If
    End Sub

    ''' <summary>
    ''' Activates the issue's sheet and selects its cell. Every failure, including a missing sheet
    ''' or an invalid row or column, ends quietly without a message.
    ''' </summary>
    Private Sub JumpToCell(row As FormulaAuditIssueRow)
        If row Is Nothing OrElse _excelApp Is Nothing Then Return
        Try
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Try
                ws = TryGetWorksheet(row)
            Catch
                ws = Nothing
            End Try
            If ws Is Nothing Then Return

            Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                cell = TryCast(ws.Cells(row.Row, row.Column), Microsoft.Office.Interop.Excel.Range)
            Catch
                cell = Nothing
            End Try
            If cell Is Nothing Then Return

            Try
                ws.Activate()
                cell.Select()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the previous marks before the lookup, so they are gone even when the new cell then
    ''' cannot be found.
    ''' </summary>
    Private Sub MarkIssueCell(row As FormulaAuditIssueRow)
        If row Is Nothing OrElse _excelApp Is Nothing Then Return
        ClearLastMarks()
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = TryGetWorksheet(row)
        Catch
            ws = Nothing
        End Try
        If ws Is Nothing Then Return

        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            cell = TryCast(ws.Cells(row.Row, row.Column), Microsoft.Office.Interop.Excel.Range)
        Catch
            cell = Nothing
        End Try
        If cell Is Nothing Then Return
        MarkCell(cell)
    End Sub

    ''' <summary>
    ''' Records the cell's location and original fill, then paints it in the highlight colour. The
    ''' original Color is read only when ColorIndex is not xlColorIndexNone, so an unfilled cell
    ''' later goes back to no fill rather than to solid white. If painting fails, ClearLastMarks
    ''' finds no highlight there and leaves the cell alone.
    ''' </summary>
    Private Sub MarkCell(cell As Microsoft.Office.Interop.Excel.Range)
        If cell Is Nothing Then Return
        Try
            Dim workbookName As String = ""
            Dim worksheetName As String = ""
            Dim addr As String = ""
            Dim rowIdx As Integer = 0
            Dim colIdx As Integer = 0
            Try
                ' A worksheet's Parent is its workbook. The record keeps only names and numbers,
                ' which TryGetRange uses to find the cell again later.
                workbookName = If(TryCast(cell.Worksheet?.Parent, Microsoft.Office.Interop.Excel.Workbook)?.Name, "")
                worksheetName = If(cell.Worksheet?.Name, "")
                ' Address(False, False) gives a relative address such as C7, which Range() on the
                ' same sheet accepts again in TryGetRange.
                addr = cell.Address(False, False)
                rowIdx = cell.Row
                colIdx = cell.Column
            Catch
            End Try

            Dim origColorIndex As Integer? = Nothing
            Dim origColorOle As Integer? = Nothing
            Try
                Dim rawIdx As Object = cell.Interior.ColorIndex
                If rawIdx IsNot Nothing Then
                    Dim iv As Integer = CInt(rawIdx)
                    origColorIndex = iv
                    If iv <> Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                        Try
                            origColorOle = CInt(cell.Interior.Color)
                        Catch
                            origColorOle = Nothing
                        End Try
                    End If
                End If
            Catch
            End Try

            _lastMarkedCells.Add(New MarkedCellInfo() With {
                .WorkbookName = workbookName,
                .WorksheetName = worksheetName,
                .RangeAddress = addr,
                .Row = rowIdx,
                .Column = colIdx,
                .OriginalColorIndex = origColorIndex,
                .OriginalColorOle = origColorOle,
                .BorderStates = Nothing
            })
            cell.Interior.Color = MarkColorOle
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The borders that rng.Borders.Color recolours: the four edges and the inside lines.
    ''' </summary>
    Private Shared Function GetTrackedBorderIndexes() As Microsoft.Office.Interop.Excel.XlBordersIndex()
        Return {
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft,
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop,
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom,
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight,
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical,
            Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal
        }
    End Function

    ''' <summary>
    ''' Applies to a traced range the same save-then-paint pattern MarkCell uses for fill. It
    ''' records line style, weight, ColorIndex and Color for each of the six tracked border
    ''' positions, then recolours them in the dialog's section green. Values that cannot be read
    ''' stay Nothing, and RestoreBorderStates treats them as defaults. Row and Column come from the
    ''' range's top-left cell.
    ''' </summary>
    Private Sub MarkBorder(rng As Microsoft.Office.Interop.Excel.Range)
        If rng Is Nothing Then Return
        Try
            Dim workbookName As String = ""
            Dim worksheetName As String = ""
            Dim addr As String = ""
            Dim rowIdx As Integer = 0
            Dim colIdx As Integer = 0
            Try
                workbookName = If(TryCast(rng.Worksheet?.Parent, Microsoft.Office.Interop.Excel.Workbook)?.Name, "")
                worksheetName = If(rng.Worksheet?.Name, "")
                addr = rng.Address(False, False)
                rowIdx = rng.Row
                colIdx = rng.Column
            Catch
            End Try

            Dim borderStates As New List(Of MarkedBorderState)()
            For Each bi In GetTrackedBorderIndexes()
                Dim st As New MarkedBorderState() With {
                    .BorderIndex = CInt(bi)
                }
                Try
                    Dim border As Microsoft.Office.Interop.Excel.Border = rng.Borders(bi)
                    If border IsNot Nothing Then
                        Try
                            Dim co As Object = border.ColorIndex
                            If co IsNot Nothing Then st.OriginalColorIndex = CInt(co)
                        Catch
                        End Try
                        Try
                            Dim colOle As Object = border.Color
                            If colOle IsNot Nothing Then st.OriginalColorOle = CInt(colOle)
                        Catch
                        End Try
                        Try
                            Dim ls As Object = border.LineStyle
                            If ls IsNot Nothing Then st.OriginalLineStyle = CInt(ls)
                        Catch
                        End Try
                        Try
                            Dim wt As Object = border.Weight
                            If wt IsNot Nothing Then st.OriginalWeight = CInt(wt)
                        Catch
                        End Try
                    End If
                Catch
                End Try
                borderStates.Add(st)
            Next

            ' Leaving the fill fields Nothing and filling BorderStates is what sends
            ' ClearLastMarks down its border-restoring branch.
            _lastMarkedCells.Add(New MarkedCellInfo() With {
                .WorkbookName = workbookName,
                .WorksheetName = worksheetName,
                .RangeAddress = addr,
                .Row = rowIdx,
                .Column = colIdx,
                .OriginalColorIndex = Nothing,
                .OriginalColorOle = Nothing,
                .BorderStates = borderStates
            })

            Try
                rng.Borders.Color = ColorTranslator.ToOle(Color.FromArgb(33, 115, 70))
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Undoes every recorded mark and then empties the record list, including records that could
    ''' not be restored. It loops over a copy of the list. Without an Excel instance it drops the
    ''' records without touching any cell.
    ''' </summary>
    Private Sub ClearLastMarks()
        If _excelApp Is Nothing Then
            _lastMarkedCells.Clear()
            Return
        End If
        If _lastMarkedCells.Count = 0 Then Return
        Dim toClear As New List(Of MarkedCellInfo)(_lastMarkedCells)
        For Each info In toClear
            Try
                If info Is Nothing Then Continue For
                If String.IsNullOrWhiteSpace(info.WorksheetName) Then Continue For
                ' Records whose location could not be read at mark time are skipped, not guessed
                ' at.
                If info.Row <= 0 OrElse info.Column <= 0 Then Continue For

                Dim rng As Microsoft.Office.Interop.Excel.Range = TryGetRange(info)
                If rng Is Nothing Then Continue For

                If info.BorderStates IsNot Nothing AndAlso info.BorderStates.Count > 0 Then
                    RestoreBorderStates(rng, info.BorderStates)
                Else
                    Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
                    Try
                        cell = TryCast(rng.Cells(1, 1), Microsoft.Office.Interop.Excel.Range)
                    Catch
                        cell = Nothing
                    End Try
                    If cell IsNot Nothing Then
                        Try
                            Dim cur = CInt(cell.Interior.Color)
                            ' A cell is restored only if it still shows the highlight, so a fill
                            ' the user applied since marking is kept. An original of no fill is
                            ' restored through ColorIndex and an original colour through Color. If
                            ' the original could not be read, the cell goes back to no fill.
                            If cur = MarkColorOle Then
                                If info.OriginalColorIndex.HasValue AndAlso info.OriginalColorIndex.Value = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                                    cell.Interior.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone
                                ElseIf info.OriginalColorOle.HasValue Then
                                    cell.Interior.Color = info.OriginalColorOle.Value
                                Else
                                    cell.Interior.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        _lastMarkedCells.Clear()
    End Sub

    ''' <summary>
    ''' Puts back each saved border, using no line when the line style is unknown. Automatic and
    ''' none colour indexes are restored as indexes; any other colour prefers the exact OLE value
    ''' over the palette index. A border with nothing recorded gets automatic colour.
    ''' </summary>
    Private Sub RestoreBorderStates(rng As Microsoft.Office.Interop.Excel.Range, states As List(Of MarkedBorderState))
        If rng Is Nothing OrElse states Is Nothing OrElse states.Count = 0 Then Return
        For Each s In states
            If s Is Nothing Then Continue For
            Try
                Dim border As Microsoft.Office.Interop.Excel.Border = rng.Borders(CType(s.BorderIndex, Microsoft.Office.Interop.Excel.XlBordersIndex))
                If border Is Nothing Then Continue For
                If s.OriginalLineStyle.HasValue Then
                    border.LineStyle = s.OriginalLineStyle.Value
                Else
                    border.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
                End If
                If s.OriginalWeight.HasValue Then border.Weight = s.OriginalWeight.Value
                If s.OriginalColorIndex.HasValue Then
                    If s.OriginalColorIndex.Value = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic OrElse s.OriginalColorIndex.Value = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                        border.ColorIndex = s.OriginalColorIndex.Value
                    ElseIf s.OriginalColorOle.HasValue Then
                        border.Color = s.OriginalColorOle.Value
                    Else
                        border.ColorIndex = s.OriginalColorIndex.Value
                    End If
                ElseIf s.OriginalColorOle.HasValue Then
                    border.Color = s.OriginalColorOle.Value
                Else
                    Try
                        border.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexAutomatic
                    Catch
                    End Try
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A record of a single mark. For a fill mark the original colour fields are set and
    ''' BorderStates is Nothing; for a border mark BorderStates is filled.
    ''' </summary>
    Private Class MarkedCellInfo
        Public Property WorkbookName As String
        Public Property WorksheetName As String
        Public Property RangeAddress As String
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property OriginalColorIndex As Integer?
        Public Property OriginalColorOle As Integer?
        Public Property BorderStates As List(Of MarkedBorderState)
    End Class

    ''' <summary>
    ''' Saved formatting for one border position. BorderIndex holds an XlBordersIndex value, and
    ''' each Nothing means that value could not be read.
    ''' </summary>
    Private Class MarkedBorderState
        Public Property BorderIndex As Integer
        Public Property OriginalColorIndex As Integer?
        Public Property OriginalColorOle As Integer?
        Public Property OriginalLineStyle As Integer?
        Public Property OriginalWeight As Integer?
    End Class

    ''' <summary>
    ''' Returns the issue bound to the first selected grid row. It returns Nothing when no row is
    ''' selected or the lookup throws.
    ''' </summary>
    Private Function GetSelectedIssue() As FormulaAuditIssueRow
        Try
            If dataGridView Is Nothing OrElse dataGridView.SelectedRows.Count = 0 Then Return Nothing
            Return TryCast(dataGridView.SelectedRows(0).DataBoundItem, FormulaAuditIssueRow)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub ContextMenu_JumpToCell(sender As Object, e As EventArgs)
        Dim issue As FormulaAuditIssueRow = GetSelectedIssue()
        If issue Is Nothing Then Return
        JumpToCell(issue)
    End Sub

    Private Sub ContextMenu_ShowPrecedents(sender As Object, e As EventArgs)
        Dim issue As FormulaAuditIssueRow = GetSelectedIssue()
        If issue Is Nothing Then Return
        ShowTrace(issue, True)
    End Sub

    Private Sub ContextMenu_ShowDependents(sender As Object, e As EventArgs)
        Dim issue As FormulaAuditIssueRow = GetSelectedIssue()
        If issue Is Nothing Then Return
        ShowTrace(issue, False)
    End Sub

    Private Sub ContextMenu_ClearMarks(sender As Object, e As EventArgs)
        ClearLastMarks()
    End Sub

    ''' <summary>
    ''' Selects and highlights a formula's links, using DirectPrecedents for the cells it reads or
    ''' Dependents for the cells that rely on it. When Excel finds none the property throws; the
    ''' error is caught and reported as nothing to trace. Old marks are cleared only once a range is
    ''' found, then the issue cell gets a fill mark and the traced range a border mark.
    ''' </summary>
    Private Sub ShowTrace(it As FormulaAuditIssueRow, showPrecedents As Boolean)
        If it Is Nothing OrElse _excelApp Is Nothing Then Return
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = TryGetWorksheet(it)
        Catch
            ws = Nothing
        End Try

        If ws Is Nothing Then Return

        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            cell = TryCast(ws.Cells(it.Row, it.Column), Microsoft.Office.Interop.Excel.Range)
        Catch
            cell = Nothing
        End Try
        If cell Is Nothing Then Return

        Try
            Dim rng As Microsoft.Office.Interop.Excel.Range = Nothing
            Try
                If showPrecedents Then
                    rng = cell.DirectPrecedents
                Else
                    rng = cell.Dependents
                End If
            Catch
                rng = Nothing
            End Try

            If rng Is Nothing Then
                MessageBox.Show("未找到可追溯的引用范围。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Try
                ws.Activate()
            Catch ex As Exception
            End Try
            Try
                rng.Select()
            Catch ex As Exception
            End Try

            ClearLastMarks()
            MarkCell(cell)
            MarkBorder(rng)
        Catch ex As Exception
            MessageBox.Show("溯源失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A panel that draws a one-pixel rounded border in BorderColor on top of its normal painting,
    ''' using user painting with double buffering.
    ''' </summary>
    Private Class RoundedPanel
        Inherits Panel

        Public Property BorderColor As Color = Color.FromArgb(220, 220, 220)
        Public Property CornerRadius As Integer = 6

        Public Sub New()
            Me.SetStyle(ControlStyles.UserPaint Or
                        ControlStyles.AllPaintingInWmPaint Or
                        ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Subtracting one from Width and Height keeps the right and bottom strokes inside the
            ' drawable area.
            Dim rect = New Rectangle(0, 0, Me.Width - 1, Me.Height - 1)

            Using path = GetRoundedRectPath(rect, CornerRadius)
                Using pen = New Pen(BorderColor)
                    e.Graphics.DrawPath(pen, path)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds the outline clockwise from the top-left corner out of four quarter arcs, each
        ''' with a diameter of twice the radius; the default radius of 6 gives 12-pixel arcs. A
        ''' radius of zero or less gives a plain rectangle.
        ''' </summary>
        Private Function GetRoundedRectPath(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
            Dim path As New Drawing2D.GraphicsPath()
            Dim diameter As Integer = radius * 2
            If radius <= 0 Then
                path.AddRectangle(rect)
                Return path
            End If
            path.AddArc(rect.X, rect.Y, diameter, diameter, 180, 90)
            path.AddArc(rect.Right - diameter, rect.Y, diameter, diameter, 270, 90)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
            path.AddArc(rect.X, rect.Bottom - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            Return path
        End Function
    End Class

End Class
