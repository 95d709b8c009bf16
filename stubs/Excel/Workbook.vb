' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): Workbooks, Workbook, Sheets,
' Windows/Window and Names. Each workbook's content is a ClosedXML XLWorkbook, which also reads
' and writes the files.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly _app As Application

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _app.BookList.Count
            End Get
        End Property

        ' Index: 1-based position or the workbook's name.
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim name = CStr(Index)
                    For Each wb In _app.BookList
                        If String.Equals(wb.Name, name, StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(Path.GetFileNameWithoutExtension(wb.Name), name, StringComparison.OrdinalIgnoreCase) Then Return wb
                    Next
                    Throw XlUtil.Failure("Subscript out of range")
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > _app.BookList.Count Then Throw XlUtil.Failure("Subscript out of range")
                Return _app.BookList(i - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _app.BookList.ToList().GetEnumerator()
        End Function

        ' A new workbook with one empty sheet ("BookN"), made active.
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' The Template argument is ignored and the new book always starts with a single
            ' "Sheet1". Excel instead uses Template as a template file or sheet type, and
            ' otherwise creates as many sheets as Application.SheetsInNewWorkbook sets.
            Dim xl As New XLWorkbook()
            xl.AddWorksheet("Sheet1")
            _app.BookCounter += 1
            Dim wb As New Workbook(_app, xl, "Book" & _app.BookCounter, Nothing)
            _app.BookList.Add(wb)
            wb.Activate()
            _app.OnNewWorkbook(wb)
            Return wb
        End Function

        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' Only Filename and ReadOnly have any effect here. Password, Format, Delimiter,
            ' UpdateLinks and the other arguments are ignored, whereas Excel uses Password to open
            ' an encrypted file and Format/Delimiter to read text files.
            Dim fullPath = Path.GetFullPath(Filename)
            For Each open In _app.BookList
                If String.Equals(open.FullName, fullPath, StringComparison.OrdinalIgnoreCase) Then
                    open.Activate()
                    Return open
                End If
            Next
            If Not File.Exists(fullPath) Then Throw XlUtil.Failure("'" & Filename & "' could not be found.")
            ' ClosedXML reads the source stream again when it saves, so it stays open in memory.
            Dim xl As New XLWorkbook(New MemoryStream(File.ReadAllBytes(fullPath)))
            Dim wb As New Workbook(_app, xl, Path.GetFileName(fullPath), fullPath)
            wb.IsReadOnly = XlUtil.Given([ReadOnly]) AndAlso CBool([ReadOnly])
            _app.BookList.Add(wb)
            wb.Activate()
            _app.OnWorkbookOpen(wb)
            Return wb
        End Function
    End Class

    ' The members of Excel's Workbook object (the PIA's _Workbook).
    Public MustInherit Class _Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly Xl As XLWorkbook
        Friend ReadOnly SheetMap As New Dictionary(Of IXLWorksheet, Worksheet)
        Friend ActiveWs As Worksheet
        Friend ReadOnly BookWindow As Window
        Friend IsReadOnly As Boolean
        Private _name As String
        Private _fullPath As String

        Friend Sub New(app As Application, xl As XLWorkbook, name As String, fullPath As String)
            Me.App = app
            Me.Xl = xl
            _name = name
            _fullPath = fullPath
            BookWindow = New Window(DirectCast(Me, Workbook))
            ActiveWs = SheetOf(If(xl.Worksheets.FirstOrDefault(Function(s) s.TabActive), xl.Worksheets.First()))
            Saved = True
        End Sub

        ' The one wrapper per ClosedXML sheet, so the same sheet is always the same object.
        Friend Function SheetOf(xlws As IXLWorksheet) As Worksheet
            Dim ws As Worksheet = Nothing
            If Not SheetMap.TryGetValue(xlws, ws) Then
                ws = New Worksheet(DirectCast(Me, Workbook), xlws)
                SheetMap(xlws) = ws
            End If
            Return ws
        End Function

        ' ClosedXML position for a sheet placed before/after another (default: before the active sheet).
        Friend Function PositionFor(before As Worksheet, after As Worksheet) As Integer
            If after IsNot Nothing Then Return after.Xl.Position + 1
            If before IsNot Nothing Then Return before.Xl.Position
            Return ActiveWs.Xl.Position
        End Function

        Friend ReadOnly Property SheetList As List(Of Worksheet)
            Get
                Return Xl.Worksheets.OrderBy(Function(s) s.Position).Select(Function(s) SheetOf(s)).ToList()
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(_fullPath, _name)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(_fullPath Is Nothing, "", IO.Path.GetDirectoryName(_fullPath))
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(DirectCast(Me, Workbook))
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(DirectCast(Me, Workbook))
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(BookWindow)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWs
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(DirectCast(Me, Workbook))
            End Get
        End Property

        Public ReadOnly Property IsAddin As Boolean
            Get
                ' This is always False here, while Excel reports True for a workbook that is
                ' loaded as an add-in.
                Return False
            End Get
        End Property

        Public ReadOnly Property FileFormat As XlFileFormat
            Get
                ' The format is guessed from the file extension alone, so any other extension
                ' reports xlOpenXMLWorkbook. Excel reports the format the file was actually opened
                ' or saved in, such as xlWorkbookNormal for an .xls file or xlCSV for a .csv file.
                Select Case IO.Path.GetExtension(FullName).ToLowerInvariant()
                    Case ".xlsm" : Return XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                    Case ".xltx" : Return XlFileFormat.xlOpenXMLTemplate
                    Case ".xltm" : Return XlFileFormat.xlOpenXMLTemplateMacroEnabled
                    Case Else : Return XlFileFormat.xlOpenXMLWorkbook
                End Select
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return IsReadOnly
            End Get
        End Property

        Public ReadOnly Property ProtectStructure As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property

        Public Property Saved As Boolean

        Public Sub Activate()
            Dim previous = App.ActiveBook
            If previous Is Me Then Return
            App.ActiveBook = DirectCast(Me, Workbook)
            If previous IsNot Nothing Then App.OnWorkbookDeactivate(previous)
            App.OnWorkbookActivate(DirectCast(Me, Workbook))
        End Sub

        Public Sub Save()
            If _fullPath Is Nothing Then Throw XlUtil.Failure("The workbook has no file name; use SaveAs.")
            If App.OnWorkbookBeforeSave(DirectCast(Me, Workbook), False) Then Return
            WriteTo(_fullPath)
            Saved = True
        End Sub

        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing,
                          Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange, Optional ConflictResolution As Object = Nothing,
                          Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing,
                          Optional Local As Object = Nothing)
            If App.OnWorkbookBeforeSave(DirectCast(Me, Workbook), False) Then Return
            ' FileFormat, Password and the other options are ignored, and ClosedXML always writes
            ' an Open XML package whatever the extension. Excel converts the file to the format
            ' that FileFormat names.
            Dim target = IO.Path.GetFullPath(If(XlUtil.Given(Filename), CStr(Filename), FullName))
            WriteTo(target)
            _fullPath = target
            _name = IO.Path.GetFileName(target)
            IsReadOnly = False
            Saved = True
        End Sub

        ' ChangeLink: formulas that refer to the workbook Name ("[file]Sheet!A1", with or without its
        ' folder) refer to NewName instead, or to this workbook's own sheets when NewName is this workbook.
        Public Sub ChangeLink(Name As String, NewName As String, Optional Type As XlLinkType = XlLinkType.xlLinkTypeExcelLinks)
            ' The Type argument is ignored, so only workbook links inside cell formulas change. In
            ' Excel, xlLinkTypeOLELinks changes OLE links instead.
            Dim link As New Text.RegularExpressions.Regex("(?:" & Text.RegularExpressions.Regex.Escape(IO.Path.GetDirectoryName(Name)) & "[\\/])?\[" &
                Text.RegularExpressions.Regex.Escape(IO.Path.GetFileName(Name)) & "\]", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim replacement = If(String.Equals(NewName, FullName, StringComparison.OrdinalIgnoreCase), "", "[" & IO.Path.GetFileName(NewName) & "]")
            For Each ws In Xl.Worksheets
                For Each c In ws.CellsUsed(XLCellsUsedOptions.Contents).Where(Function(x) x.HasFormula AndAlso link.IsMatch(x.FormulaA1))
                    c.FormulaA1 = link.Replace(c.FormulaA1, replacement.Replace("$", "$$"))
                Next
            Next
        End Sub

        Public Sub SaveCopyAs(Optional Filename As Object = Nothing)
            WriteTo(IO.Path.GetFullPath(CStr(Filename)))
        End Sub

        Private Sub WriteTo(target As String)
            Dim dir = IO.Path.GetDirectoryName(target)
            If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
            For Each ws In SheetMap.Values
                ws.StoreViewState()
            Next
            ' ClosedXML reads the stream it saved to again at its next save, so it stays open.
            Dim buffer As New MemoryStream()
            Xl.SaveAs(buffer)
            File.WriteAllBytes(target, buffer.ToArray())
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If Not App.BookList.Contains(DirectCast(Me, Workbook)) Then Return
            If App.OnWorkbookBeforeClose(DirectCast(Me, Workbook)) Then Return
            ' When SaveChanges is omitted, the book closes without saving. Excel asks the user
            ' whether to save unsaved changes unless DisplayAlerts is False.
            If XlUtil.Given(SaveChanges) AndAlso CBool(SaveChanges) Then
                If XlUtil.Given(Filename) Then SaveAs(Filename) Else Save()
            End If
            App.BookList.Remove(DirectCast(Me, Workbook))
            If App.Clipboard IsNot Nothing AndAlso App.Clipboard.Worksheet.Book Is Me Then App.Clipboard = Nothing
            If App.ActiveBook Is Me Then
                App.ActiveBook = Nothing
                If App.BookList.Count > 0 Then App.BookList(App.BookList.Count - 1).Activate()
            End If
            Xl.Dispose()
        End Sub
    End Class

    Public NotInheritable Class Workbook
        Inherits _Workbook

        Friend Sub New(app As Application, xl As XLWorkbook, name As String, fullPath As String)
            MyBase.New(app, xl, name, fullPath)
        End Sub
    End Class

    ' The sheets of a workbook (Workbook.Worksheets / Sheets, Window.SelectedSheets).
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _book As Workbook
        Private ReadOnly _only As Worksheet

        Friend Sub New(book As Workbook, Optional only As Worksheet = Nothing)
            _book = book
            _only = only
        End Sub

        Private ReadOnly Property List As List(Of Worksheet)
            Get
                If _only IsNot Nothing Then Return New List(Of Worksheet) From {_only}
                Return _book.SheetList
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ' Index: 1-based position or the sheet's name; an unknown name fails as in Excel.
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Dim all = List
                If TypeOf Index Is String Then
                    Dim found = all.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw XlUtil.Failure("Subscript out of range")
                    Return found
                End If
                Dim i = CInt(Index)
                If i < 1 OrElse i > all.Count Then Throw XlUtil.Failure("Subscript out of range")
                Return all(i - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function

        ' A new empty sheet before/after the given one (default: before the active sheet), made active.
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim n = If(XlUtil.Given(Count), CInt(Count), 1)
            Dim added As Worksheet = Nothing
            For k = 1 To n
                Dim position = _book.PositionFor(TryCast(Before, Worksheet), TryCast(After, Worksheet))
                ' The Type argument is ignored and only worksheets are added. Excel can also add
                ' chart sheets, for example with xlChart.
                Dim i = _book.Xl.Worksheets.Count + 1
                Do While _book.Xl.Worksheets.Any(Function(s) String.Equals(s.Name, "Sheet" & i, StringComparison.OrdinalIgnoreCase))
                    i += 1
                Loop
                added = _book.SheetOf(_book.Xl.Worksheets.Add("Sheet" & i, position))
                _book.Saved = False
                added.Activate()
                _book.App.OnWorkbookNewSheet(_book, added)
            Next
            Return added
        End Function
    End Class

    Public Class Windows
        Implements IEnumerable

        Private ReadOnly _window As Window

        Friend Sub New(window As Window)
            _window = window
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' There is always exactly one window per workbook here. In Excel, Window > New
                ' Window can open more windows on the same book.
                Return 1
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                If CInt(Index) <> 1 Then Throw XlUtil.Failure("Subscript out of range")
                Return _window
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Window() {_window}.GetEnumerator()
        End Function
    End Class

    ' The workbook's window: view settings live on the active sheet's ClosedXML sheet view.
    Public Class Window
        Private ReadOnly _book As Workbook
        Private Shared _lastHwnd As Integer

        Friend Sub New(book As Workbook)
            _book = book
            ' Hwnd is a process-wide running count starting at 1, not an operating-system window
            ' handle as Excel returns.
            _lastHwnd += 1
            Hwnd = _lastHwnd
            Visible = True
        End Sub

        Public Property Visible As Boolean
        ''' <summary>
        ''' Caption starts as Nothing, whereas Excel's window caption defaults to the workbook's
        ''' name.
        ''' </summary>
        Public Property Caption As Object
        Public ReadOnly Property Hwnd As Integer

        Private ReadOnly Property Sheet As Worksheet
            Get
                Return _book.ActiveWs
            End Get
        End Property

        Public Property FreezePanes As Boolean
            Get
                Return Sheet.Xl.SheetView.SplitRow > 0 OrElse Sheet.Xl.SheetView.SplitColumn > 0
            End Get
            Set(value As Boolean)
                If value Then
                    Dim cell = Sheet.ActiveCellRange
                    Sheet.Xl.SheetView.Freeze(cell.Row - 1, cell.Column - 1)
                Else
                    Sheet.Xl.SheetView.SplitRow = 0
                    Sheet.Xl.SheetView.SplitColumn = 0
                End If
            End Set
        End Property

        Public Property View As XlWindowView
            Get
                Return CType(CInt(Sheet.Xl.SheetView.View) + 1, XlWindowView)
            End Get
            Set(value As XlWindowView)
                Sheet.Xl.SheetView.View = CType(CInt(value) - 1, XLSheetViewOptions)
            End Set
        End Property

        Public Property Zoom As Object
            Get
                Return CDbl(Sheet.Xl.SheetView.ZoomScale)
            End Get
            Set(value As Object)
                ' Setting True is ignored here, while Excel zooms the window so that the current
                ' selection fits it.
                If TypeOf value Is Boolean Then Return
                Sheet.Xl.SheetView.ZoomScale = CInt(value)
            End Set
        End Property

        Public Property ScrollRow As Integer
            Get
                Return Sheet.ScrollRow
            End Get
            Set(value As Integer)
                Sheet.ScrollRow = Math.Max(1, value)
            End Set
        End Property

        Public Property ScrollColumn As Integer
            Get
                Return Sheet.ScrollColumn
            End Get
            Set(value As Integer)
                Sheet.ScrollColumn = Math.Max(1, value)
            End Set
        End Property

        ' The cells a window of Excel's default size shows from the scroll position.
        Public ReadOnly Property VisibleRange As Range
            Get
                ' The range is always 40 rows by 20 columns, whatever the zoom, row heights,
                ' column widths, hidden rows or frozen panes. Excel derives the visible range from
                ' the real window.
                Return New Range(Sheet, New XlArea(ScrollRow, ScrollColumn, ScrollRow + 39, ScrollColumn + 19))
            End Get
        End Property

        Public ReadOnly Property SelectedSheets As Sheets
            Get
                ' Only the active sheet counts as selected, whereas Excel can have several grouped
                ' sheets selected at once.
                Return New Sheets(_book, Sheet)
            End Get
        End Property
    End Class

    Public Class Names
        Implements IEnumerable

        Private ReadOnly _book As Workbook

        Friend Sub New(book As Workbook)
            _book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _book.Xl.DefinedNames.Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _book.Xl.DefinedNames.Select(Function(n) New Name(_book, n.Name)).ToList().GetEnumerator()
        End Function

        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing,
                            Optional MacroType As Object = Nothing, Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing,
                            Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing, Optional CategoryLocal As Object = Nothing,
                            Optional RefersToR1C1 As Object = Nothing, Optional RefersToR1C1Local As Object = Nothing) As Name
            Dim text = CStr(If(XlUtil.Given(Name), Name, NameLocal))
            Dim refers = If(XlUtil.Given(RefersTo), RefersTo, RefersToLocal)
            Dim formula As String
            If TypeOf refers Is Range Then
                formula = DirectCast(refers, Range).Address(True, True, XlReferenceStyle.xlA1, True)
            Else
                formula = CStr(refers)
            End If
            If _book.Xl.DefinedNames.Contains(text) Then _book.Xl.DefinedNames.Delete(text)
            Dim added = _book.Xl.DefinedNames.Add(text, formula.TrimStart("="c))
            If XlUtil.Given(Visible) Then added.Visible = CBool(Visible)
            Return New Name(_book, text)
        End Function
    End Class

    Public Class Name
        Private ReadOnly _book As Workbook
        Private ReadOnly _name As String

        Friend Sub New(book As Workbook, name As String)
            _book = book
            _name = name
        End Sub

        Private ReadOnly Property Defined As IXLDefinedName
            Get
                Return _book.Xl.DefinedNames.DefinedName(_name)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property RefersTo As Object
            Get
                Return "=" & Defined.RefersTo
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return Defined.Visible
            End Get
            Set(value As Boolean)
                Defined.Visible = value
            End Set
        End Property

        Public Sub Delete()
            _book.Xl.DefinedNames.Delete(_name)
        End Sub
    End Class

End Namespace
