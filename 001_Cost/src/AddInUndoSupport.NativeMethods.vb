Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport

    ''' <summary>
    ''' ValuesAndFormats is the mode that CreateSingleCellSnapshot and BuildWorksheetUndoRecord pass
    ''' to CreateCellUndoRecord. CreateRangeSnapshot takes the mode from its caller.
    ''' </summary>
    Friend Enum LightweightUndoCaptureMode
        ValuesOnly
        ValuesAndFormats
    End Enum

    ''' <summary>
    ''' BuildWorksheetClearUndoRecord sets ClearContents on cells of live sheets that had no backup
    ''' sheet. Such a record holds only a row and column, because restoring it just empties the
    ''' cell.
    ''' </summary>
    Friend Enum CellUndoRestoreKind
        ClearContents
        Value
        Formula
    End Enum

    ''' <summary>
    ''' None must stay 0: QueueUndoRequest uses 0 as "nothing pending" in its CompareExchange.
    ''' </summary>
    Private Enum UndoRequestKind
        None = 0
        Snapshot = 1
    End Enum

    ''' <summary>
    ''' Mirror of RemoveExcelEventHandlers: each handler is attached once and kept in its field.
    ''' </summary>
    Private Shared Sub EnsureExcelEventHandlers()
        ' With no application, nothing is attached and every field stays Nothing, so a later call
        ' attaches all four.
        Dim excelApp As Excel.Application = GetExcelApp()
        If excelApp Is Nothing Then
            Return
        End If

        ' Each block runs only while its field is still Nothing. A repeated call therefore retries
        ' only the handlers that are not yet attached.
        If _workbookOpenHandler Is Nothing Then
            Try
                _workbookOpenHandler = New Excel.AppEvents_WorkbookOpenEventHandler(AddressOf OnWorkbookOpen)
                AddHandler excelApp.WorkbookOpen, _workbookOpenHandler
            Catch
                ' Resetting the field on failure lets the next call try this handler again.
                _workbookOpenHandler = Nothing
            End Try
        End If

        If _newWorkbookHandler Is Nothing Then
            Try
                _newWorkbookHandler = New Excel.AppEvents_NewWorkbookEventHandler(AddressOf OnNewWorkbook)
                ' The event is reached through AppEvents_Event because on the Application object
                ' the name NewWorkbook also refers to a property.
                AddHandler CType(excelApp, Excel.AppEvents_Event).NewWorkbook, _newWorkbookHandler
            Catch
                _newWorkbookHandler = Nothing
            End Try
        End If

        If _workbookBeforeCloseHandler Is Nothing Then
            Try
                _workbookBeforeCloseHandler = New Excel.AppEvents_WorkbookBeforeCloseEventHandler(AddressOf OnWorkbookBeforeClose)
                AddHandler excelApp.WorkbookBeforeClose, _workbookBeforeCloseHandler
            Catch
                _workbookBeforeCloseHandler = Nothing
            End Try
        End If

        If _workbookBeforeSaveHandler Is Nothing Then
            Try
                _workbookBeforeSaveHandler = New Excel.AppEvents_WorkbookBeforeSaveEventHandler(AddressOf OnWorkbookBeforeSave)
                AddHandler excelApp.WorkbookBeforeSave, _workbookBeforeSaveHandler
            Catch
                _workbookBeforeSaveHandler = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Yields every cell of every area, row by row. A cell that cannot be read is skipped.
    ''' </summary>
    Private Shared Iterator Function EnumerateRangeCellsForUndo(targetRange As Excel.Range) As IEnumerable(Of Excel.Range)
        ' Return in an iterator ends the sequence, so a Nothing range yields no cells.
        If targetRange Is Nothing Then
            Return
        End If

        Dim areas As New List(Of Excel.Range)()
        ' A multi-area range such as A1:B2,D4 gives two areas, yielding four cells and then one.
        Try
            For areaIndex As Integer = 1 To targetRange.Areas.Count
                areas.Add(targetRange.Areas.Item(areaIndex))
            Next
        Catch
            ' If Areas cannot be read, any areas already collected are dropped and the whole range
            ' is walked as one area.
            areas.Clear()
            areas.Add(targetRange)
        End Try

        For Each area As Excel.Range In areas
            Dim rowCount As Integer = 0
            Dim columnCount As Integer = 0
            Try
                rowCount = area.Rows.Count
                columnCount = area.Columns.Count
            Catch
                ' Zero counts make the loops below skip this area, and the next area is still
                ' processed.
                rowCount = 0
                columnCount = 0
            End Try

            ' Rows form the outer loop, so a 2 by 3 area yields (1,1), (1,2), (1,3) and then
            ' (2,1).
            For rowIndex As Integer = 1 To rowCount
                For columnIndex As Integer = 1 To columnCount
                    Dim cell As Excel.Range = Nothing
                    Try
                        ' The indices are relative to the area's top-left cell, so for area C3:D4,
                        ' index (1,1) is C3.
                        cell = TryCast(area.Cells(rowIndex, columnIndex), Excel.Range)
                    Catch
                        cell = Nothing
                    End Try

                    If cell IsNot Nothing Then
                        Yield cell
                    End If
                Next
            Next
        Next
    End Function

    Partial Private NotInheritable Class SnapshotPreparationUiState
        ''' <summary>
        ''' Holds the screen state that PrepareSnapshotForUndoWithoutUiJitter captures before
        ''' preparing a snapshot and restores in its Finally block.
        ''' </summary>
        Public Property HasScreenUpdating As Boolean
            Get
                Return _HasScreenUpdating
            End Get
            Set(value As Boolean)
                _HasScreenUpdating = value
            End Set
        End Property

        Public Property ScreenUpdating As Boolean
            Get
                Return _ScreenUpdating
            End Get
            Set(value As Boolean)
                _ScreenUpdating = value
            End Set
        End Property

        Public Property HasEnableEvents As Boolean
            Get
                Return _HasEnableEvents
            End Get
            Set(value As Boolean)
                _HasEnableEvents = value
            End Set
        End Property

        Public Property EnableEvents As Boolean
            Get
                Return _EnableEvents
            End Get
            Set(value As Boolean)
                _EnableEvents = value
            End Set
        End Property

        Public Property HasDisplayAlerts As Boolean
            Get
                Return _HasDisplayAlerts
            End Get
            Set(value As Boolean)
                _HasDisplayAlerts = value
            End Set
        End Property

        Public Property DisplayAlerts As Boolean
            Get
                Return _DisplayAlerts
            End Get
            Set(value As Boolean)
                _DisplayAlerts = value
            End Set
        End Property

        Public Property ActiveWorkbook As Excel.Workbook
            Get
                Return _ActiveWorkbook
            End Get
            Set(value As Excel.Workbook)
                _ActiveWorkbook = value
            End Set
        End Property

        Public Property ActiveSheetName As String
            Get
                Return _ActiveSheetName
            End Get
            Set(value As String)
                _ActiveSheetName = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Owns a window handle on the add-in's UI thread, so a queued undo request can be marshalled
    ''' there with BeginInvoke.
    ''' </summary>
    Private NotInheritable Class HotkeyInvokeControl
        Inherits Control
    End Class

    ''' <summary>
    ''' Sees key presses sent to the add-in's own windows (and Excel's, when they share the message
    ''' loop) and hands Ctrl+L on to TryHandleUndoHotkey.
    ''' </summary>
    Private NotInheritable Class UndoHotkeyMessageFilter
        Implements IMessageFilter

        ''' <summary>
        ''' Only WM_KEYDOWN is examined. Key presses made while Alt is held arrive as a different
        ''' message and are never checked.
        ''' </summary>
        Private Const WM_KEYDOWN As Integer = &H100

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Try
                ' For WM_KEYDOWN, WParam carries the virtual-key code that IsUndoHotkeyKey tests.
                If m.Msg <> WM_KEYDOWN OrElse Not IsUndoHotkeyKey(m.WParam.ToInt32()) Then
                    Return False
                End If

                ' The modifiers must equal Control exactly. Ctrl+Shift+L or Ctrl+Alt+L fall
                ' through to normal handling.
                If Control.ModifierKeys <> Keys.Control Then
                    Return False
                End If

                ' Returning True stops the message from being dispatched, so the key press is
                ' consumed only when TryHandleUndoHotkey reports that it handled it.
                Return TryHandleUndoHotkey(m.HWnd)
            Catch
                ' Any exception lets the key through unchanged rather than disturbing the message
                ' loop.
                Return False
            End Try
        End Function
    End Class

    Private NotInheritable Class NativeMethods
        ''' <summary>
        ''' The private constructor leaves only the shared declarations usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A delegate passed to SetWindowsHookEx must stay referenced for as long as the hook is
        ''' installed. Otherwise the garbage collector may reclaim it while native code still calls
        ''' it.
        ''' </summary>
        Friend Delegate Function LowLevelKeyboardProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

        ''' <summary>
        ''' Sequential layout keeps the field order equal to the native structure so it can be
        ''' marshalled by value.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' Before GetGUIThreadInfo is called, cbSize must hold the structure's size, as
        ''' Marshal.SizeOf reports it. The call then fills the active, focus and caret window
        ''' handles of the given thread.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure GUITHREADINFO
            Public cbSize As UInteger
            Public flags As UInteger
            Public hwndActive As IntPtr
            Public hwndFocus As IntPtr
            Public hwndCapture As IntPtr
            Public hwndMenuOwner As IntPtr
            Public hwndMoveSize As IntPtr
            Public hwndCaret As IntPtr
            Public rcCaret As RECT
        End Structure

        ''' <summary>
        ''' In a low-level keyboard hook, lParam points to this structure, and vkCode holds the
        ''' virtual-key code of the key event.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure KBDLLHOOKSTRUCT
            Public vkCode As UInteger
            Public scanCode As UInteger
            Public flags As UInteger
            Public time As UInteger
            Public dwExtraInfo As IntPtr
        End Structure

        ''' <summary>
        ''' SetLastError allows Marshal.GetLastWin32Error to report the cause when the call returns
        ''' a zero handle.
        ''' </summary>
        <DllImport("user32.dll", SetLastError:=True)>
        Friend Shared Function SetWindowsHookEx(idHook As Integer, lpfn As LowLevelKeyboardProc, hMod As IntPtr, dwThreadId As Integer) As IntPtr
        End Function

        <DllImport("user32.dll", SetLastError:=True)>
        Friend Shared Function UnhookWindowsHookEx(hhk As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Passing the event on with CallNextHookEx lets other installed hooks see it as well.
        ''' </summary>
        <DllImport("user32.dll")>
        Friend Shared Function CallNextHookEx(hhk As IntPtr, nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Returns True when hWnd is a descendant of hWndParent at any depth, not only a direct
        ''' child.
        ''' </summary>
        <DllImport("user32.dll")>
        Friend Shared Function IsChild(hWndParent As IntPtr, hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        <DllImport("user32.dll")>
        Friend Shared Function GetForegroundWindow() As IntPtr
        End Function

        ''' <summary>
        ''' Returns the id of the thread that created the window and writes the process id into
        ''' lpdwProcessId.
        ''' </summary>
        <DllImport("user32.dll")>
        Friend Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
        End Function

        <DllImport("user32.dll", SetLastError:=True)>
        Friend Shared Function GetGUIThreadInfo(idThread As UInteger, ByRef lpgui As GUITHREADINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' The result is negative when the key is down at the moment of the call, because its high
        ''' bit is set.
        ''' </summary>
        <DllImport("user32.dll")>
        Friend Shared Function GetAsyncKeyState(vKey As Integer) As Short
        End Function
    End Class
End Class
