' Performs the alternate-column insertion on the active Excel selection and returns every outcome
' as an AlternateColumnInsertExecutionResult instead of throwing. Execute checks the options and
' reads the selection through AlternateColumnInsertExcelSelectionHelper. It rejects multi-area,
' empty and overflowing cases, then inserts whole-column blocks from right to left. Screen
' updating, events and calculation are switched off during insertion and restored in a Finally
' block. The ReadSelection overloads expose the helper to callers that only need the snapshot.
Option Strict On
Option Explicit On

Imports System
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.批量处理.批量隔列插列
Public NotInheritable Class AlternateColumnInsertUseCase

    Private Sub New()
    End Sub

    Public Shared Function ReadSelection(app As Application) As AlternateColumnInsertSelectionInfo
        Return AlternateColumnInsertExcelSelectionHelper.ReadSelectionInfo(app)
    End Function

    ''' <summary>
    ''' Builds the snapshot from a given range instead of the current selection.
    ''' </summary>
    Public Shared Function ReadSelection(target As Range) As AlternateColumnInsertSelectionInfo
        Return AlternateColumnInsertExcelSelectionHelper.CreateSelectionInfo(target)
    End Function

    Public Shared Function Execute(app As Application,
                                   options As AlternateColumnInsertOptions) As AlternateColumnInsertExecutionResult
        Try
            If app Is Nothing Then
                Return AlternateColumnInsertExecutionResult.Fail("未能获取 Excel 应用程序。",
                                                                 "错误",
                                                                 AlternateColumnInsertMessageKind.Error)
            End If

            ' Options are cloned, with defaults when Nothing, so later changes to the caller's
            ' object cannot affect this run.
            Dim effectiveOptions As AlternateColumnInsertOptions = If(options, New AlternateColumnInsertOptions()).Clone()
            If effectiveOptions.IntervalColumnCount < 1 Then
                Return AlternateColumnInsertExecutionResult.Fail("每隔多少列必须大于等于 1。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Warning)
            End If
            If effectiveOptions.InsertColumnCount < 1 Then
                Return AlternateColumnInsertExecutionResult.Fail("插入多少列必须大于等于 1。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Warning)
            End If

            ' A failing Selection read leaves Nothing. That case, like a selection that is not a
            ' Range, ends in the ask-to-select message.
            Dim targetSelection As Object = Nothing
            Try
                targetSelection = app.Selection
            Catch
            End Try
            Dim targetRange As Range = TryCast(targetSelection, Range)
            If targetRange Is Nothing Then
                Return AlternateColumnInsertExecutionResult.Fail("请先在 Excel 中框选需要处理的区域。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Information)
            End If

            ' The snapshot is built from the same range that is checked above and later used for
            ' its worksheet, so the column numbers refer to that sheet.
            Dim selectionInfo As AlternateColumnInsertSelectionInfo = AlternateColumnInsertExcelSelectionHelper.CreateSelectionInfo(targetRange)
            If selectionInfo Is Nothing OrElse Not selectionInfo.HasSelection Then
                Return AlternateColumnInsertExecutionResult.Fail("请先在 Excel 中框选需要处理的区域。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Information)
            End If

            ' Multi-area snapshots carry no start column, so they are rejected before any column
            ' arithmetic.
            If Not selectionInfo.IsContinuousSelection Then
                Return AlternateColumnInsertExecutionResult.Fail("暂不支持多区域选择，请改为一次连续框选。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Warning)
            End If

            If selectionInfo.SelectedColumnCount <= 0 Then
                Return AlternateColumnInsertExecutionResult.Fail("当前选区没有可处理的列。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Information)
            End If

            Dim worksheet As Worksheet = Nothing
            Try
                worksheet = targetRange.Worksheet
            Catch
                worksheet = Nothing
            End Try
            If worksheet Is Nothing Then
                Return AlternateColumnInsertExecutionResult.Fail("请先切换到需要处理的工作表。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Information)
            End If

            ' Integer division gives one group per full interval inside the selection. For
            ' example, 10 columns with an interval of 3 give 3 groups, and the leftover column
            ' gets no insertion.
            Dim insertGroupCount As Long = selectionInfo.SelectedColumnCount \ effectiveOptions.IntervalColumnCount
            Dim maxColumnCount As Long = 0
            Try
                maxColumnCount = worksheet.Columns.Count
            Catch
                ' If the sheet's column count cannot be read, 16384 is assumed.
                maxColumnCount = 16384
            End Try

            Dim newColumnCount As Long = insertGroupCount * effectiveOptions.InsertColumnCount
            ' The check adds all new columns to the selection's last column. For example, an end
            ' of 16380 plus 5 new columns gives 16385, above 16384, so nothing is inserted.
            If selectionInfo.EndColumnIndex + newColumnCount > maxColumnCount Then
                Return AlternateColumnInsertExecutionResult.Fail("插入后将超出工作表最大列数，请缩小选区或减少插入列数。",
                                                                 "批量隔列插列",
                                                                 AlternateColumnInsertMessageKind.Warning)
            End If

            ' A selection narrower than the interval returns success with zero groups, and the
            ' Excel settings are never touched.
            If insertGroupCount <= 0 Then
                Return AlternateColumnInsertExecutionResult.Success(selectionInfo.StartColumnIndex,
                                                                    selectionInfo.EndColumnIndex,
                                                                    selectionInfo.SelectedColumnCount,
                                                                    effectiveOptions.IntervalColumnCount,
                                                                    effectiveOptions.InsertColumnCount,
                                                                    0)
            End If

            ' These defaults are what gets restored when a setting cannot be read.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
            Dim undoRecordPending As Boolean = False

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

                ' Each setting is changed in its own Try, so one refused property does not stop
                ' the others or the insertion.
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

                ' Working from the last group to the first keeps earlier targets in place, because
                ' each insert only shifts columns to its right. For example, with start 3,
                ' interval 3 and three groups, blocks go in at columns 12, 9 and then 6, landing
                ' after original columns 11, 8 and 5.
                For insertIndex As Long = insertGroupCount To 1 Step -1
                    ' Group k starts k intervals past the start column. When the count divides
                    ' evenly, the last block lands just after the selection: 9 columns from column
                    ' 3 with interval 3 put it at column 12.
                    Dim insertStartColumn As Long = selectionInfo.StartColumnIndex + insertIndex * effectiveOptions.IntervalColumnCount
                    ' A block spans InsertColumnCount columns, so inserting its entire columns
                    ' adds that many columns in one call.
                    Dim insertEndColumn As Long = insertStartColumn + effectiveOptions.InsertColumnCount - 1
                    Dim targetColumnRange As Range = Nothing
                    Try
                        targetColumnRange = worksheet.Range(worksheet.Cells(1, insertStartColumn),
                                                            worksheet.Cells(1, insertEndColumn)).EntireColumn
                    Catch
                        targetColumnRange = Nothing
                    End Try
                    If targetColumnRange Is Nothing Then
                        Return AlternateColumnInsertExecutionResult.Fail($"无法定位第 {insertStartColumn} 列的插入位置。",
                                                                         "批量隔列插列",
                                                                         AlternateColumnInsertMessageKind.Warning)
                    End If

                    ' The undo-history call runs once, just before the first insertion, and not at
                    ' all when an earlier step returns.
                    If Not undoRecordPending Then
                        AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("批量隔列插列", "")
                        undoRecordPending = True
                    End If
                    ' The insert first copies formatting from the left, and retries with Excel's
                    ' default format origin if that form throws.
                    Try
                        targetColumnRange.Insert(XlInsertShiftDirection.xlShiftToRight, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
                    Catch
                        Try
                            targetColumnRange.Insert(XlInsertShiftDirection.xlShiftToRight)
                        Catch ex As Exception
                            ' Groups already inserted to the right stay in place when this
                            ' returns, and the Finally block still restores the settings.
                            Return AlternateColumnInsertExecutionResult.Fail($"插入第 {insertStartColumn} 列时失败：{ex.Message}",
                                                                             "批量隔列插列",
                                                                             AlternateColumnInsertMessageKind.Warning)
                        End Try
                    End Try
                Next
            Finally
                ' Runs on normal completion and on the Returns inside the loop, putting back the
                ' values read before the changes.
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

            ' The message reports the selection's original column numbers, not the positions after
            ' insertion.
            Return AlternateColumnInsertExecutionResult.Success(selectionInfo.StartColumnIndex,
                                                                selectionInfo.EndColumnIndex,
                                                                selectionInfo.SelectedColumnCount,
                                                                effectiveOptions.IntervalColumnCount,
                                                                effectiveOptions.InsertColumnCount,
                                                                insertGroupCount)
        Catch ex As Exception
            ' Any other exception becomes an Error result carrying the exception text.
            Return AlternateColumnInsertExecutionResult.Fail("批量隔列插列失败：" & ex.Message,
                                                             "错误",
                                                             AlternateColumnInsertMessageKind.Error)
        End Try
    End Function

End Class
End Namespace
