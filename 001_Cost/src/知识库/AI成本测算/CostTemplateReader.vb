' Reads the rows of a cost list worksheet into BillRow objects, using the column letters and
' header row from AiMatchSettings. ReadBillRowsWithDiagnostics first reads with the configured
' layout. Only when that yields no rows does it scan the top-left block of the sheet for header
' text, hand those cells to CostTemplateLayoutHeuristics, and retry with the detected layout. When
' both attempts come up empty, it composes a user-facing message explaining why. Excel access goes
' through small helpers that catch COM exceptions and return Nothing, empty text or fallback
' bounds, so a failing cell read does not abort the scan.
Imports System.Text
Imports Microsoft.Office.Interop.Excel

Namespace 知识库.AI成本测算
    ''' <summary>
    ''' 从用户的成本清单工作表读取项目名称等字段。
    ''' 列位置由 AiMatchSettings 决定；按设置读不到数据时会尝试根据表头自动识别列位置。
    ''' </summary>
    Friend NotInheritable Class CostTemplateReader

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Outcome of one read. Rows starts as an empty list and is only ever replaced by a list
        ''' from ReadBillRowsCore. EffectiveSettings holds the layout the returned rows were read
        ''' with. DiagnosticMessage stays empty when the configured layout already produced rows.
        ''' </summary>
        Friend NotInheritable Class CostTemplateReadResult
            Public Property Rows As List(Of BillRow) = New List(Of BillRow)()
            Public Property EffectiveSettings As AiMatchSettings
            ''' <summary>
            ''' True only when the rows came from the detected layout; EffectiveSettings is then the
            ''' object returned by detection.ApplyTo.
            ''' </summary>
            Public Property UsedAutoDetectedLayout As Boolean
            Public Property DiagnosticMessage As String = ""
        End Class

        ''' <summary>读取成本清单每一行的关键文本字段。</summary>
        Public Shared Function ReadBillRows(ws As Worksheet, settings As AiMatchSettings) As List(Of BillRow)
            ' Convenience wrapper that drops the diagnostics. An empty list here can mean a
            ' missing sheet, missing settings or no named rows, and only the diagnostic variant
            ' tells these apart.
            Return ReadBillRowsWithDiagnostics(ws, settings).Rows
        End Function

        Public Shared Function ReadBillRowsWithDiagnostics(ws As Worksheet, settings As AiMatchSettings) As CostTemplateReadResult
            ' EffectiveSettings is assigned from CloneSettings before any check, and the
            ' configured read below uses that object rather than the caller's settings.
            Dim result As New CostTemplateReadResult() With {
                .EffectiveSettings = CloneSettings(settings)
            }

            If ws Is Nothing Then
                result.DiagnosticMessage = "当前没有可读取的工作表。"
                Return result
            End If

            If settings Is Nothing Then
                result.DiagnosticMessage = "AI 成本测算设置为空。"
                Return result
            End If

            result.Rows = ReadBillRowsCore(ws, result.EffectiveSettings)
            ' The configured layout wins whenever it produces at least one row; detection is not
            ' attempted in that case, even if the headers suggest a different layout.
            If result.Rows.Count > 0 Then Return result

            ' Detection receives the caller's settings rather than the cloned copy. Its layout is
            ' adopted only if it found a name column and the retry with it actually yields rows;
            ' otherwise the message is built from the original settings and whatever detection
            ' found.
            Dim detection = DetectLayout(ws, settings)
            If detection IsNot Nothing AndAlso detection.HasNameColumn Then
                Dim autoSettings = detection.ApplyTo(settings)
                Dim autoRows = ReadBillRowsCore(ws, autoSettings)
                If autoRows.Count > 0 Then
                    result.Rows = autoRows
                    result.EffectiveSettings = autoSettings
                    result.UsedAutoDetectedLayout = True
                    result.DiagnosticMessage = detection.BuildSummary()
                    Return result
                End If
            End If

            result.DiagnosticMessage = BuildNoDataDiagnostic(ws, settings, detection)
            Return result
        End Function

        ''' <summary>
        ''' Reads every row from just below the header row to the sheet's last used row, keeping
        ''' only rows whose name cell has non-blank text. Optional columns whose letter is empty or
        ''' invalid resolve to -1 and are stored as empty strings. All values, including Quantity,
        ''' are kept as trimmed text.
        ''' </summary>
        Private Shared Function ReadBillRowsCore(ws As Worksheet, settings As AiMatchSettings) As List(Of BillRow)
            Dim rows As New List(Of BillRow)()
            If ws Is Nothing OrElse settings Is Nothing Then Return rows

            Dim nameColIdx As Integer = ColumnLetterToIndex(settings.NameColumnLetter)
            Dim featureColIdx As Integer = ColumnLetterToIndex(settings.FeatureColumnLetter)
            Dim unitColIdx As Integer = ColumnLetterToIndex(settings.UnitColumnLetter)
            Dim specColIdx As Integer = ColumnLetterToIndex(settings.SpecColumnLetter)
            Dim brandColIdx As Integer = ColumnLetterToIndex(settings.BrandColumnLetter)
            Dim qtyColIdx As Integer = ColumnLetterToIndex(settings.QuantityColumnLetter)

            ' Without a valid name column there is no way to tell which rows hold items, so an
            ' empty list is returned.
            If nameColIdx < 1 Then Return rows

            Dim lastRow As Integer = GetLastRow(ws)
            ' Example: HeaderRowIndex 3 makes data start at row 4; a header index of 0 or below is
            ' clamped, so data starts at row 2.
            Dim firstDataRow As Integer = Math.Max(1, settings.HeaderRowIndex) + 1
            If lastRow < firstDataRow Then Return rows

            For r As Integer = firstDataRow To lastRow
                ' GetCellValue does not resolve merges, so a name in a vertically merged block is
                ' read only on the block's top row; the rows beneath it read as blank and are
                ' skipped.
                Dim itemName As String = SafeStr(GetCellValue(ws, r, nameColIdx))
                If String.IsNullOrWhiteSpace(itemName) Then Continue For

                ' RowIndex keeps the sheet row number, the same numbering CostTemplateWriter.Write
                ' takes as its rowIndex.
                Dim br As New BillRow() With {
                    .RowIndex = r,
                    .Name = itemName,
                    .Feature = If(featureColIdx > 0, SafeStr(GetCellValue(ws, r, featureColIdx)), ""),
                    .Unit = If(unitColIdx > 0, SafeStr(GetCellValue(ws, r, unitColIdx)), ""),
                    .Spec = If(specColIdx > 0, SafeStr(GetCellValue(ws, r, specColIdx)), ""),
                    .Brand = If(brandColIdx > 0, SafeStr(GetCellValue(ws, r, brandColIdx)), ""),
                    .Quantity = If(qtyColIdx > 0, SafeStr(GetCellValue(ws, r, qtyColIdx)), "")
                }
                rows.Add(br)
            Next

            Return rows
        End Function

        ''' <summary>
        ''' Entry point for detection on its own; it scans headers the same way the fallback path
        ''' does, but reads no data rows.
        ''' </summary>
        Public Shared Function TryDetectLayout(ws As Worksheet, settings As AiMatchSettings) As CostTemplateLayoutHeuristics.LayoutDetectionResult
            Return DetectLayout(ws, settings)
        End Function

        ''' <summary>
        ''' Collects every non-blank header text in a block at the top-left of the sheet and lets
        ''' CostTemplateLayoutHeuristics choose columns from it. A Nothing settings object is passed
        ''' through to the heuristics as is.
        ''' </summary>
        Private Shared Function DetectLayout(ws As Worksheet, settings As AiMatchSettings) As CostTemplateLayoutHeuristics.LayoutDetectionResult
            If ws Is Nothing Then Return Nothing

            Dim headerCells As New List(Of CostTemplateLayoutHeuristics.HeaderCell)()
            Dim lastRow As Integer = GetLastRow(ws)
            Dim lastCol As Integer = GetLastColumn(ws)
            ' With no settings, the block is sized as if the header were on row 3.
            Dim currentHeaderRow As Integer = If(settings Is Nothing, 3, settings.HeaderRowIndex)
            ' Rows scanned: at least 5 and at least one past the configured header row, but capped
            ' at the larger of 5 and the last row. Examples: header 3 with last row 100 gives 5;
            ' header 8 with last row 100 gives 9; header 8 with last row 6 gives 6.
            Dim scanRows As Integer = Math.Min(Math.Max(Math.Max(5, currentHeaderRow + 1), 1), Math.Max(5, lastRow))
            ' Columns scanned stay between 19 and 40. A last column of 5 still scans 19, a last
            ' column of 25 scans 25, and a last column of 60 scans 40.
            Dim scanCols As Integer = Math.Max(19, Math.Min(40, lastCol))
            For r As Integer = 1 To scanRows
                For c As Integer = 1 To scanCols
                    ' GetHeaderCellValue makes a merged header visible in every cell it covers, so
                    ' the heuristics see the same text at each position of the merge.
                    Dim text As String = SafeStr(GetHeaderCellValue(ws, r, c))
                    If text.Length = 0 Then Continue For
                    headerCells.Add(New CostTemplateLayoutHeuristics.HeaderCell() With {
                        .RowIndex = r,
                        .ColumnIndex = c,
                        .Text = text
                    })
                Next
            Next

            Return CostTemplateLayoutHeuristics.DetectFromHeaderCells(headerCells, settings)
        End Function

        ''' <summary>
        ''' Explains an empty read in terms of the original settings. The first branch covers a
        ''' sheet whose used area ends before the first data row. The second covers a sheet that has
        ''' rows below the header but no text in the name column. Both add a preview of the
        ''' configured header cells, the detected headers, and a closing hint chosen through
        ''' LooksLikeCostTemplate.
        ''' </summary>
        Private Shared Function BuildNoDataDiagnostic(ws As Worksheet,
                                                      settings As AiMatchSettings,
                                                      detection As CostTemplateLayoutHeuristics.LayoutDetectionResult) As String
            Dim firstDataRow As Integer = Math.Max(1, If(settings Is Nothing, 3, settings.HeaderRowIndex)) + 1
            ' Clamped to at least 1, so an empty sheet still reports row 1.
            Dim lastRow As Integer = Math.Max(1, GetLastRow(ws))
            Dim worksheetName As String = GetWorksheetName(ws)
            Dim nameLetter As String = If(settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.NameColumnLetter),
                                          "项目名称列",
                                          settings.NameColumnLetter.ToUpperInvariant() & " 列")
            Dim activeHeaderPreview As String = BuildConfiguredColumnPreview(ws, settings)

            Dim sb As New StringBuilder()
            If lastRow < firstDataRow Then
                sb.Append("当前工作表【").Append(worksheetName).Append("】中，数据应从第 ")
                sb.Append(firstDataRow).Append(" 行开始，但当前有效区域只到第 ").Append(lastRow).Append(" 行。")
                If activeHeaderPreview.Length > 0 Then
                    sb.AppendLine().Append("当前设置对应的表头预览：").Append(activeHeaderPreview)
                End If
                If detection IsNot Nothing AndAlso detection.HasAnyDetectedColumns Then
                    sb.AppendLine().Append("自动识别到的疑似表头：").Append(detection.BuildSummary())
                End If
                ' A template-like header takes precedence. The blank-sheet hint applies only when
                ' neither the configured columns nor detection show any header text.
                If LooksLikeCostTemplate(detection) Then
                    sb.AppendLine().Append("检测到当前工作表表头很像成本模板，但表头下方还没有任何项目数据。")
                ElseIf activeHeaderPreview.Length = 0 AndAlso (detection Is Nothing OrElse Not detection.HasAnyDetectedColumns) Then
                    sb.AppendLine().Append("当前工作表看起来还是空白表或普通 Sheet，请先切换到已生成并填写数据的成本模板后再运行。")
                Else
                    sb.AppendLine().Append("请确认当前激活的是需要测算的成本模板工作表，且项目名称所在列确实有数据。")
                End If
            Else
                sb.Append("当前工作表【").Append(worksheetName).Append("】中，从第 ")
                sb.Append(firstDataRow).Append(" 行扫描到第 ").Append(lastRow).Append(" 行，")
                sb.Append(nameLetter).Append("没有读到任何项目名称。")
                If activeHeaderPreview.Length > 0 Then
                    sb.AppendLine().Append("当前设置对应的表头预览：").Append(activeHeaderPreview)
                End If
                If detection IsNot Nothing AndAlso detection.HasAnyDetectedColumns Then
                    sb.AppendLine().Append("自动识别到的疑似表头：").Append(detection.BuildSummary())
                    ' A suggested layout is listed only when detection found a name column, since
                    ' ReadBillRowsCore needs that column; empty optional letters are left out.
                    If detection.HasNameColumn Then
                        sb.AppendLine().Append("可参考的识别结果：表头行 ")
                        sb.Append(detection.HeaderRowIndex).Append("，项目名称列 ").Append(detection.NameColumnLetter)
                        If detection.FeatureColumnLetter.Length > 0 Then sb.Append("，特征列 ").Append(detection.FeatureColumnLetter)
                        If detection.UnitColumnLetter.Length > 0 Then sb.Append("，单位列 ").Append(detection.UnitColumnLetter)
                        If detection.SpecColumnLetter.Length > 0 Then sb.Append("，规格列 ").Append(detection.SpecColumnLetter)
                    End If
                End If
                If LooksLikeCostTemplate(detection) Then
                    sb.AppendLine().Append("检测到当前工作表表头很像成本模板；如果这是新生成但尚未填写清单的数据表，请先在项目名称列填写数据后再运行。")
                Else
                    sb.AppendLine().Append("请确认当前激活的是需要测算的成本模板工作表，且项目名称所在列确实有数据。")
                End If
            End If

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Counts how many of five field columns detection filled, and three or more counts as a
        ''' cost template. Example: name, unit and spec give 3 and True; name and feature give 2 and
        ''' False.
        ''' </summary>
        Private Shared Function LooksLikeCostTemplate(detection As CostTemplateLayoutHeuristics.LayoutDetectionResult) As Boolean
            If detection Is Nothing Then Return False

            Dim score As Integer = 0
            If detection.NameColumnLetter.Length > 0 Then score += 1
            If detection.FeatureColumnLetter.Length > 0 Then score += 1
            If detection.UnitColumnLetter.Length > 0 Then score += 1
            If detection.SpecColumnLetter.Length > 0 Then score += 1
            If detection.BrandColumnLetter.Length > 0 Then score += 1

            Return score >= 3
        End Function

        ''' <summary>
        ''' For the name, feature, unit and spec columns, lists the first non-blank header text
        ''' found in each configured column. Columns with no text are omitted, and the entries are
        ''' joined with a full-width semicolon.
        ''' </summary>
        Private Shared Function BuildConfiguredColumnPreview(ws As Worksheet, settings As AiMatchSettings) As String
            If ws Is Nothing OrElse settings Is Nothing Then Return ""

            Dim parts As New List(Of String)()
            AppendPreview(parts, "项目名称列", ws, settings.NameColumnLetter, settings.HeaderRowIndex)
            AppendPreview(parts, "特征列", ws, settings.FeatureColumnLetter, settings.HeaderRowIndex)
            AppendPreview(parts, "单位列", ws, settings.UnitColumnLetter, settings.HeaderRowIndex)
            AppendPreview(parts, "规格列", ws, settings.SpecColumnLetter, settings.HeaderRowIndex)
            If parts.Count = 0 Then Return ""
            Return String.Join("；", parts.ToArray())
        End Function

        Private Shared Sub AppendPreview(parts As List(Of String),
                                         label As String,
                                         ws As Worksheet,
                                         letter As String,
                                         headerRowIndex As Integer)
            If parts Is Nothing OrElse ws Is Nothing OrElse String.IsNullOrWhiteSpace(letter) Then Return

            Dim colIndex As Integer = ColumnLetterToIndex(letter)
            If colIndex <= 0 Then Return

            ' Searches from row 1 down to the larger of 4 and the header row, and reports only the
            ' first hit. Header row 3 searches rows 1 to 4 and header row 6 searches rows 1 to 6,
            ' so the earliest text in the column is shown even if it sits above the header row.
            Dim maxHeaderRow As Integer = Math.Max(4, Math.Max(1, headerRowIndex))
            For r As Integer = 1 To maxHeaderRow
                Dim text As String = SafeStr(GetHeaderCellValue(ws, r, colIndex))
                If text.Length = 0 Then Continue For
                ' Each entry is the label, then the upper-cased letter plus the row number, then
                ' the cell text in full-width parentheses.
                parts.Add(label & "=" & letter.ToUpperInvariant() & r.ToString() & "（" & text & "）")
                Exit For
            Next
        End Sub

        ''' <summary>
        ''' Any COM failure while reading the cell is treated as an empty cell.
        ''' </summary>
        Private Shared Function GetCellValue(ws As Worksheet, rowIndex As Integer, columnIndex As Integer) As Object
            Try
                Return CType(ws, _Worksheet).Cells(rowIndex, columnIndex).Value
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the cell's own value when it has visible text. Otherwise, if the cell belongs to
        ''' a merged range, returns the value of that range's top-left cell. Whitespace-only
        ''' unmerged cells and any exception yield Nothing.
        ''' </summary>
        Private Shared Function GetHeaderCellValue(ws As Worksheet, rowIndex As Integer, columnIndex As Integer) As Object
            Dim cell As Range = Nothing

            Try
                cell = TryCast(CType(ws, _Worksheet).Cells(rowIndex, columnIndex), Range)
                If cell Is Nothing Then Return Nothing

                Dim value As Object = cell.Value
                If value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value.ToString()) Then
                    Return value
                End If

                If cell.MergeCells Then
                    Dim area As Range = Nothing
                    Try
                        area = cell.MergeArea
                        If area IsNot Nothing Then
                            Return CType(area.Cells(1, 1), Range).Value
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try

            Return Nothing
        End Function

        Private Shared Function GetWorksheetName(ws As Worksheet) As String
            Try
                ' Trimmed sheet name for messages; a Nothing name or a failing COM call gives an
                ' empty string.
                Return (If(CType(ws, _Worksheet).Name, "")).Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Finds the bottom row of the used area. It tries the last-cell special cell first, then
        ''' the UsedRange start plus its row count minus one (a range starting at row 3 with 10 rows
        ''' gives 12), and returns 2000 if both throw. The last cell can include formatted but empty
        ''' rows, which is why readers still skip blank names.
        ''' </summary>
        Private Shared Function GetLastRow(ws As Worksheet) As Integer
            Try
                Return CType(ws, _Worksheet).Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Row
            Catch
            End Try

            Try
                Return CType(ws, _Worksheet).UsedRange.Row + CType(ws, _Worksheet).UsedRange.Rows.Count - 1
            Catch
            End Try

            Return 2000
        End Function

        ''' <summary>
        ''' Same two-step lookup as GetLastRow, applied to columns, returning 19 when both attempts
        ''' throw.
        ''' </summary>
        Private Shared Function GetLastColumn(ws As Worksheet) As Integer
            Try
                Return CType(ws, _Worksheet).Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Column
            Catch
            End Try

            Try
                Return CType(ws, _Worksheet).UsedRange.Column + CType(ws, _Worksheet).UsedRange.Columns.Count - 1
            Catch
            End Try

            Return 19
        End Function

        ''' <summary>A..Z；失败时返回 -1。</summary>
        Public Shared Function ColumnLetterToIndex(ByVal letter As String) As Integer
            If String.IsNullOrWhiteSpace(letter) Then Return -1
            Dim s As String = letter.Trim().ToUpperInvariant()
            Dim index As Integer = 0
            For Each ch As Char In s
                If ch < "A"c OrElse ch > "Z"c Then Return -1
                index = index * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return index
        End Function

        ''' <summary>1 -> "A"。</summary>
        Public Shared Function IndexToColumnLetter(ByVal index As Integer) As String
            If index <= 0 Then Return ""
            Dim n As Integer = index
            Dim sb As New System.Text.StringBuilder()
            While n > 0
                n -= 1
                sb.Insert(0, ChrW(AscW("A"c) + (n Mod 26)))
                n \= 26
            End While
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Converts any cell value to trimmed text, with Nothing becoming an empty string, so
        ''' callers can test Length = 0 without a null check.
        ''' </summary>
        Public Shared Function SafeStr(ByVal value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString().Trim()
        End Function

        ''' <summary>
        ''' Produces the initial EffectiveSettings by passing settings through ApplyTo of a
        ''' default-constructed detection result, the same call used to apply a real detection.
        ''' </summary>
        Private Shared Function CloneSettings(settings As AiMatchSettings) As AiMatchSettings
            Return New CostTemplateLayoutHeuristics.LayoutDetectionResult().ApplyTo(settings)
        End Function
    End Class
End Namespace
