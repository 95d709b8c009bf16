' Flags data rows whose value in one configured column is empty, whitespace text or, when enabled,
' a number at or below zero, and reports each on that cell as a Medium issue. The key is looked up
' through the context's mapping and turned into an array column by the range's left column; rows
' start at the mapping's start row, shifted by the range's top row. Flagged cells that carry a
' diagonal border in either direction are not reported. An unresolved key, a missing array or an
' unreadable range position ends the scan with nothing reported.
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 通用列值非空检查规则
''' 检查指定列的数据行数值是否为空或小于等于0
''' 跳过有斜线边框的合计行
''' </summary>
Public Class ColumnValueCheckRule
    Implements IAuditRule

    Private ReadOnly _fieldName As String        ' 字段显示名（如"损耗率"）
    Private ReadOnly _columnKey As String        ' 映射键（如"ColLossRate"）
    ''' <summary>
    ''' When False, only emptiness is checked and any non-empty value, including text, passes.
    ''' </summary>
    Private ReadOnly _checkZeroOrNeg As Boolean  ' 是否同时检查<=0
    Private _Enabled As Boolean = True           ' 规则是否启用

    Public Sub New(fieldName As String, columnKey As String, Optional checkZeroOrNeg As Boolean = True)
        _fieldName = fieldName
        _columnKey = columnKey
        _checkZeroOrNeg = checkZeroOrNeg
    End Sub

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            ' The name depends on the mode, so the same field yields two differently named rules.
            If _checkZeroOrNeg Then
                Return _fieldName & "<=0或为空"
            Else
                Return _fieldName & "为空"
            End If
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
    ''' Only these eight keys are recognised; any other key, including name, feature, unit or
    ''' unit-price keys, returns an empty string and the scan does nothing.
    ''' </summary>
    Private Function GetColumnLetter(mapping As AuditColumnMapping) As String
        Select Case _columnKey
            Case "ColLossRate" : Return mapping.ColLossRate
            Case "ColMaterialPrice" : Return mapping.ColMaterialPrice
            Case "ColOtherPrice" : Return mapping.ColOtherPrice
            Case "ColMaterialTotal" : Return mapping.ColMaterialTotal
            Case "ColOtherTotal" : Return mapping.ColOtherTotal
            Case "ColTotal" : Return mapping.ColTotal
            Case "ColTotalQty" : Return mapping.ColTotalQty
            Case "ColBrand" : Return mapping.ColBrand
            Case Else : Return ""
        End Select
    End Function

    Public Sub [Scan](context As AuditScanContext) Implements IAuditRule.Scan
        If context.ColumnMapping Is Nothing Then Return
        Dim colLetter As String = GetColumnLetter(context.ColumnMapping)
        If String.IsNullOrWhiteSpace(colLetter) Then Return
        Dim colIdx As Integer = FormulaAuditEngine.ColumnLetterToIndex(colLetter)
        If colIdx <= 0 Then Return
        Dim startRow As Integer = context.ColumnMapping.StartRow
        Dim arr As Object(,) = context.Values
        If arr Is Nothing Then Return
        Dim rng As Range = context.Range
        Dim rangeTopRow As Integer = 0
        Dim rangeLeftCol As Integer = 0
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
        Dim arrCol As Integer = colIdx - rangeLeftCol + 1
        If arrCol < 1 OrElse arrCol > totalCols Then Return
        ' Same shift as for the column: StartRow 5 with the range at row 2 starts at array row 4,
        ' and anything below 1 is clamped to 1.
        Dim arrStartRow As Integer = startRow - rangeTopRow + 1
        If arrStartRow < 1 Then arrStartRow = 1
        For r As Integer = arrStartRow To totalRows
            Dim v As Object = arr(r, arrCol)
            Dim isInvalid As Boolean = False
            ' 空值检查
            If v Is Nothing OrElse (TypeOf v Is String AndAlso String.IsNullOrWhiteSpace(CStr(v))) Then
                isInvalid = True
            End If
            ' <=0检查
            Dim isZeroOrNeg As Boolean = False
            If Not isInvalid AndAlso _checkZeroOrNeg Then
                Try
                    Dim dv As Double = Convert.ToDouble(v)
                    If dv <= 0 Then
                        isZeroOrNeg = True
                    End If
                Catch
                    isInvalid = True
                End Try
            End If
            If isInvalid OrElse isZeroOrNeg Then
                Dim cell As Range = context.GetCellFromArray(r, arrCol)
                ' The border is read only for cells already flagged, so unflagged cells cost no
                ' extra COM calls.
                If Not HasDiagonalBorder(cell) Then
                    Dim desc As String
                    If isInvalid Then
                        desc = _fieldName & "为空"
                    Else
                        desc = _fieldName & "<= 0，值=" & If(v Is Nothing, "", v.ToString())
                    End If
                    ' The detail names the sheet column letter and the sheet row computed back
                    ' from the array row.
                    context.AddIssue(DefaultSeverity, Name, cell, desc, "列" & colLetter & "，行" & CStr(rangeTopRow + r - 1), False, Nothing, Nothing)
                End If
            End If
        Next r
    End Sub

    ''' <summary>
    ''' 判断单元格是否有斜线或反斜线边框
    ''' </summary>
    Private Shared Function HasDiagonalBorder(cell As Range) As Boolean
        ' Each direction is read in its own Try, so a COM failure on one still lets the other be
        ' checked; a null LineStyle, xlLineStyleNone or any failure counts as no border.
        If cell Is Nothing Then Return False
        Try
            Dim diagDown As Border = cell.Borders(XlBordersIndex.xlDiagonalDown)
            If diagDown IsNot Nothing AndAlso diagDown.LineStyle IsNot Nothing AndAlso
               CInt(diagDown.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                Return True
            End If
        Catch
        End Try
        Try
            Dim diagUp As Border = cell.Borders(XlBordersIndex.xlDiagonalUp)
            If diagUp IsNot Nothing AndAlso diagUp.LineStyle IsNot Nothing AndAlso
               CInt(diagUp.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Always returns False; this rule has no automatic fix.
    ''' </summary>
    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function
End Class
