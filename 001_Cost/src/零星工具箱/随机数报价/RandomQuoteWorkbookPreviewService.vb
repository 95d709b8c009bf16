' Opens an Excel workbook read-only through a caller-supplied Excel.Application and turns its
' worksheets into preview objects for display. The three public entry points share one sequence:
' they validate the path, save and switch off DisplayAlerts, ScreenUpdating and EnableEvents, and
' open the file read-only. Each then builds its result and, in a Finally block, closes the
' workbook without saving, releases the COM workbook and restores the three saved settings.
' LoadWorkbookSummary records only per-sheet sizes with IsLoaded False, LoadSheetPreview loads one
' named sheet, and LoadWorkbookPreview loads every sheet with cell text and pixel sizes capped by
' fixed limits. The remaining helpers turn Excel formatting into CSS-like strings.
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.随机数报价

''' <summary>
''' 主报价工作簿预览服务：读取现有单元格展示内容和尺寸。
''' </summary>
Public Class RandomQuoteWorkbookPreviewService
    ''' <summary>
    ''' These caps bound how much of each sheet is read. A sheet whose used range is 1000 rows by 80
    ''' columns yields a 300 by 60 preview, with both truncation flags set True.
    ''' </summary>
    Private Const MaxPreviewRowsPerSheet As Integer = 300
    Private Const MaxPreviewColumnsPerSheet As Integer = 60

    ''' <summary>
    ''' The progress callback receives (sheets loaded so far, total sheets, sheet name). Errors from
    ''' opening or reading the workbook propagate to the caller only after the Finally block has
    ''' closed the workbook and restored the application settings.
    ''' </summary>
    Public Function LoadWorkbookPreview(app As Excel.Application, filePath As String,
                                        Optional progress As Action(Of Integer, Integer, String) = Nothing) As RandomQuoteWorkbookPreview
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        ' A blank path and a missing file both raise FileNotFoundException, so Excel is never
        ' touched for a bad path.
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("未找到主报价工作簿。", filePath)
        End If

        ' These values are captured before anything is changed so that Finally can put back
        ' whatever the caller had, even when Open throws.
        Dim oldAlerts = app.DisplayAlerts
        Dim oldScreenUpdating = app.ScreenUpdating
        Dim oldEnableEvents = app.EnableEvents
        Dim wb As Excel.Workbook = Nothing

        Try
            app.DisplayAlerts = False
            app.ScreenUpdating = False
            app.EnableEvents = False

            ' The workbook is opened with UpdateLinks 0 and ReadOnly True, and it is closed with
            ' Close(False), so the file on disk is never written.
            wb = app.Workbooks.Open(filePath, 0, True, IgnoreReadOnlyRecommended:=True, AddToMru:=False)
            Dim result As New RandomQuoteWorkbookPreview With {
                .FilePath = filePath,
                .WorkbookName = Path.GetFileName(filePath),
                .LoadedAt = DateTime.Now
            }
            ' Math.Max keeps the total at least 1, so a progress consumer that divides by it never
            ' sees zero.
            Dim totalSheets = Math.Max(1, wb.Worksheets.Count)
            Dim loadedSheets = 0
            For Each obj In wb.Worksheets
                Dim ws = TryCast(obj, Excel.Worksheet)
                If ws Is Nothing Then Continue For

                loadedSheets += 1
                ' The callback fires before the sheet is built, so for three sheets it reports
                ' 1/3, 2/3 and 3/3 as each one starts loading.
                progress?.Invoke(loadedSheets, totalSheets, If(ws.Name, ""))
                result.Sheets.Add(BuildSheetPreview(ws))
            Next
            Return result
        Finally
            ' Close failures are swallowed so that the COM release and the settings restore below
            ' still run.
            If wb IsNot Nothing Then
                Try
                    wb.Close(False)
                Catch
                End Try
                If Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(wb)
            End If

            ' Each setting is restored inside its own Try so that one failing property does not
            ' stop the others from being restored.
            Try
                app.DisplayAlerts = oldAlerts
            Catch
            End Try
            Try
                app.ScreenUpdating = oldScreenUpdating
            Catch
            End Try
            Try
                app.EnableEvents = oldEnableEvents
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Uses the same open and restore pattern as LoadWorkbookPreview but reads only used-range
    ''' sizes and reports no progress. Its sheets come back with IsLoaded False and can later be
    ''' filled one at a time through LoadSheetPreview.
    ''' </summary>
    Public Function LoadWorkbookSummary(app As Excel.Application, filePath As String) As RandomQuoteWorkbookPreview
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("未找到主报价工作簿。", filePath)
        End If

        Dim oldAlerts = app.DisplayAlerts
        Dim oldScreenUpdating = app.ScreenUpdating
        Dim oldEnableEvents = app.EnableEvents
        Dim wb As Excel.Workbook = Nothing

        Try
            app.DisplayAlerts = False
            app.ScreenUpdating = False
            app.EnableEvents = False

            wb = app.Workbooks.Open(filePath, 0, True, IgnoreReadOnlyRecommended:=True, AddToMru:=False)
            Dim result As New RandomQuoteWorkbookPreview With {
                .FilePath = filePath,
                .WorkbookName = Path.GetFileName(filePath),
                .LoadedAt = DateTime.Now
            }
            For Each obj In wb.Worksheets
                Dim ws = TryCast(obj, Excel.Worksheet)
                If ws Is Nothing Then Continue For

                result.Sheets.Add(BuildSheetSummary(ws))
            Next
            Return result
        Finally
            If wb IsNot Nothing Then
                Try
                    wb.Close(False)
                Catch
                End Try
                If Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(wb)
            End If

            Try
                app.DisplayAlerts = oldAlerts
            Catch
            End Try
            Try
                app.ScreenUpdating = oldScreenUpdating
            Catch
            End Try
            Try
                app.EnableEvents = oldEnableEvents
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reopens the file on every call and returns only the first sheet whose name matches. The
    ''' match is trimmed and case-insensitive, so " sheet1 " finds "Sheet1".
    ''' </summary>
    Public Function LoadSheetPreview(app As Excel.Application, filePath As String, sheetName As String) As RandomQuoteSheetPreview
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("未找到主报价工作簿。", filePath)
        End If

        Dim targetSheetName = If(sheetName, "").Trim()
        ' A Nothing or all-blank name is rejected before any Excel state is changed.
        If targetSheetName.Length = 0 Then Throw New ArgumentException("工作表名称不能为空。", NameOf(sheetName))

        Dim oldAlerts = app.DisplayAlerts
        Dim oldScreenUpdating = app.ScreenUpdating
        Dim oldEnableEvents = app.EnableEvents
        Dim wb As Excel.Workbook = Nothing

        Try
            app.DisplayAlerts = False
            app.ScreenUpdating = False
            app.EnableEvents = False

            wb = app.Workbooks.Open(filePath, 0, True, IgnoreReadOnlyRecommended:=True, AddToMru:=False)
            Dim targetSheet As Excel.Worksheet = Nothing
            For Each obj In wb.Worksheets
                Dim ws = TryCast(obj, Excel.Worksheet)
                If ws IsNot Nothing AndAlso String.Equals(ws.Name, targetSheetName, StringComparison.OrdinalIgnoreCase) Then
                    targetSheet = ws
                    Exit For
                End If
            Next
            ' This is thrown inside the Try, so the workbook is still closed and the settings are
            ' still restored.
            If targetSheet Is Nothing Then Throw New InvalidOperationException("未找到工作表：" & targetSheetName)

            Return BuildSheetPreview(targetSheet)
        Finally
            If wb IsNot Nothing Then
                Try
                    wb.Close(False)
                Catch
                End Try
                If Runtime.InteropServices.Marshal.IsComObject(wb) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(wb)
            End If

            Try
                app.DisplayAlerts = oldAlerts
            Catch
            End Try
            Try
                app.ScreenUpdating = oldScreenUpdating
            Catch
            End Try
            Try
                app.EnableEvents = oldEnableEvents
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Fills only the name and the original row and column counts from UsedRange. The preview
    ''' counts, widths and cells stay at their defaults, and the range is released in Finally.
    ''' </summary>
    Private Function BuildSheetSummary(worksheet As Excel.Worksheet) As RandomQuoteSheetPreview
        Dim usedRange As Excel.Range = Nothing
        Try
            usedRange = worksheet.UsedRange
            Dim totalRows = Math.Max(0, usedRange.Rows.Count)
            Dim totalColumns = Math.Max(0, usedRange.Columns.Count)

            Return New RandomQuoteSheetPreview With {
                .Name = If(worksheet.Name, ""),
                .OriginalRowCount = totalRows,
                .OriginalColumnCount = totalColumns,
                .IsLoaded = False
            }
        Finally
            If usedRange IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(usedRange) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(usedRange)
        End Try
    End Function

    ''' <summary>
    ''' All row and column indexes here are 1-based and relative to the used range's top-left
    ''' corner, not to sheet addresses. If the used range starts at C5, cell C5 becomes RowIndex 1,
    ''' ColumnIndex 1.
    ''' </summary>
    Private Function BuildSheetPreview(worksheet As Excel.Worksheet) As RandomQuoteSheetPreview
        Dim usedRange As Excel.Range = Nothing
        Try
            usedRange = worksheet.UsedRange
            Dim totalRows = Math.Max(0, usedRange.Rows.Count)
            Dim totalColumns = Math.Max(0, usedRange.Columns.Count)
            Dim previewRows = Math.Min(totalRows, MaxPreviewRowsPerSheet)
            Dim previewColumns = Math.Min(totalColumns, MaxPreviewColumnsPerSheet)

            Dim result As New RandomQuoteSheetPreview With {
                .Name = If(worksheet.Name, ""),
                .OriginalRowCount = totalRows,
                .OriginalColumnCount = totalColumns,
                .PreviewRowCount = previewRows,
                .PreviewColumnCount = previewColumns,
                .IsRowTruncated = totalRows > previewRows,
                .IsColumnTruncated = totalColumns > previewColumns,
                .IsLoaded = True
            }
            ' An empty preview block returns the sizes and flags only, with no widths, heights or
            ' cells.
            If previewRows <= 0 OrElse previewColumns <= 0 Then Return result

            For column = 1 To previewColumns
                ' The column index is relative to the used range. Each column Range is released
                ' inside ReadColumnPixelWidth once its width has been read.
                result.ColumnWidths.Add(ReadColumnPixelWidth(usedRange.Columns(column)))
            Next

            For row = 1 To previewRows
                ' Row heights are read in the same way, with each row Range released by
                ' ReadRowPixelHeight.
                result.RowHeights.Add(ReadRowPixelHeight(usedRange.Rows(row)))
            Next

            Dim covered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim usedRow = usedRange.Row
            Dim usedColumn = usedRange.Column
            ' All preview values are fetched in one Value2 call rather than one COM call per cell.
            ' Because Value2 is raw, dates arrive as serial numbers and number formats are not
            ' applied.
            Dim previewValues = ReadPreviewValues(usedRange, previewRows, previewColumns)
            For row = 1 To previewRows
                For column = 1 To previewColumns
                    Dim previewText = ReadPreviewValue(previewValues, row, column)
                    ' Empty cells are skipped, so Cells is sparse. Each entry added spans 1x1 and
                    ' carries no style.
                    If String.IsNullOrEmpty(previewText) Then Continue For
                    result.Cells.Add(New RandomQuoteCellPreview With {
                        .RowIndex = row,
                        .ColumnIndex = column,
                        .RowSpan = 1,
                        .ColumnSpan = 1,
                        .Text = previewText,
                        .Style = Nothing
                    })
                Next
            Next
            Return result
        Finally
            If usedRange IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(usedRange) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(usedRange)
        End Try
    End Function

    ''' <summary>
    ''' Resizes from the used range's top-left corner to the preview block. Excel returns a 2-D
    ''' array for a multi-cell block and a single scalar for a 1x1 block. Any failure returns
    ''' Nothing, which makes every cell read as empty.
    ''' </summary>
    Private Shared Function ReadPreviewValues(usedRange As Excel.Range, rowCount As Integer, columnCount As Integer) As Object
        Dim resized As Excel.Range = Nothing
        Try
            resized = usedRange.Resize(rowCount, columnCount)
            Return resized.Value2
        Catch
            Return Nothing
        Finally
            If resized IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(resized) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(resized)
        End Try
    End Function

    ''' <summary>
    ''' Excel's value arrays are 1-based, so the loop indexes are used directly. A scalar value only
    ''' answers for position (1,1), and every other position, or any conversion error, gives "".
    ''' </summary>
    Private Shared Function ReadPreviewValue(values As Object, rowIndex As Integer, columnIndex As Integer) As String
        If values Is Nothing Then Return ""

        Try
            Dim matrix = TryCast(values, Object(,))
            If matrix IsNot Nothing Then
                ' A Nothing element converts to an empty string, which the caller then skips.
                Return Convert.ToString(matrix(rowIndex, columnIndex), Globalization.CultureInfo.CurrentCulture)
            End If

            If rowIndex = 1 AndAlso columnIndex = 1 Then
                Return Convert.ToString(values, Globalization.CultureInfo.CurrentCulture)
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Adds a key for every cell in the span except the top-left anchor. For example, start (2,3)
    ''' with a 2x2 span adds "2:4", "3:3" and "3:4".
    ''' </summary>
    Private Shared Sub MarkCoveredCells(covered As HashSet(Of String), startRow As Integer, startColumn As Integer, rowSpan As Integer, columnSpan As Integer)
        For row = startRow To startRow + rowSpan - 1
            For column = startColumn To startColumn + columnSpan - 1
                If row = startRow AndAlso column = startColumn Then Continue For
                covered.Add(MakeCellKey(row, column))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Invariant culture keeps the "row:column" key format independent of the user's locale.
    ''' </summary>
    Private Shared Function MakeCellKey(rowIndex As Integer, columnIndex As Integer) As String
        Return rowIndex.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & columnIndex.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Any MergeCells value that fails the Boolean conversion, or any COM error, is reported as not
    ''' merged.
    ''' </summary>
    Private Shared Function IsMergedCell(cell As Excel.Range) As Boolean
        Try
            Return Convert.ToBoolean(cell.MergeCells, Globalization.CultureInfo.InvariantCulture)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the formatted Text that Excel displays, falls back to the raw Value2, and returns ""
    ''' when both reads fail.
    ''' </summary>
    Private Shared Function ReadDisplayText(cell As Excel.Range) As String
        Try
            Return Convert.ToString(cell.Text, Globalization.CultureInfo.CurrentCulture)
        Catch
            Try
                Return Convert.ToString(cell.Value2, Globalization.CultureInfo.CurrentCulture)
            Catch
                Return ""
            End Try
        End Try
    End Function

    Private Shared Function ReadColumnPixelWidth(columnRange As Excel.Range) As Double
        Try
            ' Points are scaled by 1.333 (96/72) to pixels and clamped to 28..360; a read failure gives 72.
            Return Math.Max(28, Math.Min(360, CDbl(columnRange.Width) * 1.333))
        Catch
            Return 72
        Finally
            If columnRange IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(columnRange) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(columnRange)
        End Try
    End Function

    Private Shared Function ReadRowPixelHeight(rowRange As Excel.Range) As Double
        Try
            ' Heights use the same 1.333 scaling, clamped to 18..240 pixels. A 15-point row gives
            ' about 20 px, a 200-point row clamps to 240, and a read failure gives 24.
            Return Math.Max(18, Math.Min(240, CDbl(rowRange.Height) * 1.333))
        Catch
            Return 24
        Finally
            If rowRange IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(rowRange) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(rowRange)
        End Try
    End Function

    ''' <summary>
    ''' Each style property comes from its own helper, and most of those helpers catch their own
    ''' errors and return a fixed fallback. One unreadable attribute therefore usually yields a
    ''' default value rather than an exception.
    ''' </summary>
    Private Shared Function ReadCellStyle(cell As Excel.Range) As RandomQuoteCellStyle
        Return New RandomQuoteCellStyle With {
            .BackgroundColor = ReadInteriorColor(cell),
            .ForeColor = ReadFontColor(cell),
            .FontName = ReadFontName(cell),
            .FontSize = ReadFontSize(cell),
            .Bold = ReadBooleanProperty(cell.Font, "Bold"),
            .Italic = ReadBooleanProperty(cell.Font, "Italic"),
            .Underline = ReadUnderline(cell),
            .HorizontalAlignment = MapHorizontalAlignment(ReadIntegerProperty(cell, "HorizontalAlignment")),
            .VerticalAlignment = MapVerticalAlignment(ReadIntegerProperty(cell, "VerticalAlignment")),
            .WrapText = ReadBooleanProperty(cell, "WrapText"),
            .BorderTop = ReadBorderCss(cell, Excel.XlBordersIndex.xlEdgeTop),
            .BorderRight = ReadBorderCss(cell, Excel.XlBordersIndex.xlEdgeRight),
            .BorderBottom = ReadBorderCss(cell, Excel.XlBordersIndex.xlEdgeBottom),
            .BorderLeft = ReadBorderCss(cell, Excel.XlBordersIndex.xlEdgeLeft)
        }
    End Function

    Private Shared Function ReadInteriorColor(cell As Excel.Range) As String
        Try
            Dim colorIndex = cell.Interior.ColorIndex
            ' A ColorIndex of -4142 produces an empty background string. Any other fill is
            ' converted from the Color value.
            If colorIndex IsNot Nothing AndAlso CInt(colorIndex) = -4142 Then Return ""
            Return OleColorToCss(CInt(cell.Interior.Color))
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function ReadFontColor(cell As Excel.Range) As String
        Try
            ' If the font color cannot be read or converted, a dark grey default is used instead.
            Return OleColorToCss(CInt(cell.Font.Color))
        Catch
            Return "#222222"
        End Try
    End Function

    Private Shared Function ReadFontName(cell As Excel.Range) As String
        Try
            Return Convert.ToString(cell.Font.Name, Globalization.CultureInfo.CurrentCulture)
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function ReadFontSize(cell As Excel.Range) As Double
        Try
            ' Font size is clamped to 8..22 points, so 36 becomes 22 and 6 becomes 8. A failed
            ' read gives 10.5.
            Return Math.Max(8, Math.Min(22, CDbl(cell.Font.Size)))
        Catch
            Return 10.5
        End Try
    End Function

    Private Shared Function ReadUnderline(cell As Excel.Range) As Boolean
        Try
            ' Every Underline value other than -4142 counts as underlined, whatever its underline
            ' style.
            Return CInt(cell.Font.Underline) <> -4142
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the property by name through late binding. A failed read returns 0, which
    ''' MapHorizontalAlignment turns into "left" and MapVerticalAlignment into "middle".
    ''' </summary>
    Private Shared Function ReadIntegerProperty(target As Object, propertyName As String) As Integer
        Try
            Return CInt(target.GetType().InvokeMember(propertyName, Reflection.BindingFlags.GetProperty, Nothing, target, Nothing, Globalization.CultureInfo.InvariantCulture))
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function ReadBooleanProperty(target As Object, propertyName As String) As Boolean
        Try
            ' A missing property or an unconvertible value reads as False.
            Return Convert.ToBoolean(target.GetType().InvokeMember(propertyName, Reflection.BindingFlags.GetProperty, Nothing, target, Nothing, Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps Excel alignment codes to CSS text-align words. Any code not listed, including the 0
    ''' fallback, becomes "left".
    ''' </summary>
    Private Shared Function MapHorizontalAlignment(value As Integer) As String
        Select Case value
            Case -4108, 7
                Return "center"
            Case -4152
                Return "right"
            Case -4130, -4117
                Return "justify"
            Case Else
                Return "left"
        End Select
    End Function

    ''' <summary>
    ''' Only the two listed codes give "top" and "bottom". Everything else, including 0, gives
    ''' "middle".
    ''' </summary>
    Private Shared Function MapVerticalAlignment(value As Integer) As String
        Select Case value
            Case -4160
                Return "top"
            Case -4107
                Return "bottom"
            Case Else
                Return "middle"
        End Select
    End Function

    ''' <summary>
    ''' Produces a CSS border string in the form "Npx solid #RRGGBB". A LineStyle of -4142 gives
    ''' "none", and weights -4138 and 4 give 2px while any other weight gives 1px. For example,
    ''' weight 4 with color 0 yields "2px solid #000000". Any COM failure returns a light grey 1px
    ''' border.
    ''' </summary>
    Private Shared Function ReadBorderCss(cell As Excel.Range, borderIndex As Excel.XlBordersIndex) As String
        Try
            Dim border = cell.Borders(borderIndex)
            If CInt(border.LineStyle) = -4142 Then Return "none"
            Dim width = If(CInt(border.Weight) = -4138 OrElse CInt(border.Weight) = 4, 2, 1)
            Return width.ToString(Globalization.CultureInfo.InvariantCulture) & "px solid " & OleColorToCss(CInt(border.Color))
        Catch
            Return "1px solid #d9d9d9"
        End Try
    End Function

    ''' <summary>
    ''' FromOle reads the integer with red in the low byte, so Excel color 255 becomes "#FF0000". A
    ''' conversion failure returns "".
    ''' </summary>
    Private Shared Function OleColorToCss(oleColor As Integer) As String
        Try
            Dim color = System.Drawing.ColorTranslator.FromOle(oleColor)
            Return "#" & color.R.ToString("X2", Globalization.CultureInfo.InvariantCulture) &
                   color.G.ToString("X2", Globalization.CultureInfo.InvariantCulture) &
                   color.B.ToString("X2", Globalization.CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try
    End Function
End Class

End Namespace
