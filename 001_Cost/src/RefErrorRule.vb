' Audit rule that flags formulas containing broken references or unknown names and can clear them.
' Scan visits each cell of the A1 formula array cached in the context and skips cells that hold no
' formula. It reports any formula whose text contains #REF! or #NAME?, in any letter case, through
' AddIssue with auto-fix allowed. TryAutoFix finds the cell again from the issue's workbook,
' sheet, row and column, empties it and gives it a light red fill.
Imports System.Drawing
Imports Microsoft.Office.Interop.Excel

Public Class RefErrorRule
    Implements IAuditRule

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "REF错误"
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

        Dim rCount = fA1.GetUpperBound(0)
        Dim cCount = fA1.GetUpperBound(1)

        For r = 1 To rCount
            For c = 1 To cCount
                Dim f = If(fA1(r, c), "").ToString()
                If String.IsNullOrWhiteSpace(f) Then Continue For
                ' Constant values are skipped, so a typed error value is not reported, only a
                ' formula containing the marker.
                If Not f.StartsWith("=") Then Continue For

                ' This is a plain text search, so the markers also match when they appear inside a
                ' quoted string in the formula.
                If f.IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse f.IndexOf("#NAME?", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    context.AddIssue(DefaultSeverity, Name, context.GetCellFromArray(r, c),
                                     "公式包含无效引用(#REF/#NAME)",
                                     "建议检查是否有删除列/移动区域导致引用失效",
                                     canAutoFix:=True)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns True once the cell is cleared, even if colouring fails. Returns False when the
    ''' issue, the application, the sheet or the cell cannot be resolved, or when clearing throws.
    ''' </summary>
    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Microsoft.Office.Interop.Excel.Application) As Boolean Implements IAuditRule.TryAutoFix
        If issue Is Nothing OrElse excelApp Is Nothing Then Return False
        Try
            Dim ws = FormulaAuditExcelHelper.TryGetIssueWorksheet(excelApp, issue)
            If ws Is Nothing Then Return False
            Dim rng As Microsoft.Office.Interop.Excel.Range = TryCast(ws.Cells(issue.Row, issue.Column), Microsoft.Office.Interop.Excel.Range)
            If rng Is Nothing Then Return False
            ' 清空坏引用
            rng.ClearContents()
            ' 额外：标红提醒
            Try
                rng.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(255, 199, 206))
            Catch
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
