' Writes a batch of text values into Excel cells by merging each one into what the cell already
' holds, and wraps the whole batch in one undo capture. Execute drops blank or incomplete
' operations and starts a values-only undo capture over all target cells before any cell changes.
' It then writes each cell through AccumulateToCell and completes or discards the capture
' depending on how many writes succeeded. AccumulateToCell picks the merge per cell: extend an
' existing formula, build a sum formula from two numbers, join text with "+", or set the value
' directly.
Imports System.Globalization
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' 费用库单元格写回服务。
''' </summary>
Public NotInheritable Class CostLibraryCellWritebackService
    Private Sub New()
    End Sub

    Public Shared Function Execute(operations As IEnumerable(Of CostLibraryCellWritebackOperation), featureName As String) As CostLibraryCellWritebackResult
        ' A null sequence is treated as empty, so the call returns the zero-change success below.
        Dim sourceOperations = If(operations, Enumerable.Empty(Of CostLibraryCellWritebackOperation)())
        Dim normalized = sourceOperations.
            Where(Function(operation)
                      ' Dropped operations count as neither succeeded nor failed, so they never
                      ' show up in the failure message.
                      Return operation IsNot Nothing AndAlso operation.TargetCell IsNot Nothing AndAlso
                             Not String.IsNullOrWhiteSpace(operation.Value)
                  End Function).
            ToList()

        ' With nothing to write, no undo capture is started and nothing needs discarding.
        If normalized.Count = 0 Then
            Return New CostLibraryCellWritebackResult With {
                .IsSuccess = True,
                .ChangedCellCount = 0,
                .UndoAvailable = False
            }
        End If

        Dim targetCells = normalized.Select(Function(operation) operation.TargetCell).ToList()
        ' The capture has to begin before the first write so the snapshot holds the cells' prior
        ' values.
        Dim undoContext = AddInUndoSupport.BeginRangeFeatureExecution(
            featureName,
            targetCells,
            AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly
        )
        ' When there is no snapshot, the writes still go ahead but no undo entry can be completed.
        Dim canCapture = undoContext IsNot Nothing AndAlso undoContext.Snapshot IsNot Nothing
        Dim succeededCount = 0
        Dim failedCount = 0

        ' Each failure is counted and the loop moves on. A cell listed twice is merged twice, in
        ' list order.
        For Each operation In normalized
            If AccumulateToCell(operation.TargetCell, operation.Value) Then
                succeededCount += 1
            Else
                failedCount += 1
            End If
        Next

        ' If every write failed, the started capture is discarded and the call reports failure
        ' with no undo.
        If succeededCount <= 0 Then
            AddInUndoSupport.DiscardFeatureExecution(undoContext)
            Return New CostLibraryCellWritebackResult With {
                .IsSuccess = False,
                .ChangedCellCount = 0,
                .UndoAvailable = False,
                .Message = "未能写入目标单元格。"
            }
        End If

        Dim undoAvailable = False
        Dim undoMessage = ""
        If canCapture Then
            Try
                ' Completing the capture can throw after the cells are already written. The writes
                ' are kept, the capture is discarded, and the exception text is reported instead.
                AddInUndoSupport.CompleteFeatureExecution(undoContext)
                undoAvailable = True
            Catch ex As Exception
                AddInUndoSupport.DiscardFeatureExecution(undoContext)
                undoMessage = "写入已完成，但撤销记录创建失败：" & ex.Message
            End Try
        ElseIf undoContext IsNot Nothing Then
            ' A context without a snapshot passes its FailureReason on as the message. A null
            ' reason becomes empty.
            undoMessage = If(undoContext.FailureReason, "")
        End If

        Dim finalMessage = undoMessage
        If failedCount > 0 Then
            Dim failedMessage = failedCount.ToString() & " 个目标单元格写入失败。"
            ' The failure count goes on a new line after any undo message. For example, 2 failures
            ' with no undo message give just "2 个目标单元格写入失败。".
            finalMessage = If(String.IsNullOrWhiteSpace(finalMessage), failedMessage, finalMessage & vbCrLf & failedMessage)
        End If

        ' The result counts as a success once at least one cell was written, even if other cells
        ' failed.
        Return New CostLibraryCellWritebackResult With {
            .IsSuccess = True,
            .ChangedCellCount = succeededCount,
            .UndoAvailable = undoAvailable,
            .Message = finalMessage
        }
    End Function

    ''' <summary>
    ''' Returns False for missing input or when any step of the write throws. The cell is left as it
    ''' was only if the failing step wrote nothing.
    ''' </summary>
    Private Shared Function AccumulateToCell(cell As Excel.Range, newValue As String) As Boolean
        If cell Is Nothing OrElse String.IsNullOrWhiteSpace(newValue) Then Return False

        Try
            Dim hasFormula = False
            Dim oldFormula = ""
            Dim oldValueText = ""

            ' Read errors are swallowed and keep whatever was read so far. If nothing was read,
            ' the cell is treated as empty and newValue is written as-is.
            Try
                hasFormula = CBool(cell.HasFormula)
                If hasFormula Then oldFormula = If(TryCast(cell.Formula, String), "")
                Dim oldValue = cell.Value2
                If oldValue IsNot Nothing Then oldValueText = oldValue.ToString().Trim()
            Catch
            End Try

            ' The formula branch comes first so a formula's computed Value2 is not mistaken for a
            ' plain number. For example, =A1*2 with 3 becomes =A1*2+3. Both numeric checks use the
            ' invariant culture, so a comma decimal such as 1,5 falls through to the text join.
            If hasFormula AndAlso Not String.IsNullOrWhiteSpace(oldFormula) Then
                cell.Formula = oldFormula & "+" & newValue
            ElseIf Double.TryParse(oldValueText, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) AndAlso Double.TryParse(newValue, NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) Then
                ' An existing number is summed with a new number, e.g. 12 and 5 are written as
                ' =12+5.
                cell.Formula = "=" & oldValueText & "+" & newValue
            ElseIf Not String.IsNullOrWhiteSpace(oldValueText) Then
                ' Existing text is joined with the new value as text, e.g. a and b become a+b.
                cell.Value2 = oldValueText & "+" & newValue
            Else
                cell.Value2 = newValue
            End If

            Return True
        Catch
            Return False
        End Try
    End Function
End Class
