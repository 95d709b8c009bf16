' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): internal helpers (cell areas,
' A1 addresses, colours, value conversion). Nothing here is visible to the add-in.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Friend helpers over ClosedXML workbooks for the Excel-style objects. XlArea holds one
    ''' rectangular block of 1-based cells, normalized so R1&lt;=R2 and C1&lt;=C2 and checked
    ''' against the sheet limits. The module turns address text, including defined names, into lists
    ''' of such areas and back into A1 or R1C1 text. It also converts colours between ClosedXML, OLE
    ''' integers and palette indexes, and maps cell errors to integer codes. It writes and reads
    ''' cell values following the Value and Value2 conventions, and rewrites formula references
    ''' between A1 and R1C1 relative to a base cell. Failures surface as a COMException carrying
    ''' Excel's usual error code.
    ''' </summary>
    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    ' One rectangular block of cells (1-based, inclusive).
    Friend Structure XlArea
        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384
        Public R1, C1, R2, C2 As Integer

        Public Sub New(r As Integer, c As Integer)
            Me.New(r, c, r, c)
        End Sub

        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
            If Me.R1 < 1 OrElse Me.C1 < 1 OrElse Me.R2 > MaxRows OrElse Me.C2 > MaxColumns Then
                Throw XlUtil.Failure("Application-defined or object-defined error")
            End If
        End Sub

        Public Shared ReadOnly Property WholeSheet As XlArea
            Get
                Return New XlArea(1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        Public Shared Function [Of](a As IXLRangeAddress) As XlArea
            Return New XlArea(a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
        End Function

        Public ReadOnly Property RowCount As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Public ReadOnly Property EntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxColumns
            End Get
        End Property

        Public ReadOnly Property EntireColumns As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxRows
            End Get
        End Property

        Public ReadOnly Property TopLeft As XlArea
            Get
                Return New XlArea(R1, C1)
            End Get
        End Property

        Public Function Union(o As XlArea) As XlArea
            Return New XlArea(Math.Min(R1, o.R1), Math.Min(C1, o.C1), Math.Max(R2, o.R2), Math.Max(C2, o.C2))
        End Function

        Public Function Intersect(o As XlArea) As XlArea?
            Dim r1n = Math.Max(R1, o.R1), r2n = Math.Min(R2, o.R2), c1n = Math.Max(C1, o.C1), c2n = Math.Min(C2, o.C2)
            If r1n > r2n OrElse c1n > c2n Then Return Nothing
            Return New XlArea(r1n, c1n, r2n, c2n)
        End Function

        Public Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
    End Structure

    Friend Module XlUtil

        ' An optional argument counts as given unless omitted, Nothing, Type.Missing/Missing.Value or DBNull.
        Public Function Given(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is System.Reflection.Missing AndAlso Not TypeOf value Is DBNull
        End Function

        ' The error Excel raises for a failed call (0x800A03EC).
        Public Function Failure(message As String) As COMException
            Return New COMException(message, &H800A03EC)
        End Function

        Public Function ColumnLetters(column As Integer) As String
            Dim s = ""
            Do While column > 0
                Dim m = (column - 1) Mod 26
                s = ChrW(65 + m) & s
                column = (column - m - 1) \ 26
            Loop
            Return s
        End Function

        Public Function ColumnNumber(letters As String) As Integer
            Dim n = 0
            For Each ch In letters.ToUpperInvariant()
                If ch < "A"c OrElse ch > "Z"c Then Throw Failure("Bad column: " & letters)
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Private ReadOnly CellRef As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private ReadOnly ColRef As New Regex("^\$?([A-Za-z]{1,3})$")
        Private ReadOnly RowRef As New Regex("^\$?(\d+)$")

        ' "A1", "$A$1:$B$2", "A:C", "3:5", "A1:B2,D4", "'Sheet'!A1", or a defined name.
        Public Function ParseAddress(ws As Worksheet, text As String) As List(Of XlArea)
            Dim result As New List(Of XlArea)
            ' Only commas split areas here. Excel also takes a space as the intersection operator,
            ' as in "A1:C3 B2:D4". This stub splits that text into three pieces on ":", sends it
            ' to the name lookup and throws.
            For Each rawPart In SplitUnion(text)
                Dim part = rawPart.Trim()
                Dim bang = part.LastIndexOf("!"c)
                If bang >= 0 Then part = part.Substring(bang + 1)
                Dim ends = part.Split(":"c)
                Dim a As XlArea
                If ends.Length = 1 AndAlso CellRef.IsMatch(ends(0)) Then
                    a = CellArea(ends(0))
                ElseIf ends.Length = 2 AndAlso CellRef.IsMatch(ends(0)) AndAlso CellRef.IsMatch(ends(1)) Then
                    a = CellArea(ends(0)).Union(CellArea(ends(1)))
                ElseIf ends.Length = 2 AndAlso ColRef.IsMatch(ends(0)) AndAlso ColRef.IsMatch(ends(1)) Then
                    a = New XlArea(1, ColumnNumber(ends(0).Trim("$"c)), XlArea.MaxRows, ColumnNumber(ends(1).Trim("$"c)))
                ElseIf ends.Length = 2 AndAlso RowRef.IsMatch(ends(0)) AndAlso RowRef.IsMatch(ends(1)) Then
                    a = New XlArea(CInt(ends(0).Trim("$"c)), 1, CInt(ends(1).Trim("$"c)), XlArea.MaxColumns)
                Else
                    Dim named = FindName(ws, rawPart.Trim())
                    If named Is Nothing Then Throw Failure("Method 'Range' of object '_Worksheet' failed")
                    result.AddRange(named)
                    Continue For
                End If
                result.Add(a)
            Next
            If result.Count = 0 Then Throw Failure("Method 'Range' of object '_Worksheet' failed")
            Return result
        End Function

        Private Function SplitUnion(text As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim current As New Text.StringBuilder()
            Dim quoted = False
            For Each ch In text
                If ch = "'"c Then quoted = Not quoted
                If ch = ","c AndAlso Not quoted Then
                    parts.Add(current.ToString()) : current.Clear()
                Else
                    current.Append(ch)
                End If
            Next
            parts.Add(current.ToString())
            Return parts
        End Function

        Private Function CellArea(text As String) As XlArea
            Dim m = CellRef.Match(text)
            Return New XlArea(CInt(m.Groups(2).Value), ColumnNumber(m.Groups(1).Value))
        End Function

        Private Function FindName(ws As Worksheet, text As String) As List(Of XlArea)
            Dim defined As IXLDefinedName = Nothing
            If Not ws.Xl.DefinedNames.TryGetValue(text, defined) AndAlso Not ws.Book.Xl.DefinedNames.TryGetValue(text, defined) Then Return Nothing
            Return defined.Ranges.Select(Function(r) XlArea.Of(r.RangeAddress)).ToList()
        End Function

        Public Function AreaAddress(a As XlArea, rowAbs As Boolean, colAbs As Boolean) As String
            Dim rp = If(rowAbs, "$", ""), cp = If(colAbs, "$", "")
            If a.EntireColumns Then Return cp & ColumnLetters(a.C1) & ":" & cp & ColumnLetters(a.C2)
            If a.EntireRows Then Return rp & a.R1 & ":" & rp & a.R2
            Dim first = cp & ColumnLetters(a.C1) & rp & a.R1
            If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Return first
            Return first & ":" & cp & ColumnLetters(a.C2) & rp & a.R2
        End Function

        Public Function AreaAddressR1C1(a As XlArea, rowAbs As Boolean, colAbs As Boolean, baseRow As Integer, baseCol As Integer) As String
            Dim rr = Function(r As Integer) If(rowAbs, "R" & r, If(r = baseRow, "R", "R[" & (r - baseRow) & "]"))
            Dim cc = Function(c As Integer) If(colAbs, "C" & c, If(c = baseCol, "C", "C[" & (c - baseCol) & "]"))
            If a.EntireColumns Then Return cc(a.C1) & If(a.C1 = a.C2, "", ":" & cc(a.C2))
            If a.EntireRows Then Return rr(a.R1) & If(a.R1 = a.R2, "", ":" & rr(a.R2))
            Dim first = rr(a.R1) & cc(a.C1)
            If a.R1 = a.R2 AndAlso a.C1 = a.C2 Then Return first
            Return first & ":" & rr(a.R2) & cc(a.C2)
        End Function

        ' OLE colour (red + green*256 + blue*65536) of a ClosedXML colour; theme colours are resolved.
        Public Function ToOle(color As XLColor, book As Workbook) As Integer
            Dim c As Drawing.Color
            Try
                If color.ColorType = XLColorType.Theme Then
                    c = book.Xl.Theme.ResolveThemeColor(color.ThemeColor).Color
                    Dim tint = color.ThemeTint
                    If tint <> 0 Then
                        Dim f = Function(v As Integer) CInt(If(tint < 0, v * (1 + tint), v + (255 - v) * tint))
                        c = Drawing.Color.FromArgb(f(c.R), f(c.G), f(c.B))
                    End If
                Else
                    c = color.Color
                End If
            Catch
                Return 0
            End Try
            Return c.R + c.G * 256 + c.B * 65536
        End Function

        Public Function FromOle(ole As Integer) As XLColor
            Return XLColor.FromArgb(ole And &HFF, (ole >> 8) And &HFF, (ole >> 16) And &HFF)
        End Function

        ' Nearest entry of Excel's 56-colour palette (ColorIndex).
        Public Function NearestIndex(ole As Integer) As Integer
            Dim best = 1, bestDistance = Integer.MaxValue
            For i = 1 To 56
                Dim c = XLColor.FromIndex(i + 7).Color
                Dim d = Math.Abs(c.R - (ole And &HFF)) + Math.Abs(c.G - ((ole >> 8) And &HFF)) + Math.Abs(c.B - ((ole >> 16) And &HFF))
                If d < bestDistance Then best = i : bestDistance = d
            Next
            Return best
        End Function

        Public Function FromIndex(index As Integer) As XLColor
            Return XLColor.FromIndex(index + 7)
        End Function

        ' The Int32 error value Excel hands out for a cell error (CVErr).
        Public Function ErrorCode(e As XLError) As Integer
            Select Case e
                Case XLError.NullValue : Return -2146826288
                Case XLError.DivisionByZero : Return -2146826281
                Case XLError.IncompatibleValue : Return -2146826273
                Case XLError.CellReference : Return -2146826265
                Case XLError.NameNotRecognized : Return -2146826259
                Case XLError.NumberInvalid : Return -2146826252
                Case Else : Return -2146826246
            End Select
        End Function

        Private ReadOnly NumberText As New Regex("^\s*[-+]?(\d{1,3}(,\d{3})+|\d+)?(\.\d+)?([eE][-+]?\d+)?\s*$")

        ' Writes what Excel stores when code assigns a value: "=..." is a formula, "'..." text, a number
        ' or TRUE/FALSE typed as text becomes a number/boolean unless the cell is formatted as text.
        Public Sub PutValue(c As IXLCell, v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse TypeOf v Is System.Reflection.Missing Then
                c.Clear(XLClearOptions.Contents)
                Return
            End If
            ' Only formulas, quote-prefixed text, plain numbers and TRUE/FALSE are recognised, and
            ' numbers are parsed in the invariant culture. Excel also turns text such as "50%" or
            ' a typed date into a number or date, and reads numbers by the user's locale. This
            ' stub stores such text unchanged.
            If TypeOf v Is String Then
                Dim s = CStr(v)
                If s.Length = 0 Then
                    c.Clear(XLClearOptions.Contents)
                ElseIf s.Length > 1 AndAlso s(0) = "="c Then
                    c.FormulaA1 = s.Substring(1)
                ElseIf s(0) = "'"c Then
                    c.Value = s.Substring(1)
                    c.Style.IncludeQuotePrefix = True
                ElseIf c.Style.NumberFormat.Format <> "@" AndAlso c.Style.NumberFormat.NumberFormatId <> 49 AndAlso
                       NumberText.IsMatch(s) AndAlso s.Any(Function(ch) Char.IsDigit(ch)) Then
                    c.Value = Double.Parse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture)
                ElseIf String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase) Then
                    c.Value = String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)
                Else
                    c.Value = s
                End If
                Return
            End If
            If TypeOf v Is Boolean Then
                c.Value = CBool(v)
            ElseIf TypeOf v Is Date Then
                c.Value = CDate(v)
            ElseIf TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single OrElse
                   TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is SByte OrElse TypeOf v Is UShort OrElse TypeOf v Is UInteger OrElse TypeOf v Is ULong Then
                c.Value = Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Else
                c.Value = Convert.ToString(v, CultureInfo.CurrentCulture)
            End If
        End Sub

        ' The value Excel hands out for a cell: Value2 gives dates as serial numbers, Value as Date.
        Public Function GetValue(c As IXLCell, asValue As Boolean) As Object
            Dim v As XLCellValue
            Try
                v = c.Value
            Catch
                v = c.CachedValue
            End Try
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                ' Numbers always come back as Double here. Excel's Value gives a
                ' currency-formatted cell as Currency (Decimal in .NET), and only Value2 returns
                ' it as Double.
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ErrorCode(v.GetError())
                Case XLDataType.DateTime : Return If(asValue, CObj(v.GetDateTime()), v.GetDateTime().ToOADate())
                Case XLDataType.TimeSpan : Return v.GetTimeSpan().TotalDays
                Case Else : Return Nothing
            End Select
        End Function

        Private ReadOnly BuiltInFormats As New Dictionary(Of Integer, String) From {
            {0, "General"}, {1, "0"}, {2, "0.00"}, {3, "#,##0"}, {4, "#,##0.00"}, {9, "0%"}, {10, "0.00%"}, {11, "0.00E+00"},
            {14, "yyyy/m/d"}, {20, "h:mm"}, {21, "h:mm:ss"}, {22, "yyyy/m/d h:mm"}, {49, "@"}}

        Public Function FormatOf(style As IXLStyle) As String
            If Not String.IsNullOrEmpty(style.NumberFormat.Format) Then Return style.NumberFormat.Format
            Dim f As String = Nothing
            Return If(BuiltInFormats.TryGetValue(style.NumberFormat.NumberFormatId, f), f, "General")
        End Function

        Private ReadOnly A1Ref As New Regex("(?<![A-Za-z_\d\.""'\]])(\$?)([A-Za-z]{1,3})(\$?)(\d+)(?![\d\(A-Za-z_])")
        Private ReadOnly R1C1Ref As New Regex("(?<![A-Za-z_\d])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![\d\(A-Za-z_])")

        ' Converts the cell references of a formula (outside string literals) between A1 and R1C1.
        Public Function ConvertFormula(formula As String, fromStyle As XlReferenceStyle, toStyle As XlReferenceStyle,
                                       absolute As XlReferenceType, baseRow As Integer, baseCol As Integer) As String
            Dim pieces = formula.Split(""""c)
            For i = 0 To pieces.Length - 1 Step 2
                Dim p = pieces(i)
                Dim rows As Integer = 0, cols As Integer = 0
                If fromStyle = XlReferenceStyle.xlR1C1 Then
                    p = R1C1Ref.Replace(p, Function(m)
                                               Dim rowPart = m.Groups(1).Value, colPart = m.Groups(2).Value
                                               Dim r = If(rowPart = "", baseRow, If(rowPart.StartsWith("["), baseRow + CInt(rowPart.Trim("["c, "]"c)), CInt(rowPart)))
                                               Dim c = If(colPart = "", baseCol, If(colPart.StartsWith("["), baseCol + CInt(colPart.Trim("["c, "]"c)), CInt(colPart)))
                                               Return Reference(r, c, Not rowPart.StartsWith("[") AndAlso rowPart <> "", Not colPart.StartsWith("[") AndAlso colPart <> "",
                                                                toStyle, absolute, baseRow, baseCol)
                                           End Function)
                Else
                    p = A1Ref.Replace(p, Function(m)
                                             Dim c = ColumnNumber(m.Groups(2).Value)
                                             Dim r = CInt(m.Groups(4).Value)
                                             If c > XlArea.MaxColumns OrElse r > XlArea.MaxRows Then Return m.Value
                                             Return Reference(r, c, m.Groups(3).Value = "$", m.Groups(1).Value = "$", toStyle, absolute, baseRow, baseCol)
                                         End Function)
                End If
                pieces(i) = p
            Next
            Return String.Join("""", pieces)
        End Function

        Private Function Reference(r As Integer, c As Integer, rowAbs As Boolean, colAbs As Boolean, toStyle As XlReferenceStyle,
                                   absolute As XlReferenceType, baseRow As Integer, baseCol As Integer) As String
            Select Case absolute
                Case XlReferenceType.xlAbsolute : rowAbs = True : colAbs = True
                Case XlReferenceType.xlAbsRowRelColumn : rowAbs = True : colAbs = False
                Case XlReferenceType.xlRelRowAbsColumn : rowAbs = False : colAbs = True
                Case XlReferenceType.xlRelative : rowAbs = False : colAbs = False
            End Select
            If toStyle = XlReferenceStyle.xlR1C1 Then Return AreaAddressR1C1(New XlArea(r, c), rowAbs, colAbs, baseRow, baseCol)
            Return AreaAddress(New XlArea(r, c), rowAbs, colAbs)
        End Function
    End Module

End Namespace
