' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): Font, Interior, Borders/Border,
' Characters, Comment and Error. Colours are OLE colours (red + green*256 + blue*65536) as in Excel;
' they are kept in the cells' ClosedXML styles.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ' The font of a range, or of some characters of a cell (Characters.Font).
    Public Class Font
        Private ReadOnly _range As Range
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer

        Friend Sub New(range As Range, Optional start As Integer = 0, Optional length As Integer = 0)
            _range = range
            _start = start
            _length = length
        End Sub

        ''' <summary>
        ''' Every Font getter reads this one source: the first run of the chosen characters, or else
        ''' the range's top-left cell. A range with mixed fonts therefore reports that cell's value,
        ''' where Excel returns Null when the cells differ.
        ''' </summary>
        Private ReadOnly Property First As IXLFontBase
            Get
                If _start > 0 Then
                    Dim piece = Pieces().FirstOrDefault()
                    If piece IsNot Nothing Then Return piece
                End If
                Return _range.CellAt(_range.Row, _range.Column).Style.Font
            End Get
        End Property

        Private Function Pieces() As List(Of IXLFontBase)
            Dim cell = _range.CellAt(_range.Row, _range.Column)
            Dim text = cell.GetRichText()
            If _length <= 0 OrElse _start > text.Length Then Return New List(Of IXLFontBase)
            Return text.Substring(_start - 1, Math.Min(_length, text.Length - _start + 1)).Cast(Of IXLFontBase)().ToList()
        End Function

        Private Sub Apply(action As Action(Of IXLFontBase))
            If _start > 0 Then
                For Each piece In Pieces()
                    action(piece)
                Next
                _range.Ws.Book.Saved = False
            Else
                _range.SetStyle(Sub(s) action(s.Font))
            End If
        End Sub

        Public Property Bold As Object
            Get
                Return First.Bold
            End Get
            Set(value As Object)
                Apply(Sub(f) f.Bold = CBool(value))
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return First.Italic
            End Get
            Set(value As Object)
                Apply(Sub(f) f.Italic = CBool(value))
            End Set
        End Property

        Public Property Strikethrough As Object
            Get
                Return First.Strikethrough
            End Get
            Set(value As Object)
                Apply(Sub(f) f.Strikethrough = CBool(value))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return First.FontSize
            End Get
            Set(value As Object)
                Apply(Sub(f) f.FontSize = CDbl(value))
            End Set
        End Property

        Public Property Name As Object
            Get
                Return First.FontName
            End Get
            Set(value As Object)
                Apply(Sub(f) f.FontName = CStr(value))
            End Set
        End Property

        Public Property Color As Object
            Get
                Return CDbl(XlUtil.ToOle(First.FontColor, _range.Ws.Book))
            End Get
            Set(value As Object)
                Apply(Sub(f) f.FontColor = XlUtil.FromOle(CInt(value)))
            End Set
        End Property

        ' xlColorIndexAutomatic (-4105) for the automatic (theme text) colour, else the nearest palette entry.
        Public Property ColorIndex As Object
            Get
                Dim c = First.FontColor
                If c.ColorType = XLColorType.Theme OrElse (c.ColorType = XLColorType.Indexed AndAlso c.Indexed = 64) Then Return CInt(XlColorIndex.xlColorIndexAutomatic)
                Return XlUtil.NearestIndex(XlUtil.ToOle(c, _range.Ws.Book))
            End Get
            Set(value As Object)
                Dim i = CInt(value)
                Apply(Sub(f) f.FontColor = If(i < 0, XLColor.FromTheme(ClosedXML.Excel.XLThemeColor.Text1), XlUtil.FromIndex(i)))
            End Set
        End Property

        ' Excel's XlUnderlineStyle values: none -4142, single 2, double -4119, accounting 4 / 5.
        Public Property Underline As Object
            Get
                Select Case First.Underline
                    Case XLFontUnderlineValues.Single : Return 2
                    Case XLFontUnderlineValues.Double : Return -4119
                    Case XLFontUnderlineValues.SingleAccounting : Return 4
                    Case XLFontUnderlineValues.DoubleAccounting : Return 5
                    Case Else : Return -4142
                End Select
            End Get
            Set(value As Object)
                Dim u As XLFontUnderlineValues
                If TypeOf value Is Boolean Then
                    u = If(CBool(value), XLFontUnderlineValues.Single, XLFontUnderlineValues.None)
                Else
                    Select Case CInt(value)
                        Case 2 : u = XLFontUnderlineValues.Single
                        Case -4119 : u = XLFontUnderlineValues.Double
                        Case 4 : u = XLFontUnderlineValues.SingleAccounting
                        Case 5 : u = XLFontUnderlineValues.DoubleAccounting
                        Case Else : u = XLFontUnderlineValues.None
                    End Select
                End If
                Apply(Sub(f) f.Underline = u)
            End Set
        End Property
    End Class

    ' The fill of a range: a solid colour, none, or a theme colour with a tint.
    Public Class Interior
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        ''' <summary>
        ''' Interior getters read only the top-left cell's fill. A range with mixed fills reports
        ''' that cell, where Excel's Interior.Color returns Null when the cells differ.
        ''' </summary>
        Private ReadOnly Property Fill As IXLFill
            Get
                Return _range.CellAt(_range.Row, _range.Column).Style.Fill
            End Get
        End Property

        Private ReadOnly Property HasFill As Boolean
            Get
                Return Fill.PatternType <> XLFillPatternValues.None
            End Get
        End Property

        ' White (16777215) when the cells have no fill, as in Excel.
        Public Property Color As Object
            Get
                If Not HasFill Then Return CDbl(16777215)
                Return CDbl(XlUtil.ToOle(Fill.BackgroundColor, _range.Ws.Book))
            End Get
            Set(value As Object)
                Dim c = XlUtil.FromOle(CInt(value))
                _range.SetStyle(Sub(s)
                                    s.Fill.PatternType = XLFillPatternValues.Solid
                                    s.Fill.BackgroundColor = c
                                End Sub)
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                If Not HasFill Then Return CInt(XlColorIndex.xlColorIndexNone)
                Return XlUtil.NearestIndex(XlUtil.ToOle(Fill.BackgroundColor, _range.Ws.Book))
            End Get
            Set(value As Object)
                Dim i = CInt(value)
                _range.SetStyle(Sub(s)
                                    If i < 0 Then
                                        s.Fill.PatternType = XLFillPatternValues.None
                                    Else
                                        s.Fill.PatternType = XLFillPatternValues.Solid
                                        s.Fill.BackgroundColor = XlUtil.FromIndex(i)
                                    End If
                                End Sub)
            End Set
        End Property

        ''' <summary>
        ''' Only solid and none are modelled here. The getter reports xlPatternSolid for any pattern
        ''' that is not none, and the setter clears the fill for every value other than
        ''' xlPatternSolid. Excel keeps its other patterns, such as the grey and hatched ones.
        ''' </summary>
        Public Property Pattern As Object
            Get
                Return CInt(If(HasFill, XlPattern.xlPatternSolid, XlPattern.xlPatternNone))
            End Get
            Set(value As Object)
                Dim solid = CInt(value) = XlPattern.xlPatternSolid
                _range.SetStyle(Sub(s) s.Fill.PatternType = If(solid, XLFillPatternValues.Solid, XLFillPatternValues.None))
            End Set
        End Property

        ' Excel's theme colour numbers (xlThemeColorDark1 = 1 ...) are ClosedXML's XLThemeColor + 1.
        Public Property ThemeColor As Object
            Get
                If Not HasFill OrElse Fill.BackgroundColor.ColorType <> XLColorType.Theme Then Return 0
                Return CInt(Fill.BackgroundColor.ThemeColor) + 1
            End Get
            Set(value As Object)
                Dim theme = CType(CInt(value) - 1, ClosedXML.Excel.XLThemeColor)
                _range.SetStyle(Sub(s)
                                    Dim tint = If(s.Fill.BackgroundColor.ColorType = XLColorType.Theme, s.Fill.BackgroundColor.ThemeTint, 0)
                                    s.Fill.PatternType = XLFillPatternValues.Solid
                                    s.Fill.BackgroundColor = XLColor.FromTheme(theme, tint)
                                End Sub)
            End Set
        End Property

        ''' <summary>
        ''' In this stub a fill without a theme colour reads 0 and ignores the setter. Excel also
        ''' lightens or darkens plain RGB fills with TintAndShade.
        ''' </summary>
        Public Property TintAndShade As Object
            Get
                If Not HasFill OrElse Fill.BackgroundColor.ColorType <> XLColorType.Theme Then Return 0.0
                Return Fill.BackgroundColor.ThemeTint
            End Get
            Set(value As Object)
                Dim tint = CDbl(value)
                _range.SetStyle(Sub(s)
                                    If s.Fill.BackgroundColor.ColorType = XLColorType.Theme Then
                                        s.Fill.BackgroundColor = XLColor.FromTheme(s.Fill.BackgroundColor.ThemeColor, tint)
                                    End If
                                End Sub)
            End Set
        End Property
    End Class

    ' The borders of a range; setting LineStyle/Weight/Color here sets every edge of every cell.
    Public Class Borders
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(_range, Index)
            End Get
        End Property

        Private ReadOnly Property All As IEnumerable(Of Border)
            Get
                Return {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight,
                        XlBordersIndex.xlInsideVertical, XlBordersIndex.xlInsideHorizontal}.Select(Function(i) New Border(_range, i))
            End Get
        End Property

        ''' <summary>
        ''' Each getter here reads the top edge only, so borders whose edges differ report the top
        ''' one. Excel's Borders collection returns Null when the edges differ.
        ''' </summary>
        Public Property LineStyle As Object
            Get
                Return Item(XlBordersIndex.xlEdgeTop).LineStyle
            End Get
            Set(value As Object)
                For Each b In All : b.LineStyle = value : Next
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return Item(XlBordersIndex.xlEdgeTop).Weight
            End Get
            Set(value As Object)
                For Each b In All : b.Weight = value : Next
            End Set
        End Property

        Public Property Color As Object
            Get
                Return Item(XlBordersIndex.xlEdgeTop).Color
            End Get
            Set(value As Object)
                For Each b In All : b.Color = value : Next
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return Item(XlBordersIndex.xlEdgeTop).ColorIndex
            End Get
            Set(value As Object)
                For Each b In All : b.ColorIndex = value : Next
            End Set
        End Property
    End Class

    ' One edge (or the inside lines, or a diagonal) of a range.
    Public Class Border
        Private ReadOnly _range As Range
        Private ReadOnly _index As XlBordersIndex

        Friend Sub New(range As Range, index As XlBordersIndex)
            _range = range
            _index = index
        End Sub

        ' The cell and side whose style answers a read.
        Private Function ReadSide() As KeyValuePair(Of IXLBorder, Integer)
            Dim a = _range.AreaList(0)
            Dim cell = _range.CellAt(a.R1, a.C1)
            Select Case _index
                Case XlBordersIndex.xlEdgeBottom : cell = _range.CellAt(a.R2, a.C1)
                Case XlBordersIndex.xlEdgeRight : cell = _range.CellAt(a.R1, a.C2)
            End Select
            Return New KeyValuePair(Of IXLBorder, Integer)(cell.Style.Border, _index)
        End Function

        Private Shared Function StyleOf(b As IXLBorder, index As XlBordersIndex) As XLBorderStyleValues
            Select Case index
                Case XlBordersIndex.xlEdgeLeft : Return b.LeftBorder
                Case XlBordersIndex.xlEdgeTop : Return b.TopBorder
                Case XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlInsideHorizontal : Return b.BottomBorder
                Case XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical : Return b.RightBorder
                Case XlBordersIndex.xlDiagonalDown : Return If(b.DiagonalDown, b.DiagonalBorder, XLBorderStyleValues.None)
                Case Else : Return If(b.DiagonalUp, b.DiagonalBorder, XLBorderStyleValues.None)
            End Select
        End Function

        Private Shared Function ColorOf(b As IXLBorder, index As XlBordersIndex) As XLColor
            Select Case index
                Case XlBordersIndex.xlEdgeLeft : Return b.LeftBorderColor
                Case XlBordersIndex.xlEdgeTop : Return b.TopBorderColor
                Case XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlInsideHorizontal : Return b.BottomBorderColor
                Case XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical : Return b.RightBorderColor
                Case Else : Return b.DiagonalBorderColor
            End Select
        End Function

        Private ReadOnly Property Current As XLBorderStyleValues
            Get
                Dim side = ReadSide()
                Return StyleOf(side.Key, _index)
            End Get
        End Property

        ' Writes a side style (and colour) on the cells that carry this edge.
        Private Sub Write(style As XLBorderStyleValues, color As XLColor)
            Dim ws = _range.Ws
            For Each a In _range.AreaList
                Dim targets As New List(Of KeyValuePair(Of XlArea, Integer))
                Select Case _index
                    Case XlBordersIndex.xlEdgeLeft : targets.Add(Side(New XlArea(a.R1, a.C1, a.R2, a.C1), 7))
                    Case XlBordersIndex.xlEdgeTop : targets.Add(Side(New XlArea(a.R1, a.C1, a.R1, a.C2), 8))
                    Case XlBordersIndex.xlEdgeBottom : targets.Add(Side(New XlArea(a.R2, a.C1, a.R2, a.C2), 9))
                    Case XlBordersIndex.xlEdgeRight : targets.Add(Side(New XlArea(a.R1, a.C2, a.R2, a.C2), 10))
                    Case XlBordersIndex.xlInsideVertical
                        If a.C2 > a.C1 Then
                            targets.Add(Side(New XlArea(a.R1, a.C1, a.R2, a.C2 - 1), 10))
                            targets.Add(Side(New XlArea(a.R1, a.C1 + 1, a.R2, a.C2), 7))
                        End If
                    Case XlBordersIndex.xlInsideHorizontal
                        If a.R2 > a.R1 Then
                            targets.Add(Side(New XlArea(a.R1, a.C1, a.R2 - 1, a.C2), 9))
                            targets.Add(Side(New XlArea(a.R1 + 1, a.C1, a.R2, a.C2), 8))
                        End If
                    Case Else : targets.Add(Side(a, _index))
                End Select
                For Each t In targets
                    Dim r = New Range(ws, t.Key)
                    Dim sideIndex = t.Value
                    r.SetStyle(Sub(s)
                                   Dim b = s.Border
                                   Select Case sideIndex
                                       Case 7 : b.LeftBorder = style : If color IsNot Nothing Then b.LeftBorderColor = color
                                       Case 8 : b.TopBorder = style : If color IsNot Nothing Then b.TopBorderColor = color
                                       Case 9 : b.BottomBorder = style : If color IsNot Nothing Then b.BottomBorderColor = color
                                       Case 10 : b.RightBorder = style : If color IsNot Nothing Then b.RightBorderColor = color
                                       Case Else
                                           b.DiagonalBorder = style
                                           If sideIndex = XlBordersIndex.xlDiagonalDown Then b.DiagonalDown = style <> XLBorderStyleValues.None Else b.DiagonalUp = style <> XLBorderStyleValues.None
                                           If color IsNot Nothing Then b.DiagonalBorderColor = color
                                   End Select
                               End Sub)
                Next
            Next
        End Sub

        Private Shared Function Side(a As XlArea, index As Integer) As KeyValuePair(Of XlArea, Integer)
            Return New KeyValuePair(Of XlArea, Integer)(a, index)
        End Function

        ' Excel line style + weight for a ClosedXML side style, and back.
        Private Shared Sub Split(style As XLBorderStyleValues, ByRef lineStyle As Integer, ByRef weight As Integer)
            weight = XlBorderWeight.xlThin
            Select Case style
                Case XLBorderStyleValues.None : lineStyle = XlLineStyle.xlLineStyleNone
                Case XLBorderStyleValues.Hair : lineStyle = XlLineStyle.xlContinuous : weight = XlBorderWeight.xlHairline
                Case XLBorderStyleValues.Medium : lineStyle = XlLineStyle.xlContinuous : weight = XlBorderWeight.xlMedium
                Case XLBorderStyleValues.Thick : lineStyle = XlLineStyle.xlContinuous : weight = XlBorderWeight.xlThick
                ' Dash-dot, dash-dot-dot and slant dash-dot lines are all reported as xlDash (with
                ' a medium weight for the heavier ones). Excel reports them as xlDashDot,
                ' xlDashDotDot and xlSlantDashDot.
                Case XLBorderStyleValues.Dashed, XLBorderStyleValues.DashDot, XLBorderStyleValues.DashDotDot : lineStyle = XlLineStyle.xlDash
                Case XLBorderStyleValues.MediumDashed, XLBorderStyleValues.MediumDashDot, XLBorderStyleValues.MediumDashDotDot, XLBorderStyleValues.SlantDashDot
                    lineStyle = XlLineStyle.xlDash : weight = XlBorderWeight.xlMedium
                Case XLBorderStyleValues.Dotted : lineStyle = XlLineStyle.xlDot
                Case XLBorderStyleValues.Double : lineStyle = XlLineStyle.xlDouble : weight = XlBorderWeight.xlThick
                Case Else : lineStyle = XlLineStyle.xlContinuous
            End Select
        End Sub

        Private Shared Function Join(lineStyle As Integer, weight As Integer) As XLBorderStyleValues
            ' Line styles not handled in this Select, such as Excel's xlDashDot or xlSlantDashDot,
            ' fall through to the weight Select below and are written as solid lines.
            Select Case lineStyle
                Case XlLineStyle.xlLineStyleNone : Return XLBorderStyleValues.None
                Case XlLineStyle.xlDash : Return If(weight = XlBorderWeight.xlThin OrElse weight = XlBorderWeight.xlHairline, XLBorderStyleValues.Dashed, XLBorderStyleValues.MediumDashed)
                Case XlLineStyle.xlDot : Return XLBorderStyleValues.Dotted
                Case XlLineStyle.xlDouble : Return XLBorderStyleValues.Double
            End Select
            Select Case weight
                Case XlBorderWeight.xlHairline : Return XLBorderStyleValues.Hair
                Case XlBorderWeight.xlMedium : Return XLBorderStyleValues.Medium
                Case XlBorderWeight.xlThick : Return XLBorderStyleValues.Thick
                Case Else : Return XLBorderStyleValues.Thin
            End Select
        End Function

        Public Property LineStyle As Object
            Get
                Dim ls, w As Integer
                Split(Current, ls, w)
                Return ls
            End Get
            Set(value As Object)
                Dim ls, w As Integer
                Split(Current, ls, w)
                Write(Join(If(value Is Nothing, XlLineStyle.xlLineStyleNone, CInt(value)), w), Nothing)
            End Set
        End Property

        Public Property Weight As Object
            Get
                Dim ls, w As Integer
                Split(Current, ls, w)
                Return w
            End Get
            Set(value As Object)
                Dim ls, w As Integer
                Split(Current, ls, w)
                If ls = XlLineStyle.xlLineStyleNone Then ls = XlLineStyle.xlContinuous
                Write(Join(ls, CInt(value)), Nothing)
            End Set
        End Property

        Public Property Color As Object
            Get
                Dim side = ReadSide()
                Return CDbl(XlUtil.ToOle(ColorOf(side.Key, _index), _range.Ws.Book))
            End Get
            Set(value As Object)
                Dim style = Current
                If style = XLBorderStyleValues.None Then style = XLBorderStyleValues.Thin
                Write(style, XlUtil.FromOle(CInt(value)))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Dim side = ReadSide()
                Dim c = ColorOf(side.Key, _index)
                If StyleOf(side.Key, _index) = XLBorderStyleValues.None Then Return CInt(XlColorIndex.xlColorIndexNone)
                If c.ColorType = XLColorType.Indexed AndAlso c.Indexed = 64 Then Return CInt(XlColorIndex.xlColorIndexAutomatic)
                Return XlUtil.NearestIndex(XlUtil.ToOle(c, _range.Ws.Book))
            End Get
            Set(value As Object)
                Dim i = CInt(value)
                If i = XlColorIndex.xlColorIndexNone Then
                    Write(XLBorderStyleValues.None, Nothing)
                    Return
                End If
                Dim style = Current
                If style = XLBorderStyleValues.None Then style = XLBorderStyleValues.Thin
                Write(style, If(i = XlColorIndex.xlColorIndexAutomatic, XLColor.FromIndex(64), XlUtil.FromIndex(i)))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Only Font is offered here. Excel's Characters object also has Text, Caption, Count, Insert
    ''' and Delete.
    ''' </summary>
    Public Class Characters
        Private ReadOnly _range As Range
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer

        Friend Sub New(range As Range, start As Integer, length As Integer)
            _range = range
            _start = start
            _length = length
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(_range, _start, _length)
            End Get
        End Property
    End Class

    Public Class Comment
        Private ReadOnly _cell As IXLCell

        Friend Sub New(cell As IXLCell)
            _cell = cell
        End Sub

        ' Text(): the note's text; Text(newText) (named Text in Excel; VB forbids that name here): replaces it (or inserts at Start unless Overwrite).
        Public Function Text(Optional NewText As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            Dim note = _cell.GetComment()
            If XlUtil.Given(NewText) Then
                Dim current = note.Text
                Dim combined As String
                If XlUtil.Given(Start) Then
                    Dim at = Math.Min(Math.Max(CInt(Start) - 1, 0), current.Length)
                    ' When Start is given and Overwrite is omitted, this stub drops all text after
                    ' Start. Excel's Overwrite defaults to False, which inserts the new text and
                    ' keeps the rest.
                    Dim replace = Not XlUtil.Given(Overwrite) OrElse CBool(Overwrite)
                    combined = current.Substring(0, at) & CStr(NewText) & If(replace, "", current.Substring(at))
                Else
                    combined = CStr(NewText)
                End If
                note.ClearText()
                note.AddText(combined)
            End If
            Return note.Text
        End Function
    End Class

    ' Excel's error values arrive as Int32 codes; this type exists for the add-in's type test.
    Public Class [Error]
        Private Sub New()
        End Sub
    End Class

End Namespace
