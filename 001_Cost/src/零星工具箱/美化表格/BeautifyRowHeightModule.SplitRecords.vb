' Builds and combines bookkeeping records for worksheet rows that were inserted to hold
' overflowing cell text, then packages them as a per-sheet result. Split and merge instructions
' become records that carry workbook and worksheet names read from Excel, where any failed read
' leaves an empty string. AggregateSplitRecords folds records that share a continuation target
' into one. BuildInsertedRowDisplayRecords reduces records to one anchor per continuation row,
' sorted top to bottom, and BuildSplitResult wraps those anchors together with the processing
' counters. ApplyBeautifyRowHeight is the public entry point: it takes the current selection and
' hands it to the overflow-aware row-height routine.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格
    Partial Public Class BeautifyRowHeightModule

#Region "拆分调度"

        ''' <summary>
        ''' Appends a record to the shared list. A Nothing list or a Nothing record is ignored, and
        ''' any exception thrown by Add, such as from a read-only or fixed-size list, is swallowed
        ''' so record keeping cannot stop the caller.
        ''' </summary>
        Private Shared Sub AddSplitRecord(ByVal splitRecords As IList(Of BeautifyRowHeightSplitRecord), ByVal record As BeautifyRowHeightSplitRecord)
            If splitRecords Is Nothing OrElse record Is Nothing Then
                Return
            End If

            Try
                splitRecords.Add(record)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Produces a "row:column" key. For example, row 12 and column 3 give "12:3", and
        ''' TryParseCellKey turns that back into 12 and 3.
        ''' </summary>
        Private Shared Function CreateCellKey(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As String
            Return $"{rowIndex}:{columnIndex}"
        End Function

        ''' <summary>
        ''' Reverses CreateCellKey. Both outputs start at 0. Blank input fails, and so does any text
        ''' that does not split into exactly two parts, so "12:3" gives True with 12 and 3 while
        ''' "12:3:4" or "B7" gives False. If only the first part parses, rowIndex keeps that value
        ''' even though the result is False.
        ''' </summary>
        Private Shared Function TryParseCellKey(ByVal cellKey As String, ByRef rowIndex As Integer, ByRef columnIndex As Integer) As Boolean
            rowIndex = 0
            columnIndex = 0

            If String.IsNullOrWhiteSpace(cellKey) Then
                Return False
            End If

            Dim parts = cellKey.Split(":"c)
            If parts Is Nothing OrElse parts.Length <> 2 Then
                Return False
            End If

            Return Integer.TryParse(parts(0), rowIndex) AndAlso
                   Integer.TryParse(parts(1), columnIndex)
        End Function

        ''' <summary>
        ''' When a lineage tracker is supplied, the tracker builds the record. Otherwise the
        ''' instruction itself supplies the root, so the record describes the split of
        ''' sourceRowIndex into a single continuation row.
        ''' </summary>
        Private Shared Function CreateSplitRecord(ByVal ws As Excel.Worksheet, ByVal sourceRowIndex As Integer, ByVal continuationRowIndex As Integer, ByVal instruction As OverflowSplitInstruction, ByVal lineageTracker As OverflowLineageTracker) As BeautifyRowHeightSplitRecord
            If lineageTracker IsNot Nothing Then
                Return lineageTracker.CreateRecord(ws, sourceRowIndex, continuationRowIndex, instruction)
            End If

            ' The root takes its address, column and text from the instruction and its row from
            ' sourceRowIndex.
            Dim root As New OverflowRootInfo() With {
                .SourceAddress = instruction.SourceAddress,
                .SourceRowIndex = sourceRowIndex,
                .ColumnIndex = instruction.ColumnIndex,
                .SourceText = instruction.SourceText
            }

            Return CreateSplitRecordFromRoot(ws, root, continuationRowIndex, instruction)
        End Function

        ''' <summary>
        ''' Builds a minimal record that only locates one inserted row at one column. It has no
        ''' source fields or text and always reports InsertedRowCount 1. A missing sheet or a row of
        ''' 0 or less gives Nothing.
        ''' </summary>
        Private Shared Function CreateInsertedRowDisplayRecord(ByVal ws As Excel.Worksheet, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As BeautifyRowHeightSplitRecord
            If ws Is Nothing OrElse rowIndex <= 0 Then
                Return Nothing
            End If

            Dim wb As Excel.Workbook = Nothing
            Dim wbName As String = ""
            Dim wbFullName As String = ""
            Dim wsName As String = ""

            ' Each COM property read has its own Try, so one failing read blanks only that field
            ' and the record is still built.
            Try
                wsName = ws.Name
            Catch
                wsName = ""
            End Try

            Try
                ' TryCast gives Nothing when Parent is not a Workbook, which leaves both workbook
                ' names empty.
                wb = TryCast(ws.Parent, Excel.Workbook)
            Catch
                wb = Nothing
            End Try

            If wb IsNot Nothing Then
                Try
                    wbName = wb.Name
                Catch
                    wbName = ""
                End Try

                Try
                    wbFullName = wb.FullName
                Catch
                    wbFullName = ""
                End Try
            End If

            ' A column of 0 or less, such as an unknown column, falls back to column A, so the
            ' address lookup always receives a positive column.
            Dim anchorColumnIndex = Math.Max(1, columnIndex)

            Return New BeautifyRowHeightSplitRecord() With {
                .WorkbookName = wbName,
                .WorkbookFullName = wbFullName,
                .WorksheetName = wsName,
                .ContinuationAddress = GetCellAddress(ws, rowIndex, anchorColumnIndex),
                .ContinuationRowIndex = rowIndex,
                .LastContinuationRowIndex = rowIndex,
                .ColumnIndex = anchorColumnIndex,
                .InsertedRowCount = 1
            }
        End Function

        ''' <summary>
        ''' Chooses the leftmost positive column among a row's split instructions to anchor that
        ''' row's record. Columns 5, 0 and 3 give 3. An empty list, or a list with no positive
        ''' columns, gives 1.
        ''' </summary>
        Private Shared Function GetInsertedRowAnchorColumn(ByVal rowSplits As IList(Of OverflowSplitInstruction)) As Integer
            If rowSplits Is Nothing OrElse rowSplits.Count = 0 Then
                Return 1
            End If

            Dim minColumn As Integer = Integer.MaxValue
            For Each instruction In rowSplits
                If instruction.ColumnIndex > 0 AndAlso instruction.ColumnIndex < minColumn Then
                    minColumn = instruction.ColumnIndex
                End If
            Next

            If minColumn = Integer.MaxValue Then
                Return 1
            End If

            Return minColumn
        End Function

        ''' <summary>
        ''' Applies the same leftmost-positive-column rule to merge instructions, with 1 as the
        ''' fallback.
        ''' </summary>
        Private Shared Function GetInsertedRowAnchorColumnForMerge(ByVal rowMerges As IList(Of OverflowMergeInstruction)) As Integer
            If rowMerges Is Nothing OrElse rowMerges.Count = 0 Then
                Return 1
            End If

            Dim minColumn As Integer = Integer.MaxValue
            For Each instruction In rowMerges
                If instruction.ColumnIndex > 0 AndAlso instruction.ColumnIndex < minColumn Then
                    minColumn = instruction.ColumnIndex
                End If
            Next

            If minColumn = Integer.MaxValue Then
                Return 1
            End If

            Return minColumn
        End Function

        ''' <summary>
        ''' Builds the record for a merge whose overflow reaches lastContinuationRowIndex.
        ''' ContinuationText is left empty because the remainder is not carried as separate text. A
        ''' missing sheet or a column of 0 or less gives Nothing.
        ''' </summary>
        Private Shared Function CreateMergeRecord(ByVal ws As Excel.Worksheet, ByVal sourceRowIndex As Integer, ByVal lastContinuationRowIndex As Integer, ByVal instruction As OverflowMergeInstruction) As BeautifyRowHeightSplitRecord
            If ws Is Nothing OrElse instruction.ColumnIndex <= 0 Then
                Return Nothing
            End If

            Dim wb As Excel.Workbook = Nothing
            Dim wbName As String = ""
            Dim wbFullName As String = ""
            Dim wsName As String = ""

            Try
                wsName = ws.Name
            Catch
                wsName = ""
            End Try

            Try
                wb = TryCast(ws.Parent, Excel.Workbook)
            Catch
                wb = Nothing
            End Try

            If wb IsNot Nothing Then
                Try
                    wbName = wb.Name
                Catch
                    wbName = ""
                End Try

                Try
                    wbFullName = wb.FullName
                Catch
                    wbFullName = ""
                End Try
            End If

            ' An instruction without an address falls back to the cell at the source row in the
            ' instruction's column.
            Dim sourceAddress = instruction.SourceAddress
            If String.IsNullOrWhiteSpace(sourceAddress) Then
                sourceAddress = GetCellAddress(ws, sourceRowIndex, instruction.ColumnIndex)
            End If

            ' The continuation row is never above the row just below the source. Source 10 with
            ' last 13 gives continuation 13 and 3 inserted rows. Source 10 with last 10 gives
            ' continuation 11 and 0 inserted rows.
            Dim continuationRowIndex = Math.Max(sourceRowIndex + 1, lastContinuationRowIndex)
            Dim insertedRowCount = Math.Max(0, lastContinuationRowIndex - sourceRowIndex)

            Return New BeautifyRowHeightSplitRecord() With {
                .WorkbookName = wbName,
                .WorkbookFullName = wbFullName,
                .WorksheetName = wsName,
                .SourceAddress = sourceAddress,
                .ContinuationAddress = GetCellAddress(ws, continuationRowIndex, instruction.ColumnIndex),
                .SourceRowIndex = sourceRowIndex,
                .ContinuationRowIndex = continuationRowIndex,
                .LastContinuationRowIndex = Math.Max(continuationRowIndex, lastContinuationRowIndex),
                .ColumnIndex = instruction.ColumnIndex,
                .SourceCellCount = 1,
                .InsertedRowCount = insertedRowCount,
                .SourceText = instruction.SourceText,
                .ContinuationText = "",
                .WasFormula = instruction.WasFormula
            }
        End Function

        ''' <summary>
        ''' Builds a one-step split record. The source fields come from the root, and the
        ''' continuation fields come from continuationRowIndex and the instruction's remainder text.
        ''' Each record counts one source cell and one inserted row. A missing sheet or a root
        ''' column of 0 or less gives Nothing.
        ''' </summary>
        Private Shared Function CreateSplitRecordFromRoot(ByVal ws As Excel.Worksheet, ByVal root As OverflowRootInfo, ByVal continuationRowIndex As Integer, ByVal instruction As OverflowSplitInstruction) As BeautifyRowHeightSplitRecord
            If ws Is Nothing OrElse root.ColumnIndex <= 0 Then
                Return Nothing
            End If

            Dim wb As Excel.Workbook = Nothing
            Dim wbName As String = ""
            Dim wbFullName As String = ""
            Dim wsName As String = ""

            Try
                wsName = ws.Name
            Catch
                wsName = ""
            End Try

            Try
                wb = TryCast(ws.Parent, Excel.Workbook)
            Catch
                wb = Nothing
            End Try

            If wb IsNot Nothing Then
                Try
                    wbName = wb.Name
                Catch
                    wbName = ""
                End Try

                Try
                    wbFullName = wb.FullName
                Catch
                    wbFullName = ""
                End Try
            End If

            ' A blank root address is rebuilt from the root's row and column.
            Dim sourceAddress = root.SourceAddress
            If String.IsNullOrWhiteSpace(sourceAddress) Then
                sourceAddress = GetCellAddress(ws, root.SourceRowIndex, root.ColumnIndex)
            End If

            ' The continuation cell uses the root's column, so it sits in the same column as the
            ' source, on the inserted row.
            Dim continuationAddress = GetCellAddress(ws, continuationRowIndex, root.ColumnIndex)

            Return New BeautifyRowHeightSplitRecord() With {
                .WorkbookName = wbName,
                .WorkbookFullName = wbFullName,
                .WorksheetName = wsName,
                .SourceAddress = sourceAddress,
                .ContinuationAddress = continuationAddress,
                .SourceRowIndex = root.SourceRowIndex,
                .ContinuationRowIndex = continuationRowIndex,
                .LastContinuationRowIndex = continuationRowIndex,
                .ColumnIndex = root.ColumnIndex,
                .SourceCellCount = 1,
                .InsertedRowCount = 1,
                .SourceText = root.SourceText,
                .ContinuationText = instruction.RemainderText,
                .WasFormula = instruction.WasFormula
            }
        End Function

        ''' <summary>
        ''' The key uses the first available item in this order: continuation address, continuation
        ''' row and column, source row and column, raw source address. The prefixes keep these kinds
        ''' apart, so "CONT:B12" cannot match "CONTROW:12:2". A Nothing record gives "", which the
        ''' aggregator skips. A record with none of these values still gets the non-blank key
        ''' "ADDR:", so all such records group together.
        ''' </summary>
        Private Shared Function BuildAggregateGroupKey(ByVal record As BeautifyRowHeightSplitRecord) As String
            If record Is Nothing Then
                Return ""
            End If

            If Not String.IsNullOrWhiteSpace(record.ContinuationAddress) Then
                Return $"CONT:{record.ContinuationAddress}"
            End If

            If record.ContinuationRowIndex > 0 Then
                Return $"CONTROW:{record.ContinuationRowIndex}:{record.ColumnIndex}"
            End If

            If record.SourceRowIndex > 0 Then
                Return $"SRC:{record.SourceRowIndex}:{record.ColumnIndex}"
            End If

            Return $"ADDR:{record.SourceAddress}"
        End Function

        ''' <summary>
        ''' Combines records that share a group key into one record per key and keeps the order in
        ''' which keys first appear. Keys compare without regard to case, so "CONT:b12" and
        ''' "CONT:B12" fall into the same group.
        ''' </summary>
        Private Shared Function AggregateSplitRecords(ByVal ws As Excel.Worksheet, ByVal splitRecords As IList(Of BeautifyRowHeightSplitRecord)) As List(Of BeautifyRowHeightSplitRecord)
            Dim groups As New Dictionary(Of String, SplitRecordAggregateState)(StringComparer.OrdinalIgnoreCase)
            Dim orderedKeys As New List(Of String)()

            For Each record In splitRecords
                If record Is Nothing Then
                    Continue For
                End If

                Dim groupKey = BuildAggregateGroupKey(record)
                If String.IsNullOrWhiteSpace(groupKey) Then
                    Continue For
                End If

                Dim state As SplitRecordAggregateState = Nothing
                If Not groups.TryGetValue(groupKey, state) Then
                    ' The first record of a group is copied into a new seed, so the input records
                    ' are not changed. LastContinuationRowIndex starts from the seed's
                    ' ContinuationRowIndex, not from its own last row. The counts are set only in
                    ' the final pass.
                    Dim seedRecord As New BeautifyRowHeightSplitRecord() With {
                        .WorkbookName = record.WorkbookName,
                        .WorkbookFullName = record.WorkbookFullName,
                        .WorksheetName = record.WorksheetName,
                        .SourceAddress = record.SourceAddress,
                        .ContinuationAddress = record.ContinuationAddress,
                        .SourceRowIndex = record.SourceRowIndex,
                        .ContinuationRowIndex = record.ContinuationRowIndex,
                        .LastContinuationRowIndex = record.ContinuationRowIndex,
                        .ColumnIndex = record.ColumnIndex,
                        .SourceText = record.SourceText,
                        .ContinuationText = record.ContinuationText,
                        .WasFormula = record.WasFormula
                    }
                    state = New SplitRecordAggregateState(seedRecord)
                    groups(groupKey) = state
                    orderedKeys.Add(groupKey)
                End If

                ' Every non-blank source address and every positive continuation row is collected.
                ' The sizes of these two collections later become SourceCellCount and
                ' InsertedRowCount.
                If Not String.IsNullOrWhiteSpace(record.SourceAddress) Then
                    state.SourceAddresses.Add(record.SourceAddress)
                End If

                If record.ContinuationRowIndex > 0 Then
                    state.ContinuationRows.Add(record.ContinuationRowIndex)

                    ' The smallest continuation row wins, together with its address, and the
                    ' largest becomes the last row. Rows 14, 12 and 15 arriving in that order give
                    ' ContinuationRowIndex 12 with row 12's address and LastContinuationRowIndex
                    ' 15.
                    If state.Record.ContinuationRowIndex <= 0 OrElse record.ContinuationRowIndex < state.Record.ContinuationRowIndex Then
                        state.Record.ContinuationRowIndex = record.ContinuationRowIndex
                        state.Record.ContinuationAddress = record.ContinuationAddress
                    End If

                    If record.ContinuationRowIndex > state.Record.LastContinuationRowIndex Then
                        state.Record.LastContinuationRowIndex = record.ContinuationRowIndex
                    End If
                End If

                ' Source row, address, column and text are filled from later records only while
                ' the merged value is still missing, so the first real value is kept.
                If state.Record.SourceRowIndex <= 0 AndAlso record.SourceRowIndex > 0 Then
                    state.Record.SourceRowIndex = record.SourceRowIndex
                End If

                If String.IsNullOrWhiteSpace(state.Record.SourceAddress) AndAlso Not String.IsNullOrWhiteSpace(record.SourceAddress) Then
                    state.Record.SourceAddress = record.SourceAddress
                End If

                If state.Record.ColumnIndex <= 0 AndAlso record.ColumnIndex > 0 Then
                    state.Record.ColumnIndex = record.ColumnIndex
                End If

                If String.IsNullOrWhiteSpace(state.Record.SourceText) AndAlso Not String.IsNullOrWhiteSpace(record.SourceText) Then
                    state.Record.SourceText = record.SourceText
                End If

                ' The merged record is marked as a formula if any record in its group was a
                ' formula.
                state.Record.WasFormula = state.Record.WasFormula OrElse record.WasFormula
            Next

            Dim aggregatedRecords As New List(Of BeautifyRowHeightSplitRecord)()
            For Each groupKey In orderedKeys
                If Not groups.ContainsKey(groupKey) Then
                    Continue For
                End If

                Dim state = groups(groupKey)
                If state Is Nothing OrElse state.Record Is Nothing Then
                    Continue For
                End If

                ' Each count has a floor of 1, so a group with no collected addresses or rows
                ' still reports one source cell and one inserted row.
                state.Record.SourceCellCount = Math.Max(1, state.SourceAddresses.Count)
                state.Record.InsertedRowCount = Math.Max(1, state.ContinuationRows.Count)

                ' Keeps the last continuation row at or below the first. This matters when the
                ' seed had no continuation row and a later record supplied one.
                If state.Record.ContinuationRowIndex > 0 AndAlso state.Record.LastContinuationRowIndex < state.Record.ContinuationRowIndex Then
                    state.Record.LastContinuationRowIndex = state.Record.ContinuationRowIndex
                End If

                ' When no record carried a continuation address but a row is known, the address is
                ' rebuilt from that row and the merged column.
                If String.IsNullOrWhiteSpace(state.Record.ContinuationAddress) AndAlso state.Record.ContinuationRowIndex > 0 Then
                    state.Record.ContinuationAddress = GetCellAddress(ws, state.Record.ContinuationRowIndex, state.Record.ColumnIndex)
                End If

                aggregatedRecords.Add(state.Record)
            Next

            Return aggregatedRecords
        End Function

        ''' <summary>
        ''' Produces one anchor record per continuation row. Records from the inserted-row tracker
        ''' are registered first and split records second. A later record replaces an existing one
        ''' only if its column is further left, so each row ends up anchored at its leftmost known
        ''' column.
        ''' </summary>
        Private Shared Function BuildInsertedRowDisplayRecords(ByVal ws As Excel.Worksheet, ByVal insertedRowTracker As OverflowInsertedRowTracker, ByVal splitRecords As IList(Of BeautifyRowHeightSplitRecord)) As List(Of BeautifyRowHeightSplitRecord)
            Dim recordsByRow As New Dictionary(Of Integer, BeautifyRowHeightSplitRecord)

            If insertedRowTracker IsNot Nothing Then
                For Each insertedRecord In insertedRowTracker.CreateDisplayRecords(ws)
                    RegisterInsertedRowDisplayRecord(ws, recordsByRow, insertedRecord)
                Next
            End If

            If splitRecords IsNot Nothing Then
                For Each splitRecord In splitRecords
                    RegisterInsertedRowDisplayRecord(ws, recordsByRow, splitRecord)
                Next
            End If

            ' Sorting the row keys gives top-to-bottom order whatever the registration order was.
            ' Rows registered as 15 and then 12 come out as 12 and 15.
            Dim rowIndexes As New List(Of Integer)(recordsByRow.Keys)
            rowIndexes.Sort()

            Dim orderedRecords As New List(Of BeautifyRowHeightSplitRecord)()
            For Each rowIndex In rowIndexes
                orderedRecords.Add(recordsByRow(rowIndex))
            Next

            Return orderedRecords
        End Function

        ''' <summary>
        ''' Registers or replaces the anchor for the source record's continuation row. A missing
        ''' sheet, dictionary or record, or a continuation row of 0 or less, is ignored.
        ''' </summary>
        Private Shared Sub RegisterInsertedRowDisplayRecord(ByVal ws As Excel.Worksheet, ByVal recordsByRow As IDictionary(Of Integer, BeautifyRowHeightSplitRecord), ByVal sourceRecord As BeautifyRowHeightSplitRecord)
            If ws Is Nothing OrElse recordsByRow Is Nothing OrElse sourceRecord Is Nothing Then
                Return
            End If

            Dim rowIndex = sourceRecord.ContinuationRowIndex
            If rowIndex <= 0 Then
                Return
            End If

            ' A column of 0 or less competes as column A. On equal columns the existing anchor
            ' stays, because only a strictly smaller column replaces it.
            Dim normalizedColumnIndex = Math.Max(1, sourceRecord.ColumnIndex)

            Dim shouldRegister As Boolean = Not recordsByRow.ContainsKey(rowIndex)
            If Not shouldRegister Then
                Dim existingRecord = recordsByRow(rowIndex)
                shouldRegister = normalizedColumnIndex < Math.Max(1, existingRecord.ColumnIndex)
            End If

            If shouldRegister Then
                ' The anchor is rebuilt from the sheet, and then any non-blank names and
                ' continuation address from the source record override the values read from the
                ' sheet.
                Dim anchorRecord = CreateInsertedRowDisplayRecord(ws, rowIndex, normalizedColumnIndex)
                If anchorRecord IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(sourceRecord.WorkbookName) Then
                        anchorRecord.WorkbookName = sourceRecord.WorkbookName
                    End If
                    If Not String.IsNullOrWhiteSpace(sourceRecord.WorkbookFullName) Then
                        anchorRecord.WorkbookFullName = sourceRecord.WorkbookFullName
                    End If
                    If Not String.IsNullOrWhiteSpace(sourceRecord.WorksheetName) Then
                        anchorRecord.WorksheetName = sourceRecord.WorksheetName
                    End If
                    If Not String.IsNullOrWhiteSpace(sourceRecord.ContinuationAddress) Then
                        anchorRecord.ContinuationAddress = sourceRecord.ContinuationAddress
                    End If
                    recordsByRow(rowIndex) = anchorRecord
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds the summary for one sheet: the names are read as in the record builders, the
        ''' counters are copied from stats, and the display records come from
        ''' BuildInsertedRowDisplayRecords.
        ''' </summary>
        Private Shared Function BuildSplitResult(ByVal ws As Excel.Worksheet,
                                         ByVal stats As OverflowProcessingStats,
                                         ByVal insertedRowTracker As OverflowInsertedRowTracker,
                                         ByVal splitRecords As IList(Of BeautifyRowHeightSplitRecord)) As BeautifyRowHeightSplitResult
            If ws Is Nothing Then
                Return Nothing
            End If

            Dim wb As Excel.Workbook = Nothing
            Dim wbName As String = ""
            Dim wbFullName As String = ""
            Dim wsName As String = ""

            Try
                wsName = ws.Name
            Catch
                wsName = ""
            End Try

            Try
                wb = TryCast(ws.Parent, Excel.Workbook)
            Catch
                wb = Nothing
            End Try

            If wb IsNot Nothing Then
                Try
                    wbName = wb.Name
                Catch
                    wbName = ""
                End Try

                Try
                    wbFullName = wb.FullName
                Catch
                    wbFullName = ""
                End Try
            End If

            Dim result As New BeautifyRowHeightSplitResult() With {
                .WorkbookName = wbName,
                .WorkbookFullName = wbFullName,
                .WorksheetName = wsName,
                .SplitCellCount = stats.SplitCellCount,
                .InsertedRowCount = stats.InsertedRowCount,
                .FormulaConvertedCount = stats.ConvertedFormulaCellCount
            }

            For Each displayRecord In BuildInsertedRowDisplayRecords(ws, insertedRowTracker, splitRecords)
                result.Records.Add(displayRecord)
            Next

            ' A sheet with no inserted-row records gives Nothing rather than an empty result, so
            ' callers can treat Nothing as "nothing to report".
            If result.Records.Count = 0 Then
                Return Nothing
            End If

            ' Raises the inserted-row total to at least the number of rows listed. If stats
            ' reports 2 but three rows are listed, the total becomes 3.
            If result.InsertedRowCount < result.Records.Count Then
                result.InsertedRowCount = result.Records.Count
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns a relative A1-style address without dollar signs, such as "C7". A Nothing range
        ''' or a failed COM call gives "".
        ''' </summary>
        Private Shared Function GetCellAddress(ByVal cell As Excel.Range) As String
            If cell Is Nothing Then
                Return ""
            End If

            Try
                Return cell.Address(False, False)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' A missing sheet or an index of 0 or less gives "" before Cells is touched. Any error
        ''' while resolving the cell also gives "".
        ''' </summary>
        Private Shared Function GetCellAddress(ByVal ws As Excel.Worksheet, ByVal rowIndex As Integer, ByVal columnIndex As Integer) As String
            If ws Is Nothing OrElse rowIndex <= 0 OrElse columnIndex <= 0 Then
                Return ""
            End If

            Try
                Return GetCellAddress(TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 增加行高
        ''' </summary>
        ''' <param name="app">Excel应用程序实例</param>
        ''' <param name="delta">行高调整量</param>
        ''' <param name="startRow">起始行号</param>
        ''' <param name="silent">静默模式，不显示提示</param>
        ''' <param name="handleOverflow">是否处理溢出内容</param>
        Public Shared Sub ApplyBeautifyRowHeight(ByVal app As Excel.Application, ByVal delta As Double, Optional ByVal startRow As Integer = 3, Optional ByVal silent As Boolean = False, Optional ByVal handleOverflow As Boolean = False)
            ' The outer Try turns any failure, including one from the delegated routine, into an
            ' error message box unless silent is set.
            Try
                If app Is Nothing Then Return

                Dim rng As Excel.Range = Nothing
                Try
                    ' The selection may not be a range, for example a shape or chart, in which
                    ' case TryCast gives Nothing. A failing Selection read is also ignored and
                    ' leaves rng as Nothing.
                    rng = TryCast(app.Selection, Excel.Range)
                Catch
                End Try

                ' Without a selected range, the user is asked to select a cell range (unless
                ' silent) and nothing changes.
                If rng Is Nothing Then
                    If Not silent Then
                        ShowOwnedMessage("请先选择一个单元格区域。", "增加行高", MessageBoxIcon.Information)
                    End If
                    Return
                End If

                ' Passes the selected range on together with delta, startRow (3 by default),
                ' silent, and handleOverflow (False by default).
                ApplyBeautifyRowHeightWithOverflowHandling(app, rng, delta, startRow, silent, handleOverflow)
            Catch ex As Exception
                If Not silent Then
                    ShowOwnedMessage("增加行高失败：" & ex.Message, "错误", MessageBoxIcon.Error)
                End If
            End Try
        End Sub

#End Region

    End Class
End Namespace
