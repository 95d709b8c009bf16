' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): Range (and Areas). A range is
' one or more blocks of cells on a sheet; cells, formulas and formats live in the ClosedXML sheet.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Ws As Worksheet
        Friend ReadOnly AreaList As List(Of XlArea)
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(sheet As Worksheet, area As XlArea, Optional kind As RangeKind = RangeKind.Cells)
            Me.New(sheet, New List(Of XlArea) From {area}, kind)
        End Sub

        Friend Sub New(sheet As Worksheet, blocks As List(Of XlArea), Optional kind As RangeKind = RangeKind.Cells)
            Ws = sheet
            AreaList = blocks
            Me.Kind = kind
        End Sub

        Private ReadOnly Property A As XlArea
            Get
                Return AreaList(0)
            End Get
        End Property

        Private ReadOnly Property App As Application
            Get
                Return Ws.Book.App
            End Get
        End Property

        Private Function XlCell(r As Integer, c As Integer) As IXLCell
            Return Ws.Xl.Cell(r, c)
        End Function

        Private Function XlRange(b As XlArea) As IXLRange
            Return Ws.Xl.Range(b.R1, b.C1, b.R2, b.C2)
        End Function

        ' The style to write for a block: whole rows/columns go through ClosedXML's rows/columns.
        Private Function StyleOf(b As XlArea) As IXLStyle
            If b.EntireRows AndAlso b.EntireColumns Then Return Ws.Xl.Style
            If b.EntireRows Then Return Ws.Xl.Rows(b.R1, b.R2).Style
            If b.EntireColumns Then Return Ws.Xl.Columns(b.C1, b.C2).Style
            Return XlRange(b).Style
        End Function

        ''' <summary>
        ''' The format getters built on this (alignment, wrap, shrink, indent, locked, number
        ''' format) read only the top-left cell of the first block. Excel returns Null when the
        ''' cells of the range differ in that format.
        ''' </summary>
        Private ReadOnly Property FirstStyle As IXLStyle
            Get
                Return XlCell(A.R1, A.C1).Style
            End Get
        End Property

        Friend Sub SetStyle(action As Action(Of IXLStyle))
            For Each b In AreaList
                action(StyleOf(b))
            Next
            Ws.Book.Saved = False
        End Sub

        ' Cells, rows or columns one by one, as For Each gives them.
        Private Iterator Function Parts() As IEnumerable(Of Range)
            For Each b In AreaList
                Select Case Kind
                    Case RangeKind.Rows
                        For r = b.R1 To b.R2
                            Yield New Range(Ws, New XlArea(r, b.C1, r, b.C2), RangeKind.Rows)
                        Next
                    Case RangeKind.Columns
                        For c = b.C1 To b.C2
                            Yield New Range(Ws, New XlArea(b.R1, c, b.R2, c), RangeKind.Columns)
                        Next
                    Case Else
                        For r = b.R1 To b.R2
                            For c = b.C1 To b.C2
                                Yield New Range(Ws, New XlArea(r, c))
                            Next
                        Next
                End Select
            Next
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Parts().GetEnumerator()
        End Function

        Private Function CellCount() As Long
            Return AreaList.Sum(Function(b) CLng(b.RowCount) * b.ColumnCount)
        End Function

        ' ---- addressing ----

        ' On Rows/Columns: the i-th row/column ("3:5", "A", "A:C" too); on cells: (r, c) relative to the
        ' top-left cell, or the i-th cell counted across the rows.
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                If Kind = RangeKind.Rows AndAlso Not XlUtil.Given(ColumnIndex) Then
                    Dim first As Integer, last As Integer
                    If TypeOf RowIndex Is String Then
                        Dim ends = CStr(RowIndex).Replace("$", "").Split(":"c)
                        first = CInt(ends(0)) : last = CInt(ends(ends.Length - 1))
                    Else
                        first = CInt(RowIndex) : last = first
                    End If
                    Return New Range(Ws, New XlArea(A.R1 + first - 1, A.C1, A.R1 + last - 1, A.C2), RangeKind.Rows)
                End If
                If Kind = RangeKind.Columns AndAlso Not XlUtil.Given(ColumnIndex) Then
                    Dim first As Integer, last As Integer
                    If TypeOf RowIndex Is String Then
                        Dim ends = CStr(RowIndex).Replace("$", "").Split(":"c)
                        first = If(IsNumeric(ends(0)), CInt(ends(0)), XlUtil.ColumnNumber(ends(0)))
                        last = If(IsNumeric(ends(ends.Length - 1)), CInt(ends(ends.Length - 1)), XlUtil.ColumnNumber(ends(ends.Length - 1)))
                    Else
                        first = CInt(RowIndex) : last = first
                    End If
                    Return New Range(Ws, New XlArea(A.R1, A.C1 + first - 1, A.R2, A.C1 + last - 1), RangeKind.Columns)
                End If
                If XlUtil.Given(ColumnIndex) Then
                    Dim c = If(TypeOf ColumnIndex Is String, XlUtil.ColumnNumber(CStr(ColumnIndex)), CInt(ColumnIndex))
                    Return New Range(Ws, New XlArea(A.R1 + CInt(RowIndex) - 1, A.C1 + c - 1))
                End If
                If TypeOf RowIndex Is String Then
                    Dim rel = XlUtil.ParseAddress(Ws, CStr(RowIndex))
                    Return New Range(Ws, rel.Select(Function(b) New XlArea(b.R1 + A.R1 - 1, b.C1 + A.C1 - 1, b.R2 + A.R1 - 1, b.C2 + A.C1 - 1)).ToList())
                End If
                Dim i = CLng(RowIndex) - 1
                Return New Range(Ws, New XlArea(A.R1 + CInt(i \ A.ColumnCount), A.C1 + CInt(i Mod A.ColumnCount)))
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Ws, AreaList)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Ws, A, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Ws, A, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Ws, AreaList.Select(Function(b) New XlArea(b.R1, 1, b.R2, XlArea.MaxColumns)).ToList(), RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Ws, AreaList.Select(Function(b) New XlArea(1, b.C1, XlArea.MaxRows, b.C2)).ToList(), RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Me)
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Ws
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return A.R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return A.C1
            End Get
        End Property

        ' Rows on a Rows range, columns on a Columns range, else cells (overflows past Integer as in Excel).
        Public ReadOnly Property Count As Integer
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return AreaList.Sum(Function(b) b.RowCount)
                    Case RangeKind.Columns : Return AreaList.Sum(Function(b) b.ColumnCount)
                    Case Else : Return CInt(CellCount())
                End Select
            End Get
        End Property

        Public ReadOnly Property CountLarge As Object
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return CLng(AreaList.Sum(Function(b) b.RowCount))
                    Case RangeKind.Columns : Return CLng(AreaList.Sum(Function(b) b.ColumnCount))
                    Case Else : Return CellCount()
                End Select
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Dim dr = If(XlUtil.Given(RowOffset), CInt(RowOffset), 0)
            Dim dc = If(XlUtil.Given(ColumnOffset), CInt(ColumnOffset), 0)
            Return New Range(Ws, AreaList.Select(Function(b) New XlArea(b.R1 + dr, b.C1 + dc, b.R2 + dr, b.C2 + dc)).ToList(), Kind)
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim rows = If(XlUtil.Given(RowSize), CInt(RowSize), A.RowCount)
            Dim cols = If(XlUtil.Given(ColumnSize), CInt(ColumnSize), A.ColumnCount)
            Return New Range(Ws, New XlArea(A.R1, A.C1, A.R1 + rows - 1, A.C1 + cols - 1))
        End Function

        Friend Function IntersectWith(other As Range) As Range
            If other.Ws IsNot Ws Then Throw XlUtil.Failure("Method 'Intersect' of object '_Application' failed")
            Dim result As New List(Of XlArea)
            For Each b In AreaList
                For Each o In other.AreaList
                    Dim i = b.Intersect(o)
                    If i.HasValue Then result.Add(i.Value)
                Next
            Next
            Return If(result.Count = 0, Nothing, New Range(Ws, result))
        End Function

        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing,
                                         Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1,
                                         Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Dim rowAbs = Not XlUtil.Given(RowAbsolute) OrElse CBool(RowAbsolute)
                Dim colAbs = Not XlUtil.Given(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
                Dim baseCell = TryCast(RelativeTo, Range)
                Dim text = String.Join(",", AreaList.Select(Function(b) If(ReferenceStyle = XlReferenceStyle.xlR1C1,
                    XlUtil.AreaAddressR1C1(b, rowAbs, colAbs, If(baseCell Is Nothing, 1, baseCell.Row), If(baseCell Is Nothing, 1, baseCell.Column)),
                    XlUtil.AreaAddress(b, rowAbs, colAbs))))
                If XlUtil.Given(External) AndAlso CBool(External) Then
                    Dim prefix = "[" & Ws.Book.Name & "]" & Ws.Name
                    If prefix.Any(Function(ch) Not Char.IsLetterOrDigit(ch) AndAlso ch <> "_"c AndAlso ch <> "["c AndAlso ch <> "]"c AndAlso ch <> "."c) Then
                        prefix = "'" & prefix.Replace("'", "''") & "'"
                    End If
                    text = prefix & "!" & text
                End If
                Return text
            End Get
        End Property

        ' ---- values ----

        Private Function ReadValues(asValue As Boolean) As Object
            If A.RowCount = 1 AndAlso A.ColumnCount = 1 Then Return XlUtil.GetValue(XlCell(A.R1, A.C1), asValue)
            Dim result = Array.CreateInstance(GetType(Object), {A.RowCount, A.ColumnCount}, {1, 1})
            For Each c In XlRange(A).CellsUsed(XLCellsUsedOptions.AllContents)
                result.SetValue(XlUtil.GetValue(c, asValue), c.Address.RowNumber - A.R1 + 1, c.Address.ColumnNumber - A.C1 + 1)
            Next
            Return result
        End Function

        ' Undo keeps the cells' contents before an edit made with events on (the user's last edit).
        Private Sub BeforeWrite()
            If Not App.EnableEvents Then Return
            If CellCount() > 10000 Then
                App.UndoCells = Nothing
                Return
            End If
            App.UndoCells = Parts().SelectMany(Function(p) p.Cells.Parts()).Select(Function(cell) New KeyValuePair(Of Range, Object)(cell, cell.CellContent())).ToList()
        End Sub

        Private Sub AfterWrite()
            Ws.Book.Saved = False
            App.OnSheetChange(Ws, Me)
        End Sub

        Friend Function CellContent() As Object
            Dim c = XlCell(A.R1, A.C1)
            If c.HasFormula Then Return "=" & c.FormulaA1
            Return XlUtil.GetValue(c, True)
        End Function

        Friend Sub WriteCellContent(content As Object)
            Dim c = XlCell(A.R1, A.C1)
            If TypeOf content Is String AndAlso CStr(content).StartsWith("=") Then
                c.FormulaA1 = CStr(content).Substring(1)
            ElseIf content Is Nothing Then
                c.Clear(XLClearOptions.Contents)
            Else
                c.Value = XLCellValue.FromObject(content)
            End If
        End Sub

        ' A 2-D array fills the first block (a single row/column repeats, cells past the array get #N/A);
        ' a 1-D array is one row; anything else goes into every cell.
        Private Sub WriteValues(value As Object, put As Action(Of IXLCell, Object))
            BeforeWrite()
            Dim arr = TryCast(value, Array)
            If arr IsNot Nothing Then
                Dim twoD = arr.Rank = 2
                Dim n0 = If(twoD, arr.GetLength(0), 1), n1 = If(twoD, arr.GetLength(1), arr.GetLength(0))
                For r = A.R1 To A.R2
                    For c = A.C1 To A.C2
                        Dim i = If(n0 = 1, 0, r - A.R1), j = If(n1 = 1, 0, c - A.C1)
                        If i >= n0 OrElse j >= n1 Then
                            XlCell(r, c).Value = XLError.NoValueAvailable
                        ElseIf twoD Then
                            put(XlCell(r, c), arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j))
                        Else
                            put(XlCell(r, c), arr.GetValue(arr.GetLowerBound(0) + j))
                        End If
                    Next
                Next
            ElseIf value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then
                For Each b In AreaList
                    XlRange(b).Clear(XLClearOptions.Contents)
                Next
            Else
                For Each b In AreaList
                    For r = b.R1 To b.R2
                        For c = b.C1 To b.C2
                            put(XlCell(r, c), value)
                        Next
                    Next
                Next
            End If
            AfterWrite()
        End Sub

        Public Property Value2 As Object
            Get
                Return ReadValues(False)
            End Get
            Set(value As Object)
                WriteValues(value, AddressOf XlUtil.PutValue)
            End Set
        End Property

        ''' <summary>
        ''' RangeValueDataType is ignored here. Excel uses it to return or accept other forms of the
        ''' data, such as XML spreadsheet text.
        ''' </summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Return ReadValues(True)
            End Get
            Set(value As Object)
                WriteValues(value, AddressOf XlUtil.PutValue)
            End Set
        End Property

        Private Function CellFormula(c As IXLCell, r1c1 As Boolean) As Object
            If c.HasFormula Then Return "=" & If(r1c1, c.FormulaR1C1, c.FormulaA1)
            Dim v = XlUtil.GetValue(c, False)
            If v Is Nothing Then Return ""
            If TypeOf v Is Double Then Return CDbl(v).ToString("G15", CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Integer Then Return c.Value.ToString(CultureInfo.InvariantCulture)
            Return CStr(v)
        End Function

        Private Function ReadFormulas(r1c1 As Boolean) As Object
            If A.RowCount = 1 AndAlso A.ColumnCount = 1 Then Return CellFormula(XlCell(A.R1, A.C1), r1c1)
            Dim result = Array.CreateInstance(GetType(Object), {A.RowCount, A.ColumnCount}, {1, 1})
            For r = 1 To A.RowCount
                For c = 1 To A.ColumnCount
                    result.SetValue("", r, c)
                Next
            Next
            For Each c In XlRange(A).CellsUsed(XLCellsUsedOptions.AllContents)
                result.SetValue(CellFormula(c, r1c1), c.Address.RowNumber - A.R1 + 1, c.Address.ColumnNumber - A.C1 + 1)
            Next
            Return result
        End Function

        ' A formula written to many cells is adjusted per cell, as Excel does (through its R1C1 form).
        Private Sub WriteFormulas(value As Object, r1c1 As Boolean)
            Dim s = TryCast(value, String)
            Dim put As Action(Of IXLCell, Object) =
                Sub(cell, v)
                    Dim f = TryCast(v, String)
                    If r1c1 AndAlso f IsNot Nothing AndAlso f.Length > 1 AndAlso f(0) = "="c Then
                        cell.FormulaR1C1 = f.Substring(1)
                    Else
                        XlUtil.PutValue(cell, v)
                    End If
                End Sub
            If s Is Nothing OrElse s.Length < 2 OrElse s(0) <> "="c OrElse (A.RowCount = 1 AndAlso A.ColumnCount = 1 AndAlso AreaList.Count = 1) Then
                WriteValues(value, put)
                Return
            End If
            Dim text As String
            If r1c1 Then
                text = s.Substring(1)
            Else
                Dim topLeft = XlCell(A.R1, A.C1)
                topLeft.FormulaA1 = s.Substring(1)
                text = topLeft.FormulaR1C1
            End If
            WriteValues("=" & text, Sub(cell, v) cell.FormulaR1C1 = text)
        End Sub

        Public Property Formula As Object
            Get
                Return ReadFormulas(False)
            End Get
            Set(value As Object)
                WriteFormulas(value, False)
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the same formula text as Formula. Excel's FormulaLocal uses the
        ''' function names and separators of the user's language settings.
        ''' </summary>
        Public Property FormulaLocal As Object
            Get
                Return ReadFormulas(False)
            End Get
            Set(value As Object)
                WriteFormulas(value, False)
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return ReadFormulas(True)
            End Get
            Set(value As Object)
                WriteFormulas(value, True)
            End Set
        End Property

        ' True/False, or DBNull when only some cells hold formulas.
        Public ReadOnly Property HasFormula As Object
            Get
                Dim total = CellCount()
                Dim withFormula = AreaList.Sum(Function(b) CLng(XlRange(b).CellsUsed(XLCellsUsedOptions.Contents).Count(Function(c) c.HasFormula)))
                If withFormula = 0 Then Return False
                If withFormula = total Then Return True
                Return DBNull.Value
            End Get
        End Property

        Public ReadOnly Property Text As Object
            Get
                Try
                    ' Only the top-left cell's formatted text is returned. Excel returns Null when
                    ' the cells of a multi-cell range show different text, and shows # signs when
                    ' a number is too wide for its column.
                    Return XlCell(A.R1, A.C1).GetFormattedString(CultureInfo.CurrentCulture)
                Catch
                    Return CStr(If(XlUtil.GetValue(XlCell(A.R1, A.C1), False), ""))
                End Try
            End Get
        End Property

        Public Property NumberFormat As Object
            Get
                Return XlUtil.FormatOf(FirstStyle)
            End Get
            Set(value As Object)
                SetStyle(Sub(s) If String.Equals(CStr(value), "General", StringComparison.OrdinalIgnoreCase) Then s.NumberFormat.NumberFormatId = 0 Else s.NumberFormat.Format = CStr(value))
            End Set
        End Property

        ''' <summary>
        ''' Here this is the same string as NumberFormat. Excel's NumberFormatLocal gives the format
        ''' code in the user's language.
        ''' </summary>
        Public Property NumberFormatLocal As Object
            Get
                Return NumberFormat
            End Get
            Set(value As Object)
                NumberFormat = value
            End Set
        End Property

        ' ---- formats ----

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Dim s = If(XlUtil.Given(Start), CInt(Start), 1)
            Dim textLength = CStr(If(XlUtil.GetValue(XlCell(A.R1, A.C1), False), "")).Length
            Dim l = If(XlUtil.Given(Length), CInt(Length), textLength - s + 1)
            Return New Characters(Me, s, l)
        End Function

        Friend Function CellAt(r As Integer, c As Integer) As IXLCell
            Return XlCell(r, c)
        End Function

        Public Property HorizontalAlignment As Object
            Get
                Select Case FirstStyle.Alignment.Horizontal
                    Case XLAlignmentHorizontalValues.Left : Return CInt(XlHAlign.xlHAlignLeft)
                    Case XLAlignmentHorizontalValues.Center : Return CInt(XlHAlign.xlHAlignCenter)
                    Case XLAlignmentHorizontalValues.Right : Return CInt(XlHAlign.xlHAlignRight)
                    Case XLAlignmentHorizontalValues.Fill : Return CInt(XlHAlign.xlHAlignFill)
                    Case XLAlignmentHorizontalValues.Justify : Return CInt(XlHAlign.xlHAlignJustify)
                    Case XLAlignmentHorizontalValues.CenterContinuous : Return CInt(XlHAlign.xlHAlignCenterAcrossSelection)
                    Case XLAlignmentHorizontalValues.Distributed : Return CInt(XlHAlign.xlHAlignDistributed)
                    Case Else : Return CInt(XlHAlign.xlHAlignGeneral)
                End Select
            End Get
            Set(value As Object)
                Dim h As XLAlignmentHorizontalValues
                Select Case CInt(value)
                    Case XlHAlign.xlHAlignLeft : h = XLAlignmentHorizontalValues.Left
                    Case XlHAlign.xlHAlignCenter : h = XLAlignmentHorizontalValues.Center
                    Case XlHAlign.xlHAlignRight : h = XLAlignmentHorizontalValues.Right
                    Case XlHAlign.xlHAlignFill : h = XLAlignmentHorizontalValues.Fill
                    Case XlHAlign.xlHAlignJustify : h = XLAlignmentHorizontalValues.Justify
                    Case XlHAlign.xlHAlignCenterAcrossSelection : h = XLAlignmentHorizontalValues.CenterContinuous
                    Case XlHAlign.xlHAlignDistributed : h = XLAlignmentHorizontalValues.Distributed
                    Case Else : h = XLAlignmentHorizontalValues.General
                End Select
                SetStyle(Sub(s) s.Alignment.Horizontal = h)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Select Case FirstStyle.Alignment.Vertical
                    Case XLAlignmentVerticalValues.Top : Return CInt(XlVAlign.xlVAlignTop)
                    Case XLAlignmentVerticalValues.Center : Return CInt(XlVAlign.xlVAlignCenter)
                    Case XLAlignmentVerticalValues.Justify : Return CInt(XlVAlign.xlVAlignJustify)
                    Case XLAlignmentVerticalValues.Distributed : Return CInt(XlVAlign.xlVAlignDistributed)
                    Case Else : Return CInt(XlVAlign.xlVAlignBottom)
                End Select
            End Get
            Set(value As Object)
                Dim v As XLAlignmentVerticalValues
                Select Case CInt(value)
                    Case XlVAlign.xlVAlignTop : v = XLAlignmentVerticalValues.Top
                    Case XlVAlign.xlVAlignCenter : v = XLAlignmentVerticalValues.Center
                    Case XlVAlign.xlVAlignJustify : v = XLAlignmentVerticalValues.Justify
                    Case XlVAlign.xlVAlignDistributed : v = XLAlignmentVerticalValues.Distributed
                    Case Else : v = XLAlignmentVerticalValues.Bottom
                End Select
                SetStyle(Sub(s) s.Alignment.Vertical = v)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return FirstStyle.Alignment.WrapText
            End Get
            Set(value As Object)
                SetStyle(Sub(s) s.Alignment.WrapText = CBool(value))
            End Set
        End Property

        Public Property ShrinkToFit As Object
            Get
                Return FirstStyle.Alignment.ShrinkToFit
            End Get
            Set(value As Object)
                SetStyle(Sub(s) s.Alignment.ShrinkToFit = CBool(value))
            End Set
        End Property

        Public Property IndentLevel As Object
            Get
                Return FirstStyle.Alignment.Indent
            End Get
            Set(value As Object)
                SetStyle(Sub(s) s.Alignment.Indent = CInt(value))
            End Set
        End Property

        Public Property Locked As Object
            Get
                Return FirstStyle.Protection.Locked
            End Get
            Set(value As Object)
                SetStyle(Sub(s) s.Protection.Locked = CBool(value))
            End Set
        End Property

        Public Function BorderAround(Optional LineStyle As Object = Nothing, Optional Weight As XlBorderWeight = XlBorderWeight.xlThin,
                                     Optional ColorIndex As XlColorIndex = XlColorIndex.xlColorIndexAutomatic, Optional Color As Object = Nothing) As Object
            For Each edge In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight}
                Dim border = Borders(edge)
                border.LineStyle = If(XlUtil.Given(LineStyle), LineStyle, XlLineStyle.xlContinuous)
                border.Weight = Weight
                If XlUtil.Given(Color) Then
                    border.Color = Color
                ElseIf ColorIndex <> XlColorIndex.xlColorIndexAutomatic Then
                    border.ColorIndex = ColorIndex
                End If
            Next
            Return True
        End Function

        ' ---- geometry ----

        Private Shared Function WidthPoints(chars As Double) As Double
            If chars <= 0 Then Return 0
            Return Math.Truncate(If(chars < 1, chars * 12, chars * 7 + 5)) * 0.75
        End Function

        Public ReadOnly Property Width As Object
            Get
                Dim total = 0.0
                ' At most 1001 columns are summed, and each width assumes 7 pixels per character
                ' plus 5 pixels of padding. For example, 8.43 characters gives trunc(64.01) = 64
                ' pixels, which is 48 points. Excel sums every column and measures with the
                ' workbook's Normal font.
                For c = A.C1 To Math.Min(A.C2, A.C1 + 1000)
                    Dim col = Ws.Xl.Column(c)
                    If Not col.IsHidden Then total += WidthPoints(col.Width)
                Next
                Return total
            End Get
        End Property

        Public ReadOnly Property Height As Object
            Get
                Dim total = 0.0
                ' At most 100001 rows are summed, while Excel's Height covers every row of the
                ' range.
                For r = A.R1 To Math.Min(A.R2, A.R1 + 100000)
                    Dim row = Ws.Xl.Row(r)
                    If Not row.IsHidden Then total += row.Height
                Next
                Return total
            End Get
        End Property

        Public Property RowHeight As Object
            Get
                ' Only the first row's height is read. Excel returns Null when the rows of the
                ' range have different heights.
                Return Ws.Xl.Row(A.R1).Height
            End Get
            Set(value As Object)
                For Each b In AreaList
                    If b.EntireColumns Then Ws.Xl.RowHeight = CDbl(value)
                    Dim last = If(b.EntireColumns, Math.Max(b.R1, LastUsedRow()), b.R2)
                    Ws.Xl.Rows(b.R1, last).Height = CDbl(value)
                Next
                Ws.Book.Saved = False
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                ' Only the first column's width is read. Excel returns Null when the columns of
                ' the range have different widths.
                Return Ws.Xl.Column(A.C1).Width
            End Get
            Set(value As Object)
                For Each b In AreaList
                    If b.EntireRows Then Ws.Xl.ColumnWidth = CDbl(value)
                    Dim last = If(b.EntireRows, Math.Max(b.C1, LastUsedColumn()), b.C2)
                    Ws.Xl.Columns(b.C1, last).Width = CDbl(value)
                Next
                Ws.Book.Saved = False
            End Set
        End Property

        Private Function LastUsedRow() As Integer
            Dim r = Ws.Xl.LastRowUsed(XLCellsUsedOptions.All)
            Return If(r Is Nothing, 1, r.RowNumber())
        End Function

        Private Function LastUsedColumn() As Integer
            Dim c = Ws.Xl.LastColumnUsed(XLCellsUsedOptions.All)
            Return If(c Is Nothing, 1, c.ColumnNumber())
        End Function

        Private ReadOnly Property ByColumns As Boolean
            Get
                Return Kind = RangeKind.Columns OrElse (A.EntireColumns AndAlso Not A.EntireRows)
            End Get
        End Property

        Public Property Hidden As Object
            Get
                Return If(ByColumns, Ws.Xl.Column(A.C1).IsHidden, Ws.Xl.Row(A.R1).IsHidden)
            End Get
            Set(value As Object)
                ' Here any range hides or shows its rows (its columns when ByColumns). Excel
                ' raises an error when Hidden is set on a range that is not made of whole rows or
                ' columns.
                For Each b In AreaList
                    If ByColumns Then
                        If CBool(value) Then Ws.Xl.Columns(b.C1, b.C2).Hide() Else Ws.Xl.Columns(b.C1, b.C2).Unhide()
                    Else
                        If CBool(value) Then Ws.Xl.Rows(b.R1, b.R2).Hide() Else Ws.Xl.Rows(b.R1, b.R2).Unhide()
                    End If
                Next
                Ws.Book.Saved = False
            End Set
        End Property

        Public Property OutlineLevel As Object
            Get
                Return If(ByColumns, Ws.Xl.Column(A.C1).OutlineLevel, Ws.Xl.Row(A.R1).OutlineLevel) + 1
            End Get
            Set(value As Object)
                For Each b In AreaList
                    If ByColumns Then
                        For Each xlCol In Ws.Xl.Columns(b.C1, b.C2) : xlCol.OutlineLevel = CInt(value) - 1 : Next
                    Else
                        For Each xlRow In Ws.Xl.Rows(b.R1, b.R2) : xlRow.OutlineLevel = CInt(value) - 1 : Next
                    End If
                Next
            End Set
        End Property

        ' ---- merges ----

        Private Function MergedBlocks() As List(Of XlArea)
            Return Ws.Xl.MergedRanges.Select(Function(m) XlArea.Of(m.RangeAddress)).ToList()
        End Function

        ' True when every cell is part of a merged block, False when none is, DBNull when some are.
        Public ReadOnly Property MergeCells As Object
            Get
                Dim covered As Long = 0
                For Each m In MergedBlocks()
                    For Each b In AreaList
                        Dim i = m.Intersect(b)
                        If i.HasValue Then covered += CLng(i.Value.RowCount) * i.Value.ColumnCount
                    Next
                Next
                If covered = 0 Then Return False
                If covered >= CellCount() Then Return True
                Return DBNull.Value
            End Get
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                For Each m In MergedBlocks()
                    If m.Contains(A.R1, A.C1) Then Return New Range(Ws, m)
                Next
                Return Me
            End Get
        End Property

        ' Merges each block (each row of it when Across); only the top-left value stays, as in Excel.
        Public Sub Merge(Optional Across As Object = Nothing)
            Dim rowsApart = XlUtil.Given(Across) AndAlso CBool(Across)
            For Each b In AreaList
                Dim pieces = If(rowsApart, Enumerable.Range(b.R1, b.RowCount).Select(Function(r) New XlArea(r, b.C1, r, b.C2)).ToList(), New List(Of XlArea) From {b})
                For Each p In pieces
                    If p.RowCount = 1 AndAlso p.ColumnCount = 1 Then Continue For
                    For Each m In MergedBlocks()
                        If m.Intersect(p).HasValue Then Ws.Xl.Range(m.R1, m.C1, m.R2, m.C2).Unmerge()
                    Next
                    For Each c In XlRange(p).CellsUsed(XLCellsUsedOptions.Contents)
                        If c.Address.RowNumber <> p.R1 OrElse c.Address.ColumnNumber <> p.C1 Then c.Clear(XLClearOptions.Contents)
                    Next
                    XlRange(p).Merge(False)
                Next
            Next
            Ws.Book.Saved = False
        End Sub

        Public Sub UnMerge()
            For Each m In MergedBlocks()
                If AreaList.Any(Function(b) m.Intersect(b).HasValue) Then Ws.Xl.Range(m.R1, m.C1, m.R2, m.C2).Unmerge()
            Next
            Ws.Book.Saved = False
        End Sub

        ' ---- selection ----

        ' Selects the range on the active sheet (its top-left cell becomes the active cell); raises SheetSelectionChange.
        Public Function [Select]() As Object
            If App.ActiveBook IsNot Ws.Book OrElse Ws.Book.ActiveWs IsNot Ws Then Throw XlUtil.Failure("Select method of Range class failed")
            Dim before = Ws.Sel.Address(True, True)
            Ws.Sel = New Range(Ws, AreaList.ToList())
            Ws.ActiveCellRange = New Range(Ws, A.TopLeft)
            If before <> Ws.Sel.Address(True, True) Then App.OnSheetSelectionChange(Ws, Ws.Sel)
            Return True
        End Function

        ' ---- editing ----

        Public Function ClearContents() As Object
            BeforeWrite()
            For Each b In AreaList
                XlRange(b).Clear(XLClearOptions.Contents)
            Next
            AfterWrite()
            Return True
        End Function

        Public Function Clear() As Object
            BeforeWrite()
            For Each b In AreaList
                XlRange(b).Clear(XLClearOptions.All)
            Next
            AfterWrite()
            Return True
        End Function

        ' Column widths / row heights to fit the contents (on whole rows or columns, as in Excel).
        Public Function AutoFit() As Object
            For Each b In AreaList
                If ByColumns OrElse (Kind = RangeKind.Cells AndAlso Not b.EntireRows) Then
                    Dim last = If(b.EntireRows, Math.Max(b.C1, LastUsedColumn()), b.C2)
                    Dim rowsLast = If(b.EntireColumns, Math.Max(1, LastUsedRow()), b.R2)
                    Ws.Xl.Columns(b.C1, last).AdjustToContents(If(b.EntireColumns, 1, b.R1), rowsLast)
                Else
                    Dim last = If(b.EntireColumns, Math.Max(b.R1, LastUsedRow()), b.R2)
                    Ws.Xl.Rows(b.R1, last).AdjustToContents()
                End If
            Next
            Ws.Book.Saved = False
            Return True
        End Function

        ' Whole rows/columns are inserted as such; a block shifts the cells below (xlShiftDown) or to its right.
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            ' CopyOrigin is ignored. Excel uses it to choose which neighbouring cells the inserted
            ' cells take their formats from.
            Dim b = A
            If b.EntireRows Then
                Ws.Xl.Row(b.R1).InsertRowsAbove(b.RowCount)
            ElseIf b.EntireColumns Then
                Ws.Xl.Column(b.C1).InsertColumnsBefore(b.ColumnCount)
            Else
                Dim down = If(XlUtil.Given(Shift), CInt(Shift) = XlInsertShiftDirection.xlShiftDown, b.ColumnCount >= b.RowCount)
                If down Then XlRange(b).InsertRowsAbove(b.RowCount) Else XlRange(b).InsertColumnsBefore(b.ColumnCount)
            End If
            App.UndoCells = Nothing
            AfterWrite()
            Return True
        End Function

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            For Each b In AreaList.OrderByDescending(Function(x) x.R1).ThenByDescending(Function(x) x.C1).ToList()
                If b.EntireRows Then
                    Ws.Xl.Rows(b.R1, b.R2).Delete()
                ElseIf b.EntireColumns Then
                    Ws.Xl.Columns(b.C1, b.C2).Delete()
                Else
                    Dim up = If(XlUtil.Given(Shift), CInt(Shift) = XlDeleteShiftDirection.xlShiftUp, b.ColumnCount >= b.RowCount)
                    XlRange(b).Delete(If(up, XLShiftDeletedCells.ShiftCellsUp, XLShiftDeletedCells.ShiftCellsLeft))
                End If
            Next
            App.UndoCells = Nothing
            AfterWrite()
            Return True
        End Function

        Public Function Group(Optional Start As Object = Nothing, Optional [End] As Object = Nothing, Optional By As Object = Nothing,
                              Optional Periods As Object = Nothing) As Object
            ' Start, End, By and Periods are ignored. Excel uses them when grouping a pivot-table
            ' field.
            For Each b In AreaList
                If ByColumns Then Ws.Xl.Columns(b.C1, b.C2).Group() Else Ws.Xl.Rows(b.R1, b.R2).Group()
            Next
            Ws.Book.Saved = False
            Return True
        End Function

        Public Function Ungroup() As Object
            For Each b In AreaList
                If ByColumns Then Ws.Xl.Columns(b.C1, b.C2).Ungroup() Else Ws.Xl.Rows(b.R1, b.R2).Ungroup()
            Next
            Ws.Book.Saved = False
            Return True
        End Function

        Public Function ClearOutline() As Object
            For Each b In AreaList
                Dim lastRow = If(b.EntireColumns, Math.Max(b.R1, LastUsedRow()), b.R2)
                Dim lastCol = If(b.EntireRows, Math.Max(b.C1, LastUsedColumn()), b.C2)
                Ws.Xl.Rows(b.R1, lastRow).Ungroup(True)
                Ws.Xl.Columns(b.C1, lastCol).Ungroup(True)
            Next
            Return True
        End Function

        ' Copy(dest) copies values and formats there; Copy() puts the range on the clipboard for PasteSpecial.
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Dim dest = TryCast(Destination, Range)
            If dest Is Nothing Then
                App.Clipboard = Me
                App.ClipboardCut = False
                Return True
            End If
            CopyBlock(dest, XlPasteType.xlPasteAll)
            Return True
        End Function

        Private Sub CopyBlock(dest As Range, what As XlPasteType)
            Dim src = A
            Dim target = New Range(dest.Ws, New XlArea(dest.Row, dest.Column, dest.Row + Math.Min(src.RowCount, XlArea.MaxRows - dest.Row + 1) - 1,
                                                       dest.Column + Math.Min(src.ColumnCount, XlArea.MaxColumns - dest.Column + 1) - 1))
            Select Case what
                Case XlPasteType.xlPasteColumnWidths
                    For i = 0 To Math.Min(src.ColumnCount, 1000) - 1
                        dest.Ws.Xl.Column(dest.Column + i).Width = Ws.Xl.Column(src.C1 + i).Width
                    Next
                    Return
                Case XlPasteType.xlPasteValues
                    target.Value2 = Value2
                Case XlPasteType.xlPasteFormulas
                    target.Formula = Formula
                Case XlPasteType.xlPasteFormats
                    For Each c In XlRange(src).Cells(True, XLCellsUsedOptions.All)
                        dest.Ws.Xl.Cell(dest.Row + c.Address.RowNumber - src.R1, dest.Column + c.Address.ColumnNumber - src.C1).Style = c.Style
                    Next
                Case Else
                    Dim used = XlRange(src)
                    If src.EntireColumns OrElse src.EntireRows Then
                        Dim lastRow = If(src.EntireColumns, Math.Max(1, LastUsedRow()), src.R2)
                        Dim lastCol = If(src.EntireRows, Math.Max(1, LastUsedColumn()), src.C2)
                        used = Ws.Xl.Range(src.R1, src.C1, lastRow, lastCol)
                    End If
                    used.CopyTo(dest.Ws.Xl.Cell(dest.Row, dest.Column))
                    dest.Ws.Book.Saved = False
                    dest.Ws.Book.App.OnSheetChange(dest.Ws, target)
            End Select
        End Sub

        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll,
                                     Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone,
                                     Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            ' Operation, SkipBlanks and Transpose are ignored. The paste never adds to or
            ' multiplies the target, never skips blank source cells and never swaps rows and
            ' columns, all of which Excel does when asked.
            If App.Clipboard Is Nothing Then Throw XlUtil.Failure("PasteSpecial method of Range class failed")
            App.Clipboard.CopyBlock(Me, Paste)
            Return True
        End Function

        ' Visible cells / the last used cell / constants / formulas / blanks; no cells found fails as in Excel.
        ' On a single cell Excel looks at the whole used range, and so does this.
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' The Value argument is ignored. Excel uses it with xlCellTypeConstants or
            ' xlCellTypeFormulas to keep only numbers, text, logicals or errors.
            Dim used = Ws.UsedRange.A
            If Type = XlCellType.xlCellTypeLastCell Then Return New Range(Ws, New XlArea(used.R2, used.C2))
            Dim scope = If(CellCount() = 1, New List(Of XlArea) From {used}, AreaList)
            Dim found As New List(Of XlArea)
            Select Case Type
                Case XlCellType.xlCellTypeVisible
                    For Each b In scope
                        Dim rowRuns = Runs(b.R1, b.R2, Math.Max(LastUsedRow(), b.R1), Function(r) Ws.Xl.Row(r).IsHidden)
                        Dim colRuns = Runs(b.C1, b.C2, Math.Max(LastUsedColumn(), b.C1), Function(c) Ws.Xl.Column(c).IsHidden)
                        For Each rr In rowRuns
                            For Each cc In colRuns
                                found.Add(New XlArea(rr.Key, cc.Key, rr.Value, cc.Value))
                            Next
                        Next
                    Next
                Case XlCellType.xlCellTypeConstants, XlCellType.xlCellTypeFormulas, XlCellType.xlCellTypeBlanks
                    For Each b In scope
                        Dim inUsed = b.Intersect(used)
                        If Not inUsed.HasValue Then Continue For
                        Dim u = inUsed.Value
                        For r = u.R1 To u.R2
                            For c = u.C1 To u.C2
                                Dim cell = XlCell(r, c)
                                Dim hit As Boolean
                                Select Case Type
                                    Case XlCellType.xlCellTypeFormulas : hit = cell.HasFormula
                                    Case XlCellType.xlCellTypeConstants : hit = Not cell.HasFormula AndAlso Not cell.IsEmpty()
                                    Case Else : hit = Not cell.HasFormula AndAlso cell.IsEmpty()
                                End Select
                                If hit Then found.Add(New XlArea(r, c))
                            Next
                        Next
                    Next
                Case Else
                    ' Other cell types, such as comments, validation or conditional formats, are
                    ' not searched here and always fail, even where Excel would find cells.
                    Throw XlUtil.Failure("No cells were found.")
            End Select
            If found.Count = 0 Then Throw XlUtil.Failure("No cells were found.")
            Return New Range(Ws, found)
        End Function

        ' Runs (first, last) of positions in first..last that are not hidden; past scanLimit all count as shown.
        Private Shared Function Runs(first As Integer, last As Integer, scanLimit As Integer, hidden As Func(Of Integer, Boolean)) As List(Of KeyValuePair(Of Integer, Integer))
            Dim result As New List(Of KeyValuePair(Of Integer, Integer))
            Dim start = -1
            For i = first To last
                If i > scanLimit Then
                    If start < 0 Then start = i
                    Exit For
                End If
                If hidden(i) Then
                    If start >= 0 Then result.Add(New KeyValuePair(Of Integer, Integer)(start, i - 1))
                    start = -1
                ElseIf start < 0 Then
                    start = i
                End If
            Next
            If start >= 0 Then result.Add(New KeyValuePair(Of Integer, Integer)(start, last))
            Return result
        End Function

        ' AutoFilter() toggles the filter; AutoFilter(Field, Criteria1) filters that column (no criteria: shows all).
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As Object = Nothing,
                                   Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            ' Operator, Criteria2 and VisibleDropDown are ignored, so two-criteria, top-10 and
            ' other operator-based filters are not applied as Excel applies them.
            If Not XlUtil.Given(Field) Then
                If Ws.Xl.AutoFilter.IsEnabled Then Ws.Xl.AutoFilter.Clear() Else XlRange(A).SetAutoFilter()
                Return True
            End If
            Dim criteria = If(XlUtil.Given(Criteria1), CStr(Criteria1), "")
            If criteria = "" Then
                ' Every row shown: the filter is set again without columns, as ClosedXML cannot save a column left without criteria.
                Dim filtered = If(Ws.Xl.AutoFilter.IsEnabled, Ws.Xl.AutoFilter.Range, XlRange(A))
                Ws.Xl.AutoFilter.Clear()
                filtered.SetAutoFilter()
            Else
                Dim filter = If(Ws.Xl.AutoFilter.IsEnabled, Ws.Xl.AutoFilter, XlRange(A).SetAutoFilter())
                filter.Column(CInt(Field)).AddFilter(criteria.TrimStart("="c), True)
            End If
            Return True
        End Function

        Public Function Calculate() As Object
            ' This recalculates every formula on the sheet. Excel's Range.Calculate recalculates
            ' only the cells of the range.
            Ws.Xl.RecalculateAllFormulas()
            Return True
        End Function

        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim cell = XlCell(A.R1, A.C1)
            If cell.HasComment Then Throw XlUtil.Failure("AddComment method of Range class failed")
            Dim note = cell.CreateComment()
            If XlUtil.Given(Text) Then note.AddText(CStr(Text))
            Ws.Book.Saved = False
            Return New Comment(cell)
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                Dim cell = XlCell(A.R1, A.C1)
                Return If(cell.HasComment, New Comment(cell), Nothing)
            End Get
        End Property

        ' ---- navigation and search ----

        ' Ctrl+arrow: the edge of the current block of filled cells, or the next filled cell, or the sheet's edge.
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim vertical = Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlDown
                Dim forward = Direction = XlDirection.xlDown OrElse Direction = XlDirection.xlToRight
                Dim line = If(vertical, CType(Ws.Xl.Column(A.C1), IXLRangeBase), Ws.Xl.Row(A.R1))
                Dim filled As New HashSet(Of Integer)(line.CellsUsed(XLCellsUsedOptions.Contents).Select(Function(c) If(vertical, c.Address.RowNumber, c.Address.ColumnNumber)))
                Dim pos = If(vertical, A.R1, A.C1)
                Dim limit = If(vertical, XlArea.MaxRows, XlArea.MaxColumns)
                Dim [step] = If(forward, 1, -1)
                Dim nextPos = pos + [step]
                Dim result As Integer
                If nextPos < 1 OrElse nextPos > limit Then
                    result = pos
                ElseIf filled.Contains(pos) AndAlso filled.Contains(nextPos) Then
                    result = nextPos
                    Do While filled.Contains(result + [step])
                        result += [step]
                    Loop
                Else
                    Dim candidates = filled.Where(Function(p) If(forward, p > pos, p < pos)).ToList()
                    If candidates.Count = 0 Then
                        result = If(forward, limit, 1)
                    Else
                        result = If(forward, candidates.Min(), candidates.Max())
                    End If
                End If
                Return New Range(Ws, If(vertical, New XlArea(result, A.C1), New XlArea(A.R1, result)))
            End Get
        End Property

        ' Searches the filled cells of the range (wildcards * ? ~), starting after After, wrapping round;
        ' Nothing when no cell matches.
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing,
                             Optional SearchOrder As Object = Nothing, Optional SearchDirection As XlSearchDirection = XlSearchDirection.xlNext,
                             Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            ' MatchByte and SearchFormat are ignored, and an unset LookIn, LookAt, SearchOrder or
            ' MatchCase falls back to a fixed default. Excel instead reuses the settings from the
            ' last Find or from the Find dialog.
            Dim search As New FindSpec With {
                .Scope = Me,
                .What = Convert.ToString(What, CultureInfo.InvariantCulture),
                .InFormulas = Not XlUtil.Given(LookIn) OrElse CInt(LookIn) = XlFindLookIn.xlFormulas,
                .Whole = XlUtil.Given(LookAt) AndAlso CInt(LookAt) = XlLookAt.xlWhole,
                .ByColumns = XlUtil.Given(SearchOrder) AndAlso CInt(SearchOrder) = XlSearchOrder.xlByColumns,
                .MatchCase = XlUtil.Given(MatchCase) AndAlso CBool(MatchCase)}
            App.LastFind = search
            Return search.Run(TryCast(After, Range), SearchDirection = XlSearchDirection.xlPrevious)
        End Function

        Public Function FindNext(Optional After As Object = Nothing) As Range
            If App.LastFind Is Nothing Then Return Nothing
            Return App.LastFind.Run(TryCast(After, Range), False)
        End Function

        ' Cells the formulas here refer to (this sheet only).
        Public ReadOnly Property DirectPrecedents As Range
            Get
                Dim found As New List(Of XlArea)
                For Each b In AreaList
                    For Each c In XlRange(b).CellsUsed(XLCellsUsedOptions.Contents).Where(Function(x) x.HasFormula)
                        found.AddRange(FormulaRefs(c.FormulaA1))
                    Next
                Next
                If found.Count = 0 Then Throw XlUtil.Failure("No cells were found.")
                Return New Range(Ws, found)
            End Get
        End Property

        ' Cells whose formulas depend on these cells, directly or through others (this sheet only).
        Public ReadOnly Property Dependents As Range
            Get
                Dim formulas = Ws.Xl.CellsUsed(XLCellsUsedOptions.Contents).Where(Function(x) x.HasFormula).
                    Select(Function(x) New With {.Cell = New XlArea(x.Address.RowNumber, x.Address.ColumnNumber), .Refs = FormulaRefs(x.FormulaA1)}).ToList()
                Dim reached As New List(Of XlArea)(AreaList)
                Dim found As New List(Of XlArea)
                Dim grew = True
                Do While grew
                    grew = False
                    For Each f In formulas
                        If found.Contains(f.Cell) Then Continue For
                        If f.Refs.Any(Function(r) reached.Any(Function(x) x.Intersect(r).HasValue)) Then
                            found.Add(f.Cell) : reached.Add(f.Cell) : grew = True
                        End If
                    Next
                Loop
                If found.Count = 0 Then Throw XlUtil.Failure("No cells were found.")
                Return New Range(Ws, found)
            End Get
        End Property

        Private Shared ReadOnly RefPattern As New Regex("(?:('[^']+'|[^\s!=\(\),:;+\-*/&<>^""]+)!)?(\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?)(?![\d\(A-Za-z_])")

        Private Function FormulaRefs(formula As String) As List(Of XlArea)
            Dim result As New List(Of XlArea)
            Dim pieces = formula.Split(""""c)
            For i = 0 To pieces.Length - 1 Step 2
                For Each m As Match In RefPattern.Matches(pieces(i))
                    Dim sheet = m.Groups(1).Value.Trim("'"c)
                    If sheet <> "" AndAlso Not String.Equals(sheet, Ws.Name, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If m.Index > 0 AndAlso (Char.IsLetterOrDigit(pieces(i)(m.Index - 1)) OrElse pieces(i)(m.Index - 1) = "_"c) Then Continue For
                    Try
                        result.AddRange(XlUtil.ParseAddress(Ws, m.Groups(2).Value))
                    Catch
                    End Try
                Next
            Next
            Return result
        End Function
    End Class

    ' A Find's settings, kept for FindNext as Excel keeps them.
    Friend Class FindSpec
        Public Scope As Range
        Public What As String
        Public InFormulas, Whole, ByColumns, MatchCase As Boolean

        Public Function Run(after As Range, backwards As Boolean) As Range
            Dim ws = Scope.Ws
            Dim pattern = "^" & If(Whole, "", ".*") & WildcardPattern(What) & If(Whole, "", ".*") & "$"
            Dim matcher As New Regex(pattern, If(MatchCase, RegexOptions.Singleline, RegexOptions.Singleline Or RegexOptions.IgnoreCase))
            Dim hits As New List(Of IXLCell)
            For Each b In Scope.AreaList
                For Each c In ws.Xl.Range(b.R1, b.C1, b.R2, b.C2).CellsUsed(XLCellsUsedOptions.Contents)
                    Dim text As String
                    If InFormulas AndAlso c.HasFormula Then
                        text = "=" & c.FormulaA1
                    Else
                        Dim v = XlUtil.GetValue(c, False)
                        If v Is Nothing Then Continue For
                        If InFormulas Then
                            text = If(TypeOf v Is Double, CDbl(v).ToString("G15", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture))
                        Else
                            Try
                                text = c.GetFormattedString(CultureInfo.CurrentCulture)
                            Catch
                                text = Convert.ToString(v, CultureInfo.InvariantCulture)
                            End Try
                        End If
                    End If
                    If text.Length > 0 AndAlso matcher.IsMatch(text) Then hits.Add(c)
                Next
            Next
            If hits.Count = 0 Then Return Nothing
            Dim key = Function(r As Integer, c As Integer) If(ByColumns, CLng(c) * XlArea.MaxRows + r, CLng(r) * XlArea.MaxColumns + c)
            hits = hits.OrderBy(Function(c) key(c.Address.RowNumber, c.Address.ColumnNumber)).ToList()
            Dim start = If(after, New Range(ws, Scope.AreaList(0).TopLeft))
            Dim startKey = key(start.Row, start.Column)
            Dim hit As IXLCell
            If backwards Then
                hit = If(hits.LastOrDefault(Function(c) key(c.Address.RowNumber, c.Address.ColumnNumber) < startKey), hits.Last())
            Else
                hit = If(hits.FirstOrDefault(Function(c) key(c.Address.RowNumber, c.Address.ColumnNumber) > startKey), hits.First())
            End If
            Return New Range(ws, New XlArea(hit.Address.RowNumber, hit.Address.ColumnNumber))
        End Function

        Private Shared Function WildcardPattern(what As String) As String
            Dim sb As New Text.StringBuilder()
            Dim i = 0
            Do While i < what.Length
                Dim ch = what(i)
                If ch = "~"c AndAlso i + 1 < what.Length Then
                    sb.Append(Regex.Escape(what(i + 1).ToString())) : i += 2 : Continue Do
                End If
                If ch = "*"c Then
                    sb.Append(".*")
                ElseIf ch = "?"c Then
                    sb.Append(".")
                Else
                    sb.Append(Regex.Escape(ch.ToString()))
                End If
                i += 1
            Loop
            Return sb.ToString()
        End Function
    End Class

    Public Class Areas
        Implements IEnumerable

        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _range.AreaList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return New Range(_range.Ws, _range.AreaList(Index - 1))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _range.AreaList.Select(Function(b) New Range(_range.Ws, b)).ToList().GetEnumerator()
        End Function
    End Class

End Namespace
