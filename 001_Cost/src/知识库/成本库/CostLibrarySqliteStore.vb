' Persists a cost library snapshot and a keywords text in relational SQLite tables. The snapshot
' holds headers, per-file node trees with items and fields, and write-back settings, and it
' converts both to and from an XML document shape and an in-memory LoadSnapshot object. Each
' snapshot save opens its own connection and transaction, wipes the affected tables, reinserts
' every row with per-level sort_order counters, and stamps a store-state timestamp row. Each read
' loads a table in a single query, groups the rows into dictionaries keyed by parent id, and
' rebuilds the trees recursively. Before any snapshot or keywords read, content still held as one
' whole document in knowledge_base_documents is imported once and then deleted; separate entry
' points can also import from files on disk.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace 知识库.成本库
''' <summary>
''' Shared-only gateway: all state lives in the database reached through AppDataSqliteDatabase, so
''' there is nothing to reset between calls besides the key constants below.
''' </summary>
Public NotInheritable Class CostLibrarySqliteStore
    ''' <summary>
    ''' Store-state key whose row marks that a relational snapshot exists; its value is the UTC save
    ''' time in round-trip ("o") format. ClearSnapshotTables deletes this same key by literal text,
    ''' so the two spellings must stay equal.
    ''' </summary>
    Private Const SnapshotStateKey As String = "cost_library_snapshot_updated_utc"
    ''' <summary>
    ''' Store-state key whose value is the whole keywords text.
    ''' </summary>
    Private Const KeywordsStateKey As String = "cost_library_keywords"
    ''' <summary>
    ''' Key of the older whole-document row in knowledge_base_documents, which
    ''' EnsureSnapshotMigratedFromLegacyDocument imports and which every snapshot save deletes.
    ''' </summary>
    Private Const LegacySnapshotDocumentKey As String = "cost_library_snapshot"
    ''' <summary>
    ''' Same text as KeywordsStateKey but looked up in knowledge_base_documents rather than the
    ''' state table, so either constant names the old keywords row.
    ''' </summary>
    Private Const LegacyKeywordsDocumentKey As String = "cost_library_keywords"

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Snapshot and keywords share the application's single SQLite file, so this simply returns its
    ''' path.
    ''' </summary>
    Public Shared Function GetStorageFilePath() As String
        Return AppDataSqliteDatabase.GetDatabaseFilePath()
    End Function

    ''' <summary>
    ''' Returns the newest write time among the database file and its SQLite -wal and -shm
    ''' companions, since in write-ahead-log mode a commit may touch only the -wal file. Returns
    ''' DateTime.MinValue when the main file is absent, so callers can compare times without a null
    ''' check.
    ''' </summary>
    Public Shared Function GetStorageLastWriteUtc() As DateTime
        Dim dbPath As String = GetStorageFilePath()
        If Not File.Exists(dbPath) Then Return DateTime.MinValue

        Dim lastWriteUtc As DateTime = File.GetLastWriteTimeUtc(dbPath)
        ' Errors reading the companion files are swallowed; the main file's time already gathered
        ' is still returned.
        Try
            Dim walPath As String = dbPath & "-wal"
            If File.Exists(walPath) Then
                Dim walWriteUtc As DateTime = File.GetLastWriteTimeUtc(walPath)
                If walWriteUtc > lastWriteUtc Then lastWriteUtc = walWriteUtc
            End If

            Dim shmPath As String = dbPath & "-shm"
            If File.Exists(shmPath) Then
                Dim shmWriteUtc As DateTime = File.GetLastWriteTimeUtc(shmPath)
                If shmWriteUtc > lastWriteUtc Then lastWriteUtc = shmWriteUtc
            End If
        Catch
        End Try

        Return lastWriteUtc
    End Function

    ''' <summary>
    ''' Runs the legacy import first, so a store holding only the old document row reports true once
    ''' that row has been converted.
    ''' </summary>
    Public Shared Function HasSnapshot() As Boolean
        EnsureSnapshotMigratedFromLegacyDocument()
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            ' A snapshot counts as present if the timestamp row exists or any file, node or item
            ' row exists; header rows or write-back rows alone do not count.
            Return HasState(connection, SnapshotStateKey) OrElse HasRelationalSnapshotData(connection)
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds the XML form from the relational tables; returns Nothing when no snapshot exists,
    ''' by the same test as HasSnapshot.
    ''' </summary>
    Public Shared Function LoadSnapshotDocument() As XDocument
        EnsureSnapshotMigratedFromLegacyDocument()
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            If Not HasState(connection, SnapshotStateKey) AndAlso Not HasRelationalSnapshotData(connection) Then
                Return Nothing
            End If

            Return BuildSnapshotDocument(connection)
        End Using
    End Function

    ''' <summary>
    ''' Rebuilds the in-memory LoadSnapshot form; returns Nothing when no snapshot exists.
    ''' </summary>
    Public Shared Function LoadSnapshotState() As LoadSnapshot
        EnsureSnapshotMigratedFromLegacyDocument()
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            If Not HasState(connection, SnapshotStateKey) AndAlso Not HasRelationalSnapshotData(connection) Then
                Return Nothing
            End If

            Return BuildSnapshotState(connection)
        End Using
    End Function

    ''' <summary>
    ''' Replaces the whole snapshot with the document's content in one transaction. If any step
    ''' throws, the transaction is disposed without being committed and the earlier contents remain.
    ''' </summary>
    Public Shared Sub SaveSnapshotDocument(document As XDocument)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                SaveSnapshotDocumentCore(connection, transaction, document)
                ' Removing the legacy row in the same transaction keeps
                ' EnsureSnapshotMigratedFromLegacyDocument from importing it again over newer
                ' data.
                DeleteLegacyDocument(connection, transaction, LegacySnapshotDocumentKey)
                ' Written after the core save because ClearSnapshotTables deleted this key; the
                ' fresh timestamp row is what HasState looks for.
                UpsertState(connection, transaction, SnapshotStateKey, DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same sequence as SaveSnapshotDocument but from the object model; both shapes end up as the
    ''' same kind of table rows.
    ''' </summary>
    Public Shared Sub SaveSnapshotState(snapshot As LoadSnapshot)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))

        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                SaveSnapshotStateCore(connection, transaction, snapshot)
                DeleteLegacyDocument(connection, transaction, LegacySnapshotDocumentKey)
                UpsertState(connection, transaction, SnapshotStateKey, DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Replaces only the write-back settings, field mappings and Excel headers; nodes, items, files
    ''' and headers are left untouched. The snapshot timestamp is still refreshed, so after this
    ''' call HasSnapshot is true even if no tree was ever saved.
    ''' </summary>
    Public Shared Sub SaveWritebackSettingsState(snapshot As LoadSnapshot)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))

        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                ClearWritebackSettingsTables(connection, transaction)
                SaveWritebackSettings(connection, transaction, snapshot)
                DeleteLegacyDocument(connection, transaction, LegacySnapshotDocumentKey)
                UpsertState(connection, transaction, SnapshotStateKey, DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Imports the old document row first if no state row exists; returns an empty string when no
    ''' keywords were ever saved.
    ''' </summary>
    Public Shared Function LoadKeywordsText() As String
        EnsureKeywordsMigratedFromLegacyDocument()
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            Return GetStateValue(connection, KeywordsStateKey)
        End Using
    End Function

    ''' <summary>
    ''' Nothing is stored as an empty string, so even a saved empty value creates the state row that
    ''' stops the legacy import from running again.
    ''' </summary>
    Public Shared Sub SaveKeywordsText(content As String)
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            Using transaction As SQLiteTransaction = connection.BeginTransaction()
                UpsertState(connection, transaction, KeywordsStateKey, If(content, ""))
                ' KeywordsStateKey has the same text as LegacyKeywordsDocumentKey, so this removes
                ' the old keywords row inside the same transaction.
                DeleteLegacyDocument(connection, transaction, KeywordsStateKey)
                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Imports an XML snapshot from the first listed file that exists and that loads and saves
    ''' without error, then stops. Does nothing when a snapshot already exists or the list is
    ''' Nothing. Failures are swallowed and the next path is tried: with paths A (missing), B
    ''' (malformed) and C (valid), C is imported.
    ''' </summary>
    Public Shared Sub MigrateLegacySnapshotIfNeeded(candidatePaths As IEnumerable(Of String))
        If HasSnapshot() OrElse candidatePaths Is Nothing Then Return

        For Each candidate As String In candidatePaths
            Try
                If String.IsNullOrWhiteSpace(candidate) OrElse Not File.Exists(candidate) Then Continue For
                SaveSnapshotDocument(XDocument.Load(candidate))
                Return
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Imports a UTF-8 text file only when the stored keywords are blank. LoadKeywordsText runs the
    ''' in-database legacy import first, so a non-blank old row takes precedence over the file. Read
    ''' failures are ignored.
    ''' </summary>
    Public Shared Sub MigrateLegacyKeywordsIfNeeded(candidatePath As String)
        If Not String.IsNullOrWhiteSpace(LoadKeywordsText()) Then Return
        If String.IsNullOrWhiteSpace(candidatePath) OrElse Not File.Exists(candidatePath) Then Return

        Try
            SaveKeywordsText(File.ReadAllText(candidatePath, Encoding.UTF8))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Converts the old whole-document row into relational rows once. Nothing happens when the
    ''' timestamp row already exists or the legacy text is blank. The text is read on a connection
    ''' that is closed before SaveSnapshotDocument opens its own. A malformed document makes
    ''' XDocument.Parse throw to whoever called the public load method.
    ''' </summary>
    Private Shared Sub EnsureSnapshotMigratedFromLegacyDocument()
        Dim documentText As String = ""
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            If HasState(connection, SnapshotStateKey) Then Return
            documentText = LoadLegacyDocumentText(connection, LegacySnapshotDocumentKey)
        End Using

        If Not String.IsNullOrWhiteSpace(documentText) Then
            SaveSnapshotDocument(XDocument.Parse(documentText))
        End If
    End Sub

    ''' <summary>
    ''' Keywords counterpart: copies the old row's text into the state table, and SaveKeywordsText
    ''' then deletes the old row in its transaction.
    ''' </summary>
    Private Shared Sub EnsureKeywordsMigratedFromLegacyDocument()
        Dim documentText As String = ""
        Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
            If HasState(connection, KeywordsStateKey) Then Return
            documentText = LoadLegacyDocumentText(connection, LegacyKeywordsDocumentKey)
        End Using

        If Not String.IsNullOrWhiteSpace(documentText) Then
            SaveKeywordsText(documentText)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the object model. Every table is read up front into lookups keyed by parent id and
    ''' the trees are then assembled in memory, so the number of queries does not grow with the
    ''' number of nodes.
    ''' </summary>
    Private Shared Function BuildSnapshotState(connection As SQLiteConnection) As LoadSnapshot
        Dim snapshot As New LoadSnapshot()
        snapshot.Data = New CostLibraryData()
        snapshot.PerFileMapping = New Dictionary(Of String, Dictionary(Of String, Tuple(Of Boolean, String)))(StringComparer.OrdinalIgnoreCase)
        snapshot.ExcelHeaderNames = New List(Of String)()
        snapshot.ExcelHeaderColumns = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        ' Headers with a NULL file_id form the library-wide list and are added first.
        Dim headerLookup As Dictionary(Of String, List(Of HeaderRecord)) = BuildHeaderLookup(LoadHeaderRecords(connection))

        For Each headerName As String In GetHeaderValues(headerLookup, Nothing)
            snapshot.Data.Headers.Add(headerName)
        Next

        Dim fileRecords As List(Of FileRecord) = LoadFileRecords(connection)
        Dim nodeLookup As Dictionary(Of String, List(Of NodeRecord)) = BuildNodeLookup(LoadNodeRecords(connection))
        Dim itemLookup As Dictionary(Of Long, List(Of ItemRecord)) = BuildItemLookup(LoadItemRecords(connection))
        Dim fieldLookup As Dictionary(Of Long, List(Of FieldRecord)) = BuildFieldLookup(LoadFieldRecords(connection))

        ' When file rows exist, only nodes filed under a file id are read. Otherwise the roots are
        ' the nodes with both file_id and parent_id NULL.
        If fileRecords.Count > 0 Then
            For Each fileRecord As FileRecord In fileRecords
                Dim fileNode As New FileNode()
                fileNode.FileName = fileRecord.FileName

                For Each headerName As String In GetHeaderValues(headerLookup, fileRecord.Id)
                    fileNode.Headers.Add(headerName)
                    ' Each file's headers are merged into the library-wide list without
                    ' duplicates, keeping first-seen order. For example, global [A] with file1
                    ' [A,B] and file2 [C,B] gives [A,B,C].
                    If Not snapshot.Data.Headers.Contains(headerName) Then
                        snapshot.Data.Headers.Add(headerName)
                    End If
                Next

                ' The same CostNode instances go into both the file's RootNodes and the
                ' library-wide RootNodes, so an edit made through one list shows through the
                ' other.
                For Each costNode As CostNode In BuildCostNodes(nodeLookup, itemLookup, fieldLookup, fileRecord.Id, Nothing, fileRecord.FileName)
                    fileNode.RootNodes.Add(costNode)
                    snapshot.Data.RootNodes.Add(costNode)
                Next

                snapshot.Data.FileNodes.Add(fileNode)
            Next
        Else
            For Each costNode As CostNode In BuildCostNodes(nodeLookup, itemLookup, fieldLookup, Nothing, Nothing, Nothing)
                snapshot.Data.RootNodes.Add(costNode)
            Next
        End If

        Dim writebackRecord As WritebackSettingsRecord = LoadWritebackSettingsRecord(connection)
        ' Without a settings row, the write-back properties keep whatever values a new
        ' LoadSnapshot starts with.
        If writebackRecord IsNot Nothing Then
            snapshot.WritebackModeText = writebackRecord.ModeText
            snapshot.HeaderRowIndex = writebackRecord.HeaderRowIndex
            snapshot.QuotaQuantityColumn = writebackRecord.QuotaQuantityColumn
            snapshot.QuotaMaterialLossColumn = writebackRecord.QuotaMaterialLossColumn
            snapshot.QuotaUnitColumn = writebackRecord.QuotaUnitColumn
        End If

        ' Each mapping group becomes a dictionary keyed case-insensitively by library field, and a
        ' later duplicate field overwrites an earlier one. The group's file name keys
        ' PerFileMapping, so two groups whose names differ only in case end up as one entry, with
        ' the later group winning.
        Dim mappingLookup As Dictionary(Of Long, List(Of FieldMappingRecord)) = BuildFieldMappingLookup(LoadFieldMappingRecords(connection))
        For Each mappingGroup As MappingGroupRecord In LoadMappingGroupRecords(connection)
            Dim mapping As New Dictionary(Of String, Tuple(Of Boolean, String))(StringComparer.OrdinalIgnoreCase)
            Dim fieldMappings As List(Of FieldMappingRecord) = Nothing
            If mappingLookup.TryGetValue(mappingGroup.Id, fieldMappings) Then
                For Each fieldMapping As FieldMappingRecord In fieldMappings
                    mapping(fieldMapping.LibraryField) = Tuple.Create(fieldMapping.Enabled, fieldMapping.ExcelHeader)
                Next
            End If
            snapshot.PerFileMapping(If(mappingGroup.FileName, "")) = mapping
        Next

        ' ExcelHeaderNames keeps every name in stored order, duplicates included, while
        ' ExcelHeaderColumns keeps only the first column index seen for a name (case-insensitive).
        ' For example, rows (编号,1) and (编号,4) give names [编号,编号] and column 1.
        For Each excelHeader As ExcelHeaderRecord In LoadExcelHeaderRecords(connection)
            snapshot.ExcelHeaderNames.Add(excelHeader.HeaderName)
            If Not snapshot.ExcelHeaderColumns.ContainsKey(excelHeader.HeaderName) Then
                snapshot.ExcelHeaderColumns(excelHeader.HeaderName) = excelHeader.ColumnIndex
            End If
        Next

        Return snapshot
    End Function

    ''' <summary>
    ''' Rebuilds the XML form using the element and attribute names SaveSnapshotDocumentCore reads,
    ''' so a loaded document can be saved back.
    ''' </summary>
    Private Shared Function BuildSnapshotDocument(connection As SQLiteConnection) As XDocument
        Dim root As New XElement("成本库数据")
        Dim headerLookup As Dictionary(Of String, List(Of HeaderRecord)) = BuildHeaderLookup(LoadHeaderRecords(connection))
        ' The root 表头 element is always written, and is empty when there are no global headers.
        root.Add(CreateHeadersElement(GetHeaderValues(headerLookup, Nothing)))

        Dim fileRecords As List(Of FileRecord) = LoadFileRecords(connection)
        Dim nodeLookup As Dictionary(Of String, List(Of NodeRecord)) = BuildNodeLookup(LoadNodeRecords(connection))
        Dim itemLookup As Dictionary(Of Long, List(Of ItemRecord)) = BuildItemLookup(LoadItemRecords(connection))
        Dim fieldLookup As Dictionary(Of Long, List(Of FieldRecord)) = BuildFieldLookup(LoadFieldRecords(connection))

        ' Nodes go under 文件列表/文件 when file rows exist and directly under the root otherwise,
        ' mirroring the two branches of SaveSnapshotDocumentCore.
        If fileRecords.Count > 0 Then
            Dim filesElement As New XElement("文件列表")
            For Each fileRecord As FileRecord In fileRecords
                Dim fileElement As New XElement("文件")
                fileElement.SetAttributeValue("名称", fileRecord.FileName)

                Dim fileHeaders As List(Of String) = GetHeaderValues(headerLookup, fileRecord.Id)
                ' A file's 表头 element is written only when that file has headers.
                If fileHeaders.Count > 0 Then
                    fileElement.Add(CreateHeadersElement(fileHeaders))
                End If

                For Each nodeElement As XElement In BuildNodeElements(nodeLookup, itemLookup, fieldLookup, fileRecord.Id, Nothing)
                    fileElement.Add(nodeElement)
                Next

                filesElement.Add(fileElement)
            Next

            root.Add(filesElement)
        Else
            For Each nodeElement As XElement In BuildNodeElements(nodeLookup, itemLookup, fieldLookup, Nothing, Nothing)
                root.Add(nodeElement)
            Next
        End If

        Dim writebackRecord As WritebackSettingsRecord = LoadWritebackSettingsRecord(connection)
        ' Write-back settings, mappings and Excel headers are exported only when the settings row
        ' with id 1 exists.
        If writebackRecord IsNot Nothing Then
            Dim writebackElement As New XElement("写回设置")
            writebackElement.Add(New XElement("模式", writebackRecord.ModeText))
            writebackElement.Add(New XElement("表头行", writebackRecord.HeaderRowIndex.ToString(CultureInfo.InvariantCulture)))
            writebackElement.Add(New XElement("工程量列", writebackRecord.QuotaQuantityColumn))
            writebackElement.Add(New XElement("材料损耗列", writebackRecord.QuotaMaterialLossColumn))
            writebackElement.Add(New XElement("计量单位列", writebackRecord.QuotaUnitColumn))

            Dim mappingElement As New XElement("字段映射")
            Dim mappingLookup As Dictionary(Of Long, List(Of FieldMappingRecord)) = BuildFieldMappingLookup(LoadFieldMappingRecords(connection))
            For Each mappingGroup As MappingGroupRecord In LoadMappingGroupRecords(connection)
                Dim fileMappingElement As New XElement("文件映射")
                ' Stored file names are never Nothing after ReadString, so the 文件 attribute is
                ' always written, possibly empty.
                fileMappingElement.SetAttributeValue("文件", mappingGroup.FileName)

                Dim fieldMappings As List(Of FieldMappingRecord) = Nothing
                If mappingLookup.TryGetValue(mappingGroup.Id, fieldMappings) Then
                    For Each fieldMapping As FieldMappingRecord In fieldMappings
                        Dim fieldElement As New XElement("映射")
                        fieldElement.SetAttributeValue("字段", fieldMapping.LibraryField)
                        ' Enabled flags are written as "1" or "0", the form the save path parses.
                        fieldElement.SetAttributeValue("启用", If(fieldMapping.Enabled, "1", "0"))
                        fieldElement.SetAttributeValue("列名", fieldMapping.ExcelHeader)
                        fileMappingElement.Add(fieldElement)
                    Next
                End If

                mappingElement.Add(fileMappingElement)
            Next

            writebackElement.Add(mappingElement)

            Dim excelHeaderElement As New XElement("Excel表头")
            Dim excelHeaders As List(Of ExcelHeaderRecord) = LoadExcelHeaderRecords(connection)
            ' The Excel表头 element is added only when header rows exist, whereas 字段映射 is always
            ' present inside 写回设置.
            If excelHeaders.Count > 0 Then
                For Each headerRecord As ExcelHeaderRecord In excelHeaders
                    Dim colElem As New XElement("列", headerRecord.HeaderName)
                    colElem.SetAttributeValue("列号", headerRecord.ColumnIndex.ToString(CultureInfo.InvariantCulture))
                    excelHeaderElement.Add(colElem)
                Next

                writebackElement.Add(excelHeaderElement)
            End If

            root.Add(writebackElement)
        End If

        Return New XDocument(New XDeclaration("1.0", "utf-8", "yes"), root)
    End Function

    ''' <summary>
    ''' Saves the XML form. The document must have a root element. Every snapshot table is cleared
    ''' first, so anything the document lacks ends up with no rows rather than keeping its old ones.
    ''' </summary>
    Private Shared Sub SaveSnapshotDocumentCore(connection As SQLiteConnection, transaction As SQLiteTransaction, document As XDocument)
        If document.Root Is Nothing Then Throw New InvalidOperationException("知识库快照缺少根节点。")

        ClearSnapshotTables(connection, transaction)
        SaveHeaders(connection, transaction, document.Root.Element("表头"), Nothing)

        ' A 文件列表 element switches to per-file storage; without it, nodes sit directly under the
        ' root with a NULL file id. Nodes placed directly under the root are not read when 文件列表 is
        ' present.
        Dim filesElement As XElement = document.Root.Element("文件列表")
        If filesElement IsNot Nothing Then
            Dim fileOrder As Integer = 0
            For Each fileElement As XElement In filesElement.Elements("文件")
                ' A file without a 名称 attribute is stored as 未命名文件. The file and node order
                ' counters restart at 0 for each level so that reads can sort siblings.
                Dim fileId As Long = InsertFile(connection, transaction, fileOrder, GetAttributeValue(fileElement, "名称", "未命名文件"))
                SaveHeaders(connection, transaction, fileElement.Element("表头"), fileId)

                Dim nodeOrder As Integer = 0
                For Each nodeElement As XElement In fileElement.Elements("节点")
                    SaveNode(connection, transaction, nodeElement, fileId, Nothing, nodeOrder)
                    nodeOrder += 1
                Next

                fileOrder += 1
            Next
        Else
            Dim nodeOrder As Integer = 0
            For Each nodeElement As XElement In document.Root.Elements("节点")
                SaveNode(connection, transaction, nodeElement, Nothing, Nothing, nodeOrder)
                nodeOrder += 1
            Next
        End If

        SaveWritebackSettings(connection, transaction, document.Root.Element("写回设置"))
    End Sub

    ''' <summary>
    ''' Saves the object model. When FileNodes is non-empty it takes precedence and Data.RootNodes
    ''' is not written. BuildSnapshotState fills both lists with the same nodes, so writing both
    ''' would store each node twice.
    ''' </summary>
    Private Shared Sub SaveSnapshotStateCore(connection As SQLiteConnection, transaction As SQLiteTransaction, snapshot As LoadSnapshot)
        ClearSnapshotTables(connection, transaction)

        Dim data As CostLibraryData = snapshot.Data
        ' A missing Data is treated as an empty library, so the tables are still cleared and the
        ' write-back settings are still saved.
        If data Is Nothing Then data = New CostLibraryData()

        SaveHeaders(connection, transaction, data.Headers, Nothing)

        If data.FileNodes IsNot Nothing AndAlso data.FileNodes.Count > 0 Then
            Dim fileOrder As Integer = 0
            For Each fileNode As FileNode In data.FileNodes
                ' A Nothing entry in FileNodes still gets a file row with an empty name, which
                ' keeps the file order positions aligned.
                Dim fileId As Long = InsertFile(connection, transaction, fileOrder, If(If(fileNode IsNot Nothing, fileNode.FileName, ""), ""))
                SaveHeaders(connection, transaction, If(If(fileNode IsNot Nothing, fileNode.Headers, Nothing), New List(Of String)()), fileId)

                Dim nodeOrder As Integer = 0
                If fileNode IsNot Nothing AndAlso fileNode.RootNodes IsNot Nothing Then
                    For Each costNode As CostNode In fileNode.RootNodes
                        SaveNode(connection, transaction, costNode, fileId, Nothing, nodeOrder, If(fileNode.FileName, ""))
                        nodeOrder += 1
                    Next
                End If

                fileOrder += 1
            Next
        ElseIf data.RootNodes IsNot Nothing Then
            Dim nodeOrder As Integer = 0
            For Each costNode As CostNode In data.RootNodes
                SaveNode(connection, transaction, costNode, Nothing, Nothing, nodeOrder, Nothing)
                nodeOrder += 1
            Next
        End If

        SaveWritebackSettings(connection, transaction, snapshot)
    End Sub

    ''' <summary>
    ''' Writes the non-blank 列 values in order, with sort_order counting only the headers kept. For
    ''' example, 列 values A, blank, B are stored with orders 0 and 1. A Nothing element writes
    ''' nothing.
    ''' </summary>
    Private Shared Sub SaveHeaders(connection As SQLiteConnection, transaction As SQLiteTransaction, headersElement As XElement, fileId As Long?)
        If headersElement Is Nothing Then Return

        Dim headerOrder As Integer = 0
        For Each headerElement As XElement In headersElement.Elements("列")
            Dim headerName As String = If(headerElement.Value, "")
            If String.IsNullOrWhiteSpace(headerName) Then Continue For
            InsertHeader(connection, transaction, fileId, headerOrder, headerName)
            headerOrder += 1
        Next
    End Sub

    ''' <summary>
    ''' Object-model overload with the same blank-skipping and numbering as the XML overload.
    ''' </summary>
    Private Shared Sub SaveHeaders(connection As SQLiteConnection, transaction As SQLiteTransaction, headers As IEnumerable(Of String), fileId As Long?)
        If headers Is Nothing Then Return

        Dim headerOrder As Integer = 0
        For Each headerName As String In headers
            If String.IsNullOrWhiteSpace(headerName) Then Continue For
            InsertHeader(connection, transaction, fileId, headerOrder, headerName)
            headerOrder += 1
        Next
    End Sub

    ''' <summary>
    ''' Recursively saves one XML 节点. The node row is written first so its id can parent the child
    ''' nodes and items, which follow in that order. A missing or non-numeric 层级 attribute stores
    ''' level 0, because TryParse leaves 0 on failure.
    ''' </summary>
    Private Shared Sub SaveNode(connection As SQLiteConnection, transaction As SQLiteTransaction, nodeElement As XElement, fileId As Long?, parentId As Long?, sortOrder As Integer)
        If nodeElement Is Nothing Then Return

        Dim level As Integer = 0
        Integer.TryParse(GetAttributeValue(nodeElement, "层级", "0"), level)

        Dim nodeId As Long = InsertNode(connection, transaction, fileId, parentId, sortOrder, level, GetAttributeValue(nodeElement, "名称", ""))

        Dim childOrder As Integer = 0
        For Each childElement As XElement In nodeElement.Elements("节点")
            SaveNode(connection, transaction, childElement, fileId, nodeId, childOrder)
            childOrder += 1
        Next

        Dim itemOrder As Integer = 0
        For Each itemElement As XElement In nodeElement.Elements("项目")
            ' Each 项目 becomes an item row whose fields come from two places sharing one counter:
            ' every attribute of the 项目 element, then every 字段 child with a non-blank 名称. For
            ' example, <项目 编码="A"><字段 名称="单价">3</字段></项目> stores 编码 at order 0 and 单价 at order 1.
            ' BuildNodeElements writes only the 字段 form, so attribute fields come back as child
            ' elements.
            Dim itemId As Long = InsertItem(connection, transaction, nodeId, itemOrder)
            itemOrder += 1

            Dim fieldOrder As Integer = 0
            For Each attr As XAttribute In itemElement.Attributes()
                InsertItemField(connection, transaction, itemId, fieldOrder, attr.Name.LocalName, attr.Value)
                fieldOrder += 1
            Next

            For Each fieldElement As XElement In itemElement.Elements("字段")
                Dim fieldNameAttr As XAttribute = fieldElement.Attribute("名称")
                If fieldNameAttr Is Nothing OrElse String.IsNullOrWhiteSpace(fieldNameAttr.Value) Then Continue For
                InsertItemField(connection, transaction, itemId, fieldOrder, fieldNameAttr.Value, If(fieldElement.Value, ""))
                fieldOrder += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Object-model counterpart: Level and Name come from the node, children recurse with this
    ''' node's id, and each item's Data pairs become field rows in enumeration order. An item that
    ''' is Nothing or has no Data still gets an empty item row, so item positions stay aligned.
    ''' </summary>
    Private Shared Sub SaveNode(connection As SQLiteConnection, transaction As SQLiteTransaction, node As CostNode, fileId As Long?, parentId As Long?, sortOrder As Integer, fileName As String)
        If node Is Nothing Then Return

        Dim nodeId As Long = InsertNode(connection, transaction, fileId, parentId, sortOrder, node.Level, If(node.Name, ""))

        Dim childOrder As Integer = 0
        If node.Children IsNot Nothing Then
            For Each child As CostNode In node.Children
                SaveNode(connection, transaction, child, fileId, nodeId, childOrder, fileName)
                childOrder += 1
            Next
        End If

        Dim itemOrder As Integer = 0
        If node.Items IsNot Nothing Then
            For Each item As CostItem In node.Items
                Dim itemId As Long = InsertItem(connection, transaction, nodeId, itemOrder)
                itemOrder += 1

                Dim fieldOrder As Integer = 0
                If item IsNot Nothing AndAlso item.Data IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, String) In item.Data
                        InsertItemField(connection, transaction, itemId, fieldOrder, kvp.Key, If(kvp.Value, ""))
                        fieldOrder += 1
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts the settings row with the fixed id 1, the only id LoadWritebackSettingsRecord reads;
    ''' callers clear the table beforehand. Missing child elements give empty strings, and a missing
    ''' or non-numeric 表头行 gives 0.
    ''' </summary>
    Private Shared Sub SaveWritebackSettings(connection As SQLiteConnection, transaction As SQLiteTransaction, writebackElement As XElement)
        If writebackElement Is Nothing Then Return

        Dim headerRowIndex As Integer = 0
        Integer.TryParse(GetElementValue(writebackElement, "表头行"), headerRowIndex)
        Dim updatedUtcText As String = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)

        Using command As New SQLiteCommand("INSERT INTO knowledge_base_writeback_settings(id, mode_text, header_row_index, quota_quantity_column, quota_material_loss_column, quota_unit_column, updated_utc) VALUES (1, @modeText, @headerRowIndex, @quotaQuantityColumn, @quotaMaterialLossColumn, @quotaUnitColumn, @updatedUtc);", connection, transaction)
            command.Parameters.AddWithValue("@modeText", GetElementValue(writebackElement, "模式"))
            command.Parameters.AddWithValue("@headerRowIndex", headerRowIndex)
            command.Parameters.AddWithValue("@quotaQuantityColumn", GetElementValue(writebackElement, "工程量列"))
            command.Parameters.AddWithValue("@quotaMaterialLossColumn", GetElementValue(writebackElement, "材料损耗列"))
            command.Parameters.AddWithValue("@quotaUnitColumn", GetElementValue(writebackElement, "计量单位列"))
            command.Parameters.AddWithValue("@updatedUtc", updatedUtcText)
            command.ExecuteNonQuery()
        End Using

        ' Two mapping layouts are accepted: 文件映射 groups that each carry a 文件 name, or, when no
        ' such group exists, bare 映射 elements placed directly under 字段映射.
        Dim mappingElement As XElement = writebackElement.Element("字段映射")
        If mappingElement IsNot Nothing Then
            Dim mappingOrder As Integer = 0
            Dim hasFileMapping As Boolean = False
            For Each fileMappingElement As XElement In mappingElement.Elements("文件映射")
                hasFileMapping = True
                ' Every 文件映射 gets a group row even if all of its mappings are skipped, so empty
                ' groups survive a round trip.
                Dim mappingGroupId As Long = InsertMappingGroup(connection, transaction, mappingOrder, GetAttributeValue(fileMappingElement, "文件", ""))
                mappingOrder += 1

                Dim fieldOrder As Integer = 0
                For Each fieldElement As XElement In fileMappingElement.Elements("映射")
                    Dim libraryField As String = GetAttributeValue(fieldElement, "字段", "")
                    If String.IsNullOrWhiteSpace(libraryField) Then Continue For

                    ' A missing 启用 attribute means enabled, and so does any value other than
                    ' exactly "0"; for example, "false" is stored as enabled.
                    InsertFieldMapping(
                        connection,
                        transaction,
                        mappingGroupId,
                        fieldOrder,
                        libraryField,
                        GetAttributeValue(fieldElement, "启用", "1") <> "0",
                        GetAttributeValue(fieldElement, "列名", ""))
                    fieldOrder += 1
                Next
            Next

            ' Flat layout: the fields go into one group with an empty file name. The group is
            ' created on the first non-blank field, so no empty group is stored when every field
            ' is blank.
            If Not hasFileMapping Then
                Dim mappingGroupId As Long = 0
                Dim fieldOrder As Integer = 0
                Dim hasLegacyMappingGroup As Boolean = False
                For Each fieldElement As XElement In mappingElement.Elements("映射")
                    Dim libraryField As String = GetAttributeValue(fieldElement, "字段", "")
                    If String.IsNullOrWhiteSpace(libraryField) Then Continue For

                    If Not hasLegacyMappingGroup Then
                        mappingGroupId = InsertMappingGroup(connection, transaction, 0, "")
                        hasLegacyMappingGroup = True
                    End If

                    InsertFieldMapping(
                        connection,
                        transaction,
                        mappingGroupId,
                        fieldOrder,
                        libraryField,
                        GetAttributeValue(fieldElement, "启用", "1") <> "0",
                        GetAttributeValue(fieldElement, "列名", ""))
                    fieldOrder += 1
                Next
            End If
        End If

        Dim excelHeaderElement As XElement = writebackElement.Element("Excel表头")
        If excelHeaderElement IsNot Nothing Then
            Dim headerOrder As Integer = 0
            For Each colElement As XElement In excelHeaderElement.Elements("列")
                ' Header names are trimmed here, and blank names are skipped. An absent or
                ' non-numeric 列号 stores column 0.
                Dim headerName As String = If(colElement.Value, "").Trim()
                If String.IsNullOrWhiteSpace(headerName) Then Continue For

                Dim columnIndex As Integer = 0
                Integer.TryParse(GetAttributeValue(colElement, "列号", "0"), columnIndex)

                InsertExcelHeader(connection, transaction, headerOrder, headerName, columnIndex)
                headerOrder += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Object-model counterpart; Nothing strings are stored as empty strings.
    ''' </summary>
    Private Shared Sub SaveWritebackSettings(connection As SQLiteConnection, transaction As SQLiteTransaction, snapshot As LoadSnapshot)
        If snapshot Is Nothing Then Return

        Dim updatedUtcText As String = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_writeback_settings(id, mode_text, header_row_index, quota_quantity_column, quota_material_loss_column, quota_unit_column, updated_utc) VALUES (1, @modeText, @headerRowIndex, @quotaQuantityColumn, @quotaMaterialLossColumn, @quotaUnitColumn, @updatedUtc);", connection, transaction)
            command.Parameters.AddWithValue("@modeText", If(snapshot.WritebackModeText, ""))
            command.Parameters.AddWithValue("@headerRowIndex", snapshot.HeaderRowIndex)
            command.Parameters.AddWithValue("@quotaQuantityColumn", If(snapshot.QuotaQuantityColumn, ""))
            command.Parameters.AddWithValue("@quotaMaterialLossColumn", If(snapshot.QuotaMaterialLossColumn, ""))
            command.Parameters.AddWithValue("@quotaUnitColumn", If(snapshot.QuotaUnitColumn, ""))
            command.Parameters.AddWithValue("@updatedUtc", updatedUtcText)
            command.ExecuteNonQuery()
        End Using

        If snapshot.PerFileMapping IsNot Nothing Then
            Dim mappingOrder As Integer = 0
            ' Groups are numbered in the order the dictionary enumerates them, and reads restore
            ' that order by sort_order.
            For Each pair As KeyValuePair(Of String, Dictionary(Of String, Tuple(Of Boolean, String))) In snapshot.PerFileMapping
                Dim mappingGroupId As Long = InsertMappingGroup(connection, transaction, mappingOrder, If(pair.Key, ""))
                mappingOrder += 1

                Dim fieldOrder As Integer = 0
                If pair.Value IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, Tuple(Of Boolean, String)) In pair.Value
                        If String.IsNullOrWhiteSpace(kvp.Key) Then Continue For

                        ' A Nothing tuple is stored as enabled with no Excel header.
                        Dim enabled As Boolean = True
                        Dim excelHeader As String = ""
                        If kvp.Value IsNot Nothing Then
                            enabled = kvp.Value.Item1
                            excelHeader = If(kvp.Value.Item2, "")
                        End If

                        InsertFieldMapping(
                            connection,
                            transaction,
                            mappingGroupId,
                            fieldOrder,
                            kvp.Key,
                            enabled,
                            excelHeader)
                        fieldOrder += 1
                    Next
                End If
            Next
        End If

        If snapshot.ExcelHeaderNames IsNot Nothing Then
            Dim headerOrder As Integer = 0
            ' Names are stored untrimmed, and a name with no ExcelHeaderColumns entry gets column
            ' 0. Duplicate names each get their own row carrying the same column index, because
            ' the column lookup is keyed only by name.
            For Each headerName As String In snapshot.ExcelHeaderNames
                If String.IsNullOrWhiteSpace(headerName) Then Continue For

                Dim columnIndex As Integer = 0
                If snapshot.ExcelHeaderColumns IsNot Nothing AndAlso snapshot.ExcelHeaderColumns.ContainsKey(headerName) Then
                    columnIndex = snapshot.ExcelHeaderColumns(headerName)
                End If

                InsertExcelHeader(connection, transaction, headerOrder, headerName, columnIndex)
                headerOrder += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Empties every snapshot table and the snapshot timestamp row. Rows that refer to others
    ''' (field mappings, item fields, items, nodes, headers) are deleted before the groups, items,
    ''' nodes and files they point to. Keyword state and legacy documents are left alone.
    ''' </summary>
    Private Shared Sub ClearSnapshotTables(connection As SQLiteConnection, transaction As SQLiteTransaction)
        Dim statements As String() = {
            "DELETE FROM knowledge_base_field_mappings;",
            "DELETE FROM knowledge_base_mapping_groups;",
            "DELETE FROM knowledge_base_excel_headers;",
            "DELETE FROM knowledge_base_writeback_settings;",
            "DELETE FROM knowledge_base_item_fields;",
            "DELETE FROM knowledge_base_items;",
            "DELETE FROM knowledge_base_nodes;",
            "DELETE FROM knowledge_base_headers;",
            "DELETE FROM knowledge_base_files;",
            "DELETE FROM knowledge_base_store_state WHERE state_key = 'cost_library_snapshot_updated_utc';"
        }

        For Each statement As String In statements
            Using command As New SQLiteCommand(statement, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Subset used by SaveWritebackSettingsState: only the four write-back tables, with mappings
    ''' deleted before their groups.
    ''' </summary>
    Private Shared Sub ClearWritebackSettingsTables(connection As SQLiteConnection, transaction As SQLiteTransaction)
        Dim statements As String() = {
            "DELETE FROM knowledge_base_field_mappings;",
            "DELETE FROM knowledge_base_mapping_groups;",
            "DELETE FROM knowledge_base_excel_headers;",
            "DELETE FROM knowledge_base_writeback_settings;"
        }

        For Each statement As String In statements
            Using command As New SQLiteCommand(statement, connection, transaction)
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Returns the new row id through last_insert_rowid() in the same command, which reports the
    ''' last insert on this connection. That id links the file's headers and nodes to it.
    ''' </summary>
    Private Shared Function InsertFile(connection As SQLiteConnection, transaction As SQLiteTransaction, sortOrder As Integer, fileName As String) As Long
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_files(sort_order, file_name) VALUES (@sortOrder, @fileName); SELECT last_insert_rowid();", connection, transaction)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@fileName", If(fileName, ""))
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Shared Sub InsertHeader(connection As SQLiteConnection, transaction As SQLiteTransaction, fileId As Long?, sortOrder As Integer, headerName As String)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_headers(file_id, sort_order, header_name) VALUES (@fileId, @sortOrder, @headerName);", connection, transaction)
            command.Parameters.AddWithValue("@fileId", ToDbValue(fileId))
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@headerName", If(headerName, ""))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Nullable ids go through ToDbValue, so top-level nodes and nodes outside any file get NULL.
    ''' LoadNodeRecords reads that back as Nothing, and BuildNodeKey turns it into an empty key
    ''' part.
    ''' </summary>
    Private Shared Function InsertNode(connection As SQLiteConnection, transaction As SQLiteTransaction, fileId As Long?, parentId As Long?, sortOrder As Integer, level As Integer, nodeName As String) As Long
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_nodes(file_id, parent_id, sort_order, level, node_name) VALUES (@fileId, @parentId, @sortOrder, @level, @nodeName); SELECT last_insert_rowid();", connection, transaction)
            command.Parameters.AddWithValue("@fileId", ToDbValue(fileId))
            command.Parameters.AddWithValue("@parentId", ToDbValue(parentId))
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@level", level)
            command.Parameters.AddWithValue("@nodeName", If(nodeName, ""))
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' An item row carries only its node and its position; its content lives in
    ''' knowledge_base_item_fields.
    ''' </summary>
    Private Shared Function InsertItem(connection As SQLiteConnection, transaction As SQLiteTransaction, nodeId As Long, sortOrder As Integer) As Long
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_items(node_id, sort_order) VALUES (@nodeId, @sortOrder); SELECT last_insert_rowid();", connection, transaction)
            command.Parameters.AddWithValue("@nodeId", nodeId)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Fields are stored as name/value text pairs, with Nothing stored as an empty string.
    ''' </summary>
    Private Shared Sub InsertItemField(connection As SQLiteConnection, transaction As SQLiteTransaction, itemId As Long, sortOrder As Integer, fieldName As String, fieldValue As String)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_item_fields(item_id, sort_order, field_name, field_value) VALUES (@itemId, @sortOrder, @fieldName, @fieldValue);", connection, transaction)
            command.Parameters.AddWithValue("@itemId", itemId)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@fieldName", If(fieldName, ""))
            command.Parameters.AddWithValue("@fieldValue", If(fieldValue, ""))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the group id that the field mappings inserted next refer to.
    ''' </summary>
    Private Shared Function InsertMappingGroup(connection As SQLiteConnection, transaction As SQLiteTransaction, sortOrder As Integer, fileName As String) As Long
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_mapping_groups(sort_order, file_name) VALUES (@sortOrder, @fileName); SELECT last_insert_rowid();", connection, transaction)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@fileName", If(fileName, ""))
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Enabled is stored as the integer 1 or 0, and LoadFieldMappingRecords treats any nonzero
    ''' value as enabled.
    ''' </summary>
    Private Shared Sub InsertFieldMapping(connection As SQLiteConnection, transaction As SQLiteTransaction, mappingGroupId As Long, sortOrder As Integer, libraryField As String, enabled As Boolean, excelHeader As String)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_field_mappings(mapping_group_id, sort_order, library_field, enabled, excel_header) VALUES (@mappingGroupId, @sortOrder, @libraryField, @enabled, @excelHeader);", connection, transaction)
            command.Parameters.AddWithValue("@mappingGroupId", mappingGroupId)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@libraryField", If(libraryField, ""))
            command.Parameters.AddWithValue("@enabled", If(enabled, 1, 0))
            command.Parameters.AddWithValue("@excelHeader", If(excelHeader, ""))
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub InsertExcelHeader(connection As SQLiteConnection, transaction As SQLiteTransaction, sortOrder As Integer, headerName As String, columnIndex As Integer)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_excel_headers(sort_order, header_name, column_index) VALUES (@sortOrder, @headerName, @columnIndex);", connection, transaction)
            command.Parameters.AddWithValue("@sortOrder", sortOrder)
            command.Parameters.AddWithValue("@headerName", If(headerName, ""))
            command.Parameters.AddWithValue("@columnIndex", columnIndex)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Groups header rows by file id text, with global headers under the empty key produced by
    ''' GetNullableKey. Rows keep the order LoadHeaderRecords returned, so each list is already
    ''' sorted by sort_order.
    ''' </summary>
    Private Shared Function BuildHeaderLookup(records As List(Of HeaderRecord)) As Dictionary(Of String, List(Of HeaderRecord))
        Dim lookup As New Dictionary(Of String, List(Of HeaderRecord))(StringComparer.Ordinal)
        For Each record As HeaderRecord In records
            Dim keyText As String = GetNullableKey(record.FileId)
            Dim list As List(Of HeaderRecord) = Nothing
            If Not lookup.TryGetValue(keyText, list) Then
                list = New List(Of HeaderRecord)()
                lookup(keyText) = list
            End If
            list.Add(record)
        Next
        Return lookup
    End Function

    ''' <summary>
    ''' Groups nodes by the composite key from BuildNodeKey, so each list holds the ordered siblings
    ''' of one parent within one file. The tree builders descend by looking up the key formed from
    ''' each node's id.
    ''' </summary>
    Private Shared Function BuildNodeLookup(records As List(Of NodeRecord)) As Dictionary(Of String, List(Of NodeRecord))
        Dim lookup As New Dictionary(Of String, List(Of NodeRecord))(StringComparer.Ordinal)
        For Each record As NodeRecord In records
            Dim keyText As String = BuildNodeKey(record.FileId, record.ParentId)
            Dim list As List(Of NodeRecord) = Nothing
            If Not lookup.TryGetValue(keyText, list) Then
                list = New List(Of NodeRecord)()
                lookup(keyText) = list
            End If
            list.Add(record)
        Next
        Return lookup
    End Function

    ''' <summary>
    ''' Items grouped by owning node id, keeping their query order.
    ''' </summary>
    Private Shared Function BuildItemLookup(records As List(Of ItemRecord)) As Dictionary(Of Long, List(Of ItemRecord))
        Dim lookup As New Dictionary(Of Long, List(Of ItemRecord))()
        For Each record As ItemRecord In records
            Dim list As List(Of ItemRecord) = Nothing
            If Not lookup.TryGetValue(record.NodeId, list) Then
                list = New List(Of ItemRecord)()
                lookup(record.NodeId) = list
            End If
            list.Add(record)
        Next
        Return lookup
    End Function

    ''' <summary>
    ''' Fields grouped by owning item id, keeping their query order.
    ''' </summary>
    Private Shared Function BuildFieldLookup(records As List(Of FieldRecord)) As Dictionary(Of Long, List(Of FieldRecord))
        Dim lookup As New Dictionary(Of Long, List(Of FieldRecord))()
        For Each record As FieldRecord In records
            Dim list As List(Of FieldRecord) = Nothing
            If Not lookup.TryGetValue(record.ItemId, list) Then
                list = New List(Of FieldRecord)()
                lookup(record.ItemId) = list
            End If
            list.Add(record)
        Next
        Return lookup
    End Function

    ''' <summary>
    ''' Field mappings grouped by mapping group id, keeping their query order.
    ''' </summary>
    Private Shared Function BuildFieldMappingLookup(records As List(Of FieldMappingRecord)) As Dictionary(Of Long, List(Of FieldMappingRecord))
        Dim lookup As New Dictionary(Of Long, List(Of FieldMappingRecord))()
        For Each record As FieldMappingRecord In records
            Dim list As List(Of FieldMappingRecord) = Nothing
            If Not lookup.TryGetValue(record.MappingGroupId, list) Then
                list = New List(Of FieldMappingRecord)()
                lookup(record.MappingGroupId) = list
            End If
            list.Add(record)
        Next
        Return lookup
    End Function

    ''' <summary>
    ''' Returns the header names for one file, or the global list when fileId is Nothing. When none
    ''' are stored it returns a new empty list, never Nothing.
    ''' </summary>
    Private Shared Function GetHeaderValues(lookup As Dictionary(Of String, List(Of HeaderRecord)), fileId As Long?) As List(Of String)
        Dim records As List(Of HeaderRecord) = Nothing
        If Not lookup.TryGetValue(GetNullableKey(fileId), records) Then Return New List(Of String)()

        Dim headers As New List(Of String)()
        For Each record As HeaderRecord In records
            headers.Add(record.HeaderName)
        Next
        Return headers
    End Function

    ''' <summary>
    ''' Recursively builds the 节点 elements for one parent. For each sibling, its child nodes are
    ''' built and appended first, then its items as 项目 elements with 字段 children. Recursion stops at
    ''' nodes with no entry in the lookup. The stored node name is written unchanged, without the
    ''' fallback ResolveNodeName applies in the object path.
    ''' </summary>
    Private Shared Function BuildNodeElements(nodeLookup As Dictionary(Of String, List(Of NodeRecord)), itemLookup As Dictionary(Of Long, List(Of ItemRecord)), fieldLookup As Dictionary(Of Long, List(Of FieldRecord)), fileId As Long?, parentId As Long?) As List(Of XElement)
        Dim result As New List(Of XElement)()
        Dim records As List(Of NodeRecord) = Nothing
        If Not nodeLookup.TryGetValue(BuildNodeKey(fileId, parentId), records) Then Return result

        For Each record As NodeRecord In records
            Dim nodeElement As New XElement("节点")
            nodeElement.SetAttributeValue("层级", record.Level.ToString(CultureInfo.InvariantCulture))
            nodeElement.SetAttributeValue("名称", record.NodeName)

            For Each childElement As XElement In BuildNodeElements(nodeLookup, itemLookup, fieldLookup, fileId, record.Id)
                nodeElement.Add(childElement)
            Next

            Dim items As List(Of ItemRecord) = Nothing
            If itemLookup.TryGetValue(record.Id, items) Then
                For Each itemRecord As ItemRecord In items
                    Dim itemElement As New XElement("项目")
                    Dim fields As List(Of FieldRecord) = Nothing
                    If fieldLookup.TryGetValue(itemRecord.Id, fields) Then
                        For Each fieldRecord As FieldRecord In fields
                            Dim fieldElement As New XElement("字段", fieldRecord.FieldValue)
                            fieldElement.SetAttributeValue("名称", fieldRecord.FieldName)
                            itemElement.Add(fieldElement)
                        Next
                    End If
                    nodeElement.Add(itemElement)
                Next
            End If

            result.Add(nodeElement)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Object-model counterpart of BuildNodeElements. Every node in the subtree gets the file name
    ''' passed down from its file record, or an empty name in the fileless layout.
    ''' </summary>
    Private Shared Function BuildCostNodes(nodeLookup As Dictionary(Of String, List(Of NodeRecord)), itemLookup As Dictionary(Of Long, List(Of ItemRecord)), fieldLookup As Dictionary(Of Long, List(Of FieldRecord)), fileId As Long?, parentId As Long?, fileName As String) As List(Of CostNode)
        Dim result As New List(Of CostNode)()
        Dim records As List(Of NodeRecord) = Nothing
        If Not nodeLookup.TryGetValue(BuildNodeKey(fileId, parentId), records) Then Return result

        For Each record As NodeRecord In records
            Dim costNode As New CostNode()
            costNode.Level = record.Level
            ' When the stored name is blank, the name is taken from the node's item fields; see
            ' ResolveNodeName.
            costNode.Name = ResolveNodeName(record, itemLookup, fieldLookup)
            costNode.FileName = If(fileName, "")

            For Each child As CostNode In BuildCostNodes(nodeLookup, itemLookup, fieldLookup, fileId, record.Id, fileName)
                costNode.Children.Add(child)
            Next

            Dim items As List(Of ItemRecord) = Nothing
            If itemLookup.TryGetValue(record.Id, items) Then
                For Each itemRecord As ItemRecord In items
                    Dim costItem As New CostItem()
                    Dim fields As List(Of FieldRecord) = Nothing
                    If fieldLookup.TryGetValue(itemRecord.Id, fields) Then
                        For Each fieldRecord As FieldRecord In fields
                            costItem(fieldRecord.FieldName) = fieldRecord.FieldValue
                        Next
                    End If
                    costNode.Items.Add(costItem)
                Next
            End If

            result.Add(costNode)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Uses the trimmed stored name when it is not blank; otherwise derives a name from the node's
    ''' items. Items are tried in order. For each item, the preferred field names are tried in
    ''' priority order (case-insensitive), then any non-blank field value in stored order; the next
    ''' item is tried only if this one has no non-blank value. Fields (编码="01", 名称=" 墙体 ") return
    ''' "墙体", and fields (单位="m2", 编码="") return "m2".
    ''' </summary>
    Private Shared Function ResolveNodeName(record As NodeRecord, itemLookup As Dictionary(Of Long, List(Of ItemRecord)), fieldLookup As Dictionary(Of Long, List(Of FieldRecord))) As String
        Dim nodeName As String = If(record?.NodeName, "").Trim()
        If nodeName.Length > 0 Then Return nodeName

        If record Is Nothing OrElse itemLookup Is Nothing Then Return ""

        Dim items As List(Of ItemRecord) = Nothing
        If Not itemLookup.TryGetValue(record.Id, items) OrElse items Is Nothing OrElse items.Count = 0 Then Return ""

        ' Priority order matters: 名称 wins over 编码 even when 编码 appears first among the fields.
        Dim preferredFieldNames As String() = {"名称", "项目名称", "清单名称", "定额名称", "项目特征", "编码", "项目编码"}

        For Each itemRecord As ItemRecord In items
            If itemRecord Is Nothing OrElse fieldLookup Is Nothing Then Continue For

            Dim fieldRecords As List(Of FieldRecord) = Nothing
            If Not fieldLookup.TryGetValue(itemRecord.Id, fieldRecords) OrElse fieldRecords Is Nothing Then Continue For

            For Each preferredFieldName As String In preferredFieldNames
                For Each fieldRecord As FieldRecord In fieldRecords
                    If fieldRecord Is Nothing Then Continue For
                    If Not String.Equals(If(fieldRecord.FieldName, ""), preferredFieldName, StringComparison.OrdinalIgnoreCase) Then Continue For

                    Dim candidateName As String = If(fieldRecord.FieldValue, "").Trim()
                    If candidateName.Length > 0 Then Return candidateName
                Next
            Next

            For Each fieldRecord As FieldRecord In fieldRecords
                If fieldRecord Is Nothing Then Continue For

                Dim candidateName As String = If(fieldRecord.FieldValue, "").Trim()
                If candidateName.Length > 0 Then Return candidateName
            Next
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Always returns a 表头 element, empty for a Nothing sequence. Nothing entries become empty 列
    ''' elements, which SaveHeaders skips on the way back in.
    ''' </summary>
    Private Shared Function CreateHeadersElement(headers As IEnumerable(Of String)) As XElement
        Dim headersElement As New XElement("表头")
        If headers Is Nothing Then
            Return headersElement
        End If

        For Each header As String In headers
            headersElement.Add(New XElement("列", If(header, "")))
        Next

        Return headersElement
    End Function

    ''' <summary>
    ''' Files in stored order, with id breaking ties in sort_order.
    ''' </summary>
    Private Shared Function LoadFileRecords(connection As SQLiteConnection) As List(Of FileRecord)
        Dim records As New List(Of FileRecord)()
        Using command As New SQLiteCommand("SELECT id, sort_order, file_name FROM knowledge_base_files ORDER BY sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New FileRecord() With {
                        .Id = reader.GetInt64(0),
                        .SortOrder = reader.GetInt32(1),
                        .FileName = ReadString(reader, 2)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' Ordered by file_id first so that each file's headers arrive together and in sort order;
    ''' SQLite sorts NULL file_id (the global headers) before numbered ones.
    ''' </summary>
    Private Shared Function LoadHeaderRecords(connection As SQLiteConnection) As List(Of HeaderRecord)
        Dim records As New List(Of HeaderRecord)()
        Using command As New SQLiteCommand("SELECT file_id, sort_order, header_name FROM knowledge_base_headers ORDER BY file_id, sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New HeaderRecord() With {
                        .FileId = ReadNullableInt64(reader, 0),
                        .SortOrder = reader.GetInt32(1),
                        .HeaderName = ReadString(reader, 2)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' This ordering puts the siblings of each parent in sort_order sequence. BuildNodeLookup keeps
    ''' that order, and the tree builders rely on it for child order.
    ''' </summary>
    Private Shared Function LoadNodeRecords(connection As SQLiteConnection) As List(Of NodeRecord)
        Dim records As New List(Of NodeRecord)()
        Using command As New SQLiteCommand("SELECT id, file_id, parent_id, sort_order, level, node_name FROM knowledge_base_nodes ORDER BY file_id, parent_id, sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New NodeRecord() With {
                        .Id = reader.GetInt64(0),
                        .FileId = ReadNullableInt64(reader, 1),
                        .ParentId = ReadNullableInt64(reader, 2),
                        .SortOrder = reader.GetInt32(3),
                        .Level = reader.GetInt32(4),
                        .NodeName = ReadString(reader, 5)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' Ordered so that each node's items arrive in sort order for BuildItemLookup.
    ''' </summary>
    Private Shared Function LoadItemRecords(connection As SQLiteConnection) As List(Of ItemRecord)
        Dim records As New List(Of ItemRecord)()
        Using command As New SQLiteCommand("SELECT id, node_id, sort_order FROM knowledge_base_items ORDER BY node_id, sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New ItemRecord() With {
                        .Id = reader.GetInt64(0),
                        .NodeId = reader.GetInt64(1),
                        .SortOrder = reader.GetInt32(2)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' Ordered so that each item's fields arrive in sort order; ReadString turns NULL names and
    ''' values into empty strings.
    ''' </summary>
    Private Shared Function LoadFieldRecords(connection As SQLiteConnection) As List(Of FieldRecord)
        Dim records As New List(Of FieldRecord)()
        Using command As New SQLiteCommand("SELECT item_id, sort_order, field_name, field_value FROM knowledge_base_item_fields ORDER BY item_id, sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New FieldRecord() With {
                        .ItemId = reader.GetInt64(0),
                        .SortOrder = reader.GetInt32(1),
                        .FieldName = ReadString(reader, 2),
                        .FieldValue = ReadString(reader, 3)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' Reads the single settings row with id 1, or returns Nothing when it is absent.
    ''' </summary>
    Private Shared Function LoadWritebackSettingsRecord(connection As SQLiteConnection) As WritebackSettingsRecord
        Using command As New SQLiteCommand("SELECT mode_text, header_row_index, quota_quantity_column, quota_material_loss_column, quota_unit_column, updated_utc FROM knowledge_base_writeback_settings WHERE id = 1;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Return New WritebackSettingsRecord() With {
                    .ModeText = ReadString(reader, 0),
                    .HeaderRowIndex = reader.GetInt32(1),
                    .QuotaQuantityColumn = ReadString(reader, 2),
                    .QuotaMaterialLossColumn = ReadString(reader, 3),
                    .QuotaUnitColumn = ReadString(reader, 4),
                    .UpdatedUtcText = ReadString(reader, 5)
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Groups in stored order; their ids key the field-mapping lookup.
    ''' </summary>
    Private Shared Function LoadMappingGroupRecords(connection As SQLiteConnection) As List(Of MappingGroupRecord)
        Dim records As New List(Of MappingGroupRecord)()
        Using command As New SQLiteCommand("SELECT id, sort_order, file_name FROM knowledge_base_mapping_groups ORDER BY sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New MappingGroupRecord() With {
                        .Id = reader.GetInt64(0),
                        .SortOrder = reader.GetInt32(1),
                        .FileName = ReadString(reader, 2)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' enabled is read as an integer, and any nonzero value counts as true.
    ''' </summary>
    Private Shared Function LoadFieldMappingRecords(connection As SQLiteConnection) As List(Of FieldMappingRecord)
        Dim records As New List(Of FieldMappingRecord)()
        Using command As New SQLiteCommand("SELECT mapping_group_id, sort_order, library_field, enabled, excel_header FROM knowledge_base_field_mappings ORDER BY mapping_group_id, sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New FieldMappingRecord() With {
                        .MappingGroupId = reader.GetInt64(0),
                        .SortOrder = reader.GetInt32(1),
                        .LibraryField = ReadString(reader, 2),
                        .Enabled = reader.GetInt32(3) <> 0,
                        .ExcelHeader = ReadString(reader, 4)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' Ordered by sort_order; column_index holds the value saved with each name.
    ''' </summary>
    Private Shared Function LoadExcelHeaderRecords(connection As SQLiteConnection) As List(Of ExcelHeaderRecord)
        Dim records As New List(Of ExcelHeaderRecord)()
        Using command As New SQLiteCommand("SELECT sort_order, header_name, column_index FROM knowledge_base_excel_headers ORDER BY sort_order, id;", connection)
            Using reader As SQLiteDataReader = command.ExecuteReader()
                While reader.Read()
                    records.Add(New ExcelHeaderRecord() With {
                        .SortOrder = reader.GetInt32(0),
                        .HeaderName = ReadString(reader, 1),
                        .ColumnIndex = reader.GetInt32(2)
                    })
                End While
            End Using
        End Using
        Return records
    End Function

    ''' <summary>
    ''' True when at least one state row has this key, whatever its value.
    ''' </summary>
    Private Shared Function HasState(connection As SQLiteConnection, stateKey As String) As Boolean
        Using command As New SQLiteCommand("SELECT COUNT(1) FROM knowledge_base_store_state WHERE state_key = @stateKey;", connection)
            command.Parameters.AddWithValue("@stateKey", stateKey)
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
        End Using
    End Function

    ''' <summary>
    ''' One scalar query summing three counts. For example, 0 files, 0 nodes and 2 items give 2, so
    ''' the result is true.
    ''' </summary>
    Private Shared Function HasRelationalSnapshotData(connection As SQLiteConnection) As Boolean
        Using command As New SQLiteCommand("SELECT (SELECT COUNT(1) FROM knowledge_base_files) + (SELECT COUNT(1) FROM knowledge_base_nodes) + (SELECT COUNT(1) FROM knowledge_base_items);", connection)
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing row or a NULL value, so callers cannot tell absent
    ''' from empty; HasState makes that distinction where it matters.
    ''' </summary>
    Private Shared Function GetStateValue(connection As SQLiteConnection, stateKey As String) As String
        Using command As New SQLiteCommand("SELECT state_value FROM knowledge_base_store_state WHERE state_key = @stateKey;", connection)
            command.Parameters.AddWithValue("@stateKey", stateKey)
            Dim value As Object = command.ExecuteScalar()
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Insert-or-update keyed on state_key, so the ON CONFLICT clause needs a unique constraint on
    ''' that column. updated_utc records the time of this write in round-trip format.
    ''' </summary>
    Private Shared Sub UpsertState(connection As SQLiteConnection, transaction As SQLiteTransaction, stateKey As String, stateValue As String)
        Using command As New SQLiteCommand("INSERT INTO knowledge_base_store_state(state_key, state_value, updated_utc) VALUES (@stateKey, @stateValue, @updatedUtc) ON CONFLICT(state_key) DO UPDATE SET state_value = excluded.state_value, updated_utc = excluded.updated_utc;", connection, transaction)
            command.Parameters.AddWithValue("@stateKey", stateKey)
            command.Parameters.AddWithValue("@stateValue", If(stateValue, ""))
            command.Parameters.AddWithValue("@updatedUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads the old whole-document text. A missing row or value gives an empty string, which
    ''' callers treat as nothing to import.
    ''' </summary>
    Private Shared Function LoadLegacyDocumentText(connection As SQLiteConnection, documentKey As String) As String
        Using command As New SQLiteCommand("SELECT content FROM knowledge_base_documents WHERE document_key = @documentKey;", connection)
            command.Parameters.AddWithValue("@documentKey", documentKey)
            Dim value As Object = command.ExecuteScalar()
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction, so the delete commits together with the data that
    ''' replaces it.
    ''' </summary>
    Private Shared Sub DeleteLegacyDocument(connection As SQLiteConnection, transaction As SQLiteTransaction, documentKey As String)
        Using command As New SQLiteCommand("DELETE FROM knowledge_base_documents WHERE document_key = @documentKey;", connection, transaction)
            command.Parameters.AddWithValue("@documentKey", documentKey)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' NULL text columns read as empty strings, so the string properties of the records are never
    ''' Nothing.
    ''' </summary>
    Private Shared Function ReadString(reader As SQLiteDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return ""
        Return reader.GetString(ordinal)
    End Function

    ''' <summary>
    ''' NULL id columns become Nothing, keeping global or top-level rows distinct from owned ones.
    ''' </summary>
    Private Shared Function ReadNullableInt64(reader As SQLiteDataReader, ordinal As Integer) As Long?
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return reader.GetInt64(ordinal)
    End Function

    ''' <summary>
    ''' Turns an optional id into dictionary key text: 42 gives "42", and Nothing gives the empty
    ''' string.
    ''' </summary>
    Private Shared Function GetNullableKey(value As Long?) As String
        If value.HasValue Then Return value.Value.ToString(CultureInfo.InvariantCulture)
        Return ""
    End Function

    ''' <summary>
    ''' Composite key in the form file|parent. File 3 with no parent gives "3|", file 3 under node
    ''' 17 gives "3|17", and roots in the fileless layout give "|". The separator keeps the two
    ''' parts from running together.
    ''' </summary>
    Private Shared Function BuildNodeKey(fileId As Long?, parentId As Long?) As String
        Return GetNullableKey(fileId) & "|" & GetNullableKey(parentId)
    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull so the parameter writes SQL NULL.
    ''' </summary>
    Private Shared Function ToDbValue(value As Long?) As Object
        If value.HasValue Then Return value.Value
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Falls back to the default when the element or the attribute is missing. An attribute that is
    ''' present with an empty value returns the empty string, not the default.
    ''' </summary>
    Private Shared Function GetAttributeValue(element As XElement, attributeName As String, defaultValue As String) As String
        If element Is Nothing Then Return defaultValue
        Dim attribute As XAttribute = element.Attribute(attributeName)
        If attribute Is Nothing Then Return defaultValue
        Return If(attribute.Value, defaultValue)
    End Function

    ''' <summary>
    ''' Returns the child element's text content, or an empty string when the parent or the child is
    ''' missing.
    ''' </summary>
    Private Shared Function GetElementValue(parent As XElement, elementName As String) As String
        If parent Is Nothing Then Return ""
        Dim child As XElement = parent.Element(elementName)
        If child Is Nothing Then Return ""
        Return If(child.Value, "")
    End Function

    ''' <summary>
    ''' In-memory copy of one knowledge_base_files row; Id is what headers and nodes refer to.
    ''' </summary>
    Private NotInheritable Class FileRecord
        Public Property Id As Long
        Public Property SortOrder As Integer
        Public Property FileName As String
    End Class

    ''' <summary>
    ''' One knowledge_base_headers row; a FileId of Nothing marks a library-wide header.
    ''' </summary>
    Private NotInheritable Class HeaderRecord
        Public Property FileId As Long?
        Public Property SortOrder As Integer
        Public Property HeaderName As String
    End Class

    ''' <summary>
    ''' One knowledge_base_nodes row; a ParentId of Nothing marks a top-level node within its file
    ''' or within the fileless layout.
    ''' </summary>
    Private NotInheritable Class NodeRecord
        Public Property Id As Long
        Public Property FileId As Long?
        Public Property ParentId As Long?
        Public Property SortOrder As Integer
        Public Property Level As Integer
        Public Property NodeName As String
    End Class

    ''' <summary>
    ''' One item row with no content of its own; its fields are the FieldRecords that share its Id
    ''' as ItemId.
    ''' </summary>
    Private NotInheritable Class ItemRecord
        Public Property Id As Long
        Public Property NodeId As Long
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' One name/value field belonging to an item.
    ''' </summary>
    Private NotInheritable Class FieldRecord
        Public Property ItemId As Long
        Public Property SortOrder As Integer
        Public Property FieldName As String
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' The single write-back settings row, read with id 1.
    ''' </summary>
    Private NotInheritable Class WritebackSettingsRecord
        Public Property ModeText As String
        Public Property HeaderRowIndex As Integer
        Public Property QuotaQuantityColumn As String
        Public Property QuotaMaterialLossColumn As String
        Public Property QuotaUnitColumn As String
        Public Property UpdatedUtcText As String
    End Class

    ''' <summary>
    ''' One mapping group row; FileName says which file its field mappings belong to and is empty
    ''' for the flat layout.
    ''' </summary>
    Private NotInheritable Class MappingGroupRecord
        Public Property Id As Long
        Public Property SortOrder As Integer
        Public Property FileName As String
    End Class

    ''' <summary>
    ''' One library-field-to-column mapping within a group.
    ''' </summary>
    Private NotInheritable Class FieldMappingRecord
        Public Property MappingGroupId As Long
        Public Property SortOrder As Integer
        Public Property LibraryField As String
        Public Property Enabled As Boolean
        Public Property ExcelHeader As String
    End Class

    ''' <summary>
    ''' One Excel header name with the column index saved for it.
    ''' </summary>
    Private NotInheritable Class ExcelHeaderRecord
        Public Property SortOrder As Integer
        Public Property HeaderName As String
        Public Property ColumnIndex As Integer
    End Class
End Class
End Namespace
