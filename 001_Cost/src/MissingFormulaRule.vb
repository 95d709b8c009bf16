' Looks in each column for a few hand-typed numbers among cells that mostly hold formulas. Scan
' counts formula entries and numeric constants per column from the A1 formula array. It uses the
' value array to decide whether a non-formula entry is a number. When a column passes the majority
' test, it reports each constant separately.
Imports Microsoft.Office.Interop.Excel

Public Class MissingFormulaRule
    Implements IAuditRule

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "疑似漏填公式"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "Medium"
        End Get
    End Property

    Public Property Enabled As Boolean = True Implements IAuditRule.Enabled

    Public Sub Scan(context As AuditScanContext) Implements IAuditRule.Scan
        Dim formulaA1 = context.FormulaA1
        Dim values = context.Values
        If formulaA1 Is Nothing Then Return

        Dim rowCount = formulaA1.GetLength(0)
        Dim colCount = formulaA1.GetLength(1)

        For c = 1 To colCount
            Dim formulaRows As Integer = 0
            Dim constantRows As New List(Of Integer)

            For r = 1 To rowCount
                ' Blank entries count as neither kind, so gaps in a column do not weaken the
                ' majority.
                Dim formula = If(formulaA1(r, c), "").ToString()

                If Not String.IsNullOrWhiteSpace(formula) Then
                    If formula.StartsWith("=") Then
                        formulaRows += 1
                    Else
                        ' 检查对应值单元格是否有实际值（不是空单元格）
                        Dim cellValue As Object = Nothing
                        If values IsNot Nothing Then
                            ' A failed index read leaves cellValue Nothing and the entry is
                            ' skipped. With no value array at all, no constants are counted and
                            ' the column is never reported.
                            Try
                                cellValue = values(r, c)
                            Catch
                            End Try
                        End If
                        ' Only numeric values count, so labels or notes typed into the column are
                        ' ignored.
                        If cellValue IsNot Nothing AndAlso (TypeOf cellValue Is Double OrElse TypeOf cellValue Is Integer OrElse TypeOf cellValue Is Decimal OrElse TypeOf cellValue Is Single) Then
                            constantRows.Add(r)
                        End If
                    End If
                End If
            Next

            Dim totalDataRows As Integer = formulaRows + constantRows.Count
            ' Eight formulas and two numeric constants give 10 rows. Since 8 ≥ 7.0 and 2 ≤ 3, both
            ' constants are reported. With four constants the column is left alone. Four formulas
            ' and one constant also pass, because 4 ≥ 3.5.
            If totalDataRows >= 5 AndAlso formulaRows >= totalDataRows * 0.7 AndAlso constantRows.Count > 0 AndAlso constantRows.Count <= 3 Then
                For Each r In constantRows
                    context.AddIssue(
                        DefaultSeverity,
                        Name,
                        context.GetCellFromArray(r, c),
                        "同列大多数行有公式，但此行是手工输入的常量值",
                        "该列共 " & totalDataRows & " 行数据，其中 " & formulaRows & " 行有公式，此行为常量",
                        False,
                        Nothing,
                        Nothing
                    )
                Next
            End If
        Next
    End Sub

    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function

End Class
