' Turns a short rule text into an ExtractRule, uses that rule to pull two or three signed decimal
' numbers out of a source string around the rule's separator characters, and prices those numbers.
' TryParseRule comes first, because TryExtractParameters reads the rule's symbols and digit
' minimums. The extracted strings then go either to CalculateCopperPipePrice, which returns a
' value plus matching Excel formula text, or to CalculateIntervalPrice, which looks up a banded
' price by name. The only shared state is the IntervalFormulas table, built once when the type
' initializes. Failures are reported as a False result with a message in the ByRef err argument.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public NotInheritable Class ParameterExtractEngine
    ''' <summary>
    ''' Built once by CreateIntervalFormulas; GetIntervalFormulaNames and CalculateIntervalPrice
    ''' both read from this same list.
    ''' </summary>
    Public Shared ReadOnly IntervalFormulas As List(Of IntervalFormulaEntry) = CreateIntervalFormulas()

    ''' <summary>
    ''' Splits the trimmed text into runs of digits, each parsed as one count, and single non-space
    ''' characters, each taken as one symbol. Only the number of counts and symbols is checked, not
    ''' the order in which they appear. Example: "3*4" gives D1=3, S1='*', D2=4; "4 x 3 - 2" gives
    ''' counts [4,3,2] and symbols ['x','-'], so it becomes a two-symbol rule.
    ''' </summary>
    Public Shared Function TryParseRule(text As String, ByRef rule As ExtractRule, ByRef err As String) As Boolean
        rule = Nothing
        err = ""
        If String.IsNullOrWhiteSpace(text) Then
            err = "规则为空"
            Return False
        End If

        Dim raw = text.Trim()
        Dim digitCounts As New List(Of Integer)()
        Dim symbols As New List(Of Char)()

        Dim i As Integer = 0
        While i < raw.Length
            If Char.IsDigit(raw(i)) Then
                Dim start = i
                While i < raw.Length AndAlso Char.IsDigit(raw(i))
                    i += 1
                End While
                Dim numText = raw.Substring(start, i - start)
                Dim count As Integer = 0
                ' A run too long for Integer fails TryParse, and a run of zeros gives 0; both are
                ' rejected as not positive.
                If Not Integer.TryParse(numText, count) OrElse count <= 0 Then
                    err = "数字位数必须为正整数"
                    Return False
                End If
                digitCounts.Add(count)
            Else
                Dim ch = raw(i)
                ' Whitespace is skipped, so "3 * 4" parses the same as "3*4".
                If Char.IsWhiteSpace(ch) Then
                    i += 1
                Else
                    ' Every other character counts as a symbol, including '.', '-' and letters.
                    ' For example, "3.5*2" yields three counts and two symbols.
                    symbols.Add(ch)
                    i += 1
                End If
            End If
        End While

        ' These minimum checks run before the shape checks, so their messages win over the generic
        ' format message at the end.
        If digitCounts.Count < 2 Then
            err = "至少需要两个数字位数"
            Return False
        End If
        If symbols.Count < 1 Then
            err = "至少需要一个特殊符号"
            Return False
        End If

        ' Only the exact shapes of two counts with one symbol, or three counts with two symbols,
        ' are accepted. Three counts with one symbol falls through to the format error.
        If digitCounts.Count = 2 AndAlso symbols.Count = 1 Then
            rule = New ExtractRule With {
                .D1 = digitCounts(0),
                .S1 = symbols(0),
                .D2 = digitCounts(1),
                .HasSecondSymbol = False
            }
            Return True
        End If

        If digitCounts.Count = 3 AndAlso symbols.Count = 2 Then
            rule = New ExtractRule With {
                .D1 = digitCounts(0),
                .S1 = symbols(0),
                .D2 = digitCounts(1),
                .S2 = symbols(1),
                .D3 = digitCounts(2),
                .HasSecondSymbol = True
            }
            Return True
        End If

        ' Reached when the counts pass the minimums but do not form one of the two accepted
        ' shapes, such as three counts with one symbol.
        err = "仅支持格式：数字+符号+数字 或 数字+符号+数字+符号+数字"
        Return False
    End Function

    ''' <summary>
    ''' Finds the first S1 in the normalized source and reads the number ending just before it and
    ''' the number starting just after it. For a two-symbol rule it also finds S2 after S1 and reads
    ''' the number that follows. Example: rule "4*3*1" on "1000*500*1.2" gives p1="1000", p2="500",
    ''' p3="1.2". A digit shortfall only fills err, so the result can be True with err holding
    ''' "整数位不足". The rule is read without a Nothing check.
    ''' </summary>
    Public Shared Function TryExtractParameters(source As String, rule As ExtractRule, ByRef p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef err As String) As Boolean
        p1 = ""
        p2 = ""
        p3 = ""
        err = ""
        ' Only Nothing is rejected here; an empty string goes on and fails at the symbol search.
        If source Is Nothing Then
            err = "空值"
            Return False
        End If

        ' Normalizing first lets a rule written with '*' match sources such as "500×320".
        Dim normalized = NormalizeMultiplySymbols(source, rule)
        ' The first occurrence is used even when it is a sign. With S1='-' on "-5-3", the index is
        ' 0, so nothing lies to its left and extraction fails.
        Dim s1Index = normalized.IndexOf(rule.S1)
        If s1Index < 0 Then
            err = "未找到符号: " & rule.S1
            Return False
        End If

        ' Any sign just before the left digits is kept, so "a-500*320" yields "-500".
        Dim left1 = FindNumberLeft(normalized, s1Index)
        Dim right1 = FindNumberRight(normalized, s1Index + 1)
        ' Both calls share err, and ValidateAndReturnNumber writes only into an empty err, so the
        ' first shortfall message is the one kept.
        p1 = ValidateAndReturnNumber(left1, rule.D1, err)
        p2 = ValidateAndReturnNumber(right1, rule.D2, err)

        ' Only a missing number is a failure; err is overwritten here, which replaces any
        ' shortfall message.
        If String.IsNullOrWhiteSpace(p1) OrElse String.IsNullOrWhiteSpace(p2) Then
            err = "参数提取失败"
            Return False
        End If

        ' p3 stays "" for one-symbol rules.
        If rule.HasSecondSymbol Then
            ' The search starts past S1, so S2 may be the same character. With '*' twice,
            ' "1000*500*1.2" finds the second '*' at index 8.
            Dim s2Index = normalized.IndexOf(rule.S2, s1Index + 1)
            If s2Index < 0 Then
                err = "未找到符号: " & rule.S2
                Return False
            End If
            Dim right2 = FindNumberRight(normalized, s2Index + 1)
            p3 = ValidateAndReturnNumber(right2, rule.D3, err)
            If String.IsNullOrWhiteSpace(p3) Then
                err = "参数提取失败"
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the number that ends the text before the symbol, allowing spaces between the number
    ''' and the symbol: "500 *" gives "500". Any other character in between, as in "500mm*", gives
    ''' "".
    ''' </summary>
    Private Shared Function FindNumberLeft(source As String, symbolIndex As Integer) As String
        ' A symbol at index 0 has no text before it.
        If symbolIndex <= 0 Then Return ""
        Dim left = source.Substring(0, symbolIndex)
        ' The pattern is anchored at the end, so it takes the last number. A trailing dot with no
        ' digits, as in "5.", does not match.
        Dim m = System.Text.RegularExpressions.Regex.Match(left, "[-+]?\d+(?:\.\d+)?\s*$")
        If m.Success Then
            Return m.Value.Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Reads the number that starts the text after the symbol, skipping leading spaces and ignoring
    ''' what follows it: " 320mm" gives "320".
    ''' </summary>
    Private Shared Function FindNumberRight(source As String, startIndex As Integer) As String
        ' A symbol that is the last character leaves nothing to read.
        If startIndex < 0 OrElse startIndex >= source.Length Then Return ""
        Dim right = source.Substring(startIndex)
        ' Anchored at the start, so a non-numeric character right after the symbol and any spaces
        ' gives no match.
        Dim m = System.Text.RegularExpressions.Regex.Match(right, "^\s*[-+]?\d+(?:\.\d+)?")
        If m.Success Then
            Return m.Value.Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Splits off the sign, integer part and decimal part, and compares the integer digit count
    ''' with the rule's minimum. It never rejects a number: "-50.5" with a minimum of 3 has integer
    ''' part "50", so err gets "整数位不足", yet "-50.5" is still returned.
    ''' </summary>
    Private Shared Function ValidateAndReturnNumber(num As String, minIntDigits As Integer, ByRef err As String) As String
        If String.IsNullOrWhiteSpace(num) Then Return ""
        Dim value = num.Trim()
        Dim sign = ""
        ' The sign is split off so it does not count as an integer digit.
        If value.StartsWith("+") OrElse value.StartsWith("-") Then
            sign = value.Substring(0, 1)
            value = value.Substring(1)
        End If
        ' Only the first dot separates the parts; the decimal part keeps its dot.
        Dim dotIndex = value.IndexOf("."c)
        Dim intPart = If(dotIndex >= 0, value.Substring(0, dotIndex), value)
        Dim decPart = If(dotIndex >= 0, value.Substring(dotIndex), "")
        ' Whitespace is removed from the integer part before the digits are counted.
        intPart = System.Text.RegularExpressions.Regex.Replace(intPart, "\s+", "")
        ' The minimum is a lower bound, not an exact length: with a minimum of 3, "12345" passes.
        If minIntDigits > 0 Then
            If intPart.Length < minIntDigits Then
                ' Keeps an earlier message, so a shortfall on p2 does not replace one already
                ' recorded for p1.
                If String.IsNullOrWhiteSpace(err) Then
                    err = "整数位不足"
                End If
            End If
        End If
        Return sign & intPart & decPart
    End Function

    ''' <summary>
    ''' Computes (p1 - p2) * p2 * 0.028 * (copper + fee) / 1000 and returns the same expression as
    ''' an Excel formula and as display text. Example: p1=22, p2=1, copper=70, fee=5 gives
    ''' 21*1*0.028*75/1000 = 0.0441, with excelFormula "=(22-1)*1*0.028*(70+5)/1000".
    ''' </summary>
    Public Shared Function CalculateCopperPipePrice(p1Text As String, p2Text As String, copper As Double, fee As Double, ByRef resultValue As Double?, ByRef excelFormula As String, ByRef resultText As String, ByRef err As String) As Boolean
        resultValue = Nothing
        excelFormula = ""
        resultText = ""
        err = ""

        Dim p1 As Double = 0
        Dim p2 As Double = 0
        ' Both parameters must parse; a blank p2Text fails just as a non-number does.
        If Not TryParseDouble(p1Text, p1) OrElse Not TryParseDouble(p2Text, p2) Then
            err = "参数无法转换为数字"
            Return False
        End If

        ' resultValue holds the full-precision value, while the text forms below are rounded to 8
        ' decimals.
        Dim v As Double = (p1 - p2) * p2 * 0.028 * (copper + fee) / 1000.0
        resultValue = v

        ' The invariant culture keeps '.' as the decimal separator and adds no grouping whatever
        ' the machine's culture is; "0.########" drops trailing zeros and keeps at most 8
        ' decimals.
        Dim p1Text2 = p1.ToString("0.########", CultureInfo.InvariantCulture)
        Dim p2Text2 = p2.ToString("0.########", CultureInfo.InvariantCulture)
        Dim copperText = copper.ToString("0.########", CultureInfo.InvariantCulture)
        Dim feeText = fee.ToString("0.########", CultureInfo.InvariantCulture)

        ' Built from the same formatted numbers as the display text, so the formula and the text
        ' show identical operands.
        excelFormula = "=(" & p1Text2 & "-" & p2Text2 & ")*" & p2Text2 & "*0.028*(" & copperText & "+" & feeText & ")/1000"
        Dim formulaText = "铜管米价=(" & p1Text2 & "-" & p2Text2 & ")*" & p2Text2 & "*0.028*(" & copperText & "+" & feeText & ")/1000"
        Dim valueText = v.ToString("0.########", CultureInfo.InvariantCulture)
        resultText = formulaText & " = " & valueText
        Return True
    End Function

    ''' <summary>
    ''' Turns "=A+B" into "=ROUND(A+B,2)". Text that does not start with "=" is returned unchanged,
    ''' and so is a blank or Nothing formula.
    ''' </summary>
    Public Shared Function WrapFormulaWithRound(formula As String) As String
        If String.IsNullOrWhiteSpace(formula) Then Return formula
        ' Substring(1) drops the leading "=" so ROUND wraps only the expression.
        If formula.StartsWith("=") Then
            Return "=ROUND(" & formula.Substring(1) & ",2)"
        End If
        Return formula
    End Function

    ''' <summary>
    ''' The table holds several bands for each name, so the names are deduplicated and then sorted
    ''' with the default string comparison.
    ''' </summary>
    Public Shared Function GetIntervalFormulaNames() As List(Of String)
        Return IntervalFormulas.Select(Function(x) x.Name).Distinct().OrderBy(Function(x) x).ToList()
    End Function

    ''' <summary>
    ''' Derives a measure from the parameters, then returns the price of the band for formulaName
    ''' that contains it. For a perimeter entry, p1=500 and p2=320 give 2*(500+320)=1640, which
    ''' falls in the 70℃常开防火阀 band (0,2200] and returns 86.62, with text "70℃常开防火阀:周长=1640 =&gt;
    ''' 86.62".
    ''' </summary>
    Public Shared Function CalculateIntervalPrice(p1Text As String, p2Text As String, p3Text As String, formulaName As String, ByRef resultValue As Double?, ByRef resultText As String, ByRef err As String) As Boolean
        resultValue = Nothing
        resultText = ""
        err = ""

        Dim p1 As Double = 0
        Dim p2 As Double = 0
        Dim p3 As Double = 0
        ' p3 is not required here; it is parsed only for area entries.
        If Not TryParseDouble(p1Text, p1) OrElse Not TryParseDouble(p2Text, p2) Then
            err = "参数无法转换为数字"
            Return False
        End If

        ' The name must match exactly, including the ℃ character.
        Dim items = IntervalFormulas.Where(Function(x) x.Name = formulaName).ToList()
        If items.Count = 0 Then
            err = "未找到劳务公式价格"
            Return False
        End If

        ' The metric is taken from the first band; every name in the table uses one metric for all
        ' of its bands.
        Dim metric = items(0).Metric
        Dim target As Double = 0
        ' The perimeter uses only p1 and p2, so p3 is ignored for these entries.
        If metric = IntervalMetric.Perimeter Then
            target = 2.0 * (p1 + p2)
        Else
            ' With p3, the area is 2*(p1+p2)*p3/1000000: 1000, 500 and 3000 give 9, the 新风集风箱 band
            ' (5,10], priced at 104.19.
            If TryParseDouble(p3Text, p3) Then
                target = 2.0 * (p1 + p2) * p3 / 1000000.0
            Else
                ' Without p3 it falls back to p1*p2/1000000, for example 1000*500 gives 0.5 and a
                ' price of 94.11. The message is only a warning, and the function still returns
                ' True.
                target = p1 * p2 / 1000000.0
                If String.IsNullOrWhiteSpace(err) Then
                    err = "展开面积缺少参数3"
                End If
            End If
        End If

        ' Bands are open below and closed above, so a perimeter of exactly 2200 takes the first
        ' band and 2200.01 takes the next. A target of zero or less, or one above the highest
        ' band, matches nothing.
        Dim matched = items.FirstOrDefault(Function(x) target > x.MinExclusive AndAlso target <= x.MaxInclusive)
        If matched Is Nothing Then
            err = "未匹配到区间"
            Return False
        End If

        ' Any area warning set earlier stays in err alongside this successful result.
        resultValue = matched.Price
        Dim metricText = If(metric = IntervalMetric.Perimeter, "周长", "面积")
        ' The label says 周长 for perimeter and 面积 for area; both numbers are formatted with the
        ' invariant culture.
        resultText = formulaName & ":" & metricText & "=" & target.ToString("0.########", CultureInfo.InvariantCulture) & " => " & matched.Price.ToString("0.########", CultureInfo.InvariantCulture)
        Return True
    End Function

    ''' <summary>
    ''' For every name, the bands start at 0 and each MinExclusive equals the previous band's
    ''' MaxInclusive, so the bands for one name leave no gaps and do not overlap up to the top
    ''' value. Only 新风集风箱 uses Area.
    ''' </summary>
    Private Shared Function CreateIntervalFormulas() As List(Of IntervalFormulaEntry)
        Return New List(Of IntervalFormulaEntry) From {
            New IntervalFormulaEntry With {.Name = "70℃常开防火阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2200, .Price = 86.62},
            New IntervalFormulaEntry With {.Name = "70℃常开防火阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2200, .MaxInclusive = 3600, .Price = 137.41},
            New IntervalFormulaEntry With {.Name = "70℃常开防火阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 3600, .MaxInclusive = 5400, .Price = 188.65},
            New IntervalFormulaEntry With {.Name = "手动对开多叶调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2800, .Price = 58.71},
            New IntervalFormulaEntry With {.Name = "手动对开多叶调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2800, .MaxInclusive = 4000, .Price = 67.69},
            New IntervalFormulaEntry With {.Name = "手动对开多叶调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 4000, .MaxInclusive = 5200, .Price = 83.19},
            New IntervalFormulaEntry With {.Name = "风路止回风阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 800, .Price = 32.08},
            New IntervalFormulaEntry With {.Name = "风路止回风阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 800, .MaxInclusive = 1200, .Price = 35.57},
            New IntervalFormulaEntry With {.Name = "风路止回风阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 1200, .MaxInclusive = 2000, .Price = 56.44},
            New IntervalFormulaEntry With {.Name = "风路止回风阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2000, .MaxInclusive = 3200, .Price = 68.16},
            New IntervalFormulaEntry With {.Name = "风路止回风阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 3200, .MaxInclusive = 5200, .Price = 90.88},
            New IntervalFormulaEntry With {.Name = "电动密闭阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2800, .Price = 61.06},
            New IntervalFormulaEntry With {.Name = "电动密闭阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2800, .MaxInclusive = 4000, .Price = 71.09},
            New IntervalFormulaEntry With {.Name = "电动密闭阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 4000, .MaxInclusive = 5200, .Price = 87.35},
            New IntervalFormulaEntry With {.Name = "机械定风量调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2800, .Price = 58.71},
            New IntervalFormulaEntry With {.Name = "机械定风量调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2800, .MaxInclusive = 4000, .Price = 67.69},
            New IntervalFormulaEntry With {.Name = "机械定风量调节阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 4000, .MaxInclusive = 5200, .Price = 83.19},
            New IntervalFormulaEntry With {.Name = "电动双位定风量阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2800, .Price = 61.06},
            New IntervalFormulaEntry With {.Name = "电动双位定风量阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2800, .MaxInclusive = 4000, .Price = 71.09},
            New IntervalFormulaEntry With {.Name = "电动双位定风量阀", .Metric = IntervalMetric.Perimeter, .MinExclusive = 4000, .MaxInclusive = 5200, .Price = 87.35},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 900, .Price = 24.00},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 900, .MaxInclusive = 1280, .Price = 30.19},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 1280, .MaxInclusive = 1800, .Price = 58.01},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 1800, .MaxInclusive = 2500, .Price = 67.89},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2500, .MaxInclusive = 3300, .Price = 77.89},
            New IntervalFormulaEntry With {.Name = "抽屉式防虫网", .Metric = IntervalMetric.Perimeter, .MinExclusive = 3300, .MaxInclusive = 4800, .Price = 101.28},
            New IntervalFormulaEntry With {.Name = "新风集风箱", .Metric = IntervalMetric.Area, .MinExclusive = 0, .MaxInclusive = 5, .Price = 94.11},
            New IntervalFormulaEntry With {.Name = "新风集风箱", .Metric = IntervalMetric.Area, .MinExclusive = 5, .MaxInclusive = 10, .Price = 104.19},
            New IntervalFormulaEntry With {.Name = "百叶风口", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 2500, .Price = 27.45},
            New IntervalFormulaEntry With {.Name = "百叶风口", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2500, .MaxInclusive = 3300, .Price = 52.61},
            New IntervalFormulaEntry With {.Name = "净化单层百叶风口", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 1800, .Price = 58.01},
            New IntervalFormulaEntry With {.Name = "净化单层百叶风口", .Metric = IntervalMetric.Perimeter, .MinExclusive = 1800, .MaxInclusive = 2500, .Price = 67.89},
            New IntervalFormulaEntry With {.Name = "净化单层百叶风口", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2500, .MaxInclusive = 3300, .Price = 77.89},
            New IntervalFormulaEntry With {.Name = "散流器", .Metric = IntervalMetric.Perimeter, .MinExclusive = 0, .MaxInclusive = 500, .Price = 21.61},
            New IntervalFormulaEntry With {.Name = "散流器", .Metric = IntervalMetric.Perimeter, .MinExclusive = 500, .MaxInclusive = 1000, .Price = 27.51},
            New IntervalFormulaEntry With {.Name = "散流器", .Metric = IntervalMetric.Perimeter, .MinExclusive = 1000, .MaxInclusive = 2000, .Price = 39.32},
            New IntervalFormulaEntry With {.Name = "散流器", .Metric = IntervalMetric.Perimeter, .MinExclusive = 2000, .MaxInclusive = 5000, .Price = 51.37}
        }
    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then the current culture. NumberStyles.Float allows
    ''' surrounding spaces, a leading sign, a decimal point and an exponent, but no thousands
    ''' separators. So "1.5" parses at once, while "1,5" fails the invariant parse and succeeds only
    ''' under a culture whose decimal separator is a comma. Blank text returns False with value 0.
    ''' </summary>
    Public Shared Function TryParseDouble(text As String, ByRef value As Double) As Boolean
        value = 0
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim t = text.Trim()
        ' Trying invariant first means "1.5" reads as one and a half even under a comma-decimal
        ' culture.
        If Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return True
        End If
        ' The current culture is a fallback for text the invariant parse rejects, such as a comma
        ' used as the decimal separator.
        If Double.TryParse(t, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' When the rule uses '*', rewrites 'x', 'X' or '×' between two digits as '*'. Example: "500 ×
    ''' 320" becomes "500*320". Letters not between digits, as in "max", are left alone.
    ''' </summary>
    Private Shared Function NormalizeMultiplySymbols(source As String, rule As ExtractRule) As String
        ' TryExtractParameters has already rejected Nothing, so only an empty source reaches this
        ' point.
        If String.IsNullOrEmpty(source) Then Return source
        Dim symbols As New List(Of Char)()
        symbols.Add(rule.S1)
        If rule.HasSecondSymbol Then
            symbols.Add(rule.S2)
        End If
        ' Rules using other symbols get the source unchanged, so an 'x' in the source is then not
        ' treated as '*'.
        If Not symbols.Contains("*"c) Then Return source
        ' The lookarounds keep the digits out of the match, so only the sign and the spaces around
        ' it are replaced.
        Return System.Text.RegularExpressions.Regex.Replace(source, "(?<=\d)\s*[Xx×]\s*(?=\d)", "*")
    End Function
End Class
