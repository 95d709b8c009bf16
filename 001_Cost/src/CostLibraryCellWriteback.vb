' Two plain data holders: one names a target Excel cell range and the text to write into it, the
' other reports success, how many cells changed, whether undo is available and a message.
Imports Microsoft.Office.Interop.Excel
Imports Application = Microsoft.Office.Interop.Excel.Application

Public NotInheritable Class CostLibraryCellWritebackOperation
    Public Property TargetCell As Range
    Public Property Value As String = ""
End Class

Public NotInheritable Class CostLibraryCellWritebackResult
    Public Property IsSuccess As Boolean
    Public Property ChangedCellCount As Integer
    Public Property UndoAvailable As Boolean
    Public Property Message As String = ""
End Class
