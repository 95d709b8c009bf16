' Manages a folder of spreadsheet templates under the application data folder and loads a chosen
' template's visible worksheets into the workbook that is active in a running Excel instance.
' GetTemplateFolderPath creates the folder and copies in templates from older locations, and
' listing, import and load all go through it first. Loading first tries to open the template in
' Excel and copy each visible sheet whole, falling back to a clipboard content copy per sheet. If
' Excel cannot open an Open XML file, the package is read as zipped XML and each sheet is rebuilt
' as plain text with column widths. Excel alert, screen-update and macro-security settings change
' only during a load and are restored in a Finally block.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel

Namespace TemplateLibrary
Public NotInheritable Class TemplateLibraryService
    ''' <summary>
    ''' Folder name built from character codes. It is used twice as nested path segments, both in
    ''' the project-tree search and under the assembly directory.
    ''' </summary>
    Private Shared ReadOnly TemplateFolderName As String = TextFromCodes(27169, 26495, 24211)
    ''' <summary>
    ''' Extensions accepted for import, listing and migration, compared case-insensitively. Only the
    ''' Open XML ones can be read without Excel, and .csv gets a single sheet name taken from its
    ''' file name.
    ''' </summary>
    Private Shared ReadOnly ImportableExtensions As String() = {".xls", ".xlsx", ".xlsm", ".xlsb", ".xlt", ".xltx", ".xltm", ".xlw", ".csv"}

    ''' <summary>
    ''' All members are shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every call creates the folder if it is absent and runs the legacy migration, so callers get
    ''' an existing folder that already holds any copied-in templates. CreateDirectory does nothing
    ''' when the folder already exists.
    ''' </summary>
    Public Shared Function GetTemplateFolderPath() As String
        Dim templateFolderPath As String = Path.Combine(AppDataSqliteDatabase.GetDataFolderPath(), "TemplateLibrary")
        Directory.CreateDirectory(templateFolderPath)
        MigrateLegacyTemplates(templateFolderPath)
        Return templateFolderPath
    End Function

    ''' <summary>
    ''' Copies templates from two possible older locations. The first is the project tree, found by
    ''' walking up from the assembly. The second is a nested folder beside the assembly, or under
    ''' the app domain base directory when the assembly location is unavailable. Files already in
    ''' the target are left alone, so repeated calls copy each file at most once.
    ''' </summary>
    Private Shared Sub MigrateLegacyTemplates(targetFolderPath As String)
        Dim projectTemplateFolder As String = ResolveProjectTemplateFolderPath()
        If Not String.IsNullOrWhiteSpace(projectTemplateFolder) Then
            CopyExistingTemplates(projectTemplateFolder, targetFolderPath)
        End If

        Dim baseDirectory As String = GetAssemblyDirectory()
        If String.IsNullOrWhiteSpace(baseDirectory) Then
            baseDirectory = AppDomain.CurrentDomain.BaseDirectory
        End If
        If Not String.IsNullOrWhiteSpace(baseDirectory) Then
            CopyExistingTemplates(Path.Combine(baseDirectory, TextFromCodes(30693, 35782, 24211), TemplateFolderName, TemplateFolderName), targetFolderPath)
        End If
    End Sub

    Private Shared Sub CopyExistingTemplates(sourceFolderPath As String, targetFolderPath As String)
        If String.IsNullOrWhiteSpace(sourceFolderPath) OrElse Not Directory.Exists(sourceFolderPath) Then Exit Sub
        ' Stops when source and target resolve to the same folder. Paths are compared as full
        ' paths, ignoring case, so different relative forms of the same folder still match.
        If String.Equals(Path.GetFullPath(sourceFolderPath), Path.GetFullPath(targetFolderPath), StringComparison.OrdinalIgnoreCase) Then Exit Sub

        For Each filePath As String In Directory.GetFiles(sourceFolderPath)
            If IsImportableTemplateFile(filePath) Then
                Dim targetPath As String = Path.Combine(targetFolderPath, Path.GetFileName(filePath))
                ' Existing files are never overwritten. Failures on a single file, such as a
                ' locked source, are swallowed so one bad file does not stop the rest.
                If Not File.Exists(targetPath) Then
                    Try
                        CopyTemplateFile(filePath, targetPath)
                    Catch
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks up from the assembly directory at most nine levels (i from 0 to 8). It looks for a
    ''' directory holding both the project file and the expected template subfolder, then returns
    ''' the nested template folder inside it. It returns an empty string when nothing matches, when
    ''' the root is reached, or when the parent resolves to the same path.
    ''' </summary>
    Private Shared Function ResolveProjectTemplateFolderPath() As String
        Dim current As String = GetAssemblyDirectory()
        If String.IsNullOrWhiteSpace(current) Then current = AppDomain.CurrentDomain.BaseDirectory
        For i As Integer = 0 To 8
            If String.IsNullOrWhiteSpace(current) Then Exit For

            Dim projectPath As String = Path.Combine(current, "Cost.vbproj")
            Dim candidate As String = Path.Combine(current, TextFromCodes(30693, 35782, 24211), TemplateFolderName)
            If File.Exists(projectPath) AndAlso Directory.Exists(candidate) Then
                Return Path.Combine(candidate, TemplateFolderName)
            End If

            Dim parent As DirectoryInfo = Directory.GetParent(current)
            If parent Is Nothing Then Exit For
            Dim parentPath As String = parent.FullName
            If String.Equals(parentPath, current, StringComparison.OrdinalIgnoreCase) Then Exit For
            current = parentPath
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Any exception yields an empty string, which callers treat as the signal to fall back to the
    ''' app domain base directory.
    ''' </summary>
    Private Shared Function GetAssemblyDirectory() As String
        Try
            Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists every importable file in the template folder with its visible sheet names, sorted by
    ''' file name without extension in current-culture, case-insensitive order. Sheet names come
    ''' from reading the package directly, so formats such as .xls or .xlsb list with zero sheets.
    ''' </summary>
    Public Shared Function GetTemplates() As List(Of TemplateLibraryItem)
        Dim templateFolderPath As String = GetTemplateFolderPath()
        Dim result As New List(Of TemplateLibraryItem)()

        For Each filePath As String In Directory.GetFiles(templateFolderPath)
            If Not IsStoredTemplateFile(filePath) Then Continue For

            Dim sheetNames As List(Of String) = ReadVisibleWorksheetNames(filePath)
            result.Add(New TemplateLibraryItem With {
                .Name = Path.GetFileNameWithoutExtension(filePath),
                .FilePath = filePath,
                .SheetCount = sheetNames.Count,
                .SheetNames = sheetNames
            })
        Next

        result.Sort(Function(left As TemplateLibraryItem, right As TemplateLibraryItem) StringComparer.CurrentCultureIgnoreCase.Compare(left.Name, right.Name))
        Return result
    End Function

    ''' <summary>
    ''' Checks only the extension against ImportableExtensions. It does not check the file's
    ''' contents or whether the file exists. Null, blank and extensionless paths return False.
    ''' </summary>
    Public Shared Function IsImportableTemplateFile(filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Return False

        Dim extension As String = Path.GetExtension(filePath)
        If String.IsNullOrWhiteSpace(extension) Then Return False

        For Each item As String In ImportableExtensions
            If String.Equals(extension, item, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Accepts exactly the files IsImportableTemplateFile accepts, after the same blank-path check.
    ''' </summary>
    Public Shared Function IsStoredTemplateFile(filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Return False

        If IsImportableTemplateFile(filePath) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Copies each supported, existing source file into the template folder under a sanitised,
    ''' unique name and returns how many were copied. Unsupported or missing paths are skipped
    ''' silently. An I/O error from a copy propagates and ends the loop, leaving earlier copies in
    ''' place. app must not be Nothing.
    ''' </summary>
    Public Shared Function ImportTemplates(app As Excel.Application, sourceFiles As IEnumerable(Of String)) As Integer
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If sourceFiles Is Nothing Then Return 0

        Dim templateFolderPath As String = GetTemplateFolderPath()
        Dim importedCount As Integer = 0

        For Each sourcePath As String In sourceFiles
            If Not IsImportableTemplateFile(sourcePath) Then Continue For
            If Not File.Exists(sourcePath) Then Continue For

            ' Only the base name is sanitised, and the original extension is kept so the file
            ' still counts as importable. Example: importing Budget.xlsx when Budget.xlsx already
            ' exists produces Budget_2.xlsx.
            Dim safeFileName As String = MakeSafeFileName(Path.GetFileNameWithoutExtension(sourcePath)) & Path.GetExtension(sourcePath)
            Dim targetPath As String = GetUniqueFilePath(Path.Combine(templateFolderPath, safeFileName))
            CopyTemplateFile(sourcePath, targetPath)
            importedCount += 1
        Next

        Return importedCount
    End Function

    ''' <summary>
    ''' Copies the given template files into targetFolder, creating it if needed, and returns the
    ''' count copied. It picks a new name rather than overwriting. Null items and blank or missing
    ''' paths are skipped. A null list or a blank folder returns 0.
    ''' </summary>
    Public Shared Function ExportTemplates(items As IEnumerable(Of TemplateLibraryItem), targetFolder As String) As Integer
        If items Is Nothing OrElse String.IsNullOrWhiteSpace(targetFolder) Then Return 0

        Directory.CreateDirectory(targetFolder)
        Dim exportedCount As Integer = 0

        For Each item As TemplateLibraryItem In items
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.FilePath) OrElse Not File.Exists(item.FilePath) Then Continue For

            Dim targetPath As String = GetUniqueFilePath(Path.Combine(targetFolder, Path.GetFileName(item.FilePath)))
            File.Copy(item.FilePath, targetPath, False)
            exportedCount += 1
        Next

        Return exportedCount
    End Function

    ''' <summary>
    ''' Deletes the item's file from disk. A null item, a blank path or a missing file does nothing.
    ''' </summary>
    Public Shared Sub DeleteTemplate(item As TemplateLibraryItem)
        If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.FilePath) AndAlso File.Exists(item.FilePath) Then
            File.Delete(item.FilePath)
        End If
    End Sub

    ''' <summary>
    ''' Three checks run in order before any Excel setting changes: the file exists, a workbook is
    ''' active, and that workbook's structure is not protected (adding sheets would fail). Progress
    ''' reports 5, 10, 20 and 30, then moves from 35 to 90 across the sheets, then 95 and 100. It
    ''' throws if no visible sheet was added. The template workbook is closed without saving, and
    ''' Excel settings are restored even on failure.
    ''' </summary>
    Public Shared Function LoadTemplateIntoActiveWorkbook(app As Excel.Application, templatePath As String, Optional progress As TemplateLibraryProgressHandler = Nothing) As TemplateLibraryLoadResult
        ReportProgress(progress, "正在检查模板文件...", 5)
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If String.IsNullOrWhiteSpace(templatePath) OrElse Not File.Exists(templatePath) Then
            Throw New FileNotFoundException(TextFromCodes(27169, 26495, 25991, 20214, 19981, 23384, 22312, 12290), templatePath)
        End If

        ReportProgress(progress, "正在检查当前工作簿...", 10)
        Dim targetWorkbook As Excel.Workbook = app.ActiveWorkbook
        If targetWorkbook Is Nothing Then
            Throw New InvalidOperationException(TextFromCodes(35831, 20808, 25171, 24320, 19968, 20010, 24037, 20316, 31807, 12290))
        End If
        If IsWorkbookStructureProtected(targetWorkbook) Then
            Throw New InvalidOperationException("当前工作簿启用了""保护工作簿结构""，模板库无法插入新工作表。请先在 Excel 的""审阅 - 保护工作簿""中取消保护后再加载模板。")
        End If

        ' The original settings are captured before the Try so the Finally block can restore them
        ' whatever fails later.
        Dim previousDisplayAlerts As Boolean = app.DisplayAlerts
        Dim previousScreenUpdating As Boolean = app.ScreenUpdating
        Dim previousAutomationSecurity As Object = Nothing
        Dim sourceWorkbook As Excel.Workbook = Nothing
        Dim loadResult As New TemplateLibraryLoadResult()

        Try
            app.DisplayAlerts = False
            app.ScreenUpdating = False

            ' Macros in the template are disabled while it is open. Reading AutomationSecurity can
            ' fail; in that case previousAutomationSecurity stays Nothing and the Finally block
            ' leaves that setting untouched.
            Try
                previousAutomationSecurity = app.AutomationSecurity
                app.AutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityForceDisable
            Catch
                previousAutomationSecurity = Nothing
            End Try

            ReportProgress(progress, "正在打开模板...", 20)
            sourceWorkbook = TryOpenTemplateWorkbook(app, templatePath)

            ' Opening the template makes it the active workbook, so the target is activated again
            ' before sheets are added to it.
            targetWorkbook.Activate()

            If sourceWorkbook IsNot Nothing Then
                ReportProgress(progress, "正在读取模板工作表...", 30)
                ' Hidden and very hidden sheets are skipped, matching the Open XML path and the
                ' names GetTemplates lists. Sheets are gathered first so the progress total is
                ' known before copying starts.
                Dim sourceSheets As New List(Of Excel.Worksheet)()
                For sheetIndex As Integer = 1 To sourceWorkbook.Worksheets.Count
                    Dim sheet As Excel.Worksheet = TryCast(sourceWorkbook.Worksheets(sheetIndex), Excel.Worksheet)
                    If sheet IsNot Nothing AndAlso sheet.Visible = XlSheetVisibility.xlSheetVisible Then
                        sourceSheets.Add(sheet)
                    End If
                Next

                ' The total is at least 1, so the progress text never shows a zero total. With
                ' zero visible sheets the loop does not run and the count check below throws.
                Dim totalSheets As Integer = Math.Max(sourceSheets.Count, 1)
                For index As Integer = 0 To sourceSheets.Count - 1
                    Dim sourceSheet As Excel.Worksheet = sourceSheets(index)
                    ' Example with four sheets: before the second sheet (index 1) the percent is
                    ' 35 + CInt(13.75) = 49. After it, the percent is 35 + CInt(27.5) = 63, since
                    ' CInt rounds halves to the even integer.
                    ReportProgress(progress, "正在加载工作表 " & (index + 1).ToString() & "/" & totalSheets.ToString() & "：" & GetWorksheetName(sourceSheet), CalculateProgressPercent(35, 90, index, totalSheets))
                    Dim loadedSheetName As String = CopyWorksheetIntoWorkbook(app, sourceSheet, targetWorkbook)
                    loadResult.LoadedWorksheetNames.Add(loadedSheetName)
                    ReportProgress(progress, "已加载工作表 " & (index + 1).ToString() & "/" & totalSheets.ToString() & "：" & loadedSheetName, CalculateProgressPercent(35, 90, index + 1, totalSheets))
                Next
            Else
                ' Reached only when Excel failed to open an Open XML file. Open failures for any
                ' other format already threw in TryOpenTemplateWorkbook.
                ReportProgress(progress, "正在解析模板数据...", 30)
                LoadOpenXmlTemplateIntoWorkbook(templatePath, targetWorkbook, loadResult, progress)
            End If

            ReportProgress(progress, "正在完成模板加载...", 95)
            ' The count is taken from the names list so the two always agree.
            loadResult.LoadedWorksheetCount = loadResult.LoadedWorksheetNames.Count
            If loadResult.LoadedWorksheetCount = 0 Then
                Throw New InvalidOperationException(TextFromCodes(27169, 26495, 20013, 27809, 26377, 21487, 21152, 36733, 30340, 21487, 35265, 24037, 20316, 34920, 12290))
            End If
            ReportProgress(progress, "模板加载完成。", 100)
        Finally
            ' Close(False) discards any changes to the read-only template. Errors are swallowed so
            ' the settings restore below still runs.
            If sourceWorkbook IsNot Nothing Then
                Try
                    sourceWorkbook.Close(False)
                Catch
                End Try
            End If

            Try
                If previousAutomationSecurity IsNot Nothing Then
                    app.AutomationSecurity = CType(previousAutomationSecurity, MsoAutomationSecurity)
                End If
                app.DisplayAlerts = previousDisplayAlerts
                app.ScreenUpdating = previousScreenUpdating
            Catch
            End Try
        End Try

        Return loadResult
    End Function

    ''' <summary>
    ''' Calls the optional callback with the percent clamped to 0–100 and a null status turned into
    ''' an empty string. Exceptions from the callback are swallowed so a failing progress display
    ''' cannot abort a load.
    ''' </summary>
    Private Shared Sub ReportProgress(progress As TemplateLibraryProgressHandler, statusText As String, percent As Integer)
        If progress Is Nothing Then Exit Sub

        Try
            progress(If(statusText, ""), Math.Max(0, Math.Min(100, percent)))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Maps completedUnits out of totalUnits linearly onto startPercent..endPercent. completedUnits
    ''' is clamped to 0..totalUnits, a reversed range collapses to zero, and totalUnits of 0 or less
    ''' returns startPercent. Example: (35, 90, 3, 4) gives 35 + CInt(41.25) = 76.
    ''' </summary>
    Private Shared Function CalculateProgressPercent(startPercent As Integer, endPercent As Integer, completedUnits As Integer, totalUnits As Integer) As Integer
        If totalUnits <= 0 Then Return startPercent
        Dim range As Integer = Math.Max(0, endPercent - startPercent)
        Dim boundedCompleted As Integer = Math.Max(0, Math.Min(totalUnits, completedUnits))
        Return startPercent + CInt(CDbl(range) * CDbl(boundedCompleted) / totalUnits)
    End Function

    ''' <summary>
    ''' Opens read-only, with links not updated, the read-only recommendation ignored and no
    ''' recent-files entry. For Open XML extensions a failure returns Nothing so the caller can
    ''' parse the package itself. Any other format has no fallback and gets a descriptive exception
    ''' that wraps the original.
    ''' </summary>
    Private Shared Function TryOpenTemplateWorkbook(app As Excel.Application, templatePath As String) As Excel.Workbook
        Try
            Return app.Workbooks.Open(templatePath, 0, True, , , , True, , , , , , False)
        Catch ex As Exception
            If IsOpenXmlWorkbookExtension(Path.GetExtension(templatePath)) Then
                Return Nothing
            Else
                Throw BuildOpenTemplateException(templatePath, ex)
            End If
        End Try
    End Function

    ''' <summary>
    ''' The message names only the file, appends the original message, and keeps the original
    ''' exception as the inner exception.
    ''' </summary>
    Private Shared Function BuildOpenTemplateException(templatePath As String, ex As Exception) As Exception
        Return New InvalidOperationException("无法打开模板文件：" & Path.GetFileName(templatePath) & Environment.NewLine &
                                             "请确认模板文件没有损坏、未加密，并且没有被其它程序独占。" & Environment.NewLine &
                                             "原始错误：" & ex.Message, ex)
    End Function

    ''' <summary>
    ''' Copies the whole sheet after the target's last sheet, then reads the copy's name from the
    ''' active sheet, relying on the copy being active afterwards. If the active sheet cannot be
    ''' read, the source name is returned instead. Any failure runs the content-copy fallback; only
    ''' if that also fails is an exception raised carrying both error messages.
    ''' </summary>
    Private Shared Function CopyWorksheetIntoWorkbook(app As Excel.Application, sourceSheet As Excel.Worksheet, targetWorkbook As Excel.Workbook) As String
        Dim sourceSheetName As String = GetWorksheetName(sourceSheet)

        Try
            sourceSheet.Copy(After:=GetLastSheet(targetWorkbook))

            Dim copiedSheet As Excel.Worksheet = Nothing
            Try
                copiedSheet = TryCast(app.ActiveSheet, Excel.Worksheet)
            Catch
                copiedSheet = Nothing
            End Try

            Return If(copiedSheet IsNot Nothing, GetWorksheetName(copiedSheet), sourceSheetName)
        Catch ex As Exception
            Dim fallbackError As Exception = Nothing
            Dim fallbackSheetName As String = ""
            If TryCopyWorksheetContents(app, sourceSheet, targetWorkbook, fallbackSheetName, fallbackError) Then
                Return fallbackSheetName
            End If

            Throw New InvalidOperationException("复制模板工作表失败：" & sourceSheetName & Environment.NewLine &
                                                "已尝试整表复制和内容复制两种方式。" & Environment.NewLine &
                                                "原始错误：" & ex.Message &
                                                If(fallbackError Is Nothing, "", Environment.NewLine & "备用复制错误：" & fallbackError.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds a blank sheet at the end and gives it a unique form of the source name. It pastes the
    ''' source's used range at the same top-left cell through the clipboard, then copies column
    ''' widths, row heights and tab color. It returns True with the new name, or False with the
    ''' exception in failure after deleting the half-built sheet. Both ByRef outputs are reset
    ''' first.
    ''' </summary>
    Private Shared Function TryCopyWorksheetContents(app As Excel.Application, sourceSheet As Excel.Worksheet, targetWorkbook As Excel.Workbook, ByRef copiedSheetName As String, ByRef failure As Exception) As Boolean
        failure = Nothing
        copiedSheetName = ""
        If sourceSheet Is Nothing OrElse targetWorkbook Is Nothing Then Return False

        Dim targetSheet As Excel.Worksheet = Nothing
        Try
            targetSheet = TryCast(targetWorkbook.Worksheets.Add(After:=GetLastSheet(targetWorkbook)), Excel.Worksheet)
            If targetSheet Is Nothing Then
                Throw New InvalidOperationException("未能创建目标工作表。")
            End If

            ' A rename failure is ignored; the sheet keeps Excel's default name and the load
            ' continues.
            Try
                targetSheet.Name = BuildUniqueWorksheetName(targetWorkbook, GetWorksheetName(sourceSheet))
            Catch
            End Try

            Dim usedRange As Excel.Range = sourceSheet.UsedRange
            ' A blank sheet still reports a one-cell used range, so the copy stops once the empty
            ' sheet exists.
            If IsEmptyUsedRange(usedRange) Then
                copiedSheetName = GetWorksheetName(targetSheet)
                Return True
            End If

            ' Pasting at the used range's own row and column keeps cells at the same addresses as
            ' in the source. For example, a used range starting at C5 is pasted starting at C5.
            Dim pasteStart As Excel.Range = TryCast(targetSheet.Cells(usedRange.Row, usedRange.Column), Excel.Range)
            If pasteStart Is Nothing Then
                Throw New InvalidOperationException("未能定位目标粘贴位置。")
            End If

            usedRange.Copy()
            ' A full paste does not bring column widths, so a second paste-special of widths
            ' follows at the same start cell.
            pasteStart.PasteSpecial(XlPasteType.xlPasteAll, XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            pasteStart.PasteSpecial(XlPasteType.xlPasteColumnWidths, XlPasteSpecialOperation.xlPasteSpecialOperationNone)

            Try
                ' Leaves copy mode so the copy marquee does not linger on the source sheet.
                app.CutCopyMode = False
            Catch
            End Try

            ' Row heights are part of neither paste, so they are copied row by row.
            CopyRowHeights(sourceSheet, targetSheet, usedRange)
            CopyTabColor(sourceSheet, targetSheet)

            copiedSheetName = GetWorksheetName(targetSheet)
            Return True
        Catch ex As Exception
            failure = ex
            Try
                If targetSheet IsNot Nothing Then
                    targetSheet.Delete()
                End If
            Catch
            End Try

            Try
                If app IsNot Nothing Then
                    app.CutCopyMode = False
                End If
            Catch
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A null workbook or a failing read counts as unprotected. Any protection problem then
    ''' surfaces when the copy step adds a sheet.
    ''' </summary>
    Private Shared Function IsWorkbookStructureProtected(workbook As Excel.Workbook) As Boolean
        If workbook Is Nothing Then Return False
        Try
            Return workbook.ProtectStructure
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts Sheets rather than Worksheets, so chart sheets are included and new sheets land at
    ''' the very end.
    ''' </summary>
    Private Shared Function GetLastSheet(workbook As Excel.Workbook) As Object
        If workbook Is Nothing Then Throw New ArgumentNullException(NameOf(workbook))
        Return workbook.Sheets(workbook.Sheets.Count)
    End Function

    ''' <summary>
    ''' Returns a fixed fallback label when the sheet is null, its name is blank, or reading the
    ''' name throws.
    ''' </summary>
    Private Shared Function GetWorksheetName(sheet As Excel.Worksheet) As String
        Try
            Dim sheetName As String = If(sheet Is Nothing, "", sheet.Name)
            If Not String.IsNullOrWhiteSpace(sheetName) Then Return sheetName
        Catch
        End Try

        Return "模板工作表"
    End Function

    ''' <summary>
    ''' A multi-cell used range counts as non-empty without checking its values. A single cell is
    ''' empty only if its value is null or converts to an empty string. A read failure counts as
    ''' non-empty, so the caller still attempts the copy.
    ''' </summary>
    Private Shared Function IsEmptyUsedRange(usedRange As Excel.Range) As Boolean
        If usedRange Is Nothing Then Return True

        Try
            If Not usedRange.Cells.CountLarge = 1 Then Return False
            Dim value As Object = usedRange.Value2
            If value Is Nothing Then Return True
            Return String.IsNullOrEmpty(value.ToString())
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the height of every row in the used range to the same row index on the target,
    ''' starting no lower than row 1. A failure on one row is ignored and the next row is still
    ''' tried.
    ''' </summary>
    Private Shared Sub CopyRowHeights(sourceSheet As Excel.Worksheet, targetSheet As Excel.Worksheet, usedRange As Excel.Range)
        If sourceSheet Is Nothing OrElse targetSheet Is Nothing OrElse usedRange Is Nothing Then Exit Sub

        Dim firstRow As Integer = Math.Max(1, usedRange.Row)
        For rowOffset As Integer = 0 To Math.Max(0, usedRange.Rows.Count) - 1
            Try
                Dim rowIndex As Integer = firstRow + rowOffset
                targetSheet.Rows(rowIndex).RowHeight = sourceSheet.Rows(rowIndex).RowHeight
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Tab color copying is best-effort; errors are ignored.
    ''' </summary>
    Private Shared Sub CopyTabColor(sourceSheet As Excel.Worksheet, targetSheet As Excel.Worksheet)
        Try
            targetSheet.Tab.Color = sourceSheet.Tab.Color
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Produces a name of at most 31 characters that no existing worksheet uses, ignoring case.
    ''' Suffixes _2 to _999 are tried, shortening the base so the total still fits; a 31-character
    ''' base with "_2" keeps its first 29 characters. After 999 a time-of-day suffix is used without
    ''' a further existence check. A blank sanitised name becomes a fixed fallback label.
    ''' </summary>
    Private Shared Function BuildUniqueWorksheetName(workbook As Excel.Workbook, preferredName As String) As String
        Dim baseName As String = SanitizeWorksheetName(preferredName)
        If baseName.Length = 0 Then baseName = "模板"
        If baseName.Length > 31 Then baseName = baseName.Substring(0, 31)

        If Not WorksheetNameExists(workbook, baseName) Then Return baseName

        For suffix As Integer = 2 To 999
            Dim suffixText As String = "_" & suffix.ToString()
            Dim prefixLength As Integer = Math.Min(baseName.Length, 31 - suffixText.Length)
            Dim candidate As String = baseName.Substring(0, prefixLength) & suffixText
            If Not WorksheetNameExists(workbook, candidate) Then Return candidate
        Next

        Dim timestamp As String = "_" & DateTime.Now.ToString("HHmmss")
        Dim fallbackPrefixLength As Integer = Math.Min(baseName.Length, 31 - timestamp.Length)
        Return baseName.Substring(0, fallbackPrefixLength) & timestamp
    End Function

    ''' <summary>
    ''' Trims whitespace first, replaces each of : \ / ? * [ ] with an underscore, then trims
    ''' leading and trailing apostrophes. Example: " Q1/Q2 " becomes "Q1_Q2".
    ''' </summary>
    Private Shared Function SanitizeWorksheetName(value As String) As String
        Dim result As String = (If(value, "")).Trim()
        For Each ch As Char In ":\/?*[]"
            result = result.Replace(ch, "_"c)
        Next
        Return result.Trim("'"c)
    End Function

    ''' <summary>
    ''' Only worksheets are compared, so a chart sheet's name does not count as taken. Errors while
    ''' enumerating stop the search and return False.
    ''' </summary>
    Private Shared Function WorksheetNameExists(workbook As Excel.Workbook, worksheetName As String) As Boolean
        If workbook Is Nothing OrElse String.IsNullOrWhiteSpace(worksheetName) Then Return False

        Try
            For Each item As Object In workbook.Sheets
                Dim sheet As Excel.Worksheet = TryCast(item, Excel.Worksheet)
                If sheet IsNot Nothing AndAlso String.Equals(sheet.Name, worksheetName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reads the visible sheets directly from the package and rebuilds each as a new worksheet.
    ''' Progress uses the same 35–90 band as the Excel copy path. An unreadable package, or one with
    ''' no visible sheets, throws.
    ''' </summary>
    Private Shared Sub LoadOpenXmlTemplateIntoWorkbook(templatePath As String, targetWorkbook As Excel.Workbook, loadResult As TemplateLibraryLoadResult, progress As TemplateLibraryProgressHandler)
        Dim sheets As List(Of TemplateLibrarySheetData) = ReadOpenXmlTemplateSheets(templatePath)
        If sheets.Count = 0 Then
            Throw New InvalidOperationException("无法读取模板文件：" & Path.GetFileName(templatePath) & Environment.NewLine &
                                                "Excel 打开失败，且未能从文件中读取到可加载的工作表。")
        End If

        Dim totalSheets As Integer = Math.Max(sheets.Count, 1)
        For index As Integer = 0 To sheets.Count - 1
            Dim sheetData As TemplateLibrarySheetData = sheets(index)
            ReportProgress(progress, "正在重建工作表 " & (index + 1).ToString() & "/" & totalSheets.ToString() & "：" & sheetData.Name, CalculateProgressPercent(35, 90, index, totalSheets))
            Dim loadedSheetName As String = CreateWorksheetFromOpenXmlSheet(targetWorkbook, sheetData)
            loadResult.LoadedWorksheetNames.Add(loadedSheetName)
            ReportProgress(progress, "已重建工作表 " & (index + 1).ToString() & "/" & totalSheets.ToString() & "：" & loadedSheetName, CalculateProgressPercent(35, 90, index + 1, totalSheets))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds one sheet from parsed data. It sets a unique name, applies column widths of at
    ''' least 0.1, writes each non-empty text value at its 1-based position, and makes the first row
    ''' bold. Cells receive only the text read from the file, with no template formatting. A failing
    ''' width or value is skipped individually.
    ''' </summary>
    Private Shared Function CreateWorksheetFromOpenXmlSheet(targetWorkbook As Excel.Workbook, sheetData As TemplateLibrarySheetData) As String
        Dim targetSheet As Excel.Worksheet = TryCast(targetWorkbook.Worksheets.Add(After:=GetLastSheet(targetWorkbook)), Excel.Worksheet)
        If targetSheet Is Nothing Then
            Throw New InvalidOperationException("未能创建目标工作表。")
        End If

        targetSheet.Name = BuildUniqueWorksheetName(targetWorkbook, sheetData.Name)

        If sheetData.ColumnWidths IsNot Nothing Then
            For Each widthPair As KeyValuePair(Of Integer, Double) In sheetData.ColumnWidths
                Try
                    targetSheet.Columns(widthPair.Key).ColumnWidth = Math.Max(0.1, widthPair.Value)
                Catch
                End Try
            Next
        End If

        Dim rows As List(Of List(Of String)) = If(sheetData.Rows, New List(Of List(Of String))())
        For rowIndex As Integer = 0 To rows.Count - 1
            Dim rowValues As List(Of String) = If(rows(rowIndex), New List(Of String)())
            For columnIndex As Integer = 0 To rowValues.Count - 1
                Dim value As String = If(rowValues(columnIndex), "")
                If value.Length = 0 Then Continue For

                Try
                    targetSheet.Cells(rowIndex + 1, columnIndex + 1).Value2 = value
                Catch
                End Try
            Next
        Next

        Try
            targetSheet.Rows(1).Font.Bold = True
        Catch
        End Try

        Return GetWorksheetName(targetSheet)
    End Function

    ''' <summary>
    ''' Opens the file while allowing others to read and write it, so a template open elsewhere can
    ''' still be read. It then resolves the visible sheet parts and parses each one. Sheets whose
    ''' part is missing from the archive are skipped. Any exception clears the list, so callers get
    ''' every readable sheet or none.
    ''' </summary>
    Private Shared Function ReadOpenXmlTemplateSheets(filePath As String) As List(Of TemplateLibrarySheetData)
        Dim result As New List(Of TemplateLibrarySheetData)()
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Return result

        Try
            Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read)
                    Dim sheetReferences As List(Of TemplateLibraryWorksheetReference) = LoadOpenXmlWorksheetReferences(archive)
                    For Each sheetReference As TemplateLibraryWorksheetReference In sheetReferences
                        Dim entry As ZipArchiveEntry = archive.GetEntry(sheetReference.Path)
                        If entry Is Nothing Then Continue For

                        Dim sheetData As TemplateLibrarySheetData = ReadOpenXmlSheetData(entry)
                        sheetData.Name = sheetReference.Name
                        result.Add(sheetData)
                    Next
                End Using
            End Using
        Catch
            result.Clear()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Finds visible sheets in workbook.xml in document order and resolves each relationship id
    ''' through workbook.xml.rels to a part path. Example: Target "worksheets/sheet1.xml" becomes
    ''' "xl/worksheets/sheet1.xml", and "/xl/worksheets/sheet1.xml" becomes the same path. Sheets
    ''' with no matching relationship or an empty target are skipped. Relationship ids are matched
    ''' ignoring case.
    ''' </summary>
    Private Shared Function LoadOpenXmlWorksheetReferences(archive As ZipArchive) As List(Of TemplateLibraryWorksheetReference)
        Dim result As New List(Of TemplateLibraryWorksheetReference)()
        If archive Is Nothing Then Return result

        Dim workbookEntry As ZipArchiveEntry = archive.GetEntry("xl/workbook.xml")
        Dim workbookRelsEntry As ZipArchiveEntry = archive.GetEntry("xl/_rels/workbook.xml.rels")
        If workbookEntry Is Nothing OrElse workbookRelsEntry Is Nothing Then Return result

        Dim workbookDocument As XDocument
        Using stream As Stream = workbookEntry.Open()
            workbookDocument = XDocument.Load(stream)
        End Using

        Dim relationshipsDocument As XDocument
        Using stream As Stream = workbookRelsEntry.Open()
            relationshipsDocument = XDocument.Load(stream)
        End Using

        Dim namespaceMain As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim namespaceRelationships As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        ' The relationships namespace is taken from the rels root element rather than a literal,
        ' so lookups match whatever namespace that file declares.
        Dim namespacePackageRelationships As XNamespace = relationshipsDocument.Root.Name.Namespace

        For Each sheetElement As XElement In workbookDocument.Descendants(namespaceMain + "sheet")
            Dim visibility As XAttribute = sheetElement.Attribute("state")
            Dim visibilityText As String = If(visibility Is Nothing, "", visibility.Value)
            If String.Equals(visibilityText, "hidden", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(visibilityText, "veryHidden", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim relationId As String = SafeAttributeValue(sheetElement, namespaceRelationships + "id")

            Dim relationship As XElement = relationshipsDocument.Descendants(namespacePackageRelationships + "Relationship").FirstOrDefault(Function(item) String.Equals(SafeAttributeValue(item, "Id"), relationId, StringComparison.OrdinalIgnoreCase))
            If relationship Is Nothing Then Continue For

            Dim target As String = SafeAttributeValue(relationship, "Target")
            If target.Length = 0 Then Continue For

            Dim fullPath As String
            If target.StartsWith("/", StringComparison.Ordinal) Then
                fullPath = target.TrimStart("/"c)
            Else
                fullPath = "xl/" & target.TrimStart("/"c)
            End If

            result.Add(New TemplateLibraryWorksheetReference With {
                .Name = SafeAttributeValue(sheetElement, "name"),
                .Path = fullPath
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Parses one sheet part into a dense text grid plus column widths, expanding each col range to
    ''' every column it covers. Shared-string cells (t="s") take the indexed string when the index
    ''' is in range; otherwise the raw index text stays. The grid spans rows 1..maxRow and columns
    ''' 1..maxColumn. A sheet whose only cell is C3 therefore yields three rows of three values,
    ''' with only the last one non-empty.
    ''' </summary>
    Private Shared Function ReadOpenXmlSheetData(entry As ZipArchiveEntry) As TemplateLibrarySheetData
        Dim result As New TemplateLibrarySheetData()
        Dim sheetDocument As XDocument
        Using stream As Stream = entry.Open()
            sheetDocument = XDocument.Load(stream)
        End Using

        Dim namespaceMain As XNamespace = sheetDocument.Root.Name.Namespace
        Dim maxRow As Integer = 0
        Dim maxColumn As Integer = 0
        Dim cellMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Shared strings are loaded from the archive that this sheet entry belongs to.
        Dim sharedStrings As List(Of String) = LoadOpenXmlSharedStrings(entry.Archive)

        Dim columnsElement As XElement = sheetDocument.Descendants(namespaceMain + "cols").FirstOrDefault()
        If columnsElement IsNot Nothing Then
            For Each columnElement As XElement In columnsElement.Elements(namespaceMain + "col")
                Dim minColumn As Integer = ParsePositiveInt(SafeAttributeValue(columnElement, "min"))
                Dim maxColumnIndex As Integer = ParsePositiveInt(SafeAttributeValue(columnElement, "max"))
                Dim width As Double = ParsePositiveDouble(SafeAttributeValue(columnElement, "width"))

                If minColumn <= 0 OrElse maxColumnIndex <= 0 OrElse width <= 0 Then Continue For
                For columnNumber As Integer = minColumn To maxColumnIndex
                    result.ColumnWidths(columnNumber) = width
                Next
            Next
        End If

        Dim sheetDataElement As XElement = sheetDocument.Descendants(namespaceMain + "sheetData").FirstOrDefault()
        If sheetDataElement IsNot Nothing Then
            For Each rowElement As XElement In sheetDataElement.Elements(namespaceMain + "row")
                For Each cellElement As XElement In rowElement.Elements(namespaceMain + "c")
                    Dim address As String = SafeAttributeValue(cellElement, "r")
                    If String.IsNullOrWhiteSpace(address) Then Continue For

                    Dim coordinate As TemplateLibraryCellCoordinate = ParseCellAddress(address)
                    If coordinate.Row <= 0 OrElse coordinate.Col <= 0 Then Continue For

                    maxRow = Math.Max(maxRow, coordinate.Row)
                    maxColumn = Math.Max(maxColumn, coordinate.Col)
                    Dim cellValue As String = ReadOpenXmlCellValue(cellElement, namespaceMain)
                    Dim sharedIndex As Integer
                    If String.Equals(SafeAttributeValue(cellElement, "t"), "s", StringComparison.Ordinal) AndAlso Integer.TryParse(cellValue, NumberStyles.Integer, CultureInfo.InvariantCulture, sharedIndex) AndAlso sharedIndex >= 0 AndAlso sharedIndex < sharedStrings.Count Then
                        cellValue = sharedStrings(sharedIndex)
                    End If
                    cellMap(address) = cellValue
                Next
            Next
        End If

        ' Addresses are rebuilt from numbers and looked up case-insensitively, so "c3" in the file
        ' matches the generated "C3".
        For rowNumber As Integer = 1 To maxRow
            Dim values As New List(Of String)()
            For columnNumber As Integer = 1 To maxColumn
                Dim address As String = BuildCellAddress(rowNumber, columnNumber)
                values.Add(If(cellMap.ContainsKey(address), cellMap(address), ""))
            Next
            result.Rows.Add(values)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Inline strings join the text of all their runs. Otherwise the raw v text is returned: an
    ''' index for shared-string cells, resolved by the caller, or the unformatted stored value for
    ''' numbers. A missing v element gives an empty string.
    ''' </summary>
    Private Shared Function ReadOpenXmlCellValue(cellElement As XElement, ns As XNamespace) As String
        If cellElement Is Nothing Then Return ""

        Dim inlineString As XElement = cellElement.Element(ns + "is")
        If inlineString IsNot Nothing Then
            Return String.Concat(inlineString.Descendants(ns + "t").Select(Function(item) item.Value))
        End If

        Dim valueElement As XElement = cellElement.Element(ns + "v")
        If valueElement Is Nothing Then Return ""
        Return valueElement.Value
    End Function

    ''' <summary>
    ''' Returns shared strings in si order, so each list position equals the index that cells refer
    ''' to. Each entry joins its t runs but leaves out phonetic rPh text. A package without this
    ''' part yields an empty list.
    ''' </summary>
    Private Shared Function LoadOpenXmlSharedStrings(archive As ZipArchive) As List(Of String)
        Dim result As New List(Of String)()
        If archive Is Nothing Then Return result
        Dim sharedEntry As ZipArchiveEntry = archive.GetEntry("xl/sharedStrings.xml")
        If sharedEntry Is Nothing Then Return result

        Dim sharedDocument As XDocument
        Using stream As Stream = sharedEntry.Open()
            sharedDocument = XDocument.Load(stream)
        End Using

        Dim ns As XNamespace = sharedDocument.Root.Name.Namespace
        For Each item As XElement In sharedDocument.Root.Elements(ns + "si")
            result.Add(String.Concat(item.Descendants(ns + "t").Where(Function(t) t.Parent IsNot Nothing AndAlso t.Parent.Name <> ns + "rPh").Select(Function(t) t.Value)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' A .csv file gets its own file name as its single sheet name. Other formats that are not Open
    ''' XML return an empty list, as does any read failure. Open XML files list the workbook.xml
    ''' sheet names in order, skipping hidden, very hidden and blank names.
    ''' </summary>
    Private Shared Function ReadVisibleWorksheetNames(filePath As String) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Return result

        Dim extension As String = Path.GetExtension(filePath)
        If String.Equals(extension, ".csv", StringComparison.OrdinalIgnoreCase) Then
            result.Add(Path.GetFileNameWithoutExtension(filePath))
            Return result
        End If

        If Not IsOpenXmlWorkbookExtension(extension) Then Return result

        Try
            Using fileStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using archive As New ZipArchive(fileStream, ZipArchiveMode.Read)
                    Dim workbookEntry As ZipArchiveEntry = archive.GetEntry("xl/workbook.xml")
                    If workbookEntry Is Nothing Then Return result

                    Using stream As Stream = workbookEntry.Open()
                        Dim workbookDocument As XDocument = XDocument.Load(stream)
                        Dim namespaceMain As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
                        For Each sheetElement As XElement In workbookDocument.Descendants(namespaceMain + "sheet")
                            Dim visibility As XAttribute = sheetElement.Attribute("state")
                            Dim visibilityText As String = If(visibility Is Nothing, "", visibility.Value)
                            If String.Equals(visibilityText, "hidden", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(visibilityText, "veryHidden", StringComparison.OrdinalIgnoreCase) Then
                                Continue For
                            End If

                            Dim nameAttribute As XAttribute = sheetElement.Attribute("name")
                            If nameAttribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nameAttribute.Value) Then
                                result.Add(nameAttribute.Value)
                            End If
                        Next
                    End Using
                End Using
            End Using
        Catch
            result.Clear()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' These zip-based formats can be read without Excel; .xlsb is not among them.
    ''' </summary>
    Private Shared Function IsOpenXmlWorkbookExtension(extension As String) As Boolean
        Return String.Equals(extension, ".xlsx", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".xlsm", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".xltx", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".xltm", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Parses with invariant culture and clamps negatives to 0. Unparsable text also gives 0, which
    ''' callers treat as invalid.
    ''' </summary>
    Private Shared Function ParsePositiveInt(value As String) As Integer
        Dim parsedValue As Integer = 0
        If Integer.TryParse(If(value, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return Math.Max(0, parsedValue)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same as ParsePositiveInt but for doubles, accepting decimals and exponents in invariant
    ''' form. "8.43" gives 8.43 and "-1" gives 0.
    ''' </summary>
    Private Shared Function ParsePositiveDouble(value As String) As Double
        Dim parsedValue As Double = 0
        If Double.TryParse(If(value, ""), NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
            Return Math.Max(0, parsedValue)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Splits an A1-style address at the first digit: the leading non-digits become the column and
    ''' the rest becomes the row. Example: "AB12" gives row 12, column 28. Unparsable row text
    ''' leaves the row at 0, which callers reject.
    ''' </summary>
    Private Shared Function ParseCellAddress(address As String) As TemplateLibraryCellCoordinate
        Dim columnLetters As String = New String(If(address, "").TakeWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim rowText As String = New String(If(address, "").SkipWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim rowNumber As Integer = 0
        Integer.TryParse(rowText, NumberStyles.Integer, CultureInfo.InvariantCulture, rowNumber)
        Return New TemplateLibraryCellCoordinate With {
            .Row = rowNumber,
            .Col = ColumnLettersToNumber(columnLetters)
        }
    End Function

    Private Shared Function BuildCellAddress(rowNumber As Integer, columnNumber As Integer) As String
        Return NumberToColumnLetters(columnNumber) & rowNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads the letters as base 26 with A=1 and no zero digit, ignoring non-letters after
    ''' upper-casing. Example: "AB" gives 1*26+2 = 28, and "Z" gives 26.
    ''' </summary>
    Private Shared Function ColumnLettersToNumber(letters As String) As Integer
        Dim result As Integer = 0
        Dim text As String = If(letters, "").ToUpperInvariant()
        For Each ch As Char In text
            If ch >= "A"c AndAlso ch <= "Z"c Then
                result = result * 26 + (AscW(ch) - AscW("A"c) + 1)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reverses ColumnLettersToNumber; subtracting one before the modulo makes up for the missing
    ''' zero digit. Example: 28 gives remainder 1 ("B"), then (28-1)\26 = 1 gives "A", so the result
    ''' is "AB". Zero or a negative number gives an empty string.
    ''' </summary>
    Private Shared Function NumberToColumnLetters(columnNumber As Integer) As String
        Dim current As Integer = columnNumber
        Dim result As String = ""
        Do While current > 0
            Dim remainder As Integer = (current - 1) Mod 26
            result = ChrW(65 + remainder) & result
            current = (current - remainder) \ 26
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Returns the trimmed attribute value, or an empty string when the element or attribute is
    ''' missing. This overload matches attributes without a namespace. The XName overload handles
    ''' namespaced ones such as the relationship id.
    ''' </summary>
    Private Shared Function SafeAttributeValue(element As XElement, attributeName As String) As String
        If element Is Nothing Then Return ""
        Dim attribute As XAttribute = element.Attribute(attributeName)
        If attribute Is Nothing Then Return ""
        Return If(attribute.Value, "").Trim()
    End Function

    Private Shared Function SafeAttributeValue(element As XElement, attributeName As XName) As String
        If element Is Nothing Then Return ""
        Dim attribute As XAttribute = element.Attribute(attributeName)
        If attribute Is Nothing Then Return ""
        Return If(attribute.Value, "").Trim()
    End Function

    ''' <summary>
    ''' Trims the name, substitutes a fixed fallback when it is empty, and replaces every character
    ''' the OS forbids in file names with an underscore.
    ''' </summary>
    Private Shared Function MakeSafeFileName(value As String) As String
        Dim result As String = (If(value, "")).Trim()
        If result.Length = 0 Then result = TextFromCodes(27169, 26495)

        For Each ch As Char In Path.GetInvalidFileNameChars()
            result = result.Replace(ch, "_"c)
        Next
        Return result
    End Function

    ''' <summary>
    ''' FileMode.CreateNew throws if the target exists, so this never overwrites, and callers pick a
    ''' free path first. The source is opened allowing others to read and write it, so a file open
    ''' in another program can still be copied.
    ''' </summary>
    Private Shared Sub CopyTemplateFile(sourcePath As String, targetPath As String)
        Using sourceStream As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using targetStream As New FileStream(targetPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                sourceStream.CopyTo(targetStream)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the path unchanged if it is free. Otherwise it inserts _2 through _999 before the
    ''' extension, for example turning "Budget.xlsx" into "Budget_2.xlsx". Past 999 a timestamp
    ''' suffix is used without a further existence check.
    ''' </summary>
    Private Shared Function GetUniqueFilePath(filePath As String) As String
        If Not File.Exists(filePath) Then Return filePath

        Dim directoryPath As String = Path.GetDirectoryName(filePath)
        Dim fileNameWithoutExtension As String = Path.GetFileNameWithoutExtension(filePath)
        Dim extension As String = Path.GetExtension(filePath)

        For index As Integer = 2 To 999
            Dim candidate As String = Path.Combine(directoryPath, fileNameWithoutExtension & "_" & index.ToString() & extension)
            If Not File.Exists(candidate) Then Return candidate
        Next

        Return Path.Combine(directoryPath, fileNameWithoutExtension & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & extension)
    End Function

    ''' <summary>
    ''' Converts each integer to one UTF-16 character with ChrW, in order.
    ''' </summary>
    Private Shared Function TextFromCodes(ParamArray codes() As Integer) As String
        Dim chars(codes.Length - 1) As Char
        For index As Integer = 0 To codes.Length - 1
            chars(index) = ChrW(codes(index))
        Next
        Return New String(chars)
    End Function
End Class
End Namespace
