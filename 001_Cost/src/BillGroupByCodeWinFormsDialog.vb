Imports Cost.零星工具箱.按编码创建分级
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 按编码创建分级对话框：列表来自活动工作表起始行上一行的表头，设置保存在 BillGroupByCodeFormState，
''' 校验通过后以 BillGroupByCodeOptions 作为事件参数引发 OnConfirm。
''' </summary>
Public Class BillGroupByCodeWinFormsDialog

    ''' <summary>
    ''' Keeps the entries and both column lists across refreshes and validation attempts.
    ''' </summary>
    Private ReadOnly _state As New BillGroupByCodeFormState()
    Private _excelApp As Excel.Application

    Public Event OnConfirm As EventHandler(Of BillGroupByCodeOptions)

    ''' <summary>
    ''' Controls start from the state's defaults; the column combos are filled later, by
    ''' SetExcelApp.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        txtStartRow.Text = _state.StartRowText
        chkRunDataClean.Checked = _state.RunDataCleanFirst
        chkMultiLevel.Checked = _state.MultiLevel
        chkEnableSum.Checked = _state.EnableSum
    End Sub

    Public Sub SetExcelApp(app As Excel.Application)
        _excelApp = app
        DialogExcelSelection.FollowSelection(Me, app, AddressOf Excel_SheetSelectionChange)
        RefreshColumns()
    End Sub

    ''' <summary>
    ''' Any selection change rebuilds the column lists, marshalled to the UI thread when the event
    ''' arrives on another thread.
    ''' </summary>
    Private Sub Excel_SheetSelectionChange(sh As Object, target As Excel.Range)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf RefreshColumns))
        Else
            RefreshColumns()
        End If
    End Sub

    ''' <summary>
    ''' Columns run from A to the last used column (at most 200); the text of each is its letter and
    ''' the header cell in headerRow, e.g. "J 200清水量".
    ''' </summary>
    Friend Shared Function ReadHeaderColumns(ws As Excel.Worksheet, headerRow As Integer) As List(Of BillGroupByCodeColumnOption)
        Dim result As New List(Of BillGroupByCodeColumnOption)()
        If ws Is Nothing Then Return result
        ' Stays 1 if reading UsedRange fails.
        Dim lastColumn As Integer = 1
        Try
            Dim usedRange As Excel.Range = ws.UsedRange
            ' Example: UsedRange C2:F10 gives 3 + 4 - 1 = 6, so columns A to F are listed, A and B
            ' included even though they are unused; the list never passes 200 columns.
            lastColumn = Math.Min(200, Math.Max(1, usedRange.Column + usedRange.Columns.Count - 1))
        Catch
        End Try

        For columnIndex = 1 To lastColumn
            Dim headerText As String = ""
            Try
                ' Header rows below 1 read row 1 instead; a cell that cannot be read leaves the
                ' header "".
                headerText = Convert.ToString(DirectCast(ws.Cells(Math.Max(1, headerRow), columnIndex), Excel.Range).Value2).Trim()
            Catch
            End Try
            ' The row-1 address without $ signs, e.g. "AB1", is split on "1" to keep only the
            ' letters "AB".
            Dim letter = Split(DirectCast(ws.Cells(1, columnIndex), Excel.Range).Address(False, False), "1")(0)
            result.Add(New BillGroupByCodeColumnOption With {
                .ColumnIndex = columnIndex,
                .ColumnLetter = letter,
                .HeaderText = headerText,
                .DisplayText = (letter & " " & headerText).Trim()
            })
        Next
        Return result
    End Function

    Private Sub RefreshColumns()
        Dim ws As Excel.Worksheet = Nothing
        Try
            ws = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
        Catch
        End Try
        lblSheet.Text = "当前工作表: " & If(ws Is Nothing, "(无)", ws.Name)

        Dim startRow As Integer
        If Not Integer.TryParse(txtStartRow.Text, startRow) Then startRow = 2
        ' The header row is the start row minus one; unparsable start text reads row 1.
        _state.CodeColumns = ReadHeaderColumns(ws, startRow - 1)
        _state.SumColumns = _state.CodeColumns.Select(Function(c) c.Clone()).ToList()
        ' An empty code combo marks the first fill; later refreshes keep the user's current picks
        ' by column index.
        If cmbCodeColumn.Items.Count = 0 Then
            ' On first load the column whose header names the code is offered first.
            Dim codeColumn = _state.CodeColumns.FirstOrDefault(Function(c) c.HeaderText.Contains("编码"))
            If codeColumn IsNot Nothing Then _state.SelectedCodeColumnIndex = codeColumn.ColumnIndex
        Else
            ' Example: with code column D picked, a selection change rebuilds the list and D is
            ' chosen again if the new list still has column 4.
            _state.SelectedCodeColumnIndex = GetSelectedColumnIndex(cmbCodeColumn)
            _state.SelectedSumColumnIndex = GetSelectedColumnIndex(cmbSumColumn)
        End If
        FillCombo(cmbCodeColumn, _state.CodeColumns, _state.SelectedCodeColumnIndex)
        FillCombo(cmbSumColumn, _state.SumColumns, _state.SelectedSumColumnIndex)
    End Sub

    Private Shared Sub FillCombo(combo As ComboBox, columns As List(Of BillGroupByCodeColumnOption), selectedColumnIndex As Integer)
        combo.Items.Clear()
        combo.DisplayMember = "DisplayText"
        For Each column In columns
            combo.Items.Add(column)
            ' If no column has the wanted index nothing is selected, and GetSelectedColumnIndex
            ' then gives 0, which ValidateForm rejects for the code column.
            If column.ColumnIndex = selectedColumnIndex Then combo.SelectedItem = column
        Next
    End Sub

    Private Shared Function GetSelectedColumnIndex(combo As ComboBox) As Integer
        Dim column = TryCast(combo.SelectedItem, BillGroupByCodeColumnOption)
        Return If(column Is Nothing, 0, column.ColumnIndex)
    End Function

    Private Function ValidateForm() As BillGroupByCodeValidationResult
        ' Form values are copied into the state before checking, so they are kept even when
        ' validation fails.
        _state.StartRowText = txtStartRow.Text.Trim()
        _state.SelectedCodeColumnIndex = GetSelectedColumnIndex(cmbCodeColumn)
        _state.SelectedSumColumnIndex = GetSelectedColumnIndex(cmbSumColumn)
        _state.RunDataCleanFirst = chkRunDataClean.Checked
        _state.MultiLevel = chkMultiLevel.Checked
        _state.EnableSum = chkEnableSum.Checked

        Dim startRow As Integer
        If Not Integer.TryParse(_state.StartRowText, startRow) OrElse startRow < 1 Then
            Return BillGroupByCodeValidationResult.Fail("请输入大于 0 的起始行。", "按编码创建分级")
        End If
        If _state.SelectedCodeColumnIndex <= 0 Then
            Return BillGroupByCodeValidationResult.Fail("请选择编码列。", "按编码创建分级")
        End If
        ' The sum column matters only when summing is on and must differ from the code column:
        ' code column 3 with sum column 3 fails.
        If _state.EnableSum AndAlso (_state.SelectedSumColumnIndex <= 0 OrElse _state.SelectedSumColumnIndex = _state.SelectedCodeColumnIndex) Then
            Return BillGroupByCodeValidationResult.Fail("请选择与编码列不同的求和列。", "按编码创建分级")
        End If

        Return BillGroupByCodeValidationResult.Success(New BillGroupByCodeOptions With {
            .CodeColumnIndex = _state.SelectedCodeColumnIndex,
            .StartRow = startRow,
            .RunDataCleanFirst = _state.RunDataCleanFirst,
            .MultiLevel = _state.MultiLevel,
            .EnableSum = _state.EnableSum,
            .SumColumnIndex = If(_state.EnableSum, _state.SelectedSumColumnIndex, 0)
        })
    End Function

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        Dim validationResult = ValidateForm()
        If Not validationResult.IsValid Then
            MessageBox.Show(Me, validationResult.ErrorMessage, validationResult.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The dialog does not close itself here; it only raises OnConfirm with the validated
        ' options.
        RaiseEvent OnConfirm(Me, validationResult.Options)
    End Sub
End Class
