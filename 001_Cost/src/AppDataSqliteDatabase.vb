Imports System.Globalization
Imports System.IO
Imports System.Data.SQLite

Public NotInheritable Class AppDataSqliteDatabase
    ''' <summary>
    ''' The one file name whose rows, mapping groups and XML elements the purge removes. SQL deletes
    ''' match it exactly, while the XML checks compare it trimmed and case-insensitively.
    ''' </summary>
    Private Const ConfidentialKnowledgeBaseFileName As String = "HK专业分包第七版指导价.xlsx"
    ''' <summary>
    ''' Marker key written to knowledge_base_store_state after a purge pass. Its presence lets later
    ''' openings commit early when nothing matching is found.
    ''' </summary>
    Private Const ConfidentialCleanupStateKey As String = "confidential_labor_guidance_v7_removed"

    Friend Shared Property DatabaseFilePathOverride As String = ""
    Friend Shared Property DataFolderPathOverride As String = ""

    Private Sub New()
    End Sub

    Public Shared Function GetDataFolderPath() As String
        ' Null and whitespace-only values both count as unset, so an override of "  " falls back
        ' to the default. A relative override is resolved against the current working directory by
        ' GetFullPath.
        Dim overridePath = (DataFolderPathOverride)
        If overridePath Is Nothing Then overridePath = ""
        overridePath = overridePath.Trim()
        If overridePath.Length > 0 Then
            Return Path.GetFullPath(overridePath)
        End If

        Dim appDataRoot = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Return Path.Combine(appDataRoot, "HKCostTools")
    End Function

    Public Shared Function GetDatabaseFilePath() As String
        ' Same unset rule as the folder override. A file override wins outright, so the folder
        ' override only affects the result when no file path is set.
        Dim overridePath = (DatabaseFilePathOverride)
        If overridePath Is Nothing Then overridePath = ""
        overridePath = overridePath.Trim()
        If overridePath.Length > 0 Then
            Return Path.GetFullPath(overridePath)
        End If

        ' For example, a folder override of "data" with no file override yields the full path of
        ' data\CostData.sqlite.
        Dim dataFolder = GetDataFolderPath()
        Return Path.Combine(dataFolder, "CostData.sqlite")
    End Function

    Public Shared Function OpenConnection() As SQLiteConnection
        Dim databaseFilePath = GetDatabaseFilePath()
        ' The folder must exist before Open runs, because SQLite creates a missing database file
        ' but not missing parent folders.
        PrepareDataDirectory(databaseFilePath)

        ' Pooling is off, so disposing a connection closes the file handle instead of returning it
        ' to a pool.
        Dim connectionString = String.Format(CultureInfo.InvariantCulture, "Data Source={0};Version=3;Pooling=False;", databaseFilePath)
        Dim connection As New SQLiteConnection(connectionString)
        ' If opening or schema setup throws, the connection is disposed before rethrowing. The
        ' caller therefore never receives a half-initialized connection and no handle is left
        ' open.
        Try
            connection.Open()
            EnsureSchema(connection)
        Catch
            connection.Dispose()
            Throw
        End Try
        ' The caller owns the returned connection and must dispose it.
        Return connection
    End Function

    ''' <summary>
    ''' Tests that set either override call this afterwards, because the properties are shared and
    ''' would otherwise redirect every later OpenConnection call.
    ''' </summary>
    Friend Shared Sub ResetTestOverrides()
        DatabaseFilePathOverride = ""
        DataFolderPathOverride = ""
    End Sub

    Private Shared Sub PrepareDataDirectory(ByVal databaseFilePath As String)
        Dim directoryPath = Path.GetDirectoryName(databaseFilePath)
        ' GetDirectoryName gives null or empty for a root path, so nothing is created then.
        ' CreateDirectory also creates any missing intermediate folders.
        If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If
    End Sub

    Private Shared Sub EnsureSchema(ByVal connection As SQLiteConnection)
        ' SQLite keeps foreign key enforcement per connection and off by default. It must be
        ' switched on at every opening, or the ON DELETE CASCADE clauses below, which the purge
        ' relies on to remove child rows, would do nothing.
        ExecuteNonQuery(connection, "PRAGMA foreign_keys = ON;")
        ExecuteNonQuery(connection, "PRAGMA journal_mode = WAL;")
        ExecuteNonQuery(connection, "PRAGMA synchronous = NORMAL;")

        ' Every statement uses IF NOT EXISTS, so rerunning the list on an existing database
        ' changes nothing. It also never alters a table that already exists, which is why new
        ' columns need a separate check. Tables with CHECK(id = 1) can hold at most one row. Each
        ' index ends with id so that rows tying on sort_order still come back in a stable order.
        Dim statements = {
            "CREATE TABLE IF NOT EXISTS pipe_fitting_sections (id INTEGER PRIMARY KEY AUTOINCREMENT, sort_order INTEGER NOT NULL, title TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS pipe_fitting_rows (id INTEGER PRIMARY KEY AUTOINCREMENT, section_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, material_name TEXT NOT NULL, labor_division TEXT NOT NULL, supply_rule TEXT NOT NULL, formula_multiplier_text TEXT NOT NULL, FOREIGN KEY(section_id) REFERENCES pipe_fitting_sections(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_pipe_fitting_rows_section_sort ON pipe_fitting_rows(section_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS material_loss_rate_sections (id INTEGER PRIMARY KEY AUTOINCREMENT, sort_order INTEGER NOT NULL, title TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS material_loss_rate_rows (id INTEGER PRIMARY KEY AUTOINCREMENT, section_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, project_name TEXT NOT NULL, unit_name TEXT NOT NULL, rate_text TEXT NOT NULL, remark TEXT NOT NULL, FOREIGN KEY(section_id) REFERENCES material_loss_rate_sections(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_material_loss_rate_rows_section_sort ON material_loss_rate_rows(section_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_documents (document_key TEXT NOT NULL PRIMARY KEY, content TEXT NOT NULL, updated_utc TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_store_state (state_key TEXT NOT NULL PRIMARY KEY, state_value TEXT NOT NULL, updated_utc TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_files (id INTEGER PRIMARY KEY AUTOINCREMENT, sort_order INTEGER NOT NULL, file_name TEXT NOT NULL);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_files_sort ON knowledge_base_files(sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_headers (id INTEGER PRIMARY KEY AUTOINCREMENT, file_id INTEGER NULL, sort_order INTEGER NOT NULL, header_name TEXT NOT NULL, FOREIGN KEY(file_id) REFERENCES knowledge_base_files(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_headers_file_sort ON knowledge_base_headers(file_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_nodes (id INTEGER PRIMARY KEY AUTOINCREMENT, file_id INTEGER NULL, parent_id INTEGER NULL, sort_order INTEGER NOT NULL, level INTEGER NOT NULL, node_name TEXT NOT NULL, FOREIGN KEY(file_id) REFERENCES knowledge_base_files(id) ON DELETE CASCADE, FOREIGN KEY(parent_id) REFERENCES knowledge_base_nodes(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_nodes_file_parent_sort ON knowledge_base_nodes(file_id, parent_id, sort_order, id);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_nodes_parent_sort ON knowledge_base_nodes(parent_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_items (id INTEGER PRIMARY KEY AUTOINCREMENT, node_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, FOREIGN KEY(node_id) REFERENCES knowledge_base_nodes(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_items_node_sort ON knowledge_base_items(node_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_item_fields (id INTEGER PRIMARY KEY AUTOINCREMENT, item_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, field_name TEXT NOT NULL, field_value TEXT NOT NULL, FOREIGN KEY(item_id) REFERENCES knowledge_base_items(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_item_fields_item_sort ON knowledge_base_item_fields(item_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_writeback_settings (id INTEGER NOT NULL PRIMARY KEY CHECK(id = 1), mode_text TEXT NOT NULL, header_row_index INTEGER NOT NULL, quota_quantity_column TEXT NOT NULL, quota_material_loss_column TEXT NOT NULL DEFAULT '', quota_unit_column TEXT NOT NULL, updated_utc TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_mapping_groups (id INTEGER PRIMARY KEY AUTOINCREMENT, sort_order INTEGER NOT NULL, file_name TEXT NOT NULL);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_mapping_groups_sort ON knowledge_base_mapping_groups(sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_field_mappings (id INTEGER PRIMARY KEY AUTOINCREMENT, mapping_group_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, library_field TEXT NOT NULL, enabled INTEGER NOT NULL, excel_header TEXT NOT NULL, FOREIGN KEY(mapping_group_id) REFERENCES knowledge_base_mapping_groups(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_field_mappings_group_sort ON knowledge_base_field_mappings(mapping_group_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS knowledge_base_excel_headers (id INTEGER PRIMARY KEY AUTOINCREMENT, sort_order INTEGER NOT NULL, header_name TEXT NOT NULL, column_index INTEGER NOT NULL);",
            "CREATE INDEX IF NOT EXISTS ix_knowledge_base_excel_headers_sort ON knowledge_base_excel_headers(sort_order, id);",
            "CREATE TABLE IF NOT EXISTS bill_template_nodes (id INTEGER PRIMARY KEY AUTOINCREMENT, parent_id INTEGER NULL, sort_order INTEGER NOT NULL, level INTEGER NOT NULL, node_name TEXT NOT NULL, FOREIGN KEY(parent_id) REFERENCES bill_template_nodes(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_bill_template_nodes_parent_sort ON bill_template_nodes(parent_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS bill_template_items (id INTEGER PRIMARY KEY AUTOINCREMENT, node_id INTEGER NOT NULL, sort_order INTEGER NOT NULL, sequence_text TEXT NOT NULL, project_code TEXT NOT NULL, project_name TEXT NOT NULL, feature_text TEXT NOT NULL, unit_text TEXT NOT NULL, FOREIGN KEY(node_id) REFERENCES bill_template_nodes(id) ON DELETE CASCADE);",
            "CREATE INDEX IF NOT EXISTS ix_bill_template_items_node_sort ON bill_template_items(node_id, sort_order, id);",
            "CREATE TABLE IF NOT EXISTS bill_template_state (state_key TEXT NOT NULL PRIMARY KEY, state_value TEXT NOT NULL, updated_utc TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS cost_ai_credentials (credential_key TEXT NOT NULL PRIMARY KEY, credential_value TEXT NOT NULL, updated_utc TEXT NOT NULL);",
            "CREATE TABLE IF NOT EXISTS internal_mac_authorization (id INTEGER NOT NULL PRIMARY KEY CHECK(id = 1), check_completed INTEGER NOT NULL DEFAULT 0, authorized INTEGER NOT NULL DEFAULT 0, machine_code TEXT NOT NULL DEFAULT '', matched_mac TEXT NOT NULL DEFAULT '', authorization_id_protected TEXT NOT NULL DEFAULT '', employee_name TEXT NOT NULL DEFAULT '', checked_utc TEXT NOT NULL DEFAULT '');"}

        ' Each statement runs on its own in autocommit mode, outside any transaction.
        For Each statement In statements
            ExecuteNonQuery(connection, statement)
        Next

        ' Order matters here. The column upgrade needs the table created above, and the purge runs
        ' last because it deletes from and writes to several of those tables.
        EnsureKnowledgeBaseWritebackSettingsColumns(connection)
        RemoveConfidentialKnowledgeBaseData(connection)
    End Sub

    Private Shared Sub EnsureKnowledgeBaseWritebackSettingsColumns(ByVal connection As SQLiteConnection)
        Dim hasQuotaMaterialLossColumn = False

        ' table_info returns one row per column, with the column name at ordinal 1.
        Using infoCommand As New SQLiteCommand("PRAGMA table_info(knowledge_base_writeback_settings);", connection)
            Using reader = infoCommand.ExecuteReader()
                While reader.Read()
                    If String.Equals(reader.GetString(1), "quota_material_loss_column", StringComparison.OrdinalIgnoreCase) Then
                        hasQuotaMaterialLossColumn = True
                        Exit While
                    End If
                End While
            End Using
        End Using

        ' SQLite only allows adding a NOT NULL column when it has a default. The empty-string
        ' default fills existing rows and matches the CREATE definition, so upgraded and new
        ' databases end up alike.
        If Not hasQuotaMaterialLossColumn Then
            ExecuteNonQuery(
                connection,
                "ALTER TABLE knowledge_base_writeback_settings ADD COLUMN quota_material_loss_column TEXT NOT NULL DEFAULT '';")
        End If
    End Sub

    Private Shared Sub RemoveConfidentialKnowledgeBaseData(ByVal connection As SQLiteConnection)
        ' The marker is read before the transaction starts, so the early-exit decision reflects
        ' earlier openings rather than this run.
        Dim cleanupStateExists = HasCleanupState(connection)
        ' secure_delete makes SQLite overwrite deleted content in the file instead of only
        ' unlinking it. The setting stays in effect for every later delete on this connection.
        ExecuteNonQuery(connection, "PRAGMA secure_delete = ON;")

        Using transaction = connection.BeginTransaction()
            Dim totalDeletedRecords = 0

            ' ExecuteNonQuery counts only the directly deleted rows. Headers, nodes, items and
            ' fields removed through the cascades add nothing to this total.
            totalDeletedRecords += ExecuteDeleteByFileName(connection, transaction, "DELETE FROM knowledge_base_files WHERE file_name = @fileName;")
            totalDeletedRecords += ExecuteDeleteByFileName(connection, transaction, "DELETE FROM knowledge_base_mapping_groups WHERE file_name = @fileName;")
            totalDeletedRecords += ScrubLegacyKnowledgeBaseDocuments(connection, transaction)

            ' The early exit applies only when the marker exists and nothing matched this time. A
            ' database that has never been purged always takes the full path, even with zero
            ' deletions. For a fresh file: the total is 0 and no marker exists, so the vectors are
            ' cleared (if that table exists) and the marker is written once.
            If cleanupStateExists AndAlso totalDeletedRecords <= 0 Then
                transaction.Commit()
                Return
            End If

            ' ai_quota_vectors is not created in this class, so its existence is checked first.
            ' When it exists, all of its rows are removed, not only rows tied to the purged file.
            If TableExists(connection, transaction, "ai_quota_vectors") Then
                Using clearVectorsCommand As New SQLiteCommand("DELETE FROM ai_quota_vectors;", connection, transaction)
                    clearVectorsCommand.ExecuteNonQuery()
                End Using
            End If

            ' The upsert keeps a single row per state key and refreshes its value and timestamp on
            ' every pass that gets this far.
            Using stateCommand As New SQLiteCommand(
                "INSERT INTO knowledge_base_store_state(state_key, state_value, updated_utc) VALUES (@stateKey, @stateValue, @updatedUtc) ON CONFLICT(state_key) DO UPDATE SET state_value = excluded.state_value, updated_utc = excluded.updated_utc;",
                connection,
                transaction)
                stateCommand.Parameters.AddWithValue("@stateKey", ConfidentialCleanupStateKey)
                stateCommand.Parameters.AddWithValue("@stateValue", "1")
                ' The round-trip "o" format stores UTC timestamps as sortable ISO 8601 text.
                stateCommand.Parameters.AddWithValue("@updatedUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                stateCommand.ExecuteNonQuery()
            End Using

            transaction.Commit()
        End Using
    End Sub

    Private Shared Function HasCleanupState(ByVal connection As SQLiteConnection) As Boolean
        ' COUNT(*) always returns one integer row, so the conversion never sees null.
        Using command As New SQLiteCommand("SELECT COUNT(*) FROM knowledge_base_store_state WHERE state_key = @stateKey;", connection)
            command.Parameters.AddWithValue("@stateKey", ConfidentialCleanupStateKey)
            Dim scalarResult = command.ExecuteScalar()
            Return Convert.ToInt64(scalarResult, CultureInfo.InvariantCulture) > 0
        End Using
    End Function

    Private Shared Function ExecuteDeleteByFileName(ByVal connection As SQLiteConnection, ByVal transaction As SQLiteTransaction, ByVal sql As String) As Integer
        Using command As New SQLiteCommand(sql, connection, transaction)
            command.Parameters.AddWithValue("@fileName", ConfidentialKnowledgeBaseFileName)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function ScrubLegacyKnowledgeBaseDocuments(ByVal connection As SQLiteConnection, ByVal transaction As SQLiteTransaction) As Integer
        Dim impactedDocuments As New List(Of KeyValuePair(Of String, String))()

        ' instr does a case-sensitive substring match, so only content containing the name spelled
        ' exactly is selected. All matches are read into memory before any update, so the reader
        ' is closed before the same table is written.
        Using selectCommand As New SQLiteCommand(
            "SELECT document_key, content FROM knowledge_base_documents WHERE instr(content, @fileName) > 0;",
            connection,
            transaction)
            selectCommand.Parameters.AddWithValue("@fileName", ConfidentialKnowledgeBaseFileName)

            Using reader = selectCommand.ExecuteReader()
                While reader.Read()
                    impactedDocuments.Add(New KeyValuePair(Of String, String)(reader.GetString(0), reader.GetString(1)))
                End While
            End Using
        End Using

        Dim affectedRows = 0

        ' Every selected document adds one to the count, whichever branch runs. Any match
        ' therefore forces the caller past its early exit.
        For Each document In impactedDocuments
            Dim sanitizedContent As String = ""
            ' When XML cleanup cannot confirm the name is gone, the whole document row is deleted
            ' rather than kept in part.
            If TryRemoveConfidentialElements(document.Value, sanitizedContent) Then
                Using updateCommand As New SQLiteCommand(
                    "UPDATE knowledge_base_documents SET content = @content, updated_utc = @updatedUtc WHERE document_key = @documentKey;",
                    connection,
                    transaction)
                    updateCommand.Parameters.AddWithValue("@content", sanitizedContent)
                    updateCommand.Parameters.AddWithValue("@updatedUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                    updateCommand.Parameters.AddWithValue("@documentKey", document.Key)
                    updateCommand.ExecuteNonQuery()
                End Using
            Else
                Using deleteCommand As New SQLiteCommand(
                    "DELETE FROM knowledge_base_documents WHERE document_key = @documentKey;",
                    connection,
                    transaction)
                    deleteCommand.Parameters.AddWithValue("@documentKey", document.Key)
                    deleteCommand.ExecuteNonQuery()
                End Using
            End If

            affectedRows += 1
        Next

        Return affectedRows
    End Function

    ''' <summary>
    ''' Returns true only when matching elements were removed and the serialized result no longer
    ''' contains the name anywhere, compared case-insensitively. On false, the caller ignores
    ''' sanitizedContent.
    ''' </summary>
    Private Shared Function TryRemoveConfidentialElements(ByVal content As String, ByRef sanitizedContent As String) As Boolean
        sanitizedContent = ""

        Try
            ' PreserveWhitespace keeps the stored text layout. Content that is not well-formed XML
            ' throws here and ends in the Catch, which returns false.
            Dim document = XDocument.Parse(content, LoadOptions.PreserveWhitespace)
            Dim obsoleteElements As New List(Of XElement)()

            ' Matches are collected first and removed afterwards, because removing elements while
            ' Descendants is still being enumerated would disturb the iteration.
            For Each fileElement In document.Descendants("文件")
                If AttributeEquals(fileElement, "名称", ConfidentialKnowledgeBaseFileName) Then
                    obsoleteElements.Add(fileElement)
                End If
            Next

            For Each mappingElement In document.Descendants("文件映射")
                If AttributeEquals(mappingElement, "文件", ConfidentialKnowledgeBaseFileName) Then
                    obsoleteElements.Add(mappingElement)
                End If
            Next

            ' The name occurred as a substring (for example in text or another attribute) but no
            ' element matched. The caller then deletes the document.
            If obsoleteElements.Count = 0 Then
                Return False
            End If

            For Each obsoleteElement In obsoleteElements
                obsoleteElement.Remove()
            Next

            ' DisableFormatting writes the tree as it is, without re-indenting. If the name also
            ' appears in text outside the removed elements, the check below still finds it. The
            ' method then returns false and the row is deleted.
            sanitizedContent = document.ToString(SaveOptions.DisableFormatting)
            Return sanitizedContent.IndexOf(ConfidentialKnowledgeBaseFileName, StringComparison.OrdinalIgnoreCase) < 0
        Catch
            Return False
        End Try
    End Function

    Private Shared Function AttributeEquals(ByVal element As XElement, ByVal attributeName As String, ByVal expectedValue As String) As Boolean
        Dim attribute = element.Attribute(attributeName)
        If attribute Is Nothing Then Return False
        ' Attribute values are trimmed and compared case-insensitively, so a value with
        ' surrounding spaces still matches. Attribute names must match exactly, and an element
        ' without the attribute never matches.
        Return String.Equals(attribute.Value.Trim(), expectedValue, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function TableExists(ByVal connection As SQLiteConnection, ByVal transaction As SQLiteTransaction, ByVal tableName As String) As Boolean
        ' The command is enlisted in the caller's open transaction, because it runs in the middle
        ' of the purge on the same connection.
        Using command As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @tableName;", connection, transaction)
            command.Parameters.AddWithValue("@tableName", tableName)
            Dim scalarResult = command.ExecuteScalar()
            Return Convert.ToInt64(scalarResult, CultureInfo.InvariantCulture) > 0
        End Using
    End Function

    Private Shared Sub ExecuteNonQuery(ByVal connection As SQLiteConnection, ByVal sql As String)
        Using command As New SQLiteCommand(sql, connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
