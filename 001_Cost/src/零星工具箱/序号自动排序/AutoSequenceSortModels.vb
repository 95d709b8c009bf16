' Data types for the sequence-numbering feature. AutoSequenceSortColumnOption pairs a worksheet
' column index with display text. AutoSequenceSortExecutionResult carries the outcome, message,
' caption and message kind, and is built through its Success and Fail factories.
' AutoSequenceSortFormState holds the current selection, the column choices, the three selected
' column indexes and the start row.
Namespace 零星工具箱.序号自动排序

Public Class AutoSequenceSortColumnOption
    Public Property ColumnIndex As Integer
    Public Property DisplayText As String = ""

    ''' <summary>
    ''' The clone turns a Nothing DisplayText into an empty string, so the copy never carries a null
    ''' text.
    ''' </summary>
    Public Function Clone() As AutoSequenceSortColumnOption
        Return New AutoSequenceSortColumnOption() With {
            .ColumnIndex = ColumnIndex,
            .DisplayText = If(DisplayText, "")}
    End Function

    ''' <summary>
    ''' Code that formats an option through ToString gets DisplayText unchanged, which is Nothing if
    ''' it was set to Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayText
    End Function
End Class

Public Class AutoSequenceSortExecutionResult
    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As AutoSequenceSortMessageKind = AutoSequenceSortMessageKind.None

    ''' <summary>
    ''' Builds the summary message from the four counts, for example start row 5, 3 changed, 10
    ''' numbered and 2 cleared. The result is always marked as a success of the Information kind.
    ''' </summary>
    Public Shared Function Success(startRowIndex As Integer, changedCount As Integer, numberedRowCount As Integer, clearedRowCount As Integer) As AutoSequenceSortExecutionResult
        Return New AutoSequenceSortExecutionResult() With {
            .IsSuccess = True,
            .Message = $"处理完成：从第 {startRowIndex} 行开始，已更新 {changedCount} 个序号，共编号 {numberedRowCount} 行，清空 {clearedRowCount} 行序号。",
            .Caption = "序号自动排序",
            .MessageKind = AutoSequenceSortMessageKind.Information}
    End Function

    ''' <summary>
    ''' Nothing for the message or caption becomes an empty string, so callers can show them without
    ''' null checks.
    ''' </summary>
    Public Shared Function Fail(message As String, caption As String, kind As AutoSequenceSortMessageKind) As AutoSequenceSortExecutionResult
        Return New AutoSequenceSortExecutionResult() With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = kind}
    End Function
End Class

Public Class AutoSequenceSortFormState
    ''' <summary>
    ''' The column indexes default to 0 and the start row defaults to 5.
    ''' </summary>
    Public Property CurrentSelectionAddress As String = "(无)"
    Public Property IsContinuousSelection As Boolean = True
    Public Property ColumnOptions As New List(Of AutoSequenceSortColumnOption)()
    Public Property SelectedSequenceColumnIndex As Integer = 0
    Public Property SelectedProjectNameColumnIndex As Integer = 0
    Public Property SelectedProjectFeatureColumnIndex As Integer = 0
    Public Property StartRowIndex As Integer = 5
End Class
End Namespace
