' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): Worksheet and what hangs off
' it (PageSetup, Outline, HPageBreaks, Hyperlinks, Tab, Shapes). A sheet is a ClosedXML worksheet.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ' The members of Excel's Worksheet object (the PIA's _Worksheet). No Activate event.
    Public MustInherit Class _Worksheet
        Friend ReadOnly Book As Workbook
        Friend Xl As IXLWorksheet
        Friend Sel As Range
        Friend ActiveCellRange As Range
        Friend ScrollRow As Integer = 1
        Friend ScrollColumn As Integer = 1
        Private _displayPageBreaks As Boolean

        Friend Sub New(book As Workbook, xl As IXLWorksheet)
            Me.Book = book
            Me.Xl = xl
            Dim thisSheet = DirectCast(Me, Worksheet)
            Try
                Dim first = xl.SelectedRanges.FirstOrDefault()
                If first IsNot Nothing Then Sel = New Range(thisSheet, XlArea.Of(first.RangeAddress))
                If xl.ActiveCell IsNot Nothing Then ActiveCellRange = New Range(thisSheet, New XlArea(xl.ActiveCell.Address.RowNumber, xl.ActiveCell.Address.ColumnNumber))
            Catch
            End Try
            If Sel Is Nothing Then Sel = New Range(thisSheet, New XlArea(1, 1))
            If ActiveCellRange Is Nothing Then ActiveCellRange = New Range(thisSheet, Sel.AreaList(0).TopLeft)
        End Sub

        Friend ReadOnly Property SelectionRange As Range
            Get
                Return Sel
            End Get
        End Property

        ' Keeps the selection and active tab in the file when the book is written.
        Friend Sub StoreViewState()
            Xl.TabActive = Book.ActiveWs Is Me
            Xl.TabSelected = Book.ActiveWs Is Me
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Book.App
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property

        Public Property Name As String
            Get
                Return Xl.Name
            End Get
            Set(value As String)
                Xl.Name = value
                Book.Saved = False
            End Set
        End Property

        Public ReadOnly Property CodeName As String
            Get
                ' This returns the tab name, whereas Excel's CodeName is the sheet's VBA object
                ' name (such as "Sheet1"), which stays the same when the tab is renamed.
                Return Xl.Name
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Xl.Position
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(DirectCast(Me, Worksheet), XlArea.WholeSheet)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(DirectCast(Me, Worksheet), XlArea.WholeSheet, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(DirectCast(Me, Worksheet), XlArea.WholeSheet, RangeKind.Columns)
            End Get
        End Property

        ' Cell1: an address ("A1", "A1:F1", "A:A", "3:5", "A1:B2,D4", a defined name) or a Range; Cell2: the other corner.
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim thisSheet = DirectCast(Me, Worksheet)
                Dim first = If(TypeOf Cell1 Is Range, DirectCast(Cell1, Range), New Range(thisSheet, XlUtil.ParseAddress(thisSheet, CStr(Cell1))))
                If Not XlUtil.Given(Cell2) Then Return first
                Dim second = If(TypeOf Cell2 Is Range, DirectCast(Cell2, Range), New Range(thisSheet, XlUtil.ParseAddress(thisSheet, CStr(Cell2))))
                Return New Range(thisSheet, first.AreaList(0).Union(second.AreaList(0)))
            End Get
        End Property

        ' From the first to the last cell that holds content or formatting (A1 on an empty sheet).
        Public ReadOnly Property UsedRange As Range
            Get
                Dim used = Xl.RangeUsed(XLCellsUsedOptions.AllContents Or XLCellsUsedOptions.NormalFormats Or XLCellsUsedOptions.MergedRanges)
                If used Is Nothing Then Return New Range(DirectCast(Me, Worksheet), New XlArea(1, 1))
                Return New Range(DirectCast(Me, Worksheet), XlArea.Of(used.RangeAddress))
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Outline As Outline
            Get
                Return New Outline(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return New Hyperlinks(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Tab As Tab
            Get
                Return New Tab(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(DirectCast(Me, Worksheet))
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Select Case Xl.Visibility
                    Case XLWorksheetVisibility.Hidden : Return XlSheetVisibility.xlSheetHidden
                    Case XLWorksheetVisibility.VeryHidden : Return XlSheetVisibility.xlSheetVeryHidden
                    Case Else : Return XlSheetVisibility.xlSheetVisible
                End Select
            End Get
            Set(value As XlSheetVisibility)
                ' Nothing stops the last visible sheet from being hidden here. Excel refuses to
                ' hide a sheet when that would leave no visible sheet in the workbook.
                Select Case value
                    Case XlSheetVisibility.xlSheetHidden : Xl.Visibility = XLWorksheetVisibility.Hidden
                    Case XlSheetVisibility.xlSheetVeryHidden : Xl.Visibility = XLWorksheetVisibility.VeryHidden
                    Case Else : Xl.Visibility = XLWorksheetVisibility.Visible
                End Select
                Book.Saved = False
                ' Hiding the active sheet activates the next visible one (else the one before it), as Excel does.
                If value <> XlSheetVisibility.xlSheetVisible AndAlso Book.ActiveWs Is Me Then
                    Dim shown = Book.SheetList.Where(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible).ToList()
                    Dim nextSheet = If(shown.FirstOrDefault(Function(s) s.Xl.Position > Xl.Position), shown.LastOrDefault())
                    If nextSheet IsNot Nothing Then
                        Book.ActiveWs = nextSheet
                        Book.App.OnSheetActivate(nextSheet)
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property

        Public Property AutoFilterMode As Boolean
            Get
                Return Xl.AutoFilter.IsEnabled
            End Get
            Set(value As Boolean)
                If Not value AndAlso Xl.AutoFilter.IsEnabled Then Xl.AutoFilter.Clear()
            End Set
        End Property

        Public Property DisplayPageBreaks As Boolean
            Get
                Return _displayPageBreaks
            End Get
            Set(value As Boolean)
                _displayPageBreaks = value
            End Set
        End Property

        ' Makes this the active sheet (and its workbook the active workbook); raises SheetActivate.
        Public Sub Activate()
            Dim thisSheet = DirectCast(Me, Worksheet)
            Book.Activate()
            If Book.ActiveWs Is thisSheet Then Return
            If Visible <> XlSheetVisibility.xlSheetVisible Then Throw XlUtil.Failure("Activate method of Worksheet class failed")
            Book.ActiveWs = thisSheet
            Book.App.OnSheetActivate(thisSheet)
        End Sub

        ' Copy(): into a new workbook; Copy(Before|After): a copy named "Name (2)" placed there and made active.
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim b = TryCast(Before, Worksheet)
            Dim a = TryCast(After, Worksheet)
            Dim app = Book.App
            If b Is Nothing AndAlso a Is Nothing Then
                Dim xlNew As New XLWorkbook()
                Xl.CopyTo(xlNew, Xl.Name)
                app.BookCounter += 1
                Dim wbNew As New Workbook(app, xlNew, "Book" & app.BookCounter, Nothing)
                app.BookList.Add(wbNew)
                wbNew.Activate()
                app.OnNewWorkbook(wbNew)
                Return
            End If
            Dim target = If(a, b).Book
            Dim baseName = Xl.Name
            Dim copyName = baseName
            Dim n = 2
            Do While target.Xl.Worksheets.Any(Function(s) String.Equals(s.Name, copyName, StringComparison.OrdinalIgnoreCase))
                Dim suffix = " (" & n & ")"
                copyName = If(baseName.Length + suffix.Length > 31, baseName.Substring(0, 31 - suffix.Length), baseName) & suffix
                n += 1
            Loop
            Dim copy = target.SheetOf(Xl.CopyTo(target.Xl, copyName, target.PositionFor(b, a)))
            target.Saved = False
            copy.Activate()
            app.OnWorkbookNewSheet(target, copy)
        End Sub

        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim b = TryCast(Before, Worksheet)
            Dim a = TryCast(After, Worksheet)
            ' With neither Before nor After, this does nothing. Excel instead moves the sheet into
            ' a new workbook.
            If b Is Nothing AndAlso a Is Nothing Then Return
            ' Only the position inside this sheet's own workbook changes, even when After or
            ' Before belongs to another workbook. Excel moves the sheet into that other workbook.
            If a IsNot Nothing Then
                Xl.Position = If(a.Xl.Position < Xl.Position, a.Xl.Position + 1, a.Xl.Position)
            Else
                Xl.Position = If(b.Xl.Position > Xl.Position, b.Xl.Position - 1, b.Xl.Position)
            End If
            Book.Saved = False
        End Sub

        Public Sub Delete()
            Dim thisSheet = DirectCast(Me, Worksheet)
            If Book.Xl.Worksheets.Where(Function(s) s.Visibility = XLWorksheetVisibility.Visible).Count() <= 1 AndAlso Xl.Visibility = XLWorksheetVisibility.Visible Then
                Throw XlUtil.Failure("A workbook must contain at least one visible worksheet.")
            End If
            ' No confirmation is ever asked here. Excel asks before deleting a sheet that holds
            ' data unless DisplayAlerts is False.
            Book.App.OnSheetBeforeDelete(thisSheet)
            Dim position = Xl.Position
            Dim wasActive = Book.ActiveWs Is thisSheet
            Book.SheetMap.Remove(Xl)
            Xl.Delete()
            Book.Saved = False
            If wasActive Then
                Dim rest = Book.SheetList
                Dim nextSheet = rest(Math.Min(position, rest.Count) - 1)
                Book.ActiveWs = nextSheet
                Book.App.OnSheetActivate(nextSheet)
            End If
        End Sub
    End Class

    Public NotInheritable Class Worksheet
        Inherits _Worksheet

        Friend Sub New(book As Workbook, xl As IXLWorksheet)
            MyBase.New(book, xl)
        End Sub
    End Class

    ' Page setup, held on the ClosedXML sheet (margins in points as in Excel).
    Public Class PageSetup
        Private ReadOnly _ws As Worksheet
        Private ReadOnly Property P As IXLPageSetup
            Get
                Return _ws.Xl.PageSetup
            End Get
        End Property

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public Property Orientation As XlPageOrientation
            Get
                Return If(P.PageOrientation = ClosedXML.Excel.XLPageOrientation.Landscape, XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
            End Get
            Set(value As XlPageOrientation)
                P.PageOrientation = If(value = XlPageOrientation.xlLandscape, ClosedXML.Excel.XLPageOrientation.Landscape, ClosedXML.Excel.XLPageOrientation.Portrait)
            End Set
        End Property

        Public Property PaperSize As XlPaperSize
            Get
                Return CType(CInt(P.PaperSize), XlPaperSize)
            End Get
            Set(value As XlPaperSize)
                P.PaperSize = CType(CInt(value), ClosedXML.Excel.XLPaperSize)
            End Set
        End Property

        ' A percentage, or False when FitToPagesWide/Tall decide the scale.
        Public Property Zoom As Object
            Get
                If P.PagesWide > 0 OrElse P.PagesTall > 0 Then Return False
                Return P.Scale
            End Get
            Set(value As Object)
                If TypeOf value Is Boolean Then
                    If CBool(value) Then P.Scale = 100
                    Return
                End If
                P.AdjustTo(CInt(value))
            End Set
        End Property

        Public Property FitToPagesWide As Object
            Get
                Return If(P.PagesWide > 0, CObj(P.PagesWide), False)
            End Get
            Set(value As Object)
                P.PagesWide = If(TypeOf value Is Boolean, If(CBool(value), 1, 0), CInt(value))
            End Set
        End Property

        Public Property FitToPagesTall As Object
            Get
                Return If(P.PagesTall > 0, CObj(P.PagesTall), False)
            End Get
            Set(value As Object)
                P.PagesTall = If(TypeOf value Is Boolean, If(CBool(value), 1, 0), CInt(value))
            End Set
        End Property

        Public Property PrintArea As String
            Get
                Dim area = P.PrintAreas.FirstOrDefault()
                If area Is Nothing Then Return ""
                Return New Range(_ws, XlArea.Of(area.RangeAddress)).Address(True, True)
            End Get
            Set(value As String)
                P.PrintAreas.Clear()
                If String.IsNullOrEmpty(value) Then Return
                For Each a In XlUtil.ParseAddress(_ws, value)
                    P.PrintAreas.Add(a.R1, a.C1, a.R2, a.C2)
                Next
            End Set
        End Property

        Public Property PrintTitleRows As String
            Get
                If P.FirstRowToRepeatAtTop <= 0 Then Return ""
                Return "$" & P.FirstRowToRepeatAtTop & ":$" & P.LastRowToRepeatAtTop
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    P.SetRowsToRepeatAtTop(0, 0)
                    Return
                End If
                Dim a = XlUtil.ParseAddress(_ws, value)(0)
                P.SetRowsToRepeatAtTop(a.R1, a.R2)
            End Set
        End Property

        Public Property PrintTitleColumns As String
            Get
                If P.FirstColumnToRepeatAtLeft <= 0 Then Return ""
                Return "$" & XlUtil.ColumnLetters(P.FirstColumnToRepeatAtLeft) & ":$" & XlUtil.ColumnLetters(P.LastColumnToRepeatAtLeft)
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    P.SetColumnsToRepeatAtLeft(0, 0)
                    Return
                End If
                Dim a = XlUtil.ParseAddress(_ws, value)(0)
                P.SetColumnsToRepeatAtLeft(a.C1, a.C2)
            End Set
        End Property

        Public Property LeftMargin As Double
            Get
                Return P.Margins.Left * 72
            End Get
            Set(value As Double)
                P.Margins.Left = value / 72
            End Set
        End Property

        Public Property RightMargin As Double
            Get
                Return P.Margins.Right * 72
            End Get
            Set(value As Double)
                P.Margins.Right = value / 72
            End Set
        End Property

        Public Property TopMargin As Double
            Get
                Return P.Margins.Top * 72
            End Get
            Set(value As Double)
                P.Margins.Top = value / 72
            End Set
        End Property

        Public Property BottomMargin As Double
            Get
                Return P.Margins.Bottom * 72
            End Get
            Set(value As Double)
                P.Margins.Bottom = value / 72
            End Set
        End Property

        Public Property HeaderMargin As Double
            Get
                Return P.Margins.Header * 72
            End Get
            Set(value As Double)
                P.Margins.Header = value / 72
            End Set
        End Property

        Public Property FooterMargin As Double
            Get
                Return P.Margins.Footer * 72
            End Get
            Set(value As Double)
                P.Margins.Footer = value / 72
            End Set
        End Property

        Public Property CenterHorizontally As Boolean
            Get
                Return P.CenterHorizontally
            End Get
            Set(value As Boolean)
                P.CenterHorizontally = value
            End Set
        End Property

        Public Property CenterVertically As Boolean
            Get
                Return P.CenterVertically
            End Get
            Set(value As Boolean)
                P.CenterVertically = value
            End Set
        End Property

        Public Property CenterFooter As String
            Get
                Return P.Footer.Center.GetText(XLHFOccurrence.OddPages)
            End Get
            Set(value As String)
                P.Footer.Center.Clear(XLHFOccurrence.AllPages)
                If Not String.IsNullOrEmpty(value) Then P.Footer.Center.AddText(value, XLHFOccurrence.AllPages)
            End Set
        End Property

        Public Property RightFooter As String
            Get
                Return P.Footer.Right.GetText(XLHFOccurrence.OddPages)
            End Get
            Set(value As String)
                P.Footer.Right.Clear(XLHFOccurrence.AllPages)
                If Not String.IsNullOrEmpty(value) Then P.Footer.Right.AddText(value, XLHFOccurrence.AllPages)
            End Set
        End Property
    End Class

    Public Class Outline
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public Property SummaryRow As XlSummaryRow
            Get
                Return If(_ws.Xl.Outline.SummaryVLocation = XLOutlineSummaryVLocation.Top, XlSummaryRow.xlSummaryAbove, XlSummaryRow.xlSummaryBelow)
            End Get
            Set(value As XlSummaryRow)
                _ws.Xl.Outline.SummaryVLocation = If(value = XlSummaryRow.xlSummaryAbove, XLOutlineSummaryVLocation.Top, XLOutlineSummaryVLocation.Bottom)
            End Set
        End Property

        Public Property SummaryColumn As XlSummaryColumn
            Get
                Return If(_ws.Xl.Outline.SummaryHLocation = XLOutlineSummaryHLocation.Left, XlSummaryColumn.xlSummaryOnLeft, XlSummaryColumn.xlSummaryOnRight)
            End Get
            Set(value As XlSummaryColumn)
                _ws.Xl.Outline.SummaryHLocation = If(value = XlSummaryColumn.xlSummaryOnLeft, XLOutlineSummaryHLocation.Left, XLOutlineSummaryHLocation.Right)
            End Set
        End Property

        ' Shows outline levels 1..n: rows/columns grouped deeper than n are hidden, the others shown.
        Public Function ShowLevels(Optional RowLevels As Object = Nothing, Optional ColumnLevels As Object = Nothing) As Object
            If XlUtil.Given(RowLevels) AndAlso CInt(RowLevels) > 0 Then
                For Each row In _ws.Xl.RowsUsed(XLCellsUsedOptions.All, Function(r) r.OutlineLevel > 0)
                    If row.OutlineLevel >= CInt(RowLevels) Then row.Hide() Else row.Unhide()
                Next
            End If
            If XlUtil.Given(ColumnLevels) AndAlso CInt(ColumnLevels) > 0 Then
                For Each col In _ws.Xl.ColumnsUsed(XLCellsUsedOptions.All, Function(c) c.OutlineLevel > 0)
                    If col.OutlineLevel >= CInt(ColumnLevels) Then col.Hide() Else col.Unhide()
                Next
            End If
            Return True
        End Function
    End Class

    ' Manual horizontal page breaks (ClosedXML keeps the row above each break).
    Public Class HPageBreaks
        Implements IEnumerable

        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Count, Item and the enumeration see only the manual breaks stored in RowBreaks.
                ' Excel's HPageBreaks also lists automatic breaks, whose Type is
                ' xlPageBreakAutomatic, yet HPageBreak.Type here is always manual.
                Return _ws.Xl.PageSetup.RowBreaks.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As HPageBreak
            Get
                Return New HPageBreak(_ws, _ws.Xl.PageSetup.RowBreaks.OrderBy(Function(r) r).ElementAt(Index - 1))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _ws.Xl.PageSetup.RowBreaks.OrderBy(Function(r) r).Select(Function(r) New HPageBreak(_ws, r)).ToList().GetEnumerator()
        End Function

        ' A break above the first row of Before.
        Public Function Add(Before As Object) As HPageBreak
            Dim row = DirectCast(Before, Range).Row - 1
            If Not _ws.Xl.PageSetup.RowBreaks.Contains(row) Then _ws.Xl.PageSetup.AddHorizontalPageBreak(row)
            Return New HPageBreak(_ws, row)
        End Function
    End Class

    Public Class HPageBreak
        Private ReadOnly _ws As Worksheet
        Private ReadOnly _rowAbove As Integer

        Friend Sub New(ws As Worksheet, rowAbove As Integer)
            _ws = ws
            _rowAbove = rowAbove
        End Sub

        Public ReadOnly Property Location As Range
            Get
                Return New Range(_ws, New XlArea(_rowAbove + 1, 1, _rowAbove + 1, XlArea.MaxColumns), RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Type As XlPageBreak
            Get
                Return XlPageBreak.xlPageBreakManual
            End Get
        End Property

        Public Sub Delete()
            _ws.Xl.PageSetup.RowBreaks.Remove(_rowAbove)
        End Sub
    End Class

    Public Class Hyperlinks
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        ' Anchor: the cell; Address: a file/URL ("" for a place in the book); SubAddress: e.g. "'Sheet'!A1".
        Public Function Add(Anchor As Object, Address As String, Optional SubAddress As Object = Nothing,
                            Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing) As Object
            Dim cell = DirectCast(Anchor, Range)
            Dim xlCell = _ws.Xl.Cell(cell.Row, cell.Column)
            Dim link As XLHyperlink
            If String.IsNullOrEmpty(Address) Then
                link = New XLHyperlink(CStr(SubAddress))
            Else
                link = New XLHyperlink(New Uri(Address, UriKind.RelativeOrAbsolute))
            End If
            If XlUtil.Given(ScreenTip) Then link.Tooltip = CStr(ScreenTip)
            xlCell.SetHyperlink(link)
            If XlUtil.Given(TextToDisplay) Then
                xlCell.Value = CStr(TextToDisplay)
            ElseIf xlCell.Value.IsBlank Then
                xlCell.Value = If(String.IsNullOrEmpty(Address), CStr(SubAddress), Address)
            End If
            _ws.Book.Saved = False
            Return New Hyperlink(cell)
        End Function
    End Class

    Public Class Hyperlink
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Public ReadOnly Property Range As Range
            Get
                Return _range
            End Get
        End Property
    End Class

    Public Class Tab
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        ' The tab colour as an OLE colour, or False when the tab has none.
        Public Property Color As Object
            Get
                Dim c = _ws.Xl.TabColor
                If c Is Nothing OrElse Not c.HasValue Then Return False
                Return XlUtil.ToOle(c, _ws.Book)
            End Get
            Set(value As Object)
                If value Is Nothing OrElse TypeOf value Is Boolean Then
                    _ws.Xl.TabColor = XLColor.NoColor
                Else
                    _ws.Xl.TabColor = XlUtil.FromOle(CInt(value))
                End If
            End Set
        End Property
    End Class

    ' The pictures on a sheet (For Each only: TopLeftCell / BottomRightCell).
    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Only pictures are counted and enumerated. Excel's Shapes also includes charts,
                ' text boxes, form controls and other drawn objects.
                Return _ws.Xl.Pictures.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _ws.Xl.Pictures.Select(Function(p) New Shape(_ws, p)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Shape
        Private ReadOnly _ws As Worksheet
        Private ReadOnly _picture As Drawings.IXLPicture

        Friend Sub New(ws As Worksheet, picture As Drawings.IXLPicture)
            _ws = ws
            _picture = picture
        End Sub

        Public ReadOnly Property TopLeftCell As Range
            Get
                Dim c = _picture.TopLeftCell
                Return New Range(_ws, New XlArea(c.Address.RowNumber, c.Address.ColumnNumber))
            End Get
        End Property

        Public ReadOnly Property BottomRightCell As Range
            Get
                ' A picture with no bottom-right anchor reports its top-left cell here. Excel
                ' reports the cell under the shape's lower-right corner, computed from the shape's
                ' size.
                Dim c = If(_picture.BottomRightCell, _picture.TopLeftCell)
                Return New Range(_ws, New XlArea(c.Address.RowNumber, c.Address.ColumnNumber))
            End Get
        End Property
    End Class

End Namespace
