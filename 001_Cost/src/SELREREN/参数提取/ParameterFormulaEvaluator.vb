' Evaluates a user-defined pricing formula against inputs entered as text. Evaluate first builds a
' case-insensitive variable table from the context, including perimeter and areas derived from P1,
' P2 and P3, then dispatches on the normalized kind. Direct formulas are computed by the nested
' recursive-descent parser and, for material formulas, can also produce a sheet formula with
' constants only. Interval formulas compute a metric and return the price of the first interval
' that contains it. Failures do not throw out of Evaluate; they come back as ErrorText, and
' Succeeded is set only on the success paths.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SELREREN.参数提取

    Public NotInheritable Class ParameterFormulaEvaluator
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null definition yields an error result. A null context is allowed and gives an empty
        ''' variable table, so any variable reference then fails in the parser. Every kind that does
        ''' not normalize to the interval label, empty or unknown ones included, is evaluated as a
        ''' direct formula.
        ''' </summary>
        Public Shared Function Evaluate(definition As ParameterFormulaDefinition, context As ParameterFormulaEvaluationContext) As ParameterFormulaEvaluationResult
            Dim result As New ParameterFormulaEvaluationResult()
            If definition Is Nothing Then
                result.ErrorText = "未选择公式"
                Return result
            End If

            Dim variables = BuildVariables(context)
            If ParameterFormulaConstants.NormalizeKind(definition.Kind) = ParameterFormulaConstants.KindInterval Then
                Return EvaluateIntervalFormula(definition, variables)
            End If

            Return EvaluateDirectFormula(definition, variables, context)
        End Function

        ''' <summary>
        ''' With P1 = 100 and the formula "P1*2", ResultText reads "Name:P1*2 = 200". A sheet
        ''' formula is produced only when the context asks for one and the category normalizes to
        ''' material; labor and unknown categories get none.
        ''' </summary>
        Private Shared Function EvaluateDirectFormula(definition As ParameterFormulaDefinition,
                                                      variables As Dictionary(Of String, Double),
                                                      context As ParameterFormulaEvaluationContext) As ParameterFormulaEvaluationResult
            Dim result As New ParameterFormulaEvaluationResult()
            Dim formula = If(definition.ResultFormula, "").Trim()
            If formula.Length = 0 Then
                result.ErrorText = "结果公式为空"
                Return result
            End If

            Dim value As Double = 0.0R
            Dim err As String = ""
            ' Syntax errors, unknown variables or functions, and division by a near-zero value all
            ' come back here as the parser's exception message.
            If Not TryEvaluateExpression(formula, variables, value, err) Then
                result.ErrorText = err
                Return result
            End If

            result.Succeeded = True
            result.Value = value
            result.ResultText = definition.Name & ":" & formula & " = " & FormatNumber(value)

            Dim category = ParameterFormulaConstants.NormalizeCategory(definition.Category)
            If context IsNot Nothing AndAlso context.WriteExcelFormula AndAlso category = ParameterFormulaConstants.CategoryMaterial Then
                Dim expression = BuildExcelFormulaExpression(formula, variables)
                If expression.Length > 0 Then
                    result.ExcelFormula = "=" & expression
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Intervals are scanned in list order and the first match wins, so overlapping ranges
        ''' resolve to the earlier entry; null entries are skipped. The result value is the matched
        ''' price, not the metric.
        ''' </summary>
        Private Shared Function EvaluateIntervalFormula(definition As ParameterFormulaDefinition,
                                                        variables As Dictionary(Of String, Double)) As ParameterFormulaEvaluationResult
            Dim result As New ParameterFormulaEvaluationResult()
            If definition.Intervals Is Nothing OrElse definition.Intervals.Count = 0 Then
                result.ErrorText = "区间公式缺少区间明细"
                Return result
            End If

            Dim metricFormula = If(definition.MetricFormula, "").Trim()
            If metricFormula.Length = 0 Then
                result.ErrorText = "指标公式为空"
                Return result
            End If

            Dim warning As String = ""
            Dim metricValue As Double = 0.0R
            Dim err As String = ""
            If Not TryEvaluateMetricFormula(metricFormula, definition.MissingP3Mode, variables, metricValue, warning, err) Then
                result.ErrorText = err
                Return result
            End If

            Dim matched As ParameterFormulaInterval = Nothing
            For Each item In definition.Intervals
                If item Is Nothing Then Continue For
                ' The lower bound is exclusive and the upper bound inclusive. With (0,100] and
                ' (100,200], a metric of 100 matches the first interval and 100.5 the second,
                ' while 0 or a negative metric matches neither and gives the no-match error.
                If metricValue > item.MinExclusive AndAlso metricValue <= item.MaxInclusive Then
                    matched = item
                    Exit For
                End If
            Next

            If matched Is Nothing Then
                result.ErrorText = "未匹配到区间"
                Return result
            End If

            result.Succeeded = True
            result.Value = matched.Price
            result.WarningText = warning
            result.ResultText = definition.Name & ":" & metricFormula & "=" & FormatNumber(metricValue) & " => " & FormatNumber(matched.Price)
            Return result
        End Function

        ''' <summary>
        ''' Four keywords, compared ignoring case, are rewritten into fixed expressions; any other
        ''' text is parsed as an ordinary expression. Lengths are divided by 1,000,000. For P1 =
        ''' 2000 and P2 = 1000, the projected area is 2, the perimeter is 6000, and with P3 = 500
        ''' the unfolded area is 2*3000*500/1e6 = 3.
        ''' </summary>
        Private Shared Function TryEvaluateMetricFormula(metricFormula As String,
                                                         missingP3Mode As String,
                                                         variables As Dictionary(Of String, Double),
                                                         ByRef value As Double,
                                                         ByRef warningText As String,
                                                         ByRef err As String) As Boolean
            value = 0.0R
            warningText = ""
            err = ""

            Dim text = If(metricFormula, "").Trim()
            If String.Equals(text, "周长", StringComparison.OrdinalIgnoreCase) Then
                ' The keyword expressions refer to P1 and P2 directly, so a missing or unparsable
                ' input still fails with the parser's missing-variable message.
                Return TryEvaluateExpression("2*(P1+P2)", variables, value, err)
            End If

            If String.Equals(text, "展开面积", StringComparison.OrdinalIgnoreCase) Then
                Return TryEvaluateExpression("2*(P1+P2)*P3/1000000", variables, value, err)
            End If

            If String.Equals(text, "投影面积", StringComparison.OrdinalIgnoreCase) Then
                Return TryEvaluateExpression("P1*P2/1000000", variables, value, err)
            End If

            ' For the plain area keyword, P3 decides the formula. Without P3, only the Require
            ' mode is an error; every other mode, including "none" and unrecognized text, falls
            ' back to the projected area and sets a warning.
            If String.Equals(text, "面积", StringComparison.OrdinalIgnoreCase) Then
                If variables.ContainsKey("P3") Then
                    Return TryEvaluateExpression("2*(P1+P2)*P3/1000000", variables, value, err)
                End If
                If ParameterFormulaConstants.NormalizeMissingP3Mode(missingP3Mode) = ParameterFormulaConstants.MissingP3Require Then
                    err = "缺少参数3"
                    Return False
                End If
                warningText = "展开面积缺少参数3，已按投影面积计算"
                Return TryEvaluateExpression("P1*P2/1000000", variables, value, err)
            End If

            Return TryEvaluateExpression(text, variables, value, err)
        End Function

        ''' <summary>
        ''' Inputs whose text does not parse are left out of the table rather than set to 0, so a
        ''' formula that uses them fails instead of silently reading zero. Derived values exist only
        ''' when both P1 and P2 parsed, and 面积 takes the unfolded area when P3 is present and the
        ''' projected area otherwise.
        ''' </summary>
        Private Shared Function BuildVariables(context As ParameterFormulaEvaluationContext) As Dictionary(Of String, Double)
            Dim result As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            If context Is Nothing Then Return result

            AddVariableIfValid(result, "P1", context.P1Text)
            AddVariableIfValid(result, "P2", context.P2Text)
            AddVariableIfValid(result, "P3", context.P3Text)
            AddVariableIfValid(result, "铜价", context.CopperPriceText)
            AddVariableIfValid(result, "加工费", context.ProcessFeeText)

            ' The derived names are the same words as the metric keywords, so direct formulas and
            ' custom metric expressions can also use them as plain variables.
            If result.ContainsKey("P1") AndAlso result.ContainsKey("P2") Then
                Dim p1 = result("P1")
                Dim p2 = result("P2")
                result("周长") = 2.0R * (p1 + p2)
                result("投影面积") = (p1 * p2) / 1000000.0R
                If result.ContainsKey("P3") Then
                    result("展开面积") = 2.0R * (p1 + p2) * result("P3") / 1000000.0R
                    result("面积") = result("展开面积")
                Else
                    result("面积") = result("投影面积")
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Parsing is delegated to ParameterExtractEngine.TryParseDouble. On failure the name is
        ''' simply not added, and on success any earlier value under that name is overwritten.
        ''' </summary>
        Private Shared Sub AddVariableIfValid(variables As Dictionary(Of String, Double), name As String, text As String)
            Dim value As Double = 0.0R
            If ParameterExtractEngine.TryParseDouble(If(text, ""), value) Then
                variables(name) = value
            End If
        End Sub

        ''' <summary>
        ''' Every exception raised while parsing becomes err and a False return, not only the
        ''' parser's own messages. On failure, value stays 0.
        ''' </summary>
        Public Shared Function TryEvaluateExpression(expression As String,
                                                     variables As Dictionary(Of String, Double),
                                                     ByRef value As Double,
                                                     ByRef err As String) As Boolean
            value = 0.0R
            err = ""

            Try
                ' A new parser is created per call because its read cursor is never reset.
                Dim parser As New ArithmeticExpressionParser(NormalizeExpressionText(expression), variables)
                value = parser.Parse()
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Strips one leading "=" so sheet-style input works, and maps full-width parentheses, the
        ''' full-width comma, × and ÷ to their ASCII forms. For example, "=（P1+P2）×2" becomes
        ''' "(P1+P2)*2".
        ''' </summary>
        Private Shared Function NormalizeExpressionText(expression As String) As String
            Dim text = If(expression, "").Trim()
            If text.StartsWith("=") Then text = text.Substring(1).Trim()
            text = text.Replace("（", "(").Replace("）", ")")
            text = text.Replace("，", ",")
            text = text.Replace("×", "*").Replace("÷", "/")
            Return text
        End Function

        ''' <summary>
        ''' Upper-cases only for the comparison, so English aliases match in any case, and returns
        ''' the canonical table key. Other names come back trimmed as typed; the table lookup
        ''' ignores case, so derived names such as 周长 still resolve.
        ''' </summary>
        Private Shared Function NormalizeVariableName(name As String) As String
            Dim text = If(name, "").Trim()
            Dim key = text.ToUpperInvariant()
            Select Case key
                Case "P1", "参数1"
                    Return "P1"
                Case "P2", "参数2"
                    Return "P2"
                Case "P3", "参数3"
                    Return "P3"
                Case "铜价", "电解铜价格", "COPPER", "COPPERPRICE"
                    Return "铜价"
                Case "加工费", "FEE", "PROCESSFEE"
                    Return "加工费"
                Case Else
                    Return text
            End Select
        End Function

        ''' <summary>
        ''' Substitutes numbers for every alias of the entered inputs and for the values derived
        ''' from them, so the written formula holds constants only.
        ''' </summary>
        Private Shared Function BuildExcelFormulaExpression(expression As String, variables As Dictionary(Of String, Double)) As String
            ' The expression is normalized the same way as for evaluation, so the substituted text
            ' lines up with what was actually computed.
            Dim result = NormalizeExpressionText(expression)
            ' Only names present in the table are substituted. A name whose input did not parse
            ' stays as text in the written formula.
            For Each item In variables
                Dim valueText = FormatNumber(item.Value)
                Select Case item.Key.ToUpperInvariant()
                    Case "P1"
                        result = ReplaceIdentifier(result, "参数1", valueText)
                        result = ReplaceIdentifier(result, "P1", valueText)
                    Case "P2"
                        result = ReplaceIdentifier(result, "参数2", valueText)
                        result = ReplaceIdentifier(result, "P2", valueText)
                    Case "P3"
                        result = ReplaceIdentifier(result, "参数3", valueText)
                        result = ReplaceIdentifier(result, "P3", valueText)
                    Case "铜价"
                        ' Chinese names are replaced as plain substrings, and the longer copper
                        ' alias contains 铜价, so the longer one must be replaced first or it would
                        ' be left partly unreplaced.
                        result = ReplaceIdentifier(result, "电解铜价格", valueText)
                        result = ReplaceIdentifier(result, "铜价", valueText)
                        result = ReplaceIdentifier(result, "CopperPrice", valueText)
                        result = ReplaceIdentifier(result, "Copper", valueText)
                    Case "加工费"
                        result = ReplaceIdentifier(result, "加工费", valueText)
                        result = ReplaceIdentifier(result, "ProcessFee", valueText)
                        result = ReplaceIdentifier(result, "Fee", valueText)
                    ' The area name is a substring of the longer derived names, so it is
                    ' replaced after the loop.
                    Case "周长", "投影面积", "展开面积"
                        result = ReplaceIdentifier(result, item.Key, valueText)
                End Select
            Next
            If variables.ContainsKey("面积") Then
                result = ReplaceIdentifier(result, "面积", FormatNumber(variables("面积")))
            End If
            ' Values are written with at most eight decimals, so the sheet result can differ
            ' slightly from the computed one; for example, 1/3 is written as 0.33333333.
            Return AddRoundDigits(result)
        End Function

        ''' <summary>
        ''' Gives every one-argument ROUND call an explicit 0 digits argument, which the sheet needs.
        ''' </summary>
        Private Shared Function AddRoundDigits(text As String) As String
            ' ROUND is matched ignoring case and only where no letter, digit or underscore
            ' precedes it, so names such as MYROUND( are left alone.
            Dim positions As New List(Of Integer)()
            For Each m As Match In Regex.Matches(text, "(?<![A-Za-z0-9_])ROUND\s*\(", RegexOptions.IgnoreCase)
                Dim depth = 0
                Dim hasComma = False
                ' Scans from just after the opening parenthesis, tracking nesting depth. A comma
                ' at depth 0 means digits are already given, and the first ")" at depth 0 closes
                ' this call. For "ROUND(MAX(1,2))" the comma inside MAX is at depth 1, so the
                ' result is "ROUND(MAX(1,2),0)". A ROUND with no closing parenthesis records
                ' nothing.
                For j = m.Index + m.Length To text.Length - 1
                    Dim ch = text(j)
                    If ch = "("c Then
                        depth += 1
                    ElseIf ch = ","c AndAlso depth = 0 Then
                        hasComma = True
                    ElseIf ch = ")"c Then
                        If depth = 0 Then
                            If Not hasComma Then positions.Add(j)
                            Exit For
                        End If
                        depth -= 1
                    End If
                Next
            Next
            ' Inserting from the last position to the first keeps the earlier recorded positions
            ' valid, because each insert shifts only the text after it.
            positions.Sort()
            positions.Reverse()
            Dim result = text
            For Each p In positions
                result = result.Insert(p, ",0")
            Next
            Return result
        End Function

        ''' <summary>
        ''' ASCII identifiers are replaced only as whole words and ignoring case, so P1 does not
        ''' touch P10. Other names, such as Chinese ones, are replaced as raw case-sensitive
        ''' substrings, which is why the caller's replacement order matters.
        ''' </summary>
        Private Shared Function ReplaceIdentifier(text As String, identifier As String, replacement As String) As String
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(identifier) Then Return text
            If Regex.IsMatch(identifier, "^[A-Za-z][A-Za-z0-9_]*$") Then
                Return Regex.Replace(text, "(?<![A-Za-z0-9_])" & Regex.Escape(identifier) & "(?![A-Za-z0-9_])", replacement, RegexOptions.IgnoreCase)
            End If
            Return text.Replace(identifier, replacement)
        End Function

        ''' <summary>
        ''' The invariant culture keeps the decimal point as "." with no group separators. Up to
        ''' eight decimals are kept and trailing zeros dropped, so 100 gives "100", 2.50 gives "2.5"
        ''' and 1/3 gives "0.33333333".
        ''' </summary>
        Private Shared Function FormatNumber(value As Double) As String
            Return value.ToString("0.########", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Recursive descent parser. Precedence runs + - below * / below ^ below unary sign. ^
        ''' groups to the left (2^3^2 = 64), and the sign binds tighter than ^ (-2^2 = 4).
        ''' </summary>
        Private Class ArithmeticExpressionParser
            ''' <summary>
            ''' _index is the read cursor shared by every parse method. Each method advances it past
            ''' what it consumed and never moves it back.
            ''' </summary>
            Private ReadOnly _text As String
            Private ReadOnly _variables As Dictionary(Of String, Double)
            Private _index As Integer

            Public Sub New(text As String, variables As Dictionary(Of String, Double))
                _text = If(text, "")
                _variables = If(variables, New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase))
            End Sub

            ''' <summary>
            ''' After a full expression, any leftover text other than whitespace is an error; for "2
            ''' 3" the error reports "3".
            ''' </summary>
            Public Function Parse() As Double
                Dim result = ParseExpression()
                SkipWhiteSpace()
                If _index < _text.Length Then
                    Throw New Exception("公式存在无法识别的内容: " & _text.Substring(_index))
                End If
                Return result
            End Function

            ''' <summary>
            ''' The loop makes + and - group to the left: 10-2-3 gives 5.
            ''' </summary>
            Private Function ParseExpression() As Double
                Dim result = ParseTerm()
                Do
                    SkipWhiteSpace()
                    If MatchChar("+"c) Then
                        result += ParseTerm()
                    ElseIf MatchChar("-"c) Then
                        result -= ParseTerm()
                    Else
                        Exit Do
                    End If
                Loop
                Return result
            End Function

            Private Function ParseTerm() As Double
                Dim result = ParsePower()
                Do
                    SkipWhiteSpace()
                    If MatchChar("*"c) Then
                        result *= ParsePower()
                    ElseIf MatchChar("/"c) Then
                        Dim divisor = ParsePower()
                        ' Any divisor whose magnitude is below 1e-12 counts as zero, so very small
                        ' non-zero divisors are rejected too.
                        If Math.Abs(divisor) < 0.000000000001 Then
                            Throw New Exception("公式存在除以0")
                        End If
                        result /= divisor
                    Else
                        Exit Do
                    End If
                Loop
                Return result
            End Function

            Private Function ParsePower() As Double
                Dim result = ParseUnary()
                Do
                    SkipWhiteSpace()
                    If Not MatchChar("^"c) Then Exit Do
                    result = Math.Pow(result, ParseUnary())
                Loop
                Return result
            End Function

            ''' <summary>
            ''' The recursion allows stacked signs ("--2" is 2). Because ParsePower reads both
            ''' operands through here, "2^-1" gives 0.5.
            ''' </summary>
            Private Function ParseUnary() As Double
                SkipWhiteSpace()
                If MatchChar("+"c) Then Return ParseUnary()
                If MatchChar("-"c) Then Return -ParseUnary()
                Return ParsePrimary()
            End Function

            ''' <summary>
            ''' PeekChar returns NUL at the end of the text, which reports input such as "2+" as
            ''' incomplete. Any other character that is neither a digit nor "." is read as an
            ''' identifier.
            ''' </summary>
            Private Function ParsePrimary() As Double
                SkipWhiteSpace()
                If MatchChar("("c) Then
                    Dim result = ParseExpression()
                    SkipWhiteSpace()
                    If Not MatchChar(")"c) Then
                        Throw New Exception("公式缺少右括号")
                    End If
                    Return result
                End If

                Dim ch = PeekChar()
                If Char.IsDigit(ch) OrElse ch = "."c Then
                    Return ParseNumber()
                End If
                If ch = ChrW(0) Then
                    Throw New Exception("公式不完整")
                End If

                Return ParseIdentifierOrFunction()
            End Function

            ''' <summary>
            ''' Only digits and dots are consumed, so there is no sign or exponent part. "1.2.3" is
            ''' read as one token and rejected. In "1e3", the "e3" is left unread and Parse reports
            ''' it as leftover content.
            ''' </summary>
            Private Function ParseNumber() As Double
                Dim start = _index
                Do While _index < _text.Length AndAlso (Char.IsDigit(_text(_index)) OrElse _text(_index) = "."c)
                    _index += 1
                Loop
                Dim text = _text.Substring(start, _index - start)
                Dim value As Double = 0.0R
                If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                    Throw New Exception("数字格式不正确: " & text)
                End If
                Return value
            End Function

            ''' <summary>
            ''' A name followed by "(" is a function call; empty parentheses give zero arguments,
            ''' which EvaluateFunction then rejects. Otherwise the name is looked up as a variable
            ''' after alias normalization. An empty name arises when a stray character such as ")"
            ''' appears where an operand is expected, as in "2*)".
            ''' </summary>
            Private Function ParseIdentifierOrFunction() As Double
                Dim name = ParseIdentifier()
                If name.Length = 0 Then
                    Throw New Exception("无法识别公式字符")
                End If

                SkipWhiteSpace()
                If MatchChar("("c) Then
                    Dim args As New List(Of Double)()
                    SkipWhiteSpace()
                    If Not MatchChar(")"c) Then
                        Do
                            args.Add(ParseExpression())
                            SkipWhiteSpace()
                            If MatchChar(")"c) Then Exit Do
                            If Not MatchChar(","c) Then
                                Throw New Exception("函数参数分隔符不正确: " & name)
                            End If
                        Loop
                    End If
                    Return EvaluateFunction(name, args)
                End If

                Dim key = NormalizeVariableName(name)
                If _variables.ContainsKey(key) Then
                    Return _variables(key)
                End If

                Throw New Exception("公式变量缺少取值: " & name)
            End Function

            ''' <summary>
            ''' Everything up to whitespace, an operator, a parenthesis or a comma belongs to the
            ''' name. Names may therefore hold Chinese characters, digits and dots, and "P1P2" is
            ''' read as a single unknown name.
            ''' </summary>
            Private Function ParseIdentifier() As String
                Dim start = _index
                Do While _index < _text.Length
                    Dim ch = _text(_index)
                    If Char.IsWhiteSpace(ch) OrElse ch = "+"c OrElse ch = "-"c OrElse ch = "*"c OrElse ch = "/"c OrElse ch = "^"c OrElse ch = "("c OrElse ch = ")"c OrElse ch = ","c Then
                        Exit Do
                    End If
                    _index += 1
                Loop
                Return _text.Substring(start, _index - start).Trim()
            End Function

            ''' <summary>
            ''' Function names match ignoring case. For ROUND, CInt rounds the digits argument to
            ''' the nearest even integer, so 1.5 becomes 2. Math.Round rejects a digits value
            ''' outside 0 to 15 with an exception, which TryEvaluateExpression turns into an error.
            ''' Midpoints round away from zero: ROUND(2.5) is 3 and ROUND(-2.5) is -3.
            ''' </summary>
            Private Function EvaluateFunction(name As String, args As List(Of Double)) As Double
                Dim key = If(name, "").Trim().ToUpperInvariant()
                Select Case key
                    Case "ABS"
                        If args.Count <> 1 Then Throw New Exception("ABS 函数需要1个参数")
                        Return Math.Abs(args(0))
                    Case "MAX"
                        If args.Count = 0 Then Throw New Exception("MAX 函数至少需要1个参数")
                        Return args.Max()
                    Case "MIN"
                        If args.Count = 0 Then Throw New Exception("MIN 函数至少需要1个参数")
                        Return args.Min()
                    Case "ROUND"
                        If args.Count < 1 OrElse args.Count > 2 Then Throw New Exception("ROUND 函数需要1到2个参数")
                        Dim digits = If(args.Count = 2, CInt(args(1)), 0)
                        Return Math.Round(args(0), digits, MidpointRounding.AwayFromZero)
                    Case Else
                        Throw New Exception("不支持的函数: " & name)
                End Select
            End Function

            ''' <summary>
            ''' NUL serves as the end-of-text sentinel that ParsePrimary checks for.
            ''' </summary>
            Private Function PeekChar() As Char
                If _index >= _text.Length Then Return ChrW(0)
                Return _text(_index)
            End Function

            ''' <summary>
            ''' Advances only on a match and skips no whitespace itself, so callers call
            ''' SkipWhiteSpace first.
            ''' </summary>
            Private Function MatchChar(ch As Char) As Boolean
                If _index < _text.Length AndAlso _text(_index) = ch Then
                    _index += 1
                    Return True
                End If
                Return False
            End Function

            Private Sub SkipWhiteSpace()
                Do While _index < _text.Length AndAlso Char.IsWhiteSpace(_text(_index))
                    _index += 1
                Loop
            End Sub
        End Class
    End Class

End Namespace
