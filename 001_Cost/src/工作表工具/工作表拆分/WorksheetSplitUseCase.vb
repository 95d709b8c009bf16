' Splits one Excel worksheet of itemized quantities into one output sheet per chosen quantity
' column, each holding the five chosen base columns plus that column's quantities. Execute
' validates the options, saves and suppresses Excel application settings, then hands off to either
' the single-workbook path, which adds one sheet per quantity column to a new workbook, or the
' multiple-workbook path, which saves one workbook per column. Both paths read rows through
' WriteTemplateSheet, pass them to WorksheetSplitOutputWriter, and add their counts and output
' location to the shared WorksheetSplitExecutionResult. A Finally block in Execute restores the
' saved application settings whether or not the split succeeded. The remaining helpers parse
' column lists, convert between column numbers and letters, and make sheet names and file paths
' valid and unique.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表拆分
    Public NotInheritable Class WorksheetSplitUseCase

        ''' <summary>
        ''' Upper bounds of an .xlsx worksheet (last column XFD is 16384, last row is 1048576), used
        ''' to reject parsed column numbers and configured rows outside the grid.
        ''' </summary>
        Private Const MaxExcelColumn As Integer = 16384
        Private Const MaxExcelRow As Integer = 1048576

        ''' <summary>
        ''' Every member is Shared, and the private constructor keeps the class from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a result with Success False and a message when validation fails or app is
        ''' Nothing. Otherwise it runs the split and reports either success with counts or the
        ''' caught exception's message.
        ''' </summary>
        Public Shared Function Execute(app As Application,
                                       sourceSheet As Worksheet,
                                       options As WorksheetSplitOptions) As WorksheetSplitExecutionResult
            Dim result As New WorksheetSplitExecutionResult()
            ' Validation runs before the app check because it only reads cells of sourceSheet; any
            ' non-empty string means the options are refused.
            Dim validationMessage As String = ValidateOptions(sourceSheet, options)
            If validationMessage.Length > 0 Then
                result.Message = validationMessage
                Return result
            End If

            If app Is Nothing Then
                result.Message = "未连接到 Excel。"
                Return result
            End If

            ' These defaults stand in when reading a setting throws, so the Finally block always
            ' has a value to restore.
            Dim progressForm As ExportProgressDialog = Nothing
            Dim oldScreenUpdating As Boolean = True
            Dim oldDisplayAlerts As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim oldCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
            Dim oldStatusBar As Object = Nothing

            Try
                ' Creating the folder inside the Try turns a bad path into a failure message
                ' rather than an unhandled exception; CreateDirectory does nothing if the folder
                ' already exists.
                Directory.CreateDirectory(options.OutputFolderPath)
                progressForm = New ExportProgressDialog("工作表拆分")
                progressForm.Show()
                progressForm.UpdateStatus("正在准备拆分...", 2)

                ' Each setting is read in its own Try, so one failing property does not stop the
                ' others from being captured.
                Try
                    oldScreenUpdating = app.ScreenUpdating
                Catch
                End Try
                Try
                    oldDisplayAlerts = app.DisplayAlerts
                Catch
                End Try
                Try
                    oldEnableEvents = app.EnableEvents
                Catch
                End Try
                Try
                    oldCalculation = app.Calculation
                Catch
                End Try
                Try
                    oldStatusBar = app.StatusBar
                Catch
                End Try

                ' Screen updates, alert dialogs, events and automatic recalculation are switched
                ' off while workbooks are created, filled and saved; each switch is isolated like
                ' the reads above.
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
                    app.Calculation = XlCalculation.xlCalculationManual
                Catch
                End Try

                ' Both paths fill the same result object, so counts and OutputPath come from
                ' whichever path runs.
                If options.OutputMode = WorksheetSplitOutputMode.SingleWorkbook Then
                    ExecuteToSingleWorkbook(app, sourceSheet, options, progressForm, result)
                Else
                    ExecuteToMultipleWorkbooks(app, sourceSheet, options, progressForm, result)
                End If

                If options.OpenOutputAfterDone Then
                    OpenOutputFolder(options.OutputFolderPath)
                End If
                ' Progress reaches 100 only after the chosen path finished without throwing.
                progressForm?.UpdateStatus("拆分完成。", 100)
                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                Try
                    ' Pauses 180 ms with the dialog at 100 before the Finally block closes it.
                    Threading.Thread.Sleep(180)
                Catch
                End Try

                ' The message is built after the path finishes, so it reports the counts and
                ' OutputPath that the path accumulated.
                result.Success = True
                result.Message = BuildResultMessage(result, options)
            Catch ex As Exception
                ' Counts and OutputPath already set before the exception stay in result; only
                ' Success and the message are replaced.
                result.Success = False
                result.Message = "工作表拆分失败：" & ex.Message
            Finally
                Try
                    ' Setting CutCopyMode to 0 cancels any Cut or Copy mode left active in Excel.
                    app.CutCopyMode = CType(0, XlCutCopyMode)
                Catch
                End Try
                ' Restored in Finally so the user's settings come back even when the split throws;
                ' each restore is isolated so one failure does not skip the rest.
                Try
                    app.DisplayAlerts = oldDisplayAlerts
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
                Try
                    app.Calculation = oldCalculation
                Catch
                End Try
                Try
                    ' The status bar is restored to the value captured at the start, whatever it
                    ' held then.
                    app.StatusBar = oldStatusBar
                Catch
                End Try
                ' The dialog is closed last, after the settings are restored, and a failing Close
                ' is ignored.
                If progressForm IsNot Nothing Then
                    Try
                        progressForm.Close()
                    Catch
                    End Try
                    progressForm = Nothing
                End If
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Returns the first problem found as a user-facing message, or an empty string when the
        ''' options can be run. Checks run in order: nulls, counts, row bounds, folder, column
        ''' ranges and duplicates, then the contents of the unit name row.
        ''' </summary>
        Public Shared Function ValidateOptions(sourceSheet As Worksheet,
                                               options As WorksheetSplitOptions) As String
            If sourceSheet Is Nothing Then
                Return "未找到当前工作表。"
            End If
            If options Is Nothing Then
                Return "请先完成工作表拆分设置。"
            End If
            ' Exactly five base columns are required because WriteTemplateSheet indexes
            ' baseValues(0) through baseValues(4).
            If options.BaseColumnIndices Is Nothing OrElse options.BaseColumnIndices.Count <> 5 Then
                Return "基础列必须选择 4 列，对应：序号、项目名称、项目特征描述、计量单位。"
            End If
            If options.QuantityColumnIndices Is Nothing OrElse options.QuantityColumnIndices.Count = 0 Then
                Return "请至少选择 1 个单位工程工程量所在列。"
            End If
            ' Rows are 1-based, so 0 and negative values are rejected along with values past the
            ' last Excel row.
            If options.UnitNameRowIndex <= 0 OrElse options.UnitNameRowIndex > MaxExcelRow Then
                Return "单位工程起始行必须在有效 Excel 行范围内。"
            End If
            If options.DataStartRowIndex <= 0 OrElse options.DataStartRowIndex > MaxExcelRow Then
                Return "明细起始行必须在有效 Excel 行范围内。"
            End If
            ' The unit name row must sit above the data, since data rows are read from
            ' DataStartRowIndex downward.
            If options.DataStartRowIndex <= options.UnitNameRowIndex Then
                Return "明细起始行必须大于单位工程起始行。"
            End If
            ' Only emptiness is checked here; whether the folder can be created is found out later
            ' in Execute.
            If String.IsNullOrWhiteSpace(options.OutputFolderPath) Then
                Return "请选择输出文件夹。"
            End If

            ' The set catches repeated base columns, e.g. {1,2,3,4,1} fails on the second 1.
            Dim baseColumnSet As New HashSet(Of Integer)()
            For Each columnIndex As Integer In options.BaseColumnIndices
                If columnIndex <= 0 OrElse columnIndex > MaxExcelColumn Then
                    Return "基础列超出有效 Excel 列范围。"
                End If
                If baseColumnSet.Contains(columnIndex) Then
                    Return "基础列不能重复。"
                End If
                baseColumnSet.Add(columnIndex)
            Next

            Dim quantitySet As New HashSet(Of Integer)()
            For Each columnIndex As Integer In options.QuantityColumnIndices
                If columnIndex <= 0 OrElse columnIndex > MaxExcelColumn Then
                    Return "单位工程工程量所在列超出有效 Excel 列范围。"
                End If
                ' A quantity column may not also be a base column; this is checked against the
                ' base set built above.
                If baseColumnSet.Contains(columnIndex) Then
                    Return "单位工程工程量所在列不能与基础列重复。"
                End If
                If quantitySet.Contains(columnIndex) Then
                    Return "单位工程工程量所在列不能重复。"
                End If
                quantitySet.Add(columnIndex)
            Next

            ' Each quantity column's cell in the unit name row must hold a name. An empty cell, or
            ' the header text 工程量 matched case-insensitively in the current culture, means the row
            ' setting points at the wrong row.
            For Each columnIndex As Integer In options.QuantityColumnIndices
                Dim nameText As String = ReadCellText(sourceSheet, options.UnitNameRowIndex, columnIndex)
                If nameText.Length = 0 Then
                    Return "单位工程名称行在 " & ColumnIndexToLetter(columnIndex) & " 列取到空值，请把单位工程名称行设置为工程名称所在行。"
                End If
                If String.Equals(nameText, "工程量", StringComparison.CurrentCultureIgnoreCase) Then
                    Return "单位工程名称行在 " & ColumnIndexToLetter(columnIndex) & " 列取到工程量，这通常是表头行。请把单位工程名称行设置为 E5/F5 这类工程名称所在行，明细起始行设置为下一行。"
                End If
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Parses user input such as "A:D" or "E,F,3" into 1-based column numbers in first-seen
        ''' order without duplicates. On failure it returns False with message set, and columns
        ''' keeps whatever was gathered before the bad token.
        ''' </summary>
        Public Shared Function TryParseColumnList(input As String,
                                                  ByRef columns As List(Of Integer),
                                                  ByRef message As String) As Boolean
            columns = New List(Of Integer)()
            message = ""
            Dim raw As String = If(input, "").Trim()
            If raw.Length = 0 Then
                message = "请输入列号，例如 A:D 或 E,F。"
                Return False
            End If

            ' Full-width comma, semicolon, enumeration comma, colon and dashes are mapped to
            ' ASCII, so input typed in Chinese punctuation splits the same way.
            raw = raw.Replace("，", ",").Replace("；", ",").Replace("、", ",").Replace("：", ":").Replace("－", "-").Replace("—", "-")
            Dim [set] As New HashSet(Of Integer)()
            ' Commas, semicolons, line breaks, tabs and spaces all separate tokens, so "A:C E"
            ' gives two tokens.
            Dim tokens As String() = raw.Split(New Char() {","c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries)
            For Each piece As String In tokens
                Dim token As String = piece.Trim()
                If token.Length = 0 Then
                    Continue For
                End If

                Dim rangeSeparator As String = ""
                ' A colon wins over a hyphen when a token holds both.
                If token.Contains(":") Then
                    rangeSeparator = ":"
                ElseIf token.Contains("-") Then
                    rangeSeparator = "-"
                End If

                If rangeSeparator.Length > 0 Then
                    ' Empty pieces are dropped, so "A:" or ":C" yields one part and is rejected,
                    ' and "A:B:C" yields three parts and is rejected too.
                    Dim parts As String() = token.Split(New String() {rangeSeparator}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length <> 2 Then
                        message = "列范围格式不正确：" & token
                        Return False
                    End If
                    Dim startIndex As Integer = 0
                    Dim endIndex As Integer = 0
                    If Not TryParseColumnToken(parts(0), startIndex) OrElse Not TryParseColumnToken(parts(1), endIndex) Then
                        message = "无法识别列范围：" & token
                        Return False
                    End If
                    ' Reversed ranges are accepted: "D-B" becomes columns 2 through 4.
                    If startIndex > endIndex Then
                        Dim temp As Integer = startIndex
                        startIndex = endIndex
                        endIndex = temp
                    End If
                    ' Example: "A:C,B,E" yields 1, 2, 3, 5, because B is already in the set when
                    ' its own token is read.
                    For columnIndex As Integer = startIndex To endIndex
                        If Not [set].Contains(columnIndex) Then
                            [set].Add(columnIndex)
                            columns.Add(columnIndex)
                        End If
                    Next
                Else
                    Dim columnIndex As Integer = 0
                    If Not TryParseColumnToken(token, columnIndex) Then
                        message = "无法识别列：" & token
                        Return False
                    End If
                    If Not [set].Contains(columnIndex) Then
                        [set].Add(columnIndex)
                        columns.Add(columnIndex)
                    End If
                End If
            Next

            ' Input made only of separators, such as ",,", produces no tokens and ends here.
            If columns.Count = 0 Then
                message = "未识别到有效列。"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Converts a 1-based column number to its bijective base-26 letters; 0 or a negative
        ''' number gives an empty string. Trace for 28: remainder (27 Mod 26) = 1 gives B and value
        ''' becomes Floor(27/26) = 1. Then remainder 0 gives A and value becomes 0, so the result is
        ''' AB.
        ''' </summary>
        Public Shared Function ColumnIndexToLetter(columnIndex As Integer) As String
            If columnIndex <= 0 Then
                Return ""
            End If

            Dim value As Integer = columnIndex
            Dim text As String = ""
            While value > 0
                Dim remainder As Integer = (value - 1) Mod 26
                text = Convert.ToChar(65 + remainder).ToString() & text
                value = CInt(Math.Floor((value - remainder) / 26))
            End While
            Return text
        End Function

        ''' <summary>
        ''' Builds one workbook with one sheet per quantity column, saves it once under a unique
        ''' name in the output folder, and closes it. It adds sheet and row counts to result and
        ''' sets OutputPath to the saved file.
        ''' </summary>
        Private Shared Sub ExecuteToSingleWorkbook(app As Application,
                                                   sourceSheet As Worksheet,
                                                   options As WorksheetSplitOptions,
                                                   progressForm As ExportProgressDialog,
                                                   result As WorksheetSplitExecutionResult)
            Dim targetWorkbook As Workbook = Nothing
            ' The path is chosen before any sheet is written; only File.Exists guards it, since
            ' this mode saves a single file.
            Dim outputPath As String = BuildUniqueFilePath(options.OutputFolderPath, "工作表拆分结果.xlsx")

            Try
                progressForm?.UpdateStatus("正在创建结果工作簿...", 8)
                ' xlWBATWorksheet creates a workbook with one worksheet, which the first quantity
                ' column reuses instead of adding a sheet.
                targetWorkbook = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
                If targetWorkbook Is Nothing Then
                    Throw New InvalidOperationException("新建结果工作簿失败。")
                End If

                ' The set is case-insensitive, matching the way Excel compares sheet names.
                Dim usedSheetNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim firstSheet As Worksheet = Nothing
                Try
                    firstSheet = TryCast(targetWorkbook.Worksheets(1), Worksheet)
                Catch
                    firstSheet = Nothing
                End Try
                For columnOffset As Integer = 0 To options.QuantityColumnIndices.Count - 1
                    Try
                        ' A failing Pulse is ignored so it cannot stop the split.
                        AddInExecutionGuard.Pulse()
                    Catch
                    End Try
                    Dim quantityColumn As Integer = options.QuantityColumnIndices(columnOffset)
                    Dim unitName As String = ResolveUnitName(sourceSheet, options.UnitNameRowIndex, quantityColumn)
                    Dim sheetName As String = MakeUniqueSheetName(SanitizeSheetName(unitName), usedSheetNames)

                    Dim targetSheet As Worksheet = Nothing
                    ' The first column takes the workbook's existing sheet; if that sheet could
                    ' not be fetched, a new one is added instead.
                    If columnOffset = 0 AndAlso firstSheet IsNot Nothing Then
                        targetSheet = firstSheet
                    Else
                        ' New sheets go after the current last sheet, so sheet order follows
                        ' QuantityColumnIndices.
                        targetSheet = TryCast(targetWorkbook.Worksheets.Add(
                            After:=targetWorkbook.Worksheets(targetWorkbook.Worksheets.Count)), Worksheet)
                    End If
                    If targetSheet Is Nothing Then
                        Throw New InvalidOperationException("创建目标工作表失败。")
                    End If
                    ' A rename that Excel rejects is ignored and the sheet keeps its default name;
                    ' the name actually in use is recorded next, so later unique names are checked
                    ' against it.
                    Try
                        targetSheet.Name = sheetName
                    Catch
                    End Try
                    usedSheetNames.Add(GetWorksheetName(targetSheet, sheetName))
                    ' Progress runs from about 12 to 86 across the columns: with 3 columns it is
                    ' 12 + Round(74/3) = 37, then 61, then 86. Math.Max avoids division by zero,
                    ' although validation already requires at least one column.
                    Dim percent As Integer = 12 + CInt(Math.Round((columnOffset + 1) * 74R / Math.Max(1, options.QuantityColumnIndices.Count)))
                    progressForm?.UpdateStatus("正在生成：" & unitName & " (" & (columnOffset + 1).ToString(CultureInfo.InvariantCulture) & "/" & options.QuantityColumnIndices.Count.ToString(CultureInfo.InvariantCulture) & ")", percent)

                    result.DataRowCount += WriteTemplateSheet(sourceSheet,
                        targetSheet,
                        options.BaseColumnIndices,
                        quantityColumn,
                        unitName,
                        options.DataStartRowIndex)
                    result.WorksheetCount += 1
                Next

                progressForm?.UpdateStatus("正在保存结果工作簿...", 92)
                ' Saved as .xlsx; Saved is then marked True before the workbook is closed.
                targetWorkbook.SaveAs(outputPath, XlFileFormat.xlOpenXMLWorkbook, AccessMode:=XlSaveAsAccessMode.xlNoChange)
                Try
                    targetWorkbook.Saved = True
                Catch
                End Try
                result.OutputPath = outputPath
                ' Clearing targetWorkbook after a normal close stops the Finally block from
                ' closing it a second time. After an exception, the Finally block closes it
                ' without saving.
                CloseWorkbook(targetWorkbook)
                targetWorkbook = Nothing
            Finally
                If targetWorkbook IsNot Nothing Then
                    CloseWorkbook(targetWorkbook)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Saves one workbook per quantity column, each with a single sheet named after the unit.
        ''' Unlike the single-workbook path, OutputPath becomes the folder rather than a file.
        ''' </summary>
        Private Shared Sub ExecuteToMultipleWorkbooks(app As Application,
                                                      sourceSheet As Worksheet,
                                                      options As WorksheetSplitOptions,
                                                      progressForm As ExportProgressDialog,
                                                      result As WorksheetSplitExecutionResult)
            ' Paths saved in this run are excluded by BuildUniqueFilePath on top of its
            ' File.Exists check; two columns named X give X.xlsx and X (2).xlsx.
            Dim reservedFilePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For columnOffset As Integer = 0 To options.QuantityColumnIndices.Count - 1
                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
                Dim quantityColumn As Integer = options.QuantityColumnIndices(columnOffset)
                Dim unitName As String = ResolveUnitName(sourceSheet, options.UnitNameRowIndex, quantityColumn)

                ' Progress spans about 8 to 92: with 4 columns the steps are 29, 50, 71 and 92.
                Dim percent As Integer = 8 + CInt(Math.Round((columnOffset + 1) * 84R / Math.Max(1, options.QuantityColumnIndices.Count)))
                progressForm?.UpdateStatus("正在生成工作簿：" & unitName & " (" & (columnOffset + 1).ToString(CultureInfo.InvariantCulture) & "/" & options.QuantityColumnIndices.Count.ToString(CultureInfo.InvariantCulture) & ")", percent)

                Dim targetWorkbook As Workbook = Nothing
                Try
                    targetWorkbook = app.Workbooks.Add(XlWBATemplate.xlWBATWorksheet)
                    If targetWorkbook Is Nothing Then
                        Throw New InvalidOperationException("新建结果工作簿失败。")
                    End If

                    Dim targetSheet As Worksheet = TryCast(targetWorkbook.Worksheets(1), Worksheet)
                    If targetSheet Is Nothing Then
                        Throw New InvalidOperationException("创建目标工作表失败。")
                    End If

                    ' A fresh set per workbook means the sheet name is only sanitized, never
                    ' numbered.
                    Dim usedSheetNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim sheetName As String = MakeUniqueSheetName(SanitizeSheetName(unitName), usedSheetNames)
                    Try
                        targetSheet.Name = sheetName
                    Catch
                    End Try
                    result.DataRowCount += WriteTemplateSheet(sourceSheet,
                        targetSheet,
                        options.BaseColumnIndices,
                        quantityColumn,
                        unitName,
                        options.DataStartRowIndex)

                    Dim baseFileName As String = SanitizeFileName(unitName)
                    ' SanitizeFileName can return an empty string, for example for a name made
                    ' only of dots, so the column-letter name keeps the file name usable.
                    If baseFileName.Length = 0 Then
                        baseFileName = "工程量_" & ColumnIndexToLetter(quantityColumn)
                    End If
                    Dim savePath As String = BuildUniqueFilePath(options.OutputFolderPath, baseFileName & ".xlsx", reservedFilePaths)
                    targetWorkbook.SaveAs(savePath, XlFileFormat.xlOpenXMLWorkbook, AccessMode:=XlSaveAsAccessMode.xlNoChange)
                    Try
                        targetWorkbook.Saved = True
                    Catch
                    End Try
                    ' The path is recorded only after SaveAs succeeds.
                    reservedFilePaths.Add(savePath)
                    result.WorksheetCount += 1
                    ' Only the first saved workbook sets OutputPath.
                    If result.OutputPath.Length = 0 Then
                        result.OutputPath = options.OutputFolderPath
                    End If
                    ' As in the single-workbook path, a normal close clears the variable so the
                    ' Finally block closes only after a failure.
                    CloseWorkbook(targetWorkbook)
                    targetWorkbook = Nothing
                Finally
                    If targetWorkbook IsNot Nothing Then
                        CloseWorkbook(targetWorkbook)
                    End If
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Copies the data block for one quantity column to targetSheet and returns the number of
        ''' rows written. Rows are read from dataStartRow down to the sheet's last used row, but
        ''' output stops before the first row where all five base cells and the quantity cell are
        ''' blank. Example: data starts at row 6, the last used row is 20 and row 9 is blank, so
        ''' rows 6 to 8 are written and 3 is returned.
        ''' </summary>
        Private Shared Function WriteTemplateSheet(sourceSheet As Worksheet,
                                                   targetSheet As Worksheet,
                                                   baseColumns As List(Of Integer),
                                                   quantityColumn As Integer,
                                                   unitName As String,
                                                   dataStartRow As Integer) As Integer
            If sourceSheet Is Nothing OrElse targetSheet Is Nothing Then
                Return 0
            End If

            ' The last used row covers the whole sheet, not only the chosen columns, so content
            ' further down in other columns widens the read range.
            Dim lastDataRow As Integer = GetLastUsedRow(sourceSheet)
            Dim rowOffset As Integer = 0
            Dim data As Object(,) = Nothing
            If lastDataRow >= dataStartRow Then
                ' Each column is fetched with one Range read rather than one COM call per cell.
                Dim baseValues As New List(Of Object())()
                For Each baseColumn As Integer In baseColumns
                    baseValues.Add(ReadColumnValues(sourceSheet, baseColumn, dataStartRow, lastDataRow))
                Next
                Dim quantityValues As Object() = ReadColumnValues(sourceSheet, quantityColumn, dataStartRow, lastDataRow)

                For sourceRowOffset As Integer = 0 To lastDataRow - dataStartRow
                    ' Rows after the first blank row are never written, even if more data follows.
                    If IsOutputSourceRowBlank(baseValues, quantityValues, sourceRowOffset) Then
                        Exit For
                    End If
                    rowOffset += 1
                Next

                If rowOffset > 0 Then
                    ' Output column order is base 0, base 4, base 1, base 2, base 3, then the
                    ' quantity, so the fifth chosen base column lands second.
                    data = New Object(rowOffset - 1, 5) {}
                    For outputRow As Integer = 0 To rowOffset - 1
                        data(outputRow, 0) = baseValues(0)(outputRow)
                        data(outputRow, 1) = baseValues(4)(outputRow)
                        data(outputRow, 2) = baseValues(1)(outputRow)
                        data(outputRow, 3) = baseValues(2)(outputRow)
                        data(outputRow, 4) = baseValues(3)(outputRow)
                        data(outputRow, 5) = quantityValues(outputRow)
                    Next
                End If
            End If

            ' The writer is called even when no rows were found, with data Nothing and a count of
            ' 0.
            WorksheetSplitOutputWriter.WriteStandardSheet(targetSheet, unitName, data, rowOffset)
            Return rowOffset
        End Function

        ''' <summary>
        ''' Returns one value per row from firstRow to lastRow in a 0-based array. Value2 gives a
        ''' single object for one cell and a 1-based two-dimensional array for several, so both
        ''' shapes are handled. The array always has at least one slot, and entries stay Nothing if
        ''' the read fails.
        ''' </summary>
        Private Shared Function ReadColumnValues(sheet As Worksheet,
                                                 columnIndex As Integer,
                                                 firstRow As Integer,
                                                 lastRow As Integer) As Object()
            Dim rowCount As Integer = Math.Max(0, lastRow - firstRow + 1)
            Dim result(Math.Max(0, rowCount - 1)) As Object
            If sheet Is Nothing OrElse rowCount <= 0 Then
                Return result
            End If

            Try
                Dim rangeValue As Object = sheet.Range(sheet.Cells(firstRow, columnIndex), sheet.Cells(lastRow, columnIndex)).Value2
                If rowCount = 1 Then
                    result(0) = rangeValue
                Else
                    Dim data As Object(,) = TryCast(rangeValue, Object(,))
                    If data IsNot Nothing Then
                        For rowOffset As Integer = 1 To rowCount
                            result(rowOffset - 1) = data(rowOffset, 1)
                        Next
                    End If
                End If
            Catch
            End Try

            Return result
        End Function

        ''' <summary>
        ''' A row counts as blank only when every base value and the quantity value at rowOffset are
        ''' blank; offsets outside an array are skipped rather than treated as content.
        ''' </summary>
        Private Shared Function IsOutputSourceRowBlank(baseValues As List(Of Object()),
                                                       quantityValues As Object(),
                                                       rowOffset As Integer) As Boolean
            If baseValues IsNot Nothing Then
                For Each values As Object() In baseValues
                    If values IsNot Nothing AndAlso rowOffset >= 0 AndAlso rowOffset < values.Length Then
                        If Not IsBlankValue(values(rowOffset)) Then
                            Return False
                        End If
                    End If
                Next
            End If

            If quantityValues IsNot Nothing AndAlso rowOffset >= 0 AndAlso rowOffset < quantityValues.Length Then
                If Not IsBlankValue(quantityValues(rowOffset)) Then
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Nothing and text that is empty after trimming count as blank, and a value whose
        ''' conversion throws counts as not blank. Numbers such as 0 are not blank.
        ''' </summary>
        Private Shared Function IsBlankValue(value As Object) As Boolean
            If value Is Nothing Then
                Return True
            End If

            Try
                Return Convert.ToString(value, CultureInfo.CurrentCulture).Trim().Length = 0
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Falls back to a name built from the column letter, e.g. column 5 gives 工程量_E.
        ''' </summary>
        Private Shared Function ResolveUnitName(sourceSheet As Worksheet,
                                                unitNameRowIndex As Integer,
                                                quantityColumn As Integer) As String
            Dim unitName As String = ReadCellText(sourceSheet, unitNameRowIndex, quantityColumn)
            If unitName.Length = 0 Then
                unitName = "工程量_" & ColumnIndexToLetter(quantityColumn)
            End If
            Return unitName
        End Function

        ''' <summary>
        ''' Returns the trimmed text of Value2 formatted with the current culture, or an empty
        ''' string for non-positive indices, empty cells or any COM error.
        ''' </summary>
        Private Shared Function ReadCellText(sheet As Worksheet, rowIndex As Integer, columnIndex As Integer) As String
            If sheet Is Nothing OrElse rowIndex <= 0 OrElse columnIndex <= 0 Then
                Return ""
            End If
            Try
                Dim cell As Range = TryCast(sheet.Cells(rowIndex, columnIndex), Range)
                If cell Is Nothing OrElse cell.Value2 Is Nothing Then
                    Return ""
                End If
                Return Convert.ToString(cell.Value2, CultureInfo.CurrentCulture).Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Searches backward by rows over the whole sheet for any content, which lands on the
        ''' bottom-most row holding a value or formula. It returns 0 for an empty sheet or when the
        ''' search fails.
        ''' </summary>
        Private Shared Function GetLastUsedRow(sheet As Worksheet) As Integer
            If sheet Is Nothing Then
                Return 0
            End If
            Try
                Dim cell As Range = sheet.Cells.Find("*",
                    LookIn:=XlFindLookIn.xlFormulas,
                    SearchOrder:=XlSearchOrder.xlByRows,
                    SearchDirection:=XlSearchDirection.xlPrevious)
                If cell Is Nothing Then
                    Return 0
                End If
                Return cell.Row
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Accepts a 1-based number or column letters, case-insensitive, within 1 to 16384. Letters
        ''' are read as bijective base 26: AB gives 1*26+2 = 28. The running total is checked after
        ''' each letter, so long strings stop before overflow, and mixed tokens such as 1A fail.
        ''' </summary>
        Private Shared Function TryParseColumnToken(token As String, ByRef columnIndex As Integer) As Boolean
            columnIndex = 0
            Dim raw As String = If(token, "").Trim().ToUpperInvariant()
            If raw.Length = 0 Then
                Return False
            End If

            Dim numericIndex As Integer = 0
            If Integer.TryParse(raw, numericIndex) Then
                If numericIndex <= 0 OrElse numericIndex > MaxExcelColumn Then
                    Return False
                End If
                columnIndex = numericIndex
                Return True
            End If

            Dim result As Integer = 0
            For Each c As Char In raw
                If c < "A"c OrElse c > "Z"c Then
                    Return False
                End If
                result = result * 26 + (AscW(c) - Asc("A"c) + 1)
                If result > MaxExcelColumn Then
                    Return False
                End If
            Next
            If result <= 0 Then
                Return False
            End If
            columnIndex = result
            Return True
        End Function

        ''' <summary>
        ''' Drops the characters Excel forbids in sheet names and any control characters, falls back
        ''' to Sheet when nothing is left, and cuts the result to Excel's 31-character limit.
        ''' </summary>
        Private Shared Function SanitizeSheetName(name As String) As String
            Dim raw As String = If(name, "").Trim()
            If raw.Length = 0 Then
                raw = "Sheet"
            End If

            Dim builder As New StringBuilder()
            For Each c As Char In raw
                If c = ":"c OrElse c = "\"c OrElse c = "/"c OrElse c = "?"c OrElse c = "*"c OrElse c = "["c OrElse c = "]"c Then
                    Continue For
                End If
                If AscW(c) >= 32 Then
                    builder.Append(c)
                End If
            Next

            raw = builder.ToString().Trim()
            If raw.Length = 0 Then
                raw = "Sheet"
            End If
            If raw.Length > 31 Then
                raw = raw.Substring(0, 31)
            End If
            Return raw
        End Function

        ''' <summary>
        ''' Tries the name, then name (2) up to name (999), trimming the prefix so the suffix still
        ''' fits in 31 characters: " (2)" is 4 long, so the prefix keeps 27. Matching uses the set's
        ''' own comparer.
        ''' </summary>
        Private Shared Function MakeUniqueSheetName(baseName As String, usedNames As HashSet(Of String)) As String
            Dim raw As String = SanitizeSheetName(baseName)
            If usedNames Is Nothing OrElse Not usedNames.Contains(raw) Then
                Return raw
            End If
            For i As Integer = 2 To 999
                Dim suffix As String = " (" & i.ToString(CultureInfo.InvariantCulture) & ")"
                Dim maxPrefix As Integer = Math.Max(1, 31 - suffix.Length)
                Dim prefix As String = raw
                If prefix.Length > maxPrefix Then
                    prefix = prefix.Substring(0, maxPrefix)
                End If
                Dim candidate As String = prefix & suffix
                If Not usedNames.Contains(candidate) Then
                    Return candidate
                End If
            Next
            ' After 999 taken names, up to 27 characters plus _ and 3 hex digits from a new GUID
            ' stay within 31; this name is not checked against usedNames.
            Return raw.Substring(0, Math.Min(27, raw.Length)) & "_" & Guid.NewGuid().ToString("N").Substring(0, 3)
        End Function

        ''' <summary>
        ''' Replaces characters the file system rejects and control characters with _, trims spaces
        ''' and trailing dots, and caps the result at 80 characters. For example, "A/B." becomes
        ''' "A_B".
        ''' </summary>
        Private Shared Function SanitizeFileName(name As String) As String
            Dim raw As String = If(name, "").Trim()
            If raw.Length = 0 Then
                Return ""
            End If
            Dim invalid As Char() = Path.GetInvalidFileNameChars()
            Dim builder As New StringBuilder()
            For Each c As Char In raw
                If Array.IndexOf(invalid, c) >= 0 OrElse AscW(c) < 32 Then
                    builder.Append("_"c)
                Else
                    builder.Append(c)
                End If
            Next
            raw = builder.ToString().Trim().TrimEnd("."c)
            If raw.Length > 80 Then
                raw = raw.Substring(0, 80)
            End If
            Return raw
        End Function

        ''' <summary>
        ''' Returns the folder path joined with name.xlsx, or with name (2).xlsx through name
        ''' (999).xlsx, skipping paths that exist on disk or are in reservedFilePaths. After those,
        ''' a 6-hex-digit GUID suffix is used without any check.
        ''' </summary>
        Private Shared Function BuildUniqueFilePath(folderPath As String,
                                                    fileName As String,
                                                    Optional reservedFilePaths As HashSet(Of String) = Nothing) As String
            Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
            Dim extension As String = Path.GetExtension(fileName)
            If String.IsNullOrWhiteSpace(baseName) Then
                baseName = "工作表拆分结果"
            End If
            If String.IsNullOrWhiteSpace(extension) Then
                extension = ".xlsx"
            End If
            Dim sanitizedBaseName As String = SanitizeFileName(baseName)
            If sanitizedBaseName.Length = 0 Then
                sanitizedBaseName = "工作表拆分结果"
            End If

            For suffix As Integer = 1 To 999
                Dim candidateName As String = If(suffix = 1,
                    sanitizedBaseName & extension,
                    sanitizedBaseName & " (" & suffix.ToString(CultureInfo.InvariantCulture) & ")" & extension)
                Dim fullPath As String = Path.Combine(folderPath, candidateName)
                If Not File.Exists(fullPath) AndAlso (reservedFilePaths Is Nothing OrElse Not reservedFilePaths.Contains(fullPath)) Then
                    Return fullPath
                End If
            Next

            Return Path.Combine(folderPath, sanitizedBaseName & "_" & Guid.NewGuid().ToString("N").Substring(0, 6) & extension)
        End Function

        ''' <summary>
        ''' Reads back the real sheet name, because a rejected rename leaves the default name; falls
        ''' back to the requested name if the read fails.
        ''' </summary>
        Private Shared Function GetWorksheetName(ws As Worksheet, fallbackName As String) As String
            Try
                If ws IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ws.Name) Then
                    Return ws.Name
                End If
            Catch
            End Try
            Return If(fallbackName, "Sheet")
        End Function

        ''' <summary>
        ''' Closes without saving, so a workbook left unsaved after a failure is discarded; errors
        ''' are ignored.
        ''' </summary>
        Private Shared Sub CloseWorkbook(workbook As Workbook)
            If workbook Is Nothing Then
                Return
            End If

            Try
                workbook.Close(False)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Opens the folder in Explorer only if it exists. The path is quoted so spaces survive,
        ''' and a launch failure is ignored.
        ''' </summary>
        Private Shared Sub OpenOutputFolder(folderPath As String)
            Dim targetPath As String = If(folderPath, "").Trim()
            If targetPath.Length = 0 OrElse Not Directory.Exists(targetPath) Then
                Return
            End If
            Try
                Process.Start("explorer.exe", """" & targetPath & """")
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Lists the mode, sheet count, row count and OutputPath, which holds the file in
        ''' single-workbook mode and the folder in multiple-workbook mode.
        ''' </summary>
        Private Shared Function BuildResultMessage(result As WorksheetSplitExecutionResult,
                                                   options As WorksheetSplitOptions) As String
            Dim modeText As String = If(options.OutputMode = WorksheetSplitOutputMode.SingleWorkbook, "单工作簿", "多工作簿")
            Return "工作表拆分完成。" & Environment.NewLine _
                & "输出方式：" & modeText & Environment.NewLine _
                & "生成工作表：" & result.WorksheetCount.ToString(CultureInfo.InvariantCulture) & " 张" & Environment.NewLine _
                & "写入明细：" & result.DataRowCount.ToString(CultureInfo.InvariantCulture) & " 行" & Environment.NewLine _
                & "输出位置：" & result.OutputPath
        End Function

    End Class
End Namespace
