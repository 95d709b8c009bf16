' Builds a WinForms dialog, bound to a running Excel instance, for choosing an old (baseline)
' worksheet and a new worksheet, optionally as several position-paired sheets, and hands the
' choice to the caller through public properties and the OnConfirm event. SetExcelApp fills both
' workbook combos from Excel. Picking a workbook loads its sheet names into an editable,
' filterable combo. Workbooks added with the browse button have their sheet names read from the
' file on a worker thread and cached on the combo item. The + and − buttons add or remove aligned
' old/new rows of extra sheet combos inside scrollable strips, and each change recomputes section
' heights and moves the controls below from tops recorded once after construction. On confirm the
' dialog re-reads the sheet lists, validates the selection, copies the checkbox states into
' properties, saves them to a settings file beside the assembly and raises OnConfirm without
' closing itself.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Cost.工作表工具.工作表对比
Imports System.IO

Public Class WorksheetCompareWinFormsDialog

    ''' <summary>
    ''' Set only by SetExcelApp. While it is Nothing, loading workbooks, loading sheets and
    ''' detecting ranges all return early, leaving the combos empty.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application

    ' 旧表补充工作表（动态行）
    Private _oldExtraCombos As New System.Collections.Generic.List(Of System.Windows.Forms.ComboBox)
    ''' <summary>
    ''' Together with the combo list above and the label list below, index i in each list describes
    ''' one extra old-side row. Rows are placed at ExtraRowStep * i inside the old scroll strip, so
    ''' all three lists must stay the same length and in the same order.
    ''' </summary>
    Private _oldExtraRemBtns As New System.Collections.Generic.List(Of System.Windows.Forms.Button)
    Private _oldExtraLabels As New System.Collections.Generic.List(Of System.Windows.Forms.Label)
    ' 新表补充工作表（动态行）
    Private _newExtraCombos As New System.Collections.Generic.List(Of System.Windows.Forms.ComboBox)
    ''' <summary>
    ''' Index i here is paired with index i on the old side, because AddSheetPairRow and
    ''' RemoveSheetPairRow always add or remove rows on both sides together.
    ''' </summary>
    Private _newExtraRemBtns As New System.Collections.Generic.List(Of System.Windows.Forms.Button)
    Private _newExtraLabels As New System.Collections.Generic.List(Of System.Windows.Forms.Label)
    ' 补充工作表区域起始 Y（后续选项面板紧随其后）
    Private _afterSheetsTop As Integer = 0
    ''' <summary>
    ''' The 92 is only a starting value. InitializeUI replaces it with the taller of the two section
    ''' heights, and the add and remove routines compare each new maximum height against it to get
    ''' the amount by which controls below must move.
    ''' </summary>
    Private _sheetsAreaHeight As Integer = 92 ' 单行时的高度
    ''' <summary>
    ''' Holds the full, unfiltered sheet list of the selected old workbook. Filtering rebuilds combo
    ''' items from it, and typed text is matched against it case-insensitively when the selection is
    ''' read. LoadSheetsForCombo clears and refills this same list instance, so lambdas that
    ''' captured it always see the current sheets.
    ''' </summary>
    Private _allOldSheets As New System.Collections.Generic.List(Of WorksheetCompareSheetItem)
    Private _allNewSheets As New System.Collections.Generic.List(Of WorksheetCompareSheetItem)
    ''' <summary>
    ''' Raised while the code itself changes combo Items or Text, so that the TextChanged and
    ''' DropDown handlers do not start a nested filter pass in response.
    ''' </summary>
    Private _suppressSheetFilter As Boolean = False

    ''' <summary>Fired when the user clicks "开始对比" — caller retrieves options, workbook, and sheet.</summary>
    Public Event OnConfirm As EventHandler

    ' ============================================================
    '  Public properties — result of dialog interaction
    ' ============================================================

    Public Property OldWorkbookFullName As String = ""
    Public Property OldSheetName As String = ""
    Public Property NewWorkbookFullName As String = ""
    Public Property NewSheetName As String = ""
    ''' <summary>
    ''' Filled only on the batch path of the compare click. Each tuple holds the workbook full name
    ''' and a sheet name, and entry i pairs with entry i of NewSheetSelections. Both lists are
    ''' cleared at the start of every click, so they stay empty after a single-pair confirm, and the
    ''' caller can tell the two modes apart this way.
    ''' </summary>
    Public ReadOnly Property OldSheetSelections As New List(Of Tuple(Of String, String))
    Public ReadOnly Property NewSheetSelections As New List(Of Tuple(Of String, String))

    ''' <summary>
    ''' Width of every sheet combo, including the extra rows. The x position of each remove or +
    ''' button is derived from it as 68 or 70 plus this width plus 4.
    ''' </summary>
    Private _sheetCboW As Integer = 310
    ''' <summary>
    ''' Ends InitializeUI at 234 (196 + 38) with the base layout. It then grows or shrinks by each
    ''' sheet-area shift, and is used for the font-scale calculation.
    ''' </summary>
    Private _totalContentHeight As Integer = 0
    ''' <summary>
    ''' Height needed to show the compare button just under the sheet area with nothing else
    ''' visible: _afterSheetsTop + 6 for the gap + 30 for the button + 8 for the margin, which is
    ''' 232 with the base layout.
    ''' </summary>
    Private _compactContentHeight As Integer = 0
    ''' <summary>
    ''' Remembers the output-to-new-sheet choice made in content mode while price mode unchecks and
    ''' disables that checkbox, so that it can be restored when switching back and saved meanwhile.
    ''' </summary>
    Private _contentCompareOutputToNewSheet As Boolean = True
    Private Const BaseDialogClientWidth As Integer = 860
    Private Const CompactDialogMinimumClientHeight As Integer = 160
    ''' <summary>
    ''' Five extra rows (5 × 26 = 130) still fit inside this height. With six rows the content is
    ''' 156, so the strip stays at 140 and scrolls instead of pushing the layout further down.
    ''' </summary>
    Private Const MaxExtraScrollHeight As Integer = 140
    ''' <summary>
    ''' Vertical pitch of extra rows. It matches the 26-pixel height of the remove button, so
    ''' consecutive rows touch without overlapping.
    ''' </summary>
    Private Const ExtraRowStep As Integer = 26
    Private Const ExternalWorkbookReadTimeoutMs As Integer = 20000
    ''' <summary>
    ''' Height of an old or new section with no extra rows. Every layout delta is measured from this
    ''' value, for example 214 − 136 = 78 for three extra rows.
    ''' </summary>
    Private Const BaseSheetSectionHeight As Integer = 136
    ''' <summary>
    ''' Y position of the extra-row scroll strip inside a section, just under the main sheet combo
    ''' at y 71.
    ''' </summary>
    Private Const ExtraSheetScrollTop As Integer = 104
    ''' <summary>
    ''' Section children whose recorded top is at or below this y are treated as range controls and
    ''' are moved under the scroll strip. Controls above it keep their recorded top.
    ''' </summary>
    Private Const RangeControlsBaseTop As Integer = 92
    Private Const RangeControlsTopPadding As Integer = 8
    ''' <summary>
    ''' Original Top of every descendant control, captured once. All re-layouts are computed from
    ''' these base values rather than added to the current positions, so repeated adds and removes
    ''' cannot drift.
    ''' </summary>
    Private ReadOnly _baseTopByControl As New Dictionary(Of Control, Integer)
    ''' <summary>
    ''' Copy of _afterSheetsTop as it was at construction (188 with the base layout). Form-level
    ''' controls whose recorded top is at or below it belong to the area after the sheets.
    ''' </summary>
    Private _baseAfterSheetsTop As Integer = 0

    ''' <summary>
    ''' These defaults apply only until the first confirm. Each confirm overwrites all of them from
    ''' the checkboxes or with fixed values.
    ''' </summary>
    Public Property HighlightInPlace As Boolean = True
    Public Property OutputToNewSheet As Boolean = True
    Public Property IgnoreTrimSpaces As Boolean = True
    Public Property IgnoreCase As Boolean = True
    Public Property IgnoreNumPrecision As Boolean = True
    Public Property IgnoreEmptyRows As Boolean = True
    Public Property SmartStructureCompare As Boolean = True
    Public Property DeleteEmptyColumnsBeforeCompare As Boolean = False
    Public Property UnmergeMergedRowsBeforeCompare As Boolean = True
    ''' <summary>
    ''' The compare click always sets this to ContentCompare before validating, so the price-mode
    ''' branches in the checks never apply after a confirm.
    ''' </summary>
    Public Property CompareMode As WorksheetCompareMode = WorksheetCompareMode.ContentCompare
    ''' <summary>
    ''' Every column and range property, from here through NewHeaderRow, is reset to 0 on each
    ''' confirm, so values from an earlier use of the dialog never carry over.
    ''' </summary>
    Public Property KeyColumnIndex As Integer = 0
    Public Property OldPriceColumnIndex As Integer = 0
    Public Property NewPriceColumnIndex As Integer = 0
    Public Property OldStartCol As Integer = 0
    Public Property OldEndCol As Integer = 0
    Public Property OldHeaderRow As Integer = 0
    Public Property NewStartCol As Integer = 0
    Public Property NewEndCol As Integer = 0
    Public Property NewHeaderRow As Integer = 0

    ''' <summary>
    ''' Controls must exist before LoadSettings writes into them, so InitializeUI runs first. No
    ''' workbooks are listed until SetExcelApp is called.
    ''' </summary>
    Public Sub New()
        InitializeUI()
        WinFormsDialogHelper.EnableTransparentTextBackgrounds(Me)
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Replaces the Excel instance and relists its workbooks. The current workbook and sheet
    ''' selections on both sides are discarded.
    ''' </summary>
    Public Sub SetExcelApp(ByVal app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        LoadWorkbooks()
    End Sub

    ''' <summary>
    ''' Lays out the dialog top to bottom with a running y value (sheetRowTop, then checkY). Because
    ''' the options, match and usage panels are all hidden, everything after the sheet sections
    ''' effectively collapses to the compare button, placed just below them.
    ''' </summary>
    Private Sub InitializeUI()
        Dim excelGreen As Color = Color.FromArgb(33, 115, 70)
        Dim textSub As Color = Color.FromArgb(96, 96, 96)
        Dim sideMargin As Integer = 16
        Dim rowGap As Integer = 12

        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "工作表对比", New Size(BaseDialogClientWidth, CompactDialogMinimumClientHeight), New Size(760, CompactDialogMinimumClientHeight), Size.Empty, True, True)
        Me.MinimizeBox = True
        Dim clientWidth As Integer = BaseDialogClientWidth
        Me.ClientSize = New Size(clientWidth, 100)

        ' With the 860-pixel base width and 16-pixel side margins this gives 828, and each of the
        ' two sections below is (828 − 12) \ 2 = 408 wide.
        Dim contentWidth As Integer = clientWidth - sideMargin * 2

        ' Shared sizing for sheet combo control groups; ensure all elements fit within the column section.
        Dim sectionW As Integer = (contentWidth - 12) \ 2
        ' This first value (408 − 86 − 72 = 250) is replaced by the sum-based calculation on the
        ' next statement.
        Dim sheetComboW As Integer = sectionW - 86 - 72
        Dim sheetRowTop As Integer = 12
        Dim sheetLabelWidth As Integer = 70
        Dim sheetComboToButtonGap As Integer = 12
        Dim sheetButtonGap As Integer = 4
        Dim workbookActionSize As New Size(30, 26)
        Dim refreshButtonSize As New Size(30, 26)
        Dim sheetAddButtonSize As New Size(28, 26)

        ' Leave room for the label and the buttons to the right of each combo
        sheetComboW = Math.Max(160, sectionW - sheetLabelWidth - sheetComboToButtonGap - workbookActionSize.Width - sheetButtonGap - refreshButtonSize.Width - sheetButtonGap)
        ' Worked widths: the workbook combo is 408 − 70 − 12 − 30 − 4 − 30 − 4 = 258, so browse
        ' sits at x 332 and refresh at x 366, ending at 396. The sheet combo is 408 − 70 − 12 − 28
        ' − 4 = 294, so the + button sits at x 368 and also ends at 396. Both rows therefore fit
        ' inside the 408-wide section.
        _sheetCboW = Math.Max(160, sectionW - sheetLabelWidth - sheetComboToButtonGap - sheetAddButtonSize.Width - sheetButtonGap)

        Dim intro As New Label() With {
            .Text = "选择旧表（基准）和新表（修改后），对比两表差异。",
            .Location = New Point(sideMargin, sheetRowTop),
            .Size = New Size(contentWidth, 20),
            .ForeColor = textSub
        }
        Me.Controls.Add(intro)

        ' Moves past the 20-pixel intro line, so both sections start at y 40.
        sheetRowTop += 28

        ' -- LEFT COLUMN --
        Dim leftColX As Integer = sideMargin
        Dim leftColY As Integer = sheetRowTop
        ' Both sections are created with BaseSheetSectionHeight. Their heights later change only
        ' when extra rows are added or removed.
        _sectionOld = WinFormsDialogHelper.CreateFeatureSectionPanel(leftColX, leftColY, sectionW, BaseSheetSectionHeight, excelGreen)
        Dim sectionOld As Panel = _sectionOld
        WinFormsDialogHelper.AddSectionTitle(sectionOld, "1. 旧表（基准）")

        Dim lblOldWb As New Label() With {
            .Text = "工作簿:",
            .Location = New Point(12, 42),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        cboOldWorkbook = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        cboOldWorkbook.Location = New Point(70, 37)
        cboOldWorkbook.Size = New Size(sheetComboW, 24)
        AddHandler cboOldWorkbook.SelectedIndexChanged, AddressOf cboOldWorkbook_SelectedIndexChanged

        ' File-open button to the right of the workbook combobox, refresh button after it.
        Dim browseBtnSize As New Size(workbookActionSize.Width, workbookActionSize.Height)
        btnBrowseOld = CreateCompactIconButton("...", New Point(70 + sheetComboW + 4, 36), browseBtnSize, 8!)
        ' The lambda binds the old-side combos and the old sheet list, so the shared browse
        ' routine adds to both workbook combos but selects the new entry only on this side.
        AddHandler btnBrowseOld.Click, Sub(s2, e2) BrowseAndAddWorkbook(cboOldWorkbook, cboOldSheet, _allOldSheets)

        btnRefreshOld = CreateCompactIconButton("R", New Point(70 + sheetComboW + 4 + 34, 36), refreshButtonSize, 8!)
        ' A non-silent refresh, so a missing or unreadable external file produces a message here.
        ' The compare button refreshes silently instead.
        AddHandler btnRefreshOld.Click, Sub(s2, e2) RefreshWorkbookSheets(True)

        Dim lblOldSheetLbl As New Label() With {
            .Text = "工作表:",
            .Location = New Point(12, 76),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        _sheetCboW = Math.Max(160, sectionW - sheetLabelWidth - sheetComboToButtonGap - sheetAddButtonSize.Width - sheetButtonGap)
        ' DropDown style, unlike the workbook combo, makes the text editable, which the
        ' type-to-filter handlers depend on.
        cboOldSheet = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDown)
        cboOldSheet.Location = New Point(70, 71)
        cboOldSheet.Size = New Size(_sheetCboW, 24)
        AddHandler cboOldSheet.SelectedIndexChanged, AddressOf cboOldSheet_SelectedIndexChanged
        AddHandler cboOldSheet.TextChanged, Sub(s2, e2) FilterSheetCombo(cboOldSheet, _allOldSheets)
        ' Opening the list restores every sheet, so a list narrowed by typing does not stay
        ' narrowed once the user opens it.
        AddHandler cboOldSheet.DropDown, Sub(s2, e2) ResetSheetComboAll(cboOldSheet, _allOldSheets)
        _btnAddOldSheet = CreateCompactIconButton("+", New Point(70 + _sheetCboW + sheetButtonGap, 71), sheetAddButtonSize, 9!)
        ' Either side's + button adds one row to both sides at once.
        AddHandler _btnAddOldSheet.Click, Sub(s2, e2) AddSheetPairRow()

        ' Keep old sheet range controls hidden to avoid cluttering old/new selection UI.
        Dim lblOldRange As New Label() With {
            .Text = "列范围:",
            .Location = New Point(12, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        ' The range text boxes are hidden but still exist. Their recorded top of 92 places them in
        ' the range group that RestoreSheetSectionLayout moves below the extra-row strip.
        txtOldStartCol = New TextBox() With {
            .Location = New Point(62, 92),
            .Size = New Size(36, 22),
            .MaxLength = 3,
            .CharacterCasing = CharacterCasing.Upper
        }
        Dim lblOldTo As New Label() With {
            .Text = "到",
            .Location = New Point(102, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        txtOldEndCol = New TextBox() With {
            .Location = New Point(118, 92),
            .Size = New Size(36, 22),
            .MaxLength = 3,
            .CharacterCasing = CharacterCasing.Upper
        }
        Dim lblOldHeaderRow As New Label() With {
            .Text = "清单起始行:",
            .Location = New Point(158, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        txtOldHeaderRow = New TextBox() With {
            .Location = New Point(232, 92),
            .Size = New Size(40, 22),
            .MaxLength = 5
        }

        lblOldRange.Visible = False
        txtOldStartCol.Visible = False
        lblOldTo.Visible = False
        txtOldEndCol.Visible = False
        lblOldHeaderRow.Visible = False
        txtOldHeaderRow.Visible = False

        ' These handlers are attached before chkSameRange is created. The null check keeps text
        ' changes made during construction from dereferencing it.
        AddHandler txtOldStartCol.TextChanged, Sub(s2, e2) If chkSameRange IsNot Nothing AndAlso chkSameRange.Checked Then SyncRangeToNew()
        AddHandler txtOldEndCol.TextChanged, Sub(s2, e2) If chkSameRange IsNot Nothing AndAlso chkSameRange.Checked Then SyncRangeToNew()
        AddHandler txtOldHeaderRow.TextChanged, Sub(s2, e2) If chkSameRange IsNot Nothing AndAlso chkSameRange.Checked Then SyncRangeToNew()

        ' Everything is added to the section before CaptureBaseControlTops runs, so each of these
        ' controls gets a recorded base top.
        sectionOld.Controls.AddRange(New Control() {lblOldWb, cboOldWorkbook, btnBrowseOld, btnRefreshOld, lblOldSheetLbl, cboOldSheet, _btnAddOldSheet, lblOldRange, txtOldStartCol, lblOldTo, txtOldEndCol, lblOldHeaderRow, txtOldHeaderRow})
        Me.Controls.Add(sectionOld)

        ' -- RIGHT COLUMN --
        Dim rightColX As Integer = sideMargin + sectionW + 12
        ' Same y as the old section, 12 pixels to the right of it, so the two columns line up and
        ' their heights can be compared directly.
        _sectionNew = WinFormsDialogHelper.CreateFeatureSectionPanel(rightColX, leftColY, sectionW, BaseSheetSectionHeight, excelGreen)
        Dim sectionNew As Panel = _sectionNew
        WinFormsDialogHelper.AddSectionTitle(sectionNew, "2. 新表（修改后）")

        Dim lblNewWb As New Label() With {
            .Text = "工作簿:",
            .Location = New Point(12, 42),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        cboNewWorkbook = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDownList)
        cboNewWorkbook.Location = New Point(70, 37)
        cboNewWorkbook.Size = New Size(sheetComboW, 24)
        AddHandler cboNewWorkbook.SelectedIndexChanged, AddressOf cboNewWorkbook_SelectedIndexChanged

        btnBrowseNew = CreateCompactIconButton("...", New Point(70 + sheetComboW + 4, 36), browseBtnSize, 8!)
        AddHandler btnBrowseNew.Click, Sub(s2, e2) BrowseAndAddWorkbook(cboNewWorkbook, cboNewSheet, _allNewSheets)

        btnRefreshNew = CreateCompactIconButton("R", New Point(70 + sheetComboW + 4 + 34, 36), refreshButtonSize, 8!)
        AddHandler btnRefreshNew.Click, Sub(s2, e2) RefreshWorkbookSheets(False)

        Dim lblNewSheetLbl As New Label() With {
            .Text = "工作表:",
            .Location = New Point(12, 76),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        cboNewSheet = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDown)
        cboNewSheet.Location = New Point(70, 71)
        cboNewSheet.Size = New Size(_sheetCboW, 24)
        AddHandler cboNewSheet.SelectedIndexChanged, AddressOf cboNewSheet_SelectedIndexChanged
        AddHandler cboNewSheet.TextChanged, Sub(s2, e2) FilterSheetCombo(cboNewSheet, _allNewSheets)
        AddHandler cboNewSheet.DropDown, Sub(s2, e2) ResetSheetComboAll(cboNewSheet, _allNewSheets)
        ' Shares the handler with the old side, so either + button adds an aligned pair.
        _btnAddNewSheet = CreateCompactIconButton("+", New Point(70 + _sheetCboW + sheetButtonGap, 71), sheetAddButtonSize, 9!)
        AddHandler _btnAddNewSheet.Click, Sub(s2, e2) AddSheetPairRow()

        ' Keep new sheet range controls hidden to avoid cluttering old/new selection UI.
        Dim lblNewRange As New Label() With {
            .Text = "列范围:",
            .Location = New Point(12, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        txtNewStartCol = New TextBox() With {
            .Location = New Point(62, 92),
            .Size = New Size(36, 22),
            .MaxLength = 3,
            .CharacterCasing = CharacterCasing.Upper
        }
        Dim lblNewTo As New Label() With {
            .Text = "到",
            .Location = New Point(102, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        txtNewEndCol = New TextBox() With {
            .Location = New Point(118, 92),
            .Size = New Size(36, 22),
            .MaxLength = 3,
            .CharacterCasing = CharacterCasing.Upper
        }
        Dim lblNewHeaderRow As New Label() With {
            .Text = "清单起始行:",
            .Location = New Point(158, 95),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        txtNewHeaderRow = New TextBox() With {
            .Location = New Point(232, 92),
            .Size = New Size(40, 22),
            .MaxLength = 5
        }

        lblNewRange.Visible = False
        txtNewStartCol.Visible = False
        lblNewTo.Visible = False
        txtNewEndCol.Visible = False
        lblNewHeaderRow.Visible = False
        txtNewHeaderRow.Visible = False

        sectionNew.Controls.AddRange(New Control() {lblNewWb, cboNewWorkbook, btnBrowseNew, btnRefreshNew, lblNewSheetLbl, cboNewSheet, _btnAddNewSheet, lblNewRange, txtNewStartCol, lblNewTo, txtNewEndCol, lblNewHeaderRow, txtNewHeaderRow})
        Me.Controls.Add(sectionNew)

        ' Taken from the real section heights rather than the constant, so later shift
        ' calculations start from what the panels actually report.
        _sheetsAreaHeight = Math.Max(_sectionOld.Height, _sectionNew.Height)

        ' ---- Same-range checkbox ----
        Dim checkY As Integer = leftColY + _sheetsAreaHeight + 8
        ' Hidden but checked, and LoadSettings checks it again. The new-range boxes therefore stay
        ' disabled and mirror the old-range boxes through SyncRangeToNew.
        chkSameRange = New CheckBox() With {
            .Text = "新表使用相同数据范围设置",
            .Location = New Point(sideMargin, checkY),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(33, 115, 70),
            .Font = New Font("Microsoft YaHei UI", 8.5!),
            .Checked = True
        }
        AddHandler chkSameRange.CheckedChanged, AddressOf chkSameRange_CheckedChanged
        chkSameRange.Visible = False
        Me.Controls.Add(chkSameRange)

        ' With 136-pixel sections, checkY is 40 + 136 + 8 = 184 here. It becomes 188, which is
        ' stored as _afterSheetsTop, and then 196 after the row gap, which is the top used for the
        ' panels below.
        checkY += 4 ' 行间距
        ' 记录补充工作表区域结束位置（后续选项面板起始 Y）
        _afterSheetsTop = checkY
        checkY += rowGap - 4

        ' 初始化范围文本框启用状态
        UpdateNewRangeEnabled()

        ' ---- Panel 3: Compare Settings (checkboxes) ----
        Dim halfW As Integer = contentWidth \ 2

        ' All three following panels start at the same checkY. They can share it because each one
        ' is hidden, and PositionCompareButton only measures visible ones.
        Dim optionsPanel As Panel = WinFormsDialogHelper.CreateFeatureSectionPanel(sideMargin, checkY, contentWidth, 188, excelGreen)
        _sectionOptions = optionsPanel
        WinFormsDialogHelper.AddSectionTitle(optionsPanel, "3. 对比设置")
        rdoContentCompare = WinFormsDialogHelper.CreateRadioButton("内容对比", 12, 30, True)
        rdoPriceCompare = WinFormsDialogHelper.CreateRadioButton("价格对比", 110, 30, False)
        rdoContentCompare.AutoSize = True
        rdoPriceCompare.AutoSize = True
        ' Both mode radios are hidden. LoadSettings and ApplyHiddenCompareSettingsDefaults keep
        ' content mode checked, so price mode cannot be entered from this UI.
        rdoPriceCompare.Location = New Point(120, 30)
        rdoContentCompare.Visible = False
        rdoPriceCompare.Visible = False
        AddHandler rdoContentCompare.CheckedChanged, AddressOf CompareMode_CheckedChanged
        AddHandler rdoPriceCompare.CheckedChanged, AddressOf CompareMode_CheckedChanged

        chkOutputToNewSheet = WinFormsDialogHelper.CreateCheckBox("输出对比结果到新表", 12, 34, True)
        chkOutputToNewSheet.AutoSize = True
        ' halfW is 828 \ 2 = 414, which places the right column of checkboxes halfway across the
        ' panel.
        chkHighlightInPlace = WinFormsDialogHelper.CreateCheckBox("在新表上高亮差异", halfW, 34, True)
        chkHighlightInPlace.AutoSize = True

        chkIgnoreTrimSpaces = WinFormsDialogHelper.CreateCheckBox("忽略空格", 12, 59, True)
        chkIgnoreTrimSpaces.AutoSize = True
        chkIgnoreCase = WinFormsDialogHelper.CreateCheckBox("忽略大小写", halfW, 59, True)
        chkIgnoreCase.AutoSize = True

        chkIgnoreNumPrecision = WinFormsDialogHelper.CreateCheckBox("忽略数值精度", 12, 84, True)
        chkIgnoreNumPrecision.AutoSize = True
        chkIgnoreEmptyRows = WinFormsDialogHelper.CreateCheckBox("忽略空行", halfW, 84, True)
        chkIgnoreEmptyRows.AutoSize = True

        chkSmartStructureCompare = WinFormsDialogHelper.CreateCheckBox("智能结构对比", 12, 133, True)
        chkSmartStructureCompare.AutoSize = True
        chkDeleteEmptyColumns = WinFormsDialogHelper.CreateCheckBox("对比前删除选区空列", halfW, 133, True)
        chkDeleteEmptyColumns.AutoSize = True
        chkUnmergeBeforeCompare = WinFormsDialogHelper.CreateCheckBox("对比前取消行合并单元格", 12, 158, True)
        chkUnmergeBeforeCompare.AutoSize = True

        ' 隐藏高级比对设置面板，逻辑保留但不显示
        chkSmartStructureCompare.Visible = False
        ' Although hidden, these checkboxes are still read on confirm, so their Checked values
        ' decide the matching properties.
        chkSmartStructureCompare.Checked = True
        chkDeleteEmptyColumns.Visible = False
        chkDeleteEmptyColumns.Checked = False
        chkUnmergeBeforeCompare.Visible = False
        optionsPanel.Controls.AddRange(New Control() {rdoContentCompare, rdoPriceCompare, chkOutputToNewSheet, chkHighlightInPlace, chkIgnoreTrimSpaces, chkIgnoreCase, chkIgnoreNumPrecision, chkIgnoreEmptyRows, chkSmartStructureCompare, chkDeleteEmptyColumns, chkUnmergeBeforeCompare})
        ' Hiding the panel leaves its checkboxes at the values set by
        ' ApplyHiddenCompareSettingsDefaults, which the confirm handler then copies into the
        ' public properties.
        optionsPanel.Visible = False
        Me.Controls.Add(optionsPanel)

        _sectionMatch = WinFormsDialogHelper.CreateFeatureSectionPanel(sideMargin, checkY, contentWidth, 80, excelGreen)
        lblMatchSectionTitle = New Label() With {
            .Text = "4. 主键列 (可选)",
            .Font = New Font("Microsoft YaHei UI", 9!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .BackColor = Color.Transparent,
            .Location = New Point(0, 0),
            .Size = Size.Empty,
            .Visible = False
        }
        ' 在面板上绘制标题文字
        AddHandler _sectionMatch.Paint, Sub(_sender, ev)
                                            ' The title is drawn from the hidden label's text
                                            ' rather than by the label itself, which has an empty
                                            ' size. UpdateCompareModeUI changes that text and
                                            ' invalidates the panel so the new title is drawn.
                                            Dim title As String = If(lblMatchSectionTitle IsNot Nothing, lblMatchSectionTitle.Text, "4. 主键列 (可选)")
                                            Using fnt As New Font("Microsoft YaHei UI", 9!, FontStyle.Bold, GraphicsUnit.Point)
                                                ' The width is clamped at 0 so that a panel narrower
                                                ' than 20 pixels does not produce a negative
                                                ' rectangle.
                                                TextRenderer.DrawText(ev.Graphics, title, fnt, New Rectangle(10, 6, Math.Max(0, _sectionMatch.ClientSize.Width - 20), 22), Color.FromArgb(50, 50, 50), TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
                                            End Using
                                        End Sub
        lblKeyHint = New Label() With {
            .Text = "列号/字母 (如 A):",
            .Location = New Point(12, 42),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        ' Upper-casing matches the letter form that ParseKeyColumn accepts. A plain number is also
        ' accepted there.
        txtKeyColumn = New TextBox() With {.Location = New Point(118, 38), .Size = New Size(64, 24), .MaxLength = 5, .CharacterCasing = CharacterCasing.Upper}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtKeyColumn)
        txtKeyColumn.Text = ""

        lblOldPriceColumn = New Label() With {
            .Text = "旧表价格列:",
            .Location = New Point(12, 42),
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Visible = False
        }
        ' The price column boxes use the same row as the key column box. UpdateCompareModeUI shows
        ' either the key-column controls or these, never both.
        txtOldPriceColumn = New TextBox() With {.Location = New Point(84, 38), .Size = New Size(64, 24), .MaxLength = 5, .CharacterCasing = CharacterCasing.Upper, .Visible = False}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtOldPriceColumn)

        lblNewPriceColumn = New Label() With {
            .Text = "新表价格列:",
            .Location = New Point(180, 42),
            .AutoSize = True,
            .BackColor = Color.Transparent,
            .Visible = False
        }
        txtNewPriceColumn = New TextBox() With {.Location = New Point(252, 38), .Size = New Size(64, 24), .MaxLength = 5, .CharacterCasing = CharacterCasing.Upper, .Visible = False}
        WinFormsDialogHelper.ApplyFeatureTextBoxStyle(txtNewPriceColumn)

        _sectionMatch.Controls.AddRange(New Control() {lblKeyHint, txtKeyColumn, lblOldPriceColumn, txtOldPriceColumn, lblNewPriceColumn, txtNewPriceColumn})
        _sectionMatch.Visible = False

        ' ---- Panel 5: Usage Help ----

        _sectionUsage = WinFormsDialogHelper.CreateFeatureSectionPanel(sideMargin, checkY, contentWidth, 68, excelGreen)
        WinFormsDialogHelper.AddSectionTitle(_sectionUsage, "5. 使用说明")
        Dim usageText As String = "适用场景：投标报价清单与招标清单一致性对比；招标清单与答疑清单对比。" & Environment.NewLine &
            "以旧表为基准，对比新表的新增、删除、修改变化，定位清单行、关键字段、价格或内容差异。"
        Dim lblUsage As New Label() With {
            .Text = usageText,
            .Location = New Point(12, 32),
            .Size = New Size(contentWidth - 24, 30),
            .ForeColor = textSub,
            .BackColor = Color.Transparent,
            .AutoEllipsis = False
        }
        _sectionUsage.Controls.Add(lblUsage)
        _sectionUsage.Visible = False

        btnCompare = WinFormsDialogHelper.CreateFeatureButton("开始对比", True)
        btnCompare.Size = New Size(100, 30)
        ' Provisional position only. PositionCompareButton moves the button under the lowest
        ' visible content whenever layout or size changes.
        btnCompare.Location = New Point(clientWidth - sideMargin - btnCompare.Width, checkY)
        btnCompare.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AddHandler btnCompare.Click, AddressOf btnCompare_Click
        Me.Controls.Add(btnCompare)
        ' 记录对比按钮初始紧凑高度（动态增减时会在此基础上加面板变化量）
        _compactContentHeight = _afterSheetsTop + 6 + btnCompare.Height + 8

        ' Adds room for the button row, so the total is 196 + 38 = 234 with the base layout.
        checkY += 38
        _totalContentHeight = checkY
        ' Capture original Y positions of post-sheet controls so they can be
        ' dynamically repositioned when extra sheet rows are added.
        _baseAfterSheetsTop = _afterSheetsTop
        ' This must run after every control has been added and before any extra row exists, so
        ' that the recorded tops describe the layout with no extra rows, which
        ' RestoreDynamicSheetAreaLayout and RestoreSheetSectionLayout treat as the zero point.
        CaptureBaseControlTops(Me)

        Me.AcceptButton = btnCompare

        ' Sizes the dialog to the compact height and centers it. The ClientSizeChanged handler is
        ' attached only afterwards, while ApplyCompactContentClientHeight already positions the
        ' button itself.
        ApplyAdaptiveLayout(True)
        ApplyCompactContentClientHeight(True)
        AddHandler Me.ClientSizeChanged, AddressOf WorksheetCompareWinFormsDialog_ClientSizeChanged
        ' The scale is derived from the 860-wide base content size and passed bounds of 0.9 and
        ' 1.08. The next call receives font-size limits of 8 and 10.5 points.
        Dim fontScale As Single = WinFormsDialogHelper.GetAdaptiveFontScale(Me, New Size(BaseDialogClientWidth, _totalContentHeight), 0.9!, 1.08!)
        WinFormsDialogHelper.ApplyResponsiveFontScaling(Me, fontScale, 8!, 10.5!)
        ' Applies content-mode visibility and the enabled state of the output checkbox after all
        ' controls exist.
        UpdateCompareModeUI()
    End Sub

    ''' <summary>
    ''' Keeps the compare button right-aligned and the scroll extent current whenever the client
    ''' area is resized.
    ''' </summary>
    Private Sub WorksheetCompareWinFormsDialog_ClientSizeChanged(sender As Object, e As EventArgs)
        PositionCompareButton()
    End Sub

    ''' <summary>
    ''' Takes the bottom of the lowest visible panel, checking usage, then match, then options. With
    ''' all three hidden it falls back to _afterSheetsTop, so 188 gives a button y of 194. The x
    ''' value is the client width − 16 − 100, but never less than 16.
    ''' </summary>
    Private Sub PositionCompareButton()
        If btnCompare Is Nothing Then Return

        Dim outerMargin As Integer = 16
        Dim controlGap As Integer = 8
        Dim containerBottom As Integer = 0

        If _sectionUsage IsNot Nothing AndAlso _sectionUsage.Visible Then
            containerBottom = _sectionUsage.Bottom
        ElseIf _sectionMatch IsNot Nothing AndAlso _sectionMatch.Visible Then
            containerBottom = _sectionMatch.Bottom
        ElseIf _sectionOptions IsNot Nothing AndAlso _sectionOptions.Visible Then
            containerBottom = _sectionOptions.Bottom
        ElseIf _afterSheetsTop > 0 Then
            containerBottom = _afterSheetsTop
        End If

        Dim btnY As Integer = Math.Max(0, containerBottom + 6)
        Dim btnX As Integer = Math.Max(outerMargin, Me.ClientSize.Width - outerMargin - btnCompare.Width)
        btnCompare.Location = New Point(btnX, btnY)

        Dim requiredHeight As Integer = Math.Max(0, btnY + btnCompare.Height + controlGap)
        ' Both dimensions only grow here, because each is maximised with the current
        ' AutoScrollMinSize. A later shrink of the content does not reduce the scroll extent
        ' through this method.
        Me.AutoScrollMinSize = New Size(Math.Max(Me.AutoScrollMinSize.Width, BaseDialogClientWidth), Math.Max(Me.AutoScrollMinSize.Height, requiredHeight))
    End Sub

    ''' <summary>
    ''' Walks the whole control tree depth first. A control already recorded keeps its first top, so
    ''' calling this again would not overwrite base positions.
    ''' </summary>
    Private Sub CaptureBaseControlTops(root As Control)
        If root Is Nothing Then Return
        For Each child As Control In root.Controls
            If Not _baseTopByControl.ContainsKey(child) Then
                _baseTopByControl.Add(child, child.Top)
            End If
            CaptureBaseControlTops(child)
        Next
    End Sub

    ''' <summary>
    ''' Passes the compact height as the preferred size, 760 × 160 as the minimum, and 860 wide by
    ''' the content height as the maximum. The preferred and maximum heights come out equal, because
    ''' both helpers reduce to max(160, compact content height).
    ''' </summary>
    Private Sub ApplyAdaptiveLayout(Optional centerWindow As Boolean = False)
        WinFormsDialogHelper.ApplyAdaptiveDialogBounds(Me, New Size(BaseDialogClientWidth, GetCompactPreferredClientHeight()), New Size(760, CompactDialogMinimumClientHeight), New Size(BaseDialogClientWidth, Math.Max(GetVisibleContentHeight(), GetCompactPreferredClientHeight())), True, 48, 72, centerWindow)
    End Sub

    ''' <summary>
    ''' Always equals GetVisibleContentHeight, since both are the compact content height raised to
    ''' at least 160.
    ''' </summary>
    Private Function GetCompactPreferredClientHeight() As Integer
        Return Math.Max(CompactDialogMinimumClientHeight, GetVisibleContentHeight())
    End Function

    ''' <summary>
    ''' Setting MinimumSize and MaximumSize to the same value pins the button at exactly this size,
    ''' so font scaling or automatic sizing cannot widen it past the layout calculated in
    ''' InitializeUI.
    ''' </summary>
    Private Shared Function CreateCompactIconButton(text As String, location As Point, size As Size, fontSize As Single) As Button
        Dim btn As RoundedButton = WinFormsDialogHelper.CreateFeatureButton(text, False)
        btn.MinimumSize = size
        btn.MaximumSize = size
        btn.Location = location
        btn.Size = size
        btn.Font = New Font("Microsoft YaHei UI", fontSize, FontStyle.Regular, GraphicsUnit.Point)
        btn.Margin = Padding.Empty
        Return btn
    End Function

    Private Function GetVisibleContentHeight() As Integer
        Return Math.Max(GetCompactContentHeight(), CompactDialogMinimumClientHeight)
    End Function

    ''' <summary>
    ''' Returns the larger of the stored compact height and the real section bottoms + 44. Initially
    ''' the sections end at 176, giving 220, so 232 wins. With six extra rows on one side that
    ''' section is 276 high and ends at 316, giving 360.
    ''' </summary>
    Private Function GetCompactContentHeight() As Integer
        If btnCompare Is Nothing Then Return _compactContentHeight
        Dim sheetsBottom As Integer = _afterSheetsTop
        If _sectionOld IsNot Nothing Then sheetsBottom = Math.Max(sheetsBottom, _sectionOld.Bottom)
        If _sectionNew IsNot Nothing Then sheetsBottom = Math.Max(sheetsBottom, _sectionNew.Bottom)
        Return Math.Max(_compactContentHeight, sheetsBottom + 6 + btnCompare.Height + 8)
    End Function

    ''' <summary>
    ''' Recomputes an adaptive client size, widens the scroll extent to at least 860 by the content
    ''' height, optionally resizes the dialog to it, then rebuilds the sheet-area layout and applies
    ''' the compact height, which sets the client size again.
    ''' </summary>
    Private Sub ApplyDynamicContentBounds(Optional preserveCurrentClientSize As Boolean = False)
        Dim adaptiveSize As Size = WinFormsDialogHelper.GetAdaptiveClientSize(Me, New Size(BaseDialogClientWidth, GetCompactPreferredClientHeight()), New Size(760, CompactDialogMinimumClientHeight), 48, 72)
        AutoScroll = True
        Me.AutoScrollMinSize = New Size(Math.Max(adaptiveSize.Width, BaseDialogClientWidth), Math.Max(adaptiveSize.Height, GetVisibleContentHeight()))
        If Not preserveCurrentClientSize Then
            ClientSize = adaptiveSize
        End If
        RestoreDynamicSheetAreaLayout()
        ApplyCompactContentClientHeight(False)
    End Sub

    ''' <summary>
    ''' Sizes the client area to the compact content height, keeping at least 760 of width, and
    ''' makes the scroll extent cover the content.
    ''' </summary>
    Private Sub ApplyCompactContentClientHeight(Optional centerWindow As Boolean = False)
        If btnCompare Is Nothing Then Return
        Dim targetHeight As Integer = Math.Max(CompactDialogMinimumClientHeight, GetCompactContentHeight())
        Dim targetWidth As Integer = Math.Max(ClientSize.Width, 760)
        Dim adaptiveSize As Size = WinFormsDialogHelper.GetAdaptiveClientSize(Me, New Size(targetWidth, targetHeight), New Size(760, CompactDialogMinimumClientHeight), 48, 72)
        AutoScroll = True
        Me.AutoScrollMinSize = New Size(Math.Max(adaptiveSize.Width, BaseDialogClientWidth), Math.Max(adaptiveSize.Height, GetCompactContentHeight()))
        ClientSize = adaptiveSize
        ' Centers the window in the working area that the helper reports, clamping each offset at
        ' 0 so that a dialog larger than the screen is pinned to the top-left corner.
        If centerWindow Then
            Dim workArea As Rectangle = WinFormsDialogHelper.GetDialogWorkingArea(Me)
            Me.Location = New Point(workArea.Left + Math.Max(0, (workArea.Width - Me.Width) \ 2), workArea.Top + Math.Max(0, (workArea.Height - Me.Height) \ 2))
        End If
        PositionCompareButton()
    End Sub

    ''' <summary>
    ''' Rebuilds both sections from base positions, then moves every form-level control recorded at
    ''' or below the base after-sheets top by the growth of the taller section. Three extra rows,
    ''' for example, make a section 214 high, so delta is 78 and a control recorded at 196 moves to
    ''' 274.
    ''' </summary>
    Private Sub RestoreDynamicSheetAreaLayout()
        If _sectionOld Is Nothing OrElse _sectionNew Is Nothing Then Return
        RestoreSheetSectionLayout(_sectionOld, _extraScrollOld, _oldExtraCombos, _oldExtraLabels, _oldExtraRemBtns)
        RestoreSheetSectionLayout(_sectionNew, _extraScrollNew, _newExtraCombos, _newExtraLabels, _newExtraRemBtns)
        Dim delta As Integer = Math.Max(_sectionOld.Height, _sectionNew.Height) - BaseSheetSectionHeight
        For Each ctrl As Control In Me.Controls
            If ctrl IsNot _sectionOld AndAlso ctrl IsNot _sectionNew Then
                Dim baseTop As Integer = 0
                ' The intro label at y 12 is left where it is. Controls created after capture have
                ' no base top and are not moved.
                If _baseTopByControl.TryGetValue(ctrl, baseTop) AndAlso baseTop >= _baseAfterSheetsTop Then
                    ctrl.Top = baseTop + delta
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Section height is 136 + min(26 × rows, 140). Three rows give 214, with a 78-pixel strip and
    ''' no scrolling. Six rows give 276, with a 140-pixel strip whose scroll extent is 156.
    ''' </summary>
    Private Sub RestoreSheetSectionLayout(section As Panel, scrollPanel As Panel, combos As List(Of ComboBox), labels As List(Of Label), remBtns As List(Of Button))
        If section Is Nothing Then Return
        Dim contentHeight As Integer = ExtraRowStep * combos.Count
        Dim visibleHeight As Integer = Math.Min(contentHeight, MaxExtraScrollHeight)
        section.Height = BaseSheetSectionHeight + visibleHeight
        If scrollPanel IsNot Nothing Then
            scrollPanel.Location = New Point(2, ExtraSheetScrollTop)
            scrollPanel.Size = New Size(section.Width - 4, visibleHeight)
            scrollPanel.AutoScroll = True
            scrollPanel.AutoScrollMinSize = New Size(0, contentHeight)
            ' Re-derives every row position from its index, so gaps left by removals or earlier
            ' offsets are closed.
            For i As Integer = 0 To combos.Count - 1
                Dim rowY As Integer = ExtraRowStep * i
                labels(i).Location = New Point(10, rowY + 3)
                combos(i).Location = New Point(68, rowY)
                remBtns(i).Location = New Point(68 + _sheetCboW + 4, rowY)
            Next
        End If
        For Each ctrl As Control In section.Controls
            If ctrl IsNot scrollPanel Then
                Dim baseTop As Integer = 0
                If _baseTopByControl.TryGetValue(ctrl, baseTop) Then
                    ' Range controls are moved below the strip, keeping their offset from 92. With
                    ' a 78-pixel strip a box recorded at 92 moves to 104 + 78 + 8 = 190, and a
                    ' label recorded at 95 moves to 193.
                    If baseTop >= RangeControlsBaseTop Then
                        ctrl.Top = ExtraSheetScrollTop + visibleHeight + RangeControlsTopPadding + (baseTop - RangeControlsBaseTop)
                    Else
                        ctrl.Top = baseTop
                    End If
                End If
            End If
        Next
    End Sub

    ' --- Workbook / sheet loading ---

    Private Sub LoadWorkbooks()
        ' Lists every open workbook that has a non-empty name in both workbook combos, then
        ' preselects the active workbook on both sides. Any COM failure on a workbook skips that
        ' workbook instead of aborting the whole list.
        cboOldWorkbook.Items.Clear()
        cboNewWorkbook.Items.Clear()
        cboOldSheet.Items.Clear()
        cboNewSheet.Items.Clear()
        If _excelApp Is Nothing Then Return

        Dim workbookCount As Integer = 0
        Try
            ' If the Workbooks count cannot be read, the loop runs zero times and the combos stay
            ' empty.
            workbookCount = _excelApp.Workbooks.Count
        Catch
            workbookCount = 0
        End Try

        For i As Integer = 1 To workbookCount
            Dim wb As Excel.Workbook = Nothing
            Try
                wb = _excelApp.Workbooks.Item(i)
            Catch
                wb = Nothing
            End Try
            If wb IsNot Nothing Then
                Dim wbName As String = ""
                Dim wbFullName As String = ""
                Try
                    wbName = If(wb.Name, "")
                    wbFullName = If(wb.FullName, "")
                Catch
                End Try
                If Not String.IsNullOrWhiteSpace(wbName) Then
                    ' The same item instance is added to both combos, so old and new share one
                    ' object for an open workbook. Browsed workbooks instead get a separate item
                    ' per combo.
                    Dim item As New WorksheetCompareWorkbookItem() With {.DisplayName = wbName, .FullName = wbFullName}
                    cboOldWorkbook.Items.Add(item)
                    cboNewWorkbook.Items.Add(item)
                End If
            End If
        Next

        Dim activeName As String = ""
        Try
            If _excelApp.ActiveWorkbook IsNot Nothing Then
                activeName = If(_excelApp.ActiveWorkbook.Name, "")
            End If
        Catch
        End Try

        ' The match is by display name, ignoring case. Setting SelectedIndex raises each combo's
        ' SelectedIndexChanged, which loads the sheets, so both sides start on the same workbook
        ' with its first sheet selected.
        If Not String.IsNullOrWhiteSpace(activeName) Then
            For i As Integer = 0 To cboOldWorkbook.Items.Count - 1
                Dim item = TryCast(cboOldWorkbook.Items(i), WorksheetCompareWorkbookItem)
                If item IsNot Nothing AndAlso String.Equals(item.DisplayName, activeName, StringComparison.OrdinalIgnoreCase) Then
                    cboOldWorkbook.SelectedIndex = i
                    cboNewWorkbook.SelectedIndex = i
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Loads the sheets without keeping the typed text, then reloads the extra-row combos so that
    ''' they offer sheets of the newly chosen workbook.
    ''' </summary>
    Private Sub cboOldWorkbook_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        LoadSheetsForCombo(cboOldWorkbook, cboOldSheet, _allOldSheets, False)
        RefreshExtraCombos(True)
    End Sub

    Private Sub cboNewWorkbook_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        LoadSheetsForCombo(cboNewWorkbook, cboNewSheet, _allNewSheets, False)
        RefreshExtraCombos(False)
    End Sub

    ''' <summary>
    ''' Rebuilds the sheet combo and the matching full list from either the cached names of an
    ''' external item or the live Excel workbook. The filter guard is raised for the whole rebuild
    ''' and lowered again before each return.
    ''' </summary>
    Private Sub LoadSheetsForCombo(cboWorkbook As ComboBox, cboSheet As ComboBox, allSheets As List(Of WorksheetCompareSheetItem), preserveSelection As Boolean)
        _suppressSheetFilter = True
        Dim previousText As String = ""
        If preserveSelection Then
            Try
                previousText = cboSheet.Text
            Catch
                previousText = ""
            End Try
        End If
        ' With the guard raised, clearing the items and text does not trigger filtering.
        cboSheet.Items.Clear()
        If Not preserveSelection Then
            cboSheet.Text = ""
        End If
        allSheets.Clear()

        Dim wbItem = TryCast(cboWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
        If wbItem Is Nothing Then
            _suppressSheetFilter = False
            Return
        End If

        ' External workbooks are never opened in Excel here. Their names come only from the list
        ' read from the file when browsing or refreshing.
        If wbItem.IsExternal AndAlso wbItem.ExternalSheetNames IsNot Nothing Then
            For Each sheetName In wbItem.ExternalSheetNames
                If Not String.IsNullOrWhiteSpace(sheetName) Then
                    Dim item As New WorksheetCompareSheetItem() With {.Name = sheetName}
                    allSheets.Add(item)
                    cboSheet.Items.Add(item)
                End If
            Next
            ' The previous text is matched after trimming and ignoring case. If it matches, that
            ' item is selected. Otherwise the raw text is put back, so a typed name that is
            ' missing from the workbook survives the refresh and is caught later during
            ' validation.
            If preserveSelection AndAlso Not String.IsNullOrWhiteSpace(previousText) Then
                Dim match = allSheets.FirstOrDefault(Function(s) String.Equals(s.Name, previousText.Trim(), StringComparison.OrdinalIgnoreCase))
                If match IsNot Nothing Then
                    cboSheet.SelectedItem = match
                Else
                    cboSheet.Text = previousText
                End If
            ElseIf cboSheet.Items.Count > 0 Then
                ' Without a previous text to keep, the first sheet becomes the selection.
                cboSheet.SelectedIndex = 0
            End If
            _suppressSheetFilter = False
            Return
        End If

        If _excelApp Is Nothing Then
            _suppressSheetFilter = False
            Return
        End If

        ' The open workbook is found by comparing full names case-insensitively. Enumeration
        ' errors are swallowed, which leaves the sheet list empty.
        Dim targetWb As Excel.Workbook = Nothing
        Try
            Dim books As Excel.Workbooks = _excelApp.Workbooks
            For i As Integer = 1 To books.Count
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = books.Item(i)
                Catch
                    wb = Nothing
                End Try
                If wb IsNot Nothing Then
                    Dim wbFullName As String = ""
                    Try
                        wbFullName = If(wb.FullName, "")
                    Catch
                        wbFullName = ""
                    End Try
                    If String.Equals(wbFullName, wbItem.FullName, StringComparison.OrdinalIgnoreCase) Then
                        targetWb = wb
                        Exit For
                    End If
                End If
            Next
        Catch
        End Try

        If targetWb Is Nothing Then
            _suppressSheetFilter = False
            Return
        End If

        Dim sheets As Excel.Sheets = Nothing
        Try
            sheets = targetWb.Worksheets
        Catch
            sheets = Nothing
        End Try
        If sheets Is Nothing Then
            _suppressSheetFilter = False
            Return
        End If

        ' Only items that cast to Worksheet and have a non-blank name are listed, in the
        ' workbook's tab order.
        For i As Integer = 1 To sheets.Count
            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = TryCast(sheets.Item(i), Excel.Worksheet)
            Catch
                ws = Nothing
            End Try
            If ws IsNot Nothing Then
                Dim wsName As String = ""
                Try
                    wsName = If(ws.Name, "")
                Catch
                    wsName = ""
                End Try
                If Not String.IsNullOrWhiteSpace(wsName) Then
                    Dim item As New WorksheetCompareSheetItem() With {.Name = wsName}
                    allSheets.Add(item)
                    cboSheet.Items.Add(item)
                End If
            End If
        Next

        If preserveSelection AndAlso Not String.IsNullOrWhiteSpace(previousText) Then
            Dim match = allSheets.FirstOrDefault(Function(s) String.Equals(s.Name, previousText.Trim(), StringComparison.OrdinalIgnoreCase))
            If match IsNot Nothing Then
                cboSheet.SelectedItem = match
            Else
                cboSheet.Text = previousText
            End If
        ElseIf cboSheet.Items.Count > 0 Then
            cboSheet.SelectedIndex = 0
        End If
        _suppressSheetFilter = False
    End Sub

    ' --- Per-sheet range detection ---

    Private Sub AutoDetectRange(cboWorkbook As ComboBox, cboSheet As ComboBox,
                                txtStartCol As TextBox, txtEndCol As TextBox, txtHeaderRow As TextBox)
        ' Clears the three range boxes, then fills them from the chosen sheet's used cells. If no
        ' workbook or sheet item is selected, or nothing is found, they stay empty.
        If txtStartCol Is Nothing OrElse txtEndCol Is Nothing OrElse txtHeaderRow Is Nothing Then Return

        txtStartCol.Text = ""
        txtEndCol.Text = ""
        txtHeaderRow.Text = ""

        If _excelApp Is Nothing Then Return

        Dim wbItem = TryCast(cboWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
        Dim shItem = TryCast(cboSheet.SelectedItem, WorksheetCompareSheetItem)
        If wbItem Is Nothing OrElse shItem Is Nothing Then Return

        Try
            Dim ws = GetWorksheetByNames(wbItem.FullName, shItem.Name)
            If ws Is Nothing Then Return

            ' Find first and last used columns (non-empty cells = numbers + text)
            Dim firstDataCell As Excel.Range = ws.Cells.Find(
                "*",
                ws.Cells(ws.Rows.Count, ws.Columns.Count),
                Excel.XlFindLookIn.xlValues,
                , Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlNext)
            ' Range.Find wraps around. Starting at the sheet's last cell with xlNext, the search
            ' continues from A1, so the first hit in column order gives the first used column.
            ' Starting at A1 with xlPrevious, it wraps backward to the last used column.
            Dim lastDataCell As Excel.Range = ws.Cells.Find(
                "*",
                ws.Cells(1, 1),
                Excel.XlFindLookIn.xlValues,
                , Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlPrevious)

            ' Find header row (first non-empty row)
            Dim headerCell As Excel.Range = ws.Cells.Find(
                "*",
                ws.Cells(ws.Rows.Count, ws.Columns.Count),
                Excel.XlFindLookIn.xlValues,
                , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)

            ' A by-rows search gives the first non-empty row. For example, data first appearing in
            ' B3 and ending in F20 fills B, F and 3.
            If firstDataCell IsNot Nothing AndAlso lastDataCell IsNot Nothing AndAlso headerCell IsNot Nothing Then
                txtStartCol.Text = ColNumberToLetter(firstDataCell.Column)
                txtEndCol.Text = ColNumberToLetter(lastDataCell.Column)
                txtHeaderRow.Text = headerCell.Row.ToString()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named sheet from the open workbook whose full name matches, ignoring case. It
    ''' returns Nothing when there is no Excel instance, no matching workbook, or no such sheet,
    ''' because Item on a missing name throws and the outer Catch absorbs it.
    ''' </summary>
    Private Function GetWorksheetByNames(wbFullName As String, sheetName As String) As Excel.Worksheet
        If _excelApp Is Nothing Then Return Nothing
        Try
            For i As Integer = 1 To _excelApp.Workbooks.Count
                Dim wb As Excel.Workbook = Nothing
                Try
                    wb = _excelApp.Workbooks.Item(i)
                Catch
                End Try
                If wb IsNot Nothing Then
                    Dim fullName As String = ""
                    Try
                        fullName = If(wb.FullName, "")
                    Catch
                    End Try
                    If String.Equals(fullName, wbFullName, StringComparison.OrdinalIgnoreCase) Then
                        Return TryCast(wb.Worksheets.Item(sheetName), Excel.Worksheet)
                    End If
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Bijective base 26: subtracting 1 before each digit maps 1–26 to A–Z. For 28, col becomes 27,
    ''' 27 Mod 26 = 1 gives B, and 27 \ 26 = 1; then col becomes 0, giving A, so the result is AB.
    ''' For 26 the result is Z. Zero or a negative number gives an empty string.
    ''' </summary>
    Private Shared Function ColNumberToLetter(ByVal col As Integer) As String
        Dim result As String = ""
        While col > 0
            col -= 1
            result = ChrW(Asc("A"c) + col Mod 26) & result
            col \= 26
        End While
        Return result
    End Function

    ''' <summary>
    ''' Refreshes both sheet lists, then takes the batch path when either side has more than one
    ''' resolved sheet, or the single-pair path otherwise. On success it saves the settings and
    ''' raises OnConfirm. Any failed check shows a message and returns with nothing raised.
    ''' </summary>
    Private Sub btnCompare_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Silent refreshes re-read external files and re-enumerate open workbooks while keeping
        ' the typed text, so validation runs against current sheet names without pop-ups.
        RefreshWorkbookSheets(True, True)
        RefreshWorkbookSheets(False, True)

        OldSheetSelections.Clear()
        NewSheetSelections.Clear()
        ' Forced before the checks, so the conditions below that test for price mode always treat
        ' the run as a content comparison.
        CompareMode = WorksheetCompareMode.ContentCompare

        Dim oldSelections = CollectSheetNames(True)
        Dim newSelections = CollectSheetNames(False)

        ' Batch mode is chosen by resolved names, not by visible rows. Extra rows that are empty
        ' or unmatched do not count.
        If oldSelections.Count > 1 OrElse newSelections.Count > 1 Then
            Dim oldWorkbook = TryCast(cboOldWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
            Dim newWorkbook = TryCast(cboNewWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
            If oldWorkbook Is Nothing OrElse newWorkbook Is Nothing Then
                MessageBox.Show(Me, "请选择旧表和新表的工作簿。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Both sides must resolve at least one sheet, even though the batch branch was entered
            ' because one side resolved several.
            If oldSelections.Count = 0 OrElse newSelections.Count = 0 Then
                MessageBox.Show(Me, "请选择要对比的工作表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Sheets are paired by position, so the counts must match. Three old names with two
            ' new names, for example, stops here and reports both counts.
            If oldSelections.Count <> newSelections.Count Then
                MessageBox.Show(Me, $"批量对比要求旧表与新表工作表数量一致（旧表{oldSelections.Count}个，新表{newSelections.Count}个）。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' At least one of the two outputs must be on. Since CompareMode was just forced to
            ' content, this check always applies.
            If CompareMode <> WorksheetCompareMode.PriceCompare AndAlso Not chkOutputToNewSheet.Checked AndAlso Not chkHighlightInPlace.Checked Then
                MessageBox.Show(Me, "请至少选择一种输出方式。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Every old sheet is tagged with the one workbook selected on the old side, and
            ' likewise for the new side. Pair i is OldSheetSelections(i) with
            ' NewSheetSelections(i).
            For Each oldSel In oldSelections
                OldSheetSelections.Add(Tuple.Create(oldWorkbook.FullName, oldSel))
            Next
            For Each newSel In newSelections
                NewSheetSelections.Add(Tuple.Create(newWorkbook.FullName, newSel))
            Next

            OutputToNewSheet = CompareMode <> WorksheetCompareMode.PriceCompare AndAlso chkOutputToNewSheet.Checked
            HighlightInPlace = chkHighlightInPlace.Checked
            IgnoreTrimSpaces = chkIgnoreTrimSpaces.Checked
            IgnoreCase = chkIgnoreCase.Checked
            IgnoreNumPrecision = chkIgnoreNumPrecision.Checked
            IgnoreEmptyRows = chkIgnoreEmptyRows.Checked
            SmartStructureCompare = chkSmartStructureCompare.Checked
            ' Always saved as False, whatever the hidden checkbox holds.
            DeleteEmptyColumnsBeforeCompare = False
            UnmergeMergedRowsBeforeCompare = chkUnmergeBeforeCompare.Checked
            KeyColumnIndex = 0
            OldPriceColumnIndex = 0
            NewPriceColumnIndex = 0
            OldStartCol = 0
            OldEndCol = 0
            OldHeaderRow = 0
            NewStartCol = 0
            NewEndCol = 0
            NewHeaderRow = 0

            ' The settings are written before the event is raised, so they are saved even if the
            ' caller's handler throws.
            SaveSettings()
            RaiseEvent OnConfirm(Me, EventArgs.Empty)
            Return
        End If

        ' Single-pair path: one sheet per side, taken from the main combos only.
        Dim oldWb = TryCast(cboOldWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
        Dim oldSheet = TryCast(cboOldSheet.SelectedItem, WorksheetCompareSheetItem)

        ' When the text was typed rather than picked, the selected item is Nothing, so the trimmed
        ' text is matched against the full list, ignoring case.
        If oldSheet Is Nothing AndAlso Not String.IsNullOrEmpty(cboOldSheet.Text.Trim()) Then
            oldSheet = _allOldSheets.FirstOrDefault(Function(s) String.Equals(s.Name, cboOldSheet.Text.Trim(), StringComparison.OrdinalIgnoreCase))
        End If
        Dim newWb = TryCast(cboNewWorkbook.SelectedItem, WorksheetCompareWorkbookItem)
        Dim newSheet = TryCast(cboNewSheet.SelectedItem, WorksheetCompareSheetItem)

        If newSheet Is Nothing AndAlso Not String.IsNullOrEmpty(cboNewSheet.Text.Trim()) Then
            newSheet = _allNewSheets.FirstOrDefault(Function(s) String.Equals(s.Name, cboNewSheet.Text.Trim(), StringComparison.OrdinalIgnoreCase))
        End If

        If oldWb Is Nothing OrElse oldSheet Is Nothing Then
            MessageBox.Show(Me, "请选择旧表（基准）的工作簿和工作表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If newWb Is Nothing OrElse newSheet Is Nothing Then
            MessageBox.Show(Me, "请选择新表（修改后）的工作簿和工作表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Workbook full names and sheet names are both compared ignoring case, so choosing the
        ' same sheet on both sides is rejected.
        If String.Equals(oldWb.FullName, newWb.FullName, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(oldSheet.Name, newSheet.Name, StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show(Me, "旧表和新表不能是同一个工作表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If CompareMode <> WorksheetCompareMode.PriceCompare AndAlso Not chkOutputToNewSheet.Checked AndAlso Not chkHighlightInPlace.Checked Then
            MessageBox.Show(Me, "请至少选择一种输出方式。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' OldSheetSelections and NewSheetSelections were cleared above and stay empty on this
        ' path.
        OldWorkbookFullName = oldWb.FullName
        OldSheetName = oldSheet.Name
        NewWorkbookFullName = newWb.FullName
        NewSheetName = newSheet.Name
        HighlightInPlace = chkHighlightInPlace.Checked
        OutputToNewSheet = CompareMode <> WorksheetCompareMode.PriceCompare AndAlso chkOutputToNewSheet.Checked
        IgnoreTrimSpaces = chkIgnoreTrimSpaces.Checked
        IgnoreCase = chkIgnoreCase.Checked
        IgnoreNumPrecision = chkIgnoreNumPrecision.Checked
        IgnoreEmptyRows = chkIgnoreEmptyRows.Checked
        SmartStructureCompare = chkSmartStructureCompare.Checked
        DeleteEmptyColumnsBeforeCompare = False
        UnmergeMergedRowsBeforeCompare = chkUnmergeBeforeCompare.Checked
        KeyColumnIndex = 0
        OldPriceColumnIndex = 0
        NewPriceColumnIndex = 0
        OldStartCol = 0
        OldEndCol = 0
        OldHeaderRow = 0
        NewStartCol = 0
        NewEndCol = 0
        NewHeaderRow = 0

        SaveSettings()
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' For an external item, the file is checked to exist, its sheet names are re-read and cached
    ''' on both combos' items. In both cases the sheet combo and the extra rows are then reloaded,
    ''' keeping the typed text. With silent set, failures return without a message.
    ''' </summary>
    Private Sub RefreshWorkbookSheets(ByVal isOld As Boolean, Optional silent As Boolean = False)
        Dim cboWb As ComboBox = If(isOld, cboOldWorkbook, cboNewWorkbook)
        Dim cboSheet As ComboBox = If(isOld, cboOldSheet, cboNewSheet)
        Dim allSheets = If(isOld, _allOldSheets, _allNewSheets)

        Dim wbItem = TryCast(cboWb.SelectedItem, WorksheetCompareWorkbookItem)
        If wbItem Is Nothing Then Return

        If wbItem.IsExternal Then
            Dim filePath As String = wbItem.FullName
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                If Not silent Then MessageBox.Show(Me, "外部工作簿文件不存在，无法刷新工作表列表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim previousCursor = Me.Cursor
            Try
                Me.Cursor = Cursors.WaitCursor
                Dim sheetNames = ReadSheetNamesFromFile(filePath)
                If sheetNames Is Nothing OrElse sheetNames.Count = 0 Then
                    If Not silent Then MessageBox.Show(Me, "无法读取该文件的工作表列表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' The cache is updated before reloading, because LoadSheetsForCombo reads external
                ' names only from the item.
                UpdateExternalSheetNamesCache(filePath, sheetNames)
            Finally
                Me.Cursor = previousCursor
            End Try
        End If

        LoadSheetsForCombo(cboWb, cboSheet, allSheets, True)
        RefreshExtraCombos(isOld)
    End Sub

    ''' <summary>
    ''' Browsing creates separate items for the old and new combos, so every external item with the
    ''' same path, ignoring case, in both combos receives the new list.
    ''' </summary>
    Private Sub UpdateExternalSheetNamesCache(ByVal workbookFullName As String, ByVal sheetNames As List(Of String))
        If String.IsNullOrWhiteSpace(workbookFullName) Then Return
        For Each item In cboOldWorkbook.Items
            Dim wb = TryCast(item, WorksheetCompareWorkbookItem)
            If wb IsNot Nothing AndAlso wb.IsExternal AndAlso String.Equals(wb.FullName, workbookFullName, StringComparison.OrdinalIgnoreCase) Then
                wb.ExternalSheetNames = sheetNames
            End If
        Next
        For Each item In cboNewWorkbook.Items
            Dim wb = TryCast(item, WorksheetCompareWorkbookItem)
            If wb IsNot Nothing AndAlso wb.IsExternal AndAlso String.Equals(wb.FullName, workbookFullName, StringComparison.OrdinalIgnoreCase) Then
                wb.ExternalSheetNames = sheetNames
            End If
        Next
    End Sub

    ' ============================================================
    '  Extra sheet pair (+/-) support  (max 20 rows)
    ' ============================================================

    Private Sub AddSheetPairRow()
        ' The main row plus 19 extra rows makes the 20-sheet limit given in the message.
        Dim maxExtraRows As Integer = Math.Max(_oldExtraCombos.Count, _newExtraCombos.Count)
        If maxExtraRows >= 19 Then
            MessageBox.Show(Me, "最多添加 20 个工作表进行批量对比。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Pads the shorter side before adding the new pair. For example, with 2 old rows and 3 new
        ' rows, old is padded to 3 and then both sides become 4.
        If _oldExtraCombos.Count <> _newExtraCombos.Count Then
            Dim toRowCount As Integer = maxExtraRows
            While _oldExtraCombos.Count < toRowCount
                AddExtraSheetRow(True)
            End While
            While _newExtraCombos.Count < toRowCount
                AddExtraSheetRow(False)
            End While
        End If
        AddExtraSheetRow(True)
        AddExtraSheetRow(False)
    End Sub

    ''' <summary>
    ''' Removes the same index on both sides so the position pairing stays intact.
    ''' </summary>
    Private Sub RemoveSheetPairRow(index As Integer)
        RemoveExtraSheetRow(True, index)
        RemoveExtraSheetRow(False, index)
    End Sub

    ''' <summary>
    ''' Appends one row (label, editable combo, remove button) to the side's scroll strip, creating
    ''' the strip on first use. It grows the strip and section, shifts the controls below, and
    ''' finally re-runs the full layout from base positions.
    ''' </summary>
    Private Sub AddExtraSheetRow(isOld As Boolean)
        Dim _extraCombos = If(isOld, _oldExtraCombos, _newExtraCombos)
        Dim _extraRemBtns = If(isOld, _oldExtraRemBtns, _newExtraRemBtns)
        Dim _extraLabels = If(isOld, _oldExtraLabels, _newExtraLabels)
        Dim section = If(isOld, _sectionOld, _sectionNew)
        Dim _allSheets = If(isOld, _allOldSheets, _allNewSheets)
        Me.SuspendLayout()
        section.SuspendLayout()
        Dim scrollPanel = If(isOld, _extraScrollOld, _extraScrollNew)
        ' The strip is created lazily at y 104, the same value as ExtraSheetScrollTop, with height
        ' 0. The first row's delta then equals the row height.
        If scrollPanel Is Nothing Then
            scrollPanel = New Panel() With {
                .Location = New Point(2, 104),
                .Size = New Size(section.Width - 4, 0),
                .BackColor = Color.White,
                .AutoScroll = True
            }
            section.Controls.Add(scrollPanel)
            If isOld Then
                _extraScrollOld = scrollPanel
            Else
                _extraScrollNew = scrollPanel
            End If
        End If
        scrollPanel.SuspendLayout()
        scrollPanel.AutoScroll = True
        ' The new row's index is the current count, so the rows fill from the top: index 0 at y 0,
        ' index 1 at y 26, and so on.
        Dim comboIndex As Integer = _extraCombos.Count
        Dim rowY As Integer = ExtraRowStep * comboIndex
        ' Label
        Dim lbl As New Label() With {
            .Text = "工作表:",
            .Location = New Point(10, rowY + 3),
            .AutoSize = True,
            .BackColor = Color.Transparent
        }
        ' Combo
        Dim cbo As ComboBox = WinFormsDialogHelper.CreateFeatureDropDown(DockStyle.None, Padding.Empty, ComboBoxStyle.DropDown)
        cbo.Location = New Point(68, rowY)
        cbo.Size = New Size(_sheetCboW, 24)
        ' The new combo starts with the full sheet list. The guard keeps the filter idle while
        ' items are added.
        _suppressSheetFilter = True
        For Each s In _allSheets
            cbo.Items.Add(s)
        Next
        _suppressSheetFilter = False
        ' The lambdas capture the combo and the side's list instance. Because that list is
        ' refilled in place, filtering always works against the current workbook's sheets.
        AddHandler cbo.TextChanged, Sub(s2, e2) FilterSheetCombo(cbo, _allSheets)
        AddHandler cbo.DropDown, Sub(s2, e2) ResetSheetComboAll(cbo, _allSheets)
        ' Remove button
        Dim btnRem As Button = CreateCompactIconButton("−", New Point(68 + _sheetCboW + 4, rowY), New Size(28, 26), 9!)
        ' The row index is looked up when clicked rather than captured now, so it stays correct
        ' after earlier rows have been removed.
        AddHandler btnRem.Click, Sub(s2, e2) RemoveSheetPairRow(_extraCombos.IndexOf(cbo))
        ' Store
        _extraLabels.Add(lbl)
        _extraCombos.Add(cbo)
        _extraRemBtns.Add(btnRem)
        ' Add to scroll panel
        scrollPanel.Controls.AddRange(New Control() {lbl, cbo, btnRem})
        ' Resize scroll panel height
        Dim allCount As Integer = ExtraRowStep * _extraCombos.Count
        Dim oldSH As Integer = scrollPanel.Height
        Dim maxDisplayHeight As Integer = MaxExtraScrollHeight
        ' The strip is capped at 140 pixels. With 5 rows it is 130, with 6 rows 140, so delta is
        ' 10, and from the 7th row on delta is 0 and only the scroll extent grows.
        Dim newSH As Integer = If(allCount <= maxDisplayHeight, allCount, maxDisplayHeight)
        Dim delta As Integer = newSH - oldSH
        scrollPanel.Height = newSH
        scrollPanel.AutoScrollMinSize = New Size(0, allCount)
        ' Only growth is handled here. Section children recorded below the strip's old bottom move
        ' down by the growth.
        If delta > 0 Then
            For Each otherCtrl As Control In section.Controls
                If otherCtrl IsNot scrollPanel AndAlso otherCtrl.Top >= scrollPanel.Top + oldSH Then
                    otherCtrl.Top += delta
                End If
            Next
            section.Height += delta
        End If
        ' Shift post-sheet controls down so they never overlap the sheets area
        Dim maxSectionH As Integer = Math.Max(_sectionOld.Height, _sectionNew.Height)
        ' The shift is the change in the taller section's height, so adding a row to the shorter
        ' side moves nothing below.
        Dim extraShift As Integer = maxSectionH - _sheetsAreaHeight
        If extraShift <> 0 Then
            For Each ctrl As Control In Me.Controls
                If ctrl.Top >= _afterSheetsTop Then
                    ctrl.Top += extraShift
                End If
            Next
            _afterSheetsTop += extraShift
            _sheetsAreaHeight = maxSectionH
            _totalContentHeight += extraShift
            ' Keeps the compact height and the button position in step with the shifted area.
            ApplyCompactContentClientHeight(False)
        End If
        scrollPanel.ResumeLayout(True)
        section.ResumeLayout(True)
        Me.ResumeLayout(True)
        ' Recalculate the sheet area layout and the scroll extent after resuming layout.
        ReflowSheetPairLayout()
        ' ReflowSheetPairLayout has already recomputed every position from base tops, overriding
        ' the incremental shifts made above. The explicit refreshes then repaint the result
        ' immediately.
        section.Refresh()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Removes row index from one side: it detaches and disposes the controls, drops them from the
    ''' lists, closes the gap, shrinks the strip and section, shifts the controls below by the
    ''' height change, and re-runs the full layout. A negative or out-of-range index, or a side
    ''' without a strip, returns with nothing changed.
    ''' </summary>
    Private Sub RemoveExtraSheetRow(isOld As Boolean, index As Integer)
        If index < 0 Then Return
        Dim _extraCombos = If(isOld, _oldExtraCombos, _newExtraCombos)
        Dim _extraRemBtns = If(isOld, _oldExtraRemBtns, _newExtraRemBtns)
        Dim _extraLabels = If(isOld, _oldExtraLabels, _newExtraLabels)
        Dim section = If(isOld, _sectionOld, _sectionNew)
        Dim scrollPanel = If(isOld, _extraScrollOld, _extraScrollNew)
        If index >= _extraCombos.Count Then Return
        If scrollPanel Is Nothing Then Return
        Me.SuspendLayout()
        section.SuspendLayout()
        scrollPanel.SuspendLayout()
        scrollPanel.AutoScroll = True
        ' Remove controls
        scrollPanel.Controls.Remove(_extraLabels(index))
        scrollPanel.Controls.Remove(_extraCombos(index))
        scrollPanel.Controls.Remove(_extraRemBtns(index))
        ' The label and combo can be disposed immediately, since neither is handling the current
        ' event.
        _extraLabels(index).Dispose()
        _extraCombos(index).Dispose()
        ' The button may be the one whose Click is running, so it is disposed after the click ends.
        Dim remBtn As Button = _extraRemBtns(index)
        Me.BeginInvoke(New MethodInvoker(AddressOf remBtn.Dispose))
        ' Remove from lists
        _extraLabels.RemoveAt(index)
        _extraCombos.RemoveAt(index)
        _extraRemBtns.RemoveAt(index)
        ' Re-layout remaining rows
        For i As Integer = 0 To _extraCombos.Count - 1
            Dim ry As Integer = ExtraRowStep * i
            _extraLabels(i).Location = New Point(10, ry + 3)
            _extraCombos(i).Location = New Point(68, ry)
            _extraRemBtns(i).Location = New Point(68 + _sheetCboW + 4, ry)
        Next
        ' Resize scroll panel height
        Dim allCount As Integer = ExtraRowStep * _extraCombos.Count
        Dim oldSH As Integer = scrollPanel.Height
        Dim maxDisplayHeight As Integer = MaxExtraScrollHeight
        Dim newSH As Integer = If(allCount <= maxDisplayHeight, allCount, maxDisplayHeight)
        Dim delta As Integer = newSH - oldSH
        scrollPanel.Height = newSH
        scrollPanel.AutoScrollMinSize = New Size(0, allCount)
        ' Delta can be negative here, for example 104 − 130 = −26 when going from 5 to 4 rows, so
        ' controls below the strip move up.
        If delta <> 0 Then
            For Each otherCtrl As Control In section.Controls
                If otherCtrl IsNot scrollPanel AndAlso otherCtrl.Top >= scrollPanel.Top + oldSH Then
                    otherCtrl.Top += delta
                End If
            Next
            section.Height += delta
        End If
        ' Shift post-sheet controls by the change in the sheets area height
        Dim maxSectionH As Integer = Math.Max(_sectionOld.Height, _sectionNew.Height)
        ' This shift is negative when the taller section got shorter. Controls at or below
        ' _afterSheetsTop move up by that amount.
        Dim extraShift As Integer = maxSectionH - _sheetsAreaHeight
        If extraShift <> 0 Then
            For Each ctrl As Control In Me.Controls
                If ctrl.Top >= _afterSheetsTop Then
                    ctrl.Top += extraShift
                End If
            Next
            _afterSheetsTop += extraShift
            _sheetsAreaHeight = maxSectionH
            _totalContentHeight += extraShift
            ApplyCompactContentClientHeight(False)
        End If
        scrollPanel.ResumeLayout(True)
        section.ResumeLayout(True)
        Me.ResumeLayout(True)
        ' Re-running the layout from base positions overrides any incremental rounding in the
        ' shifts above.
        ReflowSheetPairLayout()
        section.Refresh()
        Me.Refresh()
    End Sub

    ''' <summary>Re-layout sheet pair section and reposition all post-sheet controls.</summary>
    Private Sub ReflowSheetPairLayout()
        ' Rebuilds both sections and the controls after them from recorded base tops, then
        ' re-derives the tracking fields and resizes the dialog. Any exception is swallowed,
        ' leaving the previous layout in place.
        Try
            RestoreDynamicSheetAreaLayout()

            ' Recalculate the sheets area height from actual sub-panel heights
            ' (RestoreDynamicSheetAreaLayout already shifted post-sheets controls).
            _sheetsAreaHeight = Math.Max(If(_sectionOld IsNot Nothing, _sectionOld.Height, BaseSheetSectionHeight),
                                         If(_sectionNew IsNot Nothing, _sectionNew.Height, BaseSheetSectionHeight))

            ' Update tracking variable to match RestoreDynamicSheetAreaLayout
            _afterSheetsTop = _baseAfterSheetsTop + Math.Max(0, _sheetsAreaHeight - BaseSheetSectionHeight)

            ' The tracking fields were just reset. For example, sections 214 high make the sheet
            ' area 214, so _afterSheetsTop becomes 188 + 78 = 266 before the dialog height and the
            ' button are recalculated.
            ApplyCompactContentClientHeight(False)
            PositionCompareButton()
        Catch
        End Try
    End Sub

    ''' <summary>Refresh the item list of extra combos so text filtering stays in sync.</summary>
    Private Sub RefreshExtraCombos(isOld As Boolean)
        ' Gives each extra combo the current full sheet list while keeping its typed text. A name
        ' that no longer exists stays as text and is dropped when CollectSheetNames fails to match
        ' it.
        Dim _extraCombos = If(isOld, _oldExtraCombos, _newExtraCombos)
        Dim _allSheets = If(isOld, _allOldSheets, _allNewSheets)
        _suppressSheetFilter = True
        Try
            For Each cbo In _extraCombos
                Dim txt As String = cbo.Text
                cbo.Items.Clear()
                For Each s In _allSheets
                    cbo.Items.Add(s)
                Next
                cbo.Text = txt
            Next
        Finally
            _suppressSheetFilter = False
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the main combo first, then each extra row in order, and returns the names in that
    ''' order. For example, main Sheet1 with extra rows Sheet2, an empty row and a misspelled name
    ''' gives two names. Duplicates are kept.
    ''' </summary>
    Private Function CollectSheetNames(isOld As Boolean) As List(Of String)
        Dim result As New List(Of String)
        Dim _allSheets = If(isOld, _allOldSheets, _allNewSheets)
        Dim cboSheetLocal = If(isOld, cboOldSheet, cboNewSheet)
        ' Selected combo
        Dim selItem = TryCast(cboSheetLocal.SelectedItem, WorksheetCompareSheetItem)
        If selItem Is Nothing AndAlso Not String.IsNullOrEmpty(cboSheetLocal.Text.Trim()) Then
            selItem = _allSheets.FirstOrDefault(Function(s) String.Equals(s.Name, cboSheetLocal.Text.Trim(), StringComparison.OrdinalIgnoreCase))
        End If
        If selItem IsNot Nothing Then result.Add(selItem.Name)
        ' Extra combos
        Dim _extraCombos = If(isOld, _oldExtraCombos, _newExtraCombos)
        For Each cbo In _extraCombos
            Dim item = TryCast(cbo.SelectedItem, WorksheetCompareSheetItem)
            If item Is Nothing AndAlso Not String.IsNullOrEmpty(cbo.Text.Trim()) Then
                item = _allSheets.FirstOrDefault(Function(s) String.Equals(s.Name, cbo.Text.Trim(), StringComparison.OrdinalIgnoreCase))
            End If
            If item IsNot Nothing Then result.Add(item.Name)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Accepts a positive number or a run of letters. For AB the result is 1 × 26 + 2 = 28. Zero,
    ''' negative numbers, mixed text such as A1, or an empty input give 0.
    ''' </summary>
    Private Shared Function ParseKeyColumn(input As String) As Integer
        If String.IsNullOrWhiteSpace(input) Then Return 0
        Dim num As Integer = 0
        If Integer.TryParse(input, num) Then Return If(num > 0, num, 0)
        input = input.ToUpperInvariant()
        Dim result As Integer = 0
        For Each c As Char In input
            If c < "A"c OrElse c > "Z"c Then Return 0
            result = result * 26 + (AscW(c) - AscW("A"c) + 1)
        Next
        Return result
    End Function

    ' ============================================================
    '  Remember last user settings
    ' ============================================================

    Private Shared Function GetSettingsFilePath() As String
        ' The file sits next to the executing assembly. If the location cannot be resolved, an
        ' empty path is returned, and both save and load then do nothing.
        Try
            Dim asmDir As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Return Path.Combine(asmDir, "WorksheetCompare.settings")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes key=value lines, one per setting. Mode, column and range keys are written with fixed
    ''' values. Write failures, such as a read-only folder, are swallowed.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim filePath As String = GetSettingsFilePath()
            If String.IsNullOrEmpty(filePath) Then Return
            Dim lines As New List(Of String)
            Dim boolToStr = Function(b As Boolean) If(b, "1", "0")
            lines.Add("CompareMode=Content")
            lines.Add("KeyColumn=")
            lines.Add("OldPriceColumn=")
            lines.Add("NewPriceColumn=")
            lines.Add("OldStartCol=")
            lines.Add("OldEndCol=")
            lines.Add("OldHeaderRow=")
            lines.Add("SameRange=1")
            lines.Add("NewStartCol=")
            lines.Add("NewEndCol=")
            lines.Add("NewHeaderRow=")
            ' When the checkbox is disabled, as in price mode, the remembered content-mode value
            ' is saved instead of the forced unchecked state.
            Dim outputToNew As Boolean = If(chkOutputToNewSheet.Enabled, chkOutputToNewSheet.Checked, _contentCompareOutputToNewSheet)
            lines.Add("OutputToNewSheet=" & boolToStr(outputToNew))
            lines.Add("HighlightInPlace=" & boolToStr(chkHighlightInPlace.Checked))
            lines.Add("IgnoreTrimSpaces=" & boolToStr(chkIgnoreTrimSpaces.Checked))
            lines.Add("IgnoreCase=" & boolToStr(chkIgnoreCase.Checked))
            lines.Add("IgnoreNumPrecision=" & boolToStr(chkIgnoreNumPrecision.Checked))
            lines.Add("IgnoreEmptyRows=" & boolToStr(chkIgnoreEmptyRows.Checked))
            lines.Add("SmartStructureCompare=" & boolToStr(chkSmartStructureCompare.Checked))
            lines.Add("DeleteEmptyColumnsBeforeCompare=0")
            lines.Add("UnmergeMergedRowsBeforeCompare=" & boolToStr(chkUnmergeBeforeCompare.Checked))
            File.WriteAllLines(filePath, lines.ToArray())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Parses the file into a dictionary, clears mode, column and range fields, applies the stored
    ''' checkbox values, and then calls ApplyHiddenCompareSettingsDefaults, which assigns fixed
    ''' values to every one of those checkboxes. The checkboxes therefore end with the defaults
    ''' whatever the file held.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            Dim filePath As String = GetSettingsFilePath()
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return
            Dim dict As New Dictionary(Of String, String)
            For Each line In File.ReadAllLines(filePath)
                ' Splits at the first '=' only, so values may contain '='. Lines without a key
                ' (eqPos 0 or −1) are skipped, and a repeated key keeps its last value.
                Dim eqPos = line.IndexOf("="c)
                If eqPos > 0 Then
                    dict(line.Substring(0, eqPos).Trim()) = line.Substring(eqPos + 1).Trim()
                End If
            Next

            ' Forces content mode and empty column fields regardless of what the file stored.
            If rdoContentCompare IsNot Nothing Then rdoContentCompare.Checked = True
            If rdoPriceCompare IsNot Nothing Then rdoPriceCompare.Checked = False
            If txtKeyColumn IsNot Nothing Then txtKeyColumn.Text = ""
            If txtOldPriceColumn IsNot Nothing Then txtOldPriceColumn.Text = ""
            If txtNewPriceColumn IsNot Nothing Then txtNewPriceColumn.Text = ""

            ' 旧表范围（清空）
            If txtOldStartCol IsNot Nothing Then txtOldStartCol.Text = ""
            If txtOldEndCol IsNot Nothing Then txtOldEndCol.Text = ""
            If txtOldHeaderRow IsNot Nothing Then txtOldHeaderRow.Text = ""

            If chkSameRange IsNot Nothing Then chkSameRange.Checked = True

            ' 新表范围（清空）
            If txtNewStartCol IsNot Nothing Then txtNewStartCol.Text = ""
            If txtNewEndCol IsNot Nothing Then txtNewEndCol.Text = ""
            If txtNewHeaderRow IsNot Nothing Then txtNewHeaderRow.Text = ""

            ' A value other than 1, including 0 or any other text, unchecks the box.
            If dict.ContainsKey("OutputToNewSheet") Then chkOutputToNewSheet.Checked = (dict("OutputToNewSheet") = "1")
            _contentCompareOutputToNewSheet = chkOutputToNewSheet.Checked
            If dict.ContainsKey("HighlightInPlace") Then chkHighlightInPlace.Checked = (dict("HighlightInPlace") = "1")
            If dict.ContainsKey("IgnoreTrimSpaces") Then chkIgnoreTrimSpaces.Checked = (dict("IgnoreTrimSpaces") = "1")
            If dict.ContainsKey("IgnoreCase") Then chkIgnoreCase.Checked = (dict("IgnoreCase") = "1")
            If dict.ContainsKey("IgnoreNumPrecision") Then chkIgnoreNumPrecision.Checked = (dict("IgnoreNumPrecision") = "1")
            If dict.ContainsKey("IgnoreEmptyRows") Then chkIgnoreEmptyRows.Checked = (dict("IgnoreEmptyRows") = "1")
            If dict.ContainsKey("SmartStructureCompare") Then chkSmartStructureCompare.Checked = (dict("SmartStructureCompare") = "1")
            If chkDeleteEmptyColumns IsNot Nothing Then chkDeleteEmptyColumns.Checked = False
            If dict.ContainsKey("UnmergeMergedRowsBeforeCompare") Then chkUnmergeBeforeCompare.Checked = (dict("UnmergeMergedRowsBeforeCompare") = "1")

            ' Runs after the loaded values, so the hidden options always start from these fixed
            ' states.
            ApplyHiddenCompareSettingsDefaults()

            UpdateCompareModeUI()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fixed states for every hidden option, including the remembered output value. Null checks let
    ''' this run before every control exists.
    ''' </summary>
    Private Sub ApplyHiddenCompareSettingsDefaults()
        If rdoContentCompare IsNot Nothing Then rdoContentCompare.Checked = True
        If rdoPriceCompare IsNot Nothing Then rdoPriceCompare.Checked = False
        If chkOutputToNewSheet IsNot Nothing Then chkOutputToNewSheet.Checked = True
        _contentCompareOutputToNewSheet = True
        If chkHighlightInPlace IsNot Nothing Then chkHighlightInPlace.Checked = True
        If chkIgnoreTrimSpaces IsNot Nothing Then chkIgnoreTrimSpaces.Checked = True
        If chkIgnoreCase IsNot Nothing Then chkIgnoreCase.Checked = True
        If chkIgnoreNumPrecision IsNot Nothing Then chkIgnoreNumPrecision.Checked = True
        If chkIgnoreEmptyRows IsNot Nothing Then chkIgnoreEmptyRows.Checked = True
        If chkSmartStructureCompare IsNot Nothing Then chkSmartStructureCompare.Checked = True
        If chkDeleteEmptyColumns IsNot Nothing Then chkDeleteEmptyColumns.Checked = False
        If chkUnmergeBeforeCompare IsNot Nothing Then chkUnmergeBeforeCompare.Checked = True
    End Sub

    ' ============================================================
    '  Browse (add external workbook to combos)
    '  浏览（添加外部工作簿到下拉列表）
    ' ============================================================

    Private Async Sub BrowseAndAddWorkbook(cboWorkbook As ComboBox, cboSheet As ComboBox, allSheets As List(Of WorksheetCompareSheetItem))
        ' Shows a file picker, reuses an entry whose path already exists in this combo, or else
        ' reads the file's sheet names off the UI thread with a progress dialog and a 20-second
        ' limit, adds a separate item to each workbook combo and selects it on this side. Errors
        ' are reported in a message box rather than propagated from the async void method.
        Try
            Using ofd As New OpenFileDialog()
                ofd.Title = "选择工作簿文件"
                ofd.Filter = "Excel 工作簿|*.xlsx;*.xls;*.xlsm;*.xlsb|所有文件|*.*"
                ofd.Multiselect = False
                If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim filePath As String = ofd.FileName
                If String.IsNullOrWhiteSpace(filePath) Then Return
                ' The path is compared ignoring case. A match just selects that entry, which
                ' reloads its sheets through SelectedIndexChanged.
                For i As Integer = 0 To cboWorkbook.Items.Count - 1
                    Dim wb = TryCast(cboWorkbook.Items(i), WorksheetCompareWorkbookItem)
                    If wb IsNot Nothing AndAlso String.Equals(wb.FullName, filePath, StringComparison.OrdinalIgnoreCase) Then
                        cboWorkbook.SelectedIndex = i
                        Return
                    End If
                Next
                Dim previousCursor = Me.Cursor
                Dim progress As FeatureProgressDialog = Nothing
                Dim sheetNamesTask As Task(Of List(Of String)) = Nothing
                Dim sheetNames As List(Of String) = Nothing
                Try
                    Me.Cursor = Cursors.WaitCursor
                    progress = New FeatureProgressDialog("工作表对比")
                    progress.Show(Me)
                    progress.UpdateStatus("正在读取工作簿工作表列表...", 15)
                    ' The read runs on a worker thread, which is why ReadSheetNamesFromFile is
                    ' Shared and never touches controls.
                    sheetNamesTask = Task.Run(Function() ReadSheetNamesFromFile(filePath))
                    ' Whichever finishes first wins. On timeout the read is not cancelled and its
                    ' eventual result is ignored. The Finally block still closes the progress
                    ' dialog and restores the cursor.
                    Dim completedTask = Await Task.WhenAny(sheetNamesTask, Task.Delay(ExternalWorkbookReadTimeoutMs))
                    If completedTask IsNot sheetNamesTask Then
                        MessageBox.Show(Me, "读取工作簿工作表列表超时。请确认文件未被占用、不是网络慢速路径，并尽量使用 .xlsx/.xlsm 格式后重试。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    progress.UpdateStatus("正在加载工作表列表...", 75)
                    ' The task has already completed at this point, so awaiting it only retrieves
                    ' the list.
                    sheetNames = Await sheetNamesTask
                    progress.UpdateStatus("工作表列表读取完成", 100)
                Finally
                    If progress IsNot Nothing Then
                        progress.Close()
                        progress.Dispose()
                    End If
                    Me.Cursor = previousCursor
                End Try
                ' An empty list means the reader failed or found no sheets. Both cases get the
                ' same message and nothing is added.
                If sheetNames Is Nothing OrElse sheetNames.Count = 0 Then
                    MessageBox.Show(Me, "无法读取该文件的工作表列表。", "工作表对比", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim displayName As String = Path.GetFileName(filePath)
                Dim wbItem = New WorksheetCompareWorkbookItem() With {
                    .DisplayName = displayName,
                    .FullName = filePath,
                    .IsExternal = True,
                    .ExternalSheetNames = sheetNames
                }
                ' The two combos receive distinct items that share one name list.
                ' UpdateExternalSheetNamesCache later replaces the list on each item separately.
                cboOldWorkbook.Items.Add(wbItem)
                cboNewWorkbook.Items.Add(New WorksheetCompareWorkbookItem() With {
                    .DisplayName = displayName,
                    .FullName = filePath,
                    .IsExternal = True,
                    .ExternalSheetNames = sheetNames
                })
                ' Selecting the new last entry raises SelectedIndexChanged, which loads its sheets
                ' into this side's sheet combo.
                cboWorkbook.SelectedIndex = cboWorkbook.Items.Count - 1
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "添加工作簿失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared and free of control access because it runs on a worker thread. .xlsx and .xlsm
    ''' files are opened as zip packages and read from xl/workbook.xml; other extensions go through
    ''' the ACE OLEDB provider, which must be installed. Any failure ends the read and returns the
    ''' names collected so far, possibly none.
    ''' </summary>
    Private Shared Function ReadSheetNamesFromFile(ByVal filePath As String) As List(Of String)
        Dim sheetNames As New List(Of String)
        Try
            Dim ext = Path.GetExtension(filePath).ToLowerInvariant()
            If ext = ".xlsx" OrElse ext = ".xlsm" Then
                ' Opening with FileShare.ReadWrite lets the file be read even while another
                ' process, such as Excel, has it open for writing.
                Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using zip As New System.IO.Compression.ZipArchive(fs, System.IO.Compression.ZipArchiveMode.Read)
                        Dim entry = zip.GetEntry("xl/workbook.xml")
                        If entry Is Nothing Then Return sheetNames
                        Using s As Stream = entry.Open()
                            ' Prohibiting DTD processing means a workbook.xml containing a DTD
                            ' makes the reader throw, which ends the read through the outer Catch.
                            Dim settings As New System.Xml.XmlReaderSettings() With {
                                .IgnoreComments = True,
                                .IgnoreWhitespace = True,
                                .DtdProcessing = System.Xml.DtdProcessing.Prohibit
                            }
                            Using r As System.Xml.XmlReader = System.Xml.XmlReader.Create(s, settings)
                                While r.Read()
                                    ' Matching on LocalName accepts the sheet element whatever
                                    ' namespace prefix the file uses. Names are collected in
                                    ' document order.
                                    If r.NodeType = System.Xml.XmlNodeType.Element AndAlso r.LocalName = "sheet" Then
                                        Dim name = r.GetAttribute("name")
                                        If Not String.IsNullOrWhiteSpace(name) Then
                                            sheetNames.Add(name)
                                        End If
                                    End If
                                End While
                            End Using
                        End Using
                    End Using
                End Using
            Else
                ' .xlsb files use the Excel 12.0 property and every other non-zip extension uses
                ' Excel 8.0. The path is inserted into the connection string as it stands.
                Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties=""" & If(ext = ".xlsb", "Excel 12.0", "Excel 8.0") & ";HDR=No;IMEX=1"""
                Using conn As New OleDb.OleDbConnection(connStr)
                    conn.Open()
                    Dim schema = conn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
                    If schema IsNot Nothing Then
                        For Each row As DataRow In schema.Rows
                            Dim tableName = row("TABLE_NAME")?.ToString() & ""
                            ' Names with spaces or special characters come back wrapped in single
                            ' quotes, with inner quotes doubled; the wrapping is removed first.
                            If tableName.Length >= 2 AndAlso tableName.StartsWith("'") AndAlso tableName.EndsWith("'") Then
                                tableName = tableName.Substring(1, tableName.Length - 2).Replace("''", "'")
                            End If
                            ' Only table names ending in $ are kept, and the trailing $ characters
                            ' are trimmed. Other schema entries are skipped.
                            If tableName.EndsWith("$") Then
                                sheetNames.Add(tableName.TrimEnd("$"c))
                            End If
                        Next
                    End If
                End Using
            End If
        Catch
        End Try
        Return sheetNames
    End Function

    ''' <summary>
    ''' Rebuilds the combo's items with the sheets whose names contain the typed text, ignoring
    ''' case, restores the text and caret, and opens the list when there are matches. For example,
    ''' typing she keeps Sheet1 and MySheet. An empty text shows every sheet.
    ''' </summary>
    Private Sub FilterSheetCombo(cbo As ComboBox, allItems As List(Of WorksheetCompareSheetItem))
        If _suppressSheetFilter Then Return
        _suppressSheetFilter = True
        Try
            Dim txt As String = cbo.Text
            Dim selStart As Integer = cbo.SelectionStart
            cbo.Items.Clear()
            If String.IsNullOrEmpty(txt) Then
                For Each item In allItems
                    cbo.Items.Add(item)
                Next
            Else
                For Each item In allItems
                    If item.Name.IndexOf(txt, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        cbo.Items.Add(item)
                    End If
                Next
            End If
            ' Clearing Items can change the text, so the text and caret are put back. The guard
            ' raised above stops these assignments from re-entering the filter.
            cbo.Text = txt
            cbo.SelectionStart = selStart
            cbo.SelectionLength = 0
            ' The list opens only when there are matches and something was typed. The caret is set
            ' again after opening, since opening the list can move the text selection.
            If cbo.Items.Count > 0 AndAlso Not String.IsNullOrEmpty(txt) Then
                cbo.DroppedDown = True
                cbo.SelectionStart = selStart
                cbo.SelectionLength = 0
            End If
        Finally
            _suppressSheetFilter = False
        End Try
    End Sub

    ''' <summary>
    ''' Restores the full list when the drop-down opens, keeping the typed text. The caret is
    ''' clamped to 0..text length before it is restored.
    ''' </summary>
    Private Sub ResetSheetComboAll(cbo As ComboBox, allItems As List(Of WorksheetCompareSheetItem))
        If cbo Is Nothing OrElse allItems Is Nothing OrElse _suppressSheetFilter Then Return
        _suppressSheetFilter = True
        Try
            Dim txt As String = cbo.Text
            Dim selStart As Integer = cbo.SelectionStart
            cbo.Items.Clear()
            For Each item In allItems
                cbo.Items.Add(item)
            Next
            cbo.Text = txt
            If selStart < 0 Then selStart = 0
            If selStart > cbo.Text.Length Then selStart = cbo.Text.Length
            cbo.SelectionStart = selStart
            cbo.SelectionLength = 0
        Finally
            _suppressSheetFilter = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing beyond the guard check. Selection is read only when the compare button is
    ''' clicked.
    ''' </summary>
    Private Sub cboOldSheet_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _suppressSheetFilter Then Return
    End Sub

    Private Sub cboNewSheet_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _suppressSheetFilter Then Return
    End Sub

    ''' <summary>When "same range" checkbox toggles, disable new-range controls and auto-sync values.</summary>
    Private Sub chkSameRange_CheckedChanged(sender As Object, e As EventArgs)
        ' Turning the option on copies the old range into the new boxes, and the new boxes are
        ' disabled meanwhile.
        UpdateNewRangeEnabled()
        If chkSameRange.Checked Then
            SyncRangeToNew()
        End If
    End Sub

    ''' <summary>When compare mode changes, show only the required UI.</summary>
    Private Sub CompareMode_CheckedChanged(sender As Object, e As EventArgs)
        UpdateCompareModeUI()
    End Sub

    ''' <summary>New-range textboxes are disabled when "same range" is checked.</summary>
    Private Sub UpdateNewRangeEnabled()
        ' Reads chkSameRange without a null check, so this must only run once the checkbox exists,
        ' which InitializeUI ensures by calling it after creating it.
        Dim readOnlyFlag As Boolean = chkSameRange.Checked
        If txtNewStartCol IsNot Nothing Then txtNewStartCol.Enabled = Not readOnlyFlag
        If txtNewEndCol IsNot Nothing Then txtNewEndCol.Enabled = Not readOnlyFlag
        If txtNewHeaderRow IsNot Nothing Then txtNewHeaderRow.Enabled = Not readOnlyFlag
    End Sub

    Private Sub UpdateCompareModeUI()
        ' Price mode is on only when the price radio exists and is checked. Because the radio is
        ' hidden and always reset, this stays False in practice.
        Dim priceMode As Boolean = rdoPriceCompare IsNot Nothing AndAlso rdoPriceCompare.Checked
        If lblMatchSectionTitle IsNot Nothing Then
            lblMatchSectionTitle.Text = If(priceMode, "4. 价格列设置", "4. 主键列 (可选)")
            If _sectionMatch IsNot Nothing Then _sectionMatch.Invalidate()
        End If
        If lblKeyHint IsNot Nothing Then lblKeyHint.Visible = Not priceMode
        If txtKeyColumn IsNot Nothing Then txtKeyColumn.Visible = Not priceMode
        If lblOldPriceColumn IsNot Nothing Then lblOldPriceColumn.Visible = priceMode
        If txtOldPriceColumn IsNot Nothing Then txtOldPriceColumn.Visible = priceMode
        If lblNewPriceColumn IsNot Nothing Then lblNewPriceColumn.Visible = priceMode
        If txtNewPriceColumn IsNot Nothing Then txtNewPriceColumn.Visible = priceMode
        If chkOutputToNewSheet IsNot Nothing Then
            ' Entering price mode stores the current choice, but only while the box is still
            ' enabled, so a second pass does not overwrite it with the forced False. Leaving price
            ' mode restores it.
            If priceMode Then
                If chkOutputToNewSheet.Enabled Then _contentCompareOutputToNewSheet = chkOutputToNewSheet.Checked
                chkOutputToNewSheet.Checked = False
                chkOutputToNewSheet.Enabled = False
            Else
                chkOutputToNewSheet.Enabled = True
                chkOutputToNewSheet.Checked = _contentCompareOutputToNewSheet
            End If
        End If
    End Sub

    ''' <summary>Copy old-sheet range values to new-sheet range textboxes.</summary>
    Private Sub SyncRangeToNew()
        ' Copies the three old range values one-to-one. It returns early if the new boxes have not
        ' been created yet.
        If txtNewStartCol Is Nothing Then Return
        txtNewStartCol.Text = txtOldStartCol.Text
        txtNewEndCol.Text = txtOldEndCol.Text
        txtNewHeaderRow.Text = txtOldHeaderRow.Text
    End Sub

End Class
