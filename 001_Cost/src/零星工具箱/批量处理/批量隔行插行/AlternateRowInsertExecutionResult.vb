' Carries the outcome of a row-insertion run back to the caller as a success flag, a message, a
' caption and a message kind. Success composes the report from the run's figures, and Fail wraps
' text supplied by the caller.
Namespace 零星工具箱.批量处理.批量隔行插行
    Public Class AlternateRowInsertExecutionResult
        Public Property IsSuccess As Boolean
        Public Property Message As String = ""
        Public Property Caption As String = ""
        Public Property MessageKind As AlternateRowInsertMessageKind = AlternateRowInsertMessageKind.None

        Public Shared Function Success(startRowIndex As Long, endRowIndex As Long, selectedRowCount As Long, intervalRowCount As Integer, insertRowCount As Integer, insertedGroupCount As Long) As AlternateRowInsertExecutionResult
            Dim message As String
            ' Zero groups is still reported as success, with an informational message. For
            ' example, 3 selected rows with an interval of 5 give 0 groups.
            If insertedGroupCount <= 0 Then
                message = $"当前选区为第 {startRowIndex}-{endRowIndex} 行，共 {selectedRowCount} 行，" &
                          $"未达到每隔 {intervalRowCount} 行的插入条件，本次未插入任何行。"
            Else
                ' Multiplies in Long because the group count is Long. For example, 4 groups of 2
                ' rows give 8 new rows.
                Dim totalInsertedRows As Long = insertedGroupCount * insertRowCount
                message = $"处理完成：已按第 {startRowIndex}-{endRowIndex} 行执行整行插入，" &
                          $"每隔 {intervalRowCount} 行插入 {insertRowCount} 行，" &
                          $"共插入 {insertedGroupCount} 次，新增 {totalInsertedRows} 行。"
            End If

            Return New AlternateRowInsertExecutionResult With {
                .IsSuccess = True,
                .Message = message,
                .Caption = "批量隔行插行",
                .MessageKind = AlternateRowInsertMessageKind.Information
            }
        End Function

        ''' <summary>
        ''' Null message or caption text becomes an empty string, so callers can display these
        ''' values without null checks.
        ''' </summary>
        Public Shared Function Fail(message As String, caption As String, kind As AlternateRowInsertMessageKind) As AlternateRowInsertExecutionResult
            Return New AlternateRowInsertExecutionResult With {
                .IsSuccess = False,
                .Message = If(message, ""),
                .Caption = If(caption, ""),
                .MessageKind = kind
            }
        End Function
    End Class
End Namespace
