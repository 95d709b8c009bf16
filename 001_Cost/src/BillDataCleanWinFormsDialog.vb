Imports Cost.零星工具箱.按编码创建分级
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.清单数据清洗
    ''' <summary>
    ''' 清单数据清洗设置（模态）：选择项目编码列（或序号列）、分部工程列、单位/区域/范围工程列和起始行。
    ''' TryCommitSelections 校验并保存选择，BillDataCleanModule 按保存的选择删除行。
    ''' </summary>
    Public Class BillDataCleanWinFormsDialog

        ''' <summary>
        ''' Set by SetExcelApp; RefreshColumns reads the active sheet through it.
        ''' </summary>
        Private _excelApp As Excel.Application

        ''' <summary>
        ''' These four stay 0 until TryCommitSelections succeeds, and that method is the only place
        ''' that writes them.
        ''' </summary>
        Public ReadOnly Property StartRow As Integer
        Public ReadOnly Property CodeColumnIndex As Integer
        Public ReadOnly Property SectionColumnIndex As Integer
        Public ReadOnly Property UnitColumnIndex As Integer

        ''' <summary>
        ''' standalone: opened by the 清单数据清洗 command itself rather than before another feature.
        ''' </summary>
        Public Sub New(standalone As Boolean)
            InitializeComponent()
            btnOK.Text = If(standalone, "开始清洗", "确定")
        End Sub

        Public Sub SetExcelApp(app As Excel.Application)
            _excelApp = app
            ' The combos are filled from the active sheet as soon as the application is known.
            RefreshColumns()
        End Sub

        Public Sub SetStartRowText(startRow As Integer)
            txtStartRow.Text = startRow.ToString()
            ' The header row is the start row minus one, so a new start row means a different
            ' header row to read.
            RefreshColumns()
        End Sub

        Private Sub RefreshColumns()
            Dim ws As Excel.Worksheet = Nothing
            ' A missing application throws here and the error is swallowed; ws stays Nothing and
            ' ReadHeaderColumns then returns an empty list.
            Try
                ws = TryCast(_excelApp.ActiveSheet, Excel.Worksheet)
            Catch
            End Try
            Dim startRow As Integer
            ' Text that is not a whole number falls back to 2, so headers come from row 1; start
            ' row 5 reads headers from row 4.
            If Not Integer.TryParse(txtStartRow.Text, startRow) Then startRow = 2
            Dim columns = BillGroupByCodeWinFormsDialog.ReadHeaderColumns(ws, startRow - 1)
            ' The code column prefers 编码 over 序号; the section and unit columns both use the hint
            ' 名称, so both preselect the same first matching column.
            FillCombo(cmbCodeColumn, columns, "编码", "序号")
            FillCombo(cmbSectionColumn, columns, "名称")
            FillCombo(cmbUnitColumn, columns, "名称")
        End Sub

        ''' <summary>
        ''' The first column whose header holds one of the hints is preselected.
        ''' </summary>
        Private Shared Sub FillCombo(combo As ComboBox, columns As List(Of BillGroupByCodeColumnOption), ParamArray hints As String())
            combo.Items.Clear()
            combo.DisplayMember = "DisplayText"
            combo.Items.AddRange(columns.ToArray())
            ' Hints are tried in order and the first hint that matches keeps the choice: with 序号
            ' in A and 项目编码 in B, the hints 编码 then 序号 pick B.
            For Each hint In hints
                Dim match = columns.FirstOrDefault(Function(c) c.HeaderText.Contains(hint))
                If match IsNot Nothing AndAlso combo.SelectedItem Is Nothing Then combo.SelectedItem = match
            Next
        End Sub

        Private Shared Function GetSelectedColumnIndex(combo As ComboBox) As Integer
            Dim column = TryCast(combo.SelectedItem, BillGroupByCodeColumnOption)
            Return If(column Is Nothing, 0, column.ColumnIndex)
        End Function

        ''' <summary>
        ''' Checks the start row and the three columns and keeps them for the clean. False when a
        ''' value is missing; with showMessage the reason is shown.
        ''' </summary>
        Public Function TryCommitSelections(showMessage As Boolean) As Boolean
            Dim startRowValue As Integer
            Dim errorMessage As String = ""
            ' Checks stop at the first failure, so only one message is shown per attempt.
            If Not Integer.TryParse(txtStartRow.Text.Trim(), startRowValue) OrElse startRowValue < 1 Then
                errorMessage = "请输入大于 0 的起始行。"
            ElseIf GetSelectedColumnIndex(cmbCodeColumn) <= 0 Then
                errorMessage = "请选择项目编码列或序号列。"
            ElseIf GetSelectedColumnIndex(cmbSectionColumn) <= 0 OrElse GetSelectedColumnIndex(cmbUnitColumn) <= 0 Then
                errorMessage = "请选择分部工程列和单位/区域/范围工程列。"
            End If

            If errorMessage.Length > 0 Then
                If showMessage Then MessageBox.Show(Me, errorMessage, "清单数据清洗", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' Writes the backing fields of the read-only properties.
            _StartRow = startRowValue
            _CodeColumnIndex = GetSelectedColumnIndex(cmbCodeColumn)
            _SectionColumnIndex = GetSelectedColumnIndex(cmbSectionColumn)
            _UnitColumnIndex = GetSelectedColumnIndex(cmbUnitColumn)
            Return True
        End Function

        Private Sub BtnOK_Click(sender As Object, e As EventArgs)
            If Not TryCommitSelections(True) Then Return
            ' Setting DialogResult closes the modal dialog; a failed check leaves it open.
            Me.DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace
