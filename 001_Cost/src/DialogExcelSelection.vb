Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Joins a feature dialog to Excel's SheetSelectionChange for as long as the dialog is open.
''' </summary>
Friend Module DialogExcelSelection
    Public Sub FollowSelection(form As Form, app As Excel.Application, handler As Excel.AppEvents_SheetSelectionChangeEventHandler)
        If form Is Nothing OrElse app Is Nothing Then Return
        AddHandler app.SheetSelectionChange, handler
        AddHandler form.FormClosed, Sub() RemoveHandler app.SheetSelectionChange, handler
    End Sub
End Module
