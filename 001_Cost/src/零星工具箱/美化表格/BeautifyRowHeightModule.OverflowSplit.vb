' Decides how to handle cells whose wrapped text will not fit within Excel's row height limit, and
' raises row heights so that printed or PDF output does not clip text. Each candidate cell is
' first mapped to the top-left cell of its single-row merge area. A "row:column:width" key goes
' into a set the caller owns, so each merge area is assessed only once. Only the cell's literal
' string value is then measured, with GDI text rendering on the Graphics of a 1x1 bitmap and a
' font rebuilt from the cell's Excel font. The split builder looks for a prefix of the text that
' fits the height budget, the merge builder counts how many rows a merged block would need, and
' both report an OverflowCellEvaluation that RecordOverflowCellEvaluation tallies. The print-safe
' helpers inflate measured heights by a multiplier that grows for narrow columns and for many
' lines, and the split budget applies the inverse of that formula.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.CompilerServices

Namespace 零星工具箱.美化表格
    Partial Public Class BeautifyRowHeightModule
        ''' <summary>
        ''' Builds a split instruction: resolve the source cell, claim its merge area, read its
        ''' string text, and ask TryCreateTextSplit for a prefix that fits. It returns True only
        ''' when both a prefix and a remainder exist. On any other path evaluation carries the
        ''' reason for RecordOverflowCellEvaluation, or stays None when the cell is null or its
        ''' merge area was already claimed.
        ''' </summary>
        Private Shared Function TryBuildOverflowSplitInstruction(ByVal cell As Range, ByVal safeDelta As Double, ByRef instruction As OverflowSplitInstruction, ByRef evaluation As OverflowCellEvaluation, ByVal processedMergeAreas As HashSet(Of String), Optional ByVal useMaximumHeightLimit As Boolean = False) As Boolean
            Dim sourceCell As Range = Nothing
            Dim mergeKey As String = ""
            Dim sourceText As String = ""
            Dim prefixText As String = ""
            Dim remainderText As String = ""

            ' Outputs are reset first, so every early return leaves a default instruction and a
            ' None evaluation unless a later step names a reason.
            instruction = Nothing
            evaluation = OverflowCellEvaluation.None
            If cell Is Nothing Then
                Return False
            End If
            If Not TryResolveSourceCellForSplit(cell, sourceCell, mergeKey, evaluation) Then
                Return False
            End If
            If sourceCell Is Nothing Then
                Return False
            End If
            ' The key is added before the text checks, so the first cell of a merge area claims it
            ' even if that cell is later rejected. Later cells of the same area return False with
            ' evaluation None and are not counted twice. Unmerged cells have an empty key and are
            ' never deduplicated, and a null set turns deduplication off.
            If mergeKey.Length > 0 AndAlso processedMergeAreas IsNot Nothing Then
                If processedMergeAreas.Contains(mergeKey) Then
                    Return False
                End If
                processedMergeAreas.Add(mergeKey)
            End If
            If Not CanSplitCellText(sourceCell, evaluation) Then
                Return False
            End If

            ' GetLiteralCellText yields text only for string values, so numbers and dates arrive
            ' as empty. They are reported as NonTextOrShort, the same as a single-character
            ' string.
            sourceText = GetLiteralCellText(sourceCell)
            If String.IsNullOrWhiteSpace(sourceText) OrElse sourceText.Length <= 1 Then
                evaluation = OverflowCellEvaluation.NonTextOrShort
                Return False
            End If
            ' False here covers both text that already wraps within the height budget and text for
            ' which no usable split point exists. Both are reported as EligibleButWithinCapacity.
            If Not TryCreateTextSplit(sourceCell, sourceText, safeDelta, prefixText, remainderText, useMaximumHeightLimit) Then
                evaluation = OverflowCellEvaluation.EligibleButWithinCapacity
                Return False
            End If

            ' The column comes from the source cell, which is the leftmost column of a merge area,
            ' not necessarily the cell that was passed in.
            instruction.ColumnIndex = sourceCell.Column
            instruction.PrefixText = prefixText
            instruction.RemainderText = remainderText
            ' The formula flag is only recorded here; formula cells are not rejected on this path,
            ' and SourceText is the cell's current string value.
            instruction.WasFormula = CellHasFormula(sourceCell)
            instruction.SourceAddress = GetCellAddress(sourceCell)
            instruction.SourceText = sourceText
            evaluation = OverflowCellEvaluation.SplitReady
            Return True
        End Function
        ''' <summary>
        ''' Builds a merge instruction through the same resolve, claim and text checks as the split
        ''' builder. Instead of cutting the text, it asks GetRequiredMergedRowSpan how many rows of
        ''' maximum height the full text would need. It succeeds only when more than one row is
        ''' needed, and stores both the span and the measured height in points.
        ''' </summary>
        Private Shared Function TryBuildOverflowMergeInstruction(ByVal cell As Range, ByVal safeDelta As Double, ByRef instruction As OverflowMergeInstruction, ByRef evaluation As OverflowCellEvaluation, ByVal processedMergeAreas As HashSet(Of String), Optional ByVal useMaximumHeightLimit As Boolean = False) As Boolean
            Dim sourceCell As Range = Nothing
            Dim mergeKey As String = ""
            Dim sourceText As String = ""
            Dim requiredHeightPoints As Double = 0

            instruction = Nothing
            evaluation = OverflowCellEvaluation.None
            If cell Is Nothing Then
                Return False
            End If
            If Not TryResolveSourceCellForSplit(cell, sourceCell, mergeKey, evaluation) Then
                Return False
            End If
            If sourceCell Is Nothing Then
                Return False
            End If
            If mergeKey.Length > 0 AndAlso processedMergeAreas IsNot Nothing Then
                If processedMergeAreas.Contains(mergeKey) Then
                    Return False
                End If
                processedMergeAreas.Add(mergeKey)
            End If
            If Not CanSplitCellText(sourceCell, evaluation) Then
                Return False
            End If

            sourceText = GetLiteralCellText(sourceCell)
            If String.IsNullOrWhiteSpace(sourceText) OrElse sourceText.Length <= 1 Then
                evaluation = OverflowCellEvaluation.NonTextOrShort
                Return False
            End If

            ' A span of 1 means the text fits in a single row under the chosen limit, so no merge
            ' is needed.
            Dim requiredSpan As Integer = GetRequiredMergedRowSpan(sourceCell, safeDelta, requiredHeightPoints, useMaximumHeightLimit)
            If requiredSpan <= 1 Then
                evaluation = OverflowCellEvaluation.EligibleButWithinCapacity
                Return False
            End If

            instruction.ColumnIndex = sourceCell.Column
            instruction.SourceAddress = GetCellAddress(sourceCell)
            instruction.SourceText = sourceText
            instruction.WasFormula = CellHasFormula(sourceCell)
            instruction.RequiredRowSpan = requiredSpan
            instruction.RequiredHeightPoints = requiredHeightPoints
            evaluation = OverflowCellEvaluation.SplitReady
            Return True
        End Function
        ''' <summary>
        ''' Turns a cell's required print height into a count of rows. The height is divided by the
        ''' usable height of one row, and the result is rounded up. It returns 1 when the cell is
        ''' null or nothing can be measured, so callers can treat 1 as "no merge needed".
        ''' requiredHeightPoints is handed back for the caller to store.
        ''' </summary>
        Private Shared Function GetRequiredMergedRowSpan(ByVal cell As Range, ByVal safeDelta As Double, ByRef requiredHeightPoints As Double, Optional ByVal useMaximumHeightLimit As Boolean = False) As Integer
            requiredHeightPoints = 0
            If cell Is Nothing Then
                Return 1
            End If

            Using measureBitmap As New Bitmap(1, 1)
                Using measureGraphics As Graphics = Graphics.FromImage(measureBitmap)
                    Dim printableText As String = GetPrintableCellText(cell)
                    ' Print-visible measurement runs only for non-blank printable text.
                    If Not String.IsNullOrWhiteSpace(printableText) Then
                        requiredHeightPoints = GetPrintVisibleRequiredHeightPoints(cell, printableText, measureGraphics)
                    End If

                    ' If the print-visible measurement yields nothing, the print-safe estimate
                    ' built from the cell's literal string value is used instead.
                    If requiredHeightPoints <= 0 Then
                        requiredHeightPoints = GetPrintSafeRequiredRowHeightPoints(cell, measureGraphics)
                    End If
                End Using
            End Using

            If requiredHeightPoints <= 0 Then
                Return 1
            End If

            ' The reserve taken from the row limit is safeDelta clamped to 0–30 points. When the
            ' maximum height limit is requested, the reserve drops to zero and each row may use
            ' the full height.
            Dim reservedDeltaPoints As Double = If(useMaximumHeightLimit, 0, Math.Min(30, Math.Max(0, safeDelta)))
            Dim singleRowHeightPoints As Double = Math.Max(MinimumSafeTextHeightPoints, MaximumExcelRowHeightPoints - reservedDeltaPoints - CellVerticalPaddingPoints)
            ' Only 98% of a row's usable height is counted, which leaves slack so that text
            ' measured just under the limit still spills into another row.
            Dim singleRowSafeHeightPoints As Double = Math.Max(MinimumSafeTextHeightPoints, singleRowHeightPoints * 0.98)
            If singleRowSafeHeightPoints <= 0 Then
                Return 1
            End If

            ' Worked example: if one row's safe height comes to 380 points and the text needs 900,
            ' then 900/380 = 2.37, which rounds up to a span of 3. The Math.Max keeps the result
            ' at least 1.
            Return Math.Max(1, CInt(Math.Ceiling(requiredHeightPoints / singleRowSafeHeightPoints)))
        End Function
        ''' <summary>
        ''' Maps a cell to the cell whose text should be measured, plus a dedup key. An unmerged
        ''' cell maps to itself with an empty key. A single-row merge maps to its top-left cell with
        ''' key "row:column:columnCount". Merges spanning several rows, or any failure reading the
        ''' merge area, give UnsupportedMergedCell and False.
        ''' </summary>
        Private Shared Function TryResolveSourceCellForSplit(ByVal cell As Range, ByRef sourceCell As Range, ByRef mergeKey As String, ByRef evaluation As OverflowCellEvaluation) As Boolean
            sourceCell = cell
            mergeKey = ""
            evaluation = OverflowCellEvaluation.None
            If cell Is Nothing Then
                Return False
            End If
            Try
                ' If MergeCells cannot be read or converted, the cell is treated as unmerged and
                ' measured on its own.
                If Not Convert.ToBoolean(cell.MergeCells) Then
                    Return True
                End If
            Catch
                Return True
            End Try

            Try
                Dim mergeArea As Range = cell.MergeArea
                ' Only horizontal merges are supported, because the split and merge logic work row
                ' by row.
                If mergeArea Is Nothing OrElse mergeArea.Rows.Count <> 1 Then
                    evaluation = OverflowCellEvaluation.UnsupportedMergedCell
                    Return False
                End If

                sourceCell = TryCast(mergeArea.Cells(1, 1), Range)
                If sourceCell Is Nothing Then
                    evaluation = OverflowCellEvaluation.UnsupportedMergedCell
                    Return False
                End If
                ' For example, a merge starting at row 5, column 2 and three columns wide gives
                ' the key "5:2:3". The same format is built in the row-height overload below, so
                ' both paths identify a merge area the same way.
                mergeKey = String.Format("{0}:{1}:{2}", mergeArea.Row, mergeArea.Column, mergeArea.Columns.Count)
                Return True
            Catch
                evaluation = OverflowCellEvaluation.UnsupportedMergedCell
                Return False
            End Try
        End Function
        ''' <summary>
        ''' The only check is for null. Any other cell passes, and evaluation is left as None.
        ''' </summary>
        Private Shared Function CanSplitCellText(ByVal cell As Range, ByRef evaluation As OverflowCellEvaluation) As Boolean
            evaluation = OverflowCellEvaluation.None
            If cell Is Nothing Then
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Adds one to the counter that matches a rejection reason. None and SplitReady match no
        ''' case and change nothing, so skipped duplicates and successful cells are not counted
        ''' here.
        ''' </summary>
        Private Shared Sub RecordOverflowCellEvaluation(ByRef stats As OverflowProcessingStats, ByVal evaluation As OverflowCellEvaluation)
            Select Case evaluation
                Case OverflowCellEvaluation.EligibleButWithinCapacity
                    stats.WithinCapacityCount += 1
                Case OverflowCellEvaluation.NonTextOrShort
                    stats.NonTextOrShortCount += 1
                Case OverflowCellEvaluation.HasFormula
                    stats.FormulaCount += 1
                Case OverflowCellEvaluation.UnsupportedMergedCell
                    stats.UnsupportedMergedCellCount += 1
            End Select
        End Sub

        ''' <summary>
        ''' Any COM failure reading HasFormula is reported as no formula.
        ''' </summary>
        Private Shared Function CellHasFormula(ByVal cell As Range) As Boolean
            If cell Is Nothing Then
                Return False
            End If

            Try
                Return Convert.ToBoolean(cell.HasFormula)
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Returns the cell's value only when it is a String. Value2 is tried first, then Value.
        ''' Numbers, dates, booleans, errors, empty cells and read failures all give an empty
        ''' string, which callers treat as nothing to measure.
        ''' </summary>
        Private Shared Function GetLiteralCellText(ByVal cell As Range) As String
            If cell Is Nothing Then
                Return ""
            End If

            Try
                Dim value2 As Object = Nothing
                Try
                    value2 = cell.Value2
                Catch
                    value2 = Nothing
                End Try
                If TypeOf value2 Is String Then
                    Return CStr(value2)
                End If
            Catch
            End Try

            Try
                Dim value As Object = Nothing
                Try
                    value = cell.Value(Type.Missing)
                Catch
                    value = Nothing
                End Try
                If TypeOf value Is String Then
                    Return CStr(value)
                End If
            Catch
            End Try

            Return ""
        End Function
        ''' <summary>
        ''' Finds a prefix of sourceText that fits the cell's width and height budget, and returns
        ''' that prefix and the rest of the text. It returns False when the whole text already fits
        ''' or when no split point leaves both parts non-empty with the prefix fitting. The font and
        ''' measuring surface are disposed on every path.
        ''' </summary>
        Private Shared Function TryCreateTextSplit(ByVal cell As Range, ByVal sourceText As String, ByVal safeDelta As Double, ByRef prefixText As String, ByRef remainderText As String, Optional ByVal useMaximumHeightLimit As Boolean = False) As Boolean
            prefixText = ""
            remainderText = ""
            If cell Is Nothing OrElse String.IsNullOrWhiteSpace(sourceText) OrElse sourceText.Length <= 1 Then
                Return False
            End If

            Using measureBitmap As New Bitmap(1, 1)
                Using measureGraphics As Graphics = Graphics.FromImage(measureBitmap)
                    Using textFont As System.Drawing.Font = CreateFontFromCell(cell)
                        ' Width uses the print-safe horizontal padding, matching the padding that
                        ' GetPrintSafeRequiredRowHeightPoints uses, so the split and the later
                        ' height review measure the same wrap width.
                        Dim availableWidthPixels As Integer = GetAvailableCellTextWidthPixels(cell, measureGraphics, PrintSafeCellHorizontalPaddingPoints)
                        Dim availableHeightPixels As Integer
                        ' The height budget is either the full Excel row height minus padding, or
                        ' a reduced height that reserves safeDelta and applies the fill ratio.
                        If useMaximumHeightLimit Then
                            availableHeightPixels = GetMaximumTextHeightPixels(measureGraphics)
                        Else
                            availableHeightPixels = GetSafeTextHeightPixels(cell, textFont, measureGraphics, safeDelta)
                        End If
                        ' A budget of one pixel or less means the cell has no usable area, so no
                        ' split is attempted.
                        If availableWidthPixels <= 1 OrElse availableHeightPixels <= 1 Then
                            Return False
                        End If

                        Dim wrappedHeight As Integer = MeasureWrappedTextHeightPixels(sourceText, textFont, availableWidthPixels)
                        ' The print-safe limit is the largest measured height whose inflated print
                        ' height still fits the row. It can only tighten the budget, and a value
                        ' of 1 or less means no limit applies. The multiplier is derived from the
                        ' full text's wrapped height.
                        Dim printSafeHeightLimit As Integer = GetPrintSafeTextHeightLimitPixels(cell, textFont, wrappedHeight, measureGraphics, safeDelta)
                        If printSafeHeightLimit > 1 Then
                            availableHeightPixels = Math.Min(availableHeightPixels, printSafeHeightLimit)
                        End If
                        ' Text that already fits the budget needs no split.
                        If wrappedHeight <= availableHeightPixels Then
                            Return False
                        End If

                        ' The index must leave at least one character on each side, or the split
                        ' is rejected.
                        Dim splitIndex As Integer = FindMaxFittingSplitIndex(sourceText, textFont, availableWidthPixels, availableHeightPixels)
                        If splitIndex <= 0 OrElse splitIndex >= sourceText.Length Then
                            Return False
                        End If

                        ' RefineSplitIndex may move the cut point, so the prefix is measured again
                        ' afterwards. A refined prefix that no longer fits is rejected rather than
                        ' passed on.
                        splitIndex = RefineSplitIndex(sourceText, splitIndex)
                        prefixText = sourceText.Substring(0, splitIndex)
                        remainderText = sourceText.Substring(splitIndex)
                        If prefixText.Length = 0 OrElse remainderText.Length = 0 Then
                            Return False
                        End If
                        If MeasureWrappedTextHeightPixels(prefixText, textFont, availableWidthPixels) > availableHeightPixels Then
                            Return False
                        End If

                        Return True
                    End Using
                End Using
            End Using
        End Function
        ''' <summary>
        ''' Rebuilds the cell's Excel font as a GDI+ font in points. Each attribute is read in its
        ''' own Try, so one failed COM read leaves the default for that attribute only. Defaults are
        ''' the system font's name, a size of at least 8, and Regular style.
        ''' </summary>
        Private Shared Function CreateFontFromCell(ByVal cell As Range) As System.Drawing.Font
            Dim fontName As String = SystemFonts.DefaultFont.Name
            Dim fontSize As Single = Math.Max(8, SystemFonts.DefaultFont.Size)
            Dim textStyle As FontStyle = FontStyle.Regular

            If cell IsNot Nothing Then
                Try
                    Dim cellFontName As Object = cell.Font.Name
                    If cellFontName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellFontName.ToString()) Then
                        fontName = cellFontName.ToString()
                    End If
                Catch
                End Try

                Try
                    Dim cellFontSize As Object = cell.Font.Size
                    Dim parsedFontSize As Single
                    ' The size is parsed from its string form, and only positive values replace
                    ' the default.
                    If cellFontSize IsNot Nothing AndAlso Single.TryParse(cellFontSize.ToString(), parsedFontSize) AndAlso parsedFontSize > 0 Then
                        fontSize = parsedFontSize
                    End If
                Catch
                End Try

                Try
                    If Convert.ToBoolean(cell.Font.Bold) Then
                        textStyle = textStyle Or FontStyle.Bold
                    End If
                Catch
                End Try
                Try
                    If Convert.ToBoolean(cell.Font.Italic) Then
                        textStyle = textStyle Or FontStyle.Italic
                    End If
                Catch
                End Try
                Try
                    ' Any non-null Underline value other than zero adds underline.
                    Dim underlineValue As Object = cell.Font.Underline
                    If underlineValue IsNot Nothing AndAlso Convert.ToInt32(underlineValue) <> 0 Then
                        textStyle = textStyle Or FontStyle.Underline
                    End If
                Catch
                End Try
                Try
                    If Convert.ToBoolean(cell.Font.Strikethrough) Then
                        textStyle = textStyle Or FontStyle.Strikeout
                    End If
                Catch
                End Try
            End If

            ' If GDI+ rejects the font name or style, the system font family is used with the same
            ' size and a Regular style.
            Try
                Return New System.Drawing.Font(fontName, fontSize, textStyle, GraphicsUnit.Point)
            Catch
                Return New System.Drawing.Font(SystemFonts.DefaultFont.FontFamily, fontSize, FontStyle.Regular, GraphicsUnit.Point)
            End Try
        End Function
        ''' <summary>
        ''' Returns the pixel height of text word-wrapped to the given width. A null font or a width
        ''' of one pixel or less gives 0, which callers treat as no measurement. Empty or null text
        ''' counts as one line of the font's height.
        ''' </summary>
        Private Shared Function MeasureWrappedTextHeightPixels(ByVal text As String, ByVal textFont As System.Drawing.Font, ByVal availableWidthPixels As Integer) As Integer
            If textFont Is Nothing OrElse availableWidthPixels <= 1 Then
                Return 0
            End If

            Dim sourceText As String = text
            If sourceText Is Nothing Then
                sourceText = ""
            End If
            If sourceText.Length = 0 Then
                Return Math.Max(0, textFont.Height)
            End If

            ' Height is bounded by MaximumTextMeasureHeightPixels, and NoPadding drops GDI's side
            ' padding so that only the cell's own padding constants narrow the width.
            Dim textSize As Size = TextRenderer.MeasureText(
                sourceText,
                textFont,
                New Size(Math.Max(1, availableWidthPixels), MaximumTextMeasureHeightPixels),
                TextFormatFlags.TextBoxControl Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)

            ' The result is never less than one line, even when TextRenderer reports less.
            Return Math.Max(textFont.Height, textSize.Height)
        End Function
        ''' <summary>
        ''' Gives the text width in pixels from the cell's effective width, less 3 points per indent
        ''' level and the fixed CellHorizontalPaddingPoints. The width never drops below 4 points
        ''' before conversion. Failure to read IndentLevel leaves the width unindented.
        ''' </summary>
        Private Shared Function GetAvailableCellTextWidthPixels(ByVal cell As Range, ByVal graphics As Graphics) As Integer
            If cell Is Nothing OrElse graphics Is Nothing Then
                Return 0
            End If

            Dim availableWidthPoints As Double = GetEffectiveCellWidthPoints(cell)
            If availableWidthPoints <= 0 Then
                Return 0
            End If


            Try
                Dim indentLevel As Integer = Convert.ToInt32(cell.IndentLevel)
                If indentLevel > 0 Then
                    availableWidthPoints -= (indentLevel * 3)
                End If
            Catch
            End Try

            availableWidthPoints = Math.Max(4, availableWidthPoints - CellHorizontalPaddingPoints)

            ' Points become pixels at DpiX/72. For example, 100 points with indent 2 and 6 points
            ' of padding gives 88 points, and at 96 DPI floor(88*96/72) = 117 pixels.
            Return Math.Max(1, CInt(Math.Floor(availableWidthPoints * graphics.DpiX / 72.0)))
        End Function
        ''' <summary>
        ''' Same as the overload above, but the padding is supplied by the caller and negative
        ''' padding is treated as zero.
        ''' </summary>
        Private Shared Function GetAvailableCellTextWidthPixels(ByVal cell As Range, ByVal graphics As Graphics, ByVal horizontalPaddingPoints As Double) As Integer
            If cell Is Nothing OrElse graphics Is Nothing Then
                Return 0
            End If

            Dim availableWidthPoints As Double = GetEffectiveCellWidthPoints(cell)
            If availableWidthPoints <= 0 Then
                Return 0
            End If

            Try
                Dim indentLevel As Integer = Convert.ToInt32(cell.IndentLevel)
                If indentLevel > 0 Then
                    availableWidthPoints -= (indentLevel * 3)
                End If
            Catch
            End Try

            availableWidthPoints = Math.Max(4, availableWidthPoints - Math.Max(0, horizontalPaddingPoints))

            Return Math.Max(1, CInt(Math.Floor(availableWidthPoints * graphics.DpiX / 72.0)))
        End Function
        ''' <summary>
        ''' Gives the height budget for split text in pixels: Excel's maximum row height, minus
        ''' safeDelta (not below zero) and the vertical padding, scaled by SafeCellFillRatio. The
        ''' result is never below MinimumSafeTextHeightPoints, and it is converted at DpiY/72.
        ''' Unlike GetRequiredMergedRowSpan, safeDelta has no 30-point cap here.
        ''' </summary>
        Private Shared Function GetSafeTextHeightPixels(ByVal cell As Range, ByVal textFont As System.Drawing.Font, ByVal graphics As Graphics, ByVal safeDelta As Double) As Integer
            If cell Is Nothing OrElse textFont Is Nothing OrElse graphics Is Nothing Then
                Return 0
            End If

            Dim reservedDeltaPoints As Double = Math.Max(0, safeDelta)
            Dim safeLineHeightPoints As Double = MaximumExcelRowHeightPoints - reservedDeltaPoints - CellVerticalPaddingPoints
            Dim safeTextHeightPoints As Double = Math.Max(MinimumSafeTextHeightPoints, safeLineHeightPoints * SafeCellFillRatio)
            Return Math.Max(1, CInt(Math.Floor(safeTextHeightPoints * graphics.DpiY / 72.0)))
        End Function
        ''' <summary>
        ''' Gives the largest budget: the full row height minus vertical padding, with no reserve
        ''' and no fill ratio.
        ''' </summary>
        Private Shared Function GetMaximumTextHeightPixels(ByVal graphics As Graphics) As Integer
            If graphics Is Nothing Then
                Return 0
            End If

            Dim maximumTextHeightPoints As Double = Math.Max(MinimumSafeTextHeightPoints, MaximumExcelRowHeightPoints - CellVerticalPaddingPoints)
            Return Math.Max(1, CInt(Math.Floor(maximumTextHeightPoints * graphics.DpiY / 72.0)))
        End Function
        ''' <summary>
        ''' Estimates how much taller text prints than it measures, as a factor between
        ''' PrintSafeBaseHeightMultiplier and PrintSafeMaximumHeightMultiplier. Extra height is
        ''' added for columns narrower than the medium width, more for columns narrower than the
        ''' narrow width, and more as the estimated line count grows. Missing inputs return the base
        ''' multiplier.
        ''' </summary>
        Private Shared Function GetPrintSafeHeightMultiplier(ByVal cell As Range, ByVal textFont As System.Drawing.Font, ByVal measuredHeightPixels As Integer, ByVal graphics As Graphics) As Double
            If cell Is Nothing OrElse textFont Is Nothing OrElse graphics Is Nothing OrElse measuredHeightPixels <= 0 Then
                Return PrintSafeBaseHeightMultiplier
            End If

            Dim columnWidthPoints As Double = GetEffectiveCellWidthPoints(cell)
            Dim lineHeightPoints As Double = Math.Max(1, CDbl(textFont.Height))
            ' The line count is the measured height divided by the font's line height, with both
            ' values in pixels and a floor of one line.
            Dim estimatedLineCount As Double = Math.Max(1, measuredHeightPixels / lineHeightPoints)
            Dim multiplier As Double = PrintSafeBaseHeightMultiplier

            If columnWidthPoints > 0 AndAlso columnWidthPoints < PrintSafeMediumColumnWidthPoints Then
                ' The medium-width bonus grows as the column narrows toward the narrow width and
                ' is capped there: factor 1 adds the full 0.16. Columns at or below the narrow
                ' width always get the full 0.16, plus the 0.1 below.
                Dim mediumFactor As Double = (PrintSafeMediumColumnWidthPoints - Math.Max(columnWidthPoints, PrintSafeNarrowColumnWidthPoints)) / Math.Max(1, PrintSafeNarrowColumnWidthPoints)
                multiplier += Math.Max(0, Math.Min(1, mediumFactor)) * 0.16
            End If

            If columnWidthPoints > 0 AndAlso columnWidthPoints < PrintSafeNarrowColumnWidthPoints Then
                multiplier += 0.1
            End If

            ' Each line beyond two adds 0.035, up to 0.18. For example, 5 lines add 0.105, and 8
            ' lines add 0.21, which is capped to 0.18. From 6 lines a further 0.08 is added.
            If estimatedLineCount > 2 Then
                multiplier += Math.Min(0.18, (estimatedLineCount - 2) * 0.035)
            End If

            If estimatedLineCount >= 6 Then
                multiplier += 0.08
            End If

            Return Math.Max(PrintSafeBaseHeightMultiplier, Math.Min(PrintSafeMaximumHeightMultiplier, multiplier))
        End Function
        ''' <summary>
        ''' Inverts the print-safe height formula to find the largest measured height in pixels
        ''' that, once multiplied and padded, still fits within the row limit less safeDelta. A
        ''' return of 0 means no limit could be derived, for example when the remaining room is no
        ''' more than MinimumSafeTextHeightPoints.
        ''' </summary>
        Private Shared Function GetPrintSafeTextHeightLimitPixels(ByVal cell As Range, ByVal textFont As System.Drawing.Font, ByVal measuredHeightPixels As Integer, ByVal graphics As Graphics, ByVal safeDelta As Double) As Integer
            If cell Is Nothing OrElse textFont Is Nothing OrElse graphics Is Nothing OrElse measuredHeightPixels <= 0 Then
                Return 0
            End If

            Dim multiplier As Double = GetPrintSafeHeightMultiplier(cell, textFont, measuredHeightPixels, graphics)
            If multiplier <= 0 Then
                Return 0
            End If

            Dim allowedHeightPoints As Double = MaximumExcelRowHeightPoints - Math.Max(0, safeDelta) - PrintSafeCellVerticalPaddingPoints - PrintSafeMinimumExtraHeightPoints
            If allowedHeightPoints <= MinimumSafeTextHeightPoints Then
                Return 0
            End If

            ' Dividing by the multiplier undoes the inflation that
            ' GetPrintSafeRequiredRowHeightPoints applies. A text measured at this height would
            ' therefore need exactly the allowed height.
            Dim estimatedMeasuredHeightPoints As Double = allowedHeightPoints / multiplier
            Return Math.Max(1, CInt(Math.Floor(estimatedMeasuredHeightPoints * graphics.DpiY / 72.0)))
        End Function
        ''' <summary>
        ''' Gives the row height in points needed to print one cell's literal string without
        ''' clipping. It measures the wrapped height, converts pixels to points at 72/DpiY, applies
        ''' the print-safe multiplier, and adds vertical padding and minimum extra height. Blank or
        ''' non-string cells and unusable widths give 0.
        ''' </summary>
        Private Shared Function GetPrintSafeRequiredRowHeightPoints(ByVal cell As Range, ByVal graphics As Graphics) As Double
            If cell Is Nothing OrElse graphics Is Nothing Then
                Return 0
            End If

            Dim sourceText As String = GetLiteralCellText(cell)
            If String.IsNullOrWhiteSpace(sourceText) Then
                Return 0
            End If

            Using textFont As System.Drawing.Font = CreateFontFromCell(cell)
                Dim availableWidthPixels As Integer = GetAvailableCellTextWidthPixels(cell, graphics, PrintSafeCellHorizontalPaddingPoints)
                If availableWidthPixels <= 1 Then
                    Return 0
                End If

                Dim wrappedHeightPixels As Integer = MeasureWrappedTextHeightPixels(sourceText, textFont, availableWidthPixels)
                If wrappedHeightPixels <= 0 Then
                    Return 0
                End If

                Dim wrappedHeightPoints As Double = wrappedHeightPixels * 72.0 / graphics.DpiY
                Dim safetyMultiplier As Double = GetPrintSafeHeightMultiplier(cell, textFont, wrappedHeightPixels, graphics)
                ' For example, 60 pixels at 96 DPI is 45 points. With a multiplier of 1.1 this
                ' becomes 49.5 points before padding and extra are added. The result never drops
                ' below MinimumSafeTextHeightPoints.
                Return Math.Max(MinimumSafeTextHeightPoints, wrappedHeightPoints * safetyMultiplier + PrintSafeCellVerticalPaddingPoints + PrintSafeMinimumExtraHeightPoints)
            End Using
        End Function
        ''' <summary>
        ''' Gives the largest print-safe height of any data column in one row. Each single-row merge
        ''' area is measured once, through its top-left cell, while cells in multi-row merges are
        ''' skipped. It returns 0 for invalid input or when no cell can be measured.
        ''' </summary>
        Private Shared Function GetPrintSafeRequiredRowHeightPoints(ByVal ws As Worksheet, ByVal rowIndex As Integer, ByVal dataColumns As IList(Of Integer), ByVal graphics As Graphics) As Double
            If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 OrElse graphics Is Nothing Then
                Return 0
            End If

            Dim requiredHeightPoints As Double = 0
            ' The dedup set is local to one row, so a merge area is measured once per row, never
            ' across rows.
            Dim processedMergeAreas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each columnIndex As Integer In dataColumns
                Dim cell As Range = Nothing
                Try
                    cell = TryCast(ws.Cells(rowIndex, columnIndex), Range)
                Catch
                    cell = Nothing
                End Try
                If cell Is Nothing Then
                    Continue For
                End If

                Dim sourceCell As Range = cell
                Try
                    If Convert.ToBoolean(cell.MergeCells) Then
                        Dim mergeArea As Range = cell.MergeArea
                        If mergeArea Is Nothing OrElse mergeArea.Rows.Count <> 1 Then
                            Continue For
                        End If

                        Dim mergeKey As String = String.Format("{0}:{1}:{2}", mergeArea.Row, mergeArea.Column, mergeArea.Columns.Count)
                        If processedMergeAreas.Contains(mergeKey) Then
                            Continue For
                        End If
                        processedMergeAreas.Add(mergeKey)
                        sourceCell = TryCast(mergeArea.Cells(1, 1), Range)
                    End If
                Catch
                    sourceCell = cell
                End Try

                Dim cellRequiredHeight As Double = GetPrintSafeRequiredRowHeightPoints(sourceCell, graphics)
                If cellRequiredHeight > requiredHeightPoints Then
                    requiredHeightPoints = cellRequiredHeight
                End If
            Next

            Return requiredHeightPoints
        End Function
        ''' <summary>
        ''' Raises the heights of rows in firstRow..lastRow that have data in the given columns, so
        ''' that printed or PDF text is not clipped. It never lowers a row. Every 40 rows it reports
        ''' progress in the 82–88% band and pulses the execution guard. Invalid bounds or an empty
        ''' column list return without any change.
        ''' </summary>
        Private Shared Sub ApplyPrintSafeRowHeightCompensation(ByVal ws As Worksheet, ByVal firstRow As Integer, ByVal lastRow As Integer, ByVal firstCol As Integer, ByVal lastCol As Integer, ByVal dataColumns As IList(Of Integer), ByVal app As Excel.Application, ByVal progress As BeautifyProgressDialog, ByRef stats As OverflowProcessingStats)
            If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow OrElse firstCol <= 0 OrElse lastCol < firstCol OrElse dataColumns Is Nothing OrElse dataColumns.Count = 0 Then
                Return
            End If

            Using measureBitmap As New Bitmap(1, 1)
                Using measureGraphics As Graphics = Graphics.FromImage(measureBitmap)
                    Dim totalDataRows As Integer = Math.Max(1, lastRow - firstRow + 1)
                    For rowNumber As Integer = firstRow To lastRow
                        ' Rows with no data in the chosen columns are skipped but still count
                        ' toward progress.
                        If Not RowHasDataInColumns(ws, rowNumber, dataColumns) Then
                            Continue For
                        End If

                        Dim requiredHeightPoints As Double = GetPrintSafeRequiredRowHeightPoints(ws, rowNumber, dataColumns, measureGraphics)
                        If requiredHeightPoints > 0 Then
                            Dim oldHeightPoints As Double = 0
                            Try
                                oldHeightPoints = CDbl(ws.Rows(rowNumber).RowHeight)
                                ' The new height is capped at Excel's maximum. It is applied only
                                ' when it exceeds the current height by more than 0.25 points and
                                ' HasPrintVisibleHeightShortfall agrees, which avoids rewriting
                                ' rows for tiny differences. A failure reading or setting a row's
                                ' height skips that row.
                                Dim newHeightPoints As Double = Math.Min(MaximumExcelRowHeightPoints, requiredHeightPoints)
                                If newHeightPoints > oldHeightPoints + 0.25 AndAlso HasPrintVisibleHeightShortfall(newHeightPoints, oldHeightPoints) Then
                                    ws.Rows(rowNumber).RowHeight = newHeightPoints
                                    stats.PrintSafeAdjustedRowCount += 1
                                End If
                            Catch
                            End Try
                        End If

                        Dim dataRowOrdinal As Integer = rowNumber - firstRow + 1
                        ' Progress is reported only every 40th row, counted from firstRow, to
                        ' limit COM and UI calls.
                        If dataRowOrdinal Mod 40 = 0 Then
                            Try
                                If app IsNot Nothing Then
                                    app.StatusBar = String.Format("增加行高：正在复核打印/PDF安全行高，第 {0}/{1} 行...", dataRowOrdinal, totalDataRows)
                                End If
                            Catch
                            End Try
                            If progress IsNot Nothing Then
                                Try
                                    ' For example, row 120 of 200 gives 120/200*6 = 3.6, which
                                    ' CInt rounds to 4, so 86% is shown. The bonus is capped at 6,
                                    ' so the value stays within 82–88.
                                    Dim displayPercent As Integer = 82 + Math.Min(6, CInt(CDbl(dataRowOrdinal) / CDbl(totalDataRows) * 6.0))
                                    progress.UpdateStatus(String.Format("正在复核打印/PDF安全行高... {0}/{1} 行", dataRowOrdinal, totalDataRows), displayPercent)
                                Catch
                                End Try
                            End If
                            Try
                                ' Pulsing the guard at the same 40-row interval signals that the
                                ' long loop is still running.
                                AddInExecutionGuard.Pulse()
                            Catch
                            End Try
                        End If
                    Next
                End Using
            End Using
        End Sub
    End Class
End Namespace
