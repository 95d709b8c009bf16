' Writes one extraction result into a cell: the row's Excel formula first, otherwise its numeric
' result, otherwise an empty string.
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.参数提取
    Public NotInheritable Class ParameterPriceWritebackService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A whitespace-only formula counts as absent, so when a row has both a formula and a
        ''' value, the formula wins.
        ''' </summary>
        Public Shared Sub WriteCell(targetCell As Range, row As ParameterExtractRow)
            If targetCell Is Nothing Then Throw New ArgumentNullException(NameOf(targetCell))
            If row Is Nothing Then Throw New ArgumentNullException(NameOf(row))

            If Not String.IsNullOrWhiteSpace(row.ExcelFormula) Then
                targetCell.Formula = row.ExcelFormula
                Return
            End If

            If row.ResultValue.HasValue Then
                targetCell.Value2 = row.ResultValue.Value
                Return
            End If

            targetCell.Value2 = ""
        End Sub
    End Class
End Namespace
