' Plain data records for worksheet merging: selected sheets, pending range copies with their row
' and column counts, per-workbook groups of sheet names and row spans of text, plus a sheet item
' that builds its own display label.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports ExcelApp = Microsoft.Office.Interop.Excel.Application


Namespace 工作表工具.工作表合并
Public Class WorkbookWorksheetSelection
    Public Property WorkbookName As String
    Public Property WorkbookFullName As String
    Public Property WorksheetName As String
End Class

Friend Class CopyJob
    Public Property SourceRange As Excel.Range
    Public Property DataRowCount As Integer
    Public Property ColCount As Integer
    Public Property SourceLabel As String
    Public Property IsHeader As Boolean
End Class

Friend Class WorkbookSheetCopyGroup
    Public Property Workbook As Excel.Workbook
    Public Property WorkbookFullName As String
    ''' <summary>
    ''' Starts as an empty list, so names can be added without a null check.
    ''' </summary>
    Public Property SheetNames As New List(Of String)()
End Class

Friend Class SourceColumnEntry
    Public Property StartRow As Integer
    Public Property RowCount As Integer
    Public Property Text As String
End Class

Friend Class WorksheetMergeSheetItem
    Public Property WorkbookName As String
    Public Property WorkbookFullName As String
    Public Property Name As String
    Public Property Visible As Boolean

    Public Overrides Function ToString() As String
        ' The If guards against Nothing before Trim; a blank or whitespace-only name falls back to
        ' the placeholder label.
        Dim wb As String = (If(WorkbookName, "")).Trim()
        If String.IsNullOrWhiteSpace(wb) Then wb = "(未命名工作簿)"
        ' For example, "Book1", "Sheet2" and Visible False give "Book1｜Sheet2 (隐藏)".
        If Visible Then
            Return wb & "｜" & Name
        Else
            Return wb & "｜" & Name & " (隐藏)"
        End If
    End Function
End Class



End Namespace
