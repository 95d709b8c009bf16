' Deletes the blank rows or blank columns inside the user's current Excel selection, limited to
' the part of the sheet that holds content. Execute checks that there is a selection, that it is
' one contiguous area and that it belongs to a worksheet. CreateScanBounds then intersects the
' selection with the content rectangle that GetContentBounds finds through wildcard Find searches.
' With screen updating, events and automatic calculation switched off, DeleteEmptyRows or
' DeleteEmptyColumns walks that rectangle backwards, tests each line with IsRangeBlank and deletes
' whole sheet rows or columns. The prior application settings are restored afterwards, and every
' outcome, including an exception, is returned as a BatchDeleteEmptyResult.
Imports Cost.零星工具箱.批量处理.[Shared]
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Namespace 零星工具箱.批量处理.Shared
    ''' <summary>
    ''' Holds only Shared members and is called with the Excel application object; no instance state
    ''' is kept between calls.
    ''' </summary>
    Public NotInheritable Class BatchDeleteEmptyUseCase

        ''' <summary>
        ''' Private so no instances are created outside the class.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Inclusive, 1-based sheet rectangle; used both for the sheet's content area and for the
        ''' trimmed area that is actually scanned.
        ''' </summary>
        Private Class BatchDeleteScanBounds
            Public Property StartRow As Integer
            Public Property EndRow As Integer
            Public Property StartColumn As Integer
            Public Property EndColumn As Integer
        End Class

        Public Shared Function Execute(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                       ByVal mode As BatchDeleteEmptyMode) As BatchDeleteEmptyResult
            ' Used as the caption of the result messages and inside the failure text.
            Dim featureName As String = If(mode = BatchDeleteEmptyMode.Rows, "批量删除空行", "批量删除空列")
            Try
                If app Is Nothing Then
                    Return BatchDeleteEmptyResult.Fail("未能获取 Excel 应用程序。", "错误", MessageBoxIcon.Error)
                End If

                Dim selectionRange As Microsoft.Office.Interop.Excel.Range = GetCurrentSelectionRange(app)
                If selectionRange Is Nothing Then
                    Return BatchDeleteEmptyResult.Fail("请先在 Excel 中框选需要处理的区域。", featureName, MessageBoxIcon.Asterisk)
                End If

                ' If Areas cannot be read, a single area is assumed and processing continues.
                Dim areaCount As Integer = 1
                Try
                    areaCount = selectionRange.Areas.Count
                Catch
                    areaCount = 1
                End Try

                ' The bounds below come from Row, Column, Rows.Count and Columns.Count, which
                ' describe only the first area, so multi-area selections are refused.
                If areaCount > 1 Then
                    Return BatchDeleteEmptyResult.Fail("暂不支持多区域选择，请改为一次连续框选。", featureName, MessageBoxIcon.Exclamation)
                End If

                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
                Try
                    ws = selectionRange.Worksheet
                Catch
                    ws = Nothing
                End Try

                If ws Is Nothing Then
                    Return BatchDeleteEmptyResult.Fail("请先切换到需要处理的工作表。", featureName, MessageBoxIcon.Asterisk)
                End If

                ' Example in Rows mode: selection B3:D20 with content in A1:F15 gives rows 3 to 15
                ' over columns 1 to 6, so scanCount is 13.
                Dim bounds As BatchDeleteScanBounds = CreateScanBounds(ws, selectionRange, mode)
                ' Computed in Long so the subtraction plus one cannot overflow Integer.
                Dim scanCount As Long = 0
                If bounds IsNot Nothing Then
                    scanCount = If(mode = BatchDeleteEmptyMode.Rows,
                        CLng(bounds.EndRow) - CLng(bounds.StartRow) + 1,
                        CLng(bounds.EndColumn) - CLng(bounds.StartColumn) + 1)
                End If

                ' Bounds are Nothing when the sheet is empty or the selection misses the content
                ' area; that is reported as success with zero counts, not as a failure.
                If scanCount <= 0 Then
                    Return BatchDeleteEmptyResult.Success(mode, 0, 0)
                End If

                ' These defaults are what the Finally block restores if reading the current
                ' setting throws.
                Dim oldScreenUpdating As Boolean = True
                Dim oldEnableEvents As Boolean = True
                Dim oldCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
                ' Passed ByRef to the delete routine so the undo history is invalidated just once,
                ' and only when a first deletion actually happens.
                Dim undoInvalidated As Boolean = False
                Dim deleteCount As Long = 0

                Try
                    Try
                        oldScreenUpdating = app.ScreenUpdating
                    Catch
                    End Try
                    Try
                        oldEnableEvents = app.EnableEvents
                    Catch
                    End Try
                    Try
                        oldCalculation = app.Calculation
                    Catch
                    End Try

                    ' Each setting is changed in its own Try so that one failure does not stop the
                    ' others from being applied.
                    Try
                        app.ScreenUpdating = False
                    Catch
                    End Try
                    Try
                        app.EnableEvents = False
                    Catch
                    End Try
                    Try
                        app.Calculation = XlCalculation.xlCalculationManual
                    Catch
                    End Try

                    If mode = BatchDeleteEmptyMode.Rows Then
                        deleteCount = DeleteEmptyRows(ws, bounds, undoInvalidated)
                    Else
                        deleteCount = DeleteEmptyColumns(ws, bounds, undoInvalidated)
                    End If
                Finally
                    Try
                        app.ScreenUpdating = oldScreenUpdating
                    Catch
                    End Try
                    Try
                        app.EnableEvents = oldEnableEvents
                    Catch
                    End Try
                    Try
                        app.Calculation = oldCalculation
                    Catch
                    End Try
                End Try

                ' The scanned count is the trimmed line count, not the raw size of the selection.
                Return BatchDeleteEmptyResult.Success(mode, scanCount, deleteCount)
            Catch ex As Exception
                Return BatchDeleteEmptyResult.Fail(featureName & "失败：" & ex.Message, "错误", MessageBoxIcon.Error)
            End Try
        End Function

        ''' <summary>
        ''' Builds text such as "当前选区: Sheet1!B3:D20" from a relative A1 address, leaves out the
        ''' sheet prefix when no name can be read, and falls back to "(无)" when there is no cell
        ''' selection or reading the address fails.
        ''' </summary>
        Public Shared Function GetSelectionDisplay(ByVal app As Microsoft.Office.Interop.Excel.Application) As String
            Dim selectionRange As Microsoft.Office.Interop.Excel.Range = GetCurrentSelectionRange(app)
            If selectionRange Is Nothing Then
                Return "当前选区: (无)"
            End If

            Try
                Dim sheetName As String = ""
                Try
                    sheetName = selectionRange.Worksheet.Name
                Catch
                    sheetName = ""
                End Try

                Dim address As String = selectionRange.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
                If String.IsNullOrWhiteSpace(sheetName) Then
                    Return "当前选区: " & address
                End If

                Return "当前选区: " & sheetName & "!" & address
            Catch
                Return "当前选区: (无)"
            End Try
        End Function

        Private Shared Function GetCurrentSelectionRange(ByVal app As Microsoft.Office.Interop.Excel.Application) As Microsoft.Office.Interop.Excel.Range
            If app Is Nothing Then
                Return Nothing
            End If
            Try
                ' TryCast yields Nothing when the selection is not a cell range, for example a
                ' shape or chart, which callers treat as no selection.
                Return TryCast(app.Selection, Microsoft.Office.Interop.Excel.Range)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Walks from the bottom up because each deletion shifts the rows below it upward. With
        ''' rows 5 and 6 blank, visiting 6 and then 5 removes both, whereas a top-down pass would
        ''' move row 6 into row 5 and skip it. Blankness is tested only across the bounds' columns,
        ''' but the whole sheet row is deleted.
        ''' </summary>
        Private Shared Function DeleteEmptyRows(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                                ByVal bounds As BatchDeleteScanBounds,
                                                ByRef undoInvalidated As Boolean) As Long
            Dim deleteCount As Long = 0
            If ws Is Nothing OrElse bounds Is Nothing Then Return deleteCount

            For row As Integer = bounds.EndRow To bounds.StartRow Step -1
                Dim rowRange As Microsoft.Office.Interop.Excel.Range = Nothing
                Try
                    ' The column span is the full content width from CreateScanBounds, so this
                    ' slice covers every cell in the row that the content search found.
                    rowRange = ws.Range(ws.Cells(row, bounds.StartColumn), ws.Cells(row, bounds.EndColumn))
                Catch
                    rowRange = Nothing
                End Try

                If rowRange Is Nothing OrElse Not IsRangeBlank(rowRange) Then Continue For

                ' The undo history is invalidated just before the first real deletion; if no blank
                ' row is found, it is left untouched.
                If Not undoInvalidated Then
                    AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("批量删除空行", "")
                    undoInvalidated = True
                End If

                Dim rowToDelete As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Rows(row), Microsoft.Office.Interop.Excel.Range)
                If rowToDelete IsNot Nothing Then
                    rowToDelete.Delete(XlDeleteShiftDirection.xlShiftUp)
                    deleteCount += 1
                End If
            Next

            Return deleteCount
        End Function

        ''' <summary>
        ''' Mirrors DeleteEmptyRows: it runs right to left because deleting a column shifts the
        ''' columns to its right leftward, and it tests only the content rows but deletes the entire
        ''' sheet column.
        ''' </summary>
        Private Shared Function DeleteEmptyColumns(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                                   ByVal bounds As BatchDeleteScanBounds,
                                                   ByRef undoInvalidated As Boolean) As Long
            Dim deleteCount As Long = 0
            If ws Is Nothing OrElse bounds Is Nothing Then Return deleteCount

            For column As Integer = bounds.EndColumn To bounds.StartColumn Step -1
                Dim columnRange As Microsoft.Office.Interop.Excel.Range = Nothing
                Try
                    columnRange = ws.Range(ws.Cells(bounds.StartRow, column), ws.Cells(bounds.EndRow, column))
                Catch
                    columnRange = Nothing
                End Try

                If columnRange Is Nothing OrElse Not IsRangeBlank(columnRange) Then Continue For

                If Not undoInvalidated Then
                    AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("批量删除空列", "")
                    undoInvalidated = True
                End If

                Dim columnToDelete As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Columns(column), Microsoft.Office.Interop.Excel.Range)
                If columnToDelete IsNot Nothing Then
                    columnToDelete.Delete(XlDeleteShiftDirection.xlShiftToLeft)
                    deleteCount += 1
                End If
            Next

            Return deleteCount
        End Function

        ''' <summary>
        ''' In Rows mode the selection limits which rows are scanned, while blankness is judged
        ''' across the full content width; Columns mode is the mirror case. Example: a selection of
        ''' rows 20 to 30 with content ending at row 15 gives StartRow 20 and EndRow 15, so Nothing
        ''' is returned.
        ''' </summary>
        Private Shared Function CreateScanBounds(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                                 ByVal selectionRange As Microsoft.Office.Interop.Excel.Range,
                                                 ByVal mode As BatchDeleteEmptyMode) As BatchDeleteScanBounds
            If ws Is Nothing OrElse selectionRange Is Nothing Then Return Nothing

            Dim contentBounds As BatchDeleteScanBounds = GetContentBounds(ws)
            If contentBounds Is Nothing Then Return Nothing

            Dim selectionStartRow As Integer = selectionRange.Row
            ' Last row equals first row plus count minus one; a selection starting at row 3 with
            ' 18 rows ends at row 20.
            Dim selectionEndRow As Integer = selectionRange.Row + selectionRange.Rows.Count - 1
            Dim selectionStartColumn As Integer = selectionRange.Column
            Dim selectionEndColumn As Integer = selectionRange.Column + selectionRange.Columns.Count - 1

            Dim bounds As New BatchDeleteScanBounds()
            If mode = BatchDeleteEmptyMode.Rows Then
                bounds.StartRow = Math.Max(selectionStartRow, contentBounds.StartRow)
                bounds.EndRow = Math.Min(selectionEndRow, contentBounds.EndRow)
                bounds.StartColumn = contentBounds.StartColumn
                bounds.EndColumn = contentBounds.EndColumn
            Else
                bounds.StartRow = contentBounds.StartRow
                bounds.EndRow = contentBounds.EndRow
                bounds.StartColumn = Math.Max(selectionStartColumn, contentBounds.StartColumn)
                bounds.EndColumn = Math.Min(selectionEndColumn, contentBounds.EndColumn)
            End If

            If bounds.EndRow < bounds.StartRow OrElse bounds.EndColumn < bounds.StartColumn Then Return Nothing
            Return bounds
        End Function

        ''' <summary>
        ''' Four Find searches give the topmost, bottommost, leftmost and rightmost occupied cells;
        ''' the rectangle they span can include empty corners. Nothing is returned when any search
        ''' finds nothing, as on an empty sheet.
        ''' </summary>
        Private Shared Function GetContentBounds(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet) As BatchDeleteScanBounds
            If ws Is Nothing Then Return Nothing

            ' A forward row-order search that starts after the sheet's last cell wraps to A1 and
            ' returns the topmost occupied row.
            Dim firstCell As Microsoft.Office.Interop.Excel.Range = FindFirstCell(ws, XlSearchOrder.xlByRows)
            ' A backward search from A1 wraps to the end of the sheet, so row order gives the last
            ' occupied row and, on the next line, column order gives the last occupied column.
            Dim lastCell As Microsoft.Office.Interop.Excel.Range = FindCell(ws, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious)
            Dim leftCell As Microsoft.Office.Interop.Excel.Range = FindFirstCell(ws, XlSearchOrder.xlByColumns)
            Dim rightCell As Microsoft.Office.Interop.Excel.Range = FindCell(ws, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)

            If firstCell Is Nothing OrElse lastCell Is Nothing OrElse leftCell Is Nothing OrElse rightCell Is Nothing Then
                Return Nothing
            End If

            Return New BatchDeleteScanBounds() With {
                .StartRow = firstCell.Row,
                .EndRow = lastCell.Row,
                .StartColumn = leftCell.Column,
                .EndColumn = rightCell.Column
            }
        End Function

        Private Shared Function FindCell(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                         ByVal searchOrder As XlSearchOrder,
                                         ByVal searchDirection As XlSearchDirection) As Microsoft.Office.Interop.Excel.Range
            Try
                ' "*" with xlFormulas matches any cell that holds a constant or a formula,
                ' including a formula whose result is an empty string.
                Return ws.Cells.Find(What:="*",
                                     After:=ws.Cells(1, 1),
                                     LookAt:=XlLookAt.xlPart,
                                     LookIn:=XlFindLookIn.xlFormulas,
                                     SearchOrder:=searchOrder,
                                     SearchDirection:=searchDirection,
                                     MatchCase:=False)
            Catch
                Return Nothing
            End Try
        End Function

        Private Shared Function FindFirstCell(ByVal ws As Microsoft.Office.Interop.Excel.Worksheet,
                                              ByVal searchOrder As XlSearchOrder) As Microsoft.Office.Interop.Excel.Range
            Try
                ' Find begins with the cell after the After cell, so starting at the sheet's
                ' bottom-right cell makes the search wrap and check A1 first instead of last.
                Dim lastCell As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Cells(ws.Rows.Count, ws.Columns.Count), Microsoft.Office.Interop.Excel.Range)
                Return ws.Cells.Find(What:="*",
                                     After:=lastCell,
                                     LookAt:=XlLookAt.xlPart,
                                     LookIn:=XlFindLookIn.xlFormulas,
                                     SearchOrder:=searchOrder,
                                     SearchDirection:=XlSearchDirection.xlNext,
                                     MatchCase:=False)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A line is blank when every value is Nothing or text that is empty or only whitespace.
        ''' Because Value2 is used, a formula that returns an empty string counts as blank here even
        ''' though the content search counted it as content.
        ''' </summary>
        Private Shared Function IsRangeBlank(ByVal rng As Microsoft.Office.Interop.Excel.Range) As Boolean
            If rng Is Nothing Then Return True

            Dim value As Object = Nothing
            Try
                value = rng.Value2
            Catch
                value = Nothing
            End Try

            If value Is Nothing Then Return True

            ' A single cell gives a scalar value, while several cells give a two-dimensional
            ' Object array whose elements are checked one by one.
            Dim valueArray As Array = TryCast(value, Array)
            If valueArray Is Nothing Then
                Return String.IsNullOrWhiteSpace(Convert.ToString(value))
            End If

            For Each cell As Object In valueArray
                If cell Is Nothing Then Continue For
                If Not String.IsNullOrWhiteSpace(Convert.ToString(cell)) Then
                    Return False
                End If
            Next

            Return True
        End Function
    End Class
End Namespace
