' Decides whether worksheet grids, held as 2-D object arrays addressed by 1-based logical row and
' column numbers, look like structured forms with repeated header bands. It also builds a
' comparison copy in which wrapped text rows are folded into the record row above them, and scores
' how closely an old row matches a new row. Every decision rests on RowProfile: BuildRowProfile
' classifies each of a row's first 20 cells with the value predicates at the end of the class, and
' the header, record, data and continuation tests read those counts. The public functions are
' independent of each other and share no state; the only mutation happens on the cloned array
' inside BuildLogicalComparisonView.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

Namespace 工作表工具.工作表对比
    ''' <summary>
    ''' Static helper with heuristics that work on plain cell text; no worksheet object is touched.
    ''' </summary>
    Friend NotInheritable Class WorksheetCompareSmartStructureHelper
        ''' <summary>
        ''' Per-row tallies over at most the first 20 columns. One cell can raise several counts,
        ''' e.g. "12" is both a sequence and a measure, and a code-like value also counts as an
        ''' anchor.
        ''' </summary>
        Private Class RowProfile
            Public Property NonEmptyCount As Integer
            Public Property HeaderCellCount As Integer
            Public Property AnchorCount As Integer
            Public Property CodeCount As Integer
            Public Property SequenceCount As Integer
            Public Property MeasureCount As Integer
            Public Property LongTextCount As Integer
            ''' <summary>
            ''' One category letter per inspected column, empty cells included as "E", so the
            ''' position of the filled cells is part of the signature.
            ''' </summary>
            Public Property ShapeSignature As String = ""
        End Class

        ''' <summary>
        ''' Private constructor; all members are Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Scans at most the first 220 rows and counts header-like rows that have data below them,
        ''' plus empty, sparse and anchored rows. It then returns True by one of three routes: at
        ''' least two separate header bands, repeated headers with some supporting layout signal, or
        ''' one header with many text-bearing rows and an irregular top region.
        ''' </summary>
        Public Shared Function LooksLikeStructuredWorksheet(data As Object(,), rowCount As Integer, colCount As Integer) As Boolean
            If data Is Nothing OrElse rowCount <= 0 OrElse colCount <= 0 Then Return False

            Dim headerLikeCount As Integer = 0
            Dim distinctHeaderLikeCount As Integer = 0
            Dim recurringHeaderLikeCount As Integer = 0
            Dim emptyRowCount As Integer = 0
            Dim sparseRowCount As Integer = 0
            Dim anchoredRowCount As Integer = 0
            ' Starts far below row 1 so that a header-like row at row 1 already counts as a
            ' distinct band (1 - (-10) = 11 > 2).
            Dim lastHeaderLikeRow As Integer = -10
            Dim shapeSignatureCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

            For row = 1 To Math.Min(rowCount, 220)
                Dim rowProfile = BuildRowProfile(data, row, rowCount, colCount)
                If rowProfile.NonEmptyCount = 0 Then
                    emptyRowCount += 1
                    Continue For
                End If

                ' A row is sparse when at most half the columns are filled, with a minimum
                ' threshold of 1; with 7 columns that means 3 or fewer cells. NonEmptyCount never
                ' exceeds 20, so with 40 or more columns every non-empty row counts as sparse.
                If rowProfile.NonEmptyCount <= Math.Max(1, colCount \ 2) Then
                    sparseRowCount += 1
                End If

                If rowProfile.AnchorCount > 0 Then
                    anchoredRowCount += 1
                End If

                ' A header-like row only counts if a data-like row follows within six rows, so
                ' title or caption rows with nothing under them are ignored.
                If IsLikelyHeaderProfile(rowProfile) AndAlso HasFollowingDataRow(data, row, rowCount, colCount) Then
                    headerLikeCount += 1
                    ' Header rows no more than two rows apart count as one band, so a two-line
                    ' header is not counted twice. For example, headers at rows 1, 2 and 10 give
                    ' headerLikeCount 3 but distinctHeaderLikeCount 2.
                    If row - lastHeaderLikeRow > 2 Then
                        distinctHeaderLikeCount += 1
                    End If
                    lastHeaderLikeRow = row
                    ' Tallies header rows by shape so that headers repeated with the same column
                    ' layout can be detected.
                    If shapeSignatureCounts.ContainsKey(rowProfile.ShapeSignature) Then
                        shapeSignatureCounts(rowProfile.ShapeSignature) += 1
                    Else
                        shapeSignatureCounts(rowProfile.ShapeSignature) = 1
                    End If
                End If
            Next

            ' Sums only the signatures that occur at least twice. For example, {"HHHN": 2, "HHE":
            ' 1} gives 2.
            For Each signatureCount In shapeSignatureCounts.Values
                If signatureCount >= 2 Then
                    recurringHeaderLikeCount += signatureCount
                End If
            Next

            ' Two separate header bands are enough on their own. Repeated header rows that sit
            ' next to each other additionally need a recurring shape, an empty row, or at least
            ' three sparse rows.
            If distinctHeaderLikeCount >= 2 Then Return True
            If headerLikeCount >= 2 AndAlso
               (recurringHeaderLikeCount >= 2 OrElse emptyRowCount >= 1 OrElse sparseRowCount >= 3) Then
                Return True
            End If

            ' Last route: a single header is accepted only when at least 8 rows carry anchor text
            ' and the first six rows do not look like one plain header row over full rows.
            Return headerLikeCount >= 1 AndAlso anchoredRowCount >= 8 AndAlso
                   HasNonStandardTopRegion(data, rowCount, colCount)
        End Function

        ''' <summary>
        ''' True only when both grids pass the structured-layout test independently.
        ''' </summary>
        Public Shared Function AreBothStructuredWorksheets(oldData As Object(,), newData As Object(,),
                                                           oldRowCount As Integer, oldColCount As Integer,
                                                           newRowCount As Integer, newColCount As Integer) As Boolean
            Return LooksLikeStructuredWorksheet(oldData, oldRowCount, oldColCount) AndAlso
                   LooksLikeStructuredWorksheet(newData, newRowCount, newColCount)
        End Function

        ''' <summary>
        ''' Removes carriage returns and line feeds without inserting a space, so "a\r\nb" becomes
        ''' "ab". Other whitespace is kept, and Nothing yields "".
        ''' </summary>
        Public Shared Function NormalizeLayoutText(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace(vbCr, "").Replace(vbLf, "")
        End Function

        ''' <summary>
        ''' Works on a clone, so the caller's array never receives the merged text. Even for Nothing
        ''' or non-positive sizes a view is returned, wrapping the clone (possibly Nothing) with no
        ''' continuation rows. Unlike the structure test, every row up to rowCount is scanned.
        ''' </summary>
        Public Shared Function BuildLogicalComparisonView(data As Object(,), rowCount As Integer, colCount As Integer) As WorksheetLogicalComparisonView
            Dim comparisonData = CloneData(data)
            Dim view As New WorksheetLogicalComparisonView(comparisonData)

            If comparisonData Is Nothing OrElse rowCount <= 0 OrElse colCount <= 0 Then
                Return view
            End If

            ' activeRecordRow is the parent that continuation rows merge into. lastMergedRow is
            ' the last record or merged row, which bounds the gap. crossedHeaderBand records
            ' whether a header-like row has appeared since the last record or merge.
            Dim activeRecordRow As Integer = 0
            Dim lastMergedRow As Integer = 0
            Dim crossedHeaderBand As Boolean = False

            For row = 1 To rowCount
                Dim rowProfile = BuildRowProfile(comparisonData, row, rowCount, colCount)
                ' Each record-like row becomes the new parent and clears the header flag, so
                ' continuation rows always attach to the nearest record above them.
                If IsLikelyRecordProfile(rowProfile) Then
                    activeRecordRow = row
                    lastMergedRow = row
                    crossedHeaderBand = False
                    Continue For
                End If

                ' A candidate may be at most 24 rows after the last record or merged row. Because
                ' earlier merges already extended the parent's cells, later candidates are judged
                ' against the enlarged parent text.
                If activeRecordRow > 0 AndAlso lastMergedRow > 0 AndAlso
                   row - lastMergedRow <= 24 AndAlso
                   IsLikelyContinuationRow(comparisonData, activeRecordRow, row, rowCount, colCount, rowProfile, crossedHeaderBand) Then
                    MergeContinuationRow(comparisonData, activeRecordRow, row, rowCount, colCount)
                    view.ContinuationRows.Add(row)
                    ' Maps each folded row to its parent so results on the merged row can be
                    ' traced back; the folded row itself is now blank.
                    view.ContinuationParentRows(row) = activeRecordRow
                    lastMergedRow = row
                    Continue For
                End If

                ' Only rows that are neither records nor continuations reach this check; it opens
                ' the header-band route in IsLikelyContinuationRow.
                If IsLikelyHeaderProfile(rowProfile) Then
                    crossedHeaderBand = True
                End If

                ' After 24 rows without a record or merge, the chain is dropped. For example, with
                ' lastMergedRow 10, row 34 is still tried as a continuation first and resets the
                ' chain only if it fails.
                If lastMergedRow > 0 AndAlso row - lastMergedRow >= 24 Then
                    activeRecordRow = 0
                    lastMergedRow = 0
                    crossedHeaderBand = False
                End If
            Next

            Return view
        End Function

        ''' <summary>
        ''' Compares the cells named by matchedColPairs (old column, new column) and returns a
        ''' weighted match ratio. Anchor text weighs 4 and measures 0.65 (see GetCellWeight), and
        ''' cells empty on both sides are skipped. When anchor-bearing cells exist, the result is
        ''' raised toward their match rate. Any unequal cell caps the result at 0.94, so only fully
        ''' equal rows reach 1.
        ''' </summary>
        Public Shared Function ComputeAnchorWeightedRowSimilarity(oldData As Object(,), newData As Object(,),
                                                                  oldRowIndex As Integer, newRowIndex As Integer,
                                                                  oldRowCount As Integer, oldColCount As Integer,
                                                                  newRowCount As Integer, newColCount As Integer,
                                                                  matchedColPairs As List(Of Tuple(Of Integer, Integer)),
                                                                  normalizeValue As Func(Of String, String),
                                                                  valuesEqual As Func(Of String, String, Boolean)) As Double
            If matchedColPairs Is Nothing OrElse matchedColPairs.Count = 0 Then Return 0

            Dim weightedMatchSum As Double = 0
            Dim weightedCompareSum As Double = 0
            Dim weightedAnchorMatchSum As Double = 0
            Dim weightedAnchorCompareSum As Double = 0
            Dim hasMeaningfulDifference As Boolean = False

            For Each colPair In matchedColPairs
                Dim oldValue = GetCellString(oldData, oldRowIndex, colPair.Item1, oldRowCount, oldColCount)
                Dim newValue = GetCellString(newData, newRowIndex, colPair.Item2, newRowCount, newColCount)
                ' A custom normalizeValue must return a non-null string, because its length is
                ' read next.
                Dim oldNorm = If(normalizeValue Is Nothing, NormalizeText(oldValue), normalizeValue(oldValue))
                Dim newNorm = If(normalizeValue Is Nothing, NormalizeText(newValue), normalizeValue(newValue))
                If oldNorm.Length = 0 AndAlso newNorm.Length = 0 Then Continue For

                Dim cellWeight = GetCellWeight(oldNorm, newNorm, colPair.Item1, colPair.Item2)
                weightedCompareSum += cellWeight
                ' The default comparison uses the normalized strings, but a supplied valuesEqual
                ' receives the cell text (already trimmed by GetCellString) instead.
                Dim isEqual = If(valuesEqual Is Nothing, String.Equals(oldNorm, newNorm, StringComparison.Ordinal), valuesEqual(oldValue, newValue))
                If isEqual Then weightedMatchSum += cellWeight
                If Not isEqual Then hasMeaningfulDifference = True

                ' A cell counts toward anchor similarity only if both sides hold identity-anchor
                ' text, so an anchor that was blanked on one side affects only the overall ratio.
                If IsIdentityAnchorValue(oldNorm, colPair.Item1) AndAlso
                   IsIdentityAnchorValue(newNorm, colPair.Item2) Then
                    weightedAnchorCompareSum += cellWeight
                    If isEqual Then
                        weightedAnchorMatchSum += cellWeight
                    End If
                End If
            Next

            ' Every pair was empty on both sides, so there is no evidence and the result is 0.
            If weightedCompareSum <= 0 Then Return 0

            Dim overallSimilarity = weightedMatchSum / weightedCompareSum
            If weightedAnchorCompareSum <= 0 Then
                Return If(hasMeaningfulDifference, Math.Min(overallSimilarity, 0.94), overallSimilarity)
            End If

            Dim anchorSimilarity = weightedAnchorMatchSum / weightedAnchorCompareSum
            ' Example: an equal anchor cell (weight 4) and an unequal "-5" measure cell in column
            ' 5 (weight 0.65). Overall = 4/4.65 ≈ 0.860 and anchor similarity = 1, so the blend is
            ' max(0.860, 0.9 + 0.086) = 0.986, which the difference cap then lowers to 0.94.
            Dim similarity = Math.Max(overallSimilarity, anchorSimilarity * 0.9 + overallSimilarity * 0.1)

            Return If(hasMeaningfulDifference, Math.Min(similarity, 0.94), similarity)
        End Function

        ''' <summary>
        ''' True when both rows look like records and at least one of the first three columns, on
        ''' both sides, holds an equal, non-empty, stable identity value, i.e. code-like text or six
        ''' or more digits. For example, "A-1024" on both sides matches, while "1024" does not.
        ''' </summary>
        Public Shared Function HaveSameStableRecordIdentity(oldData As Object(,), newData As Object(,),
                                                            oldRowIndex As Integer, newRowIndex As Integer,
                                                            oldRowCount As Integer, oldColCount As Integer,
                                                            newRowCount As Integer, newColCount As Integer,
                                                            matchedColPairs As List(Of Tuple(Of Integer, Integer)),
                                                            normalizeValue As Func(Of String, String),
                                                            valuesEqual As Func(Of String, String, Boolean)) As Boolean
            If matchedColPairs Is Nothing OrElse matchedColPairs.Count = 0 Then Return False

            If Not IsLikelyRecordProfile(BuildRowProfile(oldData, oldRowIndex, oldRowCount, oldColCount)) Then Return False
            If Not IsLikelyRecordProfile(BuildRowProfile(newData, newRowIndex, newRowCount, newColCount)) Then Return False

            For Each colPair In matchedColPairs
                ' Identity is only sought near the left edge; a pair is skipped if either of its
                ' columns lies beyond column 3.
                If colPair.Item1 > 3 OrElse colPair.Item2 > 3 Then Continue For

                Dim oldValue = GetCellString(oldData, oldRowIndex, colPair.Item1, oldRowCount, oldColCount)
                Dim newValue = GetCellString(newData, newRowIndex, colPair.Item2, newRowCount, newColCount)
                Dim oldNorm = If(normalizeValue Is Nothing, NormalizeText(oldValue), normalizeValue(oldValue))
                Dim newNorm = If(normalizeValue Is Nothing, NormalizeText(newValue), normalizeValue(newValue))
                ' Unlike the similarity score, a value empty on only one side is skipped as well,
                ' so a blank cell can neither prove nor disprove identity.
                If oldNorm.Length = 0 OrElse newNorm.Length = 0 Then Continue For

                Dim isEqual = If(valuesEqual Is Nothing, String.Equals(oldNorm, newNorm, StringComparison.Ordinal), valuesEqual(oldValue, newValue))
                If isEqual AndAlso IsStableRecordIdentityValue(oldNorm) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Both rows must independently pass the record-row test.
        ''' </summary>
        Public Shared Function AreBothLikelyRecordRows(oldData As Object(,), newData As Object(,),
                                                       oldRowIndex As Integer, newRowIndex As Integer,
                                                       oldRowCount As Integer, oldColCount As Integer,
                                                       newRowCount As Integer, newColCount As Integer) As Boolean
            Return IsLikelyRecordProfile(BuildRowProfile(oldData, oldRowIndex, oldRowCount, oldColCount)) AndAlso
                   IsLikelyRecordProfile(BuildRowProfile(newData, newRowIndex, newRowCount, newColCount))
        End Function

        ''' <summary>
        ''' Inspects at most 20 columns. Rows outside 1..rowCount read as empty, giving a zero
        ''' profile whose signature is all "E".
        ''' </summary>
        Private Shared Function BuildRowProfile(data As Object(,), rowIndex As Integer, rowCount As Integer, colCount As Integer) As RowProfile
            Dim profile As New RowProfile()
            Dim shapeChars As New List(Of String)

            For col = 1 To Math.Min(colCount, 20)
                Dim cellValue = GetCellString(data, rowIndex, col, rowCount, colCount)
                Dim cellCategory = GetCellCategory(cellValue)
                shapeChars.Add(cellCategory)
                ' The category is added before the empty check, so empty cells still occupy a
                ' position in the signature.
                If cellValue.Length = 0 Then Continue For

                profile.NonEmptyCount += 1
                If IsAnchorValue(cellValue) Then profile.AnchorCount += 1
                If IsCodeLikeValue(cellValue) Then profile.CodeCount += 1
                If IsSequenceLike(cellValue) Then profile.SequenceCount += 1
                If IsLikelyMeasureValue(cellValue) Then profile.MeasureCount += 1
                If IsHeaderCellLike(cellValue) Then profile.HeaderCellCount += 1
                If IsLongTextValue(cellValue) Then profile.LongTextCount += 1
            Next

            ' For example, a row "Item", "Qty", "", "3" gives "HHEN"; SE-style mixes show where
            ' numbers sit.
            profile.ShapeSignature = String.Join("", shapeChars.ToArray())
            Return profile
        End Function

        ''' <summary>
        ''' A header row has at least two header-like text cells, no code values, few numbers and
        ''' little long text. With 5 filled cells, measureLimit = max(1, floor(1.75)) = 1, and the
        ''' final test 5 - measures &gt;= max(2, 4) also allows at most one number.
        ''' </summary>
        Private Shared Function IsLikelyHeaderProfile(profile As RowProfile) As Boolean
            If profile Is Nothing OrElse profile.NonEmptyCount < 2 Then Return False

            Dim measureLimit = Math.Max(1, CInt(Math.Floor(profile.NonEmptyCount * 0.35)))
            If profile.MeasureCount > measureLimit Then Return False
            If profile.CodeCount > 0 Then Return False
            ' A lone sequence number, such as a column index, is tolerated, but together with any
            ' other numeric cell the row reads as data. A single "12" already counts twice and is
            ' rejected here.
            If profile.SequenceCount > 0 AndAlso profile.SequenceCount + profile.MeasureCount >= 2 Then Return False
            If profile.HeaderCellCount < 2 Then Return False
            ' Allows long text in at most half the header cells, with a minimum of one; 4 header
            ' cells allow 2 long texts.
            If profile.LongTextCount > Math.Max(1, profile.HeaderCellCount \ 2) Then Return False

            Return profile.NonEmptyCount - profile.MeasureCount >= Math.Max(2, profile.NonEmptyCount - 1)
        End Function

        ''' <summary>
        ''' Needs at least 3 filled cells, at least one anchor, and at least two code, sequence or
        ''' measure hits. One cell can supply two hits: "Bolt", "steel", "12" passes because "12" is
        ''' both a sequence and a measure.
        ''' </summary>
        Private Shared Function IsLikelyRecordProfile(profile As RowProfile) As Boolean
            If profile Is Nothing OrElse profile.NonEmptyCount < 3 Then Return False
            If IsLikelyHeaderProfile(profile) Then Return False
            Dim recordEvidenceCount = profile.CodeCount + profile.SequenceCount + profile.MeasureCount
            Return profile.AnchorCount > 0 AndAlso recordEvidenceCount >= 2
        End Function

        ''' <summary>
        ''' A continuation row is a small text-only row whose filled cells all lie under long parent
        ''' text. It is accepted if the numbering continues from the parent, if it sits directly
        ''' below the parent with long text throughout, or if a header band intervened and it holds
        ''' a single long cell.
        ''' </summary>
        Private Shared Function IsLikelyContinuationRow(data As Object(,),
                                                        parentRow As Integer,
                                                        candidateRow As Integer,
                                                        rowCount As Integer,
                                                        colCount As Integer,
                                                        candidateProfile As RowProfile,
                                                        crossedHeaderBand As Boolean) As Boolean
            If parentRow <= 0 OrElse candidateRow <= parentRow Then Return False
            If candidateProfile Is Nothing OrElse candidateProfile.NonEmptyCount <= 0 Then Return False
            If IsLikelyHeaderProfile(candidateProfile) OrElse IsLikelyRecordProfile(candidateProfile) Then Return False
            ' Any number-like or code-like cell disqualifies the row, so short data rows are never
            ' folded.
            If candidateProfile.CodeCount > 0 OrElse candidateProfile.SequenceCount > 0 OrElse candidateProfile.MeasureCount > 0 Then Return False

            Dim parentProfile = BuildRowProfile(data, parentRow, rowCount, colCount)
            If Not IsLikelyRecordProfile(parentProfile) Then Return False

            ' The candidate may fill at most half as many cells as the parent, clamped to 1..3:
            ' parent 3 allows 1, parent 4 allows 2, parent 9 allows 3.
            Dim maxCandidateFilledCells = Math.Max(1, Math.Min(3, parentProfile.NonEmptyCount \ 2))
            If candidateProfile.NonEmptyCount > maxCandidateFilledCells Then Return False

            Dim matchedTextCellCount As Integer = 0
            Dim longTextMatchedCellCount As Integer = 0
            Dim hasSequenceSignal As Boolean = False

            ' Scans every column, not just the first 20 the profile covers.
            For col = 1 To colCount
                Dim candidateValue = GetCellString(data, candidateRow, col, rowCount, colCount)
                If candidateValue.Length = 0 Then Continue For

                Dim parentValue = GetCellString(data, parentRow, col, rowCount, colCount)
                ' Each filled candidate cell must sit under a filled parent cell; otherwise the
                ' row is a new record, not wrapped text.
                If parentValue.Length = 0 Then Return False

                If IsCodeLikeValue(candidateValue) OrElse IsSequenceLike(candidateValue) OrElse IsLikelyMeasureValue(candidateValue) OrElse
                   Not HasLetterOrChinese(candidateValue) Then
                    Return False
                End If

                ' Wrapped text needs a parent cell of at least 8 characters and a candidate cell
                ' of at least 4.
                If parentValue.Length < 8 OrElse candidateValue.Length < 4 Then Return False

                matchedTextCellCount += 1
                If parentValue.Length >= 16 AndAlso candidateValue.Length >= 8 Then
                    longTextMatchedCellCount += 1
                End If
                If HasSequentialNumbering(parentValue, candidateValue) Then
                    hasSequenceSignal = True
                End If
            Next

            ' Any filled cell beyond column 20 is counted here but not in the profile, so such a
            ' row fails this equality.
            If matchedTextCellCount <> candidateProfile.NonEmptyCount Then Return False
            ' Continued numbering such as "2." after "1." is the strongest signal and works across
            ' the whole 24-row window.
            If hasSequenceSignal Then Return True

            If candidateRow - parentRow = 1 AndAlso longTextMatchedCellCount = matchedTextCellCount Then
                Return True
            End If

            ' After a header band, only a single long text cell (parent at least 16 characters,
            ' candidate at least 8) may still attach to the old record.
            Return crossedHeaderBand AndAlso candidateProfile.NonEmptyCount = 1 AndAlso longTextMatchedCellCount = 1
        End Function

        ''' <summary>
        ''' Takes the last numbered item in the parent and the first in the continuation. An item is
        ''' 1 to 3 digits followed by a period, colon or enumeration mark, in ASCII or full-width
        ''' form. It returns True only when the continuation number is exactly one higher: parent
        ''' "1. a\n2. b" with continuation "3. c" matches.
        ''' </summary>
        Private Shared Function HasSequentialNumbering(parentText As String, continuationText As String) As Boolean
            Dim parentMatches = Regex.Matches(If(parentText, ""), "(?:^|[\r\n])\s*(\d{1,3})\s*[\.．、:：]", RegexOptions.Multiline)
            ' With Multiline, ^ also matches after any line break, so the first numbered line
            ' anywhere in the continuation is used, not only one at its very start.
            Dim continuationMatch = Regex.Match(If(continuationText, ""), "^\s*(\d{1,3})\s*[\.．、:：]", RegexOptions.Multiline)
            If parentMatches.Count = 0 OrElse Not continuationMatch.Success Then Return False

            Dim parentNumber As Integer = 0
            Dim continuationNumber As Integer = 0
            If Not Integer.TryParse(parentMatches(parentMatches.Count - 1).Groups(1).Value, parentNumber) Then Return False
            If Not Integer.TryParse(continuationMatch.Groups(1).Value, continuationNumber) Then Return False

            Return continuationNumber = parentNumber + 1
        End Function

        ''' <summary>
        ''' Appends each non-blank continuation cell to the parent cell with a line feed between
        ''' them, using the untrimmed text, then blanks every cell of the continuation row.
        ''' Whitespace-only cells are blanked without being appended.
        ''' </summary>
        Private Shared Sub MergeContinuationRow(data As Object(,), parentRow As Integer, continuationRow As Integer, rowCount As Integer, colCount As Integer)
            For col = 1 To colCount
                Dim continuationValue = GetCellString(data, continuationRow, col, rowCount, colCount)
                If continuationValue.Length > 0 Then
                    continuationValue = GetRawCellString(data, continuationRow, col, rowCount, colCount)
                    Dim parentValue = GetRawCellString(data, parentRow, col, rowCount, colCount)
                    SetCellValue(data, parentRow, col, parentValue & vbLf & continuationValue)
                End If

                SetCellValue(data, continuationRow, col, Nothing)
            Next
        End Sub

        Private Shared Function CloneData(data As Object(,)) As Object(,)
            If data Is Nothing Then Return Nothing
            ' Array.Clone keeps the dimensions and lower bounds. The cell objects themselves are
            ' shared, but merges only replace array slots, so the source array's slots stay
            ' unchanged.
            Return CType(data.Clone(), Object(,))
        End Function

        ''' <summary>
        ''' Converts 1-based logical indexes to the array's own bounds. Writes outside the array are
        ''' silently dropped; rowCount and colCount are not consulted here.
        ''' </summary>
        Private Shared Sub SetCellValue(data As Object(,), rowIndex As Integer, colIndex As Integer, value As Object)
            If data Is Nothing OrElse rowIndex < 1 OrElse colIndex < 1 Then Return

            Dim arrayRow = rowIndex - 1 + data.GetLowerBound(0)
            Dim arrayCol = colIndex - 1 + data.GetLowerBound(1)
            If arrayRow > data.GetUpperBound(0) OrElse arrayCol > data.GetUpperBound(1) Then Return

            data(arrayRow, arrayCol) = value
        End Sub

        ''' <summary>
        ''' Looks at most six rows ahead. Empty rows are skipped but still use up the window, and
        ''' header-like rows do not end the search.
        ''' </summary>
        Private Shared Function HasFollowingDataRow(data As Object(,), rowIndex As Integer, rowCount As Integer, colCount As Integer) As Boolean
            For nextRow = rowIndex + 1 To Math.Min(rowCount, rowIndex + 6)
                Dim profile = BuildRowProfile(data, nextRow, rowCount, colCount)
                If profile.NonEmptyCount = 0 Then Continue For
                If Not IsLikelyHeaderProfile(profile) AndAlso IsLikelyDataProfile(profile) Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Data rows need at least two filled cells. Any number, code or sequence cell is enough; a
        ''' text-only row qualifies only if it has anchor text and at least one cell that is not
        ''' header-like.
        ''' </summary>
        Private Shared Function IsLikelyDataProfile(profile As RowProfile) As Boolean
            If profile Is Nothing OrElse profile.NonEmptyCount < 2 Then Return False
            If profile.MeasureCount > 0 OrElse profile.CodeCount > 0 OrElse profile.SequenceCount > 0 Then Return True
            Return profile.AnchorCount > 0 AndAlso profile.HeaderCellCount < profile.NonEmptyCount
        End Function

        ''' <summary>
        ''' Inspects only the first six rows, which is where titles, notes and multi-line headers
        ''' sit.
        ''' </summary>
        Private Shared Function HasNonStandardTopRegion(data As Object(,), rowCount As Integer, colCount As Integer) As Boolean
            Dim inspectedRows As Integer = Math.Min(rowCount, 6)
            Dim nonEmptyRowCount As Integer = 0
            Dim headerLikeRowCount As Integer = 0
            Dim sparseOrNumericRowCount As Integer = 0

            For row = 1 To inspectedRows
                Dim profile = BuildRowProfile(data, row, rowCount, colCount)
                If profile.NonEmptyCount = 0 Then Continue For

                nonEmptyRowCount += 1
                If IsLikelyHeaderProfile(profile) Then headerLikeRowCount += 1
                ' A row is irregular when fewer than half the columns are filled (minimum 2), or
                ' when all its filled cells are numbers or sequences.
                If profile.NonEmptyCount < Math.Max(2, colCount \ 2) OrElse profile.MeasureCount + profile.SequenceCount >= profile.NonEmptyCount Then
                    sparseOrNumericRowCount += 1
                End If
            Next

            ' Needs more than one filled top row, and then either a header-like count other than
            ' exactly one or any irregular row. For example, a sparse title row above a header row
            ' returns True.
            Return nonEmptyRowCount > 1 AndAlso
                   (headerLikeRowCount <> 1 OrElse sparseOrNumericRowCount > 0)
        End Function

        ''' <summary>
        ''' The weight comes from the old value, or from the new value when the old one is empty.
        ''' For example, "1.5" gets 2.0 in column 1 or 2, but in column 5 it falls through to the
        ''' measure weight of 0.65.
        ''' </summary>
        Private Shared Function GetCellWeight(oldNorm As String, newNorm As String, oldColIndex As Integer, newColIndex As Integer) As Double
            Dim referenceValue = If(oldNorm.Length > 0, oldNorm, newNorm)
            If IsAnchorValue(referenceValue) Then Return 4.0
            If IsCodeLikeValue(referenceValue) Then Return 3.2
            If IsSequenceLike(referenceValue) AndAlso Math.Min(oldColIndex, newColIndex) <= 2 Then Return 2.0
            If IsLikelyMeasureValue(referenceValue) Then Return 0.65
            Return 1.0
        End Function

        ''' <summary>
        ''' Anchor text contains a CJK ideograph, two or more consecutive Latin letters, or a
        ''' code-like token. Single letters and pure numbers are not anchors.
        ''' </summary>
        Private Shared Function IsAnchorValue(value As String) As Boolean
            Dim normalized = If(value, "").Trim()
            If normalized.Length = 0 Then Return False

            If Regex.IsMatch(normalized, "[\u4e00-\u9fff]") Then Return True
            If Regex.IsMatch(normalized, "[A-Za-z]{2,}") Then Return True
            If IsCodeLikeValue(normalized) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Also treats sequence numbers in the first two columns as identity anchors, where they
        ''' usually act as item numbers.
        ''' </summary>
        Private Shared Function IsIdentityAnchorValue(value As String, colIndex As Integer) As Boolean
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return False
            If IsAnchorValue(normalized) Then Return True
            Return colIndex <= 2 AndAlso IsSequenceLike(normalized)
        End Function

        ''' <summary>
        ''' A header cell is short text that is not a number, sequence, code or long text. It
        ''' contains letters or CJK characters, or is 1 to 20 characters without digits or
        ''' whitespace, such as "@".
        ''' </summary>
        Private Shared Function IsHeaderCellLike(value As String) As Boolean
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return False
            If IsLikelyMeasureValue(normalized) OrElse IsSequenceLike(normalized) OrElse IsCodeLikeValue(normalized) Then Return False
            If IsLongTextValue(normalized) Then Return False
            Return HasLetterOrChinese(normalized) OrElse Regex.IsMatch(normalized, "^[^\d\s]{1,20}$")
        End Function

        ''' <summary>
        ''' Long text is either more than 36 characters, or contains a comma, semicolon, colon or
        ''' full-width period followed by at least 8 more characters, which marks a sentence rather
        ''' than a label.
        ''' </summary>
        Private Shared Function IsLongTextValue(value As String) As Boolean
            Dim normalized = NormalizeText(value)
            If normalized.Length > 36 Then Return True
            Return Regex.IsMatch(normalized, "[，,。；;：:].{8,}")
        End Function

        Private Shared Function HasLetterOrChinese(value As String) As Boolean
            Return Regex.IsMatch(If(value, ""), "[\u4e00-\u9fffA-Za-z]")
        End Function

        ''' <summary>
        ''' At least 3 characters and not a plain number or sequence. It must either mix letters and
        ''' digits using only - _ . / as separators (e.g. "AB-12"), or be digit groups joined by - _
        ''' / (e.g. "12-34").
        ''' </summary>
        Private Shared Function IsCodeLikeValue(value As String) As Boolean
            Dim normalized = NormalizeText(value)
            If normalized.Length < 3 Then Return False
            If IsPlainNumericMeasureValue(normalized) Then Return False
            If IsSequenceLike(normalized) Then Return False
            If Regex.IsMatch(normalized, "^(?=.*[A-Za-z])(?=.*\d)[A-Za-z0-9\-_./]+$") Then Return True
            Return Regex.IsMatch(normalized, "^\d+([\-_/]\d+)+$")
        End Function

        ''' <summary>
        ''' Stable identities are code-like tokens or runs of six or more digits; shorter numbers
        ''' are too likely to repeat across rows.
        ''' </summary>
        Private Shared Function IsStableRecordIdentityValue(value As String) As Boolean
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return False
            If IsCodeLikeValue(normalized) Then Return True
            Return Regex.IsMatch(normalized, "^\d{6,}$")
        End Function

        ''' <summary>
        ''' Order matters: "12" is both a sequence and a measure but is reported as "S", and
        ''' code-like text is reported as "C" before it can count as an anchor.
        ''' </summary>
        Private Shared Function GetCellCategory(value As String) As String
            Dim normalized = NormalizeText(value)
            If normalized.Length = 0 Then Return "E"
            If IsSequenceLike(normalized) Then Return "S"
            If IsCodeLikeValue(normalized) Then Return "C"
            If IsLikelyMeasureValue(normalized) Then Return "N"
            If IsHeaderCellLike(normalized) Then Return "H"
            If IsAnchorValue(normalized) Then Return "A"
            Return "O"
        End Function

        ''' <summary>
        ''' Matches dotted numbering like "1" or "1.2.3"; plain decimals such as "3.5" match too.
        ''' </summary>
        Private Shared Function IsSequenceLike(value As String) As Boolean
            Return Regex.IsMatch((If(value, "")).Trim(), "^\d+(\.\d+)*$")
        End Function

        ''' <summary>
        ''' "/" and "-" are treated as placeholders in numeric columns.
        ''' </summary>
        Private Shared Function IsLikelyMeasureValue(value As String) As Boolean
            Dim normalized = (If(value, "")).Trim()
            If normalized = "/" OrElse normalized = "-" Then Return True
            Return IsPlainNumericMeasureValue(normalized)
        End Function

        ''' <summary>
        ''' Optional sign, optional decimal part and optional percent sign, e.g. "-3.5%"; thousands
        ''' separators do not match.
        ''' </summary>
        Private Shared Function IsPlainNumericMeasureValue(value As String) As Boolean
            Return Regex.IsMatch((If(value, "")).Trim(), "^[+-]?\d+(\.\d+)?%?$")
        End Function

        Private Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Trim()
        End Function

        ''' <summary>
        ''' Trimmed cell text; every classification goes through this, while merging uses the raw
        ''' form.
        ''' </summary>
        Private Shared Function GetCellString(data As Object(,), rowIndex As Integer, colIndex As Integer, rowCount As Integer, colCount As Integer) As String
            Return GetRawCellString(data, rowIndex, colIndex, rowCount, colCount).Trim()
        End Function

        ''' <summary>
        ''' Logical coordinates must fall within both rowCount/colCount and the array bounds;
        ''' anything outside, a Nothing cell, or an exception while reading gives "".
        ''' </summary>
        Private Shared Function GetRawCellString(data As Object(,), rowIndex As Integer, colIndex As Integer, rowCount As Integer, colCount As Integer) As String
            If data Is Nothing Then Return ""
            If rowIndex < 1 OrElse colIndex < 1 OrElse rowIndex > rowCount OrElse colIndex > colCount Then Return ""

            Try
                Dim arrayRow = rowIndex - 1 + data.GetLowerBound(0)
                Dim arrayCol = colIndex - 1 + data.GetLowerBound(1)
                If arrayRow > data.GetUpperBound(0) OrElse arrayCol > data.GetUpperBound(1) Then Return ""

                Dim value = data(arrayRow, arrayCol)
                If value Is Nothing Then Return ""
                Return value.ToString()
            Catch
                Return ""
            End Try
        End Function
    End Class
End Namespace
