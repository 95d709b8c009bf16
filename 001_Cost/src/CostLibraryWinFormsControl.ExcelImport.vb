' Builds a downloadable Excel import template and reads a workbook's first worksheet into a grid
' of strings. The template handler drives the shared `_excelApp` instance to write an instructions
' sheet and a sample sheet, then saves the workbook as .xlsx. `ReadTableFromExcelFile` copies the
' source file to a temp path and sniffs its leading bytes. ZIP-based workbooks are parsed directly
' from their XML parts through `LoadSharedStrings` and `ResolveFirstWorksheetPath`. Legacy
' compound files go through OleDb, which asks Excel for the first sheet's name. Both readers
' return rows of cell text with the sheet's own first row included.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CostLibraryWinFormsControl
    Inherits UserControl

#Region "下载模板"

    ''' <summary>
    ''' Writes the template through Excel automation, so it needs a live `_excelApp`. Inner failures
    ''' close the unsaved workbook and rethrow to the outer Catch, which reports them in a message
    ''' box.
    ''' </summary>
    Private Sub BtnDownloadTemplate_Click(sender As Object, e As EventArgs)
        ' Ignores clicks while another toolbar operation holds the busy flag, so two long
        ' operations cannot share the Excel instance at once.
        If _toolbarBusy Then Return
        Try
            ' 弹出另存为对话框
            Dim dlg As New SaveFileDialog()
            dlg.Filter = "Excel 文件|*.xlsx"
            dlg.Title = "保存导入模板"
            dlg.FileName = "知识库导入模板.xlsx"

            ' The user is asked for a path before Excel availability is checked, so cancelling
            ' never touches Excel.
            If dlg.ShowDialog() <> DialogResult.OK Then Return

            If _excelApp Is Nothing Then
                MessageBox.Show("Excel 应用程序不可用。", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Dim savePath As String = dlg.FileName
            Dim workbook As Excel.Workbook = Nothing
            ' Defaults to True so the Finally block has a value to restore even if reading
            ' ScreenUpdating throws.
            Dim originalScreenUpdating = True

            SetToolbarBusy(True)
            ShowLoading("正在创建导入模板...", 10)
            Application.DoEvents()

            Try
                ' Screen updating is turned off for the many cell writes, and the Finally block
                ' puts back whatever value Excel had before.
                originalScreenUpdating = _excelApp.ScreenUpdating
                _excelApp.ScreenUpdating = False

                ' 创建新工作簿
                workbook = _excelApp.Workbooks.Add()
                ' A fresh workbook's first sheet becomes the instructions page; the sample sheet
                ' is inserted after it.
                Dim ws As Excel.Worksheet = DirectCast(workbook.Worksheets(1), Excel.Worksheet)
                ws.Name = "导入说明"

                ShowLoading("正在写入模板说明...", 30)
                Application.DoEvents()

                ' === 第一个工作表：使用说明 ===
                Dim instructions As String(,) = {
            {"知识库导入模板 - 使用说明", ""},
            {"", ""},
            {"一、文件格式要求", ""},
            {"  1. 支持 .xlsx、.xlsm、.xls 格式", ""},
            {"  2. 数据从第一个工作表读取", ""},
            {"  3. 请确保表格中无合并单元格", ""},
            {"", ""},
            {"二、表头行规则", ""},
            {"  1. 表头行的第一列应为""清单编码""（推荐）", ""},
            {"  2. 若无""清单编码""，系统会自动识别第一个非 * 开头的行作为表头", ""},
            {"  3. 表头中的空列会自动命名为""列1""、""列2""等", ""},
            {"", ""},
            {"三、层级树节点规则（关键）", ""},
            {"  1. 在第一列（A列）用星号 * 标记树节点", ""},
            {"  2. 星号数量 = 节点层级：", ""},
            {"     * 节点名称        -> 第1级节点（根节点）", ""},
            {"     ** 节点名称       -> 第2级节点（子节点）", ""},
            {"     *** 节点名称      -> 第3级节点（孙节点）", ""},
            {"  3. 支持半角 * 和全角＊，效果相同", ""},
            {"  4. 星号后面的文字即为节点名称", ""},
            {"  5. 节点行下方的普通数据行自动归属于该节点", ""},
            {"", ""},
            {"四、数据行规则", ""},
            {"  1. 第一列不以 * 开头的行视为数据行", ""},
            {"  2. 数据行自动归属于其上方最近的节点", ""},
            {"  3. 空行（第一列为空）会被自动跳过", ""},
            {"  4. 数据列数以表头列数为准", ""},
            {"", ""},
            {"五、注意事项", ""},
            {"  1. 导入前请确保数据格式正确，避免合并单元格", ""},
            {"  2. 多次导入会追加数据，不会覆盖已有数据", ""},
            {"  3. 导入后建议点击""保存""按钮持久化数据", ""},
            {"  4. 请参考第二个工作表""示例数据""了解具体格式", ""}
        }

                ' Only the first column of each instruction pair is written, one text line per row
                ' in column A, so array index i lands in row i + 1.
                For i As Integer = 0 To instructions.GetUpperBound(0)
                    ws.Cells(i + 1, 1).Value2 = instructions(i, 0)
                Next

                ' 标题样式
                ws.Cells(1, 1).Font.Size = 16
                ws.Cells(1, 1).Font.Bold = True
                ws.Cells(1, 1).Font.Name = "微软雅黑"

                ' 小标题加粗
                For Each r In {3, 8, 13, 23, 29}
                    ' These rows are the section headings: array indexes 2, 7, 12, 22 and 28 plus
                    ' one. Inserting or removing instruction lines shifts the headings and
                    ' requires updating this list.
                    ws.Cells(r, 1).Font.Bold = True
                    ws.Cells(r, 1).Font.Size = 12
                Next

                ' 设置字体为 微软雅黑
                ws.Range("A:A").Font.Name = "微软雅黑"
                ' 设置列宽
                ws.Range("A:A").ColumnWidth = 80
                ' 不自动换行
                ws.Range("A:A").WrapText = False

                ' === 第二个工作表：示例数据 ===
                ShowLoading("正在写入示例数据...", 62)
                Application.DoEvents()

                ' Adding with After:=ws keeps the instructions as the first sheet, which is the
                ' one the importer reads.
                Dim ws2 As Excel.Worksheet = DirectCast(workbook.Worksheets.Add(After:=ws), Excel.Worksheet)
                ws2.Name = "示例数据"

                Dim sampleData As String(,) = {
            {"*给排水", "", "", "", "", ""},
            {"清单编码", "项目名称", "单位", "工程量", "综合单价", "合价"},
            {"**室内给水", "", "", "", "", ""},
            {"030801001", "DN20 PPR给水管", "m", "120", "35.50", "4260.00"},
            {"030801002", "DN25 PPR给水管", "m", "85", "42.00", "3570.00"},
            {"030801003", "DN20 球阀", "个", "15", "18.00", "270.00"},
            {"**室内排水", "", "", "", "", ""},
            {"030802001", "DN100 PVC排水管", "m", "95", "55.00", "5225.00"},
            {"030802002", "DN50 PVC排水管", "m", "60", "32.00", "1920.00"},
            {"***排水附件", "", "", "", "", ""},
            {"030802003", "DN100 P型存水弯", "个", "8", "45.00", "360.00"},
            {"030802004", "DN50 地漏", "个", "12", "25.00", "300.00"},
            {"*电气工程", "", "", "", "", ""},
            {"清单编码", "项目名称", "单位", "工程量", "综合单价", "合价"},
            {"**照明系统", "", "", "", "", ""},
            {"040101001", "BV-2.5mm2 电线", "m", "500", "8.50", "4250.00"},
            {"040101002", "86型单联开关", "个", "30", "12.00", "360.00"}
        }

                ' Every cell is written, including empty strings, so node rows such as "*给排水"
                ' occupy column A and leave B to F blank.
                For i As Integer = 0 To sampleData.GetUpperBound(0)
                    For j As Integer = 0 To sampleData.GetUpperBound(1)
                        ws2.Cells(i + 1, j + 1).Value2 = sampleData(i, j)
                    Next
                Next

                ws2.Range("A:F").Font.Name = "微软雅黑"
                ws2.Range("A:F").Font.Size = 10

                ' 设置列宽
                ws2.Columns("A").ColumnWidth = 20
                ' Widths are in Excel character units; column B is widest because it holds item
                ' names.
                ws2.Columns("B").ColumnWidth = 25
                ws2.Columns("C").ColumnWidth = 8
                ws2.Columns("D").ColumnWidth = 12
                ws2.Columns("E").ColumnWidth = 12
                ws2.Columns("F").ColumnWidth = 12

                ' 激活第一个工作表
                ws.Activate()

                ' Activating the instructions sheet first makes the saved file open on that page.
                ShowLoading("正在保存导入模板...", 88)
                Application.DoEvents()

                ' 保存文件
                workbook.SaveAs(savePath, Excel.XlFileFormat.xlOpenXMLWorkbook)
                ' The format matches the .xlsx filter of the save dialog, and Close(False)
                ' discards any prompt.
                workbook.Close(False)
                ' Clearing the reference stops the Catch block from closing an already closed
                ' workbook if the code below throws.
                workbook = Nothing

                HideLoading()
                SetToolbarBusy(False)

                MessageBox.Show("模板已保存到：" & vbCrLf & savePath, "下载模板", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                ' A close failure is swallowed so the original exception is the one rethrown.
                Try
                    If workbook IsNot Nothing Then
                        workbook.Close(False)
                    End If
                Catch exCloseDownload As Exception
                End Try
                Throw
            Finally
                Try
                    ' Restoring can fail if Excel has gone away; that error is ignored so cleanup
                    ' still hides the loading overlay.
                    _excelApp.ScreenUpdating = originalScreenUpdating
                Catch
                End Try
                HideLoading()
                SetToolbarBusy(False)
            End Try
        Catch ex As Exception
            ' Catches both the rethrown automation errors and failures from the dialog or earlier
            ' setup.
            MessageBox.Show("生成模板失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Excel 读取"

    ''' <summary>
    ''' Returns the first worksheet as rows of strings. The work is done on a temp copy so a file
    ''' held open by another program can still be read, and so the copy keeps the original extension
    ''' that the OleDb path inspects.
    ''' </summary>
    Private Function ReadTableFromExcelFile(filePath As String) As List(Of List(Of String))
        Dim tempPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & Path.GetExtension(filePath))
        Try
            ' A plain copy can fail on a file locked for writing; the fallback opens it with
            ' FileShare.ReadWrite and streams the bytes instead.
            File.Copy(filePath, tempPath, True)
        Catch
            Using src As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using dst As New FileStream(tempPath, FileMode.Create, FileAccess.Write)
                    src.CopyTo(dst)
                End Using
            End Using
        End Try
        Try
            ' On files shorter than four bytes the unread slots stay zero, so neither signature
            ' matches and the format error is raised.
            Dim header(3) As Byte
            Using fs As New FileStream(tempPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                fs.Read(header, 0, header.Length)
            End Using
            ' The two-byte signature selects the ZIP package parser, and the four-byte signature
            ' selects the OleDb reader; detection ignores the file extension.
            If header(0) = &H50 AndAlso header(1) = &H4B Then
                Return ReadTableFromOpenXml(tempPath)
            ElseIf header(0) = &HD0 AndAlso header(1) = &HCF AndAlso header(2) = &H11 AndAlso header(3) = &HE0 Then
                Return ReadTableFromOleDb(tempPath)
            Else
                Throw New Exception("不支持的 Excel 文件格式：无法识别文件头。")
            End If
        Finally
            Try
                ' The temp copy is removed whatever happened, and a delete failure never replaces
                ' the result or the original error.
                If File.Exists(tempPath) Then File.Delete(tempPath)
            Catch
            End Try
        End Try
    End Function

    Private Function ReadTableFromOleDb(filePath As String) As List(Of List(Of String))
        ' HDR=NO keeps the sheet's first row as data, so this path returns the header row like the
        ' XML path does. The .xls extension picks the older Excel property string.
        Dim extProp As String = If(Path.GetExtension(filePath).ToLowerInvariant() = ".xls", "Excel 8.0;HDR=NO;IMEX=1", "Excel 12.0 Xml;HDR=NO;IMEX=1")
        Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath & ";Extended Properties='" & extProp & "';"
        Try
            ' The schema table is sorted by name, so the workbook's own sheet order decides
            ' which worksheet is first.
            Dim firstSheet As String = GetFirstWorksheetName(filePath)
            Using conn As New OleDbConnection(connStr)
                conn.Open()
                Dim dtSchema = conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
                ' A workbook with no tables yields an empty grid rather than an error.
                If dtSchema Is Nothing OrElse dtSchema.Rows.Count = 0 Then Return New List(Of List(Of String))
                Dim sheetName As String = Nothing
                For Each schemaRow As DataRow In dtSchema.Rows
                    Dim tableName As String = schemaRow("TABLE_NAME").ToString()
                    ' Table names with spaces come back quoted with doubled apostrophes, e.g.
                    ' "'Q1''s$'" becomes "Q1's$" for comparison, while the original quoted form is
                    ' kept for the query.
                    Dim bareName As String = tableName.Trim("'"c).Replace("''", "'")
                    ' Worksheet tables end in "$"; named ranges do not.
                    If Not bareName.EndsWith("$", StringComparison.Ordinal) Then Continue For
                    ' The first worksheet-like table seen is the fallback when Excel could not
                    ' supply a name or no table matches it.
                    If sheetName Is Nothing Then sheetName = tableName
                    ' The match is case-insensitive against the sheet name plus "$"; the loop
                    ' stops at the first hit.
                    If firstSheet IsNot Nothing AndAlso String.Equals(bareName, firstSheet & "$", StringComparison.OrdinalIgnoreCase) Then
                        sheetName = tableName
                        Exit For
                    End If
                Next
                ' When no table name ends in "$", the first schema row is queried instead.
                If sheetName Is Nothing Then sheetName = dtSchema.Rows(0)("TABLE_NAME").ToString()
                Using cmd As New OleDbCommand("SELECT * FROM [" & sheetName & "]", conn)
                    Using reader As OleDbDataReader = cmd.ExecuteReader()
                        Dim table As New List(Of List(Of String))
                        While reader.Read()
                            Dim row As New List(Of String)
                            For i As Integer = 0 To reader.FieldCount - 1
                                ' Empty cells come back as DBNull, whose text is an empty string;
                                ' the null check covers a Nothing value.
                                row.Add(If(reader.GetValue(i)?.ToString(), ""))
                            Next
                            table.Add(row)
                        End While
                        Return table
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Every failure, including a missing provider, a bad file or the query itself, is
            ' wrapped with the driver hint and the underlying message.
            Throw New Exception("读取 .xls 失败：可能未安装 Microsoft Access Database Engine(ACE) 驱动。建议安装后重试，或将文件另存为 .xlsx。" & vbCrLf & ex.Message)
        End Try
    End Function

    Private Function GetFirstWorksheetName(filePath As String) As String
        ' Without Excel the result is Nothing, and the OleDb reader falls back to schema order.
        If _excelApp Is Nothing Then Return Nothing
        Dim wb As Excel.Workbook = Nothing
        Try
            ' Opens read-only, without updating links and without adding the file to the recent
            ' list, since only the tab order is needed.
            wb = _excelApp.Workbooks.Open(filePath, UpdateLinks:=0, ReadOnly:=True, AddToMru:=False)
            Return DirectCast(wb.Worksheets(1), Excel.Worksheet).Name
        Catch
            ' Any open failure is treated as "name unknown" rather than aborting the read.
            Return Nothing
        Finally
            Try
                If wb IsNot Nothing Then wb.Close(False)
            Catch
            End Try
        End Try
    End Function

    ''' <summary> 解析 OOXML(.xlsx 等) 首表，只读 sheetData；合并单元格只保留左上，其余为空 </summary>
    Private Function ReadTableFromOpenXml(filePath As String) As List(Of List(Of String))
        ' Produces a rectangular grid sized by the largest row and column seen. If the parsed
        ' cells reach at most row 2 and column 3, the result is 2 rows of 3 strings, and positions
        ' with no cell element become empty strings.
        Using archive As ZipArchive = ZipFile.OpenRead(filePath)
            ' Shared strings are loaded first because cells of type "s" store only an index into
            ' this list.
            Dim sharedStrings As List(Of String) = LoadSharedStrings(archive)
            Dim sheetPath As String = ResolveFirstWorksheetPath(archive)
            If String.IsNullOrWhiteSpace(sheetPath) Then Throw New Exception("未找到工作表(sheet)内容。")
            Dim sheetEntry As ZipArchiveEntry = archive.GetEntry(sheetPath)
            If sheetEntry Is Nothing Then Throw New Exception("未找到工作表文件：" & sheetPath)
            ' Keys are the cells' own address strings. The lookup below only finds a cell when the
            ' rebuilt address equals the stored text under case-insensitive comparison.
            Dim cellMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim maxRow As Integer = 0, maxCol As Integer = 0
            Dim doc As XDocument
            Using s As Stream = sheetEntry.Open()
                doc = XDocument.Load(s)
            End Using
            ' The namespace is taken from the root so element lookups match whatever namespace the
            ' sheet part declares.
            Dim ns As XNamespace = doc.Root.Name.Namespace
            Dim sheetData As XElement = doc.Descendants(ns + "sheetData").FirstOrDefault()
            ' A sheet part without sheetData gives an empty grid.
            If sheetData Is Nothing Then Return New List(Of List(Of String))
            For Each rowEl As XElement In sheetData.Elements(ns + "row")
                For Each cEl As XElement In rowEl.Elements(ns + "c")
                    Dim addressAttr As XAttribute = cEl.Attribute("r")
                    ' Cells without an address are skipped because there is no position to place
                    ' them.
                    If addressAttr Is Nothing Then Continue For
                    Dim address As String = addressAttr.Value
                    Dim rc As CellRc = ParseCellAddress(address)
                    ' Bounds are tracked across every cell, including cells that end up with empty
                    ' text, so trailing blank-but-present cells still widen the grid.
                    If rc.Row > maxRow Then maxRow = rc.Row
                    If rc.Col > maxCol Then maxCol = rc.Col
                    Dim t As String = If(cEl.Attribute("t")?.Value, "")
                    Dim vEl As XElement = cEl.Element(ns + "v")
                    Dim isEl As XElement = cEl.Element(ns + "is")
                    Dim text As String = ""
                    ' Inline strings take the first text node only; other values use the v
                    ' element.
                    If isEl IsNot Nothing Then
                        Dim tEl As XElement = isEl.Descendants(ns + "t").FirstOrDefault()
                        text = If(tEl?.Value, "")
                    ElseIf vEl IsNot Nothing Then
                        Dim rawVal As String = vEl.Value
                        If String.Equals(t, "s", StringComparison.OrdinalIgnoreCase) Then
                            Dim idx As Integer
                            ' An out-of-range or non-numeric index yields empty text. With five
                            ' shared strings, "3" maps to the fourth entry and "7" maps to "".
                            If Integer.TryParse(rawVal, idx) AndAlso idx >= 0 AndAlso idx < sharedStrings.Count Then text = sharedStrings(idx) Else text = ""
                        Else
                            ' Numbers, booleans and formula results are returned exactly as
                            ' stored, so a value such as a date arrives as its stored number
                            ' rather than its displayed form.
                            text = rawVal
                        End If
                    End If
                    ' If an address appears twice, the later cell overwrites the earlier one.
                    cellMap(address) = text
                Next
            Next
            Dim result As New List(Of List(Of String))
            ' Rows are numbered from 1 to match the parsed addresses.
            For r As Integer = 1 To maxRow
                Dim row As New List(Of String)
                For c As Integer = 1 To maxCol
                    Dim cellAddress As String = BuildCellAddress(r, c)
                    row.Add(If(cellMap.ContainsKey(cellAddress), cellMap(cellAddress), ""))
                Next
                result.Add(row)
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Returns the workbook's shared strings in document order, so list position equals the index
    ''' that cells reference.
    ''' </summary>
    Private Function LoadSharedStrings(archive As ZipArchive) As List(Of String)
        Dim values As New List(Of String)()
        Dim stringEntry As ZipArchiveEntry = archive.GetEntry("xl/sharedStrings.xml")
        ' A package without a shared strings part returns an empty list, which turns every "s"
        ' cell into empty text.
        If stringEntry Is Nothing Then Return values
        Dim doc As XDocument
        Using s As Stream = stringEntry.Open()
            doc = XDocument.Load(s)
        End Using
        Dim ns As XNamespace = doc.Root.Name.Namespace
        For Each siElement As XElement In doc.Descendants(ns + "si")
            Dim textNodes As IEnumerable(Of XElement) = siElement.Descendants(ns + "t")
            ' Rich-text entries split into several runs are joined into one string.
            Dim combinedText As String = String.Concat(textNodes.Select(Function(x) x.Value))
            values.Add(combinedText)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Follows the first sheet entry in workbook.xml through its relationship id to the part path
    ''' inside the archive. Any dead end returns "", which the caller turns into an error.
    ''' </summary>
    Private Function ResolveFirstWorksheetPath(archive As ZipArchive) As String
        Dim workbookEntry As ZipArchiveEntry = archive.GetEntry("xl/workbook.xml")
        Dim relsEntry As ZipArchiveEntry = archive.GetEntry("xl/_rels/workbook.xml.rels")
        If workbookEntry Is Nothing OrElse relsEntry Is Nothing Then
            ' Without the workbook or relationship parts, sheet1.xml is preferred; otherwise the
            ' first XML entry under xl/worksheets/ in archive order is used.
            If archive.GetEntry("xl/worksheets/sheet1.xml") IsNot Nothing Then Return "xl/worksheets/sheet1.xml"
            Dim fallback As ZipArchiveEntry = archive.Entries.FirstOrDefault(Function(en) en.FullName.StartsWith("xl/worksheets/", StringComparison.OrdinalIgnoreCase) AndAlso en.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
            Return If(fallback?.FullName, "")
        End If
        Dim workbookDoc As XDocument
        Using s As Stream = workbookEntry.Open()
            workbookDoc = XDocument.Load(s)
        End Using
        Dim nsWb As XNamespace = workbookDoc.Root.Name.Namespace
        Dim nsRels As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        ' Sheet elements appear in workbook.xml in tab order, so the first one is the leftmost
        ' tab.
        Dim sheet As XElement = workbookDoc.Descendants(nsWb + "sheet").FirstOrDefault()
        If sheet Is Nothing Then Return ""
        ' The id attribute lives in the officeDocument relationships namespace, not the workbook's
        ' default namespace.
        Dim rId As String = sheet.Attribute(nsRels + "id")?.Value
        If String.IsNullOrWhiteSpace(rId) Then Return ""
        Dim relsDoc As XDocument
        Using s As Stream = relsEntry.Open()
            relsDoc = XDocument.Load(s)
        End Using
        Dim nsRel As XNamespace = relsDoc.Root.Name.Namespace
        ' Relationship ids are compared exactly, as written.
        Dim rel As XElement = relsDoc.Descendants(nsRel + "Relationship").FirstOrDefault(Function(x) x.Attribute("Id")?.Value = rId)
        If rel Is Nothing Then Return ""
        Dim target As String = rel.Attribute("Target")?.Value
        If String.IsNullOrWhiteSpace(target) Then Return ""
        ' Absolute targets are package-rooted, so "/xl/worksheets/sheet2.xml" becomes
        ' "xl/worksheets/sheet2.xml". Relative targets resolve against xl/, so
        ' "worksheets/sheet1.xml" becomes "xl/worksheets/sheet1.xml".
        If target.StartsWith("/", StringComparison.Ordinal) Then target = target.TrimStart("/"c) Else target = "xl/" & target.TrimStart("/"c)
        Return target
    End Function

#End Region

End Class
