''' <summary>
''' Contract for an audit rule: it has a name, a default severity and an on/off switch, scans an
''' AuditScanContext, and tries to auto-fix one issue row against Excel, reporting success.
''' </summary>
Public Interface IAuditRule
    ReadOnly Property Name As String
    ReadOnly Property DefaultSeverity As String
    Property Enabled As Boolean
    Sub Scan(context As AuditScanContext)
    Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Microsoft.Office.Interop.Excel.Application) As Boolean
End Interface
