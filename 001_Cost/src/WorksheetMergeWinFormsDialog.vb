' Lets the user pick worksheets from Excel's active workbook and choose merge options. SetExcelApp
' supplies the Excel instance and fills the checklist, so it should be called before the dialog is
' used. On confirm, the dialog validates the choices and copies the control states into its public
' properties. It then raises OnConfirm, so a handler can read those properties; ConfirmClick
' itself does not close the form.
Imports System.Drawing
Imports System.Windows.Forms

Public Class WorksheetMergeWinFormsDialog
    Inherits Form

    ''' <summary>
    ''' Describes one chosen sheet, naming its workbook by both short name and full path.
    ''' </summary>
    Public Class WorkbookWorksheetSelection
        Public Property WorkbookName As String
        Public Property WorkbookFullName As String
        Public Property WorksheetName As String
    End Class

    ''' <summary>
    ''' Cleared and refilled on every confirm, holding only the checked, non-blank sheet names.
    ''' </summary>
    Public Property SelectedSheets As List(Of WorkbookWorksheetSelection) = New List(Of WorkbookWorksheetSelection)()
    Public Property TempWorkbookFullNames As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Matches the text box default and the fallback used when the entered name is blank.
    ''' </summary>
    Public Property TargetWorksheetName As String = "合并结果"
    Public Property IncludeHeaderRow As Boolean = True
    Public Property AddSourceWorksheetColumn As Boolean = True
    ''' <summary>
    ''' The checklist loads every worksheet regardless of visibility; this flag only carries the
    ''' checkbox state.
    ''' </summary>
    Public Property IncludeHiddenWorksheets As Boolean = False
    Public Property MergeToWorkbook As Boolean = False
    Public Property UseFastMode As Boolean = False
    ''' <summary>
    ''' Raised only after a workbook exists and at least one sheet is selected.
    ''' </summary>
    Public Event OnConfirm As EventHandler

    ''' <summary>
    ''' If this was never set, both LoadSheets and ConfirmClick hit a NullReferenceException inside
    ''' their Try blocks. The list stays empty and confirming shows the open-a-workbook message.
    ''' </summary>
    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _sheetList As CheckedListBox
    Private _targetNameTextBox As TextBox
    Private _headerCheckBox As CheckBox
    Private _sourceColumnCheckBox As CheckBox
    Private _hiddenCheckBox As CheckBox
    Private _mergeToWorkbookRadio As RadioButton
    Private _mergeToSheetRadio As RadioButton
    Private _fastModeCheckBox As CheckBox

    Public Sub New()
        InitializeUI()
    End Sub

    ''' <summary>
    ''' Each call reloads the checklist from whichever workbook is active at that moment.
    ''' </summary>
    Public Sub SetExcelApp(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        LoadSheets()
    End Sub

    Private Sub InitializeUI()
        WinFormsDialogHelper.ApplyFeatureDialogBaseStyle(Me, "工作表合并", New Size(520, 520), New Size(460, 380))
        Me.MaximizeBox = True
        Me.MinimizeBox = False

        ' Four rows: a 36px caption, the sheet list taking all remaining height, a 120px options
        ' block and a 40px button bar.
        Dim rootPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(16), .BackColor = Color.White}
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Leaves room for the four 28px option rows (112px) plus a little slack.
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 120))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        Me.Controls.Add(rootPanel)

        rootPanel.Controls.Add(New Label() With {.Text = "选择需要合并的工作表", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(Me.Font, FontStyle.Bold), .ForeColor = Color.FromArgb(33, 115, 70)}, 0, 0)

        _sheetList = New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True, .BorderStyle = BorderStyle.FixedSingle}
        rootPanel.Controls.Add(_sheetList, 0, 1)

        Dim configPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4, .BackColor = Color.White}
        configPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        configPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i = 0 To 3
            configPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        Next
        rootPanel.Controls.Add(configPanel, 0, 2)

        configPanel.Controls.Add(New Label() With {.Text = "结果名称", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        _targetNameTextBox = New TextBox() With {.Text = "合并结果", .Dock = DockStyle.Fill}
        configPanel.Controls.Add(_targetNameTextBox, 1, 0)

        Dim destinationPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        ' Both radios share one panel, so they are mutually exclusive. Sheet is the default, which
        ' matches MergeToWorkbook defaulting to False.
        _mergeToSheetRadio = New RadioButton() With {.Text = "合并到工作表", .Checked = True, .AutoSize = True}
        _mergeToWorkbookRadio = New RadioButton() With {.Text = "复制到新工作簿", .AutoSize = True}
        destinationPanel.Controls.Add(_mergeToSheetRadio)
        destinationPanel.Controls.Add(_mergeToWorkbookRadio)
        configPanel.SetColumnSpan(destinationPanel, 2)
        configPanel.Controls.Add(destinationPanel, 0, 1)

        Dim otherPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        _headerCheckBox = New CheckBox() With {.Text = "包含表头", .Checked = True, .AutoSize = True}
        _sourceColumnCheckBox = New CheckBox() With {.Text = "添加来源列", .Checked = True, .AutoSize = True}
        _hiddenCheckBox = New CheckBox() With {.Text = "包含隐藏表", .AutoSize = True}
        otherPanel.Controls.AddRange(New Control() {_headerCheckBox, _sourceColumnCheckBox, _hiddenCheckBox})
        configPanel.SetColumnSpan(otherPanel, 2)
        configPanel.Controls.Add(otherPanel, 0, 2)

        _fastModeCheckBox = New CheckBox() With {.Text = "极速写入", .AutoSize = True}
        configPanel.SetColumnSpan(_fastModeCheckBox, 2)
        configPanel.Controls.Add(_fastModeCheckBox, 0, 3)

        ' Right-to-left flow pins the confirm button to the right edge.
        Dim buttonPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .BackColor = Color.White, .Padding = Padding.Empty}
        Dim confirmButton = WinFormsDialogHelper.CreateFeatureButton("开始合并", True)
        confirmButton.Size = New Size(96, 30)
        confirmButton.Margin = New Padding(8, 4, 0, 0)
        AddHandler confirmButton.Click, AddressOf ConfirmClick
        buttonPanel.Controls.Add(confirmButton)
        rootPanel.Controls.Add(buttonPanel, 0, 3)

        ' Pressing Enter anywhere in the form, including in the name box, runs ConfirmClick.
        Me.AcceptButton = confirmButton
    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated SetExcelApp calls from duplicating entries. Every sheet starts
    ''' checked, and any COM failure leaves whatever was loaded so far.
    ''' </summary>
    Private Sub LoadSheets()
        _sheetList.Items.Clear()
        Try
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = _excelApp.ActiveWorkbook
            If wb Is Nothing Then Exit Sub
            ' The Worksheets collection is iterated as Object, and TryCast skips anything that is
            ' not a Worksheet.
            For Each ws As Object In wb.Worksheets
                Dim sheet = TryCast(ws, Microsoft.Office.Interop.Excel.Worksheet)
                If sheet Is Nothing Then Continue For
                _sheetList.Items.Add(sheet.Name, True)
            Next
        Catch
        End Try
    End Sub

    Private Sub ConfirmClick(sender As Object, e As EventArgs)
        SelectedSheets.Clear()
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            ' The workbook is read again at click time, so selections are tagged with the
            ' currently active workbook, not necessarily the one the list was loaded from.
            wb = _excelApp.ActiveWorkbook
        Catch
            wb = Nothing
        End Try
        If wb Is Nothing Then
            MessageBox.Show(Me, "请先打开一个工作簿。", "工作表合并", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        For Each item In _sheetList.CheckedItems
            ' A Nothing item becomes an empty string and is then skipped by the blank check below.
            Dim sheetName = (If(item, "")).ToString()
            If String.IsNullOrWhiteSpace(sheetName) Then Continue For
            SelectedSheets.Add(New WorkbookWorksheetSelection() With {
                .WorkbookName = wb.Name,
                .WorkbookFullName = wb.FullName,
                .WorksheetName = sheetName
            })
        Next

        If SelectedSheets.Count = 0 Then
            MessageBox.Show(Me, "请至少选择一个工作表。", "工作表合并", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The name is trimmed, so "  汇总 " becomes "汇总"; a blank or whitespace-only entry falls
        ' back to the default name.
        TargetWorksheetName = (If(_targetNameTextBox.Text, "")).Trim()
        If String.IsNullOrWhiteSpace(TargetWorksheetName) Then TargetWorksheetName = "合并结果"
        IncludeHeaderRow = _headerCheckBox.Checked
        AddSourceWorksheetColumn = _sourceColumnCheckBox.Checked
        IncludeHiddenWorksheets = _hiddenCheckBox.Checked
        MergeToWorkbook = _mergeToWorkbookRadio.Checked
        UseFastMode = _fastModeCheckBox.Checked
        ' All properties are assigned before the event fires, so handlers always see the confirmed
        ' values.
        RaiseEvent OnConfirm(Me, EventArgs.Empty)
    End Sub

End Class
