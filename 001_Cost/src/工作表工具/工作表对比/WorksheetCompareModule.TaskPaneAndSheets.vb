' Supports a worksheet comparison by hosting its result pane, colouring differences onto the new
' sheet, and locating, opening and reading the workbooks and sheets being compared.
' ShowCompareTaskPane and ShowCompareTaskPaneBatch always start by calling CleanupCompareTaskPane,
' so only one result pane, one SheetActivate subscription and one result lookup exist at a time.
' Sheet contents are read once into Value2 arrays through GetUsedDataRange and ReadSheetData, and
' GetCellString reads them back by 1-based positions relative to the data's top-left cell.
' HighlightDiffsInPlace turns aligned row and column positions back into sheet coordinates.
' BatchSetColorByOle colours many cells with a few joined-address Range calls.
Imports System.Drawing
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools
Imports System.IO

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

#Region "任务窗格"

    Private Shared Sub ShowCompareTaskPane(ByVal app As Application, ByVal data As CompareResultData)
        Try
            ' Cleanup has to come first: it unhooks the previous SheetActivate handler and
            ' disposes the old control before the shared fields are overwritten below.
            CleanupCompareTaskPane()

            Dim control As New CompareTaskPaneControl()
            _compareTaskPaneControl = control

            _compareTaskPane = Globals.ThisAddIn.CustomTaskPanes.Add(control, "对比结果")
            _compareTaskPane.DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
            _compareTaskPane.Width = 380

            ' The result is loaded before the pane is made visible, so the pane appears already
            ' filled.
            control.LoadResult(app, data)
            ' A single-entry lookup keyed by the result sheet name (or an empty string when there
            ' is none). The batch path replaces it right after this call returns.
            _compareResultLookup = New Dictionary(Of String, CompareResultData)(StringComparer.OrdinalIgnoreCase)
            If data IsNot Nothing Then _compareResultLookup(If(data.ResultSheetName, "")) = data

            _compareTaskPane.Visible = True

        Catch
            ' 静默处理错误
        End Try
    End Sub

    ''' <summary>
    ''' 批量对比：任务窗格先显示活动结果表的结果；按结果表名登记每组结果，激活结果表时切换任务窗格内容
    ''' </summary>
    Private Shared Sub ShowCompareTaskPaneBatch(ByVal app As Application, ByVal results As List(Of CompareResultData))
        ' An empty or missing result list shows nothing and leaves any existing pane in place.
        If results Is Nothing OrElse results.Count = 0 Then Return
        Dim activeSheet As Worksheet = TryCast(app.ActiveSheet, Worksheet)
        ' Picks the result whose sheet name matches the active sheet, ignoring case. When nothing
        ' matches, or the active sheet is a chart, the first result is used instead.
        Dim activeResult As CompareResultData = results.FirstOrDefault(Function(r) activeSheet IsNot Nothing AndAlso String.Equals(r.ResultSheetName, activeSheet.Name, StringComparison.OrdinalIgnoreCase))
        ' This call runs CleanupCompareTaskPane, which removes any earlier handler. The
        ' subscription below must therefore come after it, or it would be removed straight away.
        ShowCompareTaskPane(app, If(activeResult, results(0)))
        _compareResultLookup = New Dictionary(Of String, CompareResultData)(StringComparer.OrdinalIgnoreCase)
        For Each r As CompareResultData In results
            ' Results without a sheet name are not registered. If two results share a name, the
            ' later one wins.
            If Not String.IsNullOrEmpty(r.ResultSheetName) Then _compareResultLookup(r.ResultSheetName) = r
        Next
        ' The application is kept so that CleanupCompareTaskPane can unsubscribe from the same
        ' object later.
        _sheetActivateApp = app
        Try
            AddHandler app.SheetActivate, AddressOf OnSheetActivateForCompare
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 移除上一次对比的任务窗格、事件与结果登记
    ''' </summary>
    Private Shared Sub CleanupCompareTaskPane()
        ' Each teardown step has its own Try, so a failing COM call in one step does not stop the
        ' others. The handler is removed before the application reference is cleared.
        Try
            If _sheetActivateApp IsNot Nothing Then RemoveHandler _sheetActivateApp.SheetActivate, AddressOf OnSheetActivateForCompare
        Catch
        End Try
        _sheetActivateApp = Nothing
        _compareResultLookup = Nothing
        Try
            ' The pane is removed from the add-in collection before its hosted control is
            ' disposed.
            If _compareTaskPane IsNot Nothing Then Globals.ThisAddIn.CustomTaskPanes.Remove(_compareTaskPane)
        Catch
        End Try
        Try
            If _compareTaskPaneControl IsNot Nothing Then _compareTaskPaneControl.Dispose()
        Catch
        End Try
        _compareTaskPane = Nothing
        _compareTaskPaneControl = Nothing
    End Sub

#End Region

#Region "原位标注（基于行列对齐）"

    Private Shared Sub HighlightDiffsInPlace(
            ByVal newWs As Worksheet,
            ByVal oldData As Object(,),
            ByVal newData As Object(,),
            ByVal oldLastRow As Integer,
            ByVal oldLastCol As Integer,
            ByVal newLastRow As Integer,
            ByVal newLastCol As Integer,
            ByVal alignedRows As List(Of AlignedRow),
            ByVal alignedCols As List(Of AlignedCol),
            ByVal newFirstRow As Integer,
            ByVal newFirstCol As Integer,
            Optional ByVal opts As CompareOptions = Nothing)

        If newWs Is Nothing Then Return

        ' Alignment indexes are 1-based within the read data block. For example, with newFirstRow
        ' = 3, NewRowIndex 1 maps to sheet row 3.
        Dim rowOffset As Integer = newFirstRow - 1
        Dim colOffset As Integer = newFirstCol - 1

        For Each rowAlign In alignedRows
            ' Rows missing from the new sheet (index 0 or less) have no cell to colour.
            If rowAlign.NewRowIndex <= 0 Then Continue For

            Dim excelRow As Integer = rowAlign.NewRowIndex + rowOffset

            ' Added and moved rows are coloured across every column that exists in the new sheet,
            ' without comparing values.
            If rowAlign.RowType = RowChangeType.Added Then
                For Each colAlign In alignedCols
                    If colAlign.NewColIndex <= 0 Then Continue For
                    Dim excelCol As Integer = colAlign.NewColIndex + colOffset
                    Try
                        ' Each cell is coloured with its own COM call in its own Try, so one
                        ' failing cell does not abort the pass.
                        newWs.Cells(excelRow, excelCol).Interior.Color = ColorTranslator.ToOle(ColorAddedRow)
                    Catch
                    End Try
                Next
                Continue For
            ElseIf rowAlign.RowType = RowChangeType.Moved Then
                For Each colAlign In alignedCols
                    If colAlign.NewColIndex <= 0 Then Continue For
                    Dim excelCol As Integer = colAlign.NewColIndex + colOffset
                    Try
                        newWs.Cells(excelRow, excelCol).Interior.Color = ColorTranslator.ToOle(ColorMovedRow)
                    Catch
                    End Try
                Next
                Continue For
            End If
            ' Any row type other than Added, Moved or Matched is skipped.
            If rowAlign.RowType <> RowChangeType.Matched Then Continue For

            For Each colAlign In alignedCols
                If colAlign.NewColIndex <= 0 Then Continue For
                Dim excelCol As Integer = colAlign.NewColIndex + colOffset

                ' Within a matched row, a column that exists only in the new sheet is coloured as
                ' an added column.
                If colAlign.ColType = ColChangeType.Added Then
                    Try
                        newWs.Cells(excelRow, excelCol).Interior.Color = ColorTranslator.ToOle(ColorAddedCol)
                    Catch
                    End Try
                    Continue For
                End If

                If colAlign.ColType <> ColChangeType.Matched Then Continue For
                ' Value comparison needs a position in both the old and the new data.
                If rowAlign.OldRowIndex <= 0 OrElse colAlign.OldColIndex <= 0 Then Continue For

                Dim oldVal As String = GetCellString(oldData, rowAlign.OldRowIndex, colAlign.OldColIndex, oldLastRow, oldLastCol)
                Dim newVal As String = GetCellString(newData, rowAlign.NewRowIndex, colAlign.NewColIndex, newLastRow, newLastCol)

                ' Cells are marked as modified only when CompareValues returns False under the
                ' given options.
                If Not CompareValues(oldVal, newVal, opts) Then
                    Try
                        newWs.Cells(excelRow, excelCol).Interior.Color = ColorTranslator.ToOle(ColorModified)
                    Catch
                    End Try
                End If
            Next
        Next
    End Sub

    Private Shared Function ValidateHeaders(
            ByVal ws As Worksheet,
            ByVal firstRow As Long, ByVal firstCol As Long, ByVal lastCol As Long,
            ByVal data As Object(,),
            ByVal colCount As Integer,
            ByVal sheetLabel As String) As String
        Return ""
    End Function

#End Region

    Private Shared Sub BatchSetColor(ByVal ws As Worksheet, ByVal addresses As List(Of String), ByVal color As System.Drawing.Color)
        If ws Is Nothing OrElse addresses Is Nothing OrElse addresses.Count = 0 Then Return
        ' The System.Drawing colour is converted to an OLE colour once, not once per batch.
        Dim oleColor As Integer = ColorTranslator.ToOle(color)
        BatchSetColorByOle(ws, addresses, oleColor)
    End Sub

    Private Shared Sub BatchSetColorByOle(ByVal ws As Worksheet, ByVal addresses As List(Of String), ByVal oleColor As Integer)
        If ws Is Nothing OrElse addresses Is Nothing OrElse addresses.Count = 0 Then Return

        Dim batchItems As New List(Of String)
        Dim batchLength As Integer = 0

        For Each address As String In addresses
            ' Blank addresses are dropped, and the rest are trimmed before joining.
            If String.IsNullOrWhiteSpace(address) Then Continue For

            Dim normalized As String = address.Trim()
            ' The comma separator counts only when the batch already holds an address.
            Dim separatorLength As Integer = If(batchItems.Count > 0, 1, 0)
            Dim itemLength As Integer = normalized.Length + separatorLength
            ' Keeps each joined address string at most 220 characters. For example, with
            ' batchLength 219 and "C10" arriving (3 + 1 = 4), 223 exceeds 220, so the batch is
            ' flushed and "C10" starts a new batch with length 3 and no separator. One address
            ' longer than 220 still goes into a batch on its own.
            If batchItems.Count > 0 AndAlso batchLength + itemLength > 220 Then
                ApplyColorAddressBatch(ws, batchItems, oleColor)
                batchItems.Clear()
                batchLength = 0
                itemLength = normalized.Length
            End If

            batchItems.Add(normalized)
            batchLength += itemLength
        Next

        ' Flushes whatever is left after the loop.
        If batchItems.Count > 0 Then
            ApplyColorAddressBatch(ws, batchItems, oleColor)
        End If
    End Sub

    Private Shared Sub ApplyColorAddressBatch(ByVal ws As Worksheet, ByVal batchItems As List(Of String), ByVal oleColor As Integer)
        If ws Is Nothing OrElse batchItems Is Nothing OrElse batchItems.Count = 0 Then Return

        Try
            ' Tries the whole batch as one comma-joined union range, which needs a single COM
            ' call.
            Dim address As String = String.Join(",", batchItems.ToArray())
            ws.Range(address).Interior.Color = oleColor
        Catch
            ' If the joined range is rejected, each address is coloured on its own, so one bad
            ' address only skips itself.
            For Each item As String In batchItems
                Try
                    ws.Range(item).Interior.Color = oleColor
                Catch
                End Try
            Next
        End Try
    End Sub

    ''' <summary>查找指定列范围内的最后一行</summary>
    Private Shared Function FindLastRowInRange(
            ByVal ws As Worksheet,
            ByVal startRow As Long,
            ByVal startCol As Long,
            ByVal endCol As Long) As Long
        ' The result is never below startRow, even when every column in the range is empty above
        ' it.
        Dim lastRow As Long = startRow
        Try
            Dim col As Long = startCol
            Do While col <= endCol
                ' Goes up from the last sheet row in each column to reach that column's last
                ' non-empty cell, then keeps the largest row found across columns. An exception
                ' part-way returns the largest row found so far.
                Dim cell As Range = CType(ws.Cells(ws.Rows.Count, col).[End](XlDirection.xlUp), Range)
                If cell IsNot Nothing Then
                    If cell.Row > lastRow Then lastRow = cell.Row
                End If
                col += 1
            Loop
        Catch
            ' 异常时返回起始行
        End Try
        Return lastRow
    End Function

    Private Shared Sub GetUsedDataRange(
            ByVal ws As Worksheet,
            ByRef firstRow As Long,
            ByRef firstCol As Long,
            ByRef lastRow As Long,
            ByRef lastCol As Long)
        ' All four outputs stay 0 when the sheet is missing or empty, which ReadSheetData treats
        ' as no data.
        firstRow = 0
        firstCol = 0
        lastRow = 0
        lastCol = 0

        If ws Is Nothing Then Return

        Try
            ' Searching backwards from A1 wraps around to the end of the sheet. By rows this gives
            ' the last used row, and by columns the last used column. Because it looks in
            ' formulas, cells with only formatting are not counted.
            Dim rngLast As Range = ws.Cells.Find("*", ws.Cells(1, 1), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlPrevious)
            If rngLast IsNot Nothing Then lastRow = rngLast.Row

            Dim rngLastCol As Range = ws.Cells.Find("*", ws.Cells(1, 1), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)
            If rngLastCol IsNot Nothing Then lastCol = rngLastCol.Column

            ' Searching forwards from the last cell of the sheet wraps around to the first used
            ' row or column. The first row and first column can come from different cells.
            Dim rngFirst As Range = ws.Cells.Find("*", ws.Cells(ws.Rows.Count, ws.Columns.Count), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByRows, XlSearchDirection.xlNext)
            If rngFirst IsNot Nothing Then firstRow = rngFirst.Row

            Dim rngFirstCol As Range = ws.Cells.Find("*", ws.Cells(ws.Rows.Count, ws.Columns.Count), XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlNext)
            If rngFirstCol IsNot Nothing Then firstCol = rngFirstCol.Column

        Catch
        End Try
    End Sub

    Private Shared Function ReadSheetData(
            ByVal ws As Worksheet,
            ByVal firstRow As Long,
            ByVal firstCol As Long,
            ByVal lastRow As Long,
            ByVal lastCol As Long) As Object(,)
        ' With no last row or column there is nothing to read. A missing first row or column falls
        ' back to 1.
        If ws Is Nothing OrElse lastRow <= 0 OrElse lastCol <= 0 Then
            Return Nothing
        End If
        If firstRow <= 0 Then firstRow = 1
        If firstCol <= 0 Then firstCol = 1

        Try
            Dim rawValue As Object = ws.Range(ws.Cells(firstRow, firstCol), ws.Cells(lastRow, lastCol)).Value2

            ' A multi-cell range returns a 1-based 2-D array. A single cell returns a scalar,
            ' which is wrapped here into a 0-based 1x1 array that GetCellString handles through
            ' its bound lookups.
            If TypeOf rawValue Is Object(,) Then
                Return DirectCast(rawValue, Object(,))
            Else
                Return New Object(,) {{rawValue}}
            End If
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function GetCellString(
            ByVal data As Object(,),
            ByVal row As Integer,
            ByVal col As Integer,
            ByVal maxRow As Integer,
            ByVal maxCol As Integer) As String
        ' Takes 1-based positions relative to the data's first cell. A null array, a position
        ' outside 1..maxRow or 1..maxCol, or an empty cell all give "".
        If data Is Nothing Then Return ""
        If row < 1 OrElse col < 1 OrElse row > maxRow OrElse col > maxCol Then Return ""

        Try
            Dim boundLower0 As Integer = data.GetLowerBound(0)
            Dim boundLower1 As Integer = data.GetLowerBound(1)
            ' Shifts by the array's real lower bounds. A 1-based Value2 array maps row 1 to index
            ' 1, and the wrapped single-cell array maps it to index 0.
            Dim r As Integer = row - 1 + boundLower0
            Dim c As Integer = col - 1 + boundLower1
            ' Also guards against maxRow or maxCol being larger than the array actually is.
            If r > data.GetUpperBound(0) OrElse c > data.GetUpperBound(1) Then
                Return ""
            End If
            Dim val As Object = data(r, c)
            If val Is Nothing Then
                Return ""
            Else
                ' Value2 gives numbers and dates as Double, so dates come back as serial numbers
                ' in text form.
                Return val.ToString()
            End If
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function GetRelativeColumnIndex(
            ByVal absoluteCol As Integer,
            ByVal firstCol As Long,
            ByVal lastCol As Long) As Integer
        ' Returns 0 for any column outside firstCol..lastCol. Otherwise, for example, absoluteCol
        ' 5 with firstCol 3 gives 3.
        If absoluteCol <= 0 Then Return 0
        If firstCol <= 0 OrElse lastCol < firstCol Then Return 0
        If absoluteCol < firstCol OrElse absoluteCol > lastCol Then Return 0
        Return CInt(absoluteCol - firstCol + 1)
    End Function

    Private Shared Function GetColLetter(ByVal col As Integer) As String
        Dim result As String = ""
        Dim n As Integer = col
        ' Uses base 26 with no zero digit. For 28: (27 Mod 26) = 1 gives "B" and n becomes 1, then
        ' 0 gives "A", so the result is "AB". A column of 0 or less gives "".
        Do While n > 0
            Dim [rem] As Integer = (n - 1) Mod 26
            result = ChrW(65 + [rem]) & result
            n = (n - 1) \ 26
        Loop
        Return result
    End Function

    Private Shared Function GetWorksheet(
            ByVal app As Application,
            ByVal wbFullName As String,
            ByVal sheetName As String) As Worksheet
        If app Is Nothing Then Return Nothing
        Dim wb As Workbook = GetWorkbookByFullName(app, wbFullName)
        If wb Is Nothing Then Return Nothing
        Return GetWorksheetFromWorkbook(wb, sheetName)
    End Function

    Private Shared Function GetWorkbookByFullName(
            ByVal app As Application,
            ByVal wbFullName As String) As Workbook
        If app Is Nothing OrElse String.IsNullOrWhiteSpace(wbFullName) Then Return Nothing

        Try
            Dim wbs As Workbooks = app.Workbooks
            ' Workbooks is a 1-based COM collection. Each workbook is read in its own Try, so one
            ' unreadable workbook does not end the search.
            For idx As Integer = 1 To wbs.Count
                Dim wb As Workbook = Nothing
                Try
                    wb = wbs(idx)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim fullName As String = ""
                Try
                    fullName = If(wb.FullName, "")
                Catch
                    fullName = ""
                End Try
                ' Matches the full path, ignoring case.
                If String.Equals(fullName, wbFullName, StringComparison.OrdinalIgnoreCase) Then
                    Return wb
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Private Shared Function OpenWorkbookForCompare(
            ByVal app As Application,
            ByVal wbFullName As String,
            Optional ByRef closePath As String = "") As Workbook
        ' This early return leaves closePath as the caller passed it. Every later path resets it
        ' first.
        If app Is Nothing OrElse String.IsNullOrWhiteSpace(wbFullName) Then Return Nothing
        closePath = ""

        Dim existingWb As Workbook = GetWorkbookByFullName(app, wbFullName)
        ' An already-open workbook is returned with closePath still "", so the caller knows this
        ' call did not open it.
        If existingWb IsNot Nothing Then Return existingWb
        If Not File.Exists(wbFullName) Then Return Nothing

        Dim workbookPathToOpen As String = wbFullName
        ' Excel cannot have two open workbooks with the same file name, so a name clash with
        ' another path is handled by opening a temporary copy.
        If HasOpenWorkbookNameConflict(app, wbFullName) Then
            workbookPathToOpen = CreateCompareTempWorkbookCopy(wbFullName)
            If String.IsNullOrWhiteSpace(workbookPathToOpen) Then Return Nothing
        End If

        Try
            ' The positional arguments open the file without updating links, read-only, ignoring
            ' the read-only recommendation, and without adding it to the recently used list.
            Dim openedWb As Workbook = app.Workbooks.Open(
                workbookPathToOpen,
                False,
                True,
                Type.Missing,
                Type.Missing,
                Type.Missing,
                True,
                Type.Missing,
                Type.Missing,
                Type.Missing,
                Type.Missing,
                Type.Missing,
                False,
                Type.Missing,
                Type.Missing)
            ' closePath is the file actually opened, which may be the temporary copy, and is what
            ' the caller should close.
            closePath = workbookPathToOpen
            Return openedWb
        Catch
            Try
                ' When opening fails, only a temporary copy is deleted, never the source file.
                If Not String.Equals(workbookPathToOpen, wbFullName, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(workbookPathToOpen) Then
                    File.Delete(workbookPathToOpen)
                End If
            Catch
            End Try
            Return Nothing
        End Try
    End Function

    Private Shared Function HasOpenWorkbookNameConflict(
            ByVal app As Application,
            ByVal wbFullName As String) As Boolean
        If app Is Nothing OrElse String.IsNullOrWhiteSpace(wbFullName) Then Return False

        Dim targetName As String = ""
        Try
            targetName = Path.GetFileName(wbFullName)
        Catch
            targetName = ""
        End Try
        If String.IsNullOrWhiteSpace(targetName) Then Return False

        Try
            Dim wbs As Workbooks = app.Workbooks
            For idx As Integer = 1 To wbs.Count
                Dim wb As Workbook = Nothing
                Try
                    wb = wbs(idx)
                Catch
                    wb = Nothing
                End Try
                If wb Is Nothing Then Continue For

                Dim openName As String = ""
                Dim openFullName As String = ""
                Try
                    openName = If(wb.Name, "")
                Catch
                    openName = ""
                End Try
                Try
                    openFullName = If(wb.FullName, "")
                Catch
                    openFullName = ""
                End Try

                ' A conflict means the same file name at a different full path. The same path is
                ' not a conflict, because GetWorkbookByFullName would already have returned that
                ' workbook.
                If String.Equals(openName, targetName, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(openFullName, wbFullName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    Private Shared Function CreateCompareTempWorkbookCopy(ByVal sourcePath As String) As String
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then Return ""

        Try
            ' Copies go into a fixed subfolder of the user temp directory, which is created when
            ' missing.
            Dim tempDir As String = Path.Combine(Path.GetTempPath(), "CostWorksheetCompare")
            If Not Directory.Exists(tempDir) Then
                Directory.CreateDirectory(tempDir)
            End If

            Dim extension As String = Path.GetExtension(sourcePath)
            Dim baseName As String = Path.GetFileNameWithoutExtension(sourcePath)
            ' The extension is kept so the copy has the same file type. Missing parts fall back to
            ' ".xlsx" and "Workbook".
            If String.IsNullOrWhiteSpace(extension) Then extension = ".xlsx"
            If String.IsNullOrWhiteSpace(baseName) Then baseName = "Workbook"

            ' Eight hex characters from a new GUID keep the copy's name distinct from the open
            ' workbook that caused the clash. The copy overwrites any existing file with the same
            ' name.
            Dim tempPath As String = Path.Combine(tempDir, baseName & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & extension)
            File.Copy(sourcePath, tempPath, True)
            Return tempPath
        Catch
            ' Any failure returns "", which OpenWorkbookForCompare treats as unable to open.
            Return ""
        End Try
    End Function

    Private Shared Function GetWorksheetFromWorkbook(
            ByVal wb As Workbook,
            ByVal sheetName As String) As Worksheet
        If wb Is Nothing OrElse String.IsNullOrWhiteSpace(sheetName) Then Return Nothing

        Try
            ' The direct name lookup throws when no sheet has that name, which leads to the scan
            ' below. A successful lookup is returned without the scan.
            Return TryCast(wb.Worksheets(sheetName), Worksheet)
        Catch
        End Try

        Try
            Dim sheets As Sheets = wb.Worksheets
            For idx As Integer = 1 To sheets.Count
                Dim ws As Worksheet = Nothing
                Try
                    ws = TryCast(sheets(idx), Worksheet)
                Catch
                    ws = Nothing
                End Try
                If ws Is Nothing Then Continue For

                Dim currentName As String = ""
                Try
                    currentName = If(ws.Name, "")
                Catch
                    currentName = ""
                End Try
                ' The fallback scan ignores case and surrounding spaces, so " Sheet1 " matches
                ' "sheet1".
                If String.Equals(currentName.Trim(), sheetName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return ws
                End If
            Next
        Catch
        End Try

        Return Nothing
    End Function

End Class
End Namespace
