' Loads and saves the AI matching settings as a UTF-8 key=value text file in the user's
' application-data folder, while the API key is kept apart in AiCredentialStore. Load starts from
' a new AiMatchSettings and sends the repeatable keys (source files, vector field keys, write-back
' mappings) into lists. Every other key goes through ApplyKeyValue. Save writes the same key names
' back, so a later Load reads them again. Both methods swallow every error: a failed load yields
' defaults or a partial result, and a failed save leaves the caller unaware. GetStoragePath is the
' one place the file location is built.
Namespace 知识库.AI成本测算

    ''' <summary>AI 匹配设置一键加载/保存；落盘到 %APPDATA%\HKCostTools\AI成本测算Settings.txt。</summary>
    Public NotInheritable Class AiMatchSettingsStore

        Private Const FolderName As String = "HKCostTools"
        Private Const FileName As String = "AI成本测算Settings.txt"

        Private Sub New()
        End Sub

        ''' <summary>取设置文件绝对路径；目录不存在时尝试创建。</summary>
        Public Shared Function GetStoragePath() As String
            ' A failure to create the directory is ignored and the path is returned anyway. A
            ' later Load then finds no file, and a Save throws inside its own Try.
            Dim settingsDirectory = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), FolderName)
            If Not IO.Directory.Exists(settingsDirectory) Then
                Try
                    IO.Directory.CreateDirectory(settingsDirectory)
                Catch
                End Try
            End If
            Return IO.Path.Combine(settingsDirectory, FileName)
        End Function

        ''' <summary>加载设置；失败一律静默回退默认值。</summary>
        Public Shared Function Load() As AiMatchSettings
            Dim settings As New AiMatchSettings()
            Dim mappings As New List(Of WritebackFieldMapping)()
            Try
                Dim path = GetStoragePath()
                ' Without a file only the API key is loaded. The list properties keep their
                ' initial values, because this early return skips assigning WritebackMappings.
                If Not IO.File.Exists(path) Then
                    settings.ApiKey = AiCredentialStore.Load()
                    Return settings
                End If
                For Each line In IO.File.ReadAllLines(path, Text.Encoding.UTF8)
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    ' Blank lines and lines starting with # after leading spaces are skipped. A
                    ' line needs at least one character before its =, so "=x" and lines without =
                    ' are dropped. Only the first = splits the line, so values may contain further
                    ' = signs.
                    If line.TrimStart().StartsWith("#") Then Continue For
                    Dim idx = line.IndexOf("="c)
                    If idx <= 0 Then Continue For
                    Dim key = line.Substring(0, idx).Trim()
                    Dim value = line.Substring(idx + 1).Trim()
                    ' The three repeatable keys are compared ignoring case, and each occurrence
                    ' appends to a list. All other keys go to ApplyKeyValue, which drops unknown
                    ' ones.
                    If String.Equals(key, "WritebackMapping", StringComparison.OrdinalIgnoreCase) Then
                        Dim entry = ParseMappingLine(value)
                        If entry IsNot Nothing Then
                            mappings.Add(entry)
                        End If
                    ElseIf String.Equals(key, "EnabledSourceFile", StringComparison.OrdinalIgnoreCase) Then
                        If Not String.IsNullOrWhiteSpace(value) Then settings.EnabledSourceFiles.Add(value.Trim())
                    ElseIf String.Equals(key, "VectorFieldKey", StringComparison.OrdinalIgnoreCase) Then
                        If Not String.IsNullOrWhiteSpace(value) Then settings.VectorFieldKeys.Add(value.Trim())
                    Else
                        ApplyKeyValue(settings, key, value)
                    End If
                Next
            Catch
            End Try
            settings.WritebackMappings = mappings
            ' The API key always comes from the credential store and never from this file.
            settings.ApiKey = AiCredentialStore.Load()
            Return settings
        End Function

        ''' <summary>解析回写映射行 "Label|SourceKey|COLUMN"；格式非法返回 Nothing。</summary>
        Private Shared Function ParseMappingLine(raw As String) As WritebackFieldMapping
            If String.IsNullOrWhiteSpace(raw) Then Return Nothing
            Dim parts = raw.Split(New Char() {"|"c}, 3)
            Dim label As String = If(parts.Length > 0, parts(0).Trim(), "")
            Dim sourceKey As String = If(parts.Length > 1, parts(1).Trim(), "")
            Dim column As String = If(parts.Length > 2, parts(2).Trim().ToUpperInvariant(), "")
            If String.IsNullOrWhiteSpace(label) AndAlso String.IsNullOrWhiteSpace(sourceKey) Then Return Nothing
            Return New WritebackFieldMapping(label, sourceKey, column)
        End Function

        ''' <summary>把设置写盘。</summary>
        Public Shared Sub Save(settings As AiMatchSettings)
            If settings Is Nothing Then Return
            Try
                Dim sb As New Text.StringBuilder()
                sb.AppendLine("# AI 成本测算设置（由程序维护，勿手动编辑 ApiKey 字段）")
                sb.AppendLine("ChatModel=" & settings.ChatModel)
                sb.AppendLine("EmbeddingModel=" & settings.EmbeddingModel)
                sb.AppendLine("RerankModel=" & settings.RerankModel)
                ' Each line mirrors a key that Load reads back. Booleans become 1 or 0, and
                ' numbers use invariant culture, with the threshold and weight rounded to two
                ' decimals: 0.756 is stored as 0.76.
                sb.AppendLine("HeaderRowIndex=" & settings.HeaderRowIndex.ToString(System.Globalization.CultureInfo.InvariantCulture))
                sb.AppendLine("NameColumnLetter=" & settings.NameColumnLetter)
                sb.AppendLine("FeatureColumnLetter=" & settings.FeatureColumnLetter)
                sb.AppendLine("UnitColumnLetter=" & settings.UnitColumnLetter)
                sb.AppendLine("SpecColumnLetter=" & settings.SpecColumnLetter)
                sb.AppendLine("BrandColumnLetter=" & settings.BrandColumnLetter)
                sb.AppendLine("QuantityColumnLetter=" & settings.QuantityColumnLetter)
                sb.AppendLine("LossRateWritebackLetter=" & settings.LossRateWritebackLetter)
                sb.AppendLine("MaterialPriceWritebackLetter=" & settings.MaterialPriceWritebackLetter)
                sb.AppendLine("OtherPriceWritebackLetter=" & settings.OtherPriceWritebackLetter)
                sb.AppendLine("RemarkWritebackLetter=" & settings.RemarkWritebackLetter)
                sb.AppendLine("TopK=" & settings.TopK.ToString(System.Globalization.CultureInfo.InvariantCulture))
                sb.AppendLine("ConfidenceThreshold=" & settings.ConfidenceThreshold.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                sb.AppendLine("EnforceUnitMatch=" & If(settings.EnforceUnitMatch, "1", "0"))
                sb.AppendLine("UseSemanticRetrieval=" & If(settings.UseSemanticRetrieval, "1", "0"))
                sb.AppendLine("LexicalPoolSize=" & settings.LexicalPoolSize.ToString(System.Globalization.CultureInfo.InvariantCulture))
                sb.AppendLine("LexicalWeight=" & settings.LexicalWeight.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                sb.AppendLine("UseReranker=" & If(settings.UseReranker, "1", "0"))
                sb.AppendLine("RerankModel=" & settings.RerankModel)
                ' List entries are written one line each under their repeatable key, with blanks
                ' skipped and values trimmed, matching how Load adds them back.
                If settings.EnabledSourceFiles IsNot Nothing Then
                    For Each n In settings.EnabledSourceFiles
                        If Not String.IsNullOrWhiteSpace(n) Then sb.Append("EnabledSourceFile=").AppendLine(n.Trim())
                    Next
                End If
                If settings.VectorFieldKeys IsNot Nothing Then
                    For Each k In settings.VectorFieldKeys
                        If Not String.IsNullOrWhiteSpace(k) Then sb.Append("VectorFieldKey=").AppendLine(k.Trim())
                    Next
                End If
                If settings.WritebackMappings IsNot Nothing Then
                    For Each entry In settings.WritebackMappings
                        If entry Is Nothing Then Continue For
                        ' Each part is sanitized so the line splits back into the same three
                        ' parts. The column is upper-cased before sanitizing, matching
                        ' ParseMappingLine.
                        Dim safeLabel = SanitizeMappingPart(entry.Label)
                        Dim safeKey = SanitizeMappingPart(entry.SourceKey)
                        Dim safeCol = SanitizeMappingPart((If(entry.TargetColumnLetter, "")).ToUpperInvariant())
                        sb.Append("WritebackMapping=").Append(safeLabel).Append("|"c).Append(safeKey).Append("|"c).AppendLine(safeCol)
                    Next
                End If
                Dim path = GetStoragePath()
                IO.File.WriteAllText(path, sb.ToString(), Text.Encoding.UTF8)
                ' Runs only if the file write succeeded, since an exception jumps past it to the
                ' empty Catch. A null key is stored as empty.
                AiCredentialStore.Save(If(settings.ApiKey, ""))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the pipe separator with a full-width slash and line breaks with spaces, so a
        ''' value can neither add a mapping part nor split the line. Example: "A|B" is saved as
        ''' "A／B".
        ''' </summary>
        Private Shared Function SanitizeMappingPart(raw As String) As String
            If String.IsNullOrEmpty(raw) Then Return ""
            Return raw.Replace("|"c, "／"c).Replace(ChrW(13), " "c).Replace(ChrW(10), " "c).Trim()
        End Function

        ''' <summary>按 key 把字符串值回填到 settings 对应字段。</summary>
        Private Shared Sub ApplyKeyValue(s As AiMatchSettings, key As String, value As String)
            ' Numbers that fail to parse leave the current value in place. Booleans are true only
            ' for 1 or for true in any case, so any other text, such as yes, sets false. Column
            ' letters are stored as written, without the upper-casing applied to mapping columns.
            Select Case key
                Case "ChatModel" : s.ChatModel = value
                Case "EmbeddingModel" : s.EmbeddingModel = value
                Case "RerankModel" : s.RerankModel = value
                Case "HeaderRowIndex"
                    Dim n As Integer
                    If Integer.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then s.HeaderRowIndex = n
                Case "NameColumnLetter" : s.NameColumnLetter = value
                Case "FeatureColumnLetter" : s.FeatureColumnLetter = value
                Case "UnitColumnLetter" : s.UnitColumnLetter = value
                Case "SpecColumnLetter" : s.SpecColumnLetter = value
                Case "BrandColumnLetter" : s.BrandColumnLetter = value
                Case "QuantityColumnLetter" : s.QuantityColumnLetter = value
                Case "LossRateWritebackLetter" : s.LossRateWritebackLetter = value
                Case "MaterialPriceWritebackLetter" : s.MaterialPriceWritebackLetter = value
                Case "OtherPriceWritebackLetter" : s.OtherPriceWritebackLetter = value
                Case "RemarkWritebackLetter" : s.RemarkWritebackLetter = value
                Case "TopK"
                    Dim n As Integer
                    If Integer.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then s.TopK = n
                Case "ConfidenceThreshold"
                    Dim f As Double
                    If Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, f) Then s.ConfidenceThreshold = f
                Case "EnforceUnitMatch" : s.EnforceUnitMatch = (value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                Case "UseSemanticRetrieval" : s.UseSemanticRetrieval = (value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
                Case "LexicalPoolSize"
                    Dim n As Integer
                    If Integer.TryParse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then s.LexicalPoolSize = n
                Case "LexicalWeight"
                    Dim f As Double
                    If Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, f) Then s.LexicalWeight = f
                Case "UseReranker" : s.UseReranker = (value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase))
            End Select
        End Sub

    End Class

End Namespace
