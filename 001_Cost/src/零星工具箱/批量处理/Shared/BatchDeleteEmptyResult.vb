' Builds the outcome of a batch deletion of empty rows or columns as a ready-to-show message box
' payload: text, caption and icon. Success composes a summary from the counts, Fail wraps a
' caller-supplied message, and callers read IsSuccess to branch.
Namespace 零星工具箱.批量处理.Shared
Public Class BatchDeleteEmptyResult
    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As MessageBoxIcon = MessageBoxIcon.Information

    Public Shared Function Success(ByVal mode As BatchDeleteEmptyMode, ByVal scannedCount As Long, ByVal deletedCount As Long) As BatchDeleteEmptyResult
        ' Any mode other than Rows is reported as columns.
        Dim modeText As String = If(mode = BatchDeleteEmptyMode.Rows, "行", "列")
        ' For Rows with 10 scanned and 3 deleted, the message reads "处理完成：共检查 10 行，删除空行 3 行。".
        Dim captionText As String = If(mode = BatchDeleteEmptyMode.Rows, "批量删除空行", "批量删除空列")

        Return New BatchDeleteEmptyResult() With {
            .IsSuccess = True,
            .Caption = captionText,
            .Message = $"处理完成：共检查 {scannedCount} {modeText}，删除空{modeText} {deletedCount} {modeText}。",
            .MessageKind = MessageBoxIcon.Information
        }
    End Function

    Public Shared Function Fail(ByVal message As String, ByVal caption As String, ByVal icon As MessageBoxIcon) As BatchDeleteEmptyResult
        ' Nothing for message or caption becomes an empty string, so both properties stay non-null
        ' like their defaults.
        Return New BatchDeleteEmptyResult() With {
            .IsSuccess = False,
            .Caption = If(caption, ""),
            .Message = If(message, ""),
            .MessageKind = icon
        }
    End Function
End Class
End Namespace
