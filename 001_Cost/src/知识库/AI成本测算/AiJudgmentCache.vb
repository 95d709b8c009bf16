' Caches AI judgment results in a SQLite table keyed by a SHA-1 digest, so the same model, query
' and candidate set can reuse a stored answer. ComputeKey builds the key. TryGet and Save read and
' write one JSON text row per key through a connection from AppDataSqliteDatabase, while Clear and
' CountRows act on the whole table. Each database method calls EnsureSchema first and swallows
' errors, so a broken cache behaves like an empty one. Entry is serialized as hand-built JSON and
' read back with regular expressions.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace 知识库.AI成本测算

    '''<summary>AI 裁判结果缓存。以"模型 + 查询文本 + 排序后的候选集 + schema 版本"做 SHA-1 key，SQLite 持久化。</summary>
    Friend NotInheritable Class AiJudgmentCache

        Private Const TableName As String = "ai_judgment_cache"
        ''' <summary>
        ''' Part of every hashed key: changing it makes all existing rows unreachable, because no
        ''' newly computed key can match them.
        ''' </summary>
        Private Const KeySchemaVersion As String = "v3"
        ''' <summary>
        ''' Shared across calls so the CREATE TABLE statement runs only on the first successful
        ''' database access in the process.
        ''' </summary>
        Private Shared _schemaEnsured As Boolean

        Private Sub New()
        End Sub

        Public Shared Function ComputeKey(chatModel As String,
                                          queryText As String,
                                          candidateHashes As IEnumerable(Of String)) As String
            Dim sb As New StringBuilder()
            sb.Append(KeySchemaVersion).Append(Chr(9))
            sb.Append(If(chatModel, "")).Append(Chr(9))
            sb.Append(If(queryText, "")).Append(Chr(9))
            If candidateHashes IsNot Nothing Then
                Dim list As New List(Of String)()
                For Each h In candidateHashes
                    If Not String.IsNullOrWhiteSpace(h) Then list.Add(h)
                Next
                ' Blank candidates are dropped and the rest are sorted ordinally, so their input
                ' order does not change the key. Example: version v3, model m, query q and
                ' candidates {"b", " ", "a"} hash the text v3<tab>m<tab>q<tab>a,b.
                list.Sort(StringComparer.Ordinal)
                sb.Append(String.Join(",", list))
            End If
            Return Sha1Hex(sb.ToString())
        End Function

        ''' <summary>
        ''' Entry is reset to a default first, so on a blank key, a miss or any exception the caller
        ''' gets False and an empty Entry.
        ''' </summary>
        Public Shared Function TryGet(cacheKey As String, ByRef entry As Entry) As Boolean
            entry = New Entry()
            If String.IsNullOrWhiteSpace(cacheKey) Then Return False
            Try
                Using conn = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(conn)
                    Using cmd As New SQLiteCommand("SELECT result_json FROM ai_judgment_cache WHERE cache_key = @k LIMIT 1;", conn)
                        cmd.Parameters.AddWithValue("@k", cacheKey)
                        Dim obj = cmd.ExecuteScalar()
                        If obj Is Nothing OrElse obj Is DBNull.Value Then Return False
                        entry = ParseJson(Convert.ToString(obj))
                        Return True
                    End Using
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' INSERT OR REPLACE overwrites any row with the same key, and created_utc is stamped in
        ''' round-trip ISO format. Blank keys and database errors are ignored without notice.
        ''' </summary>
        Public Shared Sub Save(cacheKey As String, entry As Entry)
            If String.IsNullOrWhiteSpace(cacheKey) Then Return
            Try
                Using conn = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(conn)
                    Using cmd As New SQLiteCommand("INSERT OR REPLACE INTO ai_judgment_cache(cache_key, result_json, created_utc) VALUES (@k, @j, @u);", conn)
                        cmd.Parameters.AddWithValue("@k", cacheKey)
                        cmd.Parameters.AddWithValue("@j", BuildJson(entry))
                        cmd.Parameters.AddWithValue("@u", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture))
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
            End Try
        End Sub

        Public Shared Sub Clear()
            Try
                Using conn = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(conn)
                    Using cmd As New SQLiteCommand("DELETE FROM ai_judgment_cache;", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns 0 both for an empty table and for any failure, so callers cannot tell the two
        ''' apart.
        ''' </summary>
        Public Shared Function CountRows() As Integer
            Try
                Using conn = AppDataSqliteDatabase.OpenConnection()
                    EnsureSchema(conn)
                    Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM ai_judgment_cache;", conn)
                        Dim obj = cmd.ExecuteScalar()
                        If obj Is Nothing OrElse obj Is DBNull.Value Then Return 0
                        Return Convert.ToInt32(obj)
                    End Using
                End Using
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The flag is set only after the statement succeeds, so a failed attempt is retried on the
        ''' next call.
        ''' </summary>
        Private Shared Sub EnsureSchema(connection As SQLiteConnection)
            If _schemaEnsured Then Return
            Using cmd As New SQLiteCommand(
                "CREATE TABLE IF NOT EXISTS ai_judgment_cache (" &
                "cache_key TEXT NOT NULL PRIMARY KEY, " &
                "result_json TEXT NOT NULL, " &
                "created_utc TEXT NOT NULL);", connection)
                cmd.ExecuteNonQuery()
            End Using
            _schemaEnsured = True
        End Sub

        ''' <summary>
        ''' Writes a fixed three-field object. Null strings become empty, and confidence uses four
        ''' decimals in invariant culture, so 0.85 becomes 0.8500.
        ''' </summary>
        Private Shared Function BuildJson(entry As Entry) As String
            Dim sb As New StringBuilder()
            sb.Append(Chr(123)).Append(Chr(34)).Append("best_hash").Append(Chr(34)).Append(Chr(58)).Append(Chr(34)).Append(EscapeJson(If(entry.BestHash, ""))).Append(Chr(34)).Append(Chr(44))
            sb.Append(Chr(34)).Append("confidence").Append(Chr(34)).Append(Chr(58)).Append(entry.Confidence.ToString("0.0000", CultureInfo.InvariantCulture)).Append(Chr(44))
            sb.Append(Chr(34)).Append("reason").Append(Chr(34)).Append(Chr(58)).Append(Chr(34)).Append(EscapeJson(If(entry.Reason, ""))).Append(Chr(34))
            sb.Append(Chr(125))
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Each field is found by its own regex, so field order and whitespace do not matter, and a
        ''' missing or unparsable field keeps its default. The string pattern consumes backslash
        ''' escapes before ordinary characters, which keeps an escaped quote inside the value.
        ''' </summary>
        Private Shared Function ParseJson(json As String) As Entry
            Dim result As New Entry()
            If String.IsNullOrWhiteSpace(json) Then Return result
            Dim mBh = Regex.Match(json, Chr(34) & "best_hash" & Chr(34) & "\s*:\s*" & Chr(34) & "((?:\\.|[^" & Chr(34) & "])*)" & Chr(34))
            Dim mCf = Regex.Match(json, Chr(34) & "confidence" & Chr(34) & "\s*:\s*([\d.eE\+\-]+)")
            Dim mRs = Regex.Match(json, Chr(34) & "reason" & Chr(34) & "\s*:\s*" & Chr(34) & "((?:\\.|[^" & Chr(34) & "])*)" & Chr(34))
            If mBh.Success Then result.BestHash = UnescapeJson(mBh.Groups(1).Value)
            Dim cf As Double
            If mCf.Success AndAlso Double.TryParse(mCf.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, cf) Then
                result.Confidence = cf
            End If
            If mRs.Success Then result.Reason = UnescapeJson(mRs.Groups(1).Value)
            Return result
        End Function

        ''' <summary>
        ''' Escapes only backslash, quote, CR, LF and tab, the exact set UnescapeJson reverses.
        ''' Other control characters pass through unchanged.
        ''' </summary>
        Private Shared Function EscapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' 先双转义反斜杠，再转义引号 / 换行 / 回车 / 制表
            Dim bs As String = ChrW(92)
            Return s.Replace(bs, bs & bs).Replace(Chr(34), bs & Chr(34)).Replace(Chr(13), bs & "r").Replace(Chr(10), bs & "n").Replace(Chr(9), bs & "t")
        End Function

        Private Shared Function UnescapeJson(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Each two-character escape maps back: n, r and t become control characters, and an
            ' escaped backslash or quote becomes itself. Example: a\"b becomes a"b.
            Return Regex.Replace(s, "\\([nrt\\" & Chr(34) & "])",
                Function(m As Match) As String
                    Dim c As String = m.Groups(1).Value
                    If c = "n" Then Return ChrW(10).ToString()
                    If c = "r" Then Return ChrW(13).ToString()
                    If c = "t" Then Return ChrW(9).ToString()
                    Return c
                End Function)
        End Function

        ''' <summary>
        ''' Hashes the UTF-8 bytes and returns 40 lowercase hex characters. Null is hashed as an
        ''' empty string.
        ''' </summary>
        Private Shared Function Sha1Hex(s As String) As String
            Using sha As SHA1 = SHA1.Create()
                Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(s, "")))
                Dim sb As New StringBuilder(bytes.Length * 2)
                For Each b In bytes
                    sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return sb.ToString()
            End Using
        End Function

        '''<summary>缓存条目。</summary>
        Public Structure Entry
            ''' <summary>
            ''' A default Entry has null strings and zero confidence, which is what misses and parse
            ''' failures return.
            ''' </summary>
            Public BestHash As String
            Public Confidence As Double
            Public Reason As String
        End Structure

    End Class

End Namespace
