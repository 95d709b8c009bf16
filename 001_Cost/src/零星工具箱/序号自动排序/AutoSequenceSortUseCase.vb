' Renumbers one sequence column on the active Excel worksheet. Execute checks the options against
' the sheet's value bounds from TryGetWorksheetBounds. It then reads everything from the start row
' to the last row, across all used columns, into one 1-based array. For each row it decides
' whether to number the row, clear it, or clear it and restart the counter, based on the project
' name and feature columns or, when neither is set, on the existing sequence value. The whole
' column is written back in one assignment while screen updating and events are off, and both are
' restored in a Finally block. TryCollectUndoTargetRange repeats Execute's first checks to return
' the same sequence-column range that Execute overwrites.
Imports System.Globalization
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.序号自动排序
Public NotInheritable Class AutoSequenceSortUseCase
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both ReadSelection overloads only forward to AutoSequenceSortExcelSelectionHelper and add no
    ''' logic of their own.
    ''' </summary>
    Public Shared Function ReadSelection(app As Application) As AutoSequenceSortSelectionInfo
        Return AutoSequenceSortExcelSelectionHelper.ReadSelectionInfo(app)
    End Function

    Public Shared Function ReadSelection(target As Range) As AutoSequenceSortSelectionInfo
        Return AutoSequenceSortExcelSelectionHelper.CreateSelectionInfo(target)
    End Function

    ''' <summary>
    ''' Returns Nothing on success with targetRange set, or a failure result with targetRange left
    ''' Nothing. It does not check the reference columns, so Execute can still reject options that
    ''' pass here.
    ''' </summary>
    Friend Shared Function TryCollectUndoTargetRange(app As Application, options As AutoSequenceSortOptions, ByRef targetRange As Range) As AutoSequenceSortExecutionResult
        targetRange = Nothing
        If app Is Nothing Then
            Return AutoSequenceSortExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", AutoSequenceSortMessageKind.Error)
        End If

        ' Options of Nothing fall back to a new default AutoSequenceSortOptions before Clone is
        ' called.
        Dim settings As AutoSequenceSortOptions = If(options, New AutoSequenceSortOptions()).Clone()
        If settings.SequenceColumnIndex <= 0 Then
            Return AutoSequenceSortExecutionResult.Fail("序号列无效，请重新选择。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
        End If

        If settings.StartRowIndex < 1 Then
            Return AutoSequenceSortExecutionResult.Fail("序号起始行必须大于等于 1。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
        End If

        Dim ws As Worksheet = Nothing
        Try
            ' TryCast yields Nothing when the active sheet is not a Worksheet, such as a chart
            ' sheet, and a COM exception is also mapped to Nothing.
            ws = TryCast(app.ActiveSheet, Worksheet)
        Catch
            ws = Nothing
        End Try

        If ws Is Nothing Then
            Return AutoSequenceSortExecutionResult.Fail("请先切换到需要处理的工作表。", "序号自动排序", AutoSequenceSortMessageKind.Information)
        End If

        Dim lastRow As Long = 0
        Dim lastCol As Long = 0
        If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then
            Return AutoSequenceSortExecutionResult.Fail("当前工作表中没有可处理的数据。", "序号自动排序", AutoSequenceSortMessageKind.Information)
        End If

        ' A start row below the last row that holds a value leaves nothing to number.
        If settings.StartRowIndex > lastRow Then
            Return AutoSequenceSortExecutionResult.Fail($"从第 {settings.StartRowIndex} 行开始没有可处理的数据。", "序号自动排序", AutoSequenceSortMessageKind.Information)
        End If

        If settings.SequenceColumnIndex > lastCol Then
            Return AutoSequenceSortExecutionResult.Fail("序号列超出当前工作表范围。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
        End If

        ' The range spans the start row to the last row in the sequence column. For example, start
        ' 5, last row 40 and column 1 give A5:A40, which is 36 cells.
        Try
            targetRange = ws.Range(
                ws.Cells(settings.StartRowIndex, settings.SequenceColumnIndex),
                ws.Cells(lastRow, settings.SequenceColumnIndex))
        Catch
            targetRange = Nothing
        End Try

        If targetRange Is Nothing Then
            Return AutoSequenceSortExecutionResult.Fail("无法定位序号列。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
        End If

        ' Nothing is the success signal here, not a result object.
        Return Nothing
    End Function

    Public Shared Function Execute(app As Application, options As AutoSequenceSortOptions) As AutoSequenceSortExecutionResult
        ' Any exception that is not handled by an inner block becomes a failure of the Error kind.
        Try
            If app Is Nothing Then
                Return AutoSequenceSortExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", AutoSequenceSortMessageKind.Error)
            End If

            Dim settings As AutoSequenceSortOptions = If(options, New AutoSequenceSortOptions()).Clone()
            If settings.SequenceColumnIndex <= 0 Then
                Return AutoSequenceSortExecutionResult.Fail("序号列无效，请重新选择。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            If settings.StartRowIndex < 1 Then
                Return AutoSequenceSortExecutionResult.Fail("序号起始行必须大于等于 1。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            Dim ws As Worksheet = Nothing
            Try
                ws = TryCast(app.ActiveSheet, Worksheet)
            Catch
                ws = Nothing
            End Try

            If ws Is Nothing Then
                Return AutoSequenceSortExecutionResult.Fail("请先切换到需要处理的工作表。", "序号自动排序", AutoSequenceSortMessageKind.Information)
            End If

            Dim lastRow As Long = 0
            Dim lastCol As Long = 0
            If Not TryGetWorksheetBounds(ws, lastRow, lastCol) Then
                Return AutoSequenceSortExecutionResult.Fail("当前工作表中没有可处理的数据。", "序号自动排序", AutoSequenceSortMessageKind.Information)
            End If

            If settings.StartRowIndex > lastRow Then
                Return AutoSequenceSortExecutionResult.Fail($"从第 {settings.StartRowIndex} 行开始没有可处理的数据。", "序号自动排序", AutoSequenceSortMessageKind.Information)
            End If

            If settings.SequenceColumnIndex > lastCol Then
                Return AutoSequenceSortExecutionResult.Fail("序号列超出当前工作表范围。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' A reference index of 0 or less passes these checks and counts as an unused column
            ' later, because GetMatrixValue returns Nothing for it.
            If settings.ProjectNameColumnIndex > lastCol Then
                Return AutoSequenceSortExecutionResult.Fail("项目名称列超出当前工作表范围。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            If settings.ProjectFeatureColumnIndex > lastCol Then
                Return AutoSequenceSortExecutionResult.Fail("项目特征列超出当前工作表范围。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' When a reference column is unused (0), it cannot equal a sequence column that is
            ' already known to be greater than 0, so only a real clash triggers this.
            If settings.SequenceColumnIndex = settings.ProjectNameColumnIndex OrElse settings.SequenceColumnIndex = settings.ProjectFeatureColumnIndex Then
                Return AutoSequenceSortExecutionResult.Fail("序号列不能与参考列相同。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' Both indexes must be positive, so two unused columns at 0 are not reported as the
            ' same column.
            If settings.ProjectNameColumnIndex > 0 AndAlso settings.ProjectFeatureColumnIndex > 0 AndAlso
               settings.ProjectNameColumnIndex = settings.ProjectFeatureColumnIndex Then
                Return AutoSequenceSortExecutionResult.Fail("项目名称列和项目特征列不能选择同一列。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' For example, start row 5 and last row 40 give 36 rows. totalCols spans from column 1
            ' to the last used column.
            Dim totalRows As Integer = CInt(lastRow - settings.StartRowIndex + 1)
            Dim totalCols As Integer = CInt(lastCol)
            If totalRows <= 0 OrElse totalCols <= 0 Then
                Return AutoSequenceSortExecutionResult.Fail("当前工作表中没有可处理的数据。", "序号自动排序", AutoSequenceSortMessageKind.Information)
            End If

            Dim rng As Range = Nothing
            Try
                ' The read starts at column 1 rather than at the reference columns because
                ' IsRowEmpty needs every used column of each row.
                rng = ws.Range(ws.Cells(settings.StartRowIndex, 1), ws.Cells(lastRow, lastCol))
            Catch
                rng = Nothing
            End Try

            If rng Is Nothing Then
                Return AutoSequenceSortExecutionResult.Fail("无法读取当前工作表数据。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' Row 1 of values is the start row, so worksheet row r sits at r - StartRowIndex + 1.
            ' Column indexes match worksheet columns directly.
            Dim values As Object(,) = ReadRangeValues(rng, totalRows, totalCols)
            If values Is Nothing Then
                Return AutoSequenceSortExecutionResult.Fail("无法读取工作表内容。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
            End If

            ' Both flags default to True, so if reading the current setting fails, the Finally
            ' block restores True.
            Dim originalScreenUpdating As Boolean = True
            Dim originalEnableEvents As Boolean = True
            Dim changedCount As Integer = 0
            Dim clearedRowCount As Integer = 0
            Dim numberedRowCount As Integer = 0

            ' The Finally block also runs for the early Returns inside, when the range lookup or
            ' the write fails.
            Try
                Try
                    originalScreenUpdating = app.ScreenUpdating
                Catch
                End Try

                Try
                    originalEnableEvents = app.EnableEvents
                Catch
                End Try

                Try
                    app.ScreenUpdating = False
                Catch
                End Try

                Try
                    app.EnableEvents = False
                Catch
                End Try

                ' sequenceOutput is a zero-based n-by-1 array. Row offset k of values goes into
                ' index k - 1, and the array matches the shape of the single-column target range.
                Dim rowCount As Integer = totalRows - 1
                Dim sequenceOutput(0 To rowCount, 0 To 0) As Object
                Dim currentSequenceNumber As Integer = 1
                ' Reference mode is on when either reference column is set. Without it, rows are
                ' numbered only where the sequence cell already holds data, and the counter never
                ' restarts.
                Dim useReferenceColumns As Boolean = settings.ProjectNameColumnIndex > 0 OrElse settings.ProjectFeatureColumnIndex > 0
                For rowOffset As Integer = 1 To totalRows
                    ' row is an offset into values, not a worksheet row number.
                    Dim row As Integer = rowOffset
                    Dim sequenceValue As Object = GetMatrixValue(values, row, settings.SequenceColumnIndex)
                    Dim hasProjectNameData As Boolean = HasCellData(GetMatrixValue(values, row, settings.ProjectNameColumnIndex))
                    Dim hasProjectFeatureData As Boolean = HasCellData(GetMatrixValue(values, row, settings.ProjectFeatureColumnIndex))
                    Dim isEmptyRow As Boolean = IsRowEmpty(values, row, totalCols)
                    Dim resetSequence As Boolean = ShouldResetSequence(useReferenceColumns, settings.ProjectNameColumnIndex, settings.ProjectFeatureColumnIndex, hasProjectNameData, hasProjectFeatureData, isEmptyRow)
                    Dim numberRow As Boolean = ShouldNumberRow(sequenceValue, useReferenceColumns, settings.ProjectNameColumnIndex, settings.ProjectFeatureColumnIndex, hasProjectNameData, hasProjectFeatureData, isEmptyRow)

                    ' A reset takes priority over numbering. For example, with both reference
                    ' columns set, the row pattern (name and feature), (other data only), (name
                    ' only), (name and feature) gives 1, 2, blank, 1. Every blank written is
                    ' counted as cleared, whether it comes from a reset or from the final else
                    ' branch.
                    If resetSequence Then
                        sequenceOutput(row - 1, 0) = ""
                        clearedRowCount += 1
                        ' Nothing converts to an empty Integer?, so this counts a change only when
                        ' the old cell held non-blank data.
                        If Not SequenceValueEquals(sequenceValue, Nothing) Then
                            changedCount += 1
                        End If
                        currentSequenceNumber = 1
                    ElseIf numberRow Then
                        sequenceOutput(row - 1, 0) = currentSequenceNumber
                        numberedRowCount += 1
                        ' The comparison is numeric, so an existing text "3" or 3.0 in a row that
                        ' gets 3 is not counted as a change.
                        If Not SequenceValueEquals(sequenceValue, currentSequenceNumber) Then
                            changedCount += 1
                        End If
                        currentSequenceNumber += 1
                    Else
                        sequenceOutput(row - 1, 0) = ""
                        clearedRowCount += 1
                        If Not SequenceValueEquals(sequenceValue, Nothing) Then
                            changedCount += 1
                        End If
                    End If
                Next

                ' This is the same range that TryCollectUndoTargetRange returns for these options.
                Dim sequenceRange As Range = Nothing
                Try
                    sequenceRange = ws.Range(
                        ws.Cells(settings.StartRowIndex, settings.SequenceColumnIndex),
                        ws.Cells(lastRow, settings.SequenceColumnIndex))
                Catch
                    sequenceRange = Nothing
                End Try

                If sequenceRange Is Nothing Then
                    Return AutoSequenceSortExecutionResult.Fail("无法定位序号列。", "序号自动排序", AutoSequenceSortMessageKind.Warning)
                End If

                Try
                    ' The whole-number format is applied before writing, and a failure to set it
                    ' is ignored.
                    sequenceRange.NumberFormat = "0"
                Catch
                End Try

                Try
                    ' A one-row block writes its single element as a scalar into the first cell.
                    If totalRows = 1 Then
                        sequenceRange.Cells(1, 1).Value2 = sequenceOutput(0, 0)
                    Else
                        sequenceRange.Value2 = sequenceOutput
                    End If
                Catch ex As Exception
                    Return AutoSequenceSortExecutionResult.Fail($"写入序号失败：{ex.Message}", "序号自动排序", AutoSequenceSortMessageKind.Warning)
                End Try
            Finally
                Try
                    app.ScreenUpdating = originalScreenUpdating
                Catch
                End Try
                Try
                    app.EnableEvents = originalEnableEvents
                Catch
                End Try
            End Try

            ' Success is reached only after the write completes, and its counts cover every row
            ' from the start row to the last row.
            Return AutoSequenceSortExecutionResult.Success(settings.StartRowIndex, changedCount, numberedRowCount, clearedRowCount)
        Catch ex As Exception
            Return AutoSequenceSortExecutionResult.Fail($"序号自动排序失败：{ex.Message}", "错误", AutoSequenceSortMessageKind.Error)
        End Try
    End Function

    ''' <summary>
    ''' Searching for "*" backwards from A1 wraps around to the last cell holding a value. Searching
    ''' by rows gives the last row, and searching by columns gives the last column. Cells that only
    ''' carry formatting are ignored. The function returns False when the sheet has no values or
    ''' Find throws.
    ''' </summary>
    Private Shared Function TryGetWorksheetBounds(ws As Worksheet, ByRef lastRow As Long, ByRef lastCol As Long) As Boolean
        lastRow = 0
        lastCol = 0

        If ws Is Nothing Then Return False

        Try
            Dim lastCell As Range = ws.Cells.Find(
                What:="*",
                After:=ws.Cells(1, 1),
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByRows,
                SearchDirection:=XlSearchDirection.xlPrevious)

            If lastCell IsNot Nothing Then
                lastRow = lastCell.Row
            End If

            Dim lastColCell As Range = ws.Cells.Find(
                What:="*",
                After:=ws.Cells(1, 1),
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByColumns,
                SearchDirection:=XlSearchDirection.xlPrevious)

            If lastColCell IsNot Nothing Then
                lastCol = lastColCell.Column
            End If
        Catch
            lastRow = 0
            lastCol = 0
        End Try

        Return lastRow > 0 AndAlso lastCol > 0
    End Function

    ''' <summary>
    ''' Value2 of a multi-cell range is a 1-based 2D array. A single cell returns a scalar, which is
    ''' placed at (1,1) of a 0..1 array so callers can use the same 1-based indexing. A failed cast
    ''' or a COM error returns Nothing.
    ''' </summary>
    Private Shared Function ReadRangeValues(rng As Range, rowCount As Integer, colCount As Integer) As Object(,)
        If rng Is Nothing OrElse rowCount <= 0 OrElse colCount <= 0 Then Return Nothing

        Try
            If rowCount = 1 AndAlso colCount = 1 Then
                Dim singleValue As Object = rng.Value2
                Dim singleMatrix(0 To 1, 0 To 1) As Object
                singleMatrix(1, 1) = singleValue
                Return singleMatrix
            End If

            Return TryCast(rng.Value2, Object(,))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An index of 0 or less, as for an unused reference column, or an out-of-bounds index caught
    ''' by the Try, gives Nothing, which HasCellData treats as empty.
    ''' </summary>
    Private Shared Function GetMatrixValue(values As Object(,), rowIndex As Integer, colIndex As Integer) As Object
        If values Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then Return Nothing

        Try
            Return values(rowIndex, colIndex)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Whitespace-only text counts as empty, but a numeric 0 counts as data because its text is
    ''' "0".
    ''' </summary>
    Private Shared Function HasCellData(value As Object) As Boolean
        If value Is Nothing Then Return False
        Return Not String.IsNullOrWhiteSpace(value.ToString())
    End Function

    ''' <summary>
    ''' A row is empty only if all of columns 1 to colCount are blank, including the sequence column
    ''' itself.
    ''' </summary>
    Private Shared Function IsRowEmpty(values As Object(,), rowIndex As Integer, colCount As Integer) As Boolean
        If values Is Nothing OrElse rowIndex <= 0 OrElse colCount <= 0 Then Return True
        For currentColIndex As Integer = 1 To colCount
            If HasCellData(GetMatrixValue(values, rowIndex, currentColIndex)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Resets never happen outside reference mode. In reference mode an empty row always resets.
    ''' With both columns set, a row resets when exactly one of them has data. With only one column
    ''' set, a row resets whenever that column has data, because the unused column reads as empty.
    ''' </summary>
    Private Shared Function ShouldResetSequence(useReferenceColumns As Boolean, projectNameColumnIndex As Integer, projectFeatureColumnIndex As Integer, hasProjectNameData As Boolean, hasProjectFeatureData As Boolean, isEmptyRow As Boolean) As Boolean
        If Not useReferenceColumns Then Return False

        If isEmptyRow Then Return True

        If projectNameColumnIndex > 0 AndAlso projectFeatureColumnIndex > 0 Then
            Return hasProjectNameData Xor hasProjectFeatureData
        End If

        Return hasProjectNameData OrElse hasProjectFeatureData
    End Function

    ''' <summary>
    ''' Empty rows are never numbered. With both reference columns set, a row is numbered when both
    ''' or neither has data. With one column set, a row is numbered only when that column is blank.
    ''' Without reference columns, the existing sequence value decides.
    ''' </summary>
    Private Shared Function ShouldNumberRow(currentSequenceValue As Object, useReferenceColumns As Boolean, projectNameColumnIndex As Integer, projectFeatureColumnIndex As Integer, hasProjectNameData As Boolean, hasProjectFeatureData As Boolean, isEmptyRow As Boolean) As Boolean
        If isEmptyRow Then Return False

        If useReferenceColumns Then
            If projectNameColumnIndex > 0 AndAlso projectFeatureColumnIndex > 0 Then
                If hasProjectNameData AndAlso hasProjectFeatureData Then Return True
                Return Not hasProjectNameData AndAlso Not hasProjectFeatureData
            End If

            Return Not hasProjectNameData AndAlso Not hasProjectFeatureData
        End If

        Return HasCellData(currentSequenceValue)
    End Function

    ''' <summary>
    ''' With no expected number, the cell matches when it is blank. Otherwise the trimmed text is
    ''' parsed with the invariant culture first and then the current culture, and matches within
    ''' 1e-7. For example, "3.0" equals 3, while "3a" or Nothing does not.
    ''' </summary>
    Private Shared Function SequenceValueEquals(currentValue As Object, expectedSequence As Integer?) As Boolean
        If Not expectedSequence.HasValue Then
            Return Not HasCellData(currentValue)
        End If

        If currentValue Is Nothing Then Return False

        Dim actualValue As Double
        Dim textValue As String = currentValue.ToString().Trim()
        If Double.TryParse(textValue, NumberStyles.Any, CultureInfo.InvariantCulture, actualValue) OrElse
           Double.TryParse(textValue, NumberStyles.Any, CultureInfo.CurrentCulture, actualValue) Then
            Return Math.Abs(actualValue - expectedSequence.Value) < 0.0000001R
        End If

        Return False
    End Function
End Class
End Namespace
