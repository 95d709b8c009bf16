Namespace 工作表工具.跨工作簿交互
    ''' <summary>
    ''' 以 key=value 文本保存跨工作簿交互设置；映射每行一条：Mapping=启用(1/0),源列,目标列
    ''' </summary>
    Public NotInheritable Class WorksheetInteractionSettingsStore
        ''' <summary>
        ''' Stores the cross-workbook settings as one key=value line per scalar setting plus one
        ''' Mapping line per column mapping. Unlike the inquiry settings store, Load returns Nothing
        ''' rather than defaults, so the caller can tell that nothing usable was read. Save writes
        ''' the three scalar lines first and then the mappings in list order, and Load appends them
        ''' back in that same order.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 文件不存在或读取失败时返回 Nothing（调用方保留控件默认值）。
        ''' </summary>
        Public Shared Function Load() As WorksheetInteractionSettings
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return Nothing

                Dim settings As New WorksheetInteractionSettings()
                For Each lineItem In File.ReadAllLines(path)
                    Dim parts = lineItem.Split(New Char() {"="c}, 2)
                    If parts.Length <> 2 Then Continue For
                    Select Case parts(0).Trim()
                        Case "StringConnector"
                            ' Not trimmed, so a connector such as " + " keeps its surrounding
                            ' spaces.
                            settings.StringConnector = parts(1)
                        Case "MoveTargetCellDown"
                            ' Only "1" means True. The key name differs from the property name, so
                            ' Load and Save must change together.
                            settings.MoveTargetCellDownAfterWrite = (parts(1).Trim() = "1")
                        Case "Mode"
                            Dim mode As Integer
                            ' Non-numeric text leaves the default Cell mode in place.
                            If Integer.TryParse(parts(1).Trim(), mode) Then settings.Mode = CType(mode, WorksheetInteractionMode)
                        Case "Mapping"
                            ' Exactly three comma fields are required: "1,A,C" gives an enabled
                            ' A-to-C mapping, while "1,A" is skipped.
                            Dim fields = parts(1).Split(","c)
                            If fields.Length <> 3 Then Continue For
                            settings.ColumnMappings.Add(New ColumnMappingRow() With {
                                .Enabled = (fields(0).Trim() = "1"),
                                .SourceColumn = fields(1).Trim(),
                                .TargetColumn = fields(2).Trim()})
                    End Select
                Next
                Return settings
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 覆盖写入整个文件；写入失败忽略。
        ''' </summary>
        Public Shared Sub Save(settings As WorksheetInteractionSettings)
            Try
                Dim path = GetSettingsPath()
                If String.IsNullOrWhiteSpace(path) Then Return
                Dim normalized = If(settings, New WorksheetInteractionSettings())
                Dim lines As New List(Of String) From {
                    "StringConnector=" & If(normalized.StringConnector, ""),
                    "MoveTargetCellDown=" & If(normalized.MoveTargetCellDownAfterWrite, "1", "0"),
                    "Mode=" & CInt(normalized.Mode).ToString()
                }
                If normalized.ColumnMappings IsNot Nothing Then
                    For Each mapping In normalized.ColumnMappings
                        ' Null entries are dropped, and null letters are written as empty fields,
                        ' which Load reads back as empty strings.
                        If mapping Is Nothing Then Continue For
                        lines.Add("Mapping=" & If(mapping.Enabled, "1", "0") & "," & If(mapping.SourceColumn, "") & "," & If(mapping.TargetColumn, ""))
                    Next
                End If
                File.WriteAllLines(path, lines)
            Catch
            End Try
        End Sub

        Private Shared Function GetSettingsPath() As String
            Try
                Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ValdeFen")
                If Not Directory.Exists(folder) Then
                    Directory.CreateDirectory(folder)
                End If
                Return Path.Combine(folder, "WorksheetInteractionSettings.txt")
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
