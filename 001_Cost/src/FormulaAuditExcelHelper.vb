' Locates the worksheet an issue refers to among the workbooks open in one Excel instance. The
' lookup tries the named workbook first, then the active workbook, then every open workbook, and
' returns the first sheet it finds with the given name. Each step swallows COM errors, so a
' missing workbook or sheet just moves the search to the next step. The auto-fix methods of the
' rules call TryGetIssueWorksheet with the stored issue.
Imports Microsoft.Office.Interop.Excel

Friend NotInheritable Class FormulaAuditExcelHelper
    ''' <summary>
    ''' A private constructor, so the class is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function TryGetWorksheet(excelApp As Microsoft.Office.Interop.Excel.Application,
                                           workbookName As String,
                                           worksheetName As String) As Microsoft.Office.Interop.Excel.Worksheet
        ' The sheet name is required; the workbook name is optional and only narrows the first
        ' attempt.
        If excelApp Is Nothing OrElse String.IsNullOrWhiteSpace(worksheetName) Then Return Nothing

        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        If Not String.IsNullOrWhiteSpace(workbookName) Then
            Try
                Dim wb = excelApp.Workbooks(workbookName)
                If wb IsNot Nothing Then
                    ws = TryCast(wb.Worksheets(worksheetName), Microsoft.Office.Interop.Excel.Worksheet)
                    If ws IsNot Nothing Then Return ws
                End If
            Catch
            End Try
        End If

        Try
            Dim activeWb = excelApp.ActiveWorkbook
            If activeWb IsNot Nothing Then
                ws = TryCast(activeWb.Worksheets(worksheetName), Microsoft.Office.Interop.Excel.Worksheet)
                If ws IsNot Nothing Then Return ws
            End If
        Catch
        End Try

        Try
            ' Because of these fallbacks, a same-named sheet in another open workbook can be
            ' returned when the named workbook is not open.
            For Each wb As Microsoft.Office.Interop.Excel.Workbook In excelApp.Workbooks
                If wb Is Nothing Then Continue For
                ws = Nothing
                Try
                    ws = TryCast(wb.Worksheets(worksheetName), Microsoft.Office.Interop.Excel.Worksheet)
                Catch
                    ws = Nothing
                End Try
                If ws IsNot Nothing Then Return ws
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Public Shared Function TryGetIssueWorksheet(excelApp As Microsoft.Office.Interop.Excel.Application,
                                                issue As FormulaAuditIssueRow) As Microsoft.Office.Interop.Excel.Worksheet
        If issue Is Nothing Then Return Nothing
        Return TryGetWorksheet(excelApp, issue.WorkbookName, issue.WorksheetName)
    End Function
End Class
