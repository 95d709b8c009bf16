' Keeps a translation glossary in the application's SQLite database: table translate_terms holds
' one row per source text and language pair, and translate_term_state records which seed version
' was applied. Each load and import first calls EnsureSeedData, which creates the schema and, when
' the stored version differs from SeedVersion, reads a tab-separated seed file and upserts every
' entry in both zh→en and en→zh directions before recording the version in the same transaction.
' Loads filter by enabled flag and language codes and sort by priority, then longer source text
' first. ImportChineseEnglishPairs writes user pairs both ways in one transaction and, unlike the
' loaders, lets database errors reach the caller.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace 零星工具箱.翻译
    Public NotInheritable Class TranslateTermStore
        ''' <summary>
        ''' Compared ordinally with the stored state; changing this value makes the next call upsert
        ''' the seed file again.
        ''' </summary>
        Private Const SeedVersion As String = "2026-07-22.zh-en.v2"
        ''' <summary>
        ''' Row key in translate_term_state under which the applied seed version is kept.
        ''' </summary>
        Private Const SeedStateKey As String = "translate_terms_seed_version"
        ''' <summary>
        ''' Looked up inside a SeedData folder by ResolveSeedPath.
        ''' </summary>
        Private Const SeedFileName As String = "TranslateTerms.zh-en.tsv"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Empty language codes turn off both language filters, so enabled terms in every direction
        ''' come back.
        ''' </summary>
        Public Shared Function LoadEnabledTerms() As List(Of TranslateTerm)
            Return LoadTerms("", "", False)
        End Function

        ''' <summary>
        ''' Names other than "中文" and "英文" map to "", which turns that filter off; ("中文", "法文")
        ''' returns every enabled term with source zh and any target.
        ''' </summary>
        Public Shared Function LoadEnabledTerms(sourceLanguage As String, targetLanguage As String) As List(Of TranslateTerm)
            Return LoadTerms(ToLanguageCode(sourceLanguage), ToLanguageCode(targetLanguage), False)
        End Function

        ''' <summary>
        ''' Passes includeDisabled = True, so disabled zh→en rows are returned too.
        ''' </summary>
        Public Shared Function LoadChineseEnglishPairs() As List(Of TranslateTerm)
            Return LoadTerms("zh", "en", True)
        End Function

        ''' <summary>
        ''' Null or empty input throws; each kept entry writes two rows, and an exception before
        ''' Commit lets the Using dispose the transaction and roll it back.
        ''' </summary>
        Public Shared Function ImportChineseEnglishPairs(terms As IList(Of TranslateTerm)) As TranslateTermImportResult
            If terms Is Nothing OrElse terms.Count = 0 Then Throw New InvalidOperationException("词库模板中没有可导入的术语。")
            EnsureSeedData()
            Dim result As New TranslateTermImportResult()
            Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                EnsureSchema(connection)
                Using transaction = connection.BeginTransaction()
                    For Each term In terms
                        ' Entries with blank text are skipped and are not counted in the result.
                        If term Is Nothing OrElse String.IsNullOrWhiteSpace(term.SourceText) OrElse String.IsNullOrWhiteSpace(term.TargetText) Then Continue For
                        Dim zhToEn As New TranslateTerm() With {
                                .SourceText = term.SourceText,
                                .TargetText = term.TargetText,
                                .SourceLanguage = "zh",
                                .TargetLanguage = "en",
                                .Category = term.Category,
                                .Priority = term.Priority,
                                .IsEnabled = term.IsEnabled
                            }
                        ' The reverse row is keyed by the English text and carries the same
                        ' category, priority and enabled flag.
                        Dim enToZh As New TranslateTerm() With {
                                .SourceText = term.TargetText,
                                .TargetText = term.SourceText,
                                .SourceLanguage = "en",
                                .TargetLanguage = "zh",
                                .Category = term.Category,
                                .Priority = term.Priority,
                                .IsEnabled = term.IsEnabled
                            }
                        ' The conflict key is (source_text, source_language, target_language), so
                        ' importing an existing Chinese term replaces its English target and other
                        ' columns rather than adding a row.
                        UpsertTerm(connection, transaction, zhToEn)
                        UpsertTerm(connection, transaction, enToZh)
                        ' Counts pairs, not rows: importing 3 valid pairs writes 6 rows and
                        ' reports 3.
                        result.ImportedPairCount += 1
                        If term.IsEnabled Then
                            result.EnabledPairCount += 1
                        Else
                            result.DisabledPairCount += 1
                        End If
                    Next
                    transaction.Commit()
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Any error is swallowed and the rows read so far are returned, so a database failure
        ''' looks like an empty or short glossary.
        ''' </summary>
        Private Shared Function LoadTerms(sourceLanguage As String, targetLanguage As String, includeDisabled As Boolean) As List(Of TranslateTerm)
            EnsureSeedData()
            Dim terms As New List(Of TranslateTerm)()
            Try
                Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(connection)
                    ' An empty parameter matches every language; within equal priority a longer
                    ' source sorts first, so "混凝土垫层" comes before "混凝土" at priority 100.
                    Dim sql = "SELECT source_text, target_text, source_language, target_language, category, priority, is_enabled " &
                        "FROM translate_terms WHERE (@includeDisabled = 1 OR is_enabled = 1) " &
                        "AND (@sourceLanguage = '' OR source_language = @sourceLanguage) " &
                        "AND (@targetLanguage = '' OR target_language = @targetLanguage) " &
                        "ORDER BY priority DESC, length(source_text) DESC, source_text ASC;"
                    Using command As New SQLiteCommand(sql, connection)
                        command.Parameters.Add("@includeDisabled", DbType.Int32).Value = If(includeDisabled, 1, 0)
                        ' Null codes become "", which means no filter in the SQL above.
                        command.Parameters.Add("@sourceLanguage", DbType.String).Value = If(sourceLanguage, "")
                        command.Parameters.Add("@targetLanguage", DbType.String).Value = If(targetLanguage, "")
                        Using reader As SQLiteDataReader = command.ExecuteReader()
                            Do While reader.Read()
                                ' Priority and the flag go through Convert because SQLite returns
                                ' integers as Int64.
                                terms.Add(New TranslateTerm() With {
                                    .SourceText = reader.GetString(0),
                                    .TargetText = reader.GetString(1),
                                    .SourceLanguage = reader.GetString(2),
                                    .TargetLanguage = reader.GetString(3),
                                    .Category = reader.GetString(4),
                                    .Priority = Convert.ToInt32(reader.GetValue(5), CultureInfo.InvariantCulture),
                                    .IsEnabled = Convert.ToInt32(reader.GetValue(6), CultureInfo.InvariantCulture) <> 0
                                })
                            Loop
                        End Using
                    End Using
                End Using
            Catch
            End Try
            Return terms
        End Function

        ''' <summary>
        ''' Errors are swallowed; when the versions match it returns without reading the file, so
        ''' the seed cost is paid only once per version.
        ''' </summary>
        Public Shared Sub EnsureSeedData()
            Try
                Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(connection)
                    Dim existingVersion = LoadState(connection, SeedStateKey)
                    If String.Equals(existingVersion, SeedVersion, StringComparison.Ordinal) Then Return

                    ' A missing or empty seed file returns without recording the version, so every
                    ' later call looks for the file again.
                    Dim seedTerms = LoadSeedTerms()
                    If seedTerms.Count = 0 Then
                        Return
                    End If

                    Using transaction = connection.BeginTransaction()
                        ' Seed terms carry no language codes, so UpsertTerm stores them as zh→en;
                        ' the second upsert adds the en→zh reverse.
                        For Each term In seedTerms
                            UpsertTerm(connection, transaction, term)
                            UpsertTerm(connection, transaction, New TranslateTerm() With {
                                .SourceText = term.TargetText,
                                .TargetText = term.SourceText,
                                .SourceLanguage = "en",
                                .TargetLanguage = "zh",
                                .Category = term.Category,
                                .Priority = term.Priority,
                                .IsEnabled = term.IsEnabled
                            })
                        Next
                        ' Saved in the same transaction as the terms, so a failure rolls back both
                        ' and the next call retries the whole seed.
                        SaveState(connection, transaction, SeedStateKey, SeedVersion)
                        transaction.Commit()
                    End Using
                End Using
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Idempotent, and run on each connection before any query.
        ''' </summary>
        Private Shared Sub EnsureSchema(connection As SQLiteConnection)
            ' The UNIQUE constraint is the conflict target for UpsertTerm, so the same text may
            ' appear once per language pair.
            Using command As New SQLiteCommand("CREATE TABLE IF NOT EXISTS translate_terms (id INTEGER PRIMARY KEY AUTOINCREMENT, source_text TEXT NOT NULL, target_text TEXT NOT NULL, source_language TEXT NOT NULL DEFAULT 'zh', target_language TEXT NOT NULL DEFAULT 'en', category TEXT NOT NULL DEFAULT '', priority INTEGER NOT NULL DEFAULT 100, is_enabled INTEGER NOT NULL DEFAULT 1, updated_utc TEXT NOT NULL, UNIQUE(source_text, source_language, target_language));", connection)
                command.ExecuteNonQuery()
            End Using
            ' Covers the enabled filter and the priority ordering used by LoadTerms.
            Using command As New SQLiteCommand("CREATE INDEX IF NOT EXISTS ix_translate_terms_enabled_priority ON translate_terms(is_enabled, priority DESC, source_text);", connection)
                command.ExecuteNonQuery()
            End Using
            ' Key/value table; the seed version is the only key this class writes.
            Using command As New SQLiteCommand("CREATE TABLE IF NOT EXISTS translate_term_state (state_key TEXT NOT NULL PRIMARY KEY, state_value TEXT NOT NULL, updated_utc TEXT NOT NULL);", connection)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Text and languages are trimmed before storing, so " 钢筋 " and "钢筋" hit the same row;
        ''' blank languages default to zh and en.
        ''' </summary>
        Private Shared Sub UpsertTerm(connection As SQLiteConnection, transaction As SQLiteTransaction, term As TranslateTerm)
            If term Is Nothing OrElse String.IsNullOrWhiteSpace(term.SourceText) OrElse String.IsNullOrWhiteSpace(term.TargetText) Then Return
            ' On conflict the row keeps its id, and target, category, priority, flag and timestamp
            ' are overwritten.
            Using command As New SQLiteCommand("INSERT INTO translate_terms(source_text, target_text, source_language, target_language, category, priority, is_enabled, updated_utc) VALUES (@source, @target, @sourceLanguage, @targetLanguage, @category, @priority, @isEnabled, @updatedUtc) ON CONFLICT(source_text, source_language, target_language) DO UPDATE SET target_text = excluded.target_text, category = excluded.category, priority = excluded.priority, is_enabled = excluded.is_enabled, updated_utc = excluded.updated_utc;", connection, transaction)
                command.Parameters.Add("@source", DbType.String).Value = term.SourceText.Trim()
                command.Parameters.Add("@target", DbType.String).Value = term.TargetText.Trim()
                command.Parameters.Add("@sourceLanguage", DbType.String).Value = If(String.IsNullOrWhiteSpace(term.SourceLanguage), "zh", term.SourceLanguage.Trim())
                command.Parameters.Add("@targetLanguage", DbType.String).Value = If(String.IsNullOrWhiteSpace(term.TargetLanguage), "en", term.TargetLanguage.Trim())
                command.Parameters.Add("@category", DbType.String).Value = If(term.Category, "").Trim()
                command.Parameters.Add("@priority", DbType.Int32).Value = term.Priority
                command.Parameters.Add("@isEnabled", DbType.Int32).Value = If(term.IsEnabled, 1, 0)
                ' Round-trip "o" format keeps the UTC timestamp culture-independent.
                command.Parameters.Add("@updatedUtc", DbType.String).Value = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Input is trimmed first, so " 中文 " gives "zh"; null gives "".
        ''' </summary>
        Private Shared Function ToLanguageCode(language As String) As String
            If String.Equals(If(language, "").Trim(), "中文", StringComparison.OrdinalIgnoreCase) Then Return "zh"
            If String.Equals(If(language, "").Trim(), "英文", StringComparison.OrdinalIgnoreCase) Then Return "en"
            Return ""
        End Function

        ''' <summary>
        ''' Each line is source, target, optional category and optional priority, separated by tabs;
        ''' priority starts at 100 when the fourth column is absent.
        ''' </summary>
        Private Shared Function LoadSeedTerms() As List(Of TranslateTerm)
            Dim terms As New List(Of TranslateTerm)()
            Dim seedPath = ResolveSeedPath()
            If String.IsNullOrWhiteSpace(seedPath) OrElse Not File.Exists(seedPath) Then
                Return terms
            End If

            For Each rawLine In File.ReadAllLines(seedPath, System.Text.Encoding.UTF8)
                ' Unlike the settings file, '#' must be the very first character; an indented '#'
                ' line is parsed as a term.
                If String.IsNullOrWhiteSpace(rawLine) OrElse rawLine.StartsWith("#") Then Continue For
                Dim parts = rawLine.Split(ControlChars.Tab)
                ' Lines with fewer than two columns and a header whose first column is "source",
                ' in any case, are skipped.
                If parts.Length < 2 OrElse String.Equals(parts(0), "source", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim priority = 100
                If parts.Length >= 4 Then Integer.TryParse(parts(3), NumberStyles.Integer, CultureInfo.InvariantCulture, priority)
                terms.Add(New TranslateTerm() With {
                    .SourceText = parts(0).Trim(),
                    .TargetText = parts(1).Trim(),
                    .Category = If(parts.Length >= 3, parts(2).Trim(), ""),
                    .Priority = priority
                })
            Next
            Return terms
        End Function

        ''' <summary>
        ''' Probes the assembly folder, then the application base folder, then the current
        ''' directory; the first existing file wins, and "" means none was found.
        ''' </summary>
        Private Shared Function ResolveSeedPath() As String
            Dim candidates As New List(Of String)()
            Try
                ' Each probe has its own Try, so a failure here only drops this candidate.
                Dim assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                If Not String.IsNullOrWhiteSpace(assemblyDirectory) Then
                    candidates.Add(Path.Combine(assemblyDirectory, "SeedData", SeedFileName))
                End If
            Catch
            End Try

            Try
                Dim baseDirectory = AppDomain.CurrentDomain.BaseDirectory
                If Not String.IsNullOrWhiteSpace(baseDirectory) Then
                    candidates.Add(Path.Combine(baseDirectory, "SeedData", SeedFileName))
                End If
            Catch
            End Try

            Try
                candidates.Add(Path.Combine(Directory.GetCurrentDirectory(), "SeedData", SeedFileName))
            Catch
            End Try

            For Each candidate In candidates
                If Not String.IsNullOrWhiteSpace(candidate) AndAlso File.Exists(candidate) Then
                    Return candidate
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' A missing row or a NULL value gives "", which never equals SeedVersion, so seeding runs.
        ''' </summary>
        Private Shared Function LoadState(connection As SQLiteConnection, key As String) As String
            Using command As New SQLiteCommand("SELECT state_value FROM translate_term_state WHERE state_key = @key LIMIT 1;", connection)
                command.Parameters.Add("@key", DbType.String).Value = key
                Dim result = command.ExecuteScalar()
                If result Is Nothing OrElse result Is DBNull.Value Then Return ""
                Return Convert.ToString(result, CultureInfo.InvariantCulture)
            End Using
        End Function

        ''' <summary>
        ''' INSERT OR REPLACE overwrites any existing row for the key, inside the caller's
        ''' transaction.
        ''' </summary>
        Private Shared Sub SaveState(connection As SQLiteConnection, transaction As SQLiteTransaction, key As String, value As String)
            Using command As New SQLiteCommand("INSERT OR REPLACE INTO translate_term_state(state_key, state_value, updated_utc) VALUES (@key, @value, @updatedUtc);", connection, transaction)
                command.Parameters.Add("@key", DbType.String).Value = key
                command.Parameters.Add("@value", DbType.String).Value = value
                command.Parameters.Add("@updatedUtc", DbType.String).Value = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
                command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
