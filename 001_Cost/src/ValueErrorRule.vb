' Scans every cell of the context's value array, not just the mapped data rows, and reports as a
' High issue each cell holding one of two integer error codes or a string that contains #VALUE! in
' any case. It needs no column mapping, so it runs even where the column rules stop early.
Imports System
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' 全表扫描，检测单元格值包含 #VALUE! 错误的规则
''' </summary>
Public Class ValueErrorRule
    Implements IAuditRule

    Private _Enabled As Boolean = True           ' 规则是否启用

    Public ReadOnly Property Name As String Implements IAuditRule.Name
        Get
            Return "VALUE错误"
        End Get
    End Property

    Public ReadOnly Property DefaultSeverity As String Implements IAuditRule.DefaultSeverity
        Get
            Return "High"
        End Get
    End Property

    Public Property Enabled As Boolean Implements IAuditRule.Enabled
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public Sub [Scan](context As AuditScanContext) Implements IAuditRule.Scan
        Dim arr As Object(,) = context.Values
        If arr Is Nothing Then Return
        Dim rowCount As Integer = arr.GetLength(0)
        Dim colCount As Integer = arr.GetLength(1)

        ' Loops start at 1 with no start-row offset, so header rows are included.
        For r As Integer = 1 To rowCount
            For c As Integer = 1 To colCount
                Dim v As Object = arr(r, c)
                If v Is Nothing Then Continue For

                Dim isError As Boolean = False
                ' Only Integer values are compared with the codes; other numeric types, such as
                ' Double, never match.
                If TypeOf v Is Integer Then
                    Dim ev As Integer = CInt(v)
                    ' 2-D array 中存为 2015 对应的整数值是 -2146826273
                    If ev = -2146826273 OrElse ev = 2015 Then
                        ' #VALUE!
                        isError = True
                    End If
                ElseIf TypeOf v Is String Then
                    ' Substring matching also catches text that merely quotes #VALUE!.
                    If CStr(v).IndexOf("#VALUE!", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        isError = True
                    End If
                End If

                If isError Then
                    context.AddIssue(
                        DefaultSeverity, Name,
                        context.GetCellFromArray(r, c),
                        "单元格包含 #VALUE! 错误",
                        "公式计算结果为错误值，请检查公式参数类型是否正确",
                        False, Nothing, Nothing)
                End If
            Next c
        Next r
    End Sub

    ''' <summary>
    ''' Always returns False; no fix is attempted.
    ''' </summary>
    Public Function TryAutoFix(issue As FormulaAuditIssueRow, excelApp As Application) As Boolean Implements IAuditRule.TryAutoFix
        Return False
    End Function
End Class
