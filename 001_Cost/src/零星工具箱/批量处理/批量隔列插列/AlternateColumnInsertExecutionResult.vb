' Carries the outcome of one insertion run as a success flag, message text, caption and message
' kind. It is built through the Success and Fail factories rather than set field by field.
Option Strict On
Option Explicit On

Namespace 零星工具箱.批量处理.批量隔列插列
Public Class AlternateColumnInsertExecutionResult

    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As AlternateColumnInsertMessageKind = AlternateColumnInsertMessageKind.None

    ''' <summary>
    ''' Always reports IsSuccess True with Information kind and the fixed caption. Only the message
    ''' text depends on the counts passed in.
    ''' </summary>
    Public Shared Function Success(startColumnIndex As Long,
                                   endColumnIndex As Long,
                                   selectedColumnCount As Long,
                                   intervalColumnCount As Integer,
                                   insertColumnCount As Integer,
                                   insertedGroupCount As Long) As AlternateColumnInsertExecutionResult
        Dim message As String
        ' Zero groups means the selection was narrower than the interval. The message says nothing
        ' was inserted, yet the result still counts as success.
        If insertedGroupCount <= 0 Then
            message = $"当前选区为第 {startColumnIndex}-{endColumnIndex} 列，共 {selectedColumnCount} 列，" &
                      $"未达到每隔 {intervalColumnCount} 列的插入条件，本次未插入任何列。"
        Else
            ' Total new columns are groups times columns per group, so 3 groups of 2 give 6.
            Dim insertedColumnCount As Long = insertedGroupCount * insertColumnCount
            message = $"处理完成：已按第 {startColumnIndex}-{endColumnIndex} 列执行整列插入，" &
                      $"每隔 {intervalColumnCount} 列插入 {insertColumnCount} 列，" &
                      $"共插入 {insertedGroupCount} 次，新增 {insertedColumnCount} 列。"
        End If

        Return New AlternateColumnInsertExecutionResult() With {
            .IsSuccess = True,
            .Message = message,
            .Caption = "批量隔列插列",
            .MessageKind = AlternateColumnInsertMessageKind.Information
        }
    End Function

    ''' <summary>
    ''' A Nothing message or caption becomes an empty string, so Message and Caption are never
    ''' Nothing.
    ''' </summary>
    Public Shared Function Fail(message As String,
                                caption As String,
                                kind As AlternateColumnInsertMessageKind) As AlternateColumnInsertExecutionResult
        Return New AlternateColumnInsertExecutionResult() With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = kind
        }
    End Function

End Class
End Namespace
