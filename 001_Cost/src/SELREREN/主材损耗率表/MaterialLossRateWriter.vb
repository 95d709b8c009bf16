' Writes a chosen loss rate into every cell of the current Excel selection. When the tag is
' "DIAGONAL", it instead clears each cell and draws a thin diagonal-down border. Failures are
' reported through ErrorMessage rather than thrown, and SuccessCount counts the cells written.
Imports System
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.主材损耗率表
Public NotInheritable Class MaterialLossRateWriter
    Private Sub New()
    End Sub

    Public Shared Function ApplySelection(app As Microsoft.Office.Interop.Excel.Application, tagValue As String) As MaterialLossRateWriteResult
        Dim result As New MaterialLossRateWriteResult()
        If app Is Nothing Then
            result.ErrorMessage = "未获取到 Excel 引用，请关闭窗口后重新打开。"
            Return result
        End If

        Dim selection As Object = Nothing
        Try
            ' Reading Selection can throw, and that exception is swallowed so the caller gets the
            ' select-a-cell message instead.
            selection = app.Selection
        Catch
        End Try

        ' The selection may be a shape or chart rather than a range, in which case the cast yields
        ' Nothing.
        Dim selectedRange = TryCast(selection, Microsoft.Office.Interop.Excel.Range)
        If selectedRange Is Nothing Then
            result.ErrorMessage = "请先在 Excel 中选中一个单元格。"
            Return result
        End If

        Try
            If tagValue = "DIAGONAL" Then
                For Each cell As Microsoft.Office.Interop.Excel.Range In selectedRange.Cells
                    cell.Value2 = ""

                    With cell.Borders(XlBordersIndex.xlDiagonalDown)
                        .LineStyle = XlLineStyle.xlContinuous
                        .Weight = XlBorderWeight.xlThin
                        .ColorIndex = XlColorIndex.xlColorIndexAutomatic
                    End With

                    result.SuccessCount += 1
                Next

                Return result
            End If

            Dim rate As Double
            ' Invariant parsing without thousands separators comes first so "1,5" is not read as
            ' 15. If that fails, the current culture is tried, so under a comma-decimal culture
            ' "1,5" becomes 1.5.
            If Not Double.TryParse(tagValue, Globalization.NumberStyles.Any And Not Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, rate) AndAlso
               Not Double.TryParse(tagValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, rate) Then
                result.ErrorMessage = "无法识别损耗率数值。"
                Return result
            End If

            For Each cell As Microsoft.Office.Interop.Excel.Range In selectedRange.Cells
                cell.Value2 = rate
                result.SuccessCount += 1
            Next
        Catch ex As Exception
            result.ErrorMessage = ex.Message
        End Try

        Return result
    End Function

End Class
End Namespace
