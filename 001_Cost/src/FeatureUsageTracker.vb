' Records ribbon feature clicks and posts each one as a small JSON event to an HTTPS endpoint from
' a thread-pool thread. TrackFeatureClick is the entry point: it loads settings once from a
' key=value file in the data folder, resolves a display name, id and group through three static
' lookup tables, gathers licensing values, and queues the send. A shared counter limits how many
' events may be queued or sending at once, and each queued event frees its slot when its worker
' finishes. Settings-file and network errors are caught and ignored, so tracking does not
' interrupt the caller.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Threading

Friend NotInheritable Class FeatureUsageTracker
    ''' <summary>
    ''' Used when the settings file has no EndpointUrl entry. It must be an absolute https URL, or
    ''' NormalizeEndpointUrl blanks it and tracking is disabled.
    ''' </summary>
    Private Const DefaultEndpointUrl As String = "https://portal.example/api/plugin/feature-click/"
    Private Const SettingsFileName As String = "FeatureUsageTracker.config"
    ''' <summary>
    ''' Clicks arriving while this many events are already pending are dropped, not delayed.
    ''' </summary>
    Private Const MaxPendingEvents As Integer = 32
    Private Const AllowLocalDevelopmentEndpoint As Boolean = False

    ''' <summary>
    ''' Guards only the first settings load. After that the fields below are read without locking.
    ''' </summary>
    Private Shared ReadOnly SettingsSyncRoot As New Object
    ''' <summary>
    ''' The three lookup tables are built once when the type initialises. They use case-insensitive
    ''' keys, so "一键Round" and "一键round" hit the same entry.
    ''' </summary>
    Private Shared ReadOnly FeatureDisplayNames As Dictionary(Of String, String) = CreateFeatureDisplayNames()
    Private Shared ReadOnly FeatureIds As Dictionary(Of String, String) = CreateFeatureIds()
    Private Shared ReadOnly FeatureGroups As Dictionary(Of String, String) = CreateFeatureGroups()
    ''' <summary>
    ''' Read outside the lock on the fast path. It is set only after the other settings fields have
    ''' been assigned.
    ''' </summary>
    Private Shared _settingsLoaded As Boolean
    ''' <summary>
    ''' These defaults apply until LoadSettingsIfNeeded replaces them with values from the file.
    ''' </summary>
    Private Shared _enabled As Boolean = True
    Private Shared _endpointUrl As String = DefaultEndpointUrl
    Private Shared _clientId As String = ""
    ''' <summary>
    ''' Count of events that are queued or sending. It is changed only through Interlocked, because
    ''' thread-pool workers decrement it concurrently with callers incrementing it.
    ''' </summary>
    Private Shared _pendingCount As Integer

    ''' <summary>
    ''' Private constructor, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A non-blank featureId or groupName from the caller takes precedence over the lookup tables.
    ''' Blank or omitted values fall back to the tables and then to the defaults.
    ''' </summary>
    Public Shared Sub TrackFeatureClick(featureName As String,
                                        Optional featureId As String = "",
                                        Optional groupName As String = "")
        ' Null or whitespace names are ignored before any settings I/O happens. Longer names are
        ' trimmed and cut to 120 characters.
        Dim displayFeatureName As String = LimitString(If(featureName, "").Trim(), 120)
        If displayFeatureName.Length = 0 Then
            Return
        End If

        LoadSettingsIfNeeded()
        If Not _enabled OrElse String.IsNullOrWhiteSpace(_endpointUrl) Then
            Return
        End If

        ' Reserves a slot first and undoes the reservation if over the cap. For example, with 32
        ' pending the increment gives 33, which is more than 32, so the count goes back to 32 and
        ' the click is dropped.
        If Interlocked.Increment(_pendingCount) > MaxPendingEvents Then
            Interlocked.Decrement(_pendingCount)
            Return
        End If

        Dim displayName As String = ResolveDisplayName(displayFeatureName)
        Dim machineCode As String = ""
        Dim activationToken As String = ""
        ' A licensing lookup failure does not stop tracking. The event is still sent with blank
        ' machine code and token.
        Try
            machineCode = LicenseActivationService.GetMachineCode()
            activationToken = LicenseActivationService.GetActivationTokenForTelemetry()
        Catch
        End Try

        ' Each field is cut to a fixed maximum length. OccurredAtUtc uses the "o" round-trip
        ' format, an ISO 8601 UTC timestamp with fractional seconds.
        Dim usageEvent As New FeatureClickEvent With {
            .FeatureId = LimitString(ResolveFeatureId(displayFeatureName, displayName, featureId), 80),
            .FeatureName = displayName,
            .GroupName = LimitString(ResolveFeatureGroup(displayFeatureName, displayName, groupName), 80),
            .ClientId = LimitString(_clientId, 80),
            .MachineCode = LimitString(machineCode, 40),
            .ActivationToken = LimitString(activationToken, 600),
            .AppVersion = LimitString(GetAppVersion(), 40),
            .Source = "excel-addin",
            .OccurredAtUtc = DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)
        }

        Try
            ' If queuing returns False or throws, SendQueuedEvent will never run to release the
            ' slot, so it is released here instead.
            If Not ThreadPool.QueueUserWorkItem(AddressOf SendQueuedEvent, usageEvent) Then
                Interlocked.Decrement(_pendingCount)
            End If
        Catch
            Interlocked.Decrement(_pendingCount)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. The Finally block releases the slot reserved in
    ''' TrackFeatureClick whether the send succeeds, fails, or the state is not an event.
    ''' </summary>
    Private Shared Sub SendQueuedEvent(state As Object)
        Try
            Dim usageEvent As FeatureClickEvent = TryCast(state, FeatureClickEvent)
            If usageEvent Is Nothing Then
                Return
            End If

            SendEvent(usageEvent)
        Catch
        Finally
            Interlocked.Decrement(_pendingCount)
        End Try
    End Sub

    ''' <summary>
    ''' Performs a single POST with 5-second connect and read/write timeouts. The response body is
    ''' not read, no retry is attempted, and any exception is swallowed.
    ''' </summary>
    Private Shared Sub SendEvent(usageEvent As FeatureClickEvent)
        Try
            ' The OR adds TLS 1.2 to the process-wide protocol set without removing protocols
            ' already enabled, so it affects every later request in the process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

            Dim jsonText As String = BuildJson(usageEvent)
            Dim payload As Byte() = Encoding.UTF8.GetBytes(jsonText)
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(_endpointUrl), HttpWebRequest)
            request.Method = WebRequestMethods.Http.Post
            request.ContentType = "application/json; charset=utf-8"
            request.Accept = "application/json"
            request.UserAgent = "HKCostTools/" & usageEvent.AppVersion
            request.Timeout = 5000
            request.ReadWriteTimeout = 5000
            ' ContentLength is the UTF-8 byte count, not the character count. Chinese feature
            ' names take three bytes per character.
            request.ContentLength = payload.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(payload, 0, payload.Length)
            End Using

            Try
                ' The response is disposed immediately only to release the connection; its status
                ' and body are not inspected.
                Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                End Using
            Catch ex As WebException
                ' HttpWebRequest raises WebException for non-success statuses as well. Closing the
                ' attached response frees the connection in that case too.
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Double-checked loading: the unlocked check avoids taking the lock on every click once
    ''' settings are loaded.
    ''' </summary>
    Private Shared Sub LoadSettingsIfNeeded()
        If _settingsLoaded Then
            Return
        End If

        SyncLock SettingsSyncRoot
            ' Re-checked inside the lock because another thread may have finished loading while
            ' this one waited.
            If _settingsLoaded Then
                Return
            End If

            Dim endpointUrl As String = DefaultEndpointUrl
            Dim enabled As Boolean = True
            Dim clientId As String = ""
            ' Set when the file must be rewritten: it is missing or unreadable, a client id had to
            ' be created, or normalization changed the endpoint.
            Dim shouldSave As Boolean = False
            Dim settingsPath As String = GetSettingsFilePath()

            Try
                If File.Exists(settingsPath) Then
                    Dim lines As String() = File.ReadAllLines(settingsPath, Encoding.UTF8)
                    For Each rawLine As String In lines
                        Dim line As String = If(rawLine, "").Trim()
                        ' Blank lines and lines starting with # are skipped, which lets the header
                        ' comments written by SaveSettings survive a reload.
                        If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then
                            Continue For
                        End If

                        Dim separatorIndex As Integer = line.IndexOf("="c)
                        If separatorIndex <= 0 Then
                            Continue For
                        End If

                        Dim key As String = line.Substring(0, separatorIndex).Trim()
                        Dim value As String = line.Substring(separatorIndex + 1).Trim()
                        ' Keys are matched case-insensitively. Unknown keys are ignored and are
                        ' lost if the file is rewritten, since SaveSettings writes only three
                        ' keys.
                        Select Case key.ToLowerInvariant()
                            Case "endpointurl"
                                endpointUrl = value
                            Case "enabled"
                                ' An unrecognised Enabled value leaves tracking on.
                                enabled = ParseBoolean(value, True)
                            Case "clientid"
                                clientId = value
                        End Select
                    Next
                Else
                    shouldSave = True
                End If
            Catch
                ' On a read failure, whatever was parsed before the exception is kept and the file
                ' is rewritten.
                shouldSave = True
            End Try

            ' The generated id is persisted by the save below, so later sessions reuse it. If the
            ' save fails, a new id is generated on the next load.
            If String.IsNullOrWhiteSpace(clientId) Then
                ' The "N" format gives 32 hex digits with no hyphens.
                clientId = Guid.NewGuid().ToString("N")
                shouldSave = True
            End If

            Dim originalEndpointUrl As String = endpointUrl.Trim()
            endpointUrl = NormalizeEndpointUrl(originalEndpointUrl)
            If Not String.Equals(endpointUrl, originalEndpointUrl, StringComparison.OrdinalIgnoreCase) Then
                shouldSave = True
            End If

            ' A rejected or empty endpoint turns tracking off. Because the normalized value also
            ' differs from the original, the next save writes an empty EndpointUrl and
            ' Enabled=false.
            If String.IsNullOrWhiteSpace(endpointUrl) Then
                enabled = False
            End If

            ' All three values are assigned before _settingsLoaded is set, so the fast-path check
            ' only skips loading once they are in place.
            _endpointUrl = endpointUrl
            _enabled = enabled
            _clientId = clientId
            _settingsLoaded = True

            If shouldSave Then
                ' Saved after the shared fields are assigned, because SaveSettings reads those
                ' fields rather than the local variables.
                SaveSettings(settingsPath)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Prefers the add-in's database data folder. If that call throws or returns blank, it falls
    ''' back to an application-named folder under the roaming AppData directory.
    ''' </summary>
    Private Shared Function GetSettingsFilePath() As String
        Dim dataFolderPath As String = ""
        Try
            dataFolderPath = AppDataSqliteDatabase.GetDataFolderPath()
        Catch
        End Try

        If String.IsNullOrWhiteSpace(dataFolderPath) Then
            dataFolderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HKCostTools")
        End If

        Return Path.Combine(dataFolderPath, SettingsFileName)
    End Function

    ''' <summary>
    ''' Rewrites the whole file with two comment lines and the three known keys. Errors are ignored,
    ''' leaving the in-memory settings active for this session only.
    ''' </summary>
    Private Shared Sub SaveSettings(settingsPath As String)
        Try
            Dim directoryPath As String = Path.GetDirectoryName(settingsPath)
            If Not String.IsNullOrWhiteSpace(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Dim lines As String() = {
                "# 表格造价工具箱功能点击统计配置",
                "# Enabled=false 可关闭插件功能点击统计；EndpointUrl 可切换到自有门户 API。",
                "Enabled=" & If(_enabled, "true", "false"),
                "EndpointUrl=" & _endpointUrl,
                "ClientId=" & _clientId
            }
            File.WriteAllLines(settingsPath, lines, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Accepts English and Chinese on/off words after trimming and lower-casing. Anything else,
    ''' including null, returns defaultValue.
    ''' </summary>
    Private Shared Function ParseBoolean(value As String, defaultValue As Boolean) As Boolean
        Select Case If(value, "").Trim().ToLowerInvariant()
            Case "1", "true", "yes", "on", "enabled", "是", "启用"
                Return True
            Case "0", "false", "no", "off", "disabled", "否", "关闭"
                Return False
            Case Else
                Return defaultValue
        End Select
    End Function

    ''' <summary>
    ''' Only absolute URIs with the https scheme pass. Relative, malformed or http addresses return
    ''' an empty string.
    ''' </summary>
    Private Shared Function NormalizeEndpointUrl(value As String) As String
        Dim endpointUri As Uri = Nothing
        If Uri.TryCreate((If(value, "")).Trim(), UriKind.Absolute, endpointUri) AndAlso
           String.Equals(endpointUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
            Return endpointUri.AbsoluteUri
        End If

        Return ""
    End Function

    ''' <summary>
    ''' RegisterDisplayName maps both the alias and the canonical spelling to the canonical name.
    ''' For example, "编码加 0" and "编码+0" both display as "编码+0".
    ''' </summary>
    Private Shared Function ResolveDisplayName(featureName As String) As String
        Dim displayName As String = Nothing
        If FeatureDisplayNames.TryGetValue(featureName, displayName) Then
            Return displayName
        End If

        Return LimitString(featureName, 120)
    End Function

    ''' <summary>
    ''' Lookup order is caller id, raw name, display name, then hash. For example, "一键 Round" with
    ''' no caller id matches the raw-name entry and returns "round".
    ''' </summary>
    Private Shared Function ResolveFeatureId(featureName As String,
                                             displayName As String,
                                             preferredFeatureId As String) As String
        Dim normalizedFeatureId As String = If(preferredFeatureId, "").Trim()
        If normalizedFeatureId.Length > 0 Then
            Return normalizedFeatureId
        End If

        Dim resolvedFeatureId As String = Nothing
        If FeatureIds.TryGetValue(featureName, resolvedFeatureId) Then
            Return resolvedFeatureId
        End If
        If FeatureIds.TryGetValue(displayName, resolvedFeatureId) Then
            Return resolvedFeatureId
        End If

        ' Unlisted names get an id derived from the display name, so the same name yields the same
        ' id on every machine and in every session.
        Return "feature_" & StableHash(displayName)
    End Function

    ''' <summary>
    ''' Uses the same precedence as ResolveFeatureId but falls back to a fixed default group label
    ''' instead of a hash.
    ''' </summary>
    Private Shared Function ResolveFeatureGroup(featureName As String,
                                                displayName As String,
                                                preferredGroupName As String) As String
        Dim normalizedGroupName As String = If(preferredGroupName, "").Trim()
        If normalizedGroupName.Length > 0 Then
            Return normalizedGroupName
        End If

        Dim resolvedGroupName As String = Nothing
        If FeatureGroups.TryGetValue(featureName, resolvedGroupName) Then
            Return resolvedGroupName
        End If
        If FeatureGroups.TryGetValue(displayName, resolvedGroupName) Then
            Return resolvedGroupName
        End If

        Return "表格造价工具箱"
    End Function

    ''' <summary>
    ''' Builds the JSON by hand with a fixed property order and every value as a string. Only the
    ''' first property is written without a leading comma.
    ''' </summary>
    Private Shared Function BuildJson(usageEvent As FeatureClickEvent) As String
        Dim builder As New StringBuilder()
        builder.Append("{"c)
        AppendJsonProperty(builder, "featureId", usageEvent.FeatureId, True)
        AppendJsonProperty(builder, "featureName", usageEvent.FeatureName, False)
        AppendJsonProperty(builder, "groupName", usageEvent.GroupName, False)
        AppendJsonProperty(builder, "clientId", usageEvent.ClientId, False)
        AppendJsonProperty(builder, "machineCode", usageEvent.MachineCode, False)
        AppendJsonProperty(builder, "activationToken", usageEvent.ActivationToken, False)
        AppendJsonProperty(builder, "appVersion", usageEvent.AppVersion, False)
        AppendJsonProperty(builder, "source", usageEvent.Source, False)
        AppendJsonProperty(builder, "occurredAtUtc", usageEvent.OccurredAtUtc, False)
        builder.Append("}"c)
        Return builder.ToString()
    End Function

    Private Shared Sub AppendJsonProperty(builder As StringBuilder,
                                          name As String,
                                          value As String,
                                          isFirst As Boolean)
        If Not isFirst Then
            builder.Append(","c)
        End If

        builder.Append(""""c)
        builder.Append(JsonEscape(name))
        builder.Append(""":""")
        builder.Append(JsonEscape(If(value, "")))
        builder.Append(""""c)
    End Sub

    ''' <summary>
    ''' Escapes quotes, backslashes and control characters. Non-ASCII text is left as-is and reaches
    ''' the wire as UTF-8 bytes.
    ''' </summary>
    Private Shared Function JsonEscape(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If

        Dim builder As New StringBuilder(value.Length + 8)
        For Each ch As Char In value
            Select Case ch
                Case """"c
                    builder.Append("\""")
                Case "\"c
                    builder.Append("\\")
                Case ControlChars.Back
                    builder.Append("\b")
                Case ControlChars.FormFeed
                    builder.Append("\f")
                Case ControlChars.Lf
                    builder.Append("\n")
                Case ControlChars.Cr
                    builder.Append("\r")
                Case ControlChars.Tab
                    builder.Append("\t")
                Case Else
                    If ch < " "c Then
                        builder.Append("\u").Append(AscW(ch).ToString("x4", CultureInfo.InvariantCulture))
                    Else
                        builder.Append(ch)
                    End If
            End Select
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' 32-bit FNV-1a over the UTF-8 bytes of the value, returned as eight lowercase hex digits.
    ''' Null hashes the same as an empty string.
    ''' </summary>
    Private Shared Function StableHash(value As String) As String
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(value, ""))
        Dim hash As UInteger = &H811C9DC5UI
        For Each item As Byte In bytes
            hash = hash Xor item
            ' The product is computed in 64 bits and masked to 32, giving the wrapping multiply
            ' that FNV needs. A UInteger multiply could raise OverflowException under VB's default
            ' overflow checking.
            hash = CUInt(hash * 16777619UL And &HFFFFFFFFUL)
        Next
        Return hash.ToString("x8", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Trims first and then truncates by UTF-16 code units, so the result never exceeds maxLength.
    ''' Null becomes an empty string.
    ''' </summary>
    Private Shared Function LimitString(value As String, maxLength As Integer) As String
        Dim normalized As String = If(value, "").Trim()
        If normalized.Length <= maxLength Then
            Return normalized
        End If

        Return normalized.Substring(0, maxLength)
    End Function

    ''' <summary>
    ''' Returns the add-in assembly's four-part version, or an empty string if it cannot be read.
    ''' </summary>
    Private Shared Function GetAppVersion() As String
        Try
            Dim assemblyVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
            If Not assemblyVersion Is Nothing Then
                Return assemblyVersion.ToString()
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Maps alternate spellings to one canonical name, so the id and group tables can be keyed by
    ''' either spelling.
    ''' </summary>
    Private Shared Function CreateFeatureDisplayNames() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        RegisterDisplayName(values, "一键 Round", "一键round")
        RegisterDisplayName(values, "编码加 0", "编码+0")
        RegisterDisplayName(values, "按编码创建分级", "按编码分级")
        RegisterDisplayName(values, "标准打印/PDF准备", "标准打印")
        RegisterDisplayName(values, "成本库", "知识库")
        RegisterDisplayName(values, "CAD 提量", "CAD提量")
        RegisterDisplayName(values, "AI 成本测算", "AI成本测算")
        RegisterDisplayName(values, "AI 设置", "AI设置")
        RegisterDisplayName(values, "知识库 AI", "知识库AI")
        Return values
    End Function

    ''' <summary>
    ''' Both spellings of a feature are registered with the same id, so counts aggregate regardless
    ''' of which label the caller passed.
    ''' </summary>
    Private Shared Function CreateFeatureIds() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        RegisterFeatureId(values, "撤回插件操作", "undo_plugin_action")
        RegisterFeatureId(values, "增加行高", "increase_row_height")
        RegisterFeatureId(values, "自动列宽", "auto_column_width")
        RegisterFeatureId(values, "小写转大写", "number_to_chinese")
        RegisterFeatureId(values, "一键round", "round")
        RegisterFeatureId(values, "一键 Round", "round")
        RegisterFeatureId(values, "编码+0", "code_add_zero")
        RegisterFeatureId(values, "编码加 0", "code_add_zero")
        RegisterFeatureId(values, "清单排序", "bill_sort")
        RegisterFeatureId(values, "序号自动排序", "auto_sequence_sort")
        RegisterFeatureId(values, "批量处理", "batch_tools")
        RegisterFeatureId(values, "批量隔行插行", "alternate_row_insert")
        RegisterFeatureId(values, "批量隔列插列", "alternate_column_insert")
        RegisterFeatureId(values, "批量删除空行", "batch_delete_empty_rows")
        RegisterFeatureId(values, "批量删除空列", "batch_delete_empty_columns")
        RegisterFeatureId(values, "统一格式", "unify_format")
        RegisterFeatureId(values, "按编码分级", "bill_group_by_code")
        RegisterFeatureId(values, "按编码创建分级", "bill_group_by_code")
        RegisterFeatureId(values, "锁定清单", "lock_list")
        RegisterFeatureId(values, "同材异价", "unit_price_consistency_check")
        RegisterFeatureId(values, "随机数报价", "random_quote")
        RegisterFeatureId(values, "清单数据清洗", "bill_data_clean")
        RegisterFeatureId(values, "工作表合并", "worksheet_merge")
        RegisterFeatureId(values, "清单同类项合并", "bill_pivot")
        RegisterFeatureId(values, "一键提量", "one_click_quantity")
        RegisterFeatureId(values, "工作表对比", "worksheet_compare")
        RegisterFeatureId(values, "公式嵌套", "formula_nesting")
        RegisterFeatureId(values, "工作表导航", "worksheet_navigation")
        RegisterFeatureId(values, "跨工作簿交互", "worksheet_interaction")
        RegisterFeatureId(values, "标准打印", "standard_print_setup")
        RegisterFeatureId(values, "标准打印/PDF准备", "standard_print_setup")
        RegisterFeatureId(values, "知识库", "cost_library")
        RegisterFeatureId(values, "成本库", "cost_library")
        RegisterFeatureId(values, "模板库", "template_library")
        RegisterFeatureId(values, "成本模板", "cost_template")
        RegisterFeatureId(values, "审核", "project_audit")
        RegisterFeatureId(values, "参数提取与价格回填", "parameter_extract")
        RegisterFeatureId(values, "工作表拆分", "worksheet_split")
        RegisterFeatureId(values, "价格同步", "price_sync")
        RegisterFeatureId(values, "管件表", "pipe_fitting_table")
        RegisterFeatureId(values, "主材损耗率表", "material_loss_rate")
        RegisterFeatureId(values, "CAD提量", "cad_quantity_extract")
        RegisterFeatureId(values, "CAD 提量", "cad_quantity_extract")
        RegisterFeatureId(values, "教程", "tutorial")
        RegisterFeatureId(values, "反馈", "feedback")
        RegisterFeatureId(values, "检查更新", "check_update")
        RegisterFeatureId(values, "AI成本测算", "ai_cost_estimate")
        RegisterFeatureId(values, "AI 成本测算", "ai_cost_estimate")
        RegisterFeatureId(values, "AI设置", "ai_settings")
        RegisterFeatureId(values, "AI 设置", "ai_settings")
        RegisterFeatureId(values, "DeepSeek", "ai_app_deepseek")
        RegisterFeatureId(values, "豆包", "ai_app_doubao")
        RegisterFeatureId(values, "通义千问", "ai_app_qwen")
        RegisterFeatureId(values, "Kimi", "ai_app_kimi")
        RegisterFeatureId(values, "MiniMax", "ai_app_minimax")
        RegisterFeatureId(values, "智谱清言", "ai_app_zhipu")
        RegisterFeatureId(values, "知识库AI", "knowledge_ai")
        RegisterFeatureId(values, "知识库 AI", "knowledge_ai")
        Return values
    End Function

    ''' <summary>
    ''' Each array assigns one group to all its commands. Registration uses the indexer, so a name
    ''' listed twice takes the group of its last registration.
    ''' </summary>
    Private Shared Function CreateFeatureGroups() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        RegisterFeatureGroup(values, "撤回插件操作", "撤回")

        Dim toolboxCommands As String() = {
            "增加行高",
            "自动列宽",
            "小写转大写",
            "一键round",
            "一键 Round",
            "编码+0",
            "编码加 0",
            "清单排序",
            "序号自动排序",
            "批量处理",
            "批量隔行插行",
            "批量隔列插列",
            "批量删除空行",
            "批量删除空列",
            "统一格式",
            "按编码分级",
            "按编码创建分级",
            "锁定清单",
            "同材异价",
            "随机数报价"
        }
        For Each commandName As String In toolboxCommands
            RegisterFeatureGroup(values, commandName, "零星工具箱")
        Next

        Dim worksheetCommands As String() = {
            "清单数据清洗",
            "工作表合并",
            "清单同类项合并",
            "一键提量",
            "工作表对比",
            "公式嵌套",
            "工作表导航",
            "跨工作簿交互",
            "标准打印",
            "标准打印/PDF准备"
        }
        For Each commandName As String In worksheetCommands
            RegisterFeatureGroup(values, commandName, "工作表工具")
        Next

        Dim knowledgeCommands As String() = {
            "知识库",
            "成本库",
            "模板库"
        }
        For Each commandName As String In knowledgeCommands
            RegisterFeatureGroup(values, commandName, "知识库")
        Next

        Dim customCommands As String() = {
            "成本模板",
            "审核",
            "参数提取与价格回填",
            "工作表拆分",
            "价格同步",
            "管件表",
            "主材损耗率表"
        }
        For Each commandName As String In customCommands
            RegisterFeatureGroup(values, commandName, "SELREREN")
        Next

        RegisterFeatureGroup(values, "CAD提量", "提量工具箱")
        RegisterFeatureGroup(values, "CAD 提量", "提量工具箱")

        Dim helpCommands As String() = {
            "教程",
            "反馈",
            "检查更新"
        }
        For Each commandName As String In helpCommands
            RegisterFeatureGroup(values, commandName, "帮助")
        Next

        RegisterFeatureGroup(values, "AI成本测算", "AI 价格测算")
        RegisterFeatureGroup(values, "AI 成本测算", "AI 价格测算")
        RegisterFeatureGroup(values, "AI设置", "AI设置")
        RegisterFeatureGroup(values, "AI 设置", "AI设置")

        Dim aiAppCommands As String() = {
            "DeepSeek",
            "豆包",
            "通义千问",
            "Kimi",
            "MiniMax",
            "智谱清言",
            "知识库AI",
            "知识库 AI"
        }
        For Each commandName As String In aiAppCommands
            RegisterFeatureGroup(values, commandName, "AI小程序")
        Next

        Return values
    End Function

    ''' <summary>
    ''' Uses indexer assignment rather than Add, so a name registered twice overwrites instead of
    ''' throwing during type initialisation.
    ''' </summary>
    Private Shared Sub RegisterDisplayName(values As Dictionary(Of String, String), featureName As String, displayName As String)
        values(featureName) = displayName
        values(displayName) = displayName
    End Sub

    Private Shared Sub RegisterFeatureId(values As Dictionary(Of String, String), featureName As String, featureId As String)
        values(featureName) = featureId
    End Sub

    Private Shared Sub RegisterFeatureGroup(values As Dictionary(Of String, String), featureName As String, groupName As String)
        values(featureName) = groupName
    End Sub

    ''' <summary>
    ''' Plain carrier passed as the thread-pool state object. BuildJson serialises each of its
    ''' properties as a JSON string.
    ''' </summary>
    Private NotInheritable Class FeatureClickEvent
        Public Property FeatureId As String
        Public Property FeatureName As String
        Public Property GroupName As String
        Public Property ClientId As String
        Public Property MachineCode As String
        Public Property ActivationToken As String
        Public Property AppVersion As String
        Public Property Source As String
        Public Property OccurredAtUtc As String
    End Class
End Class
