' Shared helpers for an Excel add-in's undo support. They find the rectangle a worksheet's content
' occupies and read its formulas as a block, compare cell contents, name snapshot files under the
' user's local application data folder, and pick which open user workbooks to track. A low-level
' keyboard hook passes each key-down through a chain of checks (message, key, modifiers, focused
' window) and swallows it only when TryHandleUndoHotkey accepts it. Nearly every helper catches
' COM failures and returns a neutral value such as Nothing, an empty string, False or a fallback,
' so callers treat a failure as absence. Workbooks and sheets are matched by COM identity rather
' than by .NET reference.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport
#Region "Snapshot Storage"

#Region "Content Bounds"

    ''' <summary>
    ''' Builds the content rectangle from four separate searches, because the first row and the
    ''' first column can come from different cells. For content in B3 and D2, the by-rows forward
    ''' search finds D2 (FirstRow 2), the by-columns forward search finds B3 (FirstColumn 2), and
    ''' the backward searches give LastRow 3 and LastColumn 4, so the bounds are B2:D3.
    ''' </summary>
    Private Shared Function GetWorksheetContentBounds(sheet As Excel.Worksheet) As WorksheetContentBounds
        If sheet Is Nothing Then
            Return Nothing
        End If

        Dim allCells As Excel.Range = Nothing
        Try
            allCells = sheet.Cells
        Catch
            Return Nothing
        End Try

        Dim firstRowCell = FindContentCell(allCells, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
        Dim firstColumnCell = FindContentCell(allCells, Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlNext)
        Dim lastRowCell = FindContentCell(allCells, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlPrevious)
        Dim lastColumnCell = FindContentCell(allCells, Excel.XlSearchOrder.xlByColumns, Excel.XlSearchDirection.xlPrevious)

        ' An empty sheet makes every Find return Nothing, so the result is Nothing rather than a
        ' rectangle with zero extents.
        If firstRowCell Is Nothing OrElse firstColumnCell Is Nothing OrElse lastRowCell Is Nothing OrElse lastColumnCell Is Nothing Then
            Return Nothing
        End If

        Try
            Return New WorksheetContentBounds With {
                .FirstRow = firstRowCell.Row,
                .FirstColumn = firstColumnCell.Column,
                .LastRow = lastRowCell.Row,
                .LastColumn = lastColumnCell.Column
            }
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing matches or Find throws, which GetWorksheetContentBounds reads
    ''' as an empty sheet.
    ''' </summary>
    Private Shared Function FindContentCell(
        allCells As Excel.Range,
        searchOrder As Excel.XlSearchOrder,
        searchDirection As Excel.XlSearchDirection) As Excel.Range
        If allCells Is Nothing Then
            Return Nothing
        End If

        Try
            ' Find with "*" over formulas matches any cell holding something, including a
            ' formula that shows an empty result. Starting after the sheet's last cell, xlNext
            ' wraps round to the first cell and reaches the earliest content, while xlPrevious,
            ' starting before the first cell, wraps to the sheet's end and walks back to the
            ' latest content.
            Return allCells.Find(
                What:="*",
                After:=If(searchDirection = Excel.XlSearchDirection.xlNext,
                    allCells(allCells.Rows.Count, allCells.Columns.Count),
                    allCells(1, 1)),
                LookIn:=Excel.XlFindLookIn.xlFormulas,
                LookAt:=Excel.XlLookAt.xlPart,
                SearchOrder:=searchOrder,
                SearchDirection:=searchDirection,
                MatchCase:=False,
                MatchByte:=Reflection.Missing.Value,
                SearchFormat:=Reflection.Missing.Value)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function GetWorksheetName(sheet As Excel.Worksheet) As String
        If sheet Is Nothing Then
            Return ""
        End If

        Try
            Return If(sheet.Name, "")
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function GetWorksheetCodeName(sheet As Excel.Worksheet) As String
        If sheet Is Nothing Then
            Return ""
        End If

        Try
            Return If(sheet.CodeName, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' A sheet whose Index cannot be read yields fallbackValue, which defaults to 0 and never
    ''' collides with a real sheet index, because those start at 1.
    ''' </summary>
    Private Shared Function GetWorksheetIndex(sheet As Excel.Worksheet, Optional fallbackValue As Integer = 0) As Integer
        If sheet Is Nothing Then
            Return fallbackValue
        End If

        Try
            Return sheet.Index
        Catch
            Return fallbackValue
        End Try
    End Function

    ''' <summary>
    ''' Compares by COM identity, so two separate wrappers of the same sheet count as a match. A
    ''' null list or a null sheet is never a match.
    ''' </summary>
    Private Shared Function WasWorksheetMatched(
        matchedTargetSheets As List(Of Excel.Worksheet),
        targetSheet As Excel.Worksheet) As Boolean
        If matchedTargetSheets Is Nothing OrElse targetSheet Is Nothing Then
            Return False
        End If

        For Each matchedTargetSheet In matchedTargetSheets
            If IsSameComObject(matchedTargetSheet, targetSheet) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the smallest rectangle covering both inputs and treats a missing side as empty. Each
    ''' branch builds a new object, so the caller never shares an instance with an input. For
    ''' example, (2,2)-(5,4) and (1,3)-(7,3) give (1,2)-(7,4).
    ''' </summary>
    Private Shared Function BuildUnionBounds(
        leftBounds As WorksheetContentBounds,
        rightBounds As WorksheetContentBounds) As WorksheetContentBounds
        If leftBounds Is Nothing AndAlso rightBounds Is Nothing Then
            Return Nothing
        End If

        If leftBounds Is Nothing Then
            Return New WorksheetContentBounds With {
                .FirstRow = rightBounds.FirstRow,
                .FirstColumn = rightBounds.FirstColumn,
                .LastRow = rightBounds.LastRow,
                .LastColumn = rightBounds.LastColumn
            }
        End If

        If rightBounds Is Nothing Then
            Return New WorksheetContentBounds With {
                .FirstRow = leftBounds.FirstRow,
                .FirstColumn = leftBounds.FirstColumn,
                .LastRow = leftBounds.LastRow,
                .LastColumn = leftBounds.LastColumn
            }
        End If

        Return New WorksheetContentBounds With {
            .FirstRow = Math.Min(leftBounds.FirstRow, rightBounds.FirstRow),
            .FirstColumn = Math.Min(leftBounds.FirstColumn, rightBounds.FirstColumn),
            .LastRow = Math.Max(leftBounds.LastRow, rightBounds.LastRow),
            .LastColumn = Math.Max(leftBounds.LastColumn, rightBounds.LastColumn)
        }
    End Function

#End Region

    ''' <summary>
    ''' Rejects rows or columns below 1 and reversed ranges before touching Excel. For a single
    ''' cell, Excel's Formula returns one value; for a larger range it returns a two-dimensional
    ''' array, which GetMatrixValue can address either way.
    ''' </summary>
    Private Shared Function ReadFormulaBlock(
        sheet As Excel.Worksheet,
        firstRow As Integer,
        firstColumn As Integer,
        lastRow As Integer,
        lastColumn As Integer) As Object
        If sheet Is Nothing Then
            Return Nothing
        End If

        If firstRow <= 0 OrElse firstColumn <= 0 OrElse lastRow < firstRow OrElse lastColumn < firstColumn Then
            Return Nothing
        End If

        Try
            Return sheet.Range(
                sheet.Cells(firstRow, firstColumn),
                sheet.Cells(lastRow, lastColumn)).Formula
        Catch
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Takes 1-based row and column positions and adds them to the array's own lower bounds, so
    ''' Excel's 1-based arrays and 0-based .NET arrays are addressed the same way. For a 1-based
    ''' array, row 2, column 3 reads GetValue(2, 3). A non-array is treated as a 1x1 block, and an
    ''' index out of range returns Nothing.
    ''' </summary>
    Private Shared Function GetMatrixValue(data As Object, rowIndex As Integer, columnIndex As Integer) As Object
        If data Is Nothing Then
            Return Nothing
        End If

        Dim matrix = TryCast(data, Array)
        If matrix Is Nothing Then
            Return If(rowIndex = 1 AndAlso columnIndex = 1, data, Nothing)
        End If

        Try
            Select Case matrix.Rank
                Case 1
                    ' A one-dimensional array is indexed by row alone, and columnIndex is ignored.
                    Return matrix.GetValue(matrix.GetLowerBound(0) + rowIndex - 1)
                Case Else
                    Return matrix.GetValue(
                        matrix.GetLowerBound(0) + rowIndex - 1,
                        matrix.GetLowerBound(1) + columnIndex - 1)
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Null and the empty string count as equal, so an emptied cell matches one that was never
    ''' filled. Numbers of different types are compared as Double, so Int32 5 equals Double 5.0.
    ''' </summary>
    Private Shared Function AreCellContentsEqual(leftValue As Object, rightValue As Object) As Boolean
        If IsBlankCellContent(leftValue) AndAlso IsBlankCellContent(rightValue) Then
            Return True
        End If

        If leftValue Is Nothing OrElse rightValue Is Nothing Then
            Return False
        End If

        If IsNumericCellContent(leftValue) AndAlso IsNumericCellContent(rightValue) Then
            Try
                ' If the conversion throws, the comparison falls through to the string and Equals
                ' checks below.
                Return CDbl(leftValue) = CDbl(rightValue)
            Catch
            End Try
        End If

        ' When either side is a string, both sides are compared as ordinal text, so "5" and the
        ' Double 5.0 match only if the number formats as "5".
        If TypeOf leftValue Is String OrElse TypeOf rightValue Is String Then
            Return String.Equals(Convert.ToString(leftValue), Convert.ToString(rightValue), StringComparison.Ordinal)
        End If

        Return Object.Equals(leftValue, rightValue)
    End Function

    Private Shared Function IsBlankCellContent(value As Object) As Boolean
        If value Is Nothing Then
            Return True
        End If

        Dim stringValue = TryCast(value, String)
        Return stringValue IsNot Nothing AndAlso stringValue.Length = 0
    End Function


    Private Shared Function IsBlankCellValue(value As Object) As Boolean
        If value Is Nothing Then
            Return True
        End If

        Dim stringValue = TryCast(value, String)
        Return stringValue IsNot Nothing AndAlso stringValue.Length = 0
    End Function

    ''' <summary>
    ''' Only the integral, floating-point and Decimal type codes count as numbers. Boolean, Char,
    ''' DateTime and String fall outside and are compared by the later rules.
    ''' </summary>
    Private Shared Function IsNumericCellContent(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If

        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                    TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Maps the workbook's saved format to a file extension. An unrecognised format, a null
    ''' workbook or a failed read all give ".xlsx".
    ''' </summary>
    Private Shared Function GetWorkbookFileExtension(workbook As Excel.Workbook) As String
        Try
            Select Case CInt(workbook.FileFormat)
                Case CInt(Excel.XlFileFormat.xlWorkbookDefault)
                    Return ".xlsx"
                Case CInt(Excel.XlFileFormat.xlOpenXMLWorkbook)
                    Return ".xlsx"
                Case CInt(Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
                    Return ".xlsm"
                Case CInt(Excel.XlFileFormat.xlOpenXMLTemplate)
                    Return ".xltx"
                Case CInt(Excel.XlFileFormat.xlOpenXMLTemplateMacroEnabled)
                    Return ".xltm"
                Case CInt(Excel.XlFileFormat.xlExcel12)
                    Return ".xlsb"
                Case CInt(Excel.XlFileFormat.xlExcel8), CInt(Excel.XlFileFormat.xlWorkbookNormal)
                    Return ".xls"
                Case Else
                    Return ".xlsx"
            End Select
        Catch
            Return ".xlsx"
        End Try
    End Function

    ''' <summary>
    ''' Produces a name for snapshot files. "Budget.xlsm" becomes "Budget". A name that is only an
    ''' extension, such as ".xlsx", keeps the whole name because its stem is blank. Characters not
    ''' allowed in file names become underscores, and a blank workbook name becomes "Workbook".
    ''' </summary>
    Private Shared Function GetSafeWorkbookFileStem(workbook As Excel.Workbook) As String
        Dim workbookName = GetWorkbookName(workbook)
        If String.IsNullOrWhiteSpace(workbookName) Then
            workbookName = "Workbook"
        End If

        Dim fileStem = Path.GetFileNameWithoutExtension(workbookName)
        If String.IsNullOrWhiteSpace(fileStem) Then
            fileStem = workbookName
        End If

        For Each invalidChar In Path.GetInvalidFileNameChars()
            fileStem = fileStem.Replace(invalidChar, "_"c)
        Next

        Return fileStem.Trim()
    End Function

    ''' <summary>
    ''' Builds a per-user path under local application data. The path is only combined here; nothing
    ''' is created.
    ''' </summary>
    Private Shared Function GetUndoRootDirectory() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Cost",
            "Undo")
    End Function

#End Region
#Region "Snapshot Serialization"

#Region "Workbook Discovery"

    ''' <summary>
    ''' Leaves out add-in workbooks. If enumeration fails partway, the workbooks collected so far
    ''' are still returned.
    ''' </summary>
    Private Shared Function GetUserWorkbooks(app As Excel.Application) As List(Of Excel.Workbook)
        Dim workbooks As New List(Of Excel.Workbook)()
        If app Is Nothing Then
            Return workbooks
        End If

        Try
            For Each workbookItem In app.Workbooks
                Dim workbook = TryCast(workbookItem, Excel.Workbook)
                If workbook IsNot Nothing AndAlso IsUserWorkbook(workbook) Then
                    workbooks.Add(workbook)
                End If
            Next
        Catch
        End Try

        Return workbooks
    End Function

#End Region

    ''' <summary>
    ''' Two snapshots match if they are the same instance or have equal non-blank SnapshotIds,
    ''' compared ordinally. Distinct snapshots with blank ids never match.
    ''' </summary>
    Private Shared Function IsSameUndoSnapshot(left As WorkbookUndoSnapshot, right As WorkbookUndoSnapshot) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        If Object.ReferenceEquals(left, right) Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(left.SnapshotId) OrElse String.IsNullOrWhiteSpace(right.SnapshotId) Then
            Return False
        End If

        Return String.Equals(left.SnapshotId, right.SnapshotId, StringComparison.Ordinal)
    End Function

#End Region

#Region "Keyboard Hook"

    ''' <summary>
    ''' Returns the focused child window of the foreground window's thread, and falls back to the
    ''' foreground window itself when the thread lookup or the GUI query fails. Returns zero when no
    ''' window is in the foreground.
    ''' </summary>
    Private Shared Function GetFocusedWindowHandle() As IntPtr
        Dim foregroundWindow As IntPtr = IntPtr.Zero
        Try
            foregroundWindow = NativeMethods.GetForegroundWindow()
        Catch
            foregroundWindow = IntPtr.Zero
        End Try

        If foregroundWindow = IntPtr.Zero Then
            Return IntPtr.Zero
        End If

        Dim foregroundThreadId As UInteger = 0
        Dim foregroundProcessId As UInteger = 0
        Try
            ' GetWindowThreadProcessId returns the id of the thread that created the window, and
            ' that return value, held in foregroundProcessId, is what GetGUIThreadInfo is given. A
            ' zero return means the lookup failed.
            foregroundProcessId = NativeMethods.GetWindowThreadProcessId(foregroundWindow, foregroundThreadId)
        Catch
            foregroundProcessId = 0
        End Try

        If foregroundProcessId = 0 Then
            Return foregroundWindow
        End If

        Dim guiInfo As New NativeMethods.GUITHREADINFO()
        ' GetGUIThreadInfo requires cbSize to hold the structure's size before the call.
        guiInfo.cbSize = CUInt(Marshal.SizeOf(guiInfo))

        Try
            If NativeMethods.GetGUIThreadInfo(foregroundProcessId, guiInfo) AndAlso guiInfo.hwndFocus <> IntPtr.Zero Then
                Return guiInfo.hwndFocus
            End If
        Catch
        End Try

        Return foregroundWindow
    End Function

    ''' <summary>
    ''' Masking with -32768 keeps the high bit of GetAsyncKeyState, which is set while the key is
    ''' down. The first key must be held and the other two must not be, so a combination with extra
    ''' modifiers is rejected.
    ''' </summary>
    Private Shared Function IsUndoModifierStatePressed() As Boolean
        Try
            If (NativeMethods.GetAsyncKeyState(17) And -32768) = 0 Then
                Return False
            End If

            If (NativeMethods.GetAsyncKeyState(16) And -32768) <> 0 Then
                Return False
            End If

            If (NativeMethods.GetAsyncKeyState(18) And -32768) <> 0 Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Workbook Selection"

    ''' <summary>
    ''' Low-level keyboard hook callback that uses the shared _keyboardHookHandle when passing
    ''' events on. Each check that fails hands the event to the next hook untouched, so only a
    ''' key-down of the undo key with the exact modifier state, accepted by TryHandleUndoHotkey, is
    ''' intercepted.
    ''' </summary>
    Private Shared Function LowLevelKeyboardHookProc(nCode As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        ' A negative nCode means the hook must pass the event on without processing it.
        If nCode < 0 Then
            Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
        End If

        Try
            Dim messageId = wParam.ToInt32()
            ' Only these two message ids are examined; every other keyboard message passes
            ' straight through.
            If messageId <> &H100 AndAlso messageId <> &H104 Then
                Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
            End If

            If lParam = IntPtr.Zero Then
                Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
            End If

            Dim hookStruct = CType(Marshal.PtrToStructure(lParam, GetType(NativeMethods.KBDLLHOOKSTRUCT)), NativeMethods.KBDLLHOOKSTRUCT)
            If Not IsUndoHotkeyKey(CInt(hookStruct.vkCode)) Then
                Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
            End If

            If Not IsUndoModifierStatePressed() Then
                Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
            End If

            If Not TryHandleUndoHotkey(GetFocusedWindowHandle()) Then
                Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
            End If

            ' A nonzero return from a low-level hook stops the keystroke from reaching Excel or
            ' any later hook, so the undo runs only through the add-in.
            Return New IntPtr(1)
        Catch ex As Exception
            LogUndoLine("keyboard hook failed: " + ex.Message)
            Return NativeMethods.CallNextHookEx(_keyboardHookHandle, nCode, wParam, lParam)
        End Try
    End Function

    ''' <summary>
    ''' With one or two open user workbooks, all of them are tracked. With three or more, only one
    ''' is tracked: the active workbook if it is a user workbook, otherwise the first in the list.
    ''' For example, with three open and an add-in active, openWorkbooks(0) is chosen.
    ''' </summary>
    Private Shared Function ChooseTrackedWorkbooks(
        app As Excel.Application,
        openWorkbooks As List(Of Excel.Workbook)) As List(Of Excel.Workbook)
        Dim chosenWorkbooks As New List(Of Excel.Workbook)()
        If openWorkbooks Is Nothing OrElse openWorkbooks.Count = 0 Then
            Return chosenWorkbooks
        End If

        If openWorkbooks.Count <= 2 Then
            chosenWorkbooks.AddRange(openWorkbooks)
            Return chosenWorkbooks
        End If

        Dim activeWorkbook As Excel.Workbook = Nothing
        Try
            activeWorkbook = app.ActiveWorkbook
        Catch
            activeWorkbook = Nothing
        End Try

        If activeWorkbook IsNot Nothing AndAlso IsUserWorkbook(activeWorkbook) Then
            chosenWorkbooks.Add(activeWorkbook)
        Else
            chosenWorkbooks.Add(openWorkbooks(0))
        End If

        Return chosenWorkbooks
    End Function

    ''' <summary>
    ''' If IsAddin cannot be read, the workbook is treated as a user workbook rather than being
    ''' dropped.
    ''' </summary>
    Private Shared Function IsUserWorkbook(workbook As Excel.Workbook) As Boolean
        If workbook Is Nothing Then
            Return False
        End If

        Try
            Return Not workbook.IsAddin
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Tells whether the workbook was among those open when the snapshot was taken, matching by COM
    ''' identity.
    ''' </summary>
    Private Shared Function WorkbookWasAlreadyOpen(snapshot As WorkbookUndoSnapshot, workbook As Excel.Workbook) As Boolean
        If snapshot Is Nothing OrElse workbook Is Nothing Then
            Return False
        End If

        For Each workbookItem In snapshot.InitialWorkbooks
            If IsSameComObject(workbookItem, workbook) Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Target Window Helpers"

    ''' <summary>
    ''' Tries the base name first, then adds a numeric suffix starting at 2 (base2, base3, and so
    ''' on) until no sheet has that name. With a null workbook, SheetExists is always False, so the
    ''' base name is returned.
    ''' </summary>
    Private Shared Function BuildUniquePlaceholderName(workbook As Excel.Workbook) As String
        Dim baseName = "__CostUndoPlaceholder__"
        Dim candidateName = baseName
        Dim suffix = 1

        While SheetExists(workbook, candidateName)
            suffix += 1
            candidateName = baseName & suffix.ToString()
        End While

        Return candidateName
    End Function

    Private Shared Function SheetExists(workbook As Excel.Workbook, sheetName As String) As Boolean
        If workbook Is Nothing OrElse String.IsNullOrWhiteSpace(sheetName) Then
            Return False
        End If

        Try
            ' Looking up a missing name throws, and the catch turns that into False.
            Return workbook.Sheets(sheetName) IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads names and deletes sheets through late binding, so both worksheets and other sheet
    ''' types are handled. Alerts are turned off so Delete does not prompt, and the Finally restores
    ''' the user's setting even if the loop fails.
    ''' </summary>
    Private Shared Sub DeleteAllSheetsExcept(workbook As Excel.Workbook, keepSheet As Object)
        If workbook Is Nothing Then
            Return
        End If

        Dim keepSheetName = ""
        Try
            keepSheetName = CStr(CallByName(keepSheet, "Name", CallType.Get))
        Catch
            keepSheetName = ""
        End Try

        Dim originalDisplayAlerts = True
        Try
            originalDisplayAlerts = workbook.Application.DisplayAlerts
        Catch
        End Try

        Try
            workbook.Application.DisplayAlerts = False
        Catch
        End Try

        Try
            ' Walks backwards because each deletion shifts the indexes of the sheets after it.
            For index = workbook.Sheets.Count To 1 Step -1
                Dim sheet As Object = Nothing
                Try
                    sheet = workbook.Sheets(index)
                Catch
                    sheet = Nothing
                End Try

                If sheet Is Nothing Then
                    Continue For
                End If

                Dim sheetName = ""
                Try
                    sheetName = CStr(CallByName(sheet, "Name", CallType.Get))
                Catch
                    sheetName = ""
                End Try

                ' Names are compared ignoring case, matching how Excel treats sheet names. If the
                ' kept sheet's name could not be read, it is empty, and only sheets whose names
                ' also read as empty survive.
                If String.Equals(sheetName, keepSheetName, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                ' A sheet Excel refuses to delete is skipped, and the loop goes on with the rest.
                Try
                    CallByName(sheet, "Delete", CallType.Method)
                Catch
                End Try
            Next
        Finally
            Try
                workbook.Application.DisplayAlerts = originalDisplayAlerts
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Control.FromHandle returns Nothing for windows that are not WinForms controls, so those give
    ''' False. Walking up the Parent chain makes a child window inside a text box, combo box,
    ''' numeric box or grid editor count as editable.
    ''' </summary>
    Private Shared Function IsEditableWinFormsControl(windowHandle As IntPtr) As Boolean
        Try
            Dim currentControl = Control.FromHandle(windowHandle)
            While currentControl IsNot Nothing
                If TypeOf currentControl Is TextBoxBase Then
                    Return True
                End If

                If TypeOf currentControl Is ComboBox Then
                    Return True
                End If

                If TypeOf currentControl Is NumericUpDown Then
                    Return True
                End If

                If TypeOf currentControl Is DataGridViewTextBoxEditingControl Then
                    Return True
                End If

                currentControl = currentControl.Parent
            End While
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Compares the IUnknown pointers, which COM defines as an object's identity, so different
    ''' wrappers of one Excel object compare equal. Each pointer returned by GetIUnknownForObject
    ''' carries a reference, which the Finally releases. If a pointer cannot be obtained, plain
    ''' reference equality decides.
    ''' </summary>
    Private Shared Function IsSameComObject(left As Object, right As Object) As Boolean
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Dim leftUnknown As IntPtr = IntPtr.Zero
        Dim rightUnknown As IntPtr = IntPtr.Zero

        Try
            leftUnknown = Marshal.GetIUnknownForObject(left)
            rightUnknown = Marshal.GetIUnknownForObject(right)
            Return leftUnknown = rightUnknown
        Catch
            Return Object.ReferenceEquals(left, right)
        Finally
            If leftUnknown <> IntPtr.Zero Then
                Try
                    Marshal.Release(leftUnknown)
                Catch
                End Try
            End If

            If rightUnknown <> IntPtr.Zero Then
                Try
                    Marshal.Release(rightUnknown)
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string for a null workbook or a failed read, and GetSafeWorkbookFileStem
    ''' replaces that with "Workbook".
    ''' </summary>
    Private Shared Function GetWorkbookName(workbook As Excel.Workbook) As String
        If workbook Is Nothing Then
            Return ""
        End If

        Try
            Return If(workbook.Name, "")
        Catch
            Return ""
        End Try
    End Function

#End Region

End Class
