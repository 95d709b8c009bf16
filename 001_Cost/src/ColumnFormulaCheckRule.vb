' Checks, row by row, that a target column equals the product of one or more factor columns,
' optionally plus an addend column, and reports each mismatch over 0.01 as a Medium issue on the
' target cell. Keys become sheet column letters through the context's column mapping, then array
' positions by subtracting the range's left column and top row. Any key that cannot be resolved,
' or a column outside the array, ends the scan with no issues. Rows where the target and every
' input read as zero are skipped.
Imports System
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 通用列公式校验规则
''' 检查目标列的值是否等于多个因子列相乘的结果
''' </summary>
Public Class ColumnFormulaCheckRule
    Implements IAuditRule

    Private ReadOnly _ruleName As String
    Private ReadOnly _targetKey As String       ' 映射键（如"ColTotal"）
    ''' <summary>
    ''' Factor values are multiplied in array order; each key must resolve to a column inside the
    ''' scanned range, or the whole scan is abandoned.
    ''' </summary>
    Private ReadOnly _factorKeys As String()    ' 映射键数组（如 {"ColTotalQty"}）
    Private ReadOnly _addendKey As String       ' 可选加数列映射键（如"ColOtherTotal"），为Nothing时不加
    Private ReadOnly _formulaDesc As String     ' 公式描述，用于错误信息
    Private _Enabled As Boolean = True          ' 规则是否启用

    Public Sub New(ruleName As String, targetColumnKey As String, factorColumnKeys As String(), formulaDesc As String,
                   Optional addendColumnKey As String = Nothing)
        _ruleName = ruleName
        _targetKey = targetColumnKey
        _factorKeys = factorColumnKeys
        _addendKey = addendColumnKey
        _formulaDesc = formulaDesc
    End Sub

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return _ruleName
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "Medium"
        End Get
    End Property

    Public Property Enabled As Boolean Implements IAuditRule.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the letter held in the mapping property that matches the key; an unknown or
    ''' misspelled key returns an empty string, which makes Scan stop before any row is checked.
    ''' </summary>
    Private Shared Function ResolveColumnLetter(mapping As AuditColumnMapping, key As String) As String
        Select Case key
            Case "ColName" : Return mapping.ColName
            Case "ColFeature" : Return mapping.ColFeature
            Case "ColUnit" : Return mapping.ColUnit
            Case "ColTotalQty" : Return mapping.ColTotalQty
            Case "ColUnitPrice" : Return mapping.ColUnitPrice
            Case "ColLossRate" : Return mapping.ColLossRate
            Case "ColMaterialPrice" : Return mapping.ColMaterialPrice
            Case "ColOtherPrice" : Return mapping.ColOtherPrice
            Case "ColMaterialTotal" : Return mapping.ColMaterialTotal
            Case "ColOtherTotal" : Return mapping.ColOtherTotal
            Case "ColTotal" : Return mapping.ColTotal
            Case "ColBrand" : Return mapping.ColBrand
            Case Else : Return ""
        End Select
    End Function

    Public Sub [Scan](context As AuditScanContext) Implements IAuditRule.Scan
        If context.ColumnMapping Is Nothing Then Return
        Dim mapping As AuditColumnMapping = context.ColumnMapping

        ' 解析目标列
        Dim targetLetter As String = ResolveColumnLetter(mapping, _targetKey)
        If String.IsNullOrWhiteSpace(targetLetter) Then Return
        Dim targetIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(targetLetter)
        If targetIdx <= 0 Then Return

        ' 解析因子列索引
        Dim factorIdxList As New List(Of Integer)
        For Each fk As String In _factorKeys
            Dim factorLetter As String = ResolveColumnLetter(mapping, fk)
            If String.IsNullOrWhiteSpace(factorLetter) Then Return
            Dim factorIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(factorLetter)
            If factorIdx <= 0 Then Return
            factorIdxList.Add(factorIdx)
        Next

        Dim arr As Object(,) = context.Values
        If arr Is Nothing Then Return

        Dim rng As Range = context.Range
        Dim rangeTopRow As Integer = 0
        Dim rangeLeftCol As Integer = 0
        ' Reading Row or Column from the COM range can throw; either failure ends the scan with
        ' nothing reported.
        Try
            rangeTopRow = rng.Row
        Catch
            Return
        End Try
        Try
            rangeLeftCol = rng.Column
        Catch
            Return
        End Try

        Dim totalRows As Integer = arr.GetLength(0)
        Dim totalCols As Integer = arr.GetLength(1)
        ' Converts a sheet column index to a 1-based array column: with the range starting at
        ' sheet column 3, sheet column 6 becomes array column 4 (6 - 3 + 1).
        Dim targetArrCol As Integer = targetIdx - rangeLeftCol + 1
        If targetArrCol < 1 OrElse targetArrCol > totalCols Then Return

        ' 解析因子列在数组中的列号
        Dim factorArrCols As New List(Of Integer)
        For Each fIdx As Integer In factorIdxList
            Dim fCol As Integer = fIdx - rangeLeftCol + 1
            If fCol < 1 OrElse fCol > totalCols Then Return
            factorArrCols.Add(fCol)
        Next

        ' 解析可选加数列在数组中的列号
        Dim addendArrCol As Integer = -1
        If Not String.IsNullOrWhiteSpace(_addendKey) Then
            Dim addendLetter As String = ResolveColumnLetter(mapping, _addendKey)
            If String.IsNullOrWhiteSpace(addendLetter) Then Return
            Dim addendIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(addendLetter)
            If addendIdx <= 0 Then Return
            addendArrCol = addendIdx - rangeLeftCol + 1
            If addendArrCol < 1 OrElse addendArrCol > totalCols Then Return
        End If

        ' Rows are mapped like columns: StartRow 5 with the range starting at row 2 gives array
        ' row 4; a StartRow above the range is clamped to its first row.
        Dim arrStartRow As Integer = mapping.StartRow - rangeTopRow + 1
        If arrStartRow < 1 Then arrStartRow = 1

        For r As Integer = arrStartRow To totalRows
            Dim targetVal As Double = SafeDouble(arr(r, targetArrCol))

            ' 计算期望值：所有因子相乘
            Dim expected As Double = 1.0
            ' A row is treated as blank only when the target, every factor and the addend all read
            ' as zero; because SafeDouble turns empty or non-numeric cells into 0, text-only rows
            ' are skipped too.
            Dim isAllZeroRow As Boolean = (targetVal = 0)
            For Each fac As Integer In factorArrCols
                Dim fv As Double = SafeDouble(arr(r, fac))
                expected *= fv
                If fv <> 0 Then isAllZeroRow = False
            Next
            ' 加数列加法（如 合计 = 工程量 × 单价 + 其他费用）
            If addendArrCol > 0 Then
                Dim addendVal As Double = SafeDouble(arr(r, addendArrCol))
                expected += addendVal
                If addendVal <> 0 Then isAllZeroRow = False
            End If

            ' 跳过全空行
            If isAllZeroRow Then Continue For

            ' 检查目标值 vs 期望值
            Dim delta As Double = Math.Abs(targetVal - expected)
            ' Differences up to 0.01 are tolerated: target 100.005 against expected 100 passes,
            ' while target 120 against 10 × 12.5 = 125 gives delta 5 and is reported.
            If delta > 0.01 Then
                Dim cell As Range = context.GetCellFromArray(r, targetArrCol)
                ' 不检查合计行边框——合计行有斜线边框但仍需公式校验
                Dim desc As String = _ruleName & "不符：当前=" & targetVal.ToString("F2") & "，应为 " & _formulaDesc & "=" & expected.ToString("F2")
                ' Converts the array row back to the sheet row: array row 4 in a range starting at
                ' row 2 is sheet row 5.
                Dim detail As String = "差额=" & delta.ToString("F2") & "，行" & CStr(rangeTopRow + r - 1)
                context.AddIssue(DefaultSeverity, Name, cell, desc, detail, False, Nothing, Nothing)
            End If
        Next r
    End Sub

    Private Shared Function SafeDouble(v As Object) As Double
        If v Is Nothing Then Return 0
        Try
            Return Convert.ToDouble(v)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' This rule has no automatic correction; the result is always False.
    ''' </summary>
    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function
End Class
