' Works out and applies a fixed A4, 100% page setup for worksheets in the active Excel workbook,
' and builds the preview rows and summaries shown before it is applied. TryResolveSettings drives
' the work: it validates the options, finds the filled area with Range.Find plus merged cells and
' shapes, normalizes the title rows, stretches the area over them, and picks an orientation into a
' ResolvedStandardPrintSettings. BuildPreviewItem and ExecuteApply both resolve first, then use
' IsWorksheetAlreadyConfigured to decide between "no change" and "update". ExecuteApply suspends
' Excel's screen, event, alert and print-communication flags around its loop and restores them in
' a Finally block. The class holds no mutable state beyond constants, so calls do not depend on
' each other's order.
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表导航.标准打印准备
''' <summary>
''' Only shared members and a private constructor, so the class is a stateless set of helpers and is
''' never instantiated.
''' </summary>
Public NotInheritable Class StandardPrintSetupUseCase

    ''' <summary>
    ''' A4 sheet size in points at 72 points per inch: 210 mm / 25.4 × 72 ≈ 595.28 wide and 297 mm ≈
    ''' 841.89 tall; landscape swaps which one is the page width.
    ''' </summary>
    Private Const A4WidthPoints As Double = 595.275590551181
    Private Const A4HeightPoints As Double = 841.889763779528
    ''' <summary>
    ''' Excel grid limits, used to clamp detected bounds, to reject out-of-range cell references and
    ''' to name the last cell where forward searches start.
    ''' </summary>
    Private Const ExcelMaxRowIndex As Integer = 1048576
    Private Const ExcelMaxColumnIndex As Integer = 16384
    Private Const PointsPerInch As Double = 72.0
    ''' <summary>
    ''' Also serves as the 100 upper bound when clamping progress percentages and estimated scales.
    ''' </summary>
    Private Const StandardZoomPercent As Integer = 100
    ''' <summary>
    ''' Scales below this count as unreadable when smart-fit candidates are ranked.
    ''' </summary>
    Private Const MinimumReadableScalePercent As Integer = 65
    Private Const PreferredReadableScalePercent As Integer = 75
    Private Const MaximumReadableFitPagesWide As Integer = 2
    ''' <summary>
    ''' Cap on the cells IncludeMergeAreaBounds will walk; for example 200 rows × 101 columns =
    ''' 20,200 cells exceeds it, so that scan is skipped.
    ''' </summary>
    Private Const MaxMergeAreaScanCells As Integer = 20000
    ''' <summary>
    ''' Appended to print-copy names; the base is cut so that base plus suffix stays within Excel's
    ''' 31-character sheet-name limit.
    ''' </summary>
    Private Const PrintCopyNameSuffix As String = "_打印"
    ''' <summary>
    ''' Excel footer codes &amp;P and &amp;N insert the current page number and the page count;
    ''' HasStandardPageNumber needs an exact ordinal match with this text.
    ''' </summary>
    Private Const StandardPageNumberFooter As String = "第 &P 页，共 &N 页"
    ''' <summary>
    ''' Minimum bottom margin when a page number is printed: 0.55 in = 39.6 pt.
    ''' </summary>
    Private Const SafeFooterBottomMarginInches As Double = 0.55
    ''' <summary>
    ''' Minimum footer margin when a page number is printed: 0.22 in = 15.84 pt.
    ''' </summary>
    Private Const SafeFooterMarginInches As Double = 0.22

    ''' <summary>
    ''' Width classes chosen by ClassifyPrintColumn; ApplyPrintColumnWidthBounds maps each one to a
    ''' min/max column width.
    ''' </summary>
    Private Enum PrintColumnKind
        HelperNarrow = 0
        NumericNarrow = 1
        DefaultMedium = 2
        CodeMedium = 3
        TextWide = 4
        NoteWide = 5
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Seeds the dialog options from the sheet's current page setup. Title rows are read through
    ''' NormalizeExistingRows, so "$1:$3" comes back as "1:3" once the dollars are removed. The
    ''' page-number flag is on when either the right or the center footer holds the standard text,
    ''' and the column-width pass starts off.
    ''' </summary>
    Public Shared Function CreateOptionsFromWorksheet(ws As Worksheet) As StandardPrintSetupOptions
        Dim initialTitleRows As String = ""
        ' Fills initialTitleRows by reference; an unreadable or empty setting leaves it as "".
        GetWorksheetPrintTitleRows(ws, initialTitleRows)

        Return New StandardPrintSetupOptions With {
            .PrintTitleRows = initialTitleRows.Replace("$", ""),
            .EnablePageNumber = HasStandardPageNumber(ws),
            .InvokeBeautifyColumnWidth = False
        }
    End Function

    ''' <summary>
    ''' Checks are made in a fixed order and the first failure sets validationMessage and returns
    ''' False. Blank sheet title rows are allowed, because allowBlank is True.
    ''' </summary>
    Public Shared Function ValidateOptions(options As StandardPrintSetupOptions, ByRef validationMessage As String) As Boolean
        validationMessage = ""

        If options Is Nothing Then
            validationMessage = "未提供标准打印设置。"
            Return False
        End If

        ' The normalized text is discarded here; the call only tests whether the input parses.
        Dim normalizedSheetTitleRows As String = ""
        If Not NormalizePrintTitleRows(options.PrintTitleRows, normalizedSheetTitleRows, True) Then
            validationMessage = "请输入有效的打印标题行，如 1 或 1:3。"
            Return False
        End If

        ' Per-sheet overrides are checked the same way, and blank ones are skipped because a blank
        ' value means the sheet uses the shared title rows.
        If options.PrintTitleRowsOverrides IsNot Nothing Then
            For Each item In options.PrintTitleRowsOverrides
                Dim overrideRows As String = SafeTrim(item.Value)
                If overrideRows.Length = 0 Then Continue For
                Dim normalizedOverrideRows As String = ""
                If Not NormalizePrintTitleRows(overrideRows, normalizedOverrideRows, True) Then
                    validationMessage = "工作表""" & SafeTrim(item.Key) & """的标题行无效，请输入 1 或 1:3。"
                    Return False
                End If
            Next
        End If

        ' The start row is only enforced when the row-height pass is requested; TryResolveSettings
        ' still clamps it to at least 1.
        If options.InvokeBeautifyRowHeight AndAlso options.BeautifyRowHeightStartRow <= 0 Then
            validationMessage = "调用增加行高时，起始行必须是大于 0 的整数。"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Produces one preview row holding the sheet's current print area and title rows beside the
    ''' resolved ones. There are three outcomes: a missing sheet gives all placeholders, a failed
    ''' resolve keeps the current values and shows the failure as the status, and a successful
    ''' resolve compares the sheet against the plan.
    ''' </summary>
    Public Shared Function BuildPreviewItem(ws As Worksheet, options As StandardPrintSetupOptions) As StandardPrintPreviewItem
        If ws Is Nothing Then
            ' Placeholder row used when the worksheet reference is Nothing.
            Return New StandardPrintPreviewItem("", "（无）", "（无）", "（无）", "（无）", False, "", "工作表不存在")
        End If

        Dim currentTitleRows As String = ""
        GetWorksheetPrintTitleRows(ws, currentTitleRows)

        Dim resolved As ResolvedStandardPrintSettings = Nothing
        Dim failureMessage As String = ""
        ' On failure the orientation is unknown, so the summary is built with portrait as a
        ' neutral value and the planned columns show placeholders.
        If Not TryResolveSettings(ws, options, resolved, failureMessage) Then
            Return New StandardPrintPreviewItem(
                ws.Name,
                GetDisplayText(GetWorksheetPrintArea(ws)),
                GetDisplayText(currentTitleRows),
                "（无）",
                "（无）",
                False,
                BuildOptionSummary(options, XlPageOrientation.xlPortrait),
                If(String.IsNullOrWhiteSpace(failureMessage), "未识别到可打印数据区域", failureMessage))
        End If

        ' This mirrors the skip rule in ExecuteApply, where a requested column-width or row-height
        ' pass always counts as an update.
        Dim statusText As String = If(options IsNot Nothing AndAlso (options.InvokeBeautifyColumnWidth OrElse options.InvokeBeautifyRowHeight),
            "将更新",
            If(IsWorksheetAlreadyConfigured(ws, currentTitleRows, resolved), "无需更改", "将更新"))

        ' The override flag shows whether this sheet's title rows came from a per-sheet entry
        ' instead of the shared value.
        Return New StandardPrintPreviewItem(
            ws.Name,
            GetDisplayText(GetWorksheetPrintArea(ws)),
            GetDisplayText(currentTitleRows),
            GetDisplayText(resolved.PrintArea),
            GetDisplayText(resolved.PrintTitleRows),
            HasSheetTitleRowsOverride(options, ws.Name),
            resolved.PageSummary,
            statusText)
    End Function

    ''' <summary>
    ''' Builds a preview row without touching any worksheet, for sheets whose area and current setup
    ''' are read only at apply time. Title rows are normalized when they parse, so "1-3" shows as
    ''' "$1:$3", and raw trimmed text such as "abc" is shown as it is.
    ''' </summary>
    Public Shared Function BuildDeferredPreviewItem(sheetName As String, options As StandardPrintSetupOptions) As StandardPrintPreviewItem
        Dim displayName As String = SafeTrim(sheetName)
        Dim inputRows As String = ""
        If options IsNot Nothing Then
            inputRows = options.GetEffectiveTitleRows(displayName)
        End If

        Dim normalizedRows As String = ""
        ' Invalid text is not rejected here; it is shown so the user can see it before
        ' ValidateOptions blocks the apply.
        If Not NormalizePrintTitleRows(inputRows, normalizedRows, True) Then
            normalizedRows = SafeTrim(inputRows)
        End If

        Return New StandardPrintPreviewItem(
            displayName,
            "应用时读取",
            "应用时读取",
            "应用时自动识别",
            GetDisplayText(normalizedRows),
            HasSheetTitleRowsOverride(options, displayName),
            BuildOptionSummary(options, XlPageOrientation.xlPortrait),
            "待应用")
    End Function

    ''' <summary>
    ''' Applies the standard setup to each distinct named sheet of the active workbook and returns
    ''' counts of applied, skipped and failed sheets with messages. The optional progress callback
    ''' receives a status text and an overall percentage. Each sheet is handled on its own, so a
    ''' failure on one moves on to the next.
    ''' </summary>
    Public Shared Function ExecuteApply(app As Application, sheetNames As IEnumerable(Of String), options As StandardPrintSetupOptions, Optional progress As Action(Of String, Integer) = Nothing) As StandardPrintSetupResult
        Dim result As New StandardPrintSetupResult()
        Dim validationMessage As String = ""
        If Not ValidateOptions(options, validationMessage) Then
            ' Invalid options fail the whole batch, counting each distinct non-blank name once so
            ' duplicates are not counted twice.
            result.FailedCount = CountSheetNames(sheetNames)
            result.Messages.Add(validationMessage)
            Return result
        End If

        ' Without an active workbook no sheet can be looked up, so every named sheet counts as
        ' failed.
        If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then
            result.FailedCount = CountSheetNames(sheetNames)
            result.Messages.Add("未检测到活动工作簿。")
            Return result
        End If

        ' Trims names, drops blanks and removes exact duplicates while keeping first-seen order;
        ' the comparison is ordinal and case-sensitive.
        Dim uniqueSheetNames = NormalizeSheetNames(sheetNames)
        ' An empty list is not a failure: all counts stay zero and only a notice is added.
        If uniqueSheetNames.Count = 0 Then
            result.Messages.Add("未检测到可处理的工作表。")
            Return result
        End If

        ' The defaults stand in if a read throws, so the Finally block then sets these flags back
        ' to True.
        Dim previousEnableEvents As Boolean = True
        Dim previousScreenUpdating As Boolean = True
        Dim previousDisplayAlerts As Boolean = True
        Dim previousPrintCommunication As Boolean = True
        Dim printCommunicationAvailable As Boolean = False
        Dim originalWindowView As XlWindowView = XlWindowView.xlNormalView
        Dim originalWindowZoom As Object = Nothing
        Dim activeWindow As Window = Nothing
        ' Each application property is read in its own Try so that one unreadable property does
        ' not stop the others from being captured.
        Try
            previousEnableEvents = app.EnableEvents
        Catch
        End Try
        Try
            previousScreenUpdating = app.ScreenUpdating
        Catch
        End Try
        Try
            previousDisplayAlerts = app.DisplayAlerts
        Catch
        End Try
        ' The window view and zoom are captured so RestoreExcelWindowView can put them back; if
        ' reading them throws, activeWindow is cleared and nothing is restored.
        Try
            activeWindow = app.ActiveWindow
            If activeWindow IsNot Nothing Then
                originalWindowView = activeWindow.View
                originalWindowZoom = activeWindow.Zoom
            End If
        Catch
            activeWindow = Nothing
        End Try
        ' The flag records whether PrintCommunication could be read; if not, the property is
        ' neither changed nor restored.
        Try
            previousPrintCommunication = app.PrintCommunication
            printCommunicationAvailable = True
        Catch
        End Try

        ' The outer Try/Finally makes sure the captured flags are restored even when the loop
        ' throws.
        Try
            Try
                app.ScreenUpdating = False
            Catch
            End Try
            Try
                app.EnableEvents = False
            Catch
            End Try
            Try
                app.DisplayAlerts = False
            Catch
            End Try
            ' Turning PrintCommunication off lets Excel batch the many PageSetup writes instead of
            ' talking to the printer driver after each one.
            If printCommunicationAvailable Then
                Try
                    app.PrintCommunication = False
                Catch
                End Try
            End If

            ' Percent is the share of sheets finished once this one is done; for 3 sheets, CInt
            ' gives 33, 67 and 100.
            For i As Integer = 0 To uniqueSheetNames.Count - 1
                Dim sheetName As String = uniqueSheetNames(i)
                Dim percent As Integer = CInt((i + 1) / uniqueSheetNames.Count * 100.0)
                Dim effectiveWs As Worksheet = Nothing
                Dim shouldInvokeBeautifyColumnWidth As Boolean = options IsNot Nothing AndAlso options.InvokeBeautifyColumnWidth

                Try
                    ' Looking up an unknown name throws; the empty Catch leaves effectiveWs as
                    ' Nothing, which is reported as a missing sheet.
                    effectiveWs = TryCast(app.ActiveWorkbook.Worksheets(sheetName), Worksheet)
                Catch
                End Try

                If effectiveWs Is Nothing Then
                    result.FailedCount += 1
                    result.Messages.Add("工作表不存在：" & sheetName)
                    If progress IsNot Nothing Then progress("工作表不存在：" & sheetName, percent)
                    Continue For
                End If

                ' Current title rows are captured before anything is changed so the skip check
                ' compares against the sheet as it was.
                Dim currentTitleRows As String = ""
                GetWorksheetPrintTitleRows(effectiveWs, currentTitleRows)

                ' Settings are written to the named sheet itself.
                Dim targetWs As Worksheet = effectiveWs
                Dim deleteTargetOnFailure As Boolean = False
                Dim resolved As ResolvedStandardPrintSettings = Nothing
                Dim resolveMessage As String = ""
                ' Resolving measures this sheet, including its merged cells and shapes, so it has
                ' to run per sheet.
                If Not TryResolveSettings(targetWs, options, resolved, resolveMessage) Then
                    If deleteTargetOnFailure Then
                        TryDeleteWorksheet(targetWs)
                    End If
                    result.FailedCount += 1
                    ' A blank resolve message falls back to the generic "no printable area found"
                    ' text.
                    result.Messages.Add(targetWs.Name & "：" & If(String.IsNullOrWhiteSpace(resolveMessage), "未识别到可打印数据区域", resolveMessage))
                    If progress IsNot Nothing Then progress("失败：" & targetWs.Name, percent)
                    Continue For
                End If

                ' A requested column-width or row-height pass changes the sheet whatever its page
                ' setup already is, so only runs without either may be skipped. BuildPreviewItem
                ' uses the same rule for its status, and the two must stay in step.
                If Not shouldInvokeBeautifyColumnWidth AndAlso Not resolved.InvokeBeautifyRowHeight AndAlso IsWorksheetAlreadyConfigured(targetWs, currentTitleRows, resolved) Then
                    result.SkippedCount += 1
                    If progress IsNot Nothing Then progress("跳过：" & targetWs.Name, percent)
                    Continue For
                End If

                Dim setupMessage As String = ""

                ' The column-width pass runs before the row-height pass and the page setup, using
                ' the resolved area and orientation. The margin mode is converted from the
                ' options' enum by numeric value, so the two enums must keep matching values.
                If shouldInvokeBeautifyColumnWidth Then
                    Dim beautifyOrientationMode As Cost.零星工具箱.美化表格.BeautifyColumnWidthOrientationMode = ToBeautifyColumnWidthOrientationMode(resolved.Orientation)
                    Dim beautifyMarginMode As Cost.零星工具箱.美化表格.BeautifyColumnWidthMarginMode = CType(options.MarginMode, Cost.零星工具箱.美化表格.BeautifyColumnWidthMarginMode)
                    ' The nested callback maps the module's 0–100 progress onto this sheet's step
                    ' of the overall bar.
                    Dim beautifyResult = Cost.零星工具箱.美化表格.BeautifyColumnWidthModule.ExecuteForWorksheet(app, targetWs, resolved.PrintArea, beautifyOrientationMode, beautifyMarginMode, Sub(text As String, innerPercent As Integer)
                        If progress IsNot Nothing Then
                            Dim clampedInnerPercent As Integer = Math.Max(0, Math.Min(StandardZoomPercent, innerPercent))
                            ' Trace with percent = 50: inner 0–50 gives 49 + CInt(0 to 0.5) = 49,
                            ' because CInt rounds 0.5 to even, and inner 51–100 gives 49 + 1 = 50.
                            Dim overallPercent As Integer = percent - 1 + CInt(clampedInnerPercent / 100.0)
                            progress("自动列宽：" & targetWs.Name & " - " & text,
                                     Math.Max(0, Math.Min(StandardZoomPercent, overallPercent)))
                        End If
                    End Sub)
                    ' A missing result counts as a failure, as does one that reports no success;
                    ' the message is the first non-blank text the module returned, or a default.
                    If beautifyResult Is Nothing OrElse Not beautifyResult.IsSuccess Then
                        If deleteTargetOnFailure Then
                            TryDeleteWorksheet(targetWs)
                        End If
                        result.FailedCount += 1
                        result.Messages.Add(targetWs.Name & "：" & GetBeautifyFailureMessage(beautifyResult))
                        If progress IsNot Nothing Then progress("失败：" & targetWs.Name, percent)
                        Continue For
                    End If
                    ' Marks the resolved settings as having had their column widths optimized
                    ' after a successful pass.
                    resolved.ColumnWidthOptimized = True
                End If

                ' The row-height pass covers only the resolved print area; the delta and start row
                ' were clamped to at least 1 point and row 1 during resolve.
                If resolved.InvokeBeautifyRowHeight Then
                    Dim beautifyRowRange As Range = Nothing
                    Try
                        ' A blank or invalid address leaves the range as Nothing, and the pass is
                        ' then skipped silently.
                        If Not String.IsNullOrWhiteSpace(resolved.PrintArea) Then
                            beautifyRowRange = targetWs.Range(resolved.PrintArea)
                        End If
                    Catch
                    End Try
                    If beautifyRowRange IsNot Nothing Then
                        Try
                            ' Any exception from the row-height module is swallowed, so it never
                            ' marks the sheet as failed.
                            Cost.零星工具箱.美化表格.BeautifyRowHeightModule.ApplyBeautifyRowHeightOnRange(app, beautifyRowRange, resolved.BeautifyRowHeightDelta, resolved.BeautifyRowHeightStartRow, True, True)
                        Catch
                        End Try
                    End If
                End If

                ' Each property write inside is guarded on its own, so this returns False only
                ' when an exception escapes, such as one from reading ws.PageSetup.
                If TryApplyResolvedSettings(targetWs, resolved, setupMessage) Then
                    result.AppliedCount += 1
                    If progress IsNot Nothing Then progress("已设置：" & targetWs.Name, percent)
                Else
                    If deleteTargetOnFailure Then
                        TryDeleteWorksheet(targetWs)
                    End If
                    result.FailedCount += 1
                    result.Messages.Add(targetWs.Name & "：" & If(String.IsNullOrWhiteSpace(setupMessage), "设置失败", setupMessage))
                    If progress IsNot Nothing Then progress("失败：" & targetWs.Name, percent)
                End If
            Next
        Finally
            ' PrintCommunication is switched back first so the deferred page setup is sent before
            ' the view and display flags are restored, and ScreenUpdating comes back last.
            If printCommunicationAvailable Then
                Try
                    app.PrintCommunication = previousPrintCommunication
                Catch
                End Try
            End If
            ' The view and zoom are restored before the alert, event and screen flags.
            RestoreExcelWindowView(activeWindow, originalWindowView, originalWindowZoom)
            Try
                app.DisplayAlerts = previousDisplayAlerts
            Catch
            End Try
            Try
                app.EnableEvents = previousEnableEvents
            Catch
            End Try
            Try
                app.ScreenUpdating = previousScreenUpdating
            Catch
            End Try
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Puts the captured window view back, and the zoom only when it was captured, ignoring any
    ''' error from either write.
    ''' </summary>
    Private Shared Sub RestoreExcelWindowView(activeWindow As Window, originalWindowView As XlWindowView, originalWindowZoom As Object)
        ' Nothing was captured when the window could not be read, so there is nothing to restore.
        If activeWindow Is Nothing Then
            Return
        End If

        Try
            activeWindow.View = originalWindowView
        Catch
        End Try

        ' A Nothing zoom means the read never happened, so the zoom write is skipped.
        If originalWindowZoom IsNot Nothing Then
            Try
                activeWindow.Zoom = originalWindowZoom
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the source sheet just after itself and returns the copy, renamed to a unique "…_打印"
    ''' name. The copy is found as the workbook's active sheet, or failing that at the source's
    ''' index + 1. If the rename throws, the copy keeps Excel's default name and the call still
    ''' succeeds.
    ''' </summary>
    Private Shared Function TryCreatePrintCopyWorksheet(workbook As Workbook,
                                                       sourceWs As Worksheet,
                                                       ByRef targetWs As Worksheet,
                                                       ByRef message As String) As Boolean
        targetWs = Nothing
        message = ""
        If workbook Is Nothing OrElse sourceWs Is Nothing Then
            message = "缺少打印副本源工作表。"
            Return False
        End If

        Try
            ' Copy with After puts the copy immediately after the source, which is why Index + 1
            ' is the fallback lookup.
            sourceWs.Copy(After:=sourceWs)

            Dim copied As Worksheet = Nothing
            Try
                copied = TryCast(workbook.ActiveSheet, Worksheet)
            Catch
            End Try
            If copied Is Nothing Then
                Try
                    copied = TryCast(workbook.Worksheets(sourceWs.Index + 1), Worksheet)
                Catch
                End Try
            End If

            If copied Is Nothing Then
                message = "复制工作表后未找到目标副本。"
                Return False
            End If

            Dim targetName As String = BuildUniqueWorksheetName(workbook, BuildPrintCopyBaseName(sourceWs.Name))
            If targetName.Length > 0 Then
                Try
                    copied.Name = targetName
                Catch
                End Try
            End If

            targetWs = copied
            Return True
        Catch ex As Exception
            message = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the sheet and swallows errors; with DisplayAlerts off, as ExecuteApply sets it,
    ''' Excel does not ask for confirmation.
    ''' </summary>
    Private Shared Sub TryDeleteWorksheet(ws As Worksheet)
        If ws Is Nothing Then Return
        Try
            ws.Delete()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the base copy name. For example, a 40-character name is cut to 28 characters plus the
    ''' 3-character suffix, giving 31; a blank name becomes "打印" plus the suffix.
    ''' </summary>
    Private Shared Function BuildPrintCopyBaseName(sourceName As String) As String
        Dim baseName As String = SafeTrim(sourceName)
        If baseName.Length = 0 Then baseName = "打印"
        Dim suffixLength As Integer = PrintCopyNameSuffix.Length
        ' 31 is Excel's maximum sheet-name length; Max(1, …) keeps at least one character even if
        ' the suffix were long.
        Dim maxBaseLength As Integer = Math.Max(1, 31 - suffixLength)
        If baseName.Length > maxBaseLength Then
            baseName = baseName.Substring(0, maxBaseLength)
        End If
        Return baseName & PrintCopyNameSuffix
    End Function

    ''' <summary>
    ''' Returns the cleaned name when it is free, otherwise tries "_2", "_3" and so on until a free
    ''' name is found. The check is case-insensitive, for example "Sheet_打印" taken gives
    ''' "Sheet_打印_2". WorksheetNameExists returns False on errors or a Nothing workbook, so the loop
    ''' ends there too.
    ''' </summary>
    Private Shared Function BuildUniqueWorksheetName(workbook As Workbook, baseName As String) As String
        Dim name = SafeTrim(baseName)
        If name.Length = 0 Then name = "打印"
        name = TrimWorksheetName(name)
        If name.Length = 0 Then name = "打印"
        If Not WorksheetNameExists(workbook, name) Then Return name

        Dim index As Integer = 2
        Do
            Dim suffix = "_" & index.ToString()
            Dim head = name
            ' The head is shortened to make room for the counter: a 31-character name with "_10"
            ' keeps 28 characters.
            If head.Length + suffix.Length > 31 Then
                head = head.Substring(0, Math.Max(1, 31 - suffix.Length))
            End If
            Dim candidate = head & suffix
            If Not WorksheetNameExists(workbook, candidate) Then Return candidate
            index += 1
        Loop
    End Function

    ''' <summary>
    ''' Replaces each of the seven characters Excel forbids in sheet names with "_", cuts the result
    ''' to 31 characters, and trims again because the cut can leave trailing spaces.
    ''' </summary>
    Private Shared Function TrimWorksheetName(value As String) As String
        Dim name = SafeTrim(value)
        For Each forbidden In {":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}
            name = name.Replace(forbidden, "_"c)
        Next
        If name.Length > 31 Then
            name = name.Substring(0, 31)
        End If
        Return name.Trim()
    End Function

    ''' <summary>
    ''' Compares trimmed names case-insensitively against worksheets only; any error while
    ''' enumerating is treated as "not found".
    ''' </summary>
    Private Shared Function WorksheetNameExists(workbook As Workbook, sheetName As String) As Boolean
        If workbook Is Nothing Then Return False
        Try
            For Each item As Object In workbook.Worksheets
                Dim ws As Worksheet = TryCast(item, Worksheet)
                If ws IsNot Nothing AndAlso
                   String.Equals(SafeTrim(ws.Name), SafeTrim(sheetName), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fits the print area's columns to the printable page width. Each visible column is
    ''' auto-fitted and clamped to the bounds of its class. Then up to three passes shrink each
    ''' column's width above its minimum by the page-to-range ratio, after which text is wrapped and
    ''' rows are auto-fitted. An area that cannot be parsed, such as a multi-area address, is left
    ''' unchanged and counts as success.
    ''' </summary>
    Private Shared Function TryOptimizeColumnsForPrint(ws As Worksheet,
                                                       printArea As String,
                                                       normalizedTitleRows As String,
                                                       orientation As XlPageOrientation,
                                                       marginPreset As StandardPrintMarginPreset,
                                                       ByRef message As String) As Boolean
        message = ""
        If ws Is Nothing Then
            message = "工作表不存在。"
            Return False
        End If

        Dim startCol As Integer = 0
        Dim startRow As Integer = 0
        Dim endCol As Integer = 0
        Dim endRow As Integer = 0
        If Not TryParsePrintAreaBounds(printArea, startCol, startRow, endCol, endRow) Then
            Return True
        End If

        Try
            Dim titleStartRow As Integer = startRow
            Dim titleEndRow As Integer = startRow
            ' Without usable title rows, the first one or two rows of the area stand in as the
            ' header for classification.
            If Not TryParseNormalizedTitleRows(normalizedTitleRows, titleStartRow, titleEndRow) Then
                titleStartRow = startRow
                titleEndRow = Math.Min(endRow, startRow + 1)
            End If

            Dim tableRange = ws.Range(ws.Cells(startRow, startCol), ws.Cells(endRow, endCol))
            Dim profiles As List(Of PrintColumnProfile) = BuildPrintColumnProfiles(ws, startCol, endCol, startRow, endRow, titleStartRow, titleEndRow)
            If profiles.Count = 0 Then
                Return True
            End If

            For Each profile In profiles
                If profile Is Nothing OrElse profile.IsHidden Then Continue For
                Dim headerRange As Range = Nothing
                Try
                    ' The range spans every area row in this column, so AutoFit sizes the column
                    ' to its widest cell there, not just to the header.
                    headerRange = ws.Range(ws.Cells(startRow, profile.ColumnIndex), ws.Cells(endRow, profile.ColumnIndex))
                Catch
                End Try
                If headerRange IsNot Nothing Then
                    Try
                        headerRange.Columns.AutoFit()
                    Catch
                    End Try
                End If
                Dim adjustedWidth As Double = GetWorksheetColumnWidth(ws, profile.ColumnIndex)
                ' Clamps to the class bounds: an auto-fit width of 30 in a NoteWide column becomes
                ' 24, and 3 in a NumericNarrow column becomes 6.
                adjustedWidth = Math.Max(profile.MinWidth, Math.Min(profile.MaxWidth, adjustedWidth))
                SetWorksheetColumnWidth(ws, profile.ColumnIndex, adjustedWidth)
                profile.CurrentWidth = adjustedWidth
            Next

            Dim finalPageWidth As Double = GetPrintablePageWidthPoints(orientation, marginPreset)
            If finalPageWidth > 0 Then
                ' At most three passes, because the area's width in points does not shrink exactly
                ' in proportion to the character-unit widths being scaled.
                For passIndex As Integer = 1 To 3
                    Dim currentWidthPoints As Double = GetPrintRangeWidthPoints(ws, printArea)
                    ' Stops once the area fits the page, or when its width cannot be measured.
                    If currentWidthPoints <= 0 OrElse currentWidthPoints <= finalPageWidth Then Exit For

                    Dim adjustableWidth As Double = 0.0
                    For Each profile In profiles
                        If profile Is Nothing OrElse profile.IsHidden Then Continue For
                        profile.CurrentWidth = GetWorksheetColumnWidth(ws, profile.ColumnIndex)
                        adjustableWidth += Math.Max(0.0, profile.CurrentWidth - profile.MinWidth)
                    Next
                    ' Stops when every visible column already sits at its minimum, since scaling
                    ' cannot narrow it further.
                    If adjustableWidth <= 0.01 Then Exit For

                    Dim widthFactor As Double = finalPageWidth / currentWidthPoints
                    ' Example with Normal margins in portrait: page 494.48 pt, area 700 pt, factor
                    ' ≈ 0.706, so a column at 20 with minimum 12 becomes 12 + 8 × 0.706 ≈ 17.65.
                    widthFactor = Math.Max(0.1, Math.Min(1.0, widthFactor))
                    For Each profile In profiles
                        If profile Is Nothing OrElse profile.IsHidden Then Continue For
                        Dim before As Double = GetWorksheetColumnWidth(ws, profile.ColumnIndex)
                        Dim after As Double = profile.MinWidth + (before - profile.MinWidth) * widthFactor
                        after = Math.Max(profile.MinWidth, Math.Min(profile.MaxWidth, after))
                        SetWorksheetColumnWidth(ws, profile.ColumnIndex, after)
                        profile.CurrentWidth = after
                    Next
                Next
            End If

            ' Wrapping is turned on after narrowing so that long text moves to new lines, and the
            ' row AutoFit then grows the rows to fit it.
            Try
                tableRange.WrapText = True
            Catch
            End Try
            Try
                tableRange.Rows.AutoFit()
            Catch
            End Try

            Return True
        Catch ex As Exception
            message = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one profile per column of the area, hidden ones included, holding the header text,
    ''' class, width bounds and current width; callers skip hidden profiles.
    ''' </summary>
    Private Shared Function BuildPrintColumnProfiles(ws As Worksheet,
                                                     startCol As Integer,
                                                     endCol As Integer,
                                                     startRow As Integer,
                                                     endRow As Integer,
                                                     titleStartRow As Integer,
                                                     titleEndRow As Integer) As List(Of PrintColumnProfile)
        Dim profiles As New List(Of PrintColumnProfile)
        If ws Is Nothing Then
            Return profiles
        End If

        For col As Integer = startCol To endCol
            Dim profile As New PrintColumnProfile() With {
                .ColumnIndex = col,
                .HeaderText = GetColumnHeaderText(ws, col, titleStartRow, titleEndRow, startRow, endRow),
                .CurrentWidth = GetWorksheetColumnWidth(ws, col)
            }
            profile.IsHidden = IsWorksheetColumnHidden(ws, col)
            profile.Kind = ClassifyPrintColumn(ws, col, profile.HeaderText, startRow, endRow)
            ApplyPrintColumnWidthBounds(profile)
            profiles.Add(profile)
        Next

        Return profiles
    End Function

    ''' <summary>
    ''' Returns the first non-blank cell in the title rows, capped at the area's last row, or else
    ''' the first non-blank cell in the area's first three rows, or "" when both are empty.
    ''' </summary>
    Private Shared Function GetColumnHeaderText(ws As Worksheet,
                                               colIndex As Integer,
                                               titleStartRow As Integer,
                                               titleEndRow As Integer,
                                               startRow As Integer,
                                               endRow As Integer) As String
        If ws Is Nothing Then Return ""
        Dim start As Integer = Math.Max(1, titleStartRow)
        ' The title range is kept inside the area and never runs backwards; for title rows 1–3 and
        ' endRow 2, rows 1–2 are read.
        Dim finish As Integer = Math.Max(start, Math.Min(endRow, Math.Max(titleEndRow, start)))
        For row As Integer = start To finish
            Dim text As String = GetCellDisplayText(ws, row, colIndex)
            If text.Length > 0 Then Return text
        Next
        For row As Integer = startRow To Math.Min(endRow, startRow + 2)
            Dim text As String = GetCellDisplayText(ws, row, colIndex)
            If text.Length > 0 Then Return text
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Header keywords are checked first, in a fixed order where the first match wins, so a header
    ''' containing both a name keyword and a code keyword is NoteWide. Without a keyword match, up
    ''' to 16 cells from the area's first row are sampled to judge numbers against long text.
    ''' </summary>
    Private Shared Function ClassifyPrintColumn(ws As Worksheet,
                                               colIndex As Integer,
                                               headerText As String,
                                               startRow As Integer,
                                               endRow As Integer) As PrintColumnKind
        ' Lower-casing only affects Latin letters; the keywords are Chinese and "%", so it matters
        ' only for mixed headers.
        Dim header As String = SafeTrim(headerText).ToLowerInvariant()
        If header.Contains("备注") OrElse header.Contains("说明") OrElse header.Contains("特征") OrElse
           header.Contains("项目名称") OrElse header.Contains("名称") OrElse header.Contains("规格") OrElse
           header.Contains("型号") OrElse header.Contains("内容") Then
            Return PrintColumnKind.NoteWide
        End If
        If header.Contains("编码") OrElse header.Contains("编号") Then
            Return PrintColumnKind.CodeMedium
        End If
        If header.Contains("序号") OrElse header.Contains("单位") OrElse header.Contains("数量") OrElse
           header.Contains("单价") OrElse header.Contains("合价") OrElse header.Contains("金额") OrElse
           header.Contains("税率") OrElse header.Contains("系数") OrElse header.Contains("%") Then
            Return PrintColumnKind.NumericNarrow
        End If
        If header.Contains("页码") OrElse header.Contains("标记") OrElse header.Contains("状态") Then
            Return PrintColumnKind.HelperNarrow
        End If

        Dim sampleTextLength As Integer = 0
        Dim sampleCount As Integer = 0
        Dim numericCount As Integer = 0
        ' Samples rows startRow through startRow + 15, which can include the header rows
        ' themselves.
        For row As Integer = startRow To Math.Min(endRow, startRow + 15)
            Dim text As String = GetCellDisplayText(ws, row, colIndex)
            If text.Length = 0 Then Continue For
            sampleCount += 1
            sampleTextLength += text.Length
            Dim number As Double = 0.0
            ' Parsing uses the current culture, so whether thousands separators or decimal marks
            ' count as numeric depends on the system settings.
            If Double.TryParse(text, number) Then
                numericCount += 1
            End If
        Next

        ' A column with no sampled values and no header is treated as a narrow helper column.
        If sampleCount = 0 AndAlso header.Length = 0 Then
            Return PrintColumnKind.HelperNarrow
        End If
        ' Numeric when all samples but at most one parse: 15 of 16 qualifies, while a single
        ' sample must parse, because Max(1, 0) = 1.
        If sampleCount > 0 AndAlso numericCount >= Math.Max(1, sampleCount - 1) Then
            Return PrintColumnKind.NumericNarrow
        End If
        ' An average sample length of 10 or more characters marks a wide text column.
        If sampleCount > 0 AndAlso (sampleTextLength / sampleCount) >= 10.0 Then
            Return PrintColumnKind.TextWide
        End If

        Return PrintColumnKind.DefaultMedium
    End Function

    ''' <summary>
    ''' Bounds are in Excel column-width units, which are character widths of the standard font, not
    ''' points.
    ''' </summary>
    Private Shared Sub ApplyPrintColumnWidthBounds(profile As PrintColumnProfile)
        If profile Is Nothing Then Return
        Select Case profile.Kind
            Case PrintColumnKind.HelperNarrow
                profile.MinWidth = 2.5
                profile.MaxWidth = 6.5
            Case PrintColumnKind.NumericNarrow
                profile.MinWidth = 6.0
                profile.MaxWidth = 12.0
            Case PrintColumnKind.CodeMedium
                profile.MinWidth = 8.0
                profile.MaxWidth = 14.0
            Case PrintColumnKind.TextWide
                profile.MinWidth = 9.0
                profile.MaxWidth = 18.0
            Case PrintColumnKind.NoteWide
                profile.MinWidth = 12.0
                profile.MaxWidth = 24.0
            Case Else
                profile.MinWidth = 8.0
                profile.MaxWidth = 15.0
        End Select
    End Sub

    ''' <summary>
    ''' Returns the width in character units, or 0 for a bad index or a failed read.
    ''' </summary>
    Private Shared Function GetWorksheetColumnWidth(ws As Worksheet, colIndex As Integer) As Double
        If ws Is Nothing OrElse colIndex <= 0 Then Return 0.0
        Try
            Return CDbl(CType(ws.Columns(colIndex), Range).ColumnWidth)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Writes are floored at 0.1 so that a computed zero or negative width does not hide the
    ''' column.
    ''' </summary>
    Private Shared Sub SetWorksheetColumnWidth(ws As Worksheet, colIndex As Integer, width As Double)
        If ws Is Nothing OrElse colIndex <= 0 Then Return
        Try
            CType(ws.Columns(colIndex), Range).ColumnWidth = Math.Max(0.1, width)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' An invalid index counts as hidden so callers skip it, while a failed read counts as visible.
    ''' </summary>
    Private Shared Function IsWorksheetColumnHidden(ws As Worksheet, colIndex As Integer) As Boolean
        If ws Is Nothing OrElse colIndex <= 0 Then Return True
        Try
            Return GetVariantBoolean(CType(ws.Columns(colIndex), Range).Hidden)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers Value2, the raw value, so numbers come back unformatted and dates as serial numbers.
    ''' Text is read only when Value2 is Nothing, and the result is always trimmed.
    ''' </summary>
    Private Shared Function GetCellDisplayText(ws As Worksheet, rowIndex As Integer, colIndex As Integer) As String
        If ws Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then Return ""
        Try
            Dim cellRange As Range = TryCast(ws.Cells(rowIndex, colIndex), Range)
            If cellRange Is Nothing Then Return ""
            Dim valueObj As Object = Nothing
            Try
                valueObj = cellRange.Value2
            Catch
            End Try
            If valueObj IsNot Nothing Then
                Return SafeTrim(Convert.ToString(valueObj))
            End If

            Dim textValue As String = ""
            Try
                textValue = CStr(cellRange.Text)
            Catch
            End Try
            Return SafeTrim(textValue)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks the sheet to preview: the active sheet when it is in the list, compared
    ''' case-insensitively, else the first listed name that resolves to a worksheet, else "". The
    ''' active sheet's own spelling is returned, not the list entry.
    ''' </summary>
    Private Shared Function ResolvePreviewSheetName(app As Application, sheetNames As IList(Of String)) As String
        If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then Return ""

        Dim activeName As String = ""
        Try
            Dim activeSheet As Worksheet = TryCast(app.ActiveSheet, Worksheet)
            If activeSheet IsNot Nothing Then
                activeName = SafeTrim(activeSheet.Name)
            End If
        Catch
        End Try

        If sheetNames IsNot Nothing AndAlso activeName.Length > 0 Then
            For Each sheetName In sheetNames
                If String.Equals(SafeTrim(sheetName), activeName, StringComparison.OrdinalIgnoreCase) Then
                    Return activeName
                End If
            Next
        End If

        If sheetNames Is Nothing Then Return ""
        For Each sheetName In sheetNames
            Dim name As String = SafeTrim(sheetName)
            If name.Length = 0 Then Continue For
            Try
                If TypeOf app.ActiveWorkbook.Worksheets(name) Is Worksheet Then
                    Return name
                End If
            Catch
            End Try
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Joins the requested options with " / " for display. The row-height part shows the start row
    ''' floored at 1 and the delta with no decimals, so a delta of 2.6 shows as "+3".
    ''' </summary>
    Public Shared Function BuildOptionSummary(options As StandardPrintSetupOptions, resolvedOrientation As XlPageOrientation) As String
        If options Is Nothing Then options = New StandardPrintSetupOptions()
        Dim parts As New List(Of String)()
        parts.Add("A4")
        parts.Add(StandardZoomPercent.ToString() & "%")
        parts.Add("自动识别区域")
        parts.Add(If(options.EnablePageNumber, "居中页码", "无页码"))
        parts.Add(If(options.InvokeBeautifyColumnWidth, "调用自动列宽", "不调用自动列宽"))
        If options.InvokeBeautifyRowHeight Then
            parts.Add("第" & Math.Max(1, options.BeautifyRowHeightStartRow).ToString() & "行起 +" & options.BeautifyRowHeightDelta.ToString("0") & "磅行高")
        End If
        Return String.Join(" / ", parts)
    End Function

    ''' <summary>
    ''' Like the option summary, but reads from the resolved settings, so the page-number part
    ''' reflects whether a center footer was actually set.
    ''' </summary>
    Private Shared Function BuildResolvedSummary(resolved As ResolvedStandardPrintSettings) As String
        If resolved Is Nothing Then Return ""
        Dim parts As New List(Of String)()
        parts.Add("A4")
        parts.Add(StandardZoomPercent.ToString() & "%")
        parts.Add("自动识别区域")
        parts.Add(If(String.IsNullOrWhiteSpace(resolved.CenterFooter), "无页码", "居中页码"))
        parts.Add(If(resolved.InvokeBeautifyColumnWidth, "调用自动列宽", "不调用自动列宽"))
        Return String.Join(" / ", parts)
    End Function

    ''' <summary>
    ''' Summary stored in PageSummary; the column-width note appears only once ColumnWidthOptimized
    ''' has been set.
    ''' </summary>
    Private Shared Function BuildResolvedDisplaySummary(resolved As ResolvedStandardPrintSettings) As String
        If resolved Is Nothing Then Return ""
        Dim parts As New List(Of String)()
        parts.Add("A4")
        parts.Add(StandardZoomPercent.ToString() & "%")
        If resolved.ColumnWidthOptimized Then
            parts.Add("已调用自动列宽")
        End If
        parts.Add(If(String.IsNullOrWhiteSpace(resolved.CenterFooter), "无页码", "居中页码"))
        parts.Add("自动识别区域")
        Return String.Join(" / ", parts)
    End Function

    ''' <summary>
    ''' Resolves everything needed to apply or preview one sheet. The print area is detected before
    ''' the title rows are applied so that it can be stretched over them, and the orientation is
    ''' chosen after that so the width is measured on the final area. On failure, resolved stays
    ''' Nothing and message explains why.
    ''' </summary>
    Private Shared Function TryResolveSettings(ws As Worksheet, options As StandardPrintSetupOptions, ByRef resolved As ResolvedStandardPrintSettings, ByRef message As String) As Boolean
        resolved = Nothing
        message = ""

        If ws Is Nothing Then
            message = "工作表不存在。"
            Return False
        End If

        Dim validationMessage As String = ""
        ' Validation is repeated here so that BuildPreviewItem callers get the same rejection as
        ' ExecuteApply.
        If Not ValidateOptions(options, validationMessage) Then
            message = validationMessage
            Return False
        End If

        Dim autoPrintArea As String = ""
        ' Fails when the sheet has no values, merged cells, shapes or existing print area to
        ' measure.
        If Not TryGetAutoPrintAreaAddress(ws, autoPrintArea) Then
            message = "未识别到可打印数据区域。"
            Return False
        End If

        Dim normalizedTitleRows As String = ""
        ' Uses the sheet's override when one exists, otherwise the shared title rows; blank input
        ' gives an empty normalized value, meaning no title rows.
        If Not NormalizePrintTitleRows(GetEffectiveTitleRowsForSheet(options, ws.Name), normalizedTitleRows, True) Then
            message = "请输入有效的打印标题行，如 1 或 1:3。"
            Return False
        End If

        ' For example, a detected "B5:H40" with title rows "$1:$2" becomes "B1:H40"; the columns
        ' are unchanged.
        autoPrintArea = ExpandPrintAreaToIncludeTitleRows(autoPrintArea, normalizedTitleRows)
        Dim marginPreset As StandardPrintMarginPreset = GetMarginPreset(options.MarginMode)
        ' In automatic mode, landscape is chosen when the stretched area is wider than the
        ' portrait printable width under the chosen margins.
        Dim effectiveOrientation As XlPageOrientation = ResolveOrientation(ws, autoPrintArea, options.OrientationMode, marginPreset)

        ' The fit-to-page fields are fixed here: no fit-to-width and a 100% scale. Centering on
        ' both axes is always on, and the right footer is always cleared.
        resolved = New ResolvedStandardPrintSettings() With {
            .PrintArea = autoPrintArea,
            .PrintTitleRows = normalizedTitleRows,
            .Orientation = effectiveOrientation,
            .MarginPreset = marginPreset,
            .FitToOnePageWide = False,
            .FitPagesWide = 1,
            .EstimatedScalePercent = StandardZoomPercent,
            .CenterHorizontally = True,
            .CenterVertically = True,
            .CenterFooter = If(options.EnablePageNumber, StandardPageNumberFooter, ""),
            .RightFooter = "",
            .InvokeBeautifyColumnWidth = options.InvokeBeautifyColumnWidth,
            .InvokeBeautifyRowHeight = options.InvokeBeautifyRowHeight,
            .BeautifyRowHeightDelta = Math.Max(1.0, options.BeautifyRowHeightDelta),
            .BeautifyRowHeightStartRow = Math.Max(1, options.BeautifyRowHeightStartRow)
        }
        resolved.PageSummary = BuildResolvedDisplaySummary(resolved)
        Return True
    End Function

    ''' <summary>
    ''' Writes the resolved settings to the sheet's PageSetup, wrapping each property write in its
    ''' own Try so that a value Excel rejects does not stop the rest.
    ''' </summary>
    Private Shared Function TryApplyResolvedSettings(ws As Worksheet, resolved As ResolvedStandardPrintSettings, ByRef message As String) As Boolean
        message = ""
        If ws Is Nothing OrElse resolved Is Nothing Then
            message = "缺少打印设置。"
            Return False
        End If

        Try
            Dim ps As PageSetup = ws.PageSetup
            Try
                ' Hides the dotted automatic page-break lines that Excel shows after page setup
                ' changes.
                ws.DisplayPageBreaks = False
            Catch
            End Try
            Try
                ps.PaperSize = XlPaperSize.xlPaperA4
            Catch
            End Try
            Try
                ps.Orientation = resolved.Orientation
            Catch
            End Try
            Try
                ' The area is a relative A1 address without dollar signs, which PrintArea accepts
                ' as it is.
                ps.PrintArea = resolved.PrintArea
            Catch
            End Try
            Try
                ' A blank value clears any existing title rows.
                ps.PrintTitleRows = If(String.IsNullOrWhiteSpace(resolved.PrintTitleRows), "", resolved.PrintTitleRows)
            Catch
            End Try
            Try
                ps.CenterHorizontally = resolved.CenterHorizontally
            Catch
            End Try
            Try
                ps.CenterVertically = resolved.CenterVertically
            Catch
            End Try
            ' The preset margins are written before ApplySafeFooterSpacing, which can then only
            ' raise the bottom and footer margins; the reverse order would undo that.
            If resolved.MarginPreset IsNot Nothing Then
                Try
                    ps.LeftMargin = resolved.MarginPreset.LeftMargin
                Catch
                End Try
                Try
                    ps.RightMargin = resolved.MarginPreset.RightMargin
                Catch
                End Try
                Try
                    ps.TopMargin = resolved.MarginPreset.TopMargin
                Catch
                End Try
                Try
                    ps.BottomMargin = resolved.MarginPreset.BottomMargin
                Catch
                End Try
                Try
                    ps.HeaderMargin = resolved.MarginPreset.HeaderMargin
                Catch
                End Try
                Try
                    ps.FooterMargin = resolved.MarginPreset.FooterMargin
                Catch
                End Try
            End If
            Try
                ' Zoom 100 together with both FitToPages set to False gives a fixed 100% scale;
                ' Excel uses FitToPages only while Zoom is False.
                ps.Zoom = StandardZoomPercent
            Catch
            End Try
            Try
                ps.FitToPagesWide = False
            Catch
            End Try
            Try
                ps.FitToPagesTall = False
            Catch
            End Try
            Try
                ps.CenterFooter = resolved.CenterFooter
            Catch
            End Try
            Try
                ps.RightFooter = ""
            Catch
            End Try
            ' Runs last so the footer minimums are applied on top of the preset margins just
            ' written.
            ApplySafeFooterSpacing(ps, Not String.IsNullOrWhiteSpace(resolved.CenterFooter))
            Return True
        Catch ex As Exception
            message = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the sheet already matches every resolved value; any mismatch or read error
    ''' returns False, so the sheet is updated. Print areas are compared after normalization, so
    ''' "$A$1:$H$40" equals "A1:H40".
    ''' </summary>
    Private Shared Function IsWorksheetAlreadyConfigured(ws As Worksheet, currentRows As String, resolved As ResolvedStandardPrintSettings) As Boolean
        If ws Is Nothing OrElse resolved Is Nothing Then Return False

        Dim currentPrintArea As String = NormalizePrintAreaAddress(GetWorksheetPrintArea(ws))
        Dim resolvedPrintArea As String = NormalizePrintAreaAddress(resolved.PrintArea)
        If Not String.Equals(currentPrintArea, resolvedPrintArea, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim normalizedRows As String = ""
        ' currentRows was already normalized when it was read; this second pass copes with callers
        ' passing raw text.
        If Not NormalizePrintTitleRows(currentRows, normalizedRows, True) Then
            normalizedRows = SafeTrim(currentRows)
        End If
        If Not String.Equals(normalizedRows, resolved.PrintTitleRows, StringComparison.OrdinalIgnoreCase) Then Return False

        Try
            Dim ps As PageSetup = ws.PageSetup
            If ps.PaperSize <> XlPaperSize.xlPaperA4 Then Return False
            If ps.Orientation <> resolved.Orientation Then Return False
            ' The expected margins include the footer minimums, so a sheet this class set up with
            ' a page number still compares equal.
            If Not AreResolvedMarginsApplied(ps, resolved.MarginPreset, Not String.IsNullOrWhiteSpace(resolved.CenterFooter)) Then Return False
            If GetPageSetupBoolean(Function() ps.CenterHorizontally) <> resolved.CenterHorizontally Then Return False
            If GetPageSetupBoolean(Function() ps.CenterVertically) <> resolved.CenterVertically Then Return False
            ' A sheet in fit-to-page mode reports Zoom as False, which GetVariantInteger turns
            ' into 0, not 100.
            If GetVariantInteger(GetPageSetupZoom(ps)) <> StandardZoomPercent Then Return False
            ' Both fit settings must read as False or 0; an unreadable value gives Nothing, which
            ' IsVariantFalse treats as not false.
            If Not IsVariantFalse(GetPageSetupFitWide(ps)) Then Return False
            If Not IsVariantFalse(GetPageSetupFitTall(ps)) Then Return False
            Dim centerFooter As String = ""
            Try
                centerFooter = ps.CenterFooter
            Catch
            End Try
            ' Footers are compared trimmed and with ordinal case, matching the exact text
            ' TryApplyResolvedSettings writes.
            If Not String.Equals(SafeTrim(centerFooter), SafeTrim(resolved.CenterFooter), StringComparison.Ordinal) Then Return False
            Dim rightFooter As String = ""
            Try
                rightFooter = ps.RightFooter
            Catch
            End Try
            If SafeTrim(rightFooter).Length > 0 Then Return False
            ' The bottom and footer margins must each be no more than 0.5 pt below their minimums
            ' while a page number is printed.
            If Not HasSafeFooterSpacing(ps, Not String.IsNullOrWhiteSpace(resolved.CenterFooter)) Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Explicit portrait or landscape is returned as it is; any other mode means automatic, decided
    ''' by the area's width.
    ''' </summary>
    Private Shared Function ResolveOrientation(ws As Worksheet, printArea As String, mode As StandardPrintOrientationMode, marginPreset As StandardPrintMarginPreset) As XlPageOrientation
        Select Case mode
            Case StandardPrintOrientationMode.Portrait
                Return XlPageOrientation.xlPortrait
            Case StandardPrintOrientationMode.Landscape
                Return XlPageOrientation.xlLandscape
            Case Else
                Return If(ShouldUseLandscape(ws, printArea, marginPreset), XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
        End Select
    End Function

    ''' <summary>
    ''' Landscape when the area is wider than the portrait printable width. With Normal margins that
    ''' width is 595.28 − 100.8 = 494.48 pt, so a 520 pt area turns landscape. A zero width or an
    ''' error means portrait.
    ''' </summary>
    Private Shared Function ShouldUseLandscape(ws As Worksheet, printArea As String, marginPreset As StandardPrintMarginPreset) As Boolean
        If ws Is Nothing OrElse String.IsNullOrWhiteSpace(printArea) Then Return False
        Try
            Dim rangeWidth As Double = GetPrintRangeWidthPoints(ws, printArea)
            If rangeWidth <= 0 Then Return False
            Dim pageWidth As Double = GetPrintablePageWidthPoints(XlPageOrientation.xlPortrait, marginPreset)
            Return rangeWidth > pageWidth
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the sheet's current orientation to a mode; an unknown value or a failed read gives
    ''' Auto.
    ''' </summary>
    Private Shared Function GetCurrentOrientationMode(ws As Worksheet) As StandardPrintOrientationMode

        If ws Is Nothing Then Return StandardPrintOrientationMode.Auto
        Try
            Select Case ws.PageSetup.Orientation
                Case XlPageOrientation.xlPortrait
                    Return StandardPrintOrientationMode.Portrait
                Case XlPageOrientation.xlLandscape
                    Return StandardPrintOrientationMode.Landscape
            End Select
        Catch
        End Try
        Return StandardPrintOrientationMode.Auto
    End Function

    ''' <summary>
    ''' Picks the preset closest to the sheet's margins by the sum of the absolute differences over
    ''' all six margins. Because the comparison is strict, ties keep the earlier preset in the order
    ''' Normal, Wide, Narrow.
    ''' </summary>
    Private Shared Function GetCurrentMarginMode(ws As Worksheet) As StandardPrintMarginMode
        If ws Is Nothing Then Return StandardPrintMarginMode.Normal
        Dim ps As PageSetup = Nothing
        Try
            ps = ws.PageSetup
        Catch
        End Try
        If ps Is Nothing Then Return StandardPrintMarginMode.Normal

        Dim presets As StandardPrintMarginPreset() = {
            GetMarginPreset(StandardPrintMarginMode.Normal),
            GetMarginPreset(StandardPrintMarginMode.Wide),
            GetMarginPreset(StandardPrintMarginMode.Narrow)
        }
        Dim bestMode As StandardPrintMarginMode = StandardPrintMarginMode.Normal
        Dim bestDifference As Double = Double.MaxValue
        For Each preset In presets
            Dim difference As Double = GetMarginDifference(ps, preset)
            If difference < bestDifference Then
                bestDifference = difference
                bestMode = preset.Mode
            End If
        Next
        Return bestMode
    End Function

    ''' <summary>
    ''' The right footer is checked first, then the center one, and a read error means no page
    ''' number.
    ''' </summary>
    Private Shared Function HasStandardPageNumber(ws As Worksheet) As Boolean
        If ws Is Nothing Then Return False
        Try
            If String.Equals(SafeTrim(ws.PageSetup.RightFooter), StandardPageNumberFooter, StringComparison.Ordinal) Then
                Return True
            End If
            Return String.Equals(SafeTrim(ws.PageSetup.CenterFooter), StandardPageNumberFooter, StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only raises the bottom and footer margins, never lowers them, and does nothing without a
    ''' page number. With Narrow margins the bottom goes from 18 pt to 39.6 pt, while the 21.6 pt
    ''' footer margin stays because it already exceeds 15.84 pt.
    ''' </summary>
    Private Shared Sub ApplySafeFooterSpacing(pageSetup As PageSetup, hasPageNumber As Boolean)
        If pageSetup Is Nothing Then Return

        If hasPageNumber Then
            Dim safeBottomMargin As Double = InchesToPoints(SafeFooterBottomMarginInches)
            Dim safeFooterMargin As Double = InchesToPoints(SafeFooterMarginInches)
            Dim currentBottomMargin As Double = GetPageSetupMargin(Function() pageSetup.BottomMargin)
            Dim currentFooterMargin As Double = GetPageSetupMargin(Function() pageSetup.FooterMargin)

            If currentBottomMargin < safeBottomMargin Then
                Try
                    pageSetup.BottomMargin = safeBottomMargin
                Catch
                End Try
            End If

            If currentFooterMargin < safeFooterMargin Then
                Try
                    pageSetup.FooterMargin = safeFooterMargin
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Allows 0.5 pt below each minimum to absorb rounding in the margins Excel reports back;
    ''' without a page number there is nothing to check.
    ''' </summary>
    Private Shared Function HasSafeFooterSpacing(pageSetup As PageSetup, hasPageNumber As Boolean) As Boolean
        If pageSetup Is Nothing Then Return False
        If Not hasPageNumber Then Return True

        Dim safeBottomMargin As Double = InchesToPoints(SafeFooterBottomMarginInches)
        Dim safeFooterMargin As Double = InchesToPoints(SafeFooterMarginInches)
        Return GetPageSetupMargin(Function() pageSetup.BottomMargin) >= safeBottomMargin - 0.5 AndAlso
               GetPageSetupMargin(Function() pageSetup.FooterMargin) >= safeFooterMargin - 0.5
    End Function

    ''' <summary>
    ''' Returns the first non-blank message from the column-width module, or a default when the
    ''' result is missing or carries none.
    ''' </summary>
    Private Shared Function GetBeautifyFailureMessage(result As Cost.零星工具箱.美化表格.BeautifyColumnWidthResult) As String
        If result Is Nothing Then Return "调用自动列宽失败。"
        If result.Messages IsNot Nothing Then
            For Each message In result.Messages
                Dim text As String = SafeTrim(message)
                If text.Length > 0 Then Return text
            Next
        End If
        Return "调用自动列宽失败。"
    End Function

    ''' <summary>
    ''' Landscape maps to Landscape and every other orientation value to Portrait.
    ''' </summary>
    Private Shared Function ToBeautifyColumnWidthOrientationMode(orientation As XlPageOrientation) As Cost.零星工具箱.美化表格.BeautifyColumnWidthOrientationMode
        If orientation = XlPageOrientation.xlLandscape Then
            Return Cost.零星工具箱.美化表格.BeautifyColumnWidthOrientationMode.Landscape
        End If

        Return Cost.零星工具箱.美化表格.BeautifyColumnWidthOrientationMode.Portrait
    End Function

    ''' <summary>
    ''' True when the sheet is in fit-to-width mode with a positive page count; errors return False.
    ''' </summary>
    Private Shared Function IsWidthFitEnabled(ws As Worksheet) As Boolean
        If ws Is Nothing Then Return False
        Try
            Return GetWidthFitPagesWide(ws.PageSetup) > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fit-to-width counts only when Zoom is False and FitToPagesTall is False; otherwise it
    ''' returns 0. The same applies when either value cannot be read, since IsVariantFalse treats
    ''' Nothing as not false.
    ''' </summary>
    Private Shared Function GetWidthFitPagesWide(pageSetup As PageSetup) As Integer
        If pageSetup Is Nothing Then Return 0
        If Not IsVariantFalse(GetPageSetupZoom(pageSetup)) Then Return 0
        If Not IsVariantFalse(GetPageSetupFitTall(pageSetup)) Then Return 0

        Dim pagesWide As Integer = GetVariantInteger(GetPageSetupFitWide(pageSetup))
        If pagesWide <= 0 Then Return 0
        Return pagesWide
    End Function

    ''' <summary>
    ''' All six margins must be within 1 pt of the preset.
    ''' </summary>
    Private Shared Function AreMarginsEquivalent(pageSetup As PageSetup, marginPreset As StandardPrintMarginPreset) As Boolean
        If pageSetup Is Nothing OrElse marginPreset Is Nothing Then Return False
        Return AreClose(GetPageSetupMargin(Function() pageSetup.LeftMargin), marginPreset.LeftMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.RightMargin), marginPreset.RightMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.TopMargin), marginPreset.TopMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.BottomMargin), marginPreset.BottomMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.HeaderMargin), marginPreset.HeaderMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.FooterMargin), marginPreset.FooterMargin)
    End Function

    ''' <summary>
    ''' Same check as AreMarginsEquivalent, except that with a page number the expected bottom and
    ''' footer margins are raised like ApplySafeFooterSpacing raises them; for Narrow that means
    ''' 39.6 pt for the bottom margin instead of 18 pt.
    ''' </summary>
    Private Shared Function AreResolvedMarginsApplied(pageSetup As PageSetup, marginPreset As StandardPrintMarginPreset, hasPageNumber As Boolean) As Boolean
        If pageSetup Is Nothing OrElse marginPreset Is Nothing Then Return False

        Dim expectedBottomMargin As Double = marginPreset.BottomMargin
        Dim expectedFooterMargin As Double = marginPreset.FooterMargin
        If hasPageNumber Then
            expectedBottomMargin = Math.Max(expectedBottomMargin, InchesToPoints(SafeFooterBottomMarginInches))
            expectedFooterMargin = Math.Max(expectedFooterMargin, InchesToPoints(SafeFooterMarginInches))
        End If

        Return AreClose(GetPageSetupMargin(Function() pageSetup.LeftMargin), marginPreset.LeftMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.RightMargin), marginPreset.RightMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.TopMargin), marginPreset.TopMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.BottomMargin), expectedBottomMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.HeaderMargin), marginPreset.HeaderMargin) AndAlso
               AreClose(GetPageSetupMargin(Function() pageSetup.FooterMargin), expectedFooterMargin)
    End Function

    ''' <summary>
    ''' Sum of the absolute differences in points over the six margins; a missing preset scores
    ''' Double.MaxValue so it never wins, and an unreadable margin counts as 0.
    ''' </summary>
    Private Shared Function GetMarginDifference(pageSetup As PageSetup, marginPreset As StandardPrintMarginPreset) As Double
        If pageSetup Is Nothing OrElse marginPreset Is Nothing Then Return Double.MaxValue
        Return Math.Abs(GetPageSetupMargin(Function() pageSetup.LeftMargin) - marginPreset.LeftMargin) +
               Math.Abs(GetPageSetupMargin(Function() pageSetup.RightMargin) - marginPreset.RightMargin) +
               Math.Abs(GetPageSetupMargin(Function() pageSetup.TopMargin) - marginPreset.TopMargin) +
               Math.Abs(GetPageSetupMargin(Function() pageSetup.BottomMargin) - marginPreset.BottomMargin) +
               Math.Abs(GetPageSetupMargin(Function() pageSetup.HeaderMargin) - marginPreset.HeaderMargin) +
               Math.Abs(GetPageSetupMargin(Function() pageSetup.FooterMargin) - marginPreset.FooterMargin)
    End Function

    ''' <summary>
    ''' The getter lambda delays the COM read until inside the Try, so a throwing property gives 0
    ''' instead of escaping.
    ''' </summary>
    Private Shared Function GetPageSetupMargin(getter As Func(Of Object)) As Double
        If getter Is Nothing Then Return 0.0
        Try
            Return Convert.ToDouble(getter())
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Uses the same deferred read as GetPageSetupMargin; the default is returned on errors or
    ''' unrecognised values.
    ''' </summary>
    Private Shared Function GetPageSetupBoolean(getter As Func(Of Object), Optional defaultValue As Boolean = False) As Boolean
        If getter Is Nothing Then Return defaultValue
        Try
            Return GetVariantBoolean(getter(), defaultValue)
        Catch
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Zoom comes back as a number, or as Boolean False in fit-to-page mode; Nothing means the read
    ''' failed.
    ''' </summary>
    Private Shared Function GetPageSetupZoom(pageSetup As PageSetup) As Object
        Try
            Return pageSetup.Zoom
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FitToPagesWide can be a count or False; Nothing means the read failed.
    ''' </summary>
    Private Shared Function GetPageSetupFitWide(pageSetup As PageSetup) As Object
        Try
            Return pageSetup.FitToPagesWide
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FitToPagesTall can be a count or False; Nothing means the read failed.
    ''' </summary>
    Private Shared Function GetPageSetupFitTall(pageSetup As PageSetup) As Object
        Try
            Return pageSetup.FitToPagesTall
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries every orientation and margin candidate, estimates the one-page-wide scale for each,
    ''' and keeps the best by IsBetterSmartFitResult. It returns Nothing when the area's width
    ''' cannot be measured. options is dereferenced without a Nothing check.
    ''' </summary>
    Private Shared Function ResolveSmartWidthFit(ws As Worksheet,
                                                printArea As String,
                                                options As StandardPrintSetupOptions,
                                                preferredOrientation As XlPageOrientation,
                                                preferredMarginPreset As StandardPrintMarginPreset) As SmartFitResult
        Dim rangeWidth As Double = GetPrintRangeWidthPoints(ws, printArea)
        If rangeWidth <= 0 Then Return Nothing

        Dim bestFit As SmartFitResult = Nothing
        Dim orientationCandidates As List(Of OrientationCandidate) = BuildOrientationCandidates(options.OrientationMode, preferredOrientation)
        Dim marginCandidates As List(Of MarginCandidate) = BuildMarginCandidates(options.MarginMode, preferredMarginPreset)

        For Each orientationCandidate In orientationCandidates
            For Each marginCandidate In marginCandidates
                If marginCandidate Is Nothing OrElse marginCandidate.MarginPreset Is Nothing Then Continue For
                Dim estimatedScale As Integer = EstimateScalePercent(rangeWidth, orientationCandidate.Orientation, marginCandidate.MarginPreset, 1)
                Dim candidate As New SmartFitResult() With {
                    .Orientation = orientationCandidate.Orientation,
                    .MarginPreset = marginCandidate.MarginPreset,
                    .EstimatedScalePercent = estimatedScale,
                    .PreferencePenalty = orientationCandidate.PreferencePenalty + marginCandidate.PreferencePenalty
                }

                If IsBetterSmartFitResult(candidate, bestFit) Then
                    bestFit = candidate
                End If
            Next
        Next

        Return bestFit
    End Function

    ''' <summary>
    ''' An explicit mode gives a single candidate with no penalty. Otherwise the preferred
    ''' orientation gets penalty 0 and the other orientation penalty 1.
    ''' </summary>
    Private Shared Function BuildOrientationCandidates(mode As StandardPrintOrientationMode, preferredOrientation As XlPageOrientation) As List(Of OrientationCandidate)
        Dim candidates As New List(Of OrientationCandidate)()
        Select Case mode
            Case StandardPrintOrientationMode.Portrait
                candidates.Add(New OrientationCandidate() With {.Orientation = XlPageOrientation.xlPortrait, .PreferencePenalty = 0})
            Case StandardPrintOrientationMode.Landscape
                candidates.Add(New OrientationCandidate() With {.Orientation = XlPageOrientation.xlLandscape, .PreferencePenalty = 0})
            Case Else
                candidates.Add(New OrientationCandidate() With {.Orientation = preferredOrientation, .PreferencePenalty = 0})
                Dim fallbackOrientation As XlPageOrientation = If(preferredOrientation = XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait, XlPageOrientation.xlLandscape)
                candidates.Add(New OrientationCandidate() With {.Orientation = fallbackOrientation, .PreferencePenalty = 1})
        End Select
        Return candidates
    End Function

    ''' <summary>
    ''' Wide tries Wide, Normal and Narrow with penalties 0, 1 and 2, and Narrow tries only Narrow.
    ''' Any other mode tries the preferred preset, or Normal when it is Nothing, at penalty 0 and
    ''' Narrow at penalty 1.
    ''' </summary>
    Private Shared Function BuildMarginCandidates(mode As StandardPrintMarginMode, preferredMarginPreset As StandardPrintMarginPreset) As List(Of MarginCandidate)
        Dim candidates As New List(Of MarginCandidate)()
        Select Case mode
            Case StandardPrintMarginMode.Wide
                candidates.Add(New MarginCandidate() With {.MarginPreset = GetMarginPreset(StandardPrintMarginMode.Wide), .PreferencePenalty = 0})
                candidates.Add(New MarginCandidate() With {.MarginPreset = GetMarginPreset(StandardPrintMarginMode.Normal), .PreferencePenalty = 1})
                candidates.Add(New MarginCandidate() With {.MarginPreset = GetMarginPreset(StandardPrintMarginMode.Narrow), .PreferencePenalty = 2})
            Case StandardPrintMarginMode.Narrow
                candidates.Add(New MarginCandidate() With {.MarginPreset = GetMarginPreset(StandardPrintMarginMode.Narrow), .PreferencePenalty = 0})
            Case Else
                candidates.Add(New MarginCandidate() With {.MarginPreset = If(preferredMarginPreset, GetMarginPreset(StandardPrintMarginMode.Normal)), .PreferencePenalty = 0})
                candidates.Add(New MarginCandidate() With {.MarginPreset = GetMarginPreset(StandardPrintMarginMode.Narrow), .PreferencePenalty = 1})
        End Select
        Return candidates
    End Function

    ''' <summary>
    ''' Ranking: a readable scale (≥ 65%) beats an unreadable one, then a lower penalty wins, then a
    ''' larger scale, and a full tie keeps the current best. For example, preferred portrait at 60%
    ''' loses to landscape at 90% with penalty 1, because only the latter is readable.
    ''' </summary>
    Private Shared Function IsBetterSmartFitResult(candidate As SmartFitResult, currentBest As SmartFitResult) As Boolean
        If candidate Is Nothing Then Return False
        If currentBest Is Nothing Then Return True

        Dim candidateReadable As Boolean = candidate.EstimatedScalePercent >= MinimumReadableScalePercent
        Dim currentReadable As Boolean = currentBest.EstimatedScalePercent >= MinimumReadableScalePercent
        If candidateReadable <> currentReadable Then
            Return candidateReadable
        End If

        If candidate.PreferencePenalty <> currentBest.PreferencePenalty Then
            Return candidate.PreferencePenalty < currentBest.PreferencePenalty
        End If

        If candidate.EstimatedScalePercent <> currentBest.EstimatedScalePercent Then
            Return candidate.EstimatedScalePercent > currentBest.EstimatedScalePercent
        End If

        Return False
    End Function

    ''' <summary>
    ''' Measures the area on the sheet and hands its width to EstimateScalePercent.
    ''' </summary>
    Private Shared Function EstimateFitScalePercent(ws As Worksheet,
                                                   printArea As String,
                                                   orientation As XlPageOrientation,
                                                   marginPreset As StandardPrintMarginPreset,
                                                   pagesWide As Integer) As Integer
        Return EstimateScalePercent(GetPrintRangeWidthPoints(ws, printArea), orientation, marginPreset, pagesWide)
    End Function

    ''' <summary>
    ''' Scale = pagesWide × printable width × 100 / area width, clamped to 1–100. For example,
    ''' landscape with Normal margins gives 741.09 pt, so a 1000 pt area gives 74%, while portrait
    ''' gives 494.48 pt and 49%.
    ''' </summary>
    Private Shared Function EstimateScalePercent(rangeWidth As Double,
                                                 orientation As XlPageOrientation,
                                                 marginPreset As StandardPrintMarginPreset,
                                                 pagesWide As Integer) As Integer
        Dim pageWidth As Double = GetPrintablePageWidthPoints(orientation, marginPreset)
        ' With an unknown width the scale is taken as the standard 100%.
        If rangeWidth <= 0 OrElse pageWidth <= 0 Then Return StandardZoomPercent

        ' Max(1, …) treats a zero or negative page count as one page wide.
        Dim estimated As Double = (Math.Max(1, pagesWide) * pageWidth * 100.0) / rangeWidth
        estimated = Math.Max(1.0, Math.Min(StandardZoomPercent, estimated))
        Return CInt(estimated)
    End Function

    ''' <summary>
    ''' Page width for the orientation minus the left and right margins, floored at 0. A Nothing
    ''' preset uses the full paper width.
    ''' </summary>
    Private Shared Function GetPrintablePageWidthPoints(orientation As XlPageOrientation, marginPreset As StandardPrintMarginPreset) As Double
        Dim pageWidth As Double = If(orientation = XlPageOrientation.xlLandscape, A4HeightPoints, A4WidthPoints)
        Dim leftMargin As Double = If(marginPreset Is Nothing, 0.0, marginPreset.LeftMargin)
        Dim rightMargin As Double = If(marginPreset Is Nothing, 0.0, marginPreset.RightMargin)
        Return Math.Max(0.0, pageWidth - leftMargin - rightMargin)
    End Function

    ''' <summary>
    ''' Range.Width is in points; a blank or invalid address gives 0.
    ''' </summary>
    Private Shared Function GetPrintRangeWidthPoints(ws As Worksheet, printArea As String) As Double
        If ws Is Nothing OrElse String.IsNullOrWhiteSpace(printArea) Then Return 0.0
        Try
            Dim rng = ws.Range(printArea)
            If rng Is Nothing Then Return 0.0
            Return CDbl(rng.Width)
        Catch
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' The default tolerance is 1 point, enough to absorb small rounding in the margins Excel
    ''' reports.
    ''' </summary>
    Private Shared Function AreClose(leftValue As Double, rightValue As Double, Optional tolerance As Double = 1.0) As Boolean
        Return Math.Abs(leftValue - rightValue) <= tolerance
    End Function

    ''' <summary>
    ''' Nothing or an unparseable value gives −1, Boolean gives 1 or 0, and numbers go through
    ''' Convert.ToInt32, with string parsing tried if that throws. So a Zoom of False reads as 0.
    ''' </summary>
    Private Shared Function GetVariantInteger(value As Object) As Integer
        If value Is Nothing Then Return -1
        Try
            If TypeOf value Is Boolean Then
                Return If(CBool(value), 1, 0)
            End If
            Return Convert.ToInt32(value)
        Catch
            Try
                Dim text As String = SafeTrim(Convert.ToString(value))
                Dim parsed As Integer = 0
                If Integer.TryParse(text, parsed) Then
                    Return parsed
                End If
            Catch
            End Try
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Nothing gives False, so an unreadable value never counts as false. Booleans are negated,
    ''' numbers test near zero, and other values are matched as the text "False" or "0".
    ''' </summary>
    Private Shared Function IsVariantFalse(value As Object) As Boolean
        If value Is Nothing Then Return False
        Try
            If TypeOf value Is Boolean Then
                Return Not CBool(value)
            End If
            If TypeOf value Is Integer OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                Return Math.Abs(Convert.ToDouble(value)) < 0.0001
            End If
            Dim text As String = SafeTrim(Convert.ToString(value))
            Return String.Equals(text, "False", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(text, "0", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Booleans are returned as they are, numbers are true when non-zero, and text is matched as
    ''' "True"/"1" or "False"/"0"; anything else, or Nothing, gives defaultValue.
    ''' </summary>
    Private Shared Function GetVariantBoolean(value As Object, Optional defaultValue As Boolean = False) As Boolean
        If value Is Nothing Then Return defaultValue
        Try
            If TypeOf value Is Boolean Then
                Return CBool(value)
            End If
            If TypeOf value Is Integer OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                Return Math.Abs(Convert.ToDouble(value)) >= 0.0001
            End If
            Dim text As String = SafeTrim(Convert.ToString(value))
            If String.Equals(text, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(text, "1", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(text, "False", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(text, "0", StringComparison.OrdinalIgnoreCase) Then Return False
        Catch
        End Try
        Return defaultValue
    End Function

    ''' <summary>
    ''' Reads the sheet's title rows and normalizes them to "$start:$end" when they parse;
    ''' unparseable text is kept trimmed, and read errors leave "".
    ''' </summary>
    Private Shared Sub GetWorksheetPrintTitleRows(ws As Worksheet, ByRef titleRows As String)
        titleRows = ""
        If ws Is Nothing Then Return
        Dim raw As String = ""
        Try
            Dim ps As PageSetup = ws.PageSetup
            Try
                raw = ps.PrintTitleRows
            Catch
            End Try
        Catch
        End Try
        titleRows = NormalizeExistingRows(raw)
    End Sub

    ''' <summary>
    ''' Trimmed PrintArea text, or "" when there is none or it cannot be read.
    ''' </summary>
    Private Shared Function GetWorksheetPrintArea(ws As Worksheet) As String
        If ws Is Nothing Then Return ""
        Try
            Return SafeTrim(ws.PageSetup.PrintArea)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the rectangle covering every cell with a value using four wildcard Find calls. Forward
    ''' searches by rows and by columns from A1 give the first row and column, and backward searches
    ''' that wrap from A1 give the last. The rectangle is then stretched over merged cells and
    ''' shapes, and the address is returned in relative A1 form.
    ''' </summary>
    Private Shared Function TryGetAutoPrintAreaAddress(
        ws As Worksheet,
        ByRef address As String) As Boolean

        address = ""
        If ws Is Nothing Then Return False

        Dim estFirstRow As Integer = 0
        Dim estFirstCol As Integer = 0
        Dim estLastRow As Integer = 0
        Dim estLastCol As Integer = 0

        Try
            ' Find begins after the After cell and wraps, so starting from the grid's last cell
            ' makes the forward searches begin at A1.
            Dim searchStart As Range = GetWorksheetSearchStartCell(ws)
            Dim searchAfter As Range = Nothing
            Try
                searchAfter = TryCast(ws.Cells(1, 1), Range)
            Catch
            End Try
            ' Each search cell stands in for the other, so both exist or the method gives up.
            If searchStart Is Nothing Then searchStart = searchAfter
            If searchAfter Is Nothing Then searchAfter = searchStart
            If searchStart Is Nothing OrElse searchAfter Is Nothing Then Return False

            Dim firstRowCell As Range = ws.Cells.Find(
                What:="*",
                After:=searchStart,
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByRows,
                SearchDirection:=XlSearchDirection.xlNext,
                MatchCase:=False)

            If firstRowCell IsNot Nothing Then
                estFirstRow = firstRowCell.Row
            End If

            Dim firstColCell As Range = ws.Cells.Find(
                What:="*",
                After:=searchStart,
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByColumns,
                SearchDirection:=XlSearchDirection.xlNext,
                MatchCase:=False)

            If firstColCell IsNot Nothing Then
                estFirstCol = firstColCell.Column
            End If

            ' Searching backward from A1 wraps to the last cell, so the first hit is in the
            ' bottom-most row holding a value.
            Dim lastRowCell As Range = ws.Cells.Find(
                What:="*",
                After:=searchAfter,
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByRows,
                SearchDirection:=XlSearchDirection.xlPrevious,
                MatchCase:=False)

            If lastRowCell IsNot Nothing Then
                estLastRow = lastRowCell.Row
            End If

            ' Same backward search, ordered by columns, so the first hit is in the right-most
            ' filled column.
            Dim lastColCell As Range = ws.Cells.Find(
                What:="*",
                After:=searchAfter,
                LookIn:=XlFindLookIn.xlValues,
                LookAt:=XlLookAt.xlPart,
                SearchOrder:=XlSearchOrder.xlByColumns,
                SearchDirection:=XlSearchDirection.xlPrevious,
                MatchCase:=False)

            If lastColCell IsNot Nothing Then
                estLastCol = lastColCell.Column
            End If
        Catch
        End Try

        ' The existing print area is used only when some bound is still unset, which typically
        ' means a sheet without values.
        If estFirstRow <= 0 OrElse estFirstCol <= 0 OrElse estLastRow <= 0 OrElse estLastCol <= 0 Then
            IncludeExistingPrintAreaBounds(ws, estFirstRow, estFirstCol, estLastRow, estLastCol)
        End If

        ' Merged areas are added before shapes, so the merge scan covers only the area found from
        ' values and any existing print area.
        IncludeMergeAreaBounds(ws, estFirstRow, estFirstCol, estLastRow, estLastCol)
        IncludeShapeBounds(ws, estFirstRow, estFirstCol, estLastRow, estLastCol)

        ' All four bounds must be set to form a rectangle.
        If estFirstRow <= 0 OrElse estFirstCol <= 0 OrElse
           estLastRow <= 0 OrElse estLastCol <= 0 Then
            Return False
        End If

        Try
            Dim printRng As Range = ws.Range(
                ws.Cells(estFirstRow, estFirstCol),
                ws.Cells(estLastRow, estLastCol))
            ' Address(False, False) gives a relative address such as "B2:H40", without dollar
            ' signs.
            address = printRng.Address(False, False, XlReferenceStyle.xlA1)
            Return Not String.IsNullOrWhiteSpace(address)
        Catch
            address = ""
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the rectangle starting at the range's first cell and spanning its row and column counts
    ''' to the bounds; for a multi-area range, only the first area is measured.
    ''' </summary>
    Private Shared Sub IncludeRangeBounds(rng As Range,
                                          ByRef firstRow As Integer,
                                          ByRef firstCol As Integer,
                                          ByRef lastRow As Integer,
                                          ByRef lastCol As Integer)
        If rng Is Nothing Then Return

        Try
            Dim rowStart As Integer = rng.Row
            Dim colStart As Integer = rng.Column
            ' For example, Row 5, Column 2, 3 rows and 4 columns give rows 5–7 and columns 2–5.
            Dim rowCount As Integer = rng.Rows.Count
            Dim colCount As Integer = rng.Columns.Count
            If rowStart <= 0 OrElse colStart <= 0 OrElse
               rowCount <= 0 OrElse colCount <= 0 Then
                Return
            End If

            ExpandBounds(
                rowStart,
                colStart,
                rowStart + rowCount - 1,
                colStart + colCount - 1,
                firstRow,
                firstCol,
                lastRow,
                lastCol)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Widens the four bounds to cover the candidate rectangle. A bound of 0 or less means "not set
    ''' yet" and is replaced outright, and a candidate with any non-positive value is ignored.
    ''' </summary>
    Private Shared Sub ExpandBounds(candidateFirstRow As Integer,
                                    candidateFirstCol As Integer,
                                    candidateLastRow As Integer,
                                    candidateLastCol As Integer,
                                    ByRef firstRow As Integer,
                                    ByRef firstCol As Integer,
                                    ByRef lastRow As Integer,
                                    ByRef lastCol As Integer)
        If candidateFirstRow <= 0 OrElse candidateFirstCol <= 0 OrElse
           candidateLastRow <= 0 OrElse candidateLastCol <= 0 Then
            Return
        End If

        ' The candidate is put in order and clamped to the grid, so reversed or out-of-range
        ' corners still produce a valid rectangle.
        Dim startRow As Integer = Math.Max(1, Math.Min(candidateFirstRow, candidateLastRow))
        Dim endRow As Integer = Math.Min(
            ExcelMaxRowIndex,
            Math.Max(candidateFirstRow, candidateLastRow))
        Dim startCol As Integer = Math.Max(1, Math.Min(candidateFirstCol, candidateLastCol))
        Dim endCol As Integer = Math.Min(
            ExcelMaxColumnIndex,
            Math.Max(candidateFirstCol, candidateLastCol))

        ' Example: current rows 3–10 and candidate rows 1–5 give rows 1–10; an unset firstRow just
        ' takes 1.
        If firstRow <= 0 OrElse startRow < firstRow Then firstRow = startRow
        If firstCol <= 0 OrElse startCol < firstCol Then firstCol = startCol
        If lastRow <= 0 OrElse endRow > lastRow Then lastRow = endRow
        If lastCol <= 0 OrElse endCol > lastCol Then lastCol = endCol
    End Sub

    ''' <summary>
    ''' Adds the sheet's UsedRange to the bounds, ignoring errors.
    ''' </summary>
    Private Shared Sub IncludeUsedRangeBounds(ws As Worksheet,
                                              ByRef firstRow As Integer,
                                              ByRef firstCol As Integer,
                                              ByRef lastRow As Integer,
                                              ByRef lastCol As Integer)
        If ws Is Nothing Then Return

        Try
            IncludeRangeBounds(ws.UsedRange, firstRow, firstCol, lastRow, lastCol)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds the sheet's current print area to the bounds; an empty or invalid address is ignored.
    ''' </summary>
    Private Shared Sub IncludeExistingPrintAreaBounds(ws As Worksheet,
                                                      ByRef firstRow As Integer,
                                                      ByRef firstCol As Integer,
                                                      ByRef lastRow As Integer,
                                                      ByRef lastCol As Integer)
        If ws Is Nothing Then Return

        Try
            Dim printArea As String = GetWorksheetPrintArea(ws)
            If String.IsNullOrWhiteSpace(printArea) Then Return
            IncludeRangeBounds(ws.Range(printArea), firstRow, firstCol, lastRow, lastCol)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stretches the bounds over merged cells found inside the current rectangle, so a merge
    ''' crossing its edge extends it. The scanned range is fixed at the start even as the bounds
    ''' grow. It needs all four bounds set, and it is skipped above MaxMergeAreaScanCells.
    ''' </summary>
    Private Shared Sub IncludeMergeAreaBounds(ws As Worksheet,
                                              ByRef firstRow As Integer,
                                              ByRef firstCol As Integer,
                                              ByRef lastRow As Integer,
                                              ByRef lastCol As Integer)
        If ws Is Nothing OrElse firstRow <= 0 OrElse firstCol <= 0 OrElse
           lastRow <= 0 OrElse lastCol <= 0 Then
            Return
        End If

        Try
            Dim scanRange As Range = ws.Range(ws.Cells(firstRow, firstCol), ws.Cells(lastRow, lastCol))
            Dim cellCount As Double = 0
            Try
                ' CountLarge avoids overflow on very large ranges; if it throws, rows × columns is
                ' computed directly as a Double.
                cellCount = CDbl(scanRange.Cells.CountLarge)
            Catch
                cellCount = CDbl(Math.Max(0, lastRow - firstRow + 1)) * CDbl(Math.Max(0, lastCol - firstCol + 1))
            End Try
            If cellCount > MaxMergeAreaScanCells Then Return

            For Each item As Object In scanRange.Cells
                Dim mergeCell As Range = TryCast(item, Range)
                If mergeCell IsNot Nothing Then
                    Try
                        If Convert.ToBoolean(mergeCell.MergeCells) Then
                            IncludeRangeBounds(mergeCell.MergeArea, firstRow, firstCol, lastRow, lastCol)
                        End If
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Stretches the bounds over the cells each shape covers, using TopLeftCell and BottomRightCell
    ''' through late binding. A shape whose cells cannot be read is skipped.
    ''' </summary>
    Private Shared Sub IncludeShapeBounds(ws As Worksheet,
                                          ByRef firstRow As Integer,
                                          ByRef firstCol As Integer,
                                          ByRef lastRow As Integer,
                                          ByRef lastCol As Integer)
        If ws Is Nothing Then Return

        Try
            For Each item As Object In ws.Shapes
                Try
                    Dim topLeftCell As Range = TryCast(item.TopLeftCell, Range)
                    Dim bottomRightCell As Range = TryCast(item.BottomRightCell, Range)
                    If topLeftCell Is Nothing OrElse bottomRightCell Is Nothing Then
                        Continue For
                    End If
                    ExpandBounds(
                        topLeftCell.Row,
                        topLeftCell.Column,
                        bottomRightCell.Row,
                        bottomRightCell.Column,
                        firstRow,
                        firstCol,
                        lastRow,
                        lastCol)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the grid's last cell, XFD1048576, so forward Find calls wrap to A1 first; A1 is the
    ''' fallback when that fails.
    ''' </summary>
    Private Shared Function GetWorksheetSearchStartCell(ws As Worksheet) As Range
        If ws Is Nothing Then Return Nothing

        Try
            Return TryCast(ws.Cells(ExcelMaxRowIndex, ExcelMaxColumnIndex), Range)
        Catch
            Try
                Return TryCast(ws.Cells(1, 1), Range)
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Moves the area's first row up or its last row down to cover the title rows; the columns are
    ''' left alone. An area or title text that cannot be parsed returns the normalized area
    ''' unchanged, in upper case with no dollar signs.
    ''' </summary>
    Private Shared Function ExpandPrintAreaToIncludeTitleRows(printArea As String, normalizedTitleRows As String) As String
        Dim expandedPrintArea As String = NormalizePrintAreaAddress(printArea)
        If expandedPrintArea.Length = 0 Then Return expandedPrintArea
        If String.IsNullOrWhiteSpace(normalizedTitleRows) Then Return expandedPrintArea

        Dim startCol As Integer = 0
        Dim startRow As Integer = 0
        Dim endCol As Integer = 0
        Dim endRow As Integer = 0
        If Not TryParsePrintAreaBounds(expandedPrintArea, startCol, startRow, endCol, endRow) Then
            Return expandedPrintArea
        End If

        Dim titleStartRow As Integer = 0
        Dim titleEndRow As Integer = 0
        If Not TryParseNormalizedTitleRows(normalizedTitleRows, titleStartRow, titleEndRow) Then
            Return expandedPrintArea
        End If

        startRow = Math.Min(startRow, titleStartRow)
        endRow = Math.Max(endRow, titleEndRow)

        Dim updatedPrintArea As String = BuildPrintAreaAddress(startCol, startRow, endCol, endRow)
        If updatedPrintArea.Length = 0 Then Return expandedPrintArea
        Return updatedPrintArea
    End Function

    ''' <summary>
    ''' Parses "$1:$3" to 1 and 3, or "5" to 5 and 5; reversed input is swapped, and a zero or
    ''' negative row gives False.
    ''' </summary>
    Private Shared Function TryParseNormalizedTitleRows(normalizedTitleRows As String,
                                                        ByRef startRow As Integer,
                                                        ByRef endRow As Integer) As Boolean
        startRow = 0
        endRow = 0

        Dim cleaned As String = SafeTrim(normalizedTitleRows).Replace("$", "")
        If cleaned.Length = 0 Then Return False

        Dim parts() As String = cleaned.Split(":"c)
        If parts.Length = 0 OrElse parts.Length > 2 Then Return False
        If Not Integer.TryParse(parts(0).Trim(), startRow) Then Return False
        If parts.Length = 1 Then
            endRow = startRow
        ElseIf Not Integer.TryParse(parts(1).Trim(), endRow) Then
            Return False
        End If

        If startRow <= 0 OrElse endRow <= 0 Then Return False
        If startRow > endRow Then
            Dim temp As Integer = startRow
            startRow = endRow
            endRow = temp
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parses a single rectangular area into its column and row bounds. Comma-separated multi-area
    ''' text is rejected, as are whole-row or whole-column forms such as "1:3" or "A:C", because
    ''' each side must hold letters followed by digits.
    ''' </summary>
    Private Shared Function TryParsePrintAreaBounds(printArea As String,
                                                    ByRef startCol As Integer,
                                                    ByRef startRow As Integer,
                                                    ByRef endCol As Integer,
                                                    ByRef endRow As Integer) As Boolean
        startCol = 0
        startRow = 0
        endCol = 0
        endRow = 0

        Dim normalized As String = NormalizePrintAreaAddress(printArea)
        If normalized.Length = 0 Then Return False
        If normalized.IndexOf(","c) >= 0 Then Return False

        Dim parts() As String = normalized.Split(":"c)
        If parts.Length = 0 OrElse parts.Length > 2 Then Return False

        Dim firstColValue As Integer = 0
        Dim firstRowValue As Integer = 0
        If Not TryParseCellReference(parts(0), firstColValue, firstRowValue) Then Return False

        Dim secondColValue As Integer = firstColValue
        Dim secondRowValue As Integer = firstRowValue
        If parts.Length = 1 Then
            secondColValue = firstColValue
            secondRowValue = firstRowValue
        ElseIf Not TryParseCellReference(parts(1), secondColValue, secondRowValue) Then
            Return False
        End If

        startCol = Math.Min(firstColValue, secondColValue)
        startRow = Math.Min(firstRowValue, secondRowValue)
        endCol = Math.Max(firstColValue, secondColValue)
        endRow = Math.Max(firstRowValue, secondRowValue)

        Return startCol > 0 AndAlso startRow > 0 AndAlso
               endCol > 0 AndAlso endRow > 0
    End Function

    ''' <summary>
    ''' Splits a reference into leading letters and trailing digits, so "AB12" gives column 28 and
    ''' row 12, while "12AB" and "A1B" fail. Letters outside A–Z make ColumnLettersToNumber return
    ''' 0, which fails the range check.
    ''' </summary>
    Private Shared Function TryParseCellReference(cellReference As String,
                                                  ByRef columnNumber As Integer,
                                                  ByRef rowNumber As Integer) As Boolean
        columnNumber = 0
        rowNumber = 0

        Dim cleaned As String = SafeTrim(cellReference).ToUpperInvariant()
        If cleaned.Length = 0 Then Return False

        Dim columnText As String = ""
        Dim rowText As String = ""
        For Each ch As Char In cleaned
            If Char.IsLetter(ch) Then
                ' A letter after any digit means the reference is not in column-then-row form.
                If rowText.Length > 0 Then Return False
                columnText &= ch
            ElseIf Char.IsDigit(ch) Then
                rowText &= ch
            Else
                Return False
            End If
        Next

        If columnText.Length = 0 OrElse rowText.Length = 0 Then Return False

        columnNumber = ColumnLettersToNumber(columnText)
        If columnNumber <= 0 OrElse columnNumber > ExcelMaxColumnIndex Then Return False
        If Not Integer.TryParse(rowText, rowNumber) Then Return False
        Return rowNumber > 0 AndAlso rowNumber <= ExcelMaxRowIndex
    End Function

    ''' <summary>
    ''' Builds a relative A1 address from any two corners; (2, 1, 8, 40) gives "B1:H40", and a
    ''' single cell collapses to one reference such as "C5".
    ''' </summary>
    Private Shared Function BuildPrintAreaAddress(startCol As Integer,
                                                  startRow As Integer,
                                                  endCol As Integer,
                                                  endRow As Integer) As String
        If startCol <= 0 OrElse startRow <= 0 OrElse endCol <= 0 OrElse endRow <= 0 Then
            Return ""
        End If

        Dim firstCol As Integer = Math.Min(startCol, endCol)
        Dim lastCol As Integer = Math.Max(startCol, endCol)
        Dim firstRow As Integer = Math.Min(startRow, endRow)
        Dim lastRow As Integer = Math.Max(startRow, endRow)

        Dim startAddress As String = NumberToColumnLetters(firstCol) & firstRow.ToString()
        Dim endAddress As String = NumberToColumnLetters(lastCol) & lastRow.ToString()
        If startAddress.Length = 0 OrElse endAddress.Length = 0 Then Return ""
        If firstCol = lastCol AndAlso firstRow = lastRow Then Return startAddress
        Return startAddress & ":" & endAddress
    End Function

    ''' <summary>
    ''' Returns the sheet's override when present, otherwise the shared title rows, as decided by
    ''' the options object.
    ''' </summary>
    Private Shared Function GetEffectiveTitleRowsForSheet(options As StandardPrintSetupOptions, sheetName As String) As String
        If options Is Nothing Then Return ""
        Return options.GetEffectiveTitleRows(sheetName)
    End Function

    ''' <summary>
    ''' True when the options report a non-empty per-sheet title-row entry for this name.
    ''' </summary>
    Private Shared Function HasSheetTitleRowsOverride(options As StandardPrintSetupOptions, sheetName As String) As Boolean
        If options Is Nothing Then Return False
        Return options.GetOverrideTitleRows(sheetName).Length > 0
    End Function

    ''' <summary>
    ''' Bijective base-26: "AB" = 1 × 26 + 2 = 28 and "XFD" = 24 × 676 + 6 × 26 + 4 = 16384; any non
    ''' A–Z character gives 0.
    ''' </summary>
    Private Shared Function ColumnLettersToNumber(columnLetters As String) As Integer
        Dim letters As String = SafeTrim(columnLetters).ToUpperInvariant()
        If letters.Length = 0 Then Return 0

        Dim result As Integer = 0
        For Each ch As Char In letters
            If ch < "A"c OrElse ch > "Z"c Then Return 0
            result = result * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The inverse of ColumnLettersToNumber: for 28, (27 mod 26) = 1 gives "B", then (28 − 1 − 1) \
    ''' 26 = 1 gives "A", so the result is "AB".
    ''' </summary>
    Private Shared Function NumberToColumnLetters(columnNumber As Integer) As String
        If columnNumber <= 0 Then Return ""

        Dim value As Integer = columnNumber
        Dim letters As String = ""
        Do While value > 0
            Dim remainder As Integer = (value - 1) Mod 26
            letters = ChrW(AscW("A"c) + remainder) & letters
            value = (value - remainder - 1) \ 26
        Loop
        Return letters
    End Function

    ''' <summary>
    ''' Blank values are shown as the "none" placeholder in preview rows.
    ''' </summary>
    Private Shared Function GetDisplayText(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "（无）", value)
    End Function

    ''' <summary>
    ''' Display name of a preset, with the Normal label for Nothing.
    ''' </summary>
    Private Shared Function GetResolvedMarginDisplayText(marginPreset As StandardPrintMarginPreset) As String
        If marginPreset Is Nothing Then Return "常规"
        Return SafeTrim(marginPreset.DisplayName)
    End Function

    ''' <summary>
    ''' Any mode other than Wide or Narrow shows the Normal label.
    ''' </summary>
    Private Shared Function GetMarginModeDisplayText(mode As StandardPrintMarginMode) As String
        Select Case mode
            Case StandardPrintMarginMode.Wide
                Return "宽"
            Case StandardPrintMarginMode.Narrow
                Return "窄"
            Case Else
                Return "常规"
        End Select
    End Function

    ''' <summary>
    ''' Builds a fresh preset in points on each call, so callers may keep or change it freely.
    ''' Normal is 50.4 pt sides, 54 pt top/bottom and 21.6 pt header/footer. Wide is 72 pt with 36
    ''' pt header/footer, and Narrow is 18 pt with 21.6 pt header/footer. Unknown modes fall back to
    ''' Normal.
    ''' </summary>
    Private Shared Function GetMarginPreset(mode As StandardPrintMarginMode) As StandardPrintMarginPreset
        Select Case mode
            Case StandardPrintMarginMode.Wide
                Return New StandardPrintMarginPreset() With {
                    .Mode = StandardPrintMarginMode.Wide,
                    .DisplayName = "宽",
                    .LeftMargin = InchesToPoints(1.0),
                    .RightMargin = InchesToPoints(1.0),
                    .TopMargin = InchesToPoints(1.0),
                    .BottomMargin = InchesToPoints(1.0),
                    .HeaderMargin = InchesToPoints(0.5),
                    .FooterMargin = InchesToPoints(0.5)
                }
            Case StandardPrintMarginMode.Narrow
                Return New StandardPrintMarginPreset() With {
                    .Mode = StandardPrintMarginMode.Narrow,
                    .DisplayName = "窄",
                    .LeftMargin = InchesToPoints(0.25),
                    .RightMargin = InchesToPoints(0.25),
                    .TopMargin = InchesToPoints(0.25),
                    .BottomMargin = InchesToPoints(0.25),
                    .HeaderMargin = InchesToPoints(0.3),
                    .FooterMargin = InchesToPoints(0.3)
                }
            Case Else
                Return New StandardPrintMarginPreset() With {
                    .Mode = StandardPrintMarginMode.Normal,
                    .DisplayName = "常规",
                    .LeftMargin = InchesToPoints(0.7),
                    .RightMargin = InchesToPoints(0.7),
                    .TopMargin = InchesToPoints(0.75),
                    .BottomMargin = InchesToPoints(0.75),
                    .HeaderMargin = InchesToPoints(0.3),
                    .FooterMargin = InchesToPoints(0.3)
                }
        End Select
    End Function

    Private Shared Function InchesToPoints(inches As Double) As Double
        Return inches * PointsPerInch
    End Function

    ''' <summary>
    ''' Accepts "1", "1:3", "$1:$3", "=Sheet!$1:$3", "1-3", a full-width colon and the common dash
    ''' variants, and writes "$start:$end". Reversed rows are swapped, so "3：1" gives "$1:$3". Blank
    ''' input returns allowBlank with an empty result.
    ''' </summary>
    Private Shared Function NormalizePrintTitleRows(input As String, ByRef normalized As String, Optional allowBlank As Boolean = True) As Boolean
        normalized = ""
        Dim value As String = CleanInput(input)
        If value.Length = 0 Then Return allowBlank

        value = StripSheetPrefix(value)
        value = value.Replace("$", "").Trim()
        value = value.Replace("：", ":").Replace("－", "-").Replace("—", "-").Replace("–", "-")
        ' Dashes are read as a range only when no colon is present, so "1:3-4" fails to parse.
        If value.Contains("-") AndAlso Not value.Contains(":") Then
            value = value.Replace("-", ":")
        End If

        Dim parts() As String = value.Split(":"c)
        ' More than one separator, as in "1-2-3" → "1:2:3", is rejected.
        If parts.Length = 0 OrElse parts.Length > 2 Then Return False

        Dim startValue As Integer = 0
        If Not Integer.TryParse(parts(0).Trim(), startValue) Then Return False

        Dim endValue As Integer = 0
        If parts.Length = 1 Then
            endValue = startValue
        Else
            If Not Integer.TryParse(parts(1).Trim(), endValue) Then Return False
        End If

        ' Zero or negative rows are rejected; "-1" becomes ":1" and fails on its empty first part.
        If startValue <= 0 OrElse endValue <= 0 Then Return False
        If startValue > endValue Then
            Dim temp As Integer = startValue
            startValue = endValue
            endValue = temp
        End If

        normalized = "$" & startValue.ToString() & ":$" & endValue.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Keeps existing title-row text comparable: a parseable value is normalized, anything else is
    ''' kept trimmed as it is.
    ''' </summary>
    Private Shared Function NormalizeExistingRows(value As String) As String
        Dim normalized As String = ""
        If NormalizePrintTitleRows(value, normalized, True) Then
            Return normalized
        End If

        Return SafeTrim(value)
    End Function

    ''' <summary>
    ''' Normalizes an address for comparison: "=Sheet1!$a$1:$h$40" becomes "A1:H40". A leading "=",
    ''' any sheet prefix, dollar signs and spaces are removed and the result is upper-cased.
    ''' </summary>
    Private Shared Function NormalizePrintAreaAddress(value As String) As String
        Dim result As String = SafeTrim(value)
        If result.StartsWith("=") Then result = result.Substring(1).Trim()
        result = StripSheetPrefix(result)
        result = result.Replace("$", "").Replace(" ", "")
        Return result.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Trims the text and drops one leading "=", as formula-style input carries.
    ''' </summary>
    Private Shared Function CleanInput(value As String) As String
        Dim result As String = SafeTrim(value)
        If result.StartsWith("=") Then result = result.Substring(1).Trim()
        Return result
    End Function

    ''' <summary>
    ''' Keeps the text after the last "!", so "Sheet1!$1:$3" gives "$1:$3"; text ending in "!" is
    ''' kept whole.
    ''' </summary>
    Private Shared Function StripSheetPrefix(value As String) As String
        Dim result As String = SafeTrim(value)
        Dim index As Integer = result.LastIndexOf("!"c)
        If index >= 0 AndAlso index + 1 < result.Length Then
            result = result.Substring(index + 1)
        End If
        Return result.Trim()
    End Function

    ''' <summary>
    ''' Treats Nothing as "" so callers can trim and measure length without null checks.
    ''' </summary>
    Private Shared Function SafeTrim(value As String) As String
        Return If(value, "").Trim()
    End Function

    ''' <summary>
    ''' Trims names, drops blanks and keeps the first occurrence of each exact name in input order.
    ''' </summary>
    Private Shared Function NormalizeSheetNames(sheetNames As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        If sheetNames Is Nothing Then Return result

        For Each item In sheetNames
            Dim name As String = SafeTrim(item)
            If name.Length = 0 Then Continue For
            If Not result.Contains(name) Then
                result.Add(name)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' The same normalization as the apply loop, so failure counts match the number of sheets that
    ''' would have been processed.
    ''' </summary>
    Private Shared Function CountSheetNames(sheetNames As IEnumerable(Of String)) As Integer
        Return NormalizeSheetNames(sheetNames).Count
    End Function

    ''' <summary>
    ''' Margin set in points, as PageSetup margins take them; Mode ties the preset back to the enum
    ''' for GetCurrentMarginMode.
    ''' </summary>
    Private Class StandardPrintMarginPreset
        Public Property Mode As StandardPrintMarginMode
        Public Property DisplayName As String
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property TopMargin As Double
        Public Property BottomMargin As Double
        Public Property HeaderMargin As Double
        Public Property FooterMargin As Double
    End Class

    ''' <summary>
    ''' Everything applied to or compared against one sheet. Most fields are fixed by
    ''' TryResolveSettings, PageSummary is built there, and ExecuteApply sets ColumnWidthOptimized
    ''' after a successful column-width pass.
    ''' </summary>
    Private Class ResolvedStandardPrintSettings
        Public Property PrintArea As String
        Public Property PrintTitleRows As String
        Public Property Orientation As XlPageOrientation
        Public Property MarginPreset As StandardPrintMarginPreset
        Public Property FitToOnePageWide As Boolean
        Public Property FitPagesWide As Integer
        Public Property EstimatedScalePercent As Integer
        Public Property CenterHorizontally As Boolean
        Public Property CenterVertically As Boolean
        Public Property CenterFooter As String
        Public Property RightFooter As String
        Public Property PageSummary As String
        Public Property ColumnWidthOptimized As Boolean
        Public Property InvokeBeautifyColumnWidth As Boolean
        Public Property InvokeBeautifyRowHeight As Boolean
        Public Property BeautifyRowHeightDelta As Double
        Public Property BeautifyRowHeightStartRow As Integer
    End Class

    ''' <summary>
    ''' Per-column working state for TryOptimizeColumnsForPrint; the widths are in character units
    ''' and CurrentWidth is refreshed after each write.
    ''' </summary>
    Private Class PrintColumnProfile
        Public Property ColumnIndex As Integer
        Public Property Kind As PrintColumnKind
        Public Property HeaderText As String
        Public Property MinWidth As Double
        Public Property MaxWidth As Double
        Public Property CurrentWidth As Double
        Public Property IsHidden As Boolean
    End Class

    ''' <summary>
    ''' Orientation option for smart fitting; a lower penalty is preferred when readability ties.
    ''' </summary>
    Private Class OrientationCandidate
        Public Property Orientation As XlPageOrientation
        Public Property PreferencePenalty As Integer
    End Class

    ''' <summary>
    ''' Margin option for smart fitting, ranked by penalty in the same way as orientations.
    ''' </summary>
    Private Class MarginCandidate
        Public Property MarginPreset As StandardPrintMarginPreset
        Public Property PreferencePenalty As Integer
    End Class

    ''' <summary>
    ''' One scored orientation and margin combination; IsBetterSmartFitResult ranks these by
    ''' readability, then penalty, then scale.
    ''' </summary>
    Private Class SmartFitResult
        Public Property Orientation As XlPageOrientation
        Public Property MarginPreset As StandardPrintMarginPreset
        Public Property EstimatedScalePercent As Integer
        Public Property PreferencePenalty As Integer
    End Class
End Class
End Namespace
