' Estimates, for each worksheet row, how tall its cell text must be to print in full, and plans
' how oversized content is spread over rows and pages. CollectPrintVisibleRowRequirements walks a
' row's data columns and resolves each cell to the anchor of its merge area, measuring each merge
' group once. It filters the text, measures it with several GDI+ and TextRenderer estimates, keeps
' the largest height, and appends one OverflowMergeInstruction per measured cell. The span helpers
' turn a required height into a row count, either against the Excel row-height constants or
' against a page-segment limit derived from paper size and margins. All of these only read the
' sheet; ApplyPrintVisiblePageBreaks is the one step that writes, replacing manual page breaks in
' a range and then unmerging merges that cross them.
#Region "_行高"

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Windows.Forms


Namespace 零星工具箱.美化表格
     Partial Public Class BeautifyRowHeightModule

         ''' <summary>
         ''' Gives the tallest requirement among the row's cells, not their sum. rowInstructions is
         ''' optional: when it is Nothing only the height is computed, and when given it is appended
         ''' to and never cleared. The graphics object supplies the DPI used for every
         ''' pixel-to-point conversion.
         ''' </summary>
         Private Shared Sub CollectPrintVisibleRowRequirements(ByVal ws As Excel.Worksheet,
                                                              ByVal rowIndex As Integer,
                                                              ByVal dataColumns As IList(Of Integer),
                                                              ByVal graphics As Graphics,
                                                              ByRef requiredHeightPoints As Double,
                                                              ByVal rowInstructions As IList(Of OverflowMergeInstruction))
             ' Reset first so that every early return and a row with no measurable cell both
             ' report 0.
             requiredHeightPoints = 0.0

             If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing OrElse graphics Is Nothing Then
                 Return
             End If

             ' Keys have the form "row:col:rows:cols". A merge spanning several listed columns is
             ' therefore measured and reported once. Case-insensitive comparison makes no
             ' difference for these numeric keys.
             Dim processedMergeGroups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

             For Each columnIndex As Integer In dataColumns
                 Dim visibleCell As Excel.Range = Nothing

                 Try
                     ' Cell access goes through COM and may throw; a failure skips the column
                     ' instead of aborting the row.
                     visibleCell = TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range)
                 Catch
                     visibleCell = Nothing
                 End Try

                 If visibleCell Is Nothing Then Continue For

                 Dim sourceCell As Excel.Range = Nothing
                 Dim mergeKey As String = ""
                 ' This is false for a cell whose merge area starts above this row. Text of a
                 ' continuation row is counted only at the merge's top row.
                 If Not TryResolvePrintVisibleSourceCell(visibleCell, rowIndex, sourceCell, mergeKey) OrElse sourceCell Is Nothing Then
                     Continue For
                 End If

                 ' An empty key means the merge state could not be read. Such a cell is measured
                 ' without de-duplication.
                 If mergeKey.Length > 0 Then
                     If processedMergeGroups.Contains(mergeKey) Then Continue For
                     processedMergeGroups.Add(mergeKey)
                 End If

                 ' Literal text is preferred over the displayed text, and line breaks are
                 ' normalized to LF before the candidate test below looks for them.
                 Dim sourceText As String = GetPrintableCellText(sourceCell)
                 ' Short single-line text is not measured at all, so it never adds height or an
                 ' instruction.
                 If Not IsPrintVisibleMeasurementCandidate(sourceText) Then Continue For

                 Dim cellRequiredHeight As Double = GetPrintVisibleRequiredHeightPoints(sourceCell, sourceText, graphics)
                 ' Once measuring proceeds, the measurement returns at least 20. A non-positive
                 ' value only comes from its early exits, such as no usable width.
                 If cellRequiredHeight <= 0.0 Then Continue For

                 If cellRequiredHeight > requiredHeightPoints Then
                     requiredHeightPoints = cellRequiredHeight
                 End If

                 If Not rowInstructions Is Nothing Then
                     Dim instruction As New OverflowMergeInstruction()
                     ' Taken from the anchor, so for a merged cell this can be a column left of
                     ' the loop's columnIndex.
                     instruction.ColumnIndex = sourceCell.Column
                     instruction.SourceAddress = GetCellAddress(sourceCell)
                     instruction.SourceText = sourceText
                     instruction.WasFormula = CellHasFormula(sourceCell)
                     ' This method computes no span; every instruction leaves here with a span of
                     ' one row.
                     instruction.RequiredRowSpan = 1
                     instruction.RequiredHeightPoints = cellRequiredHeight
                     rowInstructions.Add(instruction)
                 End If
             Next
         End Sub

         ''' <summary>
         ''' For an unmerged cell this returns True with the cell itself as source. For a merged
         ''' cell the merge must start on expectedTopRow, and the source is then its top-left cell.
         ''' Example: C5 inside B4:D6 with expectedTopRow 5 returns False; with expectedTopRow 4 the
         ''' source is B4 and the key is "4:2:3:3".
         ''' </summary>
         Private Shared Function TryResolvePrintVisibleSourceCell(ByVal cell As Excel.Range,
                                                                  ByVal expectedTopRow As Integer,
                                                                  ByRef sourceCell As Excel.Range,
                                                                  ByRef mergeKey As String) As Boolean
             ' Set before any check, so even the False paths leave a defined sourceCell and an
             ' empty key.
             sourceCell = cell
             mergeKey = ""

             If cell Is Nothing OrElse expectedTopRow <= 0 Then
                 Return False
             End If

             Try
                 If Not Convert.ToBoolean(cell.MergeCells) Then
                     mergeKey = String.Format("{0}:{1}:1:1", cell.Row, cell.Column)
                     Return True
                 End If
             Catch
                 ' If MergeCells cannot be read, the cell is treated as unmerged but without a
                 ' key, so the caller does not de-duplicate it.
                 mergeKey = ""
                 Return True
             End Try

             Try
                 Dim mergeArea As Excel.Range = cell.MergeArea
                 If mergeArea Is Nothing Then Return False

                 ' This rejects continuation rows, which matches IsContinuationRowOfExistingMerge.
                 If mergeArea.Row <> expectedTopRow Then
                     Return False
                 End If

                 sourceCell = TryCast(mergeArea.Cells(1, 1), Excel.Range)
                 ' Row, column and size together identify the merge area, so each listed column of
                 ' the same area produces the same key.
                 mergeKey = String.Format("{0}:{1}:{2}:{3}", mergeArea.Row, mergeArea.Column, mergeArea.Rows.Count, mergeArea.Columns.Count)
                 Return sourceCell IsNot Nothing
             Catch
                 Return False
             End Try
         End Function

         ''' <summary>
         ''' 基于查看的页码分段，判断这一行是不是已有合并区域中的续行。已有合并的续行高度不汇总到锚点行，也不触发原行转合并扩列；后续按段落和比例处理锚点本身。
         ''' </summary>
         Private Shared Function IsContinuationRowOfExistingMerge(ByVal ws As Excel.Worksheet,
                                                                  ByVal rowIndex As Integer,
                                                                  ByVal dataColumns As IList(Of Integer)) As Boolean
             ' Returns True as soon as any listed column sits inside a merge that began on an
             ' earlier row. Example: for a merge over rows 4–6, rows 5 and 6 are continuations and
             ' row 4 is not. Errors in one column are ignored and the next column is checked.
             If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing Then
                 Return False
             End If

             For Each columnIndex As Integer In dataColumns
                 Try
                     Dim visibleCell As Excel.Range = TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range)
                     If visibleCell Is Nothing OrElse Not Convert.ToBoolean(visibleCell.MergeCells) Then Continue For

                     Dim mergeArea As Excel.Range = visibleCell.MergeArea
                     If mergeArea Is Nothing Then Continue For

                     Dim topRow As Integer = mergeArea.Row
                     Dim bottomRow As Integer = mergeArea.Row + mergeArea.Rows.Count - 1
                     ' The strict "<" keeps the top row itself from counting as a continuation.
                     If topRow < rowIndex AndAlso rowIndex <= bottomRow Then
                         Return True
                     End If
                 Catch
                 End Try
             Next

             Return False
         End Function

         ''' <summary>
         ''' 判断当前逻辑行作为合并锚点时，已有合并最多占用几行。仅用于保留用户原有合并跨行，不用于文本自动扩行。
         ''' </summary>
         Private Shared Function GetExistingLogicalRowSpan(ByVal ws As Excel.Worksheet,
                                                           ByVal rowIndex As Integer,
                                                           ByVal dataColumns As IList(Of Integer)) As Integer
             ' Takes the tallest merge anchored on this row across the listed columns. Example:
             ' A4:A6 and B4:B5 anchored on row 4 give 3. Invalid input or no merge gives 1.
             If ws Is Nothing OrElse rowIndex <= 0 OrElse dataColumns Is Nothing Then
                 Return 1
             End If

             Dim rowSpan As Integer = 1

             For Each columnIndex As Integer In dataColumns
                 Try
                     Dim visibleCell As Excel.Range = TryCast(ws.Cells(rowIndex, columnIndex), Excel.Range)
                     If visibleCell Is Nothing OrElse Not Convert.ToBoolean(visibleCell.MergeCells) Then Continue For

                     Dim mergeArea As Excel.Range = visibleCell.MergeArea
                     If mergeArea Is Nothing Then Continue For
                     ' Merges that began above this row belong to an earlier anchor and are
                     ' ignored.
                     If mergeArea.Row <> rowIndex Then Continue For

                     rowSpan = Math.Max(rowSpan, mergeArea.Rows.Count)
                 Catch
                 End Try
             Next

             Return Math.Max(1, rowSpan)
         End Function

         ''' <summary>
         ''' Sums RowHeight over topRowIndex and the following rows up to rowSpan rows. Invalid
         ''' arguments give 0.
         ''' </summary>
         Private Shared Function GetLogicalRowTotalHeightPoints(ByVal ws As Excel.Worksheet,
                                                                ByVal topRowIndex As Integer,
                                                                ByVal rowSpan As Integer) As Double
             If ws Is Nothing OrElse topRowIndex <= 0 OrElse rowSpan <= 0 Then
                 Return 0.0
             End If

             Dim totalHeight As Double = 0.0

             For offset As Integer = 0 To rowSpan - 1
                 Try
                     ' A row whose height cannot be read adds 0 rather than failing the whole
                     ' total.
                     totalHeight += CDbl(ws.Rows(topRowIndex + offset).RowHeight)
                 Catch
                 End Try
             Next

             Return totalHeight
         End Function

         ''' <summary>
         ''' 美化行高专用取文本方向。保留单元格里原有真实换行，不用于普通字段顺序拼接。
         ''' 纯 ### 是 Excel 列宽不足的占位显示，不能当作要写入对齐的内容；否则换到宽列时不会重写真实文本。
         ''' </summary>
         Private Shared Function GetPrintableCellText(ByVal cell As Excel.Range) As String
             ' Returns normalized text with line breaks kept, or "" when neither source yields
             ' usable content.
             If cell Is Nothing Then Return ""

             ' Literal content is tried first; the displayed Text is used only when it is blank or
             ' whitespace.
             Dim literalText As String = GetLiteralCellText(cell)
             If Not String.IsNullOrWhiteSpace(literalText) Then
                 Return NormalizePrintableText(literalText)
             End If

             Try
                 Dim rawText As String = CStr(cell.Text)
                 ' Displayed Text that is only "#" marks is rejected, so a too-narrow column does
                 ' not feed placeholder characters into measurement.
                 If Not String.IsNullOrWhiteSpace(rawText) AndAlso Not IsAllHashMarks(rawText) Then
                     Return NormalizePrintableText(rawText)
                 End If
             Catch
             End Try

             Return ""
         End Function

         Private Shared Function NormalizePrintableText(ByVal value As String) As String
             ' CRLF is replaced before lone CR, so "a" CR LF "b" becomes one break rather than
             ' two. Nothing becomes "".
             Return (If(value, "")).Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(13), ChrW(10))
         End Function

         ''' <summary>
         ''' Whitespace around the marks is ignored. Blank input gives False, "  ###  " gives True
         ''' and "#1" gives False.
         ''' </summary>
         Private Shared Function IsAllHashMarks(ByVal value As String) As Boolean
             Dim trimmed As String = (If(value, "")).Trim()
             If trimmed.Length = 0 Then Return False

             For Each ch As Char In trimmed
                 If ch <> "#"c Then Return False
             Next

             Return True
         End Function

         ''' <summary>
         ''' Only text with an explicit line break, or at least 24 characters after trimming, is
         ''' measured. Example: a 23-character single line is skipped, and "a" LF "b" is kept.
         ''' </summary>
         Private Shared Function IsPrintVisibleMeasurementCandidate(ByVal text As String) As Boolean
             If String.IsNullOrWhiteSpace(text) Then Return False
             If text.IndexOf(ChrW(10)) >= 0 Then Return True
             Return text.Trim().Length >= 24
         End Function

         ''' <summary>
         ''' 用 GDI+ 行高上界模拟查看的页码分段，判断原单元格内容放进原行时是否还会显示不全。这里只测量，不写 RowHeight，也不做跨页合并；真正处理仍交给原表格页码分段链路。
         ''' </summary>
         Private Shared Function GetPrintVisibleRequiredHeightPoints(ByVal cell As Excel.Range,
                                                                     ByVal text As String,
                                                                     ByVal graphics As Graphics) As Double
             ' Combines three pixel estimates into one conservative bound and converts it to
             ' points. The wrapped-text and MeasureString heights give the base; the line-count
             ' estimate may lift it by at most 18%. A safety multiplier, padding and slack are
             ' then added, and the result is lowered to the compact estimate when that is smaller.
             ' The result is never below 20 points once measurement proceeds.
             If cell Is Nothing OrElse graphics Is Nothing Then Return 0.0

             Dim normalizedText As String = NormalizePrintableText(text)
             If String.IsNullOrWhiteSpace(normalizedText) Then Return 0.0

             ' The font is built from the cell's formatting, and the Using block disposes it on
             ' every return path.
             Using textFont As Font = CreateFontFromCell(cell)
                 Dim availableWidth As Integer = GetPrintVisibleAvailableWidthPixels(cell, graphics)
                 ' A width of one pixel or less means no usable width is known, so 0 is returned
                 ' and the caller skips the cell.
                 If availableWidth <= 1 Then Return 0.0

                 Dim estimatedGdiHeight As Integer = MeasureWrappedTextHeightPixels(normalizedText, textFont, availableWidth)
                 Dim estimatedMeasureStringHeight As Integer = MeasureStringWrappedTextHeightPixels(normalizedText, textFont, availableWidth, graphics)
                 Dim lineHeightPixels As Double = GetPrintVisibleLineHeightPixels(textFont, graphics)
                 Dim estimatedLineBasedHeight As Integer = EstimateWrappedLineHeightPixels(normalizedText, textFont, availableWidth, graphics, lineHeightPixels)
                 ' The line-based estimate replaces the bound only when both direct measurements
                 ' failed or returned 0.
                 Dim upperBoundHeight As Integer = Math.Max(estimatedGdiHeight, estimatedMeasureStringHeight)
                 If upperBoundHeight <= 0 Then upperBoundHeight = estimatedLineBasedHeight

                 ' The increase is capped at 18% above the bound. Example: 100 and 90 px with a
                 ' line estimate of 130 gives min(130, 118) = 118 px.
                 If upperBoundHeight > 0 AndAlso estimatedLineBasedHeight > upperBoundHeight Then
                     upperBoundHeight = Math.Max(upperBoundHeight, CInt(Math.Ceiling(Math.Min(estimatedLineBasedHeight, upperBoundHeight * 1.18))))
                 End If

                 ' At least one full line is reserved, so short text still gets a line's height.
                 upperBoundHeight = Math.Max(upperBoundHeight, CInt(Math.Ceiling(lineHeightPixels)))
                 If upperBoundHeight <= 0 Then Return 0.0

                 Dim estimatedLines As Double = Math.Max(1.0, upperBoundHeight / Math.Max(1.0, lineHeightPixels))
                 ' Pixels become points through 72 / DpiY. Example: 118 px at 96 DPI is 88.5
                 ' points.
                 Dim baseRequiredHeight As Double = upperBoundHeight * 72.0 / graphics.DpiY
                 Dim safetyMultiplier As Double = GetPrintVisibleSafetyMultiplier(cell, estimatedLines)
                 ' Slack grows with the line count and is capped at 18 points. Example: 5.9 lines
                 ' gives 2.655.
                 Dim rowHitSlack As Double = Math.Min(18.0, estimatedLines * 0.45)
                 Dim candidateRequiredHeight As Double = baseRequiredHeight * safetyMultiplier + PrintVisibleVerticalPaddingPoints + PrintVisibleMinimumExtraHeightPoints + rowHitSlack

                 ' 行高的主判在 普通行合并原文，这个阶段只估不改；但估得太宽松会让无需处理的行被提前进入合并链。这里只补充读到最终文本的紧凑上界：覆盖列宽里会左右缩小的槽标题/空格内容长度，不把“多字体乱了”的整行直接放进来。
                 Dim compactRequiredHeight As Double = GetPrintVisibleCompactRequiredHeightPoints(normalizedText, textFont, availableWidth, graphics)
                 ' The compact estimate can only lower the candidate, never raise it.
                 If compactRequiredHeight > 0.0 AndAlso compactRequiredHeight < candidateRequiredHeight Then
                     candidateRequiredHeight = compactRequiredHeight
                 End If

                 ' The 20-point floor means any measured cell reports a positive requirement.
                 Return Math.Max(20.0, candidateRequiredHeight)
             End Using
         End Function

         ''' <summary>
         ''' 普通行合并单元格后最终文本的紧凑行高上界。它只用于合并候选判断，避免把宽一点的槽标题误当成溢出；严重的字体大小不一、行距出错应由行高行列印保障兜底。
         ''' </summary>
         Private Shared Function GetPrintVisibleCompactRequiredHeightPoints(ByVal text As String,
                                                                            ByVal textFont As Font,
                                                                            ByVal availableWidthPixels As Integer,
                                                                            ByVal graphics As Graphics) As Double
             ' A character-by-character wrap simulation with scaled-down glyph widths. Text with
             ' at least 8 explicit lines and 160 characters uses its own set of factors. Example:
             ' effective width 192 px and a wide glyph of 20 × 0.68 = 13.6 px fit 14 CJK
             ' characters per line, so 30 of them give 3 lines.
             If String.IsNullOrWhiteSpace(text) OrElse textFont Is Nothing OrElse graphics Is Nothing OrElse availableWidthPixels <= 1 Then Return 0.0

             Dim normalizedText As String = NormalizePrintableText(text)
             Dim explicitLineCount As Integer = 1
             For Each ch As Char In normalizedText
                 If ch = ChrW(10) Then explicitLineCount += 1
             Next

             ' Both conditions are needed. Ten short lines totalling 80 characters still use the
             ' single-block factors.
             Dim isMultiLineText As Boolean = explicitLineCount >= 8 AndAlso normalizedText.Length >= 160
             ' Ordinary text gets only 96% of the width, which wraps it sooner. Multi-line text
             ' uses the full width.
             Dim effectiveWidth As Double = Math.Max(1.0, availableWidthPixels * If(isMultiLineText, 1.0, 0.96))
             Dim wideCharWidth As Double = MeasureSingleCharacterWidth("测", textFont, graphics)
             Dim asciiCharWidth As Double = MeasureSingleCharacterWidth("0", textFont, graphics)
             ' If the sample glyph cannot be measured, the wide width falls back to the font size
             ' scaled by DpiX / 72. The ASCII width then falls back to 55% of the wide width.
             If wideCharWidth <= 0.0 Then wideCharWidth = Math.Max(1.0, textFont.Size * graphics.DpiX / 72.0)
             If asciiCharWidth <= 0.0 Then asciiCharWidth = Math.Max(1.0, wideCharWidth * 0.55)

             ' These scale factors apply after any fallback, so fallback widths are reduced as
             ' well.
             If isMultiLineText Then
                 wideCharWidth *= 0.62
                 asciiCharWidth *= 0.82
             Else
                 wideCharWidth *= 0.68
                 asciiCharWidth *= 0.88
             End If

             Dim estimatedLines As Double = 1.0
             Dim currentLineWidth As Double = 0.0

             ' An LF starts a new line and resets the running width. Every other character is
             ' added to the current line until it would exceed the width.
             For Each ch As Char In normalizedText
                 If ch = ChrW(10) Then
                     estimatedLines += 1.0
                     currentLineWidth = 0.0
                     Continue For
                 End If

                 Dim charWidth As Double = GetEstimatedPrintVisibleCharWidth(ch, wideCharWidth, asciiCharWidth)
                 ' The first character of a line is always placed, even when it alone is wider
                 ' than the line. This stops an endless count of empty lines.
                 If currentLineWidth > 0.0 AndAlso currentLineWidth + charWidth > effectiveWidth Then
                     estimatedLines += 1.0
                     currentLineWidth = charWidth
                 Else
                     currentLineWidth += charWidth
                 End If
             Next

             ' Uses the larger of the two font height readings, converted to points and scaled by
             ' 0.98 or 1.03 depending on the mode.
             Dim lineHeight As Double = Math.Max(CDbl(textFont.Height), CDbl(textFont.GetHeight(graphics))) * 72.0 / graphics.DpiY * If(isMultiLineText, 0.98, 1.03)
             Dim paddingAndSlack As Double = If(isMultiLineText, 10.0 + Math.Min(18.0, estimatedLines * 0.18), 14.0 + Math.Min(24.0, estimatedLines * 0.32))
             Dim safeMultiplier As Double = If(isMultiLineText, 1.04, PrintVisibleBaseSafetyMultiplier)
             Return Math.Max(20.0, (estimatedLines * lineHeight + paddingAndSlack) * safeMultiplier)
         End Function

         ''' <summary>
         ''' Returns the single-line width of the sample in pixels, with no padding, inside a 200 ×
         ''' 200 box. Any failure returns 0, which triggers the callers' fallbacks.
         ''' </summary>
         Private Shared Function MeasureSingleCharacterWidth(ByVal value As String, ByVal textFont As Font, ByVal graphics As Graphics) As Double
             If String.IsNullOrEmpty(value) OrElse textFont Is Nothing OrElse graphics Is Nothing Then Return 0.0

             Try
                 Dim measureSize As Size = TextRenderer.MeasureText(value, textFont, New Size(200, 200),
                                                                    TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                 Return Math.Max(0.0, CDbl(measureSize.Width))
             Catch
                 Return 0.0
             End Try
         End Function

         ''' <summary>
         ''' Sets each character's share of the line. Whitespace and ASCII punctuation get 65% of
         ''' the ASCII width, and ASCII letters and digits the full ASCII width. The listed
         ''' full-width punctuation gets 72% of the wide width, and every other non-ASCII character
         ''' the full wide width. Every result is at least 1 pixel.
         ''' </summary>
         Private Shared Function GetEstimatedPrintVisibleCharWidth(ByVal ch As Char, ByVal wideCharWidth As Double, ByVal asciiCharWidth As Double) As Double
             If Char.IsWhiteSpace(ch) Then Return Math.Max(1.0, asciiCharWidth * 0.65)

             ' A negative value is shifted into the 0–65535 range so the &H7F comparison works on
             ' unsigned code units.
             Dim ordinal As Integer = AscW(ch)
             If ordinal < 0 Then ordinal += 65536

             If ordinal <= &H7F Then
                 If Char.IsLetterOrDigit(ch) Then
                     Return Math.Max(1.0, asciiCharWidth)
                 End If
                 Return Math.Max(1.0, asciiCharWidth * 0.65)
             End If

             ' Only the thirteen listed full-width punctuation marks are narrowed. Other non-ASCII
             ' symbols count as full width.
             Select Case ch
                 Case "，"c, "。"c, "、"c, "："c, "；"c, "？"c, "！"c, "（"c, "）"c, "【"c, "】"c, "《"c, "》"c
                     Return Math.Max(1.0, wideCharWidth * 0.72)
                 Case Else
                     Return Math.Max(1.0, wideCharWidth)
             End Select
         End Function

         ''' <summary>
         ''' Starts from the cell's effective width in points and subtracts three points per indent
         ''' level. It then subtracts the horizontal padding, floors the result at 4 points and
         ''' converts it to whole pixels with DpiX / 72. Example: 90 points left after padding at 96
         ''' DPI gives 120 px.
         ''' </summary>
         Private Shared Function GetPrintVisibleAvailableWidthPixels(ByVal cell As Excel.Range, ByVal graphics As Graphics) As Integer
             If cell Is Nothing OrElse graphics Is Nothing Then Return 0

             Dim availablePoints As Double = GetEffectiveCellWidthPoints(cell)
             If availablePoints <= 0.0 Then Return 0

             Try
                 Dim indentLevel As Integer = Convert.ToInt32(cell.IndentLevel)
                 ' An unreadable IndentLevel is ignored and the width is left unchanged.
                 If indentLevel > 0 Then availablePoints -= indentLevel * 3.0
             Catch
             End Try

             ' The 4-point floor keeps the width positive even after large indents or padding.
             availablePoints = Math.Max(4.0, availablePoints - PrintVisibleHorizontalPaddingPoints)
             Return Math.Max(1, CInt(Math.Floor(availablePoints * graphics.DpiX / 72.0)))
         End Function

         ''' <summary>
         ''' 补充计算词/半词折行后的自然高度，覆盖超链接、长中文/英文串和自动换行导致的文字上下顶格。保守计算，不做跨页合并；只用于判断原单元格文本是否可能仍然显示不全。
         ''' </summary>
         Private Shared Function MeasureStringWrappedTextHeightPixels(ByVal text As String,
                                                                      ByVal textFont As Font,
                                                                      ByVal availableWidthPixels As Integer,
                                                                      ByVal graphics As Graphics) As Integer
             If String.IsNullOrEmpty(text) OrElse textFont Is Nothing OrElse graphics Is Nothing OrElse availableWidthPixels <= 1 Then Return 0

             Try
                 ' Trimming is turned off so MeasureString reports the height of all the wrapped
                 ' text instead of clipping it. The format object is disposed after use.
                 Using stringFormat As New StringFormat(StringFormat.GenericDefault)
                     stringFormat.Trimming = StringTrimming.None
                     ' Height is bounded by MaximumTextMeasureHeightPixels, so very long text
                     ' returns at most that cap. Any exception gives 0, and the caller then relies
                     ' on the other estimates.
                     Dim measuredSize As SizeF = graphics.MeasureString(text, textFont, New SizeF(CSng(Math.Max(1, availableWidthPixels)), MaximumTextMeasureHeightPixels), stringFormat)
                     Return Math.Max(0, CInt(Math.Ceiling(measuredSize.Height)))
                 End Using
             Catch
                 Return 0
             End Try
         End Function

         ''' <summary>
         ''' Counts wrapped lines per explicit line: each line's single-line width divided by 98% of
         ''' the available width, rounded up. Empty lines count as one. Example: 200 px available
         ''' and a 450 px line give ceil(450 / 196) = 3 lines, and with one blank line and a 20 px
         ''' line height that is 80 px.
         ''' </summary>
         Private Shared Function EstimateWrappedLineHeightPixels(ByVal text As String,
                                                                 ByVal textFont As Font,
                                                                 ByVal availableWidthPixels As Integer,
                                                                 ByVal graphics As Graphics,
                                                                 ByVal lineHeightPixels As Double) As Integer
             If textFont Is Nothing OrElse graphics Is Nothing OrElse availableWidthPixels <= 1 Then Return 0

             Dim normalizedText As String = NormalizePrintableText(text)
             ' Empty text still reserves one line height.
             If normalizedText.Length = 0 Then Return CInt(Math.Ceiling(lineHeightPixels))

             Dim totalLines As Double = 0.0

             ' StringSplitOptions.None keeps blank lines, including a trailing one after a final
             ' LF, so each of them counts as a line.
             For Each lineText As String In normalizedText.Split({ChrW(10)}, StringSplitOptions.None)
                 If String.IsNullOrEmpty(lineText) Then
                     totalLines += 1.0
                     Continue For
                 End If

                 Dim lineWidth As Integer = 0
                 Try
                     lineWidth = TextRenderer.MeasureText(lineText, textFont, New Size(100000, Math.Max(1, CInt(Math.Ceiling(lineHeightPixels * 2.0)))), TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width
                 Catch
                     ' When the width cannot be measured, the line is given the full available
                     ' width. Against 98% of that width this counts as two lines, not one.
                     lineWidth = availableWidthPixels
                 End Try

                 Dim effectiveWidth As Double = Math.Max(1.0, availableWidthPixels * 0.98)
                 ' Every non-empty line counts as at least one line, even when its measured width
                 ' is 0.
                 totalLines += Math.Max(1.0, Math.Ceiling(lineWidth / effectiveWidth))
             Next

             Return CInt(Math.Ceiling(totalLines * Math.Max(1.0, lineHeightPixels)))
         End Function

         ''' <summary>
         ''' Returns the larger of the font's Height and GetHeight, scaled by
         ''' PrintVisibleLineHeightMultiplier. Without a font or graphics it returns a fixed 12
         ''' pixels unscaled.
         ''' </summary>
         Private Shared Function GetPrintVisibleLineHeightPixels(ByVal textFont As Font, ByVal graphics As Graphics) As Double
             If textFont Is Nothing OrElse graphics Is Nothing Then Return 12.0

             Try
                 Return Math.Max(CDbl(textFont.Height), CDbl(textFont.GetHeight(graphics))) * PrintVisibleLineHeightMultiplier
             Catch
                 Return Math.Max(12.0, CDbl(textFont.Height)) * PrintVisibleLineHeightMultiplier
             End Try
         End Function

         ''' <summary>
         ''' Starts from the base multiplier and adds to it for narrow cells and for long text, then
         ''' clamps the result between the base and maximum multipliers. Example: 20 estimated lines
         ''' add 14 × 0.009 = 0.126 plus 0.05, which is 0.176 before the clamp.
         ''' </summary>
         Private Shared Function GetPrintVisibleSafetyMultiplier(ByVal cell As Excel.Range, ByVal estimatedLines As Double) As Double
             Dim safetyMultiplier As Double = PrintVisibleBaseSafetyMultiplier
             Dim availableWidthPoints As Double = 0.0

             Try
                 availableWidthPoints = GetEffectiveCellWidthPoints(cell)
             Catch
                 availableWidthPoints = 0.0
             End Try

             ' The two width bonuses are independent checks, so a cell under both thresholds gets
             ' both. A width of 0 (unknown) gets neither.
             If availableWidthPoints > 0.0 AndAlso availableWidthPoints < PrintVisibleNarrowWidthPoints Then safetyMultiplier += 0.06
             If availableWidthPoints > 0.0 AndAlso availableWidthPoints < PrintVisibleVeryNarrowWidthPoints Then safetyMultiplier += 0.04
             ' The per-line increase is capped at 0.14, which it reaches at about 21.6 lines.
             If estimatedLines > 6.0 Then safetyMultiplier += Math.Min(0.14, (estimatedLines - 6.0) * 0.009)
             If estimatedLines > 18.0 Then safetyMultiplier += 0.05
             If estimatedLines > 40.0 Then safetyMultiplier += 0.04

             ' The clamp keeps the result within the base and maximum constants, whatever the
             ' bonuses add up to.
             Return Math.Max(PrintVisibleBaseSafetyMultiplier, Math.Min(PrintVisibleMaximumSafetyMultiplier, safetyMultiplier))
         End Function

         ''' <summary>
         ''' Each row is allowed the maximum row height minus 6, with MinimumSafeTextHeightPoints as
         ''' a floor. If the requirement fits in the current rows, the current span is kept.
         ''' Otherwise the overflow plus 6 points is divided by a partial-fill height per added row
         ''' and rounded up. The result is never below the current span, or below 1.
         ''' </summary>
         Private Shared Function GetPrintVisibleRequiredRowSpan(ByVal requiredHeightPoints As Double,
                                                                ByVal safeDelta As Double,
                                                                ByVal currentTotalHeight As Double,
                                                                ByVal currentRowSpan As Integer) As Integer
             If requiredHeightPoints <= 0.0 Then Return 1

             Dim baseRowSpan As Integer = Math.Max(1, currentRowSpan)
             ' The usable height per row comes only from constants; the worksheet is not consulted
             ' here.
             Dim usablePageHeight As Double = Math.Max(MinimumSafeTextHeightPoints, MaximumExcelRowHeightPoints - 6.0)
             Dim currentUsableHeight As Double = usablePageHeight * baseRowSpan

             ' Text that fits in the existing span never grows it.
             If requiredHeightPoints <= currentUsableHeight Then
                 Return baseRowSpan
             End If

             Dim extraHeight As Double = requiredHeightPoints + 6.0 - currentUsableHeight
             If extraHeight <= 0.0 Then Return baseRowSpan

             Dim pageFillHeight As Double = Math.Max(MinimumSafeTextHeightPoints, usablePageHeight * PrintVisibleRowFillRatio)
             ' The added rows use only PrintVisibleRowFillRatio of a row's usable height, so more
             ' rows are added than a full fill would need.
             Dim additionalRows As Integer = CInt(Math.Ceiling(extraHeight / pageFillHeight))
             Return Math.Max(baseRowSpan, baseRowSpan + Math.Max(0, additionalRows))
         End Function

         ''' <summary>
         ''' Decides whether the row's content should be split into page segments. Missing input, a
         ''' non-positive requirement or no instructions give False.
         ''' </summary>
         Private Shared Function ShouldUsePrintVisiblePageSegments(ByVal ws As Excel.Worksheet,
                                                                   ByVal requiredHeightPoints As Double,
                                                                   ByVal rowInstructions As IList(Of OverflowMergeInstruction)) As Boolean
             If ws Is Nothing OrElse requiredHeightPoints <= 0.0 OrElse rowInstructions Is Nothing OrElse rowInstructions.Count = 0 Then Return False

             Dim printableHeight As Double = GetEstimatedPrintablePageHeightPoints(ws)
             ' With no known printable height, the test falls back to exceeding the maximum row
             ' height.
             If printableHeight <= 0.0 Then Return requiredHeightPoints > MaximumExcelRowHeightPoints

             ' The threshold is 88% of the printable height. Example: A4 portrait with 54/54/22/22
             ' margins gives 734 printable and a threshold of 645.92.
             Return requiredHeightPoints > printableHeight * 0.88
         End Function

         ''' <summary>
         ''' Row count for splitting content into page segments.
         ''' </summary>
         Private Shared Function GetPrintVisiblePageSegmentRowSpan(ByVal ws As Excel.Worksheet,
                                                                   ByVal requiredHeightPoints As Double,
                                                                   ByVal currentRowSpan As Integer) As Integer
             ' A non-positive requirement keeps the current span, raised to at least 1.
             If requiredHeightPoints <= 0.0 Then Return Math.Max(1, currentRowSpan)

             Dim pageSegmentHeightLimit As Double = GetPrintVisiblePageSegmentHeightLimitPoints(ws)
             If pageSegmentHeightLimit <= 0.0 Then Return Math.Max(1, currentRowSpan)

             ' Six points are added before dividing, so a requirement exactly equal to a multiple
             ' of the limit still rounds up to an extra row.
             Dim effectiveRequiredHeight As Double = requiredHeightPoints + 6.0
             ' The result is never below the current span. Example: required 900 and limit 300
             ' give ceil(906 / 300) = 4 rows.
             Return Math.Max(Math.Max(1, currentRowSpan), CInt(Math.Ceiling(effectiveRequiredHeight / pageSegmentHeightLimit)))
         End Function

         ''' <summary>
         ''' Derives the height one page segment may take from the printable page height.
         ''' </summary>
         Private Shared Function GetPrintVisiblePageSegmentHeightLimitPoints(ByVal ws As Excel.Worksheet) As Double
             Dim printableHeight As Double = GetEstimatedPrintablePageHeightPoints(ws)
             ' When the printable height is unknown, the maximum segment height is used directly.
             If printableHeight <= 0.0 Then Return PrintVisiblePageSegmentMaximumHeightPoints

             ' The limit is 42% of the printable height, clamped to 180–300 and never above 403.5.
             ' Example: 734 × 0.42 gives 308.28, clamped to 300.
             Dim limitHeight As Double = printableHeight * PrintVisiblePageSegmentFillRatio
             limitHeight = Math.Max(PrintVisiblePageSegmentMinimumHeightPoints, limitHeight)
             limitHeight = Math.Min(PrintVisiblePageSegmentMaximumHeightPoints, limitHeight)
             Return Math.Min(MaximumExcelRowHeightPoints - 6.0, limitHeight)
         End Function

         ''' <summary>
         ''' Paper height minus the top and bottom margins, in points. 0 means the sheet or its page
         ''' setup could not be read.
         ''' </summary>
         Private Shared Function GetEstimatedPrintablePageHeightPoints(ByVal ws As Excel.Worksheet) As Double
             If ws Is Nothing Then Return 0.0

             Try
                 Dim pageSetup As Excel.PageSetup = ws.PageSetup
                 Dim paperHeightPoints As Double = GetPaperHeightPoints(pageSetup)
                 ' A paper height of 0 is passed on as unknown instead of being turned into
                 ' negative space.
                 If paperHeightPoints <= 0.0 Then Return 0.0

                 Dim topMargin As Double = 0.0
                 Dim bottomMargin As Double = 0.0
                 Dim headerMargin As Double = 0.0
                 Dim footerMargin As Double = 0.0

                 ' Each margin is read on its own. One that fails stays 0 and simply is not
                 ' subtracted.
                 Try
                     topMargin = CDbl(pageSetup.TopMargin)
                 Catch
                 End Try
                 Try
                     bottomMargin = CDbl(pageSetup.BottomMargin)
                 Catch
                 End Try
                 Try
                     headerMargin = CDbl(pageSetup.HeaderMargin)
                 Catch
                 End Try
                 Try
                     footerMargin = CDbl(pageSetup.FooterMargin)
                 Catch
                 End Try

                 ' Header and footer margins lie inside the top and bottom margins, so only the
                 ' top and bottom margins are subtracted.
                 ' The result is floored at 0, which callers read as "unknown".
                 Dim printableHeight As Double = paperHeightPoints - topMargin - bottomMargin
                 Return Math.Max(0.0, printableHeight)
             Catch
                 Return 0.0
             End Try
         End Function

         ''' <summary>
         ''' Returns the page's vertical extent in points from a fixed table of paper sizes.
         ''' </summary>
         Private Shared Function GetPaperHeightPoints(ByVal pageSetup As Excel.PageSetup) As Double
             If pageSetup Is Nothing Then Return 0.0

             ' Defaults to A4 portrait, used when PaperSize or Orientation cannot be read.
             Dim paperSize As Excel.XlPaperSize = Excel.XlPaperSize.xlPaperA4
             Dim orientation As Excel.XlPageOrientation = Excel.XlPageOrientation.xlPortrait

             Try
                 paperSize = pageSetup.PaperSize
             Catch
             End Try
             Try
                 orientation = pageSetup.Orientation
             Catch
             End Try

             Dim widthPoints As Double = 595.0
             Dim heightPoints As Double = 842.0

             Select Case paperSize
                 Case Excel.XlPaperSize.xlPaperLetter
                     widthPoints = 612.0
                     heightPoints = 792.0
                 Case Excel.XlPaperSize.xlPaperLegal
                     widthPoints = 612.0
                     heightPoints = 1008.0
                 Case Excel.XlPaperSize.xlPaperA3
                     widthPoints = 842.0
                     heightPoints = 1191.0
                 Case Excel.XlPaperSize.xlPaperA5
                     widthPoints = 420.0
                     heightPoints = 595.0
                 ' Any paper size not listed is measured as A4.
                 Case Else
                     widthPoints = 595.0
                     heightPoints = 842.0
             End Select

             ' In landscape the short side is vertical. Example: Letter landscape gives 612
             ' instead of 792.
             If orientation = Excel.XlPageOrientation.xlLandscape Then
                 Return widthPoints
             End If

             Return heightPoints
         End Function

         ''' <summary>
         ''' Greedily packs rows into pages up to 96% of the printable height and adds a manual
         ''' break before a row that would overflow a page already started. Example: with 734
         ''' printable the target is 704.64, so rows of 300 points get a break before every third
         ''' row. Merges crossing the new breaks are unmerged last, because they can only be found
         ''' after the breaks exist.
         ''' </summary>
         Private Shared Sub ApplyPrintVisiblePageBreaks(ByVal ws As Excel.Worksheet,
                                                        ByVal firstRow As Integer,
                                                        ByVal lastRow As Integer,
                                                        ByVal firstCol As Integer,
                                                        ByVal lastCol As Integer)
             If ws Is Nothing OrElse firstRow <= 0 OrElse lastRow < firstRow Then Return

             Dim usablePageHeight As Double = GetEstimatedPrintablePageHeightPoints(ws)
             ' If the printable height is unknown or too small, the sheet is left untouched: no
             ' breaks are cleared or added.
             If usablePageHeight <= MinimumSafeTextHeightPoints Then Return

             ' Pages are filled only to 96% of the printable height.
             Dim targetPageHeight As Double = Math.Max(MinimumSafeTextHeightPoints, usablePageHeight * 0.96)

             ' Old manual breaks in the range are removed first so the new layout is computed from
             ' scratch and does not mix with stale breaks.
             ClearManualHorizontalPageBreaks(ws, firstRow, lastRow)

             Dim currentPageHeight As Double = 0.0

             For rowIndex As Integer = firstRow To lastRow
                 Dim rowHeight As Double = 0.0
                 Try
                     rowHeight = CDbl(ws.Rows(rowIndex).RowHeight)
                 Catch
                     rowHeight = 0.0
                 End Try

                 ' Rows of zero height, and rows whose height cannot be read, neither add height
                 ' nor trigger a break.
                 If rowHeight <= 0.0 Then Continue For

                 ' No break is placed before the first row of the range or at the start of an
                 ' empty page. A failed HPageBreaks.Add is ignored but the count still restarts.
                 If rowIndex > firstRow AndAlso currentPageHeight > 0.0 AndAlso currentPageHeight + rowHeight > targetPageHeight Then
                     Try
                         ws.HPageBreaks.Add(ws.Rows(rowIndex))
                     Catch
                     End Try
                     currentPageHeight = 0.0
                 End If

                 ' A row at least as tall as a page resets the count. No manual break follows it
                 ' directly, and the next row starts a fresh count.
                 If rowHeight >= targetPageHeight Then
                     currentPageHeight = 0.0
                 Else
                     currentPageHeight += rowHeight
                 End If
             Next

             ' Works only on the given row and column range, after all breaks have been placed.
             UnmergeRangesCrossingManualPageBreaks(ws, firstRow, lastRow, firstCol, lastCol)
         End Sub
     End Class
End Namespace

#End Region
