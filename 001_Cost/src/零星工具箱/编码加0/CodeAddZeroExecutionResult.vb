' Carries the outcome of a CodeAddZero operation. Success leaves Message and Caption empty and
' MessageKind as None, while Fail fills in the text and kind for a message box.
Namespace 零星工具箱.编码加0
Public Class CodeAddZeroExecutionResult

    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As CodeAddZeroMessageKind = CodeAddZeroMessageKind.None

    Public Shared Function Success() As CodeAddZeroExecutionResult
        Return New CodeAddZeroExecutionResult() With {
            .IsSuccess = True
        }
    End Function

    Public Shared Function Fail(ByVal message As String,
                                ByVal caption As String,
                                ByVal kind As CodeAddZeroMessageKind) As CodeAddZeroExecutionResult
        ' A null message or caption becomes an empty string, so callers can show them without null
        ' checks.
        Return New CodeAddZeroExecutionResult() With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = kind
        }
    End Function

End Class
End Namespace
