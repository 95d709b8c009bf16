' Persists the shared AI settings as a UTF-8 key=value text file under the roaming
' application-data folder, while the API key goes through AiGlobalCredentialStore. Load parses the
' file line by line into a fresh AiGlobalSettings via ApplyKeyValue; when no file exists yet, it
' tries to copy values from a legacy settings store found by reflection. Load and Save both pass
' through ApplyManagedDefaults, so the model names and the two retrieval switches end up at the
' class defaults whatever the file holds. I/O and reflection failures are swallowed, leaving
' defaults or whatever was already applied.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace DordeLix.Settings
    ''' <summary>
    ''' DordeLix 公共设置读写（API Key 单独保存）
    ''' </summary>
    Public NotInheritable Class AiGlobalSettingsStore
        Private Const FolderName As String = "ValdeFen"
        Private Const FileName As String = "DordeLixSettings.txt"

        Private Sub New()
        End Sub

        Public Shared Function GetStoragePath() As String
            ' The folder is created on demand. If creation fails, the error is ignored and the
            ' path is still returned, so the later read or write fails instead and is caught by
            ' its caller.
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), FolderName)
            If Not Directory.Exists(dir) Then
                Try
                    Directory.CreateDirectory(dir)
                Catch
                End Try
            End If
            Return Path.Combine(dir, FileName)
        End Function

        Public Shared Function Load() As AiGlobalSettings
            Dim result As New AiGlobalSettings()
            Try
                Dim storagePath = GetStoragePath()
                ' A missing file is the only case that triggers the legacy import; an existing but
                ' empty file yields plain defaults.
                If File.Exists(storagePath) Then
                    Dim lines = File.ReadAllLines(storagePath, Encoding.UTF8)
                    For Each raw In lines
                        ' Blank lines, and lines whose first non-space character is #, are skipped
                        ' as comments, matching the header Save writes.
                        If String.IsNullOrWhiteSpace(raw) OrElse raw.TrimStart().StartsWith("#") Then Continue For
                        Dim idx = raw.IndexOf("="c)
                        ' Only the first = splits key from value, so a value may itself contain =.
                        ' A line with no =, or one starting with = (idx 0, empty key), is skipped.
                        If idx <= 0 Then Continue For
                        Dim key = raw.Substring(0, idx).Trim()
                        Dim value = raw.Substring(idx + 1).Trim()
                        ApplyKeyValue(result, key, value)
                    Next
                Else
                    TryImportLegacyAiCostSettings(result)
                End If
            Catch
            End Try
            ' The API key is never read from the text file. It comes from the credential store
            ' after parsing and replaces any value set earlier.
            result.ApiKey = AiGlobalCredentialStore.Load()
            ' Applied last, so file or legacy values for the models and switches do not survive
            ' Load.
            ApplyManagedDefaults(result)
            Return result
        End Function

        Public Shared Sub Save(settings As AiGlobalSettings)
            If settings Is Nothing Then Return
            ' Pins the same managed values on the caller's object before writing, so the caller's
            ' object matches what is persisted.
            ApplyManagedDefaults(settings)
            Try
                Dim sb = New StringBuilder()
                sb.AppendLine("# DordeLix 公共设置（API Key 单独加密保存）")
                sb.AppendLine("ChatModel=" & settings.ChatModel)
                sb.AppendLine("EmbeddingModel=" & settings.EmbeddingModel)
                sb.AppendLine("RerankModel=" & settings.RerankModel)
                sb.AppendLine("UseSemanticRetrieval=" & If(settings.UseSemanticRetrieval, "1", "0"))
                sb.AppendLine("UseReranker=" & If(settings.UseReranker, "1", "0"))
                sb.AppendLine("TopK=" & settings.TopK.ToString(CultureInfo.InvariantCulture))
                sb.AppendLine("LexicalPoolSize=" & settings.LexicalPoolSize.ToString(CultureInfo.InvariantCulture))
                ' Written with two decimals, e.g. 0.3 becomes "0.30", which Load parses back with
                ' the invariant culture.
                sb.AppendLine("LexicalWeight=" & settings.LexicalWeight.ToString("0.00", CultureInfo.InvariantCulture))
                If settings.VectorizedSourceFiles IsNot Nothing Then
                    ' Each path gets its own VectorizedSourceFile line. Load appends every such
                    ' line to the list, so order and duplicates round-trip.
                    For Each f In settings.VectorizedSourceFiles
                        If Not String.IsNullOrWhiteSpace(f) Then
                            sb.Append("VectorizedSourceFile=").AppendLine(f.Trim())
                        End If
                    Next
                End If
                ' Written with a BOM, which ReadAllLines with UTF8 skips on load. If this write
                ' throws, the credential save below is skipped too, since both share one Try.
                File.WriteAllText(GetStoragePath(), sb.ToString(), New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True))
                AiGlobalCredentialStore.Save(If(settings.ApiKey, ""))
            Catch
            End Try
        End Sub

        Private Shared Sub ApplyManagedDefaults(settings As AiGlobalSettings)
            If settings Is Nothing Then Return
            settings.ChatModel = AiGlobalSettings.DefaultChatModel
            settings.EmbeddingModel = AiGlobalSettings.DefaultEmbeddingModel
            settings.RerankModel = AiGlobalSettings.DefaultRerankModel
            settings.UseSemanticRetrieval = True
            settings.UseReranker = True
        End Sub

        Private Shared Sub ApplyKeyValue(settings As AiGlobalSettings, key As String, value As String)
            ' Keys match case-sensitively and unknown keys are ignored. A value that fails to
            ' parse leaves the previous value in place, e.g. TopK=abc keeps 8.
            Select Case key
                Case "ChatModel"
                    settings.ChatModel = value
                Case "EmbeddingModel"
                    settings.EmbeddingModel = value
                Case "RerankModel"
                    settings.RerankModel = value
                Case "UseSemanticRetrieval"
                    settings.UseSemanticRetrieval = IsTrue(value)
                Case "UseReranker"
                    settings.UseReranker = IsTrue(value)
                Case "TopK"
                    Dim i As Integer
                    If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then settings.TopK = i
                Case "LexicalPoolSize"
                    Dim i As Integer
                    If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then settings.LexicalPoolSize = i
                Case "LexicalWeight"
                    Dim d As Double
                    If Double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then settings.LexicalWeight = d
                Case "VectorizedSourceFile"
                    ' Adds rather than replaces, because the file repeats this key once per path.
                    If Not String.IsNullOrWhiteSpace(value) Then settings.VectorizedSourceFiles.Add(value.Trim())
            End Select
        End Sub

        ''' <summary>
        ''' Only "1" and "true" in any case count as true; "yes" or "0" give False.
        ''' </summary>
        Private Shared Function IsTrue(value As String) As Boolean
            Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Sub TryImportLegacyAiCostSettings(settings As AiGlobalSettings)
            Dim legacySettings As Object = Nothing
            Try
                ' Matches on the bare type name in any loaded assembly, so the legacy store is
                ' used only if its assembly is already loaded. Its Load must be a public static
                ' method taking no arguments, or Invoke throws and the import is abandoned.
                Dim legacyType = FindLoadedType("AiMatchSettingsStore")
                If legacyType Is Nothing Then
                    Return
                End If

                Dim loadMethod = legacyType.GetMethod("Load", BindingFlags.Public Or BindingFlags.Static)
                If loadMethod Is Nothing Then
                    Return
                End If

                legacySettings = loadMethod.Invoke(Nothing, Nothing)
                If legacySettings Is Nothing Then
                    Return
                End If

                settings.ChatModel = GetStringProperty(legacySettings, "ChatModel", settings.ChatModel)
                settings.EmbeddingModel = GetStringProperty(legacySettings, "EmbeddingModel", settings.EmbeddingModel)
                settings.RerankModel = GetStringProperty(legacySettings, "RerankModel", settings.RerankModel)
                settings.UseSemanticRetrieval = GetBooleanProperty(legacySettings, "UseSemanticRetrieval", settings.UseSemanticRetrieval)
                settings.UseReranker = GetBooleanProperty(legacySettings, "UseReranker", settings.UseReranker)
                ' TopK is held to at least 1, and the pool to at least TopK: with TopK 8 and a
                ' legacy pool of 5, the pool becomes 8.
                settings.TopK = Math.Max(1, GetIntegerProperty(legacySettings, "TopK", settings.TopK))
                settings.LexicalPoolSize = Math.Max(settings.TopK, GetIntegerProperty(legacySettings, "LexicalPoolSize", settings.LexicalPoolSize))
                settings.LexicalWeight = GetDoubleProperty(legacySettings, "LexicalWeight", settings.LexicalWeight)
                settings.ApiKey = GetStringProperty(legacySettings, "ApiKey", settings.ApiKey)
            Catch
            End Try
        End Sub

        Private Shared Function FindLoadedType(typeName As String) As Type
            ' The first assembly in enumeration order holding a match wins. Assemblies whose
            ' GetTypes throws are skipped.
            For Each loadedAssembly In AppDomain.CurrentDomain.GetAssemblies()
                Try
                    For Each candidateType In loadedAssembly.GetTypes()
                        If String.Equals(candidateType.Name, typeName, StringComparison.Ordinal) Then
                            Return candidateType
                        End If
                    Next
                Catch
                End Try
            Next
            Return Nothing
        End Function

        Private Shared Function GetStringProperty(source As Object, propertyName As String, fallback As String) As String
            Try
                ' A missing property makes GetProperty return Nothing, and the call on it throws,
                ' so the catch returns the fallback. Null or whitespace strings also fall back.
                Dim value = source.GetType().GetProperty(propertyName).GetValue(source, Nothing)
                If value Is Nothing Then
                    Return fallback
                End If
                Dim textValue = CStr(value)
                If String.IsNullOrWhiteSpace(textValue) Then
                    Return fallback
                End If
                Return textValue
            Catch
                Return fallback
            End Try
        End Function

        Private Shared Function GetBooleanProperty(source As Object, propertyName As String, fallback As Boolean) As Boolean
            Try
                Dim value = source.GetType().GetProperty(propertyName).GetValue(source, Nothing)
                If value Is Nothing Then
                    Return fallback
                End If
                ' Convert accepts a Boolean or the strings "True" and "False"; a string such as
                ' "1" throws and falls back.
                Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            Catch
                Return fallback
            End Try
        End Function

        Private Shared Function GetIntegerProperty(source As Object, propertyName As String, fallback As Integer) As Integer
            Try
                Dim value = source.GetType().GetProperty(propertyName).GetValue(source, Nothing)
                If value Is Nothing Then
                    Return fallback
                End If
                ' A fractional number is rounded, e.g. 8.6 becomes 9; non-numeric text falls back.
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Catch
                Return fallback
            End Try
        End Function

        Private Shared Function GetDoubleProperty(source As Object, propertyName As String, fallback As Double) As Double
            Try
                Dim value = source.GetType().GetProperty(propertyName).GetValue(source, Nothing)
                If value Is Nothing Then
                    Return fallback
                End If
                ' Numeric types and invariant-format strings such as "0.3" convert; anything else
                ' falls back.
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Catch
                Return fallback
            End Try
        End Function
    End Class
End Namespace
