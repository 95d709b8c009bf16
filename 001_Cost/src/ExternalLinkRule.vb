' Audit rule that flags formulas pointing into another workbook and can replace such a cell with
' its last result. Scan walks the A1 formula array cached in the context and reports each match
' through AddIssue, with auto-fix allowed. TryAutoFix later finds the cell again from the issue's
' workbook, sheet, row and column. It overwrites the formula with its computed value and shades
' the cell.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel

Public Class ExternalLinkRule
    Implements IAuditRule

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "外部链接"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "High"
        End Get
    End Property

    Public Property Enabled As Boolean = True Implements IAuditRule.Enabled

    Public Sub Scan(context As AuditScanContext) Implements IAuditRule.Scan
        Dim fA1 = context.FormulaA1
        If fA1 Is Nothing Then Return

        ' Upper bounds serve as counts because the cached arrays hold data from index 1, and both
        ' loops start at 1.
        Dim rCount = fA1.GetUpperBound(0)
        Dim cCount = fA1.GetUpperBound(1)

        For r = 1 To rCount
            For c = 1 To cCount
                Dim f = If(fA1(r, c), "").ToString()
                If String.IsNullOrWhiteSpace(f) Then Continue For
                ' An external reference is recognised by a ']' closing a workbook name and followed by
                ' a sheet name and '!', as in [Book.xlsx]Sheet1!A1. The full formula goes into Detail.
                If f.StartsWith("=") AndAlso Regex.IsMatch(f, "\](?:[\w.]*|(?:[^']|'')*')!") Then
                    context.AddIssue(DefaultSeverity, Name, context.GetCellFromArray(r, c),
                                     "公式包含外部工作簿引用，可能导致口径/路径问题",
                                     f,
                                     canAutoFix:=True)
                End If
            Next
        Next
    End Sub

    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Microsoft.Office.Interop.Excel.Application) As Boolean Implements IAuditRule.TryAutoFix
        If issue Is Nothing OrElse excelApp Is Nothing Then Return False
        Try
            Dim ws = FormulaAuditExcelHelper.TryGetIssueWorksheet(excelApp, issue)
            If ws Is Nothing Then Return False
            Dim rng As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Cells(issue.Row, issue.Column), Microsoft.Office.Interop.Excel.Range)
            If rng Is Nothing Then Return False
            ' Value2 is read before clearing, so the formula's last result can be written back as
            ' a constant, which removes the link.
            Dim v As Object = Nothing
            Try
                v = rng.Value2
            Catch
            End Try
            rng.ClearContents()
            ' Value2 returns an error cell as an Integer code; wrapping it in ErrorWrapper writes
            ' the same error back instead of a plain number.
            If TypeOf v Is Integer Then v = New System.Runtime.InteropServices.ErrorWrapper(CInt(v))
            ' An empty result leaves the cell cleared.
            If v IsNot Nothing Then rng.Value2 = v
            Try
                ' A light yellow fill marks the changed cell; a failure to colour does not fail
                ' the fix.
                rng.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(255, 235, 156))
            Catch
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
