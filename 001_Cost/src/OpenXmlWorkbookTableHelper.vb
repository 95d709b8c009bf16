Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

''' <summary>
''' Writes and reads spreadsheet workbooks in the Office Open XML package format, using only a zip
''' archive and LINQ to XML. ExportWorkbook normalizes the caller's sheets and then writes the
''' content-types, package relationships, workbook, workbook relationships, styles and one worksheet
''' part per sheet. Sheet number N, relationship id rIdN and the path xl/worksheets/sheetN.xml must
''' agree across those builders. ReadWorksheetTable copies the file to a temp path, opens it as a
''' zip, loads shared strings, picks one worksheet through the workbook and its relationships, and
''' turns its cells into a dense grid of text. Both paths convert cell addresses to and from 1-based
''' coordinates with the same column-letter helpers.
''' </summary>
Public NotInheritable Class OpenXmlWorkbookTableHelper
    ''' <summary>
    ''' Caller-facing description of one sheet to export. Rows holds cell text row by row from the
    ''' top-left cell. ColumnWidths gives one width per column in order. BoldRowIndexes holds
    ''' 1-based row numbers whose cells get the bold style.
    ''' </summary>
    Public Class WorkbookSheet
        Public Property Name As String
        Public Property Rows As New List(Of List(Of String))
        Public Property ColumnWidths As New List(Of Double)
        Public Property BoldRowIndexes As New List(Of Integer)
    End Class

    ''' <summary>
    ''' Pairs a sheet's display name with its worksheet part path inside the zip, as resolved from
    ''' the workbook and its relationships.
    ''' </summary>
    Private Class WorksheetReference
        Public Property Name As String
        Public Property Path As String
    End Class

    ''' <summary>
    ''' 1-based row and column of a parsed address; a value of 0 means the part could not be parsed,
    ''' and the caller's range check rejects it.
    ''' </summary>
    Private Structure CellCoordinate
        Public Row As Integer
        Public Col As Integer
    End Structure

    ''' <summary>
    ''' Grid limits of the format: 1048576 rows and 16384 columns. Parsed addresses outside them are
    ''' dropped when reading.
    ''' </summary>
    Private Const MaxWorksheetRowCount As Integer = 1048576
    Private Const MaxWorksheetColumnCount As Integer = 16384

    ''' <summary>
    ''' Private constructor so the helper is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub ExportWorkbook(savePath As String, sheets As IEnumerable(Of WorkbookSheet))
        ' Rejects a blank path before any normalization or file work is done.
        If String.IsNullOrWhiteSpace(savePath) Then
            Throw New ArgumentException("保存路径不能为空。", NameOf(savePath))
        End If

        ' Normalizing first means null sheets, rows and cells never reach the XML builders, and
        ' sheet names are already valid and unique.
        Dim normalizedSheets = NormalizeSheets(sheets)
        If normalizedSheets.Count = 0 Then
            Throw New ArgumentException("至少需要一个工作表。", NameOf(sheets))
        End If

        ' Creates a missing parent folder. A bare file name gives an empty directory, and then the
        ' current directory is used as is.
        Dim parentDirectory = System.IO.Path.GetDirectoryName(savePath)
        If Not String.IsNullOrWhiteSpace(parentDirectory) AndAlso Not Directory.Exists(parentDirectory) Then
            Directory.CreateDirectory(parentDirectory)
        End If

        ' FileMode.Create overwrites an existing file; FileShare.None keeps others from opening it
        ' while the package is written.
        Using fileStream As New FileStream(savePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Using archive As New ZipArchive(fileStream, ZipArchiveMode.Create)
                ' Package-level parts come first; the sheet count passed here must equal the
                ' number of worksheet parts written by the loop below.
                WriteXmlEntry(archive, "[Content_Types].xml", BuildContentTypesDocument(normalizedSheets.Count))
                WriteXmlEntry(archive, "_rels/.rels", BuildPackageRelationshipsDocument())
                WriteXmlEntry(archive, "xl/workbook.xml", BuildWorkbookDocument(normalizedSheets))
                WriteXmlEntry(archive, "xl/_rels/workbook.xml.rels", BuildWorkbookRelationshipsDocument(normalizedSheets.Count))
                WriteXmlEntry(archive, "xl/styles.xml", BuildStylesDocument())

                ' The zero-based index becomes sheetN.xml with N = index + 1, matching the names
                ' used by the content-types and relationship builders. For example, the third
                ' sheet becomes xl/worksheets/sheet3.xml.
                For index As Integer = 0 To normalizedSheets.Count - 1
                    Dim sheetPath = "xl/worksheets/sheet" & (index + 1).ToString(CultureInfo.InvariantCulture) & ".xml"
                    WriteXmlEntry(archive, sheetPath, BuildWorksheetDocument(normalizedSheets(index)))
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads one worksheet into rows of text. The first name in preferredSheetNames that matches a
    ''' sheet (case-insensitively) is used; otherwise the first sheet in the workbook is read.
    ''' </summary>
    Public Shared Function ReadWorksheetTable(filePath As String, ParamArray preferredSheetNames() As String) As List(Of List(Of String))
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("导入文件路径不能为空。", NameOf(filePath))
        End If

        ' Reads from a private temp copy so the source file is not held open during parsing; the
        ' copy is removed in the Finally block.
        Dim tempFilePath = CopyWorkbookToTemp(filePath)

        Try
            Using archive = ZipFile.OpenRead(tempFilePath)
                Dim sharedStrings = LoadSharedStrings(archive)
                ' An empty result means the workbook lists no usable sheet at all.
                Dim worksheetPath = ResolveWorksheetPath(archive, preferredSheetNames)
                If String.IsNullOrWhiteSpace(worksheetPath) Then
                    Throw New Exception("未找到可读取的工作表内容。")
                End If

                Dim worksheetEntry = archive.GetEntry(worksheetPath)
                If worksheetEntry Is Nothing Then
                    Throw New Exception("未找到工作表文件：" & worksheetPath)
                End If

                ' Keys are the cell address text exactly as written in the file. Case-insensitive
                ' keys let the rebuilt upper-case addresses below still find lower-case ones.
                Dim cellValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim maxRowIndex = 0
                Dim maxColIndex = 0

                Dim worksheetDocument As XDocument
                Using worksheetStream = worksheetEntry.Open()
                    worksheetDocument = XDocument.Load(worksheetStream)
                End Using

                ' The namespace is taken from the root element instead of being fixed, and is
                ' reused for every element lookup in this sheet.
                Dim ns = worksheetDocument.Root.Name.Namespace
                Dim sheetDataElement = worksheetDocument.Descendants(ns + "sheetData").FirstOrDefault()
                ' A worksheet without sheetData yields an empty list rather than an error.
                If sheetDataElement Is Nothing Then
                    Return New List(Of List(Of String))
                End If

                For Each rowElement In sheetDataElement.Elements(ns + "row")
                    For Each cellElement In rowElement.Elements(ns + "c")
                        ' Cells without an r attribute have no position and are skipped.
                        Dim addressText = SafeAttributeValue(cellElement, "r")
                        If String.IsNullOrWhiteSpace(addressText) Then
                            Continue For
                        End If

                        Dim coordinate = ParseCellAddress(addressText)
                        ' Unparsed parts come back as 0, so this check also drops malformed
                        ' addresses as well as those beyond the grid limits.
                        If coordinate.Row < 1 OrElse coordinate.Row > MaxWorksheetRowCount OrElse
                           coordinate.Col < 1 OrElse coordinate.Col > MaxWorksheetColumnCount Then
                            Continue For
                        End If

                        ' Tracks the largest row and column seen, so the output grid covers every
                        ' kept cell. Example: cells A1 and C2 give a grid of 2 rows by 3 columns.
                        If coordinate.Row > maxRowIndex Then
                            maxRowIndex = coordinate.Row
                        End If
                        If coordinate.Col > maxColIndex Then
                            maxColIndex = coordinate.Col
                        End If

                        ' If the same address appears twice, the later cell's value replaces the
                        ' earlier one.
                        cellValues(addressText) = ReadCellValue(cellElement, ns, sharedStrings)
                    Next
                Next

                ' Builds a dense grid with no gaps: any position with no stored cell becomes an
                ' empty string, so every row has maxColIndex entries.
                Dim rows As New List(Of List(Of String))
                For rowIndex As Integer = 1 To maxRowIndex
                    Dim rowValues As New List(Of String)
                    For colIndex As Integer = 1 To maxColIndex
                        Dim address = BuildCellAddress(rowIndex, colIndex)
                        rowValues.Add(If(cellValues.ContainsKey(address), cellValues(address), ""))
                    Next
                    rows.Add(rowValues)
                Next

                Return rows
            End Using
        Catch invalidDataEx As InvalidDataException
            Throw New Exception("仅支持 .xlsx 或 .xlsm 模板文件。", invalidDataEx)
        Finally
            ' Errors while deleting the temp copy are swallowed, so they never hide the result or
            ' the original exception.
            Try
                If File.Exists(tempFilePath) Then
                    File.Delete(tempFilePath)
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds fresh copies of the caller's sheets, so later changes never touch the input objects.
    ''' A null input gives an empty list, which ExportWorkbook rejects.
    ''' </summary>
    Private Shared Function NormalizeSheets(sheets As IEnumerable(Of WorkbookSheet)) As List(Of WorkbookSheet)
        Dim result As New List(Of WorkbookSheet)

        If sheets Is Nothing Then
            Return result
        End If

        ' Shared across all sheets so that names are unique workbook-wide, ignoring case.
        Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each sourceSheet In sheets
            ' Null sheets are dropped, so sheet numbering follows only the sheets that remain.
            If sourceSheet Is Nothing Then
                Continue For
            End If

            Dim normalizedSheet As New WorkbookSheet With {
                .Name = GetUniqueSheetName(SanitizeSheetName(sourceSheet.Name), usedNames)
            }

            If sourceSheet.Rows IsNot Nothing Then
                For Each sourceRow In sourceSheet.Rows
                    Dim targetRow As New List(Of String)
                    ' A null row still adds an empty row, so later rows keep their positions and
                    ' the bold row numbers still line up.
                    If sourceRow IsNot Nothing Then
                        For Each cellText In sourceRow
                            targetRow.Add(If(cellText, ""))
                        Next
                    End If
                    normalizedSheet.Rows.Add(targetRow)
                Next
            End If

            If sourceSheet.ColumnWidths IsNot Nothing Then
                For Each width In sourceSheet.ColumnWidths
                    normalizedSheet.ColumnWidths.Add(width)
                Next
            End If

            If sourceSheet.BoldRowIndexes IsNot Nothing Then
                For Each rowIndex In sourceSheet.BoldRowIndexes
                    ' Only positive row numbers are kept, since rows are 1-based, and duplicates
                    ' are removed.
                    If rowIndex > 0 AndAlso Not normalizedSheet.BoldRowIndexes.Contains(rowIndex) Then
                        normalizedSheet.BoldRowIndexes.Add(rowIndex)
                    End If
                Next
            End If

            result.Add(normalizedSheet)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Applies the sheet-name rules of the format: no : \ / ? * [ ] characters and at most 31
    ''' characters. Each forbidden character becomes a space, and the name falls back to "Sheet"
    ''' whenever trimming leaves it empty.
    ''' </summary>
    Private Shared Function SanitizeSheetName(name As String) As String
        Dim trimmed = If(name, "").Trim()
        If trimmed.Length = 0 Then
            trimmed = "Sheet"
        End If

        Dim invalidChars As Char() = {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
        For Each invalidChar In invalidChars
            trimmed = trimmed.Replace(invalidChar, " "c)
        Next

        trimmed = trimmed.Trim()
        If trimmed.Length = 0 Then
            trimmed = "Sheet"
        End If

        ' Trims again after cutting to 31 characters, because the cut can leave a trailing space.
        If trimmed.Length > 31 Then
            trimmed = trimmed.Substring(0, 31).Trim()
        End If

        If trimmed.Length = 0 Then
            trimmed = "Sheet"
        End If

        Return trimmed
    End Function

    ''' <summary>
    ''' Returns baseName if it is unused; otherwise appends _1, _2 and so on until the name is free.
    ''' The result is recorded in usedNames.
    ''' </summary>
    Private Shared Function GetUniqueSheetName(baseName As String, usedNames As HashSet(Of String)) As String
        Dim candidateBase = If(baseName, "Sheet")
        If candidateBase.Length = 0 Then
            candidateBase = "Sheet"
        End If

        Dim candidateName = candidateBase
        Dim suffixIndex = 1

        ' Each try shortens the original base, not the previous candidate, so the 31-character
        ' limit still holds. Example: a used 31-character name with suffix "_1" (length 2) is cut
        ' to 29 characters plus "_1", which is 31.
        While usedNames.Contains(candidateName)
            Dim suffix = "_" & suffixIndex.ToString(CultureInfo.InvariantCulture)
            Dim baseLength = Math.Max(1, 31 - suffix.Length)
            Dim truncatedBase = candidateBase
            If truncatedBase.Length > baseLength Then
                truncatedBase = truncatedBase.Substring(0, baseLength)
            End If
            candidateName = truncatedBase & suffix
            suffixIndex += 1
        End While

        usedNames.Add(candidateName)
        Return candidateName
    End Function

    ''' <summary>
    ''' Declares defaults for .rels and .xml parts and overrides the content type of the workbook,
    ''' the styles part and each sheetN.xml; every part written by ExportWorkbook needs a matching
    ''' entry.
    ''' </summary>
    Private Shared Function BuildContentTypesDocument(sheetCount As Integer) As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
        Dim typesElement As New XElement(ns + "Types",
            New XElement(ns + "Default", New XAttribute("Extension", "rels"), New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")),
            New XElement(ns + "Default", New XAttribute("Extension", "xml"), New XAttribute("ContentType", "application/xml")),
            New XElement(ns + "Override", New XAttribute("PartName", "/xl/workbook.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml")),
            New XElement(ns + "Override", New XAttribute("PartName", "/xl/styles.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml"))
        )

        For index As Integer = 1 To sheetCount
            typesElement.Add(
                New XElement(ns + "Override",
                    New XAttribute("PartName", "/xl/worksheets/sheet" & index.ToString(CultureInfo.InvariantCulture) & ".xml"),
                    New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml")
                )
            )
        Next

        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            typesElement
        )
    End Function

    ''' <summary>
    ''' The single package relationship points the package at xl/workbook.xml as its main document.
    ''' </summary>
    Private Shared Function BuildPackageRelationshipsDocument() As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            New XElement(ns + "Relationships",
                New XElement(ns + "Relationship",
                    New XAttribute("Id", "rId1"),
                    New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"),
                    New XAttribute("Target", "xl/workbook.xml")
                )
            )
        )
    End Function

    ''' <summary>
    ''' Lists sheets in export order. sheetId is N and r:id is rIdN, which must match the ids
    ''' written by BuildWorkbookRelationshipsDocument.
    ''' </summary>
    Private Shared Function BuildWorkbookDocument(sheets As List(Of WorkbookSheet)) As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim relNs As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim sheetsElement As New XElement(ns + "sheets")

        For index As Integer = 0 To sheets.Count - 1
            sheetsElement.Add(
                New XElement(ns + "sheet",
                    New XAttribute("name", sheets(index).Name),
                    New XAttribute("sheetId", (index + 1).ToString(CultureInfo.InvariantCulture)),
                    New XAttribute(relNs + "id", "rId" & (index + 1).ToString(CultureInfo.InvariantCulture))
                )
            )
        Next

        ' Declares the r prefix on the root so the r:id attributes serialize with that prefix.
        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            New XElement(ns + "workbook",
                New XAttribute(XNamespace.Xmlns + "r", relNs),
                sheetsElement
            )
        )
    End Function

    ''' <summary>
    ''' Worksheet relationships take rId1 to rIdN, with targets relative to the xl folder; the
    ''' styles part takes the next free id, rId(N+1).
    ''' </summary>
    Private Shared Function BuildWorkbookRelationshipsDocument(sheetCount As Integer) As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        Dim relationshipsElement As New XElement(ns + "Relationships")

        For index As Integer = 1 To sheetCount
            relationshipsElement.Add(
                New XElement(ns + "Relationship",
                    New XAttribute("Id", "rId" & index.ToString(CultureInfo.InvariantCulture)),
                    New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"),
                    New XAttribute("Target", "worksheets/sheet" & index.ToString(CultureInfo.InvariantCulture) & ".xml")
                )
            )
        Next

        relationshipsElement.Add(
            New XElement(ns + "Relationship",
                New XAttribute("Id", "rId" & (sheetCount + 1).ToString(CultureInfo.InvariantCulture)),
                New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles"),
                New XAttribute("Target", "styles.xml")
            )
        )

        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            relationshipsElement
        )
    End Function

    ''' <summary>
    ''' Minimal stylesheet with two fonts (regular and bold) and two cell formats; cell style index
    ''' 0 uses the regular font and index 1 the bold one, which is what BuildWorksheetDocument
    ''' writes into each cell's s attribute.
    ''' </summary>
    Private Shared Function BuildStylesDocument() As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            New XElement(ns + "styleSheet",
                New XElement(ns + "fonts",
                    New XAttribute("count", "2"),
                    CreateFontElement(ns, 11, False),
                    CreateFontElement(ns, 11, True)
                ),
                New XElement(ns + "fills",
                    New XAttribute("count", "2"),
                    New XElement(ns + "fill", New XElement(ns + "patternFill", New XAttribute("patternType", "none"))),
                    New XElement(ns + "fill", New XElement(ns + "patternFill", New XAttribute("patternType", "gray125")))
                ),
                New XElement(ns + "borders",
                    New XAttribute("count", "1"),
                    New XElement(ns + "border",
                        New XElement(ns + "left"),
                        New XElement(ns + "right"),
                        New XElement(ns + "top"),
                        New XElement(ns + "bottom"),
                        New XElement(ns + "diagonal")
                    )
                ),
                New XElement(ns + "cellStyleXfs",
                    New XAttribute("count", "1"),
                    New XElement(ns + "xf", New XAttribute("numFmtId", "0"), New XAttribute("fontId", "0"), New XAttribute("fillId", "0"), New XAttribute("borderId", "0"))
                ),
                New XElement(ns + "cellXfs",
                    New XAttribute("count", "2"),
                    CreateCellFormatElement(ns, 0),
                    CreateCellFormatElement(ns, 1)
                ),
                New XElement(ns + "cellStyles",
                    New XAttribute("count", "1"),
                    New XElement(ns + "cellStyle", New XAttribute("name", "Normal"), New XAttribute("xfId", "0"), New XAttribute("builtinId", "0"))
                )
            )
        )
    End Function

    ''' <summary>
    ''' Builds a font with the given size and a fixed font name. For bold fonts, &lt;b&gt; is placed
    ''' ahead of the size and name elements.
    ''' </summary>
    Private Shared Function CreateFontElement(ns As XNamespace, size As Integer, isBold As Boolean) As XElement
        Dim fontElement As New XElement(ns + "font",
            New XElement(ns + "sz", New XAttribute("val", size)),
            New XElement(ns + "name", New XAttribute("val", "微软雅黑"))
        )

        If isBold Then
            fontElement.AddFirst(New XElement(ns + "b"))
        End If

        Return fontElement
    End Function

    ''' <summary>
    ''' Each format applies its font and a vertically centered, wrapping alignment, so long text
    ''' wraps inside the set column width.
    ''' </summary>
    Private Shared Function CreateCellFormatElement(ns As XNamespace, fontId As Integer) As XElement
        Return New XElement(ns + "xf",
            New XAttribute("numFmtId", "0"),
            New XAttribute("fontId", fontId),
            New XAttribute("fillId", "0"),
            New XAttribute("borderId", "0"),
            New XAttribute("xfId", "0"),
            New XAttribute("applyFont", "1"),
            New XAttribute("applyAlignment", "1"),
            New XElement(ns + "alignment",
                New XAttribute("vertical", "center"),
                New XAttribute("wrapText", "1")
            )
        )
    End Function

    ''' <summary>
    ''' Children are added in the order the worksheet schema requires: sheetFormatPr, then cols,
    ''' then sheetData.
    ''' </summary>
    Private Shared Function BuildWorksheetDocument(sheet As WorkbookSheet) As XDocument
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim worksheetElement As New XElement(ns + "worksheet")

        worksheetElement.Add(
            New XElement(ns + "sheetFormatPr",
                New XAttribute("defaultRowHeight", "18")
            )
        )

        ' Each width becomes its own col element covering a single column (min = max = index + 1).
        ' Widths below 6 are raised to 6.
        If sheet IsNot Nothing AndAlso sheet.ColumnWidths IsNot Nothing AndAlso sheet.ColumnWidths.Count > 0 Then
            Dim colsElement As New XElement(ns + "cols")
            For colIndex As Integer = 0 To sheet.ColumnWidths.Count - 1
                colsElement.Add(
                    New XElement(ns + "col",
                        New XAttribute("min", (colIndex + 1).ToString(CultureInfo.InvariantCulture)),
                        New XAttribute("max", (colIndex + 1).ToString(CultureInfo.InvariantCulture)),
                        New XAttribute("width", Math.Max(6.0, sheet.ColumnWidths(colIndex)).ToString(CultureInfo.InvariantCulture)),
                        New XAttribute("customWidth", "1")
                    )
                )
            Next
            worksheetElement.Add(colsElement)
        End If

        Dim sheetDataElement As New XElement(ns + "sheetData")
        Dim rows = If(sheet Is Nothing OrElse sheet.Rows Is Nothing, New List(Of List(Of String))(), sheet.Rows)

        ' Every row element is written, even when empty, with r set to its 1-based number.
        For rowIndex As Integer = 0 To rows.Count - 1
            Dim rowElement As New XElement(ns + "row", New XAttribute("r", (rowIndex + 1).ToString(CultureInfo.InvariantCulture)))
            Dim rowValues = If(rows(rowIndex), New List(Of String))

            For colIndex As Integer = 0 To rowValues.Count - 1
                Dim cellText = If(rowValues(colIndex), "")
                ' Empty cells are left out entirely; the reader later fills such gaps back in as
                ' empty strings.
                If cellText.Length = 0 Then
                    Continue For
                End If

                ' Row numbers passed here are 1-based to match BoldRowIndexes.
                Dim styleIndex = If(IsBoldRow(sheet, rowIndex + 1), 1, 0)
                rowElement.Add(CreateInlineStringCell(ns, rowIndex + 1, colIndex + 1, cellText, styleIndex))
            Next

            sheetDataElement.Add(rowElement)
        Next

        worksheetElement.Add(sheetDataElement)

        Return New XDocument(
            New XDeclaration("1.0", "utf-8", "yes"),
            worksheetElement
        )
    End Function

    ''' <summary>
    ''' True only when the sheet and its bold list exist and the list contains this 1-based row
    ''' number.
    ''' </summary>
    Private Shared Function IsBoldRow(sheet As WorkbookSheet, rowIndex As Integer) As Boolean
        Return Not sheet Is Nothing AndAlso
               Not sheet.BoldRowIndexes Is Nothing AndAlso
               sheet.BoldRowIndexes.Contains(rowIndex)
    End Function

    ''' <summary>
    ''' Writes the text as an inline string, so no shared-strings part is needed.
    ''' xml:space="preserve" keeps leading and trailing spaces.
    ''' </summary>
    Private Shared Function CreateInlineStringCell(ns As XNamespace, rowNumber As Integer, columnNumber As Integer, value As String, styleIndex As Integer) As XElement
        Return New XElement(ns + "c",
            New XAttribute("r", BuildCellAddress(rowNumber, columnNumber)),
            New XAttribute("t", "inlineStr"),
            New XAttribute("s", styleIndex.ToString(CultureInfo.InvariantCulture)),
            New XElement(ns + "is",
                New XElement(ns + "t",
                    New XAttribute(XNamespace.Xml + "space", "preserve"),
                    value
                )
            )
        )
    End Function

    ''' <summary>
    ''' Serializes without a byte-order mark and without indentation.
    ''' </summary>
    Private Shared Sub WriteXmlEntry(archive As ZipArchive, entryPath As String, document As XDocument)
        Dim entry = archive.CreateEntry(entryPath, CompressionLevel.Optimal)
        Using entryStream = entry.Open()
            Dim settings As New XmlWriterSettings With {
                .Encoding = New UTF8Encoding(False),
                .Indent = False
            }
            Using writer = XmlWriter.Create(entryStream, settings)
                document.Save(writer)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies the file to a uniquely named temp file that keeps the original extension, and returns
    ''' its path; the caller deletes it.
    ''' </summary>
    Private Shared Function CopyWorkbookToTemp(filePath As String) As String
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("未找到要导入的文件。", filePath)
        End If

        Dim extension = System.IO.Path.GetExtension(filePath)
        Dim tempFilePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)

        Try
            ' If a plain copy fails, for instance because another process holds the file open, the
            ' file is read again with FileShare.ReadWrite, so a file that allows shared access can
            ' still be read.
            File.Copy(filePath, tempFilePath, True)
        Catch
            Using sourceStream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using destinationStream As New FileStream(tempFilePath, FileMode.Create, FileAccess.Write, FileShare.None)
                    sourceStream.CopyTo(destinationStream)
                End Using
            End Using
        End Try

        Return tempFilePath
    End Function

    ''' <summary>
    ''' Returns shared strings in file order, so that a cell's index can be used directly as a
    ''' position in the list. A missing part gives an empty list.
    ''' </summary>
    Private Shared Function LoadSharedStrings(archive As ZipArchive) As List(Of String)
        Dim result As New List(Of String)
        Dim sharedStringsEntry = archive.GetEntry("xl/sharedStrings.xml")
        If sharedStringsEntry Is Nothing Then
            Return result
        End If

        Dim sharedStringsDocument As XDocument
        Using stringsStream = sharedStringsEntry.Open()
            sharedStringsDocument = XDocument.Load(stringsStream)
        End Using

        Dim ns = sharedStringsDocument.Root.Name.Namespace
        For Each siElement In sharedStringsDocument.Descendants(ns + "si")
            ' Joins every t descendant of the item, so rich-text runs split across several r
            ' elements come back as one string.
            result.Add(String.Concat(siElement.Descendants(ns + "t").Select(Function(node) node.Value)))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Preferred names are tried in the order given, ignoring blanks and case; the first match
    ''' wins. If none match, the first sheet listed in the workbook is used. An empty reference list
    ''' returns "".
    ''' </summary>
    Private Shared Function ResolveWorksheetPath(archive As ZipArchive, preferredSheetNames As IEnumerable(Of String)) As String
        Dim worksheetReferences = LoadWorksheetReferences(archive)
        If worksheetReferences.Count = 0 Then
            Return ""
        End If

        If Not preferredSheetNames Is Nothing Then
            For Each preferredSheetName In preferredSheetNames
                Dim targetName = If(preferredSheetName, "").Trim()
                If targetName.Length = 0 Then
                    Continue For
                End If

                Dim matchedSheet = worksheetReferences.FirstOrDefault(Function(item) String.Equals(item.Name, targetName, StringComparison.OrdinalIgnoreCase))
                If matchedSheet IsNot Nothing Then
                    Return matchedSheet.Path
                End If
            Next
        End If

        Return worksheetReferences(0).Path
    End Function

    ''' <summary>
    ''' Maps each sheet element to its part path by finding the relationship whose Id equals the
    ''' sheet's r:id.
    ''' </summary>
    Private Shared Function LoadWorksheetReferences(archive As ZipArchive) As List(Of WorksheetReference)
        Dim result As New List(Of WorksheetReference)
        Dim workbookEntry = archive.GetEntry("xl/workbook.xml")
        Dim workbookRelsEntry = archive.GetEntry("xl/_rels/workbook.xml.rels")

        ' Without the workbook or its relationships there is no sheet list, so the only fallback
        ' is xl/worksheets/sheet1.xml under the name Sheet1, if that part exists.
        If workbookEntry Is Nothing OrElse workbookRelsEntry Is Nothing Then
            If archive.GetEntry("xl/worksheets/sheet1.xml") IsNot Nothing Then
                result.Add(New WorksheetReference With {
                    .Name = "Sheet1",
                    .Path = "xl/worksheets/sheet1.xml"
                })
            End If
            Return result
        End If

        Dim workbookDocument As XDocument
        Using workbookStream = workbookEntry.Open()
            workbookDocument = XDocument.Load(workbookStream)
        End Using

        Dim relationshipsDocument As XDocument
        Using relationshipsStream = workbookRelsEntry.Open()
            relationshipsDocument = XDocument.Load(relationshipsStream)
        End Using

        Dim workbookNs = workbookDocument.Root.Name.Namespace
        ' The r:id attribute namespace is fixed, while the relationship element namespace is read
        ' from that document's root.
        Dim relNs As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim packageRelNs = relationshipsDocument.Root.Name.Namespace

        For Each sheetElement In workbookDocument.Descendants(workbookNs + "sheet")
            Dim relId = SafeAttributeValue(sheetElement, relNs + "id")
            ' Relationship ids are compared ignoring case; a sheet with no matching relationship
            ' or an empty target is skipped.
            Dim relationshipElement = relationshipsDocument.Descendants(packageRelNs + "Relationship").FirstOrDefault(Function(item) String.Equals(SafeAttributeValue(item, "Id"), relId, StringComparison.OrdinalIgnoreCase))
            If relationshipElement Is Nothing Then
                Continue For
            End If

            Dim targetPath = SafeAttributeValue(relationshipElement, "Target")
            If targetPath.Length = 0 Then
                Continue For
            End If

            Dim normalizedPath As String
            ' Absolute targets lose their leading slash; relative targets are resolved against
            ' xl/. Example: "worksheets/sheet2.xml" and "/xl/worksheets/sheet2.xml" both become
            ' "xl/worksheets/sheet2.xml".
            If targetPath.StartsWith("/", StringComparison.Ordinal) Then
                normalizedPath = targetPath.TrimStart("/"c)
            Else
                normalizedPath = "xl/" & targetPath.TrimStart("/"c)
            End If

            result.Add(New WorksheetReference With {
                .Name = SafeAttributeValue(sheetElement, "name"),
                .Path = normalizedPath
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Inline string content is checked first, whatever the t attribute says. Next, t="s" means the
    ''' v value is an index into the shared strings. Any other value is returned as its raw v text.
    ''' </summary>
    Private Shared Function ReadCellValue(cellElement As XElement, ns As XNamespace, sharedStrings As List(Of String)) As String
        Dim typeAttribute = SafeAttributeValue(cellElement, "t")
        Dim inlineStringElement = cellElement.Element(ns + "is")
        If inlineStringElement IsNot Nothing Then
            Return String.Concat(inlineStringElement.Descendants(ns + "t").Select(Function(item) item.Value))
        End If

        Dim valueElement = cellElement.Element(ns + "v")
        If valueElement Is Nothing Then
            Return ""
        End If

        Dim rawValue = valueElement.Value
        If String.Equals(typeAttribute, "s", StringComparison.OrdinalIgnoreCase) Then
            Dim index As Integer = -1
            ' A non-numeric or out-of-range shared string index gives "" instead of throwing.
            If Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, index) AndAlso index >= 0 AndAlso index < sharedStrings.Count Then
                Return sharedStrings(index)
            End If
            Return ""
        End If

        Return rawValue
    End Function

    ''' <summary>
    ''' Splits the address at its first digit: letters before it give the column, everything from it
    ''' gives the row. Example: "B12" gives Row 12, Col 2. If the row text does not parse, the row
    ''' stays 0.
    ''' </summary>
    Private Shared Function ParseCellAddress(address As String) As CellCoordinate
        Dim letters = New String(address.TakeWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim digits = New String(address.SkipWhile(Function(ch) Not Char.IsDigit(ch)).ToArray())
        Dim rowNumber As Integer = 0

        Integer.TryParse(digits, NumberStyles.Integer, CultureInfo.InvariantCulture, rowNumber)

        Return New CellCoordinate With {
            .Row = rowNumber,
            .Col = ColumnLettersToNumber(letters)
        }
    End Function

    Private Shared Function BuildCellAddress(rowNumber As Integer, columnNumber As Integer) As String
        Return NumberToColumnLetters(columnNumber) & rowNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads letters as base 26 with A = 1, ignoring any non-letter. Example: "AB" = 1 * 26 + 2 =
    ''' 28.
    ''' </summary>
    Private Shared Function ColumnLettersToNumber(letters As String) As Integer
        Dim result As Integer = 0
        Dim normalized = If(letters, "").ToUpperInvariant
        For Each ch In normalized
            If ch >= "A"c AndAlso ch <= "Z"c Then
                result = result * 26 + (AscW(ch) - 65 + 1)
                ' Stops once the value passes the column limit, so a long run of letters cannot
                ' overflow; the caller rejects the oversized result.
                If result > MaxWorksheetColumnCount Then
                    Exit For
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reverse of ColumnLettersToNumber. Example: 28 gives modulo 1, "B", then number 1, which
    ''' gives "A", so the result is "AB". Numbers of 0 or below give "".
    ''' </summary>
    Private Shared Function NumberToColumnLetters(columnNumber As Integer) As String
        Dim number = columnNumber
        Dim result = ""
        While number > 0
            Dim modulo = (number - 1) Mod 26
            result = CStr(ChrW(65 + modulo)) & result
            ' Subtracting modulo before dividing handles the lack of a zero digit. For 26, modulo
            ' is 25 ("Z") and (26 - 25) \ 26 = 0, so the result is "Z" rather than "AZ".
            number = (number - modulo) \ 26
        End While
        Return result
    End Function

    ''' <summary>
    ''' Returns the trimmed value of a no-namespace attribute, or "" when the element or attribute
    ''' is missing, so callers can test length without null checks.
    ''' </summary>
    Private Shared Function SafeAttributeValue(element As XElement, attributeName As String) As String
        If element Is Nothing Then
            Return ""
        End If

        Dim attribute As XAttribute = element.Attribute(attributeName)
        If attribute Is Nothing Then
            Return ""
        End If

        Return If(attribute.Value, "").Trim
    End Function

    ''' <summary>
    ''' Same as the string overload but for namespaced names, such as the r:id attribute on sheet
    ''' elements.
    ''' </summary>
    Private Shared Function SafeAttributeValue(element As XElement, attributeName As XName) As String
        If element Is Nothing Then
            Return ""
        End If

        Dim attribute As XAttribute = element.Attribute(attributeName)
        If attribute Is Nothing Then
            Return ""
        End If

        Return If(attribute.Value, "").Trim
    End Function

End Class
