''' <summary>
''' Holds one reported formula issue: its index, category, severity and rule name, the workbook,
''' sheet, address, row and column where it sits, summary and detail text, the formula, whether it
''' can be auto-fixed, and two related addresses.
''' </summary>
Public Class FormulaAuditIssueRow
    Public Property Index As Integer
    Public Property Category As String
    Public Property Severity As String
    Public Property RuleName As String
    Public Property WorkbookName As String
    Public Property WorksheetName As String
    Public Property Address As String
    Public Property Row As Integer
    Public Property Column As Integer
    Public Property Summary As String
    Public Property Detail As String
    Public Property Formula As String
    Public Property CanAutoFix As Boolean
    Public Property SuggestedAddress As String
    Public Property CurrentRefAddress As String
End Class
