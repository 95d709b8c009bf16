' Splits the data rows of every visible worksheet in a workbook into separate .xlsx files, one
' file per group that OrdinaryWorksheetSplitGrouping forms from the chosen split column. Execute
' validates the options, saves and then suspends several Excel application settings, and calls
' AnalyzeWorkbook to gather row candidates and group them. It then creates, writes and saves one
' new workbook per group through WorksheetSplitOutputWriter, and restores the saved settings in
' its Finally block. AnalyzeWorkbook and ValidateOptions are public and can also be called on
' their own. A set of paths shared across one run, plus a check of files already on disk, keeps
' every output file name distinct.
Imports System.Text
Imports System.Threading
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表拆分
    Public NotInheritable Class OrdinaryWorksheetSplitUseCase
        ''' <summary>
        ''' Upper limits of an .xlsx worksheet grid. ValidateOptions uses them to reject column and
        ''' row indices outside 1..16384 and 1..1048576.
        ''' </summary>
        Private Const MaxExcelColumn As Integer = 16384
        Private Const MaxExcelRow As Integer = 1048576

        ''' <summary>
        ''' The private constructor blocks instantiation, since every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reports problems through the returned result instead of throwing. The early validation
        ''' exits set only Message, and anything thrown later is caught and turned into Success =
        ''' False with a message.
        ''' </summary>
        Public Shared Function Execute(app As Excel.Application,
                                       sourceWorkbook As Excel.Workbook,
                                       options As OrdinaryWorksheetSplitOptions) As WorksheetSplitExecutionResult
            Dim result As New WorksheetSplitExecutionResult()

            ' Passing True makes a missing output folder an error here, before the method touches
            ' Excel or the disk.
            Dim validationMessage As String = ValidateOptions(sourceWorkbook, options, True)
            If validationMessage.Length > 0 Then
                result.Message = validationMessage
                Return result
            End If

            If app Is Nothing Then
                result.Message = "未连接到 Excel。"
                Return result
            End If

            ' These defaults match Excel's normal settings, so the Finally block has sensible
            ' values to restore if reading a real setting fails.
            Dim progress As ExportProgressDialog = Nothing
            Dim screenUpdating As Boolean = True
            Dim displayAlerts As Boolean = True
            Dim enableEvents As Boolean = True
            Dim calculation As Excel.XlCalculation = Excel.XlCalculation.xlCalculationAutomatic
            Dim previousStatusBar As Object = Nothing

            Try
                IO.Directory.CreateDirectory(options.OutputFolderPath)
                progress = New ExportProgressDialog("普通工作表按列拆分")
                progress.Show()
                progress.UpdateStatus("正在扫描整个工作簿...", 4)

                ' Each setting is read in its own Try, so one failing property does not stop the
                ' others from being captured.
                Try
                    screenUpdating = app.ScreenUpdating
                Catch
                End Try
                Try
                    displayAlerts = app.DisplayAlerts
                Catch
                End Try
                Try
                    enableEvents = app.EnableEvents
                Catch
                End Try
                Try
                    calculation = app.Calculation
                Catch
                End Try
                Try
                    previousStatusBar = app.StatusBar
                Catch
                End Try

                ' Switching off screen updating, alerts, events and automatic calculation keeps
                ' Excel from redrawing, prompting, running event handlers or recalculating while
                ' many workbooks are built.
                Try
                    app.ScreenUpdating = False
                Catch
                End Try
                Try
                    app.DisplayAlerts = False
                Catch
                End Try
                Try
                    app.EnableEvents = False
                Catch
                End Try
                Try
                    app.Calculation = Excel.XlCalculation.xlCalculationManual
                Catch
                End Try

                ' AnalyzeWorkbook validates again without requiring an output folder. If it finds
                ' no groups, the method returns here before any workbook is created, and the
                ' Finally block still restores the settings.
                Dim analysis As OrdinaryWorksheetSplitAnalysis = AnalyzeWorkbook(sourceWorkbook, options)
                If analysis.Groups.Count = 0 Then
                    result.Message = "没有找到可拆分的数据。请检查拆分依据列、六个输出列和数据起始行。"
                    Return result
                End If

                result.DataRowCount = analysis.IncludedRowCount
                result.SkippedBlankGroupRowCount = analysis.SkippedBlankGroupRowCount
                result.SkippedBlankDataRowCount = analysis.SkippedBlankDataRowCount
                ' The comparison ignores case, matching how Windows compares file names. Group
                ' names that differ only in letter case therefore still get separate files.
                Dim reservedFilePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For groupIndex As Integer = 0 To analysis.Groups.Count - 1
                    Try
                        ' Pulse is called once per group, and any exception it throws is ignored
                        ' so it cannot stop the export.
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try

                    Dim group As OrdinaryWorksheetSplitGroup = analysis.Groups(groupIndex)
                    ' Progress climbs from just above 12 to 90 across the groups. For example,
                    ' with 4 groups the second group (index 1) gives 12 + CInt(2 * 78 / 4) = 51.
                    Dim groupProgress As Integer = 12 + CInt((groupIndex + 1) * 78 / Math.Max(1, analysis.Groups.Count))
                    progress.UpdateStatus(
                        "正在生成：" & group.GroupName & " (" & (groupIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & analysis.Groups.Count.ToString(Globalization.CultureInfo.InvariantCulture) & ")",
                        groupProgress)

                    ' WorksheetCount counts saved workbooks, one per group. If a later group
                    ' throws, the outer Catch marks the whole run as failed, but files already
                    ' saved stay on disk.
                    WriteGroupWorkbook(app, options.OutputFolderPath, group, reservedFilePaths)
                    result.WorksheetCount += 1
                Next

                progress.UpdateStatus("正在完成保存...", 96)
                result.OutputPath = options.OutputFolderPath
                result.Success = True
                result.Message = BuildResultMessage(result)

                ' Errors from opening the folder are swallowed inside OpenOutputFolder, so they
                ' cannot undo the success already recorded.
                If options.OpenOutputAfterDone Then
                    OpenOutputFolder(options.OutputFolderPath)
                End If

                progress.UpdateStatus("拆分完成。", 100)
                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                Try
                    ' The short pause keeps the 100% status visible before the Finally block
                    ' closes the dialog.
                    Thread.Sleep(180)
                Catch
                End Try
            Catch ex As Exception
                result.Success = False
                result.Message = "普通工作表按列拆分失败：" & ex.Message
            Finally
                Try
                    ' Casting 0 to XlCutCopyMode clears Excel's cut or copy mode. Each restore
                    ' below sits in its own Try and runs on success, on an early return and after
                    ' an exception alike.
                    app.CutCopyMode = CType(0, Excel.XlCutCopyMode)
                Catch
                End Try
                Try
                    app.DisplayAlerts = displayAlerts
                Catch
                End Try
                Try
                    app.ScreenUpdating = screenUpdating
                Catch
                End Try
                Try
                    app.EnableEvents = enableEvents
                Catch
                End Try
                Try
                    app.Calculation = calculation
                Catch
                End Try
                Try
                    ' StatusBar reads False when Excel controls the bar, so assigning the captured
                    ' value back hands control back in that case.
                    app.StatusBar = previousStatusBar
                Catch
                End Try
                If progress IsNot Nothing Then
                    Try
                        progress.Close()
                    Catch
                    End Try
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Throws ArgumentException on invalid options instead of returning a message. Hidden and
        ''' very hidden sheets are skipped, as are sheets that are not worksheets, which fail the
        ''' TryCast. Candidates from all sheets go into one list, sheet by sheet and row by row, so
        ''' one group can gather rows from several sheets.
        ''' </summary>
        Public Shared Function AnalyzeWorkbook(sourceWorkbook As Excel.Workbook,
                                               options As OrdinaryWorksheetSplitOptions) As OrdinaryWorksheetSplitAnalysis
            Dim validationMessage As String = ValidateOptions(sourceWorkbook, options, False)
            If validationMessage.Length > 0 Then
                Throw New ArgumentException(validationMessage)
            End If

            Dim candidates As New List(Of OrdinaryWorksheetSplitRowCandidate)()
            For Each item As Object In sourceWorkbook.Worksheets
                Dim sheet As Excel.Worksheet = TryCast(item, Excel.Worksheet)
                If sheet Is Nothing OrElse Not IsVisibleWorksheet(sheet) Then Continue For
                ReadWorksheetCandidates(sheet, options, candidates)
            Next

            Return OrdinaryWorksheetSplitGrouping.Analyze(candidates)
        End Function

        ''' <summary>
        ''' Returns an empty string when the options are valid, otherwise the first problem found.
        ''' The column list holds the split column first, then the output columns. Any index outside
        ''' 1..16384, or any repeated index, is rejected. For example, split column 3 with an output
        ''' column also at 3 returns the duplicate message.
        ''' </summary>
        Public Shared Function ValidateOptions(sourceWorkbook As Excel.Workbook,
                                               options As OrdinaryWorksheetSplitOptions,
                                               requireOutputFolder As Boolean) As String
            If sourceWorkbook Is Nothing Then Return "未找到当前源工作簿。"
            If options Is Nothing Then Return "请先完成普通工作表拆分设置。"
            If options.DataStartRowIndex <= 0 OrElse options.DataStartRowIndex > MaxExcelRow Then
                Return "数据起始行必须在有效 Excel 行范围内。"
            End If
            If requireOutputFolder AndAlso String.IsNullOrWhiteSpace(options.OutputFolderPath) Then
                Return "请选择输出文件夹。"
            End If

            Dim selectedColumns As New List(Of Integer) From {options.GroupColumnIndex}
            selectedColumns.AddRange(options.GetOutputColumnIndices())
            Dim seen As New HashSet(Of Integer)()
            ' Checks run in list order, so an out-of-range column listed before a duplicate
            ' produces the range message.
            For Each columnIndex As Integer In selectedColumns
                If columnIndex <= 0 OrElse columnIndex > MaxExcelColumn Then
                    Return "所选列超出有效 Excel 列范围。"
                End If
                If seen.Contains(columnIndex) Then
                    Return "拆分依据列和六个输出列不能重复。"
                End If
                seen.Add(columnIndex)
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Reads each needed column with one bulk Value2 call instead of cell by cell, then pairs
        ''' the values row by row. Every row from DataStartRowIndex to the last used row becomes a
        ''' candidate, including blank rows, which are not filtered here.
        ''' </summary>
        Private Shared Sub ReadWorksheetCandidates(sheet As Excel.Worksheet,
                                                   options As OrdinaryWorksheetSplitOptions,
                                                   candidates As IList(Of OrdinaryWorksheetSplitRowCandidate))
            Dim lastRow As Integer = GetLastUsedRow(sheet)
            ' GetLastUsedRow returns 0 for an empty or unreadable sheet, and DataStartRowIndex is
            ' at least 1, so such sheets contribute nothing.
            If lastRow < options.DataStartRowIndex Then Return

            Dim groupValues As Object() = ReadColumnValues(sheet, options.GroupColumnIndex, options.DataStartRowIndex, lastRow)
            Dim outputColumns As Integer() = options.GetOutputColumnIndices()
            ' In this jagged array, outputValues(i)(rowOffset) is the value of output column i on
            ' sheet row DataStartRowIndex + rowOffset.
            Dim outputValues(outputColumns.Length - 1)() As Object
            For i As Integer = 0 To outputColumns.Length - 1
                outputValues(i) = ReadColumnValues(sheet, outputColumns(i), options.DataStartRowIndex, lastRow)
            Next

            ' For example, with start row 3 and last row 5, rowOffset runs 0..2 and covers sheet
            ' rows 3..5.
            For rowOffset As Integer = 0 To lastRow - options.DataStartRowIndex
                ' rowValues always has six slots. Values are copied into it in output-column
                ' order.
                Dim rowValues(5) As Object
                For i As Integer = 0 To outputValues.Length - 1
                    rowValues(i) = outputValues(i)(rowOffset)
                Next

                candidates.Add(New OrdinaryWorksheetSplitRowCandidate() With {
                    .GroupValue = groupValues(rowOffset),
                    .OutputValues = rowValues
                })
            Next
        End Sub

        ''' <summary>
        ''' Builds a single-sheet workbook, names the sheet after the group, writes the rows, saves
        ''' it as .xlsx to a unique path, and closes it. The variable is cleared after a normal
        ''' close, so the Finally block closes the workbook only when an earlier step threw.
        ''' </summary>
        Private Shared Sub WriteGroupWorkbook(app As Excel.Application,
                                              outputFolderPath As String,
                                              group As OrdinaryWorksheetSplitGroup,
                                              reservedFilePaths As ISet(Of String))
            Dim workbook As Excel.Workbook = Nothing
            Try
                workbook = app.Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
                If workbook Is Nothing Then Throw New InvalidOperationException("新建结果工作簿失败。")

                Dim sheet As Excel.Worksheet = TryCast(workbook.Worksheets(1), Excel.Worksheet)
                If sheet Is Nothing Then Throw New InvalidOperationException("新建结果工作表失败。")

                Try
                    ' If Excel rejects the cleaned name, the error is ignored and the default
                    ' sheet name stays.
                    sheet.Name = SanitizeSheetName(group.GroupName)
                Catch
                End Try

                WorksheetSplitOutputWriter.WriteStandardSheet(sheet, group.GroupName, group.Rows)

                Dim fileBaseName As String = SanitizeFileName(group.GroupName)
                ' A group name made only of characters that trimming removes cleans to an empty
                ' string, so a fixed fallback base name is used instead.
                If fileBaseName.Length = 0 Then fileBaseName = "未命名分组"
                Dim filePath As String = BuildUniqueFilePath(outputFolderPath, fileBaseName & ".xlsx", reservedFilePaths)
                workbook.SaveAs(filePath,
                                Excel.XlFileFormat.xlOpenXMLWorkbook,
                                Type.Missing,
                                Type.Missing,
                                Type.Missing,
                                Type.Missing,
                                Excel.XlSaveAsAccessMode.xlNoChange,
                                Type.Missing,
                                Type.Missing,
                                Type.Missing,
                                Type.Missing,
                                Type.Missing)
                Try
                    ' Marking the workbook as saved keeps the close from treating it as changed.
                    ' Close(False) also discards changes.
                    workbook.Saved = True
                Catch
                End Try
                ' The path is reserved only after SaveAs succeeds, so a failed save leaves the
                ' name free.
                reservedFilePaths.Add(filePath)
                CloseWorkbook(workbook)
                workbook = Nothing
            Finally
                If workbook IsNot Nothing Then CloseWorkbook(workbook)
            End Try
        End Sub

        ''' <summary>
        ''' Returns a zero-based array of rowCount values. Value2 of a single cell is a scalar,
        ''' while for a multi-cell range it is a 1-based two-dimensional array, hence the two
        ''' branches. For example, rows 3..5 give rowCount 3, and array2D(1..3, 1) fills
        ''' values(0..2). If rowCount is 0, a one-element array holding Nothing is returned.
        ''' </summary>
        Private Shared Function ReadColumnValues(sheet As Excel.Worksheet,
                                                 columnIndex As Integer,
                                                 firstRow As Integer,
                                                 lastRow As Integer) As Object()
            Dim rowCount As Integer = Math.Max(0, lastRow - firstRow + 1)
            Dim values(Math.Max(0, rowCount - 1)) As Object
            If rowCount <= 0 Then Return values

            Dim rawValue As Object = sheet.Range(sheet.Cells(firstRow, columnIndex), sheet.Cells(lastRow, columnIndex)).Value2
            If rowCount = 1 Then
                values(0) = rawValue
            Else
                ' If Value2 is not a two-dimensional array, every slot stays Nothing.
                Dim array2D As Object(,) = TryCast(rawValue, Object(,))
                If array2D IsNot Nothing Then
                    For i As Integer = 1 To rowCount
                        values(i - 1) = array2D(i, 1)
                    Next
                End If
            End If

            Return values
        End Function

        ''' <summary>
        ''' Searching for "*" backwards by rows from the default start finds the lowest row that
        ''' holds any constant or formula. Because it looks in formulas, cells whose formulas
        ''' display nothing still count. Any error returns 0, which callers treat as an empty sheet.
        ''' </summary>
        Private Shared Function GetLastUsedRow(sheet As Excel.Worksheet) As Integer
            Try
                Dim found As Excel.Range = sheet.Cells.Find(What:="*",
                                                            After:=Type.Missing,
                                                            LookIn:=Excel.XlFindLookIn.xlFormulas,
                                                            LookAt:=Type.Missing,
                                                            SearchOrder:=Excel.XlSearchOrder.xlByRows,
                                                            SearchDirection:=Excel.XlSearchDirection.xlPrevious,
                                                            MatchCase:=Type.Missing,
                                                            MatchByte:=Type.Missing,
                                                            SearchFormat:=Type.Missing)
                If found Is Nothing Then Return 0
                Return found.Row
            Catch
                Return 0
            End Try
        End Function

        Private Shared Function IsVisibleWorksheet(sheet As Excel.Worksheet) As Boolean
            Try
                ' In Excel, xlSheetVisible is -1, so hidden (0) and very hidden (2) sheets return
                ' False, and so does any failure reading the property.
                Return CInt(sheet.Visible) = -1
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Replaces every invalid file-name character and control character with an underscore,
        ''' trims spaces and trailing dots, and caps the result at 120 characters. For example, "
        ''' A/B. " becomes "A_B".
        ''' </summary>
        Private Shared Function SanitizeFileName(value As String) As String
            Dim text As String = (If(value, "")).Trim()
            Dim invalidChars As New HashSet(Of Char)(IO.Path.GetInvalidFileNameChars())
            Dim builder As New StringBuilder(text.Length)
            For Each item As Char In text
                builder.Append(If(invalidChars.Contains(item) OrElse Char.IsControl(item), "_"c, item))
            Next
            Dim cleaned As String = builder.ToString().Trim().TrimEnd("."c)
            ' Trimming again after the cut stops truncation from leaving a trailing space or dot.
            If cleaned.Length > 120 Then
                cleaned = cleaned.Substring(0, 120).Trim().TrimEnd("."c)
            End If
            Return cleaned
        End Function

        ''' <summary>
        ''' Replaces the seven characters Excel forbids in sheet names with underscores, uses a
        ''' fixed fallback name for an empty result, and cuts the name to Excel's 31-character
        ''' limit.
        ''' </summary>
        Private Shared Function SanitizeSheetName(value As String) As String
            Dim text As String = (If(value, "")).Trim()
            For Each item As Char In {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
                text = text.Replace(item, "_"c)
            Next
            If text.Length = 0 Then text = "拆分结果"
            If text.Length > 31 Then text = text.Substring(0, 31)
            Return text
        End Function

        ''' <summary>
        ''' Tries the plain name first, then adds _2, _3 and so on until the path neither exists on
        ''' disk nor was reserved earlier in this run. For example, if A.xlsx exists, the method
        ''' returns A_2.xlsx.
        ''' </summary>
        Private Shared Function BuildUniqueFilePath(folderPath As String,
                                                    fileName As String,
                                                    reservedFilePaths As ISet(Of String)) As String
            Dim baseName As String = IO.Path.GetFileNameWithoutExtension(fileName)
            Dim extension As String = IO.Path.GetExtension(fileName)
            Dim filePath As String = IO.Path.Combine(folderPath, fileName)
            Dim index As Integer = 2
            Do While IO.File.Exists(filePath) OrElse reservedFilePaths.Contains(filePath)
                filePath = IO.Path.Combine(folderPath, baseName & "_" & index.ToString(Globalization.CultureInfo.InvariantCulture) & extension)
                index += 1
            Loop
            Return filePath
        End Function

        ''' <summary>
        ''' Close(False) discards unsaved changes. Errors are ignored so that cleanup inside a
        ''' Finally block cannot replace an earlier exception.
        ''' </summary>
        Private Shared Sub CloseWorkbook(workbook As Excel.Workbook)
            Try
                workbook.Close(False)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The path is wrapped in quotes so that a folder name with spaces reaches Explorer as one
        ''' argument.
        ''' </summary>
        Private Shared Sub OpenOutputFolder(folderPath As String)
            If String.IsNullOrWhiteSpace(folderPath) OrElse Not IO.Directory.Exists(folderPath) Then Return
            Try
                Process.Start("explorer.exe", """" & folderPath & """")
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' All counts are formatted with the invariant culture, one per line, and the output folder
        ''' path comes last.
        ''' </summary>
        Private Shared Function BuildResultMessage(result As WorksheetSplitExecutionResult) As String
            Return "普通工作表按列拆分完成。" & Environment.NewLine &
                   "生成工作簿：" & result.WorksheetCount.ToString(Globalization.CultureInfo.InvariantCulture) & " 个" & Environment.NewLine &
                   "写入数据：" & result.DataRowCount.ToString(Globalization.CultureInfo.InvariantCulture) & " 行" & Environment.NewLine &
                   "跳过空拆分值：" & result.SkippedBlankGroupRowCount.ToString(Globalization.CultureInfo.InvariantCulture) & " 行" & Environment.NewLine &
                   "跳过六列全空：" & result.SkippedBlankDataRowCount.ToString(Globalization.CultureInfo.InvariantCulture) & " 行" & Environment.NewLine &
                   "输出位置：" & result.OutputPath
        End Function
    End Class
End Namespace
