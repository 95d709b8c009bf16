' Supplies the pipe-fitting rule table for an Excel add-in, grouped into discipline sections whose
' rows carry a material name, labor split, supply rule and a price multiplier. GetSections reads
' imported data from SQLite first, then a legacy XML file (copying it into SQLite when possible),
' and otherwise falls back to a built-in table. Every path is normalized and stamped with a
' formula key built from section title, material name and row position. Multipliers come from
' explicit text or from a "*number" in the rule text. A view model wraps the catalog for a dialog,
' and a module keeps at most one dialog open.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace SELREREN.管件表
Public NotInheritable Class PipeFittingTableCatalog
    ''' <summary>
    ''' Captures the number after a "*" with optional spaces between, e.g. "按对应管道单价*0.25计取" captures
    ''' "0.25"; only digits and one optional decimal part are accepted.
    ''' </summary>
    Private Shared ReadOnly MultiplierRegex As New Regex("\*\s*([0-9]+(?:\.[0-9]+)?)", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Storage is read again on each call with no caching, so callers get fresh row objects that
    ''' they can change without touching the catalog.
    ''' </summary>
    Public Shared Function GetSections() As List(Of PipeFittingTableSection)
        Dim importedSections = LoadImportedSections()
        If importedSections IsNot Nothing AndAlso importedSections.Count > 0 Then
            ' Imported data is normalized again here; if every section is dropped (blank titles or
            ' material names), the built-in table below is used instead.
            Dim normalizedImportedSections = AttachFormulaKeys(importedSections)
            If normalizedImportedSections.Count > 0 Then
                Return normalizedImportedSections
            End If
        End If

        ' In the built-in rows the explicit multiplier is 1 plus the supply-rule fraction (e.g.
        ' "*0.25" with "1.25"), except "*1" with "1" and "无" with "1"; the explicit text wins over
        ' the rule text.
        Return AttachFormulaKeys(New List(Of PipeFittingTableSection) From {
            New PipeFittingTableSection With {
                .Title = "暖通专业",
                .Rows = New List(Of PipeFittingTableRow) From {
                    New PipeFittingTableRow With {.MaterialName = "无缝钢管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"},
                    New PipeFittingTableRow With {.MaterialName = "镀锌钢管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.2计取", .FormulaMultiplierText = "1.2"},
                    New PipeFittingTableRow With {.MaterialName = "无缝紫铜管", .LaborDivision = "分歧器甲供，单独计算", .SupplyRule = "无", .FormulaMultiplierText = "1"},
                    New PipeFittingTableRow With {.MaterialName = "无缝钢管（蒸汽）", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"}
                }
            },
            New PipeFittingTableSection With {
                .Title = "给排水专业",
                .Rows = New List(Of PipeFittingTableRow) From {
                    New PipeFittingTableRow With {.MaterialName = "PSP钢塑复合管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"},
                    New PipeFittingTableRow With {.MaterialName = "薄壁不锈钢管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"},
                    New PipeFittingTableRow With {.MaterialName = "UPVC排水管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.5计取", .FormulaMultiplierText = "1.5"},
                    New PipeFittingTableRow With {.MaterialName = "铸铁排水管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*1计取", .FormulaMultiplierText = "1"},
                    New PipeFittingTableRow With {.MaterialName = "无缝钢管（高温排水）", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"},
                    New PipeFittingTableRow With {.MaterialName = "FR-PP静音排水管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.5计取", .FormulaMultiplierText = "1.5"}
                }
            },
            New PipeFittingTableSection With {
                .Title = "医气专业",
                .Rows = New List(Of PipeFittingTableRow) From {
                    New PipeFittingTableRow With {.MaterialName = "脱脂无缝钢管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.05计取", .FormulaMultiplierText = "1.05"},
                    New PipeFittingTableRow With {.MaterialName = "脱脂无缝不锈钢管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.25计取", .FormulaMultiplierText = "1.25"},
                    New PipeFittingTableRow With {.MaterialName = "高强度UPVC管", .LaborDivision = "管件甲供", .SupplyRule = "按对应管道单价*0.1计取", .FormulaMultiplierText = "1.1"}
                }
            }
        })
    End Function

    ''' <summary>
    ''' Replaces all stored imported data. Formula keys are not stored; they are rebuilt from
    ''' position on each load. Input that normalizes to nothing throws instead of clearing the
    ''' table.
    ''' </summary>
    Public Shared Sub SaveImportedSections(sections As IEnumerable(Of PipeFittingTableSection))
        Dim normalized = NormalizeSections(sections)
        If normalized.Count = 0 Then
            Throw New ArgumentException("导入数据不能为空。", NameOf(sections))
        End If

        SaveImportedSectionsToSqlite(normalized)
    End Sub

    ''' <summary>
    ''' Trims, turns full-width parentheses into ASCII ones and removes ASCII spaces, e.g.
    ''' "无缝钢管（蒸汽）" becomes "无缝钢管(蒸汽)"; null or blank input gives "".
    ''' </summary>
    Public Shared Function NormalizeMaterialName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return ""
        Return name.Trim().Replace("（", "(").Replace("）", ")").Replace(" ", "")
    End Function

    ''' <summary>
    ''' True when either the explicit multiplier text parses or one of the two rule texts holds a
    ''' "*number".
    ''' </summary>
    Public Shared Function HasFormulaMultiplier(row As PipeFittingTableRow) As Boolean
        Dim multiplier As Double = 0
        Return TryResolveFormulaMultiplier(row, multiplier)
    End Function

    ''' <summary>
    ''' The first row whose key matches without regard to case decides the result; if that row has
    ''' no resolvable multiplier the search stops and returns False. Each call reloads the sections
    ''' through GetSections.
    ''' </summary>
    Public Shared Function TryGetFormulaMultiplier(formulaKey As String, ByRef multiplier As Double) As Boolean
        multiplier = 0
        If String.IsNullOrWhiteSpace(formulaKey) Then Return False

        For Each section In GetSections()
            For Each row In section.Rows
                If String.Equals(row.FormulaKey, formulaKey, StringComparison.OrdinalIgnoreCase) Then
                    Return TryResolveFormulaMultiplier(row, multiplier)
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Explicit text is returned as written even when it would not parse; otherwise the resolved
    ''' value is formatted with up to four decimals, e.g. 1.25 gives "1.25" and 1 gives "1". A null
    ''' row gives "".
    ''' </summary>
    Public Shared Function GetFormulaMultiplierText(row As PipeFittingTableRow) As String
        Dim explicitText As String = If(row Is Nothing, "", If(row.FormulaMultiplierText, "").Trim())
        If explicitText.Length > 0 Then Return explicitText

        Dim resolvedMultiplier As Double = 0
        If TryResolveFormulaMultiplier(row, resolvedMultiplier) Then
            Return resolvedMultiplier.ToString("0.####", CultureInfo.InvariantCulture)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Example: ("暖通专业", "无缝钢管（蒸汽）", 3) gives "暖通专业|无缝钢管(蒸汽)|3". The index is the row's position
    ''' after normalization, so dropping an earlier row shifts the keys of later rows.
    ''' </summary>
    Public Shared Function BuildFormulaKey(sectionTitle As String, materialName As String, rowIndex As Integer) As String
        Return $"{NormalizeMaterialName(sectionTitle)}|{NormalizeMaterialName(materialName)}|{rowIndex.ToString(CultureInfo.InvariantCulture)}"
    End Function

    ''' <summary>
    ''' Keys are set on the normalized copies, never on the objects passed in.
    ''' </summary>
    Private Shared Function AttachFormulaKeys(sections As IEnumerable(Of PipeFittingTableSection)) As List(Of PipeFittingTableSection)
        Dim normalizedSections = NormalizeSections(sections)

        For Each section In normalizedSections
            ' Row indexes restart at 0 in each section.
            For rowIndex = 0 To section.Rows.Count - 1
                section.Rows(rowIndex).FormulaKey = BuildFormulaKey(section.Title, section.Rows(rowIndex).MaterialName, rowIndex)
            Next
        Next

        Return normalizedSections
    End Function

    ''' <summary>
    ''' Builds new section and row objects with trimmed text. It drops null sections, blank titles,
    ''' null rows and blank material names, then any section left without rows. FormulaKey is not
    ''' copied. Null input gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeSections(sections As IEnumerable(Of PipeFittingTableSection)) As List(Of PipeFittingTableSection)
        Dim normalizedSections As New List(Of PipeFittingTableSection)()
        If sections Is Nothing Then Return normalizedSections

        For Each section In sections
            If section Is Nothing Then Continue For

            Dim sectionTitle As String = If(section.Title, "").Trim()
            If sectionTitle.Length = 0 Then Continue For

            Dim normalizedSection As New PipeFittingTableSection() With {
                .Title = sectionTitle
            }

            If section.Rows IsNot Nothing Then
                For Each row In section.Rows
                    If row Is Nothing Then Continue For

                    Dim materialName As String = If(row.MaterialName, "").Trim()
                    If materialName.Length = 0 Then Continue For

                    normalizedSection.Rows.Add(New PipeFittingTableRow() With {
                        .MaterialName = materialName,
                        .LaborDivision = If(row.LaborDivision, "").Trim(),
                        .SupplyRule = If(row.SupplyRule, "").Trim(),
                        .FormulaMultiplierText = If(row.FormulaMultiplierText, "").Trim()
                    })
                Next
            End If

            If normalizedSection.Rows.Count > 0 Then
                normalizedSections.Add(normalizedSection)
            End If
        Next

        Return normalizedSections
    End Function

    ''' <summary>
    ''' Rule text is consulted only when the explicit text is empty or does not parse. The explicit
    ''' value is used as is, so explicit "0.25" yields 0.25, while "*0.25" in rule text yields 1.25.
    ''' </summary>
    Private Shared Function TryResolveFormulaMultiplier(row As PipeFittingTableRow, ByRef multiplier As Double) As Boolean
        multiplier = 0
        If row Is Nothing Then Return False
        If TryParseMultiplierText(row.FormulaMultiplierText, multiplier) Then Return True
        Return TryResolveMultiplierFromRuleText(row.LaborDivision, row.SupplyRule, multiplier)
    End Function

    ''' <summary>
    ''' The invariant parse runs first; the second try with the current culture and NumberStyles.Any
    ''' also accepts forms the first rejects, such as group separators or currency symbols.
    ''' </summary>
    Private Shared Function TryParseMultiplierText(value As String, ByRef multiplier As Double) As Boolean
        multiplier = 0
        Dim text As String = If(value, "").Trim()
        If text.Length = 0 Then Return False

        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, multiplier) OrElse
               Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, multiplier)
    End Function

    ''' <summary>
    ''' Labor division is checked before supply rule, and only the first "*number" in each text
    ''' counts. A value below 1 is read as a surcharge fraction: "*0.25" gives 1.25. A value of 1 or
    ''' more is used as is: "*1" gives 1 and "*1.5" gives 1.5.
    ''' </summary>
    Private Shared Function TryResolveMultiplierFromRuleText(laborDivision As String, supplyRule As String, ByRef multiplier As Double) As Boolean
        multiplier = 0
        For Each raw In {laborDivision, supplyRule}
            Dim text As String = If(raw, "").Trim()
            If text.Length = 0 Then Continue For

            Dim match = MultiplierRegex.Match(text)
            If Not match.Success Then Continue For

            Dim rawMultiplier As Double = 0
            If Double.TryParse(match.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, rawMultiplier) Then
                multiplier = If(rawMultiplier < 1, 1 + rawMultiplier, rawMultiplier)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when neither store holds usable sections, which makes GetSections use the
    ''' built-in table.
    ''' </summary>
    Private Shared Function LoadImportedSections() As List(Of PipeFittingTableSection)
        Dim sqliteReadFailed As Boolean = False
        Try
            Dim sqliteSections = LoadImportedSectionsFromSqlite()
            If sqliteSections IsNot Nothing AndAlso sqliteSections.Count > 0 Then
                Return sqliteSections
            End If
        Catch
            ' Any SQLite error is swallowed here; the flag only controls whether the XML data is
            ' copied into the database below.
            sqliteReadFailed = True
        End Try

        ' XML is read both when the database holds no sections and when the database read threw.
        Dim importedSections = LoadImportedSectionsFromLegacyXml()
        If importedSections Is Nothing OrElse importedSections.Count = 0 Then Return Nothing

        ' Successfully read XML data is copied into SQLite so later loads use the database, but only
        ' when the database read itself succeeded. If the copy fails, the XML is simply read again next time.
        If Not sqliteReadFailed Then
            Try
                ' These are the XML sections as read, so rows with blank material names are saved
                ' too; they are dropped later by normalization in GetSections. A failed save
                ' leaves any earlier database content in place.
                SaveImportedSectionsToSqlite(importedSections)
            Catch
            End Try
        End If

        Return importedSections
    End Function

    ''' <summary>
    ''' Expects "section" elements with a "title" attribute under the root, each holding "row"
    ''' elements with four attributes; missing attributes become "". Any load or parse error,
    ''' including a document without a root, returns Nothing.
    ''' </summary>
    Private Shared Function LoadImportedSectionsFromLegacyXml() As List(Of PipeFittingTableSection)
        Dim filePath = GetLegacyDataFilePath()
        If Not File.Exists(filePath) Then Return Nothing

        Try
            Dim document = XDocument.Load(filePath)
            Dim sections As New List(Of PipeFittingTableSection)()

            For Each sectionElement In document.Root.Elements("section")
                Dim section As New PipeFittingTableSection() With {
                    .Title = GetAttributeValue(sectionElement, "title")
                }

                For Each rowElement In sectionElement.Elements("row")
                    section.Rows.Add(New PipeFittingTableRow() With {
                        .MaterialName = GetAttributeValue(rowElement, "materialName"),
                        .LaborDivision = GetAttributeValue(rowElement, "laborDivision"),
                        .SupplyRule = GetAttributeValue(rowElement, "supplyRule"),
                        .FormulaMultiplierText = GetAttributeValue(rowElement, "formulaMultiplierText")
                    })
                Next

                ' Rows are kept even with blank material names; only untitled or empty sections
                ' are skipped.
                If Not String.IsNullOrWhiteSpace(section.Title) AndAlso section.Rows.Count > 0 Then
                    sections.Add(section)
                End If
            Next

            Return If(sections.Count = 0, Nothing, sections)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses two queries on one connection. Sections are read in sort_order then id order and
    ''' indexed by id. Rows, read in section_id, sort_order, id order, are then appended to their
    ''' section, so the order within each section follows sort_order.
    ''' </summary>
    Private Shared Function LoadImportedSectionsFromSqlite() As List(Of PipeFittingTableSection)
        Dim sections As New List(Of PipeFittingTableSection)()
        Dim sectionById As New Dictionary(Of Long, PipeFittingTableSection)()

        Using connection = AppDataSqliteDatabase.OpenConnection()
            Using command As New SQLite.SQLiteCommand("SELECT id, title FROM pipe_fitting_sections ORDER BY sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sectionId = reader.GetInt64(0)
                        Dim section As New PipeFittingTableSection() With {
                            .Title = If(reader.IsDBNull(1), "", reader.GetString(1).Trim())
                        }
                        sectionById(sectionId) = section
                        sections.Add(section)
                    End While
                End Using
            End Using

            ' Returning here disposes the connection through the enclosing Using.
            If sections.Count = 0 Then Return Nothing

            Using command As New SQLite.SQLiteCommand("SELECT section_id, material_name, labor_division, supply_rule, formula_multiplier_text FROM pipe_fitting_rows ORDER BY section_id, sort_order, id;", connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim sectionId = reader.GetInt64(0)
                        ' Rows pointing at a section id that the first query did not return are
                        ' ignored.
                        If Not sectionById.ContainsKey(sectionId) Then Continue While

                        Dim materialName = If(reader.IsDBNull(1), "", reader.GetString(1).Trim())
                        Dim laborDivision = If(reader.IsDBNull(2), "", reader.GetString(2).Trim())
                        Dim supplyRule = If(reader.IsDBNull(3), "", reader.GetString(3).Trim())
                        Dim formulaMultiplierText = If(reader.IsDBNull(4), "", reader.GetString(4).Trim())

                        sectionById(sectionId).Rows.Add(New PipeFittingTableRow() With {
                            .MaterialName = materialName,
                            .LaborDivision = laborDivision,
                            .SupplyRule = supplyRule,
                            .FormulaMultiplierText = formulaMultiplierText
                        })
                    End While
                End Using
            End Using
        End Using

        ' The filter runs after rows are attached, so a titled section with no rows is also
        ' removed.
        sections = sections.Where(Function(section) Not String.IsNullOrWhiteSpace(section.Title) AndAlso section.Rows.Count > 0).ToList()
        Return If(sections.Count = 0, Nothing, sections)
    End Function

    ''' <summary>
    ''' All work runs in one transaction: if any delete or insert throws, the transaction is
    ''' disposed without Commit and the earlier contents are kept. Rows are deleted before the
    ''' sections that their section_id refers to.
    ''' </summary>
    Private Shared Sub SaveImportedSectionsToSqlite(sections As List(Of PipeFittingTableSection))
        Using connection = AppDataSqliteDatabase.OpenConnection()
            Using transaction = connection.BeginTransaction()
                Using deleteRows As New SQLite.SQLiteCommand("DELETE FROM pipe_fitting_rows;", connection, transaction)
                    deleteRows.ExecuteNonQuery()
                End Using

                Using deleteSections As New SQLite.SQLiteCommand("DELETE FROM pipe_fitting_sections;", connection, transaction)
                    deleteSections.ExecuteNonQuery()
                End Using

                ' The trailing "SELECT last_insert_rowid()" makes ExecuteScalar return the new
                ' section's id, which becomes section_id for its rows.
                Using insertSectionCommand As New SQLite.SQLiteCommand("INSERT INTO pipe_fitting_sections(sort_order, title) VALUES (@sortOrder, @title); SELECT last_insert_rowid();", connection, transaction),
                      insertRowCommand As New SQLite.SQLiteCommand("INSERT INTO pipe_fitting_rows(section_id, sort_order, material_name, labor_division, supply_rule, formula_multiplier_text) VALUES (@sectionId, @sortOrder, @materialName, @laborDivision, @supplyRule, @formulaMultiplierText);", connection, transaction)

                    ' Parameters are declared once; the loops below only change their values
                    ' before each execution.
                    insertSectionCommand.Parameters.Add("@sortOrder", Data.DbType.Int32)
                    insertSectionCommand.Parameters.Add("@title", Data.DbType.String)
                    insertRowCommand.Parameters.Add("@sectionId", Data.DbType.Int64)
                    insertRowCommand.Parameters.Add("@sortOrder", Data.DbType.Int32)
                    insertRowCommand.Parameters.Add("@materialName", Data.DbType.String)
                    insertRowCommand.Parameters.Add("@laborDivision", Data.DbType.String)
                    insertRowCommand.Parameters.Add("@supplyRule", Data.DbType.String)
                    insertRowCommand.Parameters.Add("@formulaMultiplierText", Data.DbType.String)

                    For sectionIndex = 0 To sections.Count - 1
                        Dim section = sections(sectionIndex)
                        ' sort_order stores the list position, so the ORDER BY in the loader gives
                        ' back the same sequence.
                        insertSectionCommand.Parameters("@sortOrder").Value = sectionIndex
                        insertSectionCommand.Parameters("@title").Value = If(section.Title, "")
                        Dim sectionId = Convert.ToInt64(insertSectionCommand.ExecuteScalar(), CultureInfo.InvariantCulture)

                        For rowIndex = 0 To section.Rows.Count - 1
                            Dim row = section.Rows(rowIndex)
                            insertRowCommand.Parameters("@sectionId").Value = sectionId
                            insertRowCommand.Parameters("@sortOrder").Value = rowIndex
                            insertRowCommand.Parameters("@materialName").Value = If(row.MaterialName, "")
                            insertRowCommand.Parameters("@laborDivision").Value = If(row.LaborDivision, "")
                            insertRowCommand.Parameters("@supplyRule").Value = If(row.SupplyRule, "")
                            insertRowCommand.Parameters("@formulaMultiplierText").Value = If(row.FormulaMultiplierText, "")
                            insertRowCommand.ExecuteNonQuery()
                        Next
                    Next
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The legacy XML file lives in the same data folder that AppDataSqliteDatabase reports.
    ''' </summary>
    Private Shared Function GetLegacyDataFilePath() As String
        Return Path.Combine(AppDataSqliteDatabase.GetDataFolderPath(), "PipeFittingTableData.xml")
    End Function

    ''' <summary>
    ''' A null element or missing attribute gives ""; values are trimmed.
    ''' </summary>
    Private Shared Function GetAttributeValue(element As XElement, attributeName As String) As String
        If element Is Nothing Then Return ""
        Dim attribute = element.Attribute(attributeName)
        Return If(attribute Is Nothing, "", If(attribute.Value, "").Trim())
    End Function
End Class

''' <summary>
''' FormulaKey is filled only by the catalog's key attachment and is never saved or read from
''' storage.
''' </summary>
Public Class PipeFittingTableRow
    Public Property MaterialName As String
    Public Property LaborDivision As String
    Public Property SupplyRule As String
    Public Property FormulaMultiplierText As String
    Public Property FormulaKey As String
End Class

Public Class PipeFittingTableSection
    Public Property Title As String
    ''' <summary>
    ''' Starts as an empty list so loaders can add rows without a null check.
    ''' </summary>
    Public Property Rows As List(Of PipeFittingTableRow) = New List(Of PipeFittingTableRow)
End Class

Public Class PipeFittingWriteResult
    Public Property AnyWritten As Boolean
    Public Property TotalCells As Integer
    Public Property CandidateCells As Integer
    Public Property FailedCandidateCells As Integer
    Public Property LastError As String
End Class

Public Class PipeFittingTemplateImportResult
    Public Property SectionCount As Integer
    Public Property RowCount As Integer
End Class

''' <summary>
''' Holds the Excel application for writing formulas and a copy of the sections that is loaded in
''' the constructor and reloaded only by RefreshSections.
''' </summary>
Public Class PipeFittingTableViewModel
    Private ReadOnly _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _sections As List(Of PipeFittingTableSection)

    Public Sub New(app As Microsoft.Office.Interop.Excel.Application)
        _excelApp = app
        RefreshSections()
    End Sub

    Public ReadOnly Property Sections As List(Of PipeFittingTableSection)
        Get
            ' Never returns Nothing, so callers can enumerate it directly.
            Return If(_sections, New List(Of PipeFittingTableSection)())
        End Get
    End Property

    Public Sub RefreshSections()
        _sections = PipeFittingTableCatalog.GetSections()
    End Sub

    ''' <summary>
    ''' Adds row counts across sections; the built-in table has 3 sections with 4 + 6 + 3 rows,
    ''' giving "共 3 个专业分区 / 13 条规则…".
    ''' </summary>
    Public Function GetSummaryText() As String
        Dim currentSections = Sections
        Dim ruleCount = currentSections.Sum(Function(section) section.Rows.Count)
        Return "共 " & currentSections.Count.ToString() & " 个专业分区 / " & ruleCount.ToString() & " 条规则，导入模板会覆盖当前自定义内容。"
    End Function

    Public Sub ExportTemplate(savePath As String)
        PipeFittingTableTemplateService.ExportTemplate(savePath)
    End Sub

    ''' <summary>
    ''' Sections are reloaded after the import so the view shows the new data; if the import throws,
    ''' the reload is skipped and the old sections remain.
    ''' </summary>
    Public Function ImportTemplate(filePath As String) As PipeFittingTemplateImportResult
        Dim result = PipeFittingTableTemplateService.ImportTemplate(filePath)
        RefreshSections()
        Return result
    End Function

    ''' <summary>
    ''' Passes the stored Excel application together with the chosen row's formula key.
    ''' </summary>
    Public Function ApplySelection(formulaKey As String) As PipeFittingWriteResult
        Return PipeFittingFormulaWriter.ApplySelection(_excelApp, formulaKey)
    End Function
End Class

''' <summary>
''' Keeps one shared dialog reference so repeated Execute calls bring the open dialog forward
''' instead of opening another.
''' </summary>
Public Class PipeFittingTableModule
    Private Shared _currentDialog As PipeFittingTableWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' IsDisposed also covers a dialog that was disposed without its FormClosed handler
            ' clearing the reference.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim app = Globals.ThisAddIn.Application
            Dim viewModel As New PipeFittingTableViewModel(app)
            _currentDialog = New PipeFittingTableWinFormsDialog(viewModel)
            ' Clearing the reference on close lets the next Execute build a new view model, which
            ' reloads the sections.
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                                     _currentDialog = Nothing
                                                 End Sub
            ' Show is modeless, so Execute returns at once while the dialog stays open.
            _currentDialog.Show()
        Catch ex As Exception
            ' Any failure while creating or showing the dialog is reported in a message box and
            ' not rethrown.
            MessageBox.Show("操作失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub
End Class
End Namespace
