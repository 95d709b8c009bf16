' Stores embedding vectors for quota candidates in the ai_quota_vectors table of the SQLite file
' opened by AppDataSqliteDatabase, keyed by content hash and model version. Callers derive a key
' per candidate or per vector text with the hash functions, fetch existing vectors with LoadMany,
' and write new ones with SaveMany; Purge and CountRows act on a single model version. Each public
' database operation opens its own connection and first calls EnsureSchema, which runs the CREATE
' statement once per process. Vectors are kept as raw four-byte float blobs alongside their
' dimension.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports Cost.知识库

Namespace 知识库.AI成本测算

    ''' <summary>
    ''' 定额向量的持久化存储。与 AppDataSqliteDatabase 共用同一份 SQLite 文件。
    ''' 主键 content_hash 由 (来源|节点|名称|规格|单位|备注) 联合计算，这样成本库仅 RawData 字段顺序变化时不会破坏缓存；
    ''' 模型切换通过 model_version 隔离，旧条目不会被新模型命中。
    ''' </summary>
    Public NotInheritable Class QuotaVectorStore

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only LoadMany builds its SQL from this constant; the other statements spell the table
        ''' name literally, so a rename must change every one of them.
        ''' </summary>
        Private Const TableName As String = "ai_quota_vectors"

        ''' <summary>
        ''' Once true, the CREATE statement is skipped for the rest of the process.
        ''' </summary>
        Private Shared _schemaEnsured As Boolean

        ''' <summary>
        ''' 计算候选定额的内容指纹，用于识别哪些定额需要重新向量化。
        ''' 仅使用"会影响向量语义"的字段：来源/节点/名称/规格/单位/备注。
        ''' RawData 中其他列（如价格、品牌）不会进入指纹，避免无谓的再嵌入。
        ''' </summary>
        Public Shared Function ComputeContentHash(c As QuotaCandidate) As String
            If c Is Nothing Then Return ""

            Dim sb As New StringBuilder()
            ' Fields are joined with "|" and null fields add nothing; file "a" and name "b" with
            ' all other fields empty give "a||b|||".
            sb.Append(c.SourceFile): sb.Append("|")
            sb.Append(c.NodePath): sb.Append("|")
            sb.Append(c.Name): sb.Append("|")
            sb.Append(c.Spec): sb.Append("|")
            sb.Append(c.Unit): sb.Append("|")
            sb.Append(c.Remark)

            Return Sha1Hex(sb.ToString())
        End Function

        ''' <summary>
        ''' Keys a vector by the exact text sent for embedding, using the same SHA-1 hex form as
        ''' ComputeContentHash.
        ''' </summary>
        Public Shared Function ComputeVectorContentHash(vectorText As String) As String
            Return Sha1Hex(vectorText)
        End Function

        ''' <summary>
        ''' 批量加载向量；返回 contentHash -> float[] 的字典。
        ''' 未命中的 hash 不会出现在结果中，调用方需自行判断。
        ''' </summary>
        Public Shared Function LoadMany(hashes As IEnumerable(Of String), modelVersion As String) As Dictionary(Of String, Single())
            Dim result As New Dictionary(Of String, Single())(StringComparer.Ordinal)
            If hashes Is Nothing Then Return result

            Dim list As New List(Of String)()
            For Each h In hashes
                ' Blank hashes are skipped; duplicates are kept and queried again, but the result
                ' keeps only one entry per hash.
                If Not String.IsNullOrWhiteSpace(h) Then list.Add(h)
            Next
            If list.Count = 0 Then Return result

            Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                EnsureSchema(connection)

                ' SQLite 参数化 IN 子句在条目很多时会触发 999 限制，这里按批次查询
                Const BATCH As Integer = 500
                ' For 1,203 hashes the batches start at offsets 0, 500 and 1000 and take 500, 500
                ' and 203, so each query uses at most 501 parameters.
                For offset As Integer = 0 To list.Count - 1 Step BATCH
                    Dim take As Integer = Math.Min(BATCH, list.Count - offset)
                    Dim batchList As New List(Of String)()
                    Using command As New SQLiteCommand(connection)
                        Dim sb As New StringBuilder()
                        sb.Append("SELECT content_hash, dim, vector FROM ").Append(TableName).Append(" WHERE model_version = @mv AND content_hash IN (")
                        For i As Integer = 0 To take - 1
                            If i > 0 Then sb.Append(","c)
                            ' Each batch uses a new command, so parameter names restart at @h0.
                            Dim p As String = "@h" & i.ToString()
                            sb.Append(p)
                            command.Parameters.AddWithValue(p, list(offset + i))
                        Next
                        sb.Append(");")

                        command.Parameters.AddWithValue("@mv", If(modelVersion, ""))
                        command.CommandText = sb.ToString()
                        Using reader As SQLiteDataReader = command.ExecuteReader()
                            While reader.Read()
                                Dim h As String = reader.GetString(0)
                                Dim dim_ As Integer = reader.GetInt32(1)
                                Dim bytes() As Byte = DirectCast(reader.GetValue(2), Byte())
                                ' Rows whose dim is not positive or whose blob holds fewer than
                                ' dim*4 bytes are skipped and look like misses to the caller.
                                Dim vec As Single() = BytesToFloats(bytes, dim_)
                                If vec IsNot Nothing AndAlso Not result.ContainsKey(h) Then
                                    result(h) = vec
                                End If
                            End While
                        End Using
                    End Using
                Next
            End Using

            Return result
        End Function

        ''' <summary>
        ''' 批量写入向量；同 hash+modelVersion 视为覆盖。
        ''' </summary>
        Public Shared Sub SaveMany(entries As IEnumerable(Of KeyValuePair(Of String, Single())), modelVersion As String)
            If entries Is Nothing Then Return

            Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                EnsureSchema(connection)
                ' All rows are written in one transaction, so either the whole batch is committed
                ' or none of it is.
                Using transaction As SQLiteTransaction = connection.BeginTransaction()
                    Using command As New SQLiteCommand(
                        "INSERT OR REPLACE INTO ai_quota_vectors(content_hash, model_version, dim, vector, updated_utc) " &
                        "VALUES (@h, @mv, @dim, @vec, @u);", connection, transaction)

                        Dim pHash As SQLiteParameter = command.Parameters.Add("@h", DbType.String)
                        Dim pModel As SQLiteParameter = command.Parameters.Add("@mv", DbType.String)
                        Dim pDim As SQLiteParameter = command.Parameters.Add("@dim", DbType.Int32)
                        Dim pBytes As SQLiteParameter = command.Parameters.Add("@vec", DbType.Binary)
                        ' The parameters are created once and rebound for each row, reusing one
                        ' command for the whole batch.
                        Dim pNow As SQLiteParameter = command.Parameters.Add("@u", DbType.String)

                        ' Every row in the batch gets the same timestamp, written in the
                        ' round-trip "o" format.
                        Dim nowText As String = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
                        For Each kv In entries
                            ' Entries with a blank hash or an empty vector are skipped without
                            ' error.
                            If String.IsNullOrWhiteSpace(kv.Key) Then Continue For
                            If kv.Value Is Nothing OrElse kv.Value.Length = 0 Then Continue For
                            pHash.Value = kv.Key
                            pModel.Value = If(modelVersion, "")
                            ' dim counts floats, not bytes: a 1024-float vector stores dim 1024
                            ' and a 4096-byte blob.
                            pDim.Value = kv.Value.Length
                            pBytes.Value = FloatsToBytes(kv.Value)
                            pNow.Value = nowText
                            command.ExecuteNonQuery()
                        Next
                    End Using
                    transaction.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Deletes every vector stored under one model version; a null version is treated as "".
        ''' </summary>
        Public Shared Sub Purge(modelVersion As String)
            Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                EnsureSchema(connection)
                Using command As New SQLiteCommand("DELETE FROM ai_quota_vectors WHERE model_version = @mv;", connection)
                    command.Parameters.AddWithValue("@mv", If(modelVersion, ""))
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Shared Function CountRows(modelVersion As String) As Integer
            Using connection As SQLiteConnection = AppDataSqliteDatabase.OpenConnection()
                EnsureSchema(connection)
                Using command As New SQLiteCommand("SELECT COUNT(*) FROM ai_quota_vectors WHERE model_version = @mv;", connection)
                    command.Parameters.AddWithValue("@mv", If(modelVersion, ""))
                    Dim value As Object = command.ExecuteScalar()
                    ' Returns 0 when the scalar comes back empty or as DBNull.
                    If value Is Nothing OrElse value Is DBNull.Value Then Return 0
                    Return Convert.ToInt32(value)
                End Using
            End Using
        End Function

        Private Shared Sub EnsureSchema(connection As SQLiteConnection)
            If _schemaEnsured Then Return

            Using command As New SQLiteCommand(
                "CREATE TABLE IF NOT EXISTS ai_quota_vectors (" &
                "content_hash TEXT NOT NULL, " &
                "model_version TEXT NOT NULL, " &
                "dim INTEGER NOT NULL, " &
                "vector BLOB NOT NULL, " &
                "updated_utc TEXT NOT NULL, " &
                "PRIMARY KEY(content_hash, model_version));", connection)
                command.ExecuteNonQuery()
            End Using

            _schemaEnsured = True
        End Sub

        Private Shared Function FloatsToBytes(vec As Single()) As Byte()
            If vec Is Nothing Then Return New Byte(-1) {}
            ' Four bytes per float, copied in machine byte order; three floats become a 12-byte
            ' array.
            Dim bytes(vec.Length * 4 - 1) As Byte
            Buffer.BlockCopy(vec, 0, bytes, 0, bytes.Length)
            Return bytes
        End Function

        Private Shared Function BytesToFloats(bytes() As Byte, dim_ As Integer) As Single()
            If bytes Is Nothing OrElse dim_ <= 0 Then Return Nothing
            ' Only the first dim*4 bytes are read; any extra trailing bytes are ignored.
            If bytes.Length < dim_ * 4 Then Return Nothing
            Dim vec(dim_ - 1) As Single
            Buffer.BlockCopy(bytes, 0, vec, 0, dim_ * 4)
            Return vec
        End Function

        Private Shared Function Sha1Hex(s As String) As String
            Using sha As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
                ' A null string is hashed as "", and the UTF-8 bytes hash to 40 lowercase hex
                ' characters.
                Dim bytes() As Byte = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(s, "")))
                Dim sb As New StringBuilder(bytes.Length * 2)
                For Each b In bytes
                    sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return sb.ToString()
            End Using
        End Function

    End Class

End Namespace
