' Plain data holders for the sort feature: the parsed parts of one code, selection details, and
' the outcome of a run built by the Success and Fail factories.
Namespace 零星工具箱.清单排序
Public Class BillSortCodeInfo
    Public Property Prefix9 As String = ""
    ''' <summary>
    ''' Nothing for a bare nine-digit code; otherwise the value of the last three digits.
    ''' </summary>
    Public Property Suffix As Integer?
End Class

Public Class BillSortSelectionInfo
    Public Property HasSelection As Boolean = False
    Public Property SelectionAddress As String = "(无)"
End Class

Public Class BillSortExecutionResult
    Public Property IsSuccess As Boolean
    Public Property ChangedCount As Integer
    Public Property InvalidCount As Integer
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As BillSortMessageKind = BillSortMessageKind.None

    ''' <summary>
    ''' The message mentions invalid codes only when there are some; the caption is fixed and the
    ''' kind is Information.
    ''' </summary>
    Public Shared Function Success(changedCount As Integer, invalidCount As Integer) As BillSortExecutionResult
        Dim message As String
        If invalidCount > 0 Then
            message = $"处理完成：已更新 {changedCount} 个编码，发现 {invalidCount} 个异常编码并已标红。"
        Else
            message = $"处理完成：已更新 {changedCount} 个编码。"
        End If

        Return New BillSortExecutionResult() With {
            .IsSuccess = True,
            .ChangedCount = changedCount,
            .InvalidCount = invalidCount,
            .Message = message,
            .Caption = "清单排序",
            .MessageKind = BillSortMessageKind.Information
        }
    End Function

    ''' <summary>
    ''' Counts stay zero on failure, and a Nothing message or caption becomes an empty string.
    ''' </summary>
    Public Shared Function Fail(message As String,
                                caption As String,
                                kind As BillSortMessageKind) As BillSortExecutionResult
        Return New BillSortExecutionResult() With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = kind
        }
    End Function
End Class
End Namespace
