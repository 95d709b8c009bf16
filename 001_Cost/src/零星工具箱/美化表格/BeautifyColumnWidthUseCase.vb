' Fits the columns of a worksheet table to the printable width of an A4 page so the table can
' print at 100% zoom. ExecuteForRange saves and switches off several application settings, writes
' the page setup and runs native column AutoFit. It then profiles each visible column: header rows
' are found by keyword scoring, and each column gets a role, from header keywords or sampled data,
' that sets its minimum width. FitToPrintableWidth scales all columns by one ratio toward the page
' budget. If the table still overflows and the caller's prompt agrees, fonts shrink a point at a
' time and the fit repeats.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.美化表格

    ''' <summary>
    ''' Stateless: every member is Shared and works only on the Excel objects passed in. Nothing
    ''' carries over between runs except what is written to the worksheet and its page setup.
    ''' </summary>
    Public NotInheritable Class BeautifyColumnWidthUseCase

        ''' <summary>
        ''' Semantic category of a column, chosen by ClassifyRole. ApplyRoleDefaults turns each role
        ''' into a minimum width, and that minimum is the floor that compression in
        ''' FitToPrintableWidth will not go below.
        ''' </summary>
        Private Enum ColumnSemanticRole
            HelperNarrow = 0
            NumericValue = 1
            Code = 2
            DefaultText = 3
            ProjectName = 4
            FeatureDescription = 5
        End Enum

        ''' <summary>
        ''' A4 sheet size in points (210 × 297 mm at 72 points per inch). In landscape the height
        ''' value becomes the usable page width.
        ''' </summary>
        Private Const A4WidthPoints As Double = 595.275590551181
        Private Const A4HeightPoints As Double = 841.889763779528
        Private Const PointsPerInch As Double = 72.0
        ''' <summary>
        ''' Slack on either side of the page budget. A range within ±2 points of the printable width
        ''' counts as fitting, and FitToPrintableWidth leaves such a range untouched.
        ''' </summary>
        Private Const WidthTolerancePoints As Double = 2.0
        ''' <summary>
        ''' Floor for font shrinking when the options give no positive MinimumReadableFontSize.
        ''' TryApplyFontSizeFallback also raises any value below 5 to 5.
        ''' </summary>
        Private Const DefaultMinimumReadableFontSize As Double = 8.0

        ''' <summary>
        ''' Private constructor, so the class is never instantiated and is used only through its
        ''' shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Seeds options from the sheet's current page setup, so a caller can start from the layout
        ''' the sheet already uses. Landscape maps to Landscape and any other orientation to
        ''' Portrait, while the margins map to the nearest built-in preset. A failed COM read leaves
        ''' the defaults of a new options object, and custom margins are never read here.
        ''' </summary>
        Public Shared Function CreateOptionsFromWorksheet(ws As Worksheet) As BeautifyColumnWidthOptions
            Dim options As New BeautifyColumnWidthOptions()
            If ws Is Nothing Then Return options

            Try
                Dim setup As PageSetup = ws.PageSetup
                Try
                    ' Only xlLandscape maps to Landscape. A failed read keeps the option's default
                    ' orientation but still lets the margin mode be resolved.
                    options.OrientationMode = If(setup.Orientation = XlPageOrientation.xlLandscape,
                                                 BeautifyColumnWidthOrientationMode.Landscape,
                                                 BeautifyColumnWidthOrientationMode.Portrait)
                Catch
                End Try

                options.MarginMode = ResolveMarginMode(setup)
            Catch
            End Try

            Return options
        End Function

        ''' <summary>
        ''' Entry point when no range is given. It checks the inputs, has the helper resolve a
        ''' target range from the application, and passes the helper's explanatory note on so that
        ''' the note appears among the result messages. Each failed check returns a result holding
        ''' one message, with IsSuccess never set.
        ''' </summary>
        Public Shared Function Execute(app As Excel.Application,
                                       options As BeautifyColumnWidthOptions,
                                       Optional progress As Action(Of String, Integer) = Nothing) As BeautifyColumnWidthResult
            Dim result As New BeautifyColumnWidthResult()

            If app Is Nothing Then
                result.Messages.Add("未能连接到 Excel。")
                Return result
            End If

            If options Is Nothing Then
                result.Messages.Add("未获取到自动列宽参数。")
                Return result
            End If

            Dim targetRange As Excel.Range = Nothing
            Dim resolutionNote As String = ""
            If Not BeautifyColumnWidthExcelHelper.TryResolveTargetRange(app, targetRange, resolutionNote) Then
                result.Messages.Add("请先选中要处理的表格区域，或把光标放在表格内任意单元格。")
                Return result
            End If

            Return ExecuteForRange(app, targetRange, options, resolutionNote, progress)
        End Function

        ''' <summary>
        ''' Performs the full run on a given range and fills the result in stages. Address,
        ''' orientation and margin labels come first, then the measured printable width, row and
        ''' column counts, final width, fit flag and suggestion. IsSuccess is set only when the
        ''' whole Try body finishes, and an exception becomes a failure message. The empty-profile
        ''' case returns early with IsSuccess still false, but the Finally block still restores the
        ''' application state.
        ''' </summary>
        Public Shared Function ExecuteForRange(app As Excel.Application,
                                               targetRange As Excel.Range,
                                               options As BeautifyColumnWidthOptions,
                                               Optional resolutionNote As String = "",
                                               Optional progress As Action(Of String, Integer) = Nothing) As BeautifyColumnWidthResult
            Dim result As New BeautifyColumnWidthResult()

            If app Is Nothing Then
                result.Messages.Add("未能连接到 Excel。")
                Return result
            End If

            If options Is Nothing Then
                result.Messages.Add("未获取到自动列宽参数。")
                Return result
            End If

            If targetRange Is Nothing Then
                result.Messages.Add("未识别到要处理的表格区域。")
                Return result
            End If

            Dim ws As Worksheet = Nothing
            Try
                ' A failed read here is treated the same as a missing worksheet.
                ws = targetRange.Worksheet
            Catch
            End Try

            If ws Is Nothing Then
                result.Messages.Add("未能获取当前工作表。")
                Return result
            End If

            result.TargetAddress = BeautifyColumnWidthExcelHelper.SafeRangeAddress(targetRange, False)
            result.OrientationText = GetOrientationText(options.OrientationMode)
            result.ResolutionNote = resolutionNote

            ' The preset decides both the margin label and a first width estimate from nominal A4
            ' sizes. That estimate is replaced once the page setup has been written and read back.
            Dim selectedPreset = GetMarginPreset(options)
            result.MarginText = If(selectedPreset Is Nothing, "常规", selectedPreset.DisplayName)
            result.PrintableWidthPoints = GetPrintablePageWidthPoints(options.OrientationMode, selectedPreset)

            ' Each saved setting starts with a default that is kept when reading it fails, so the
            ' Finally block always has a value to restore.
            Dim originalScreenUpdating As Boolean = True
            Dim originalEnableEvents As Boolean = True
            Dim originalDisplayAlerts As Boolean = True
            Dim originalCalculation As XlCalculation = XlCalculation.xlCalculationAutomatic
            Dim originalStatusBar As Object = Nothing
            Dim originalPrintCommunication As Boolean = True
            ' Set only when PrintCommunication could be read. It gates both turning
            ' PrintCommunication off and restoring it, and it is cleared after the early restore
            ' so the Finally block does not restore it a second time.
            Dim shouldRestorePrintCommunication As Boolean = False
            Dim originalWindowView As XlWindowView = XlWindowView.xlNormalView
            ' Stays Nothing when the window zoom could not be read, and the zoom is then not
            ' restored.
            Dim originalWindowZoom As Object = Nothing
            Dim activeWindow As Window = Nothing

            Try
                originalScreenUpdating = app.ScreenUpdating
            Catch
            End Try
            Try
                originalEnableEvents = app.EnableEvents
            Catch
            End Try
            Try
                originalDisplayAlerts = app.DisplayAlerts
            Catch
            End Try
            Try
                originalCalculation = app.Calculation
            Catch
            End Try
            Try
                originalStatusBar = app.StatusBar
            Catch
            End Try
            Try
                activeWindow = app.ActiveWindow
                If activeWindow IsNot Nothing Then
                    originalWindowView = activeWindow.View
                    originalWindowZoom = activeWindow.Zoom
                End If
            Catch
                activeWindow = Nothing
            End Try
            Try
                originalPrintCommunication = app.PrintCommunication
                shouldRestorePrintCommunication = True
            Catch
            End Try

            ' Each setting is switched off in its own Try, so one refused setting does not stop
            ' the others. Screen updating, events, alerts and automatic recalculation stay off
            ' while columns are resized many times.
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
                Try
                    app.Calculation = XlCalculation.xlCalculationManual
                Catch
                End Try
                ' With PrintCommunication off, Excel holds the many PageSetup writes made in
                ' ApplyPageLayout and applies them together.
                If shouldRestorePrintCommunication Then
                    Try
                        app.PrintCommunication = False
                    Catch
                    End Try
                End If

                NotifyProgress(progress, "正在应用页面版式并计算 PDF 页面宽度预算...", 8)
                ApplyPageLayout(ws, options, selectedPreset)
                ' Turning PrintCommunication back on before the page setup is read commits the
                ' held changes. The orientation and margins read next are therefore the ones just
                ' written.
                If shouldRestorePrintCommunication Then
                    Try
                        app.PrintCommunication = originalPrintCommunication
                    Catch
                    End Try
                    shouldRestorePrintCommunication = False
                End If
                ' Recomputed from the sheet's stored orientation and side margins. Example:
                ' portrait with normal margins gives 595.28 − 2 × 50.4 = 494.48 points.
                result.PrintableWidthPoints = GetActualPrintablePageWidthPoints(ws, options, selectedPreset)
                NotifyProgress(progress, "正在调用 Excel 原生自动调整列宽...", 16)
                ' AutoFit gives each column a content-based width first, and the later scaling
                ' keeps these proportions.
                ApplyNativeAutoFit(targetRange)

                NotifyProgress(progress, "正在分析列语义与内容长度...", 36)
                ' The detected header row count (1 or 2) is only a fallback for locating the
                ' header. Hidden columns are dropped here, so they are neither counted nor
                ' resized.
                Dim profiles = GetVisibleProfiles(BuildColumnProfiles(ws, targetRange, DetectHeaderRowCount(targetRange)))
                If profiles.Count = 0 Then
                    result.Messages.Add("目标区域中没有可调整的可见列。")
                    Return result
                End If

                result.ProcessedColumnCount = profiles.Count
                result.ProcessedRowCount = targetRange.Rows.Count

                NotifyProgress(progress, "正在按当前纸张方向适配列宽...", 68)
                ' A scale of 1.0 keeps each role's minimum width unchanged on this first pass.
                FitToPrintableWidth(ws, targetRange, profiles, result.PrintableWidthPoints, progress, 1.0)

                NotifyProgress(progress, "正在确认最终列宽...", 92)
                result.FinalRangeWidthPoints = BeautifyColumnWidthExcelHelper.GetRangeWidthPoints(targetRange)
                ' Example: with a 494.48-point budget the range fits up to 496.48 points. A width
                ' of 497 counts as too wide and triggers the font fallback.
                result.FittedWithinPage = result.FinalRangeWidthPoints <= result.PrintableWidthPoints + WidthTolerancePoints

                If Not result.FittedWithinPage Then
                    ' The caller is asked through options.FontSizeReductionPrompt before any font
                    ' is touched. This step may update FinalRangeWidthPoints and FittedWithinPage.
                    TryApplyFontSizeFallback(ws, targetRange, options, result, progress)
                End If

                ' The suggestion is judged against nominal A4 widths from the preset, not against
                ' the width read from the sheet. It is empty when the range fits.
                result.Suggestion = BuildSuggestion(options, selectedPreset, result.FinalRangeWidthPoints)

                result.Messages.Add("自动列宽完成。")
                result.Messages.Add("处理范围：" & result.TargetAddress)
                result.Messages.Add("PDF 宽度预算：" & result.OrientationText & "，页边距：" & result.MarginText)
                result.Messages.Add("处理行列：" & result.ProcessedRowCount.ToString() & " 行，" & result.ProcessedColumnCount.ToString() & " 列")
                result.Messages.Add("页面可打印宽度：" & result.PrintableWidthPoints.ToString("0.0") &
                                    " 磅；处理后区域宽度：" & result.FinalRangeWidthPoints.ToString("0.0") & " 磅")
                result.Messages.Add("本次以 Excel 原生自动调整列宽为基础，再按当前纸张方向的可打印宽度等比例适配列宽。")
                ' The note on what was modified depends on whether any font size was actually
                ' reduced.
                If result.FontSizeReduced Then
                    result.Messages.Add("因当前页面宽度不足，已按用户确认将处理范围字号逐次缩小 " &
                                        result.FontSizeReductionSteps.ToString() &
                                        " 磅后重新执行自动列宽；当前最小字号约 " &
                                        result.MinimumFontSizeAfterReduction.ToString("0.#") & "。")
                    result.Messages.Add("本次修改了列宽、处理范围字号、纸张方向、纸张大小、缩放和页边距，未修改内容、公式、换行、行高、合并单元格和打印区域。")
                Else
                    result.Messages.Add("本次只修改列宽、纸张方向、纸张大小、缩放和页边距，未修改内容、公式、格式、换行、行高、合并单元格和打印区域。")
                End If
                ' The resolution note is empty when ExecuteForRange is called directly with its
                ' default.
                If result.ResolutionNote.Length > 0 Then
                    result.Messages.Add(result.ResolutionNote)
                End If

                ' The fit flag tested here may already have been updated by the font fallback.
                If result.FittedWithinPage Then
                    result.Messages.Add("当前列宽已控制在 A4 页面可打印宽度内，保持 100% 打印。")
                Else
                    If result.UserDeclinedFontSizeReduction Then
                        result.Messages.Add("在当前方向与页边距下，已压缩到最小可读宽度附近；用户未选择缩小字号，因此仍无法完整落入单页 A4。")
                    Else
                        result.Messages.Add("在当前方向与页边距下，已压缩到最小可读宽度附近，但仍无法完整落入单页 A4。")
                    End If
                    If result.Suggestion.Length > 0 Then
                        result.Messages.Add("建议：" & result.Suggestion)
                    End If
                End If

                result.IsSuccess = True
                NotifyProgress(progress, "列宽美化完成。", 100)
            Catch ex As Exception
                result.Messages.Add("自动列宽失败：" & ex.Message)
            Finally
                ' The Finally block runs on every exit, including the early Return when no columns
                ' remain. PrintCommunication is restored here only if the early restore was never
                ' reached.
                If shouldRestorePrintCommunication Then
                    Try
                        app.PrintCommunication = originalPrintCommunication
                    Catch
                    End Try
                End If
                RestoreExcelWindowView(activeWindow, originalWindowView, originalWindowZoom)
                Try
                    app.ScreenUpdating = originalScreenUpdating
                Catch
                End Try
                Try
                    app.EnableEvents = originalEnableEvents
                Catch
                End Try
                Try
                    app.DisplayAlerts = originalDisplayAlerts
                Catch
                End Try
                Try
                    app.Calculation = originalCalculation
                Catch
                End Try
                Try
                    ' Writes back whatever status bar value was read before the run.
                    app.StatusBar = originalStatusBar
                Catch
                End Try
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Puts back the view and zoom captured before the run. It does nothing when no window was
        ''' captured and skips the zoom when it was never read. Each write has its own Try, so a
        ''' refused view does not block the zoom.
        ''' </summary>
        Private Shared Sub RestoreExcelWindowView(activeWindow As Window,
                                                  originalWindowView As XlWindowView,
                                                  originalWindowZoom As Object)
            If activeWindow Is Nothing Then
                Return
            End If

            Try
                activeWindow.View = originalWindowView
            Catch
            End Try

            If originalWindowZoom IsNot Nothing Then
                Try
                    activeWindow.Zoom = originalWindowZoom
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Six page margins in points, plus a label used in messages. GetMarginPreset builds it
        ''' from built-in inch values or from custom centimeter values.
        ''' </summary>
        Private Class MarginPreset
            Public Property DisplayName As String
            Public Property LeftMargin As Double
            Public Property RightMargin As Double
            Public Property TopMargin As Double
            Public Property BottomMargin As Double
            Public Property HeaderMargin As Double
            Public Property FooterMargin As Double
        End Class

        ''' <summary>
        ''' Picks the built-in preset nearest the sheet's current margins, measured by the sum of
        ''' absolute differences. Only a strictly smaller sum replaces the current best, so ties
        ''' keep the earlier candidate in the order Normal, Wide, Narrow. Example: margins of 18,
        ''' 18, 18, 18, 21.6 and 21.6 points give Narrow a difference of 0.
        ''' </summary>
        Private Shared Function ResolveMarginMode(setup As PageSetup) As BeautifyColumnWidthMarginMode
            If setup Is Nothing Then
                Return BeautifyColumnWidthMarginMode.Normal
            End If

            Dim normalDiff = GetMarginDifference(setup, BeautifyColumnWidthMarginMode.Normal)
            Dim wideDiff = GetMarginDifference(setup, BeautifyColumnWidthMarginMode.Wide)
            Dim narrowDiff = GetMarginDifference(setup, BeautifyColumnWidthMarginMode.Narrow)

            Dim bestMode = BeautifyColumnWidthMarginMode.Normal
            Dim bestDiff = normalDiff
            If wideDiff < bestDiff Then
                bestMode = BeautifyColumnWidthMarginMode.Wide
                bestDiff = wideDiff
            End If
            If narrowDiff < bestDiff Then
                bestMode = BeautifyColumnWidthMarginMode.Narrow
            End If

            Return bestMode
        End Function

        ''' <summary>
        ''' Sums the absolute differences of all six margins in points, and an unreadable margin
        ''' counts as 0. Double.MaxValue is returned when there is nothing to compare, so that mode
        ''' never wins.
        ''' </summary>
        Private Shared Function GetMarginDifference(setup As PageSetup,
                                                    mode As BeautifyColumnWidthMarginMode) As Double
            Dim preset = GetMarginPreset(mode)
            If setup Is Nothing OrElse preset Is Nothing Then
                Return Double.MaxValue
            End If

            Return Math.Abs(GetPageSetupMargin(Function() setup.LeftMargin) - preset.LeftMargin) +
                   Math.Abs(GetPageSetupMargin(Function() setup.RightMargin) - preset.RightMargin) +
                   Math.Abs(GetPageSetupMargin(Function() setup.TopMargin) - preset.TopMargin) +
                   Math.Abs(GetPageSetupMargin(Function() setup.BottomMargin) - preset.BottomMargin) +
                   Math.Abs(GetPageSetupMargin(Function() setup.HeaderMargin) - preset.HeaderMargin) +
                   Math.Abs(GetPageSetupMargin(Function() setup.FooterMargin) - preset.FooterMargin)
        End Function

        ''' <summary>
        ''' Reads a PageSetup value through the delegate, so a failing COM read or a non-numeric
        ''' value yields 0 instead of an exception.
        ''' </summary>
        Private Shared Function GetPageSetupMargin(getter As Func(Of Object)) As Double
            If getter Is Nothing Then Return 0.0

            Try
                Return Convert.ToDouble(getter.Invoke())
            Catch
                Return 0.0
            End Try
        End Function

        ''' <summary>
        ''' Columns.AutoFit on a range sizes each column to the contents of that range's own cells.
        ''' Errors are ignored, so the run continues with the existing widths.
        ''' </summary>
        Private Shared Sub ApplyNativeAutoFit(targetRange As Excel.Range)
            If targetRange Is Nothing Then
                Return
            End If

            Try
                targetRange.Columns.AutoFit()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Writes A4 paper, centering on both axes, 100% zoom with fit-to-pages off, the chosen
        ''' orientation and the preset margins. Because zoom is fixed and fit-to-pages is off, the
        ''' printed width depends only on the column widths this class sets. Each property is
        ''' written in its own Try, so one rejected value leaves the others applied.
        ''' </summary>
        Private Shared Sub ApplyPageLayout(ws As Worksheet,
                                           options As BeautifyColumnWidthOptions,
                                           preset As MarginPreset)
            If ws Is Nothing OrElse options Is Nothing Then
                Return
            End If

            Try
                Dim ps = ws.PageSetup
                If ps Is Nothing Then Return

                Try
                    ps.PaperSize = XlPaperSize.xlPaperA4
                Catch
                End Try
                Try
                    ps.CenterHorizontally = True
                Catch
                End Try
                Try
                    ps.CenterVertically = True
                Catch
                End Try
                Try
                    ps.Zoom = 100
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

                ' Any orientation mode other than Landscape is written as portrait.
                If options.OrientationMode = BeautifyColumnWidthOrientationMode.Landscape Then
                    Try
                        ps.Orientation = XlPageOrientation.xlLandscape
                    Catch
                    End Try
                Else
                    Try
                        ps.Orientation = XlPageOrientation.xlPortrait
                    Catch
                    End Try
                End If

                If preset IsNot Nothing Then
                    Try
                        ps.LeftMargin = preset.LeftMargin
                    Catch
                    End Try
                    Try
                        ps.RightMargin = preset.RightMargin
                    Catch
                    End Try
                    Try
                        ps.TopMargin = preset.TopMargin
                    Catch
                    End Try
                    Try
                        ps.BottomMargin = preset.BottomMargin
                    Catch
                    End Try
                    Try
                        ps.HeaderMargin = preset.HeaderMargin
                    Catch
                    End Try
                    Try
                        ps.FooterMargin = preset.FooterMargin
                    Catch
                    End Try
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Working record for one column: sampling statistics from ClassifyRole, role-based width
        ''' bounds and width readings. MinWidth and MaxWidth are compared directly with values from
        ''' GetColumnWidth and passed to SetColumnWidth, so they share those helper calls' units.
        ''' </summary>
        Private Class ColumnProfile
            Public Property ColumnIndex As Integer
            Public Property HeaderText As String
            Public Property Role As ColumnSemanticRole
            Public Property SampleCount As Integer
            Public Property AverageTextLength As Double
            Public Property MaxTextLength As Integer
            Public Property NumericRatio As Double
            Public Property AutoFitWidth As Double
            Public Property CurrentWidth As Double
            Public Property MinWidth As Double
            Public Property IdealWidth As Double
            Public Property MaxWidth As Double
            Public Property IsHidden As Boolean
        End Class

        ''' <summary>
        ''' Builds one profile per column of the range, with hidden columns included and flagged.
        ''' The header is located by keyword scoring, falling back to the range's first row, and
        ''' data rows begin right after the header. Widths are read after native AutoFit, so they
        ''' reflect content widths.
        ''' </summary>
        Private Shared Function BuildColumnProfiles(ws As Worksheet,
                                                    targetRange As Excel.Range,
                                                    headerRowCount As Integer) As List(Of ColumnProfile)
            Dim result As New List(Of ColumnProfile)()

            If ws Is Nothing OrElse targetRange Is Nothing Then
                Return result
            End If

            Dim startRow As Integer = targetRange.Row
            Dim endRow As Integer = targetRange.Row + targetRange.Rows.Count - 1
            Dim startCol As Integer = targetRange.Column
            Dim endCol As Integer = targetRange.Column + targetRange.Columns.Count - 1
            ' Returns 0 when no scanned row reaches the keyword score threshold, and the range's
            ' first row is then used.
            Dim headerStartRow As Integer = DetectTableHeaderStartRow(ws, startRow, endRow, startCol, endCol)
            If headerStartRow <= 0 Then
                headerStartRow = startRow
            End If
            Dim headerEndRow As Integer = ResolveTableHeaderEndRow(ws, headerStartRow, endRow, startCol, endCol, headerRowCount)
            ' Capped at the last row. For a single-row range the header and data are the same row,
            ' so that row is also sampled as data.
            Dim dataStartRow As Integer = Math.Min(endRow, headerEndRow + 1)

            For colIndex = startCol To endCol
                Dim profile As New ColumnProfile() With {
                    .ColumnIndex = colIndex,
                    .HeaderText = GetColumnHeaderText(ws, colIndex, headerStartRow, headerEndRow, endRow, startCol, endCol),
                    .IsHidden = BeautifyColumnWidthExcelHelper.IsColumnHidden(ws, colIndex)
                }

                ' ClassifyRole also writes the sampling statistics onto the profile. The role is
                ' set before the defaults, because the defaults depend on it.
                profile.Role = ClassifyRole(ws, profile.HeaderText, colIndex, dataStartRow, endRow, profile)
                ApplyRoleDefaults(profile)

                profile.AutoFitWidth = BeautifyColumnWidthExcelHelper.GetColumnWidth(ws, colIndex)
                ' A zero or negative width falls back to the role minimum, but never less than 8,
                ' so scaling has a nonzero base.
                If profile.AutoFitWidth <= 0 Then
                    profile.AutoFitWidth = Math.Max(profile.MinWidth, 8.0)
                End If

                profile.IdealWidth = profile.AutoFitWidth
                profile.CurrentWidth = profile.AutoFitWidth

                result.Add(profile)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Joins the distinct, non-empty texts of the header rows with single spaces, so a group
        ''' title over a column title gives one combined label. A vertically merged header read on
        ''' two rows counts once. When every header cell is empty, it takes the first non-empty cell
        ''' among up to three rows from the header start, and otherwise returns an empty string.
        ''' </summary>
        Private Shared Function GetColumnHeaderText(ws As Worksheet,
                                                    colIndex As Integer,
                                                    startRow As Integer,
                                                    headerEndRow As Integer,
                                                    endRow As Integer,
                                                    startCol As Integer,
                                                    endCol As Integer) As String
            If ws Is Nothing Then Return ""

            Dim parts As New List(Of String)()
            For rowIndex = startRow To Math.Max(startRow, headerEndRow)
                Dim text = GetHeaderCellText(ws, rowIndex, colIndex, startCol, endCol)
                If text.Length > 0 AndAlso Not ContainsText(parts, text) Then
                    parts.Add(text)
                End If
            Next
            If parts.Count > 0 Then Return String.Join(" ", parts)

            For rowIndex = startRow To Math.Min(endRow, startRow + 2)
                Dim text = GetHeaderCellText(ws, rowIndex, colIndex, startCol, endCol)
                If text.Length > 0 Then Return text
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Scans at most 13 rows from the top of the range and returns the row with the most
        ''' header-keyword hits, keeping the earliest row on ties. A row needs a score of at least 3
        ''' to count, otherwise 0 is returned. This lets a selection that includes title rows above
        ''' the header still find the header row.
        ''' </summary>
        Private Shared Function DetectTableHeaderStartRow(ws As Worksheet,
                                                          startRow As Integer,
                                                          endRow As Integer,
                                                          startCol As Integer,
                                                          endCol As Integer) As Integer
            If ws Is Nothing OrElse startRow <= 0 OrElse endRow < startRow OrElse startCol <= 0 OrElse endCol < startCol Then
                Return 0
            End If

            Dim maxScanRow = Math.Min(endRow, startRow + 12)
            Dim bestRow As Integer = 0
            Dim bestScore As Double = 0.0
            For rowIndex = startRow To maxScanRow
                Dim score = MeasureTableHeaderScore(ws, rowIndex, startCol, endCol)
                If score > bestScore Then
                    bestScore = score
                    bestRow = rowIndex
                End If
            Next

            Return If(bestScore >= 3.0, bestRow, 0)
        End Function

        ''' <summary>
        ''' Starts from the fallback depth (at least one row), then checks up to three rows below
        ''' the start. Each row with at least one keyword hit moves the end down to that row, and
        ''' the last such row wins even if a row between scores 0. Example: start row 3, fallback 1,
        ''' row 4 scores 0 and row 5 scores 1, so the header ends at row 5.
        ''' </summary>
        Private Shared Function ResolveTableHeaderEndRow(ws As Worksheet,
                                                         headerStartRow As Integer,
                                                         endRow As Integer,
                                                         startCol As Integer,
                                                         endCol As Integer,
                                                         fallbackHeaderRowCount As Integer) As Integer
            If ws Is Nothing OrElse headerStartRow <= 0 Then
                Return Math.Min(endRow, headerStartRow + Math.Max(1, fallbackHeaderRowCount) - 1)
            End If

            Dim headerEndRow = Math.Min(endRow, headerStartRow + Math.Max(1, fallbackHeaderRowCount) - 1)
            Dim scanEndRow = Math.Min(endRow, headerStartRow + 3)

            For rowIndex = headerStartRow + 1 To scanEndRow
                If MeasureTableHeaderScore(ws, rowIndex, startCol, endCol) >= 1.0 Then
                    headerEndRow = rowIndex
                End If
            Next

            Return Math.Max(headerStartRow, headerEndRow)
        End Function

        ''' <summary>
        ''' Counts the distinct non-empty cells, among the first 15 columns, whose text contains a
        ''' header keyword. Repeated texts count once, so a header merged across several columns
        ''' adds 1, not one per column.
        ''' </summary>
        Private Shared Function MeasureTableHeaderScore(ws As Worksheet,
                                                        rowIndex As Integer,
                                                        startCol As Integer,
                                                        endCol As Integer) As Double
            If ws Is Nothing OrElse rowIndex <= 0 OrElse startCol <= 0 OrElse endCol < startCol Then
                Return 0.0
            End If

            Dim score As Double = 0.0
            Dim maxCol = Math.Min(endCol, startCol + 14)
            Dim seen As New List(Of String)()

            For colIndex = startCol To maxCol
                Dim text = NormalizeText(GetHeaderCellText(ws, rowIndex, colIndex, startCol, endCol))
                If text.Length = 0 OrElse ContainsText(seen, text) Then Continue For
                seen.Add(text)

                ' Each distinct cell adds at most 1, however many keywords it contains.
                If ContainsAny(text, "序号", "项目编码", "清单编码", "项目名称", "清单名称",
                               "项目特征", "特征描述", "计量单位", "工程量", "综合单价", "合价", "金额") Then
                    score += 1.0
                End If
            Next

            Return score
        End Function

        ''' <summary>
        ''' For a merged cell, returns the text of the merge's top-left cell, so every column under
        ''' a merged header gets its label. Merges at least max(4, ceil(65% of the table width))
        ''' columns wide are treated as titles and return empty; for a 10-column table that limit is
        ''' 7. Any failure returns an empty string.
        ''' </summary>
        Private Shared Function GetHeaderCellText(ws As Worksheet,
                                                  rowIndex As Integer,
                                                  colIndex As Integer,
                                                  startCol As Integer,
                                                  endCol As Integer) As String
            If ws Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then Return ""

            Try
                Dim objCell As Object = ws.Cells(rowIndex, colIndex)
                Dim cell = TryCast(objCell, Excel.Range)
                If cell Is Nothing Then Return ""

                Dim candidate As Excel.Range = cell
                ' If the merge test fails, the cell's own text is read instead.
                Try
                    If Convert.ToBoolean(cell.MergeCells) Then
                        Dim mergeArea = cell.MergeArea
                        If mergeArea IsNot Nothing Then
                            Dim width = mergeArea.Columns.Count
                            Dim tableWidth = Math.Max(1, endCol - startCol + 1)
                            If width >= Math.Max(4, CInt(Math.Ceiling(tableWidth * 0.65))) Then
                                Return ""
                            End If
                            candidate = TryCast(mergeArea.Cells(1, 1), Excel.Range)
                        End If
                    End If
                Catch
                End Try

                Return BeautifyColumnWidthExcelHelper.GetCellText(candidate)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Case-insensitive membership test on normalized text. An empty or whitespace-only value
        ''' is never reported as present.
        ''' </summary>
        Private Shared Function ContainsText(items As IList(Of String),
                                             value As String) As Boolean
            If items Is Nothing Then Return False

            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return False

            For Each item In items
                If String.Equals(NormalizeText(item), text, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Samples up to 28 non-blank data cells and records on the profile the count, average and
        ''' maximum length, and the share of numeric-looking values. Header keyword groups are
        ''' tested first, in the fixed order description, name, code, helper, numeric, and the first
        ''' matching group decides. Data statistics decide only when no group matches.
        ''' </summary>
        Private Shared Function ClassifyRole(ws As Worksheet,
                                             headerText As String,
                                             colIndex As Integer,
                                             dataStartRow As Integer,
                                             endRow As Integer,
                                             ByRef profile As ColumnProfile) As ColumnSemanticRole
            Dim totalLength As Integer = 0
            Dim maxLength As Integer = 0
            Dim sampleCount As Integer = 0
            Dim numericCount As Integer = 0

            If ws IsNot Nothing AndAlso dataStartRow <= endRow Then
                For rowIndex = dataStartRow To endRow
                    ' Only non-blank cells count toward the limit of 28, so a sparse column may
                    ' scan every data row.
                    If sampleCount >= 28 Then Exit For

                    Dim text = GetDataCellText(ws, rowIndex, colIndex)
                    If String.IsNullOrWhiteSpace(text) Then Continue For

                    sampleCount += 1
                    totalLength += text.Length
                    maxLength = Math.Max(maxLength, text.Length)
                    If IsNumericLike(text) Then numericCount += 1
                Next
            End If

            profile.SampleCount = sampleCount
            profile.MaxTextLength = maxLength
            profile.AverageTextLength = If(sampleCount > 0, CDbl(totalLength) / CDbl(sampleCount), 0.0)
            profile.NumericRatio = If(sampleCount > 0, CDbl(numericCount) / CDbl(sampleCount), 0.0)

            Dim header = NormalizeText(headerText)
            ' Matching uses substrings, and description keywords come before name keywords, so a
            ' header containing both kinds is classed as a description column.
            If ContainsAny(header, "项目特征", "特征描述", "项目描述", "特征", "描述", "内容", "规格", "型号", "做法", "备注", "说明") Then
                Return ColumnSemanticRole.FeatureDescription
            End If
            If ContainsAny(header, "项目名称", "清单名称", "名称", "项目名", "子目") Then
                Return ColumnSemanticRole.ProjectName
            End If
            If ContainsAny(header, "项目编码", "清单编码", "编码", "编号", "定额编号", "编码号") Then
                Return ColumnSemanticRole.Code
            End If
            ' The one-character keyword in this group matches any header that contains that
            ' character.
            If ContainsAny(header, "序号", "序", "单位", "页码", "标记", "状态") Then
                Return ColumnSemanticRole.HelperNarrow
            End If
            If ContainsAny(header, "工程量", "数量", "单价", "合价", "金额", "费率", "系数", "税率", "人工费", "材料费", "机械费", "%") Then
                Return ColumnSemanticRole.NumericValue
            End If

            ' Example: 24 numeric values among 28 samples give 0.857, above 0.82, so the column is
            ' numeric even with an unrecognized header.
            If profile.NumericRatio >= 0.82 Then
                Return ColumnSemanticRole.NumericValue
            End If

            ' An average of 18 or more characters per sample marks long text. An average from 10
            ' up to under 18 marks a name-like column.
            If profile.SampleCount > 0 AndAlso profile.AverageTextLength >= 18.0 Then
                Return ColumnSemanticRole.FeatureDescription
            End If

            If profile.SampleCount > 0 AndAlso profile.AverageTextLength >= 10.0 Then
                Return ColumnSemanticRole.ProjectName
            End If

            ' A column with neither data nor header is treated as a narrow helper. One with a
            ' header but no data falls through to DefaultText.
            If profile.SampleCount = 0 AndAlso header.Length = 0 Then
                Return ColumnSemanticRole.HelperNarrow
            End If

            Return ColumnSemanticRole.DefaultText
        End Function

        ''' <summary>
        ''' Returns the cell's text, except that a cell inside a merge but not at its top-left
        ''' returns empty, so a merged value is sampled once rather than once per row. If the merge
        ''' check fails, the cell's own text is used.
        ''' </summary>
        Private Shared Function GetDataCellText(ws As Worksheet,
                                                rowIndex As Integer,
                                                colIndex As Integer) As String
            If ws Is Nothing OrElse rowIndex <= 0 OrElse colIndex <= 0 Then Return ""

            Try
                Dim cell = TryCast(ws.Cells(rowIndex, colIndex), Excel.Range)
                If cell Is Nothing Then Return ""

                Try
                    If Convert.ToBoolean(cell.MergeCells) Then
                        Dim mergeArea = cell.MergeArea
                        Dim topLeft = If(mergeArea Is Nothing, Nothing, TryCast(mergeArea.Cells(1, 1), Excel.Range))
                        If topLeft IsNot Nothing AndAlso (topLeft.Row <> rowIndex OrElse topLeft.Column <> colIndex) Then
                            Return ""
                        End If
                    End If
                Catch
                End Try

                Return BeautifyColumnWidthExcelHelper.GetCellText(cell)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Sets each role's floor for compression, and every role shares a ceiling of 255.
        ''' Longer-text roles get higher floors, so they keep more room when the table is squeezed.
        ''' </summary>
        Private Shared Sub ApplyRoleDefaults(profile As ColumnProfile)
            If profile Is Nothing Then Return

            Select Case profile.Role
                Case ColumnSemanticRole.FeatureDescription
                    profile.MinWidth = 9.5
                    profile.MaxWidth = 255.0
                Case ColumnSemanticRole.ProjectName
                    profile.MinWidth = 7.2
                    profile.MaxWidth = 255.0
                Case ColumnSemanticRole.Code
                    profile.MinWidth = 5.8
                    profile.MaxWidth = 255.0
                Case ColumnSemanticRole.NumericValue
                    profile.MinWidth = 4.2
                    profile.MaxWidth = 255.0
                Case ColumnSemanticRole.HelperNarrow
                    profile.MinWidth = 2.2
                    profile.MaxWidth = 255.0
                Case Else
                    profile.MinWidth = 5.8
                    profile.MaxWidth = 255.0
            End Select
        End Sub

        ''' <summary>
        ''' Scales every visible column by one ratio, printable width over current range width,
        ''' clamped to each profile's MinWidth and MaxWidth, so the AutoFit proportions are kept. It
        ''' acts only when the range is more than 2 points off the budget, so it widens narrow
        ''' tables as well as shrinking wide ones. One correction pass follows if clamping left the
        ''' range too wide, and any overflow after that is left for the caller to detect.
        ''' </summary>
        Private Shared Sub FitToPrintableWidth(ws As Worksheet,
                                               targetRange As Excel.Range,
                                               profiles As IList(Of ColumnProfile),
                                               printableWidthPoints As Double,
                                               progress As Action(Of String, Integer),
                                               Optional minimumWidthScale As Double = 1.0)
            If ws Is Nothing OrElse targetRange Is Nothing OrElse profiles Is Nothing Then Return
            If printableWidthPoints <= 0 Then Return

            ' minimumWidthScale is clamped to the range 0.35 to 1 and lowers every MinWidth.
            ' Callers rebuild the profiles before each call, so the reduction does not compound.
            minimumWidthScale = Math.Max(0.35, Math.Min(1.0, minimumWidthScale))

            Dim currentTotalWidth = BeautifyColumnWidthExcelHelper.GetRangeWidthPoints(targetRange)
            If currentTotalWidth <= 0 Then Return

            Dim baseTotalWidth As Double = 0.0
            Dim visibleProfiles As New List(Of ColumnProfile)()
            For Each profile In profiles
                If profile Is Nothing OrElse profile.IsHidden Then Continue For

                ' Widths are read again from the sheet rather than taken from the profile, since
                ' AutoFit or an earlier font step may have changed them.
                profile.CurrentWidth = BeautifyColumnWidthExcelHelper.GetColumnWidth(ws, profile.ColumnIndex)
                If profile.CurrentWidth <= 0 Then Continue For

                ' The scaled floor is kept at 0.1 or above.
                profile.MinWidth = Math.Max(0.1, profile.MinWidth * minimumWidthScale)
                baseTotalWidth += profile.CurrentWidth
                visibleProfiles.Add(profile)
            Next

            ' Nothing is scaled if no visible column has a positive width.
            If visibleProfiles.Count = 0 OrElse baseTotalWidth <= 0 Then Return

            ' Example: a 600-point range against 494.48 gives a ratio of 0.824, so a column of 20
            ' becomes 16.48 unless its MinWidth is higher. The 0.05 floor stops a very wide range
            ' from being scaled to almost nothing.
            Dim ratio = Math.Max(0.05, printableWidthPoints / currentTotalWidth)
            Dim needsExpansion = currentTotalWidth < (printableWidthPoints - WidthTolerancePoints)
            Dim needsCompression = currentTotalWidth > (printableWidthPoints + WidthTolerancePoints)

            If needsExpansion OrElse needsCompression Then
                NotifyProgress(progress, If(needsExpansion, "正在按页面剩余宽度等比例放大列宽...", "正在按页面宽度等比例压缩列宽..."), 72)

                For Each profile In visibleProfiles
                    Dim scaledWidth = profile.CurrentWidth * ratio
                    Dim adjustedWidth = Math.Max(profile.MinWidth, Math.Min(profile.MaxWidth, scaledWidth))
                    BeautifyColumnWidthExcelHelper.SetColumnWidth(ws, profile.ColumnIndex, adjustedWidth)
                    ' The width is read back after writing because the stored width can differ
                    ' from the requested one. The correction pass then works from the stored
                    ' value.
                    profile.CurrentWidth = BeautifyColumnWidthExcelHelper.GetColumnWidth(ws, profile.ColumnIndex)
                Next

                currentTotalWidth = BeautifyColumnWidthExcelHelper.GetRangeWidthPoints(targetRange)

                ' Clamping to MinWidth can leave the range over budget. This pass shrinks each
                ' column by the remaining ratio minus an extra 0.002, but never below MinWidth, or
                ' below the current width when that is already smaller. Only columns that would
                ' shrink by more than 0.01 are written. Example: 510 points against 494.48 gives
                ' 0.9696 − 0.002 = 0.9676.
                If currentTotalWidth > printableWidthPoints + WidthTolerancePoints Then
                    Dim correctionRatio = Math.Max(0.0, Math.Min(1.0, printableWidthPoints / currentTotalWidth - 0.002))
                    Dim corrected As Boolean = False
                    For Each profile In visibleProfiles
                        Dim correctedWidth = Math.Max(Math.Min(profile.CurrentWidth, profile.MinWidth),
                                                      profile.CurrentWidth * correctionRatio)
                        If correctedWidth < (profile.CurrentWidth - 0.01) Then
                            BeautifyColumnWidthExcelHelper.SetColumnWidth(ws, profile.ColumnIndex, correctedWidth)
                            profile.CurrentWidth = BeautifyColumnWidthExcelHelper.GetColumnWidth(ws, profile.ColumnIndex)
                            corrected = True
                        End If
                    Next
                    ' Pulse is called only when some column was changed, and any exception from it
                    ' is ignored.
                    If corrected Then
                        NotifyProgress(progress, "正在做最后宽度校准...", 84)
                        Try
                            AddInExecutionGuard.Pulse()
                        Catch
                        End Try
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs only when the range still overflows, its smallest font is above the readable
        ''' minimum and a prompt delegate is set. Declining the prompt, or a prompt that throws,
        ''' marks the result as declined. After approval, each loop pass lowers fonts by one point,
        ''' reruns AutoFit, rebuilds the profiles and refits, until the range fits or no font can go
        ''' lower.
        ''' </summary>
        Private Shared Sub TryApplyFontSizeFallback(ws As Worksheet,
                                                    targetRange As Excel.Range,
                                                    options As BeautifyColumnWidthOptions,
                                                    result As BeautifyColumnWidthResult,
                                                    progress As Action(Of String, Integer))
            If ws Is Nothing OrElse targetRange Is Nothing OrElse options Is Nothing OrElse result Is Nothing Then Return
            If result.FittedWithinPage Then Return

            ' Example: an option value of 0 gives the default 8, and a value of 4 is raised to 5.
            Dim minimumFont = If(options.MinimumReadableFontSize > 0, options.MinimumReadableFontSize, DefaultMinimumReadableFontSize)
            minimumFont = Math.Max(5.0, minimumFont)
            Dim currentFont = GetMinimumFontSize(targetRange)
            ' There is nothing to shrink when no font size is readable or the smallest font is
            ' already within 0.01 of the floor.
            If currentFont <= 0 OrElse currentFont <= minimumFont + 0.01 Then Return
            If options.FontSizeReductionPrompt Is Nothing Then Return

            Dim promptContext As New BeautifyColumnWidthFontReductionPromptContext() With {
                .TargetAddress = result.TargetAddress,
                .OrientationText = result.OrientationText,
                .MarginText = result.MarginText,
                .PrintableWidthPoints = result.PrintableWidthPoints,
                .FinalRangeWidthPoints = result.FinalRangeWidthPoints,
                .CurrentMinimumFontSize = currentFont,
                .MinimumReadableFontSize = minimumFont
            }

            Dim approved As Boolean = False
            Try
                approved = options.FontSizeReductionPrompt.Invoke(promptContext)
            Catch
                approved = False
            End Try

            If Not approved Then
                result.UserDeclinedFontSizeReduction = True
                Return
            End If

            Dim originalFont = currentFont
            Dim reductionSteps As Integer = 0
            ' Each pass either lowers some font by up to one point or exits, and fonts never go
            ' below minimumFont, so the loop ends. FinalRangeWidthPoints and FittedWithinPage are
            ' refreshed on every pass, and the loop condition reads them.
            Do While result.FinalRangeWidthPoints > result.PrintableWidthPoints + WidthTolerancePoints
                currentFont = GetMinimumFontSize(targetRange)
                ' The smallest font in the range is used, so in a mixed range the loop stops once
                ' any cell reaches the floor, even if other cells are larger.
                If currentFont <= minimumFont + 0.01 Then Exit Do

                NotifyProgress(progress, "页面仍偏宽，正在将处理范围字号缩小 1 磅并重新执行自动列宽...", 94)
                If Not ReduceRangeFontSizeByOnePoint(targetRange, minimumFont) Then Exit Do

                reductionSteps += 1
                ApplyNativeAutoFit(targetRange)

                ' Profiles are rebuilt from scratch, so role defaults reset and widths come from
                ' the new AutoFit.
                Dim profiles = GetVisibleProfiles(BuildColumnProfiles(ws, targetRange, DetectHeaderRowCount(targetRange)))
                If profiles.Count = 0 Then Exit Do

                ' Column floors shrink with the font, by the ratio of the current smallest font to
                ' the font before the first step, clamped to the range 0.35 to 1. Example: a font
                ' going from 11 down to 9 gives 0.818, so a FeatureDescription floor of 9.5
                ' becomes about 7.77.
                Dim currentFontAfterFit = GetMinimumFontSize(targetRange)
                Dim ratio As Double = 1.0
                If originalFont > 0 AndAlso currentFontAfterFit > 0 Then
                    ratio = Math.Max(0.35, Math.Min(1.0, currentFontAfterFit / originalFont))
                End If

                FitToPrintableWidth(ws, targetRange, profiles, result.PrintableWidthPoints, progress, ratio)
                result.FinalRangeWidthPoints = BeautifyColumnWidthExcelHelper.GetRangeWidthPoints(targetRange)
                result.FittedWithinPage = result.FinalRangeWidthPoints <= result.PrintableWidthPoints + WidthTolerancePoints

                Try
                    AddInExecutionGuard.Pulse()
                Catch
                End Try
            Loop

            ' The step count is the number of loop passes that lowered a font. The final size is
            ' measured again, so the messages report what the range now holds.
            If reductionSteps > 0 Then
                result.FontSizeReduced = True
                result.FontSizeReductionSteps = reductionSteps
                result.MinimumFontSizeAfterReduction = GetMinimumFontSize(targetRange)
            End If
        End Sub

        ''' <summary>
        ''' Uses the range-wide Font.Size when it reads as a positive number. Otherwise, as when
        ''' cells differ, it walks every cell and keeps the smallest positive size. It returns 0
        ''' when nothing readable is found, which callers treat as having no font to work with.
        ''' </summary>
        Private Shared Function GetMinimumFontSize(targetRange As Excel.Range) As Double
            If targetRange Is Nothing Then Return 0

            Dim currentFont = GetFontSizeValue(Function() targetRange.Font.Size)
            If currentFont > 0 Then
                Return currentFont
            End If

            Dim minimumFont As Double = Double.MaxValue
            Try
                For Each item As Excel.Range In targetRange.Cells
                    Dim size = GetFontSizeValue(Function() item.Font.Size)
                    If size > 0 Then
                        minimumFont = Math.Min(minimumFont, size)
                    End If
                Next
            Catch
            End Try

            If minimumFont = Double.MaxValue Then Return 0
            Return minimumFont
        End Function

        ''' <summary>
        ''' With one shared size, sets the whole range one point smaller but not below the minimum,
        ''' and returns False when it is already at the minimum or the write fails. With mixed
        ''' sizes, lowers each cell above the minimum by one point, so smaller cells keep their
        ''' size, and returns True if any cell changed. Example: size 8.5 with a minimum of 8
        ''' becomes 8, not 7.5.
        ''' </summary>
        Private Shared Function ReduceRangeFontSizeByOnePoint(targetRange As Excel.Range,
                                                              minimumReadableFontSize As Double) As Boolean
            If targetRange Is Nothing Then Return False

            Dim currentFont = GetFontSizeValue(Function() targetRange.Font.Size)
            If currentFont > 0 Then
                If currentFont <= minimumReadableFontSize + 0.01 Then
                    Return False
                End If

                Try
                    targetRange.Font.Size = Math.Max(minimumReadableFontSize, currentFont - 1.0)
                    Return True
                Catch
                    Return False
                End Try
            End If

            Dim reduced As Boolean = False
            Try
                For Each item As Excel.Range In targetRange.Cells
                    Dim size = GetFontSizeValue(Function() item.Font.Size)
                    If size <= minimumReadableFontSize + 0.01 Then Continue For

                    Try
                        item.Font.Size = Math.Max(minimumReadableFontSize, size - 1.0)
                        reduced = True
                    Catch
                    End Try
                Next
            Catch
            End Try

            Return reduced
        End Function

        ''' <summary>
        ''' Nothing, an unconvertible value or a failing read all yield 0, which callers read as
        ''' having no usable size.
        ''' </summary>
        Private Shared Function GetFontSizeValue(getter As Func(Of Object)) As Double
            If getter Is Nothing Then Return 0.0

            Try
                Dim rawValue = getter.Invoke()
                If rawValue Is Nothing Then Return 0.0
                Return Convert.ToDouble(rawValue)
            Catch
                Return 0.0
            End Try
        End Function

        ''' <summary>
        ''' Returns 2 when both the first and second rows of the range score at least 0.45 on
        ''' MeasureHeaderLikelihood, and 1 otherwise. Single-row ranges and unreadable worksheets
        ''' also give 1. The count serves only as the fallback header depth in
        ''' ResolveTableHeaderEndRow.
        ''' </summary>
        Private Shared Function DetectHeaderRowCount(targetRange As Excel.Range) As Integer
            If targetRange Is Nothing Then Return 1
            If targetRange.Rows.Count <= 1 Then Return 1

            Dim ws As Worksheet = Nothing
            Try
                ws = targetRange.Worksheet
            Catch
            End Try
            If ws Is Nothing Then Return 1

            Dim firstRowScore = MeasureHeaderLikelihood(ws, targetRange.Row, targetRange.Column, targetRange.Columns.Count)
            Dim secondRowScore = MeasureHeaderLikelihood(ws, targetRange.Row + 1, targetRange.Column, targetRange.Columns.Count)
            If firstRowScore >= 0.45 AndAlso secondRowScore >= 0.45 Then
                Return Math.Min(2, targetRange.Rows.Count)
            End If

            Return 1
        End Function

        ''' <summary>
        ''' Looks at up to the first 12 columns and weighs the share of non-empty cells (0.35),
        ''' non-numeric cells (0.4) and cells containing a hint word (0.25). Example: 10 cells, 8
        ''' filled, 8 non-numeric and 2 with hints give 0.28 + 0.32 + 0.05 = 0.65. A fully filled
        ''' text row scores 0.75 without any hint, so text-heavy data rows can also pass 0.45.
        ''' </summary>
        Private Shared Function MeasureHeaderLikelihood(ws As Worksheet,
                                                        rowIndex As Integer,
                                                        startCol As Integer,
                                                        columnCount As Integer) As Double
            If ws Is Nothing OrElse rowIndex <= 0 OrElse startCol <= 0 OrElse columnCount <= 0 Then Return 0.0

            Dim totalCells As Integer = 0
            Dim nonEmptyCells As Integer = 0
            Dim textCells As Integer = 0
            Dim headerHintCells As Integer = 0

            For i = 0 To Math.Min(columnCount, 12) - 1
                totalCells += 1
                Dim text = BeautifyColumnWidthExcelHelper.GetCellText(ws, rowIndex, startCol + i)
                If text.Length = 0 Then Continue For
                nonEmptyCells += 1
                If Not IsNumericLike(text) Then textCells += 1
                If ContainsAny(NormalizeText(text), "名称", "特征", "描述", "编码", "编号", "项目", "工程量", "单价", "合价", "单位", "序号") Then
                    headerHintCells += 1
                End If
            Next

            If totalCells = 0 Then Return 0.0
            Return (nonEmptyCells / totalCells) * 0.35 +
                   (textCells / totalCells) * 0.4 +
                   (headerHintCells / totalCells) * 0.25
        End Function

        ''' <summary>
        ''' Proposes the smallest layout change that would hold the final width, judged with nominal
        ''' A4 widths from the preset. It tries the other orientation first, then narrow margins in
        ''' the current orientation (skipped when Narrow is already the mode), then general advice.
        ''' Example with normal margins: 600 points in portrait fits the 741.09-point landscape
        ''' width, so landscape is suggested. 780 points in landscape fits neither but does fit the
        ''' 805.89-point narrow width.
        ''' </summary>
        Private Shared Function BuildSuggestion(options As BeautifyColumnWidthOptions,
                                                preset As MarginPreset,
                                                finalRangeWidthPoints As Double) As String
            If finalRangeWidthPoints <= 0 Then Return ""

            Dim printableWidth = GetPrintablePageWidthPoints(options.OrientationMode, preset)
            If finalRangeWidthPoints <= printableWidth + WidthTolerancePoints Then
                Return ""
            End If

            Dim alternativeMode = If(options.OrientationMode = BeautifyColumnWidthOrientationMode.Portrait,
                                     BeautifyColumnWidthOrientationMode.Landscape,
                                     BeautifyColumnWidthOrientationMode.Portrait)
            Dim alternativePrintableWidth = GetPrintablePageWidthPoints(alternativeMode, preset)

            If finalRangeWidthPoints <= alternativePrintableWidth + WidthTolerancePoints Then
                Return "改为 " & GetOrientationText(alternativeMode) & " 即可更稳妥地保持 100% 打印。"
            End If

            If options.MarginMode <> BeautifyColumnWidthMarginMode.Narrow Then
                Dim narrowPreset = GetMarginPreset(BeautifyColumnWidthMarginMode.Narrow)
                Dim narrowPrintableWidth = GetPrintablePageWidthPoints(options.OrientationMode, narrowPreset)
                If finalRangeWidthPoints <= narrowPrintableWidth + WidthTolerancePoints Then
                    Return "保持当前方向不变，改用窄页边距后更容易完整落入 A4 单页。"
                End If
            End If

            If options.OrientationMode = BeautifyColumnWidthOrientationMode.Portrait Then
                Return "当前范围偏宽，建议优先尝试横向或缩小处理范围。"
            End If

            Return "当前范围偏宽，建议缩小处理范围，或进一步精简长文本列内容。"
        End Function

        ''' <summary>
        ''' Drops null and hidden profiles. The resulting count is what ExecuteForRange reports as
        ''' processed columns.
        ''' </summary>
        Private Shared Function GetVisibleProfiles(profiles As IList(Of ColumnProfile)) As List(Of ColumnProfile)
            Dim result As New List(Of ColumnProfile)()
            If profiles Is Nothing Then Return result

            For Each profile In profiles
                If profile Is Nothing OrElse profile.IsHidden Then Continue For
                result.Add(profile)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Percent values are fixed by the callers. An exception from the callback is not caught
        ''' here and reaches the caller.
        ''' </summary>
        Private Shared Sub NotifyProgress(progress As Action(Of String, Integer),
                                          statusText As String,
                                          percent As Integer)
            If progress Is Nothing Then Return
            progress.Invoke(statusText, percent)
        End Sub

        ''' <summary>
        ''' Converts a possibly null string to a form for comparison. It trims the ends, removes
        ''' ASCII spaces, tabs, CR and LF anywhere in the text, and lowercases with invariant rules.
        ''' Other characters, such as full-width spaces inside the text, are kept.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, "").
                Trim().
                Replace(" ", "").
                Replace(vbTab, "").
                Replace(vbCr, "").
                Replace(vbLf, "").
                ToLowerInvariant()
        End Function

        ''' <summary>
        ''' True when the normalized source contains any normalized, non-empty keyword as a
        ''' substring. An empty source or missing keywords give False.
        ''' </summary>
        Private Shared Function ContainsAny(source As String, ParamArray keywords As String()) As Boolean
            Dim text = NormalizeText(source)
            If text.Length = 0 OrElse keywords Is Nothing Then Return False

            For Each keyword In keywords
                Dim kw = NormalizeText(keyword)
                If kw.Length <> 0 AndAlso text.Contains(kw) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Removes ASCII and full-width commas and percent signs, then parses with Double.TryParse
        ''' under the current culture. Example: "1,234.5%" becomes "1234.5" and counts as numeric.
        ''' </summary>
        Private Shared Function IsNumericLike(value As String) As Boolean
            Dim text = (If(value Is Nothing, "", value)).Trim()
            If text.Length = 0 Then Return False

            text = text.Replace(",", "").Replace("，", "").Replace("%", "").Replace("％", "")
            Dim numberValue As Double = 0
            Return Double.TryParse(text, numberValue)
        End Function

        ''' <summary>
        ''' Length after trimming, with Nothing counted as 0.
        ''' </summary>
        Private Shared Function SafeLength(value As String) As Integer
            Return (If(value Is Nothing, "", value)).Trim().Length
        End Function

        ''' <summary>
        ''' Any mode other than Landscape is labeled portrait, matching how ApplyPageLayout writes
        ''' the orientation.
        ''' </summary>
        Private Shared Function GetOrientationText(mode As BeautifyColumnWidthOrientationMode) As String
            Return If(mode = BeautifyColumnWidthOrientationMode.Landscape, "A4 横向", "A4 纵向")
        End Function

        ''' <summary>
        ''' Nominal printable width: the A4 width, or the A4 height in landscape, minus the left and
        ''' right margins, never below 0. Example: normal margins of 0.7 inch give 595.28 − 100.8 =
        ''' 494.48 points in portrait and 741.09 in landscape.
        ''' </summary>
        Private Shared Function GetPrintablePageWidthPoints(mode As BeautifyColumnWidthOrientationMode,
                                                            preset As MarginPreset) As Double
            Dim pageWidth = If(mode = BeautifyColumnWidthOrientationMode.Landscape, A4HeightPoints, A4WidthPoints)
            Dim leftMargin = If(preset Is Nothing, 0.0, preset.LeftMargin)
            Dim rightMargin = If(preset Is Nothing, 0.0, preset.RightMargin)
            Return Math.Max(0.0, pageWidth - leftMargin - rightMargin)
        End Function

        ''' <summary>
        ''' Uses the orientation and side margins stored on the sheet, with A4 dimensions because
        ''' ApplyPageLayout has set that paper size. It falls back to the nominal figure when the
        ''' sheet or its setup can't be read, or when the result is not positive.
        ''' </summary>
        Private Shared Function GetActualPrintablePageWidthPoints(ws As Worksheet,
                                                                 options As BeautifyColumnWidthOptions,
                                                                 fallbackMarginPreset As MarginPreset) As Double
            If ws Is Nothing Then
                Return GetPrintablePageWidthPoints(options.OrientationMode, fallbackMarginPreset)
            End If

            Try
                Dim ps = ws.PageSetup
                If ps IsNot Nothing Then
                    ' The page width follows the sheet's stored orientation, not the requested
                    ' one.
                    Dim pageWidth = If(ps.Orientation = XlPageOrientation.xlLandscape, A4HeightPoints, A4WidthPoints)
                    Dim leftMargin = GetPageSetupMargin(Function() ps.LeftMargin)
                    Dim rightMargin = GetPageSetupMargin(Function() ps.RightMargin)
                    Dim printableWidth = pageWidth - leftMargin - rightMargin
                    If printableWidth > 0 Then
                        Return printableWidth
                    End If
                End If
            Catch
            End Try

            Return GetPrintablePageWidthPoints(options.OrientationMode, fallbackMarginPreset)
        End Function

        ''' <summary>
        ''' Built-in margin sets given in inches and converted at 72 points per inch. Any mode other
        ''' than Wide or Narrow gets the normal set, so this function never returns Nothing.
        ''' </summary>
        Private Shared Function GetMarginPreset(mode As BeautifyColumnWidthMarginMode) As MarginPreset
            Select Case mode
                Case BeautifyColumnWidthMarginMode.Wide
                    Return New MarginPreset() With {
                        .DisplayName = "宽（上下左右 2.54 cm，页眉/页脚 1.27 cm）",
                        .LeftMargin = InchesToPoints(1.0),
                        .RightMargin = InchesToPoints(1.0),
                        .TopMargin = InchesToPoints(1.0),
                        .BottomMargin = InchesToPoints(1.0),
                        .HeaderMargin = InchesToPoints(0.5),
                        .FooterMargin = InchesToPoints(0.5)
                    }
                Case BeautifyColumnWidthMarginMode.Narrow
                    Return New MarginPreset() With {
                        .DisplayName = "窄（上下左右 0.64 cm，页眉/页脚 0.76 cm）",
                        .LeftMargin = InchesToPoints(0.25),
                        .RightMargin = InchesToPoints(0.25),
                        .TopMargin = InchesToPoints(0.25),
                        .BottomMargin = InchesToPoints(0.25),
                        .HeaderMargin = InchesToPoints(0.3),
                        .FooterMargin = InchesToPoints(0.3)
                    }
                Case Else
                    Return New MarginPreset() With {
                        .DisplayName = "常规（左右 1.78 cm，上下 1.91 cm，页眉/页脚 0.76 cm）",
                        .LeftMargin = InchesToPoints(0.7),
                        .RightMargin = InchesToPoints(0.7),
                        .TopMargin = InchesToPoints(0.75),
                        .BottomMargin = InchesToPoints(0.75),
                        .HeaderMargin = InchesToPoints(0.3),
                        .FooterMargin = InchesToPoints(0.3)
                    }
            End Select
        End Function

        ''' <summary>
        ''' Null options give the normal preset, and without custom margins the mode decides. Custom
        ''' margins are converted from centimeters and labeled with up to two decimals each.
        ''' </summary>
        Private Shared Function GetMarginPreset(options As BeautifyColumnWidthOptions) As MarginPreset
            If options Is Nothing Then
                Return GetMarginPreset(BeautifyColumnWidthMarginMode.Normal)
            End If

            If Not options.UseCustomMargins Then
                Return GetMarginPreset(options.MarginMode)
            End If

            Return New MarginPreset() With {
                .DisplayName = "自定义（左 " & options.LeftMarginCm.ToString("0.##") &
                               " cm，右 " & options.RightMarginCm.ToString("0.##") &
                               " cm，上 " & options.TopMarginCm.ToString("0.##") &
                               " cm，下 " & options.BottomMarginCm.ToString("0.##") &
                               " cm，页眉 " & options.HeaderMarginCm.ToString("0.##") &
                               " cm，页脚 " & options.FooterMarginCm.ToString("0.##") & " cm）",
                .LeftMargin = CentimetersToPoints(options.LeftMarginCm),
                .RightMargin = CentimetersToPoints(options.RightMarginCm),
                .TopMargin = CentimetersToPoints(options.TopMarginCm),
                .BottomMargin = CentimetersToPoints(options.BottomMarginCm),
                .HeaderMargin = CentimetersToPoints(options.HeaderMarginCm),
                .FooterMargin = CentimetersToPoints(options.FooterMarginCm)
            }
        End Function

        Private Shared Function InchesToPoints(inches As Double) As Double
            Return inches * PointsPerInch
        End Function

        ''' <summary>
        ''' 2.54 cm per inch, so 2.54 cm becomes 72 points and 1 cm is about 28.35 points.
        ''' </summary>
        Private Shared Function CentimetersToPoints(centimeters As Double) As Double
            Return InchesToPoints(centimeters / 2.54)
        End Function

    End Class

End Namespace
