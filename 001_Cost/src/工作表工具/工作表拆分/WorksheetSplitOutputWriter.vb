' Writes a six-column quantity list into an Excel worksheet: a merged title in row 1, the project
' name in row 2, fixed headers in row 3 and detail rows from row 4. The list overload copies
' ragged row arrays into one rectangular block and passes it to the array overload. That overload
' writes the block in a single Range assignment and then calls the private formatter. The
' formatter styles rows only down to the last written row, adds a filter and freezes panes below
' the headers.
Option Explicit On

Imports System.Drawing
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表拆分
Friend NotInheritable Class WorksheetSplitOutputWriter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the count including Nothing rows, which become blank lines; e.g. rows of lengths 8
    ''' and 3 give two output rows, the first cut to six columns and the second filling only A to C.
    ''' </summary>
    Friend Shared Function WriteStandardSheet(targetSheet As Worksheet, unitName As String, rows As IList(Of Object())) As Integer
        If targetSheet Is Nothing Then Return 0

        Dim rowCount = If(rows Is Nothing, 0, rows.Count)
        Dim outputValues As Object(,) = Nothing
        If rowCount > 0 Then
            outputValues = New Object(rowCount - 1, 5) {}
            For i = 0 To rowCount - 1
                Dim row As Object() = rows(i)
                If row Is Nothing Then Continue For
                ' An empty row gives an upper bound of -1, so nothing is copied for it.
                For j = 0 To Math.Min(5, row.Length - 1)
                    outputValues(i, j) = row(j)
                Next
            Next
        End If

        ' With no rows, Nothing and 0 are passed, so headers and formatting are still written.
        WriteStandardSheet(targetSheet, unitName, outputValues, rowCount)
        Return rowCount
    End Function

    ' 按标准表头写入本表明细，并按本表实际数据范围收尾格式。
    Friend Shared Sub WriteStandardSheet(targetSheet As Worksheet, unitName As String, outputValues As Object(,), rowCount As Integer)
        If targetSheet Is Nothing Then Return

        ' Clear removes formats as well as values, so styling from an earlier, longer output does
        ' not linger below the new last row.
        targetSheet.Cells.Clear()
        targetSheet.Range("A1:F1").Merge()
        targetSheet.Range("A1").Value2 = "分部分项工程量清单"
        targetSheet.Range("A2:F2").Merge()
        targetSheet.Range("A2").Value2 = "工程名称：" & unitName
        targetSheet.Cells(3, 1).Value2 = "序号"
        targetSheet.Cells(3, 2).Value2 = "项目编码"
        targetSheet.Cells(3, 3).Value2 = "项目名称"
        targetSheet.Cells(3, 4).Value2 = "项目特征描述"
        targetSheet.Cells(3, 5).Value2 = "计量单位"
        targetSheet.Cells(3, 6).Value2 = "工程量"

        If rowCount > 0 AndAlso outputValues IsNot Nothing Then
            Dim outputRange As Range = targetSheet.Range(targetSheet.Cells(4, 1), targetSheet.Cells(rowCount + 3, 6))
            ' Column B is set to text before the values are written, so numeric-looking item codes
            ' keep leading zeros.
            targetSheet.Range(targetSheet.Cells(4, 2), targetSheet.Cells(rowCount + 3, 2)).NumberFormat = "@"
            outputRange.Value2 = outputValues
        End If

        ' Math.Max keeps the three header rows formatted when there is no data; with 5 data rows
        ' the last row is 8.
        FormatStandardSheet(targetSheet, Math.Max(3, rowCount + 3))
    End Sub

    ' 按标准清单表样式设置本表格式，并限制格式只到本表实际最后一行
    Private Shared Sub FormatStandardSheet(targetSheet As Worksheet, lastOutputRow As Integer)
        Dim dataRange As Range = targetSheet.Range(targetSheet.Cells(1, 1), targetSheet.Cells(lastOutputRow, 6))
        dataRange.Font.Name = "微软雅黑"
        dataRange.Font.Size = 9
        dataRange.WrapText = True
        dataRange.VerticalAlignment = XlVAlign.xlVAlignCenter

        targetSheet.Range("A1:F1").Font.Bold = True
        targetSheet.Range("A1:F1").Font.Size = 14
        targetSheet.Range("A1:F1").HorizontalAlignment = XlHAlign.xlHAlignCenter
        targetSheet.Rows(1).RowHeight = 30

        targetSheet.Range("A2:F2").Font.Bold = True
        targetSheet.Range("A2:F2").HorizontalAlignment = XlHAlign.xlHAlignLeft
        targetSheet.Rows(2).RowHeight = 24

        Dim headerRange As Range = targetSheet.Range("A3:F3")
        headerRange.Font.Bold = True
        headerRange.HorizontalAlignment = XlHAlign.xlHAlignCenter
        headerRange.Interior.Color = ColorTranslator.ToOle(Color.FromArgb(226, 239, 218))
        targetSheet.Rows(3).RowHeight = 28

        ' Skipped when there is no data, because a range from row 4 to row 3 would restyle the
        ' header row.
        If lastOutputRow >= 4 Then
            targetSheet.Range(targetSheet.Cells(4, 1), targetSheet.Cells(lastOutputRow, 6)).RowHeight = 28
            targetSheet.Range(targetSheet.Cells(4, 1), targetSheet.Cells(lastOutputRow, 1)).HorizontalAlignment = XlHAlign.xlHAlignCenter
            targetSheet.Range(targetSheet.Cells(4, 2), targetSheet.Cells(lastOutputRow, 4)).HorizontalAlignment = XlHAlign.xlHAlignLeft
            targetSheet.Range(targetSheet.Cells(4, 5), targetSheet.Cells(lastOutputRow, 6)).HorizontalAlignment = XlHAlign.xlHAlignCenter
        End If

        dataRange.Borders.LineStyle = XlLineStyle.xlContinuous
        dataRange.Borders.Weight = XlBorderWeight.xlThin

        targetSheet.Columns(1).ColumnWidth = 8
        targetSheet.Columns(2).ColumnWidth = 16
        targetSheet.Columns(3).ColumnWidth = 24
        targetSheet.Columns(4).ColumnWidth = 46
        targetSheet.Columns(5).ColumnWidth = 12
        targetSheet.Columns(6).ColumnWidth = 14

        ' Row 3 becomes the filter header; failures are ignored so the rest of the formatting
        ' still runs.
        Try
            targetSheet.Range(targetSheet.Cells(3, 1), targetSheet.Cells(lastOutputRow, 6)).AutoFilter(1)
        Catch
        End Try

        ' Freezing depends on the active window and selection, so the sheet is activated and A4
        ' selected; turning FreezePanes off first moves the split even if panes were already
        ' frozen elsewhere.
        Try
            targetSheet.Activate()
            targetSheet.Range("A4").Select()
            targetSheet.Application.ActiveWindow.FreezePanes = False
            targetSheet.Application.ActiveWindow.FreezePanes = True
        Catch
        End Try
    End Sub

End Class
End Namespace
