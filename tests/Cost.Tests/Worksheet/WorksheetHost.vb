Imports Excel = Microsoft.Office.Interop.Excel

Namespace WorksheetTests

''' <summary>The worksheet jobs' helpers on top of the shared test host: sheets by name, double-clicks.</summary>
Friend NotInheritable Class WorksheetHost
    Inherits TestHost

    ''' <summary>Adds a sheet after the last one and fills it.</summary>
    Public Shared Function AddSheet(book As Excel.Workbook, sheetName As String, ParamArray rows As Object()()) As Excel.Worksheet
        Dim sheet = CType(book.Worksheets.Add(After:=book.Worksheets(book.Worksheets.Count)), Excel.Worksheet)
        sheet.Name = sheetName
        Fill(sheet, rows)
        Return sheet
    End Function

    Public Shared Function Sheet(book As Excel.Workbook, name As String) As Excel.Worksheet
        For Each ws As Excel.Worksheet In book.Worksheets
            If ws.Name = name Then Return ws
        Next
        Return Nothing
    End Function

    Public Shared Function SheetNames(book As Excel.Workbook) As List(Of String)
        Dim names As New List(Of String)()
        For Each ws As Excel.Worksheet In book.Worksheets
            names.Add(ws.Name)
        Next
        Return names
    End Function

    ''' <summary>Closes every workbook the tests opened, without saving.</summary>
    Public Shared Sub CloseAll()
        For Each wb As Excel.Workbook In App().Workbooks.Cast(Of Excel.Workbook)().ToList()
            Try
                wb.Close(False)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A double-click on a cell as Excel reports it: the cell is selected, then SheetBeforeDoubleClick
    ''' is raised through the stand-in's raiser (as the host raises it). Returns Cancel.
    ''' </summary>
    Public Shared Function DoubleClick(cell As Excel.Range) As Boolean
        Dim ws = cell.Worksheet
        CType(ws, Excel._Worksheet).Activate()
        cell.Select()
        Return App().OnSheetBeforeDoubleClick(ws, cell)
    End Function
End Class
End Namespace
