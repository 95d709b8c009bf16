' Reads the Excel selection and inserts whole rows at regular intervals inside it. Execute checks
' the options, then the selection, then the worksheet and the remaining row capacity before
' changing anything, and each failed check returns a Fail result instead of throwing. Insertion
' runs from the bottom group upward with screen updating, events and calculation switched off. A
' Finally block restores those three settings whatever happens. Undo history is invalidated once,
' just before the first real insert. The ReadSelection overloads delegate to the selection helper.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.批量处理.批量隔行插行
    ''' <summary>
    ''' The private constructor prevents instances, so only the shared members are used.
    ''' </summary>
    Public NotInheritable Class AlternateRowInsertUseCase
        Private Sub New()
        End Sub

        Public Shared Function ReadSelection(app As Excel.Application) As AlternateRowInsertSelectionInfo
            Return AlternateRowInsertExcelSelectionHelper.ReadSelectionInfo(app)
        End Function

        Public Shared Function ReadSelection(target As Excel.Range) As AlternateRowInsertSelectionInfo
            Return AlternateRowInsertExcelSelectionHelper.CreateSelectionInfo(target)
        End Function

        Public Shared Function Execute(app As Excel.Application, options As AlternateRowInsertOptions) As AlternateRowInsertExecutionResult
            Try
                If app Is Nothing Then
                    Return AlternateRowInsertExecutionResult.Fail("未能获取 Excel 应用程序。", "错误", AlternateRowInsertMessageKind.Error)
                End If

                ' Null options fall back to the defaults of 5 and 1. The clone fixes the values
                ' for this run.
                Dim mergedOptions As AlternateRowInsertOptions = If(options, New AlternateRowInsertOptions()).Clone()
                If mergedOptions.IntervalRowCount < 1 Then
                    Return AlternateRowInsertExecutionResult.Fail("每隔多少行必须大于等于 1。", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                End If

                If mergedOptions.InsertRowCount < 1 Then
                    Return AlternateRowInsertExecutionResult.Fail("插入多少行必须大于等于 1。", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                End If

                Dim selectionObject As Object = Nothing
                Try
                    ' A failure to read Selection is swallowed and leaves Nothing, which is then
                    ' reported as having no selection.
                    selectionObject = app.Selection
                Catch
                End Try

                ' A selection that is not a range, such as a shape, fails the cast and is reported
                ' the same way as no selection.
                Dim selectedTarget As Excel.Range = TryCast(selectionObject, Excel.Range)
                If selectedTarget Is Nothing Then
                    Return AlternateRowInsertExecutionResult.Fail("请先在 Excel 中框选需要处理的区域。", "批量隔行插行", AlternateRowInsertMessageKind.Information)
                End If

                ' The info is derived from the same range that will be modified, so the checks and
                ' the insertion refer to the same rows.
                Dim selectionInfo As AlternateRowInsertSelectionInfo = AlternateRowInsertExcelSelectionHelper.CreateSelectionInfo(selectedTarget)
                If Not selectionInfo.HasSelection Then
                    Return AlternateRowInsertExecutionResult.Fail("请先在 Excel 中框选需要处理的区域。", "批量隔行插行", AlternateRowInsertMessageKind.Information)
                End If

                If Not selectionInfo.IsContinuousSelection Then
                    Return AlternateRowInsertExecutionResult.Fail("暂不支持多区域选择，请改为一次连续框选。", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                End If

                If selectionInfo.SelectedRowCount <= 0 Then
                    Return AlternateRowInsertExecutionResult.Fail("当前选区没有可处理的行。", "批量隔行插行", AlternateRowInsertMessageKind.Information)
                End If

                Dim targetWorksheet As Excel.Worksheet = Nothing
                Try
                    targetWorksheet = selectedTarget.Worksheet
                Catch
                    targetWorksheet = Nothing
                End Try

                If targetWorksheet Is Nothing Then
                    Return AlternateRowInsertExecutionResult.Fail("请先切换到需要处理的工作表。", "批量隔行插行", AlternateRowInsertMessageKind.Information)
                End If

                ' Integer division counts only complete intervals. For example, 12 rows with an
                ' interval of 5 give 2 groups, and the last 2 rows get no insert after them.
                Dim insertGroupCount As Long = selectionInfo.SelectedRowCount \ mergedOptions.IntervalRowCount
                Dim maxRowIndex As Long = 0
                Try
                    maxRowIndex = targetWorksheet.Rows.Count
                Catch
                    ' Fallback upper bound used when the sheet's row count cannot be read.
                    maxRowIndex = 1048576
                End Try

                Dim projectedTotalInsertedRowCount As Long = insertGroupCount * mergedOptions.InsertRowCount
                ' The end row plus all rows to be inserted must stay within the sheet. For
                ' example, with an end row of 100 and a maximum of 105, 2 groups of 3 rows reach
                ' 106, so the run fails before any change.
                If selectionInfo.EndRowIndex + projectedTotalInsertedRowCount > maxRowIndex Then
                    Return AlternateRowInsertExecutionResult.Fail("插入后将超出工作表最大行数，请缩小选区或减少插入行数。", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                End If

                ' When no full interval exists, success is reported with 0 groups, the sheet is
                ' left untouched and undo history stays intact.
                If insertGroupCount <= 0 Then
                    Return AlternateRowInsertExecutionResult.Success(selectionInfo.StartRowIndex, selectionInfo.EndRowIndex, selectionInfo.SelectedRowCount, mergedOptions.IntervalRowCount, mergedOptions.InsertRowCount, 0)
                End If

                ' These defaults are kept if reading the current settings fails, and the Finally
                ' block restores whatever ends up stored here.
                Dim previousScreenUpdating As Boolean = True
                Dim previousEnableEvents As Boolean = True
                Dim previousCalculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
                Dim undoInvalidated As Boolean = False

                Try
                    Try
                        previousScreenUpdating = app.ScreenUpdating
                    Catch
                    End Try

                    Try
                        previousEnableEvents = app.EnableEvents
                    Catch
                    End Try

                    Try
                        previousCalculation = app.Calculation
                    Catch
                    End Try

                    ' Each setter is guarded on its own, so a failure to change one setting does
                    ' not skip the others.
                    Try
                        app.ScreenUpdating = False
                    Catch
                    End Try

                    Try
                        app.EnableEvents = False
                    Catch
                    End Try

                    Try
                        app.Calculation = Excel.XlCalculation.xlCalculationManual
                    Catch
                    End Try

                    ' Working bottom-up means each insert only shifts rows below it, so the
                    ' positions of the groups still to be processed stay valid without offsetting.
                    For groupIndex As Long = insertGroupCount To 1 Step -1
                        ' Each group starts just after its full interval. For example, with start
                        ' row 2, interval 5, 2 groups and insert count 2, rows 12:13 are inserted
                        ' first and then rows 7:8.
                        Dim insertTopRowIndex As Long = selectionInfo.StartRowIndex + groupIndex * mergedOptions.IntervalRowCount
                        Dim insertBottomRowIndex As Long = insertTopRowIndex + mergedOptions.InsertRowCount - 1
                        Dim insertTargetRange As Excel.Range = Nothing
                        Try
                            insertTargetRange = targetWorksheet.Rows(insertTopRowIndex & ":" & insertBottomRowIndex)
                        Catch
                            insertTargetRange = Nothing
                        End Try

                        ' Returning here leaves any groups already inserted lower down in place,
                        ' and the Finally block still restores the settings.
                        If insertTargetRange Is Nothing Then
                            Return AlternateRowInsertExecutionResult.Fail($"无法定位第 {insertTopRowIndex} 行的插入位置。", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                        End If

                        ' Undo is invalidated only once, and only when a row range has been
                        ' located and an insert is about to run.
                        If Not undoInvalidated Then
                            AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("批量隔行插行", "")
                            undoInvalidated = True
                        End If

                        Try
                            ' The first attempt copies formatting from the row above. If that
                            ' throws, the insert is retried without a format origin, and only a
                            ' second failure aborts the run.
                            insertTargetRange.Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftDown, CopyOrigin:=Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
                        Catch ex As Exception
                            Try
                                insertTargetRange.Insert(Shift:=Excel.XlInsertShiftDirection.xlShiftDown)
                            Catch innerEx As Exception
                                Return AlternateRowInsertExecutionResult.Fail($"插入第 {insertTopRowIndex} 行时失败：{innerEx.Message}", "批量隔行插行", AlternateRowInsertMessageKind.Warning)
                            End Try
                        End Try
                    Next
                Finally
                    ' Runs after normal completion, after an early Return from the loop and after
                    ' an exception, so the settings are restored in every case.
                    Try
                        app.ScreenUpdating = previousScreenUpdating
                    Catch
                    End Try

                    Try
                        app.EnableEvents = previousEnableEvents
                    Catch
                    End Try

                    Try
                        app.Calculation = previousCalculation
                    Catch
                    End Try
                End Try

                ' Reports the group count computed before the loop; the only way to reach this
                ' line is after every group has been inserted.
                Return AlternateRowInsertExecutionResult.Success(selectionInfo.StartRowIndex, selectionInfo.EndRowIndex, selectionInfo.SelectedRowCount, mergedOptions.IntervalRowCount, mergedOptions.InsertRowCount, insertGroupCount)
            Catch ex As Exception
                ' Any unexpected exception becomes an Error result. If it was raised inside the
                ' insertion block, the settings were already restored by the Finally above.
                Return AlternateRowInsertExecutionResult.Fail("批量隔行插行失败：" & ex.Message, "错误", AlternateRowInsertMessageKind.Error)
            End Try
        End Function
    End Class
End Namespace
