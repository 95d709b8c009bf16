' Produces one supplier's sub unit prices from main unit prices by applying small deterministic
' deviations, then making each higher main price within a group get a strictly higher sub price
' and giving rows that share an item key one price. Generate filters and sorts the rows, splits
' them by group key, and hands each sorted group to GenerateGroup. GenerateGroup drafts prices,
' syncs duplicates, then corrects and validates ordering. On failure it retries with a narrower
' rate and finally uses a near-flat fallback. All randomness comes from hashing text keys with the
' supplier index, so the same rows and index give the same quote every run.
Imports System.Globalization

Namespace 零星工具箱.随机数报价

''' <summary>
''' 随机数报价生成核心引擎。
''' 支持单主单价、分组单调递增、同项一致性，以及集中式确定性降级策略。
''' </summary>
Public Class RandomQuoteConstrainedPricingEngine
    ''' <summary>
    ''' Half-width of the allowed deviation on the first attempt: a main price of 100.00 may get a
    ''' sub price from 97.00 to 103.00.
    ''' </summary>
    Private Const DefaultRate As Decimal = 0.03D
    ''' <summary>
    ''' Floor for the shrinking rate, also used as the fallback's ceiling rate; over ten attempts
    ''' with a 0.85 step the rate only falls to about 0.00695, so the floor is not reached there.
    ''' </summary>
    Private Const MinimumRate As Decimal = 0.002D
    Private Const MaxAttempts As Integer = 10

    Public Function Generate(rows As IEnumerable(Of RandomQuoteSourceRow), Optional supplierIndex As Integer = 1) As RandomQuoteGenerationResult
        Dim result As New RandomQuoteGenerationResult()
        ' Rows without a positive main price or with zero quantity never reach a group and are not
        ' counted in SourceRowCount. The RowIndex sort decides the order in which groups are first
        ' met, and so the order in which their rows are appended.
        Dim sourceRows = rows.Where(Function(r) r IsNot Nothing AndAlso r.MainUnitPrice > 0D AndAlso r.Quantity <> 0D).OrderBy(Function(r) r.RowIndex).ToList()
        result.SourceRowCount = sourceRows.Count
        If sourceRows.Count = 0 Then Return result

        ' Within a group, rows are ordered by main price, then spec score, then row index; the
        ' correction and validation passes depend on this order, since each rise in main price
        ' starts a new tier. A null group key joins the empty-key group.
        For Each groupRows In sourceRows.GroupBy(Function(r) If(r.GroupKey, "")).
            Select(Function(g) g.OrderBy(Function(r) r.MainUnitPrice).ThenBy(Function(r) r.SpecScore).ThenBy(Function(r) r.RowIndex).ToList())

            GenerateGroup(groupRows, supplierIndex, result)
        Next

        result.GeneratedRowCount = result.Rows.Count
        result.CorrectedRowCount = result.Rows.Where(Function(r) r.WasCorrected).Count()
        ' Taken after every group is appended; skipped is source minus generated, floored at zero.
        result.SkippedRowCount = Math.Max(0, result.SourceRowCount - result.GeneratedRowCount)
        Return result
    End Function

    ''' <summary>
    ''' RowIndex must be unique within the group, because every pass indexes rows by it with
    ''' ToDictionary.
    ''' </summary>
    Private Sub GenerateGroup(groupRows As List(Of RandomQuoteSourceRow), supplierIndex As Integer, result As RandomQuoteGenerationResult)
        If groupRows Is Nothing OrElse groupRows.Count = 0 Then Return

        Dim rate = DefaultRate
        Dim generated As List(Of RandomQuoteGeneratedRow) = Nothing
        Dim corrected = False

        ' Each attempt starts from fresh draft rows, so raises made by a failed correction do not
        ' carry over. The rate shrinks by 15% per failure (0.03, 0.0255, 0.021675, ...), pulling
        ' sub prices toward their main prices and so toward main-price order.
        For attempt = 1 To MaxAttempts
            generated = CreateDraftRows(groupRows, supplierIndex, rate)
            ApplySameItemConsistency(groupRows, generated)
            corrected = ApplyMonotonicCorrection(groupRows, generated, rate)
            If corrected Then Exit For
            rate = Math.Max(MinimumRate, rate * 0.85D)
        Next

        ' The fallback applies one factor within 0.2% of 1 to the whole group. Its correction
        ' result is not checked, and the rows are appended as they are, all flagged corrected.
        If Not corrected Then
            generated = CreateConservativeRows(groupRows, supplierIndex)
            ApplySameItemConsistency(groupRows, generated)
            ApplyMonotonicCorrection(groupRows, generated, MinimumRate)
        End If

        For Each row In generated
            result.Rows.Add(row)
        Next
    End Sub

    ''' <summary>
    ''' Each row gets its own factor; the price is rounded to cents and held within the rounded
    ''' bounds for the rate. Example: main 100.00, rate 0.03, factor 1.01234 gives 101.23, inside
    ''' 97.00 to 103.00. RandomFactor keeps the unrounded factor.
    ''' </summary>
    Private Function CreateDraftRows(groupRows As List(Of RandomQuoteSourceRow), supplierIndex As Integer, rate As Decimal) As List(Of RandomQuoteGeneratedRow)
        Dim generated As New List(Of RandomQuoteGeneratedRow)()
        For Each source In groupRows
            Dim factor = GenerateFactor(source, supplierIndex, rate)
            Dim subPrice = RoundPrice(source.MainUnitPrice * factor)
            subPrice = Clamp(subPrice, RoundPrice(source.MainUnitPrice * (1D - rate)), RoundPrice(source.MainUnitPrice * (1D + rate)))
            generated.Add(New RandomQuoteGeneratedRow With {
                .RowIndex = source.RowIndex,
                .MainUnitPrice = source.MainUnitPrice,
                .SubUnitPrice = subPrice,
                .SubTotalPrice = RoundAmount(source.Quantity * subPrice),
                .RandomFactor = factor,
                .WasCorrected = False
            })
        Next
        Return generated
    End Function

    Private Function CreateConservativeRows(groupRows As List(Of RandomQuoteSourceRow), supplierIndex As Integer) As List(Of RandomQuoteGeneratedRow)
        Dim generated As New List(Of RandomQuoteGeneratedRow)()
        ' Depends only on supplier and group key, so every row in the group is scaled alike; a
        ' null group key concatenates as empty.
        Dim conservativeFactor = 1D + StableSignedNoise("fallback|" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "|" & groupRows(0).GroupKey) * 0.002D
        For Each source In groupRows
            Dim subPrice = RoundPrice(source.MainUnitPrice * conservativeFactor)
            generated.Add(New RandomQuoteGeneratedRow With {
                .RowIndex = source.RowIndex,
                .MainUnitPrice = source.MainUnitPrice,
                .SubUnitPrice = subPrice,
                .SubTotalPrice = RoundAmount(source.Quantity * subPrice),
                .RandomFactor = If(source.MainUnitPrice = 0D, 1D, subPrice / source.MainUnitPrice),
                .WasCorrected = True
            })
        Next
        Return generated
    End Function

    Private Function GenerateFactor(source As RandomQuoteSourceRow, supplierIndex As Integer, rate As Decimal) As Decimal
        Dim suiteNoise = StableSignedNoise("supplier|" & supplierIndex.ToString(CultureInfo.InvariantCulture))
        Dim groupNoise = StableSignedNoise("group|" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "|" & source.GroupKey)
        ' Rows sharing a SameItemKey share this term but still differ by row noise, which is why
        ' ApplySameItemConsistency runs after drafting.
        Dim sameItemNoise = StableBellNoise("item|" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "|" & source.SameItemKey)
        Dim rowNoise = StableSignedNoise("row|" & supplierIndex.ToString(CultureInfo.InvariantCulture) & "|" & source.RowIndex.ToString(CultureInfo.InvariantCulture))
        ' Weights sum to 1 and each noise lies in [-1, 1], so the deviation already falls within
        ' plus or minus rate. Example at rate 0.03 with every noise 0.5: deviation 0.015, factor
        ' 1.015.
        Dim deviation = suiteNoise * rate * 0.22D + groupNoise * rate * 0.28D + sameItemNoise * rate * 0.34D + rowNoise * rate * 0.16D
        deviation = Clamp(deviation, -rate, rate)
        Return 1D + deviation
    End Function

    ''' <summary>
    ''' Gives each row that shares a SameItemKey in the group the sub price of its lowest-RowIndex
    ''' member and recomputes every member's subtotal. Only rows whose price actually changes are
    ''' flagged as corrected.
    ''' </summary>
    Private Sub ApplySameItemConsistency(groupRows As List(Of RandomQuoteSourceRow), generated As List(Of RandomQuoteGeneratedRow))
        Dim byRow = generated.ToDictionary(Function(r) r.RowIndex)
        For Each itemGroup In groupRows.GroupBy(Function(r) If(r.SameItemKey, ""))
            Dim representative = itemGroup.OrderBy(Function(r) r.RowIndex).First()
            Dim repGenerated As RandomQuoteGeneratedRow = Nothing
            If byRow.TryGetValue(representative.RowIndex, repGenerated) Then
                For Each source In itemGroup
                    Dim candidate As RandomQuoteGeneratedRow = Nothing
                    If byRow.TryGetValue(source.RowIndex, candidate) Then
                        If candidate.SubUnitPrice <> repGenerated.SubUnitPrice Then
                            candidate.SubUnitPrice = repGenerated.SubUnitPrice
                            candidate.RandomFactor = If(source.MainUnitPrice = 0D, 1D, candidate.SubUnitPrice / source.MainUnitPrice)
                            candidate.WasCorrected = True
                        End If
                        candidate.SubTotalPrice = RoundAmount(source.Quantity * candidate.SubUnitPrice)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Raises sub prices so each main-price tier sits above all lower tiers by at least GetMinGap
    ''' of the current row's main price. Prices are only raised, never lowered, and rows are changed
    ''' in place even when False is returned.
    ''' </summary>
    Private Function ApplyMonotonicCorrection(groupRows As List(Of RandomQuoteSourceRow), generated As List(Of RandomQuoteGeneratedRow), rate As Decimal) As Boolean
        Dim byRow = generated.ToDictionary(Function(r) r.RowIndex)
        Dim previousSource As RandomQuoteSourceRow = Nothing
        Dim previousGenerated As RandomQuoteGeneratedRow = Nothing
        Dim hasLower = False
        Dim lowerMax As Decimal = 0D
        Dim seenMax As Decimal = 0D

        For Each source In groupRows
            Dim current = byRow(source.RowIndex)
            ' Only a strictly higher main price demands a higher sub price; equal main prices are
            ' not constrained. Example: highest lower sub 50.10 and main 50.50 give gap 0.02, required
            ' 50.12, and a ceiling of 52.02 at rate 0.03.
            If previousSource IsNot Nothing AndAlso source.MainUnitPrice > previousSource.MainUnitPrice Then
                hasLower = True
                lowerMax = seenMax
            End If
            If hasLower Then
                Dim minGap = GetMinGap(source.MainUnitPrice)
                Dim requiredPrice = lowerMax + minGap
                If current.SubUnitPrice < requiredPrice Then
                    Dim maxPrice = RoundPrice(source.MainUnitPrice * (1D + rate))
                    ' Example at rate 0.03: main 9.99 drafted at 10.29, then main 10.00 needs
                    ' 10.31 but its ceiling is 10.30, so the attempt fails and is retried with a
                    ' smaller rate.
                    If requiredPrice > maxPrice Then Return False
                    current.SubUnitPrice = RoundPrice(requiredPrice)
                    current.RandomFactor = current.SubUnitPrice / source.MainUnitPrice
                    current.WasCorrected = True
                End If
            End If
            current.SubTotalPrice = RoundAmount(source.Quantity * current.SubUnitPrice)
            ' seenMax covers every earlier row, including raised ones, and becomes lowerMax when
            ' the next tier begins.
            seenMax = Math.Max(seenMax, current.SubUnitPrice)
            previousSource = source
            previousGenerated = current
        Next

        ' Re-syncing can change prices set by the loop above, so the final prices are checked
        ' rather than assumed.
        ApplySameItemConsistency(groupRows, generated)
        Return ValidateNoInversion(groupRows, generated)
    End Function

    ''' <summary>
    ''' Repeats the tier walk without changing prices and fails when a row above the lowest tier is
    ''' not strictly above the highest sub price of all lower tiers; unlike the correction, it does
    ''' not require the minimum gap.
    ''' </summary>
    Private Function ValidateNoInversion(groupRows As List(Of RandomQuoteSourceRow), generated As List(Of RandomQuoteGeneratedRow)) As Boolean
        Dim byRow = generated.ToDictionary(Function(r) r.RowIndex)
        Dim previousSource As RandomQuoteSourceRow = Nothing
        Dim previousGenerated As RandomQuoteGeneratedRow = Nothing
        Dim hasLower = False
        Dim lowerMax As Decimal = 0D
        Dim seenMax As Decimal = 0D
        For Each source In groupRows
            Dim current = byRow(source.RowIndex)
            If previousSource IsNot Nothing AndAlso source.MainUnitPrice > previousSource.MainUnitPrice Then
                hasLower = True
                lowerMax = seenMax
            End If
            If hasLower AndAlso current.SubUnitPrice <= lowerMax Then Return False
            seenMax = Math.Max(seenMax, current.SubUnitPrice)
            previousSource = source
            previousGenerated = current
        Next
        Return True
    End Function

    ''' <summary>
    ''' Cents with midpoints away from zero: 10.005 becomes 10.01, not 10.00.
    ''' </summary>
    Private Shared Function RoundPrice(value As Decimal) As Decimal
        Return Math.Round(value, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Shared Function RoundAmount(value As Decimal) As Decimal
        Return Math.Round(value, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Step chosen by the higher row's main price: 9.99 needs 0.01, 10.00 needs 0.02, 999.99 needs
    ''' 0.05, 1000.00 needs 0.10.
    ''' </summary>
    Private Shared Function GetMinGap(mainUnitPrice As Decimal) As Decimal
        If mainUnitPrice < 10D Then Return 0.01D
        If mainUnitPrice < 100D Then Return 0.02D
        If mainUnitPrice < 1000D Then Return 0.05D
        Return 0.1D
    End Function

    Private Shared Function Clamp(value As Decimal, minValue As Decimal, maxValue As Decimal) As Decimal
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

    ''' <summary>
    ''' Averages three separate hash values before mapping to [-1, 1], so results near 0 are
    ''' likelier than near the ends.
    ''' </summary>
    Private Shared Function StableBellNoise(key As String) As Decimal
        Return (StableUnitValue(key & "|a") + StableUnitValue(key & "|b") + StableUnitValue(key & "|c")) / 3D * 2D - 1D
    End Function

    Private Shared Function StableSignedNoise(key As String) As Decimal
        Return StableUnitValue(key) * 2D - 1D
    End Function

    ''' <summary>
    ''' Hashes the key's UTF-16 code units, so one key gives one value in every run and culture. The
    ''' hash is masked to 32 bits after each step, and a 32-bit value times the multiplier stays
    ''' within ULong, so no overflow is raised. The hash mod 1,000,000 divided by 999,999 lies in
    ''' [0, 1], both ends included.
    ''' </summary>
    Private Shared Function StableUnitValue(key As String) As Decimal
        Dim hash As ULong = 2166136261UL
        Dim text = If(key, "")
        For Each ch In text
            hash = (hash Xor CULng(AscW(ch))) * 16777619UL And 4294967295UL
        Next
        Return CDec(hash Mod 1000000UL) / 999999D
    End Function
End Class

End Namespace
