' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): the Application object,
' its application-level events and the state the add-in saves and restores. Not Excel: a plain
' in-process model whose workbooks are ClosedXML workbooks.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

<Assembly: InternalsVisibleTo("ExcelHost")>
<Assembly: InternalsVisibleTo("Cost.Tests")>

Namespace Microsoft.Office.Interop.Excel

    Public Delegate Sub AppEvents_SheetSelectionChangeEventHandler(Sh As Object, Target As Range)
    Public Delegate Sub AppEvents_SheetBeforeDoubleClickEventHandler(Sh As Object, Target As Range, ByRef Cancel As Boolean)
    Public Delegate Sub AppEvents_SheetActivateEventHandler(Sh As Object)
    Public Delegate Sub AppEvents_SheetChangeEventHandler(Sh As Object, Target As Range)
    Public Delegate Sub AppEvents_SheetBeforeDeleteEventHandler(Sh As Object)
    Public Delegate Sub AppEvents_SheetFollowHyperlinkEventHandler(Sh As Object, Target As Hyperlink)
    Public Delegate Sub AppEvents_WorkbookActivateEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_WorkbookDeactivateEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_WorkbookOpenEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_NewWorkbookEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_WorkbookNewSheetEventHandler(Wb As Workbook, Sh As Object)
    Public Delegate Sub AppEvents_WorkbookBeforeCloseEventHandler(Wb As Workbook, ByRef Cancel As Boolean)
    Public Delegate Sub AppEvents_WorkbookBeforeSaveEventHandler(Wb As Workbook, SaveAsUI As Boolean, ByRef Cancel As Boolean)

    Public Interface AppEvents_Event
        Event SheetSelectionChange As AppEvents_SheetSelectionChangeEventHandler
        Event SheetBeforeDoubleClick As AppEvents_SheetBeforeDoubleClickEventHandler
        Event SheetActivate As AppEvents_SheetActivateEventHandler
        Event SheetChange As AppEvents_SheetChangeEventHandler
        Event SheetBeforeDelete As AppEvents_SheetBeforeDeleteEventHandler
        Event SheetFollowHyperlink As AppEvents_SheetFollowHyperlinkEventHandler
        Event WorkbookActivate As AppEvents_WorkbookActivateEventHandler
        Event WorkbookDeactivate As AppEvents_WorkbookDeactivateEventHandler
        Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler
        Event NewWorkbook As AppEvents_NewWorkbookEventHandler
        Event WorkbookNewSheet As AppEvents_WorkbookNewSheetEventHandler
        Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler
        Event WorkbookBeforeSave As AppEvents_WorkbookBeforeSaveEventHandler
    End Interface

    ' The members of Excel's Application object (the PIA's _Application).
    Public MustInherit Class _Application
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property PrintCommunication As Boolean = True
        Public Property Visible As Boolean
        Public Property UserControl As Boolean
        Public Property AskToUpdateLinks As Boolean = True
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property Cursor As XlMousePointer = XlMousePointer.xlDefault
        Public Property AutomationSecurity As MsoAutomationSecurity = MsoAutomationSecurity.msoAutomationSecurityLow

        Private _statusBar As Object = False
        ' Text in the status bar, or False when Excel shows its own.
        Public Property StatusBar As Object
            Get
                Return _statusBar
            End Get
            Set(value As Object)
                _statusBar = If(value Is Nothing, CObj(False), value)
            End Set
        End Property

        Friend Clipboard As Range
        Friend ClipboardCut As Boolean
        ' xlCopy/xlCut while a copied range waits to be pasted, else 0 (False).
        Public Property CutCopyMode As XlCutCopyMode
            Get
                If Clipboard Is Nothing Then Return CType(0, XlCutCopyMode)
                Return If(ClipboardCut, XlCutCopyMode.xlCut, XlCutCopyMode.xlCopy)
            End Get
            Set(value As XlCutCopyMode)
                If CInt(value) = 0 Then Clipboard = Nothing
            End Set
        End Property

        Friend ReadOnly BookList As New List(Of Workbook)
        Friend ActiveBook As Workbook
        Friend BookCounter As Integer
        Private _workbooks As Workbooks

        Public ReadOnly Property Workbooks As Workbooks
            Get
                If _workbooks Is Nothing Then _workbooks = New Workbooks(DirectCast(Me, Application))
                Return _workbooks
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return ActiveBook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.BookWindow)
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Dim ws = TryCast(ActiveSheet, Worksheet)
                Return If(ws Is Nothing, Nothing, ws.SelectionRange)
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim ws = TryCast(ActiveSheet, Worksheet)
                Return If(ws Is Nothing, Nothing, ws.ActiveCellRange)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return If(ActiveBook Is Nothing, Nothing, ActiveBook.Worksheets)
            End Get
        End Property

        ' No native window here; 0 means "no owner window" to the callers.
        Public ReadOnly Property Hwnd As Integer
            Get
                ' Excel returns the handle of its main window here; this stub always returns 0,
                ' whatever windows exist.
                Return 0
            End Get
        End Property

        Public Function Intersect(Arg1 As Range, Arg2 As Range,
            Optional Arg3 As Object = Nothing,
            Optional Arg4 As Object = Nothing,
            Optional Arg5 As Object = Nothing,
            Optional Arg6 As Object = Nothing,
            Optional Arg7 As Object = Nothing,
            Optional Arg8 As Object = Nothing,
            Optional Arg9 As Object = Nothing,
            Optional Arg10 As Object = Nothing,
            Optional Arg11 As Object = Nothing,
            Optional Arg12 As Object = Nothing,
            Optional Arg13 As Object = Nothing,
            Optional Arg14 As Object = Nothing,
            Optional Arg15 As Object = Nothing,
            Optional Arg16 As Object = Nothing,
            Optional Arg17 As Object = Nothing,
            Optional Arg18 As Object = Nothing,
            Optional Arg19 As Object = Nothing,
            Optional Arg20 As Object = Nothing,
            Optional Arg21 As Object = Nothing,
            Optional Arg22 As Object = Nothing,
            Optional Arg23 As Object = Nothing,
            Optional Arg24 As Object = Nothing,
            Optional Arg25 As Object = Nothing,
            Optional Arg26 As Object = Nothing,
            Optional Arg27 As Object = Nothing,
            Optional Arg28 As Object = Nothing,
            Optional Arg29 As Object = Nothing,
            Optional Arg30 As Object = Nothing) As Range
            Dim result As Range = Arg1.IntersectWith(Arg2)
            For Each extra In New Object() {Arg3, Arg4, Arg5, Arg6, Arg7, Arg8, Arg9, Arg10, Arg11, Arg12, Arg13, Arg14, Arg15, Arg16, Arg17, Arg18, Arg19, Arg20, Arg21, Arg22, Arg23, Arg24, Arg25, Arg26, Arg27, Arg28, Arg29, Arg30}
                Dim r = TryCast(extra, Range)
                If r Is Nothing Then Continue For
                If result Is Nothing Then Return Nothing
                result = result.IntersectWith(r)
            Next
            Return result
        End Function

        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
            Dim target = TryCast(Reference, Range)
            If target Is Nothing AndAlso TypeOf Reference Is String AndAlso TypeOf ActiveSheet Is Worksheet Then
                target = DirectCast(ActiveSheet, Worksheet).Range(Reference)
            End If
            ' When Reference is omitted, or is neither a Range nor a string, this stub does
            ' nothing. Excel's Goto with no Reference goes back to the range selected by the
            ' previous Goto.
            If target Is Nothing Then Return
            target.Worksheet.Activate()
            target.Select()
            If XlUtil.Given(Scroll) AndAlso CBool(Scroll) Then
                target.Worksheet.Book.BookWindow.ScrollRow = target.Row
                target.Worksheet.Book.BookWindow.ScrollColumn = target.Column
            End If
        End Sub

        ' Converts the cell references of a formula between A1 and R1C1 (absolute, or relative to RelativeTo / the active cell).
        Public Function ConvertFormula(Formula As Object, FromReferenceStyle As XlReferenceStyle, Optional ToReferenceStyle As Object = Nothing,
                                       Optional ToAbsolute As Object = Nothing, Optional RelativeTo As Object = Nothing) As Object
            Dim toStyle = If(XlUtil.Given(ToReferenceStyle), CType(CInt(ToReferenceStyle), XlReferenceStyle), FromReferenceStyle)
            Dim absolute = If(XlUtil.Given(ToAbsolute), CType(CInt(ToAbsolute), XlReferenceType), CType(0, XlReferenceType))
            Dim baseCell = If(TryCast(RelativeTo, Range), ActiveCell)
            Dim baseRow = If(baseCell Is Nothing, 1, baseCell.Row)
            Dim baseCol = If(baseCell Is Nothing, 1, baseCell.Column)
            Return XlUtil.ConvertFormula(CStr(Formula), FromReferenceStyle, toStyle, absolute, baseRow, baseCol)
        End Function

        ' Cell contents before the last edit made with events on (what the user did last), for Undo.
        Friend UndoCells As List(Of KeyValuePair(Of Range, Object))
        Friend LastFind As FindSpec

        ''' <summary>
        ''' Only recorded cell contents come back in this stub, and the list is cleared before it is
        ''' replayed, so a second call does nothing. Excel's Undo cancels the last user-interface
        ''' action of any kind, not only edits to cell contents.
        ''' </summary>
        Public Sub Undo()
            If UndoCells Is Nothing Then Return
            Dim cells = UndoCells
            UndoCells = Nothing
            For Each entry In cells
                entry.Key.WriteCellContent(entry.Value)
            Next
        End Sub

        Public Sub Quit()
            ' This stub calls Close(False) on each open workbook, shows no prompt and does nothing
            ' more. Excel's Quit asks whether to save unsaved workbooks and then ends the Excel
            ' process.
            For Each wb In BookList.ToArray()
                wb.Close(False)
            Next
        End Sub
    End Class

    ' Excel's Application: a new instance is hidden and has no workbooks.
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Inherits _Application
        Implements AppEvents_Event

        Public Event SheetSelectionChange As AppEvents_SheetSelectionChangeEventHandler Implements AppEvents_Event.SheetSelectionChange
        Public Event SheetBeforeDoubleClick As AppEvents_SheetBeforeDoubleClickEventHandler Implements AppEvents_Event.SheetBeforeDoubleClick
        Public Event SheetActivate As AppEvents_SheetActivateEventHandler Implements AppEvents_Event.SheetActivate
        Public Event SheetChange As AppEvents_SheetChangeEventHandler Implements AppEvents_Event.SheetChange
        Public Event SheetBeforeDelete As AppEvents_SheetBeforeDeleteEventHandler Implements AppEvents_Event.SheetBeforeDelete
        Public Event SheetFollowHyperlink As AppEvents_SheetFollowHyperlinkEventHandler Implements AppEvents_Event.SheetFollowHyperlink
        Public Event WorkbookActivate As AppEvents_WorkbookActivateEventHandler Implements AppEvents_Event.WorkbookActivate
        Public Event WorkbookDeactivate As AppEvents_WorkbookDeactivateEventHandler Implements AppEvents_Event.WorkbookDeactivate
        Public Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler Implements AppEvents_Event.WorkbookOpen
        Public Event NewWorkbook As AppEvents_NewWorkbookEventHandler Implements AppEvents_Event.NewWorkbook
        Public Event WorkbookNewSheet As AppEvents_WorkbookNewSheetEventHandler Implements AppEvents_Event.WorkbookNewSheet
        Public Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler Implements AppEvents_Event.WorkbookBeforeClose
        Public Event WorkbookBeforeSave As AppEvents_WorkbookBeforeSaveEventHandler Implements AppEvents_Event.WorkbookBeforeSave

        Friend Sub OnSheetSelectionChange(sh As Worksheet, target As Range)
            If EnableEvents Then RaiseEvent SheetSelectionChange(sh, target)
        End Sub
        ' Raised by the host (stubs/ExcelHost) when the user double-clicks a cell; returns Cancel.
        Friend Function OnSheetBeforeDoubleClick(sh As Worksheet, target As Range) As Boolean
            Dim cancel As Boolean = False
            If EnableEvents Then RaiseEvent SheetBeforeDoubleClick(sh, target, cancel)
            Return cancel
        End Function
        Friend Sub OnSheetActivate(sh As Worksheet)
            If EnableEvents Then RaiseEvent SheetActivate(sh)
        End Sub
        Friend Sub OnSheetChange(sh As Worksheet, target As Range)
            If EnableEvents Then RaiseEvent SheetChange(sh, target)
        End Sub
        Friend Sub OnSheetBeforeDelete(sh As Worksheet)
            If EnableEvents Then RaiseEvent SheetBeforeDelete(sh)
        End Sub
        Friend Sub OnSheetFollowHyperlink(sh As Worksheet, target As Hyperlink)
            If EnableEvents Then RaiseEvent SheetFollowHyperlink(sh, target)
        End Sub
        Friend Sub OnWorkbookActivate(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookActivate(wb)
        End Sub
        Friend Sub OnWorkbookDeactivate(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookDeactivate(wb)
        End Sub
        Friend Sub OnWorkbookOpen(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookOpen(wb)
        End Sub
        Friend Sub OnNewWorkbook(wb As Workbook)
            If EnableEvents Then RaiseEvent NewWorkbook(wb)
        End Sub
        Friend Sub OnWorkbookNewSheet(wb As Workbook, sh As Worksheet)
            If EnableEvents Then RaiseEvent WorkbookNewSheet(wb, sh)
        End Sub
        Friend Function OnWorkbookBeforeClose(wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            If EnableEvents Then RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function
        Friend Function OnWorkbookBeforeSave(wb As Workbook, saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            If EnableEvents Then RaiseEvent WorkbookBeforeSave(wb, saveAsUI, cancel)
            Return cancel
        End Function
    End Class

End Namespace
