' Carries the state that one audit pass shares with its rules: the Excel range being scanned, a
' cache of its A1 formulas, R1C1 formulas and Value2 values that is read on first use, and the
' growing issue list. Rules read the cached arrays, where index (1,1) is the range's top-left
' cell. They map array positions back to cells with GetCellFromArray and report findings through
' AddIssue. AddIssue collects the cell's location defensively and drops an issue when its
' worksheet row has an empty or zero total quantity in the mapped column. Each kept issue gets the
' next IssueIndex. Range must be set before any cached property is first read, because each
' property is read once and then kept.
Imports Microsoft.Office.Interop.Excel

Public Class AuditScanContext
    Public Property ExcelApp As Microsoft.Office.Interop.Excel.Application
    Public Property Range As Microsoft.Office.Interop.Excel.Range
    '每条问题生成自增序号
    Public Property Issues As List(Of FormulaAuditIssueRow)
    ''' <summary>
    ''' Advanced only after an issue is actually added, so issues dropped by the total-quantity
    ''' filter leave no gap in the numbering; it starts at 0 unless the creator sets it.
    ''' </summary>
    Public Property IssueIndex As Integer

    Public Property TotalSheetRules As List(Of String) ' 合计表配置规则
    ' 当前表所属类别，如 “公式体检”
    Public Property CategoryName As String = "公式体检"
    ' 列映射（按需使用）
    Public Property ColumnMapping As AuditColumnMapping
    ' 延迟加载缓存（避免重复读Excel）
    Private _formulaA1 As Object(,)
    Private _formulaR1C1 As Object(,)
    Private _values As Object(,)
    ''' <summary>
    ''' The flags are separate from the arrays because a failed read caches Nothing; without them
    ''' the range would be read from Excel again on every access.
    ''' </summary>
    Private _formulaA1Loaded As Boolean = False
    Private _formulaR1C1Loaded As Boolean = False
    Private _valuesLoaded As Boolean = False

    Public ReadOnly Property FormulaA1 As Object(,)
        Get
            If Not _formulaA1Loaded Then
                ' Reads the whole range in one COM call; later rule scans reuse this array instead
                ' of touching cells one by one.
                _formulaA1 = GetRangeFormula2D(Me.Range, False)
                _formulaA1Loaded = True
            End If
            Return _formulaA1
        End Get
    End Property

    Public ReadOnly Property FormulaR1C1 As Object(,)
        Get
            If Not _formulaR1C1Loaded Then
                _formulaR1C1 = GetRangeFormula2D(Me.Range, True)
                _formulaR1C1Loaded = True
            End If
            Return _formulaR1C1
        End Get
    End Property

    Public ReadOnly Property Values As Object(,)
        Get
            If Not _valuesLoaded Then
                _values = GetRangeValues2D(Me.Range)
                _valuesLoaded = True
            End If
            Return _values
        End Get
    End Property
    ''' <summary>
    ''' Builds one FormulaAuditIssueRow for the given cell and appends it to Issues. Each location
    ''' field is read in its own Try, so a failing COM call leaves only that field at its default
    ''' (empty text or 0) while the other fields are still filled.
    ''' </summary>
    Public Sub AddIssue(severity As String,
                    ruleName As String,
                    cell As Microsoft.Office.Interop.Excel.Range,
                    summary As String,
                    detail As String,
                    Optional canAutoFix As Boolean = False,
                    Optional suggestedAddress As String = Nothing,
                    Optional currentRefAddress As String = Nothing)

        Dim sheetName As String = ""
        Dim workbookName As String = ""
        Dim address As String = ""
        Dim row As Integer = 0
        Dim col As Integer = 0
        Dim formula As String = ""

        Try
            If cell IsNot Nothing Then
                Try
                    ' TryCast plus ?. yields Nothing rather than an error when Worksheet is not a
                    ' Worksheet, and If(...,"") turns that into empty text.
                    sheetName = If((TryCast(cell.Worksheet, Microsoft.Office.Interop.Excel.Worksheet))?.Name, "")
                Catch
                End Try
                Try
                    ' The workbook is taken as the worksheet's Parent; this name, together with
                    ' the sheet name, is what TryGetWorksheet later uses to find the cell again.
                    workbookName = If((TryCast(TryCast(cell.Worksheet, Microsoft.Office.Interop.Excel.Worksheet)?.Parent, Microsoft.Office.Interop.Excel.Workbook))?.Name, "")
                Catch
                End Try
                Try
                    ' Address(False, False) gives a relative address such as C7, without dollar
                    ' signs.
                    address = cell.Address(False, False)
                Catch
                End Try
                Try
                    row = cell.Row
                Catch
                End Try
                Try
                    col = cell.Column
                Catch
                End Try
                Try
                    formula = If(cell.Formula, "").ToString()
                Catch
                End Try
            End If
        Catch ex As Exception
            ' 保底：发生异常也继续生成 issue（避免整个扫描停止）
        End Try

        Dim issue As New FormulaAuditIssueRow()
        issue.Index = IssueIndex
        issue.Category = CategoryName
        issue.Severity = severity
        issue.RuleName = ruleName
        issue.WorkbookName = workbookName
        issue.WorksheetName = sheetName
        issue.Address = address
        issue.Row = row
        issue.Column = col
        issue.Summary = summary
        issue.Detail = detail
        issue.Formula = formula
        issue.CanAutoFix = canAutoFix
        issue.SuggestedAddress = suggestedAddress
        issue.CurrentRefAddress = currentRefAddress

        ' The filter works on the worksheet row. A null cell leaves row at 0, which the filter
        ' treats as not skipped, so such issues are kept.
        If ShouldSkipIssueRow(row) Then
            Return
        End If

        Issues.Add(issue)
        IssueIndex += 1
    End Sub

    '=================== 从缓存数组拿一个单元格
    Public Function GetCellFromArray(r As Integer, c As Integer) As Microsoft.Office.Interop.Excel.Range
        ' Range.Cells(r, c) counts from the range's own top-left cell, so it matches the cached
        ' array. For a range starting at B5, (1,1) is B5 and (3,2) is C7.
        Try
            Return TryCast(Me.Range.Cells(r, c), Microsoft.Office.Interop.Excel.Range)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the total-quantity cell of a cached row. The mapped column letter is turned into a
    ''' worksheet column number and shifted by the range's first column. For example, a letter
    ''' mapping to column 6 in a range starting at column 2 gives array column 6-2+1=5. The function
    ''' answers False (keep the row) whenever the mapping, range, cache or column falls outside what
    ''' can be checked.
    ''' </summary>
    Public Function IsSkippedByTotalQuantityArrayRow(arrayRow As Integer) As Boolean
        If Me.ColumnMapping Is Nothing OrElse String.IsNullOrWhiteSpace(Me.ColumnMapping.ColTotalQty) Then Return False
        If arrayRow <= 0 Then Return False
        If Me.Range Is Nothing Then Return False

        Dim vals = Me.Values
        If vals Is Nothing Then Return False

        Dim baseCol As Integer
        Try
            baseCol = Me.Range.Column
        Catch
            Return False
        End Try

        Dim rowCount = vals.GetLength(0)
        Dim colCount = vals.GetLength(1)
        If arrayRow < 1 OrElse arrayRow > rowCount Then Return False

        Dim totalQtyCol = FormulaAuditEngine.ColumnLetterToIndex(Me.ColumnMapping.ColTotalQty)
        If totalQtyCol <= 0 Then Return False

        Dim arrayCol = totalQtyCol - baseCol + 1
        If arrayCol < 1 OrElse arrayCol > colCount Then Return False

        Return IsEmptyOrZeroValue(vals(arrayRow, arrayCol))
    End Function

    ''' <summary>
    ''' Converts a worksheet row to a cached array row. For example, row 12 in a range starting at
    ''' row 5 is array row 8. If the cache does not say skip, the cell is read from the worksheet
    ''' directly, so rows and columns outside the scanned range are still checked.
    ''' </summary>
    Public Function IsSkippedByTotalQuantityWorksheetRow(worksheetRow As Integer) As Boolean
        If Me.ColumnMapping Is Nothing OrElse String.IsNullOrWhiteSpace(Me.ColumnMapping.ColTotalQty) Then Return False
        If worksheetRow <= 0 Then Return False
        If Me.Range Is Nothing Then Return False

        Dim baseRow As Integer
        Try
            baseRow = Me.Range.Row
        Catch
            Return False
        End Try

        Dim arrayRow = worksheetRow - baseRow + 1
        If IsSkippedByTotalQuantityArrayRow(arrayRow) Then
            Return True
        End If

        Dim totalQtyCol = FormulaAuditEngine.ColumnLetterToIndex(Me.ColumnMapping.ColTotalQty)
        If totalQtyCol <= 0 Then Return False

        ' Any COM failure here keeps the row rather than dropping the issue.
        Try
            Dim ws = Me.Range.Worksheet
            If ws Is Nothing Then Return False
            Dim cell = TryCast(ws.Cells(worksheetRow, totalQtyCol), Microsoft.Office.Interop.Excel.Range)
            If cell Is Nothing Then Return False
            Return IsEmptyOrZeroValue(cell.Value2)
        Catch
            Return False
        End Try
    End Function

    Private Function ShouldSkipIssueRow(worksheetRow As Integer) As Boolean
        Return IsSkippedByTotalQuantityWorksheetRow(worksheetRow)
    End Function

    ''' <summary>
    ''' Nothing, blank text, or a number whose size is below 1e-7 counts as empty. For example,
    ''' 5E-08 and "  " are empty, while 0.001 and non-numeric text are not.
    ''' </summary>
    Private Shared Function IsEmptyOrZeroValue(value As Object) As Boolean
        If value Is Nothing Then Return True

        Dim text = Convert.ToString(value)
        If String.IsNullOrWhiteSpace(text) Then Return True

        Dim dblValue As Double
        If Double.TryParse(text.Trim(), dblValue) Then
            Return Math.Abs(dblValue) < 0.0000001
        End If

        Return False
    End Function

    ''' <summary>
    ''' Reading Formula or FormulaR1C1 from a multi-cell range returns a 2D array in one call; a
    ''' failed read yields Nothing.
    ''' </summary>
    Private Shared Function GetRangeFormula2D(rng As Microsoft.Office.Interop.Excel.Range, useR1C1 As Boolean) As Object(,)
        If rng Is Nothing Then Return Nothing
        Dim v As Object = Nothing
        Try
            If useR1C1 Then v = rng.FormulaR1C1 Else v = rng.Formula
        Catch
            v = Nothing
        End Try
        Return NormalizeToArray2D(v)
    End Function

    Private Shared Function GetRangeValues2D(rng As Microsoft.Office.Interop.Excel.Range) As Object(,)
        If rng Is Nothing Then Return Nothing
        Dim v As Object = Nothing
        Try
            v = rng.Value2
        Catch
            v = Nothing
        End Try
        Return NormalizeToArray2D(v)
    End Function

    ''' <summary>
    ''' Gives callers one shape to index. Multi-cell reads from Excel already come back as 1-based
    ''' 2D arrays and are returned as they are. A single-cell read returns a bare value, which is
    ''' wrapped so that the value sits at (1,1).
    ''' </summary>
    Private Shared Function NormalizeToArray2D(v As Object) As Object(,)
        If v Is Nothing Then Return Nothing

        Dim arr = TryCast(v, Array)
        If arr IsNot Nothing Then
            Try
                If arr.Rank = 2 Then
                    Return CType(arr, Object(,))
                End If
                If arr.Rank = 1 AndAlso arr.Length = 1 Then
                    ' Dim a(1, 1) sets upper bounds of 1, so the array runs 0..1 in both
                    ' dimensions and only (1,1) holds data; the index-0 slots stay Nothing.
                    Dim a(1, 1) As Object
                    a(1, 1) = arr.GetValue(0)
                    Return a
                End If
            Catch
                Return Nothing
            End Try
        End If

        ' Scalars land here, as do arrays that are neither 2D nor single-element 1D; such an array
        ' is stored whole as one value at (1,1).
        Try
            Dim a(1, 1) As Object
            a(1, 1) = v
            Return a
        Catch
            Return Nothing
        End Try
    End Function

End Class
