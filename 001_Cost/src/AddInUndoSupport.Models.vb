' Helpers and data models for the add-in's undo support: reading a workbook's active sheet name,
' getting the Excel application from the add-in globals, detaching stored workbook event handlers,
' and appending timestamped lines to a per-user log file. The nested classes describe a captured
' snapshot. A WorkbookUndoSnapshot owns one backup item per workbook, each with worksheet records
' of cell records and their formats, plus separate records for structural row changes. The helpers
' shown catch COM and IO errors and fall back to an empty string, Nothing or a silent return, so a
' failure never reaches the caller as an exception.
Imports System.IO
Imports System.Text

Partial Friend NotInheritable Class AddInUndoSupport

    ''' <summary>
    ''' Returns an empty string when the workbook is Nothing, when it has no active sheet, or when
    ''' any COM call fails, so callers only need to test for empty. ActiveSheet is typed Object and
    ''' may be a worksheet or a chart sheet, so Name is read late-bound with CallByName, which works
    ''' for either kind.
    ''' </summary>
    Private Shared Function GetActiveSheetName(workbook As Microsoft.Office.Interop.Excel.Workbook) As String
        If workbook Is Nothing Then
            Return ""
        End If

        Try
            Dim workbookRef As Microsoft.Office.Interop.Excel._Workbook = CType(workbook, Microsoft.Office.Interop.Excel._Workbook)
            Dim activeSheet As Object = workbookRef.ActiveSheet
            If activeSheet Is Nothing Then
                Return ""
            End If

            Return CStr(CallByName(activeSheet, "Name", CallType.Get))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Evaluating Globals.ThisAddIn and reading its Application can each throw, so each sits in its
    ''' own Try. Either failure yields Nothing, and every caller must check for it.
    ''' </summary>
    Private Shared Function GetExcelApp() As Microsoft.Office.Interop.Excel.Application
        Try
            If Globals.ThisAddIn Is Nothing Then
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try

        Try
            Return Globals.ThisAddIn.Application
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' For each of the four stored delegates, unsubscribes when one is set, ignores any error, and
    ''' then clears the field either way, so a later registration never removes a stale delegate
    ''' twice. When Excel cannot be reached, it returns at once and the fields keep their delegates.
    ''' </summary>
    Private Shared Sub RemoveExcelEventHandlers()
        Dim excelApp As Microsoft.Office.Interop.Excel.Application = GetExcelApp()
        If excelApp Is Nothing Then
            Return
        End If

        If _workbookOpenHandler IsNot Nothing Then
            Try
                RemoveHandler excelApp.WorkbookOpen, _workbookOpenHandler
            Catch
            End Try
            _workbookOpenHandler = Nothing
        End If

        If _newWorkbookHandler IsNot Nothing Then
            Try
                ' The cast selects the event interface, because the Application type also exposes
                ' a NewWorkbook member that is not this event.
                RemoveHandler CType(excelApp, Microsoft.Office.Interop.Excel.AppEvents_Event).NewWorkbook, _newWorkbookHandler
            Catch
            End Try
            _newWorkbookHandler = Nothing
        End If

        If _workbookBeforeCloseHandler IsNot Nothing Then
            Try
                RemoveHandler excelApp.WorkbookBeforeClose, _workbookBeforeCloseHandler
            Catch
            End Try
            _workbookBeforeCloseHandler = Nothing
        End If

        If _workbookBeforeSaveHandler IsNot Nothing Then
            Try
                RemoveHandler excelApp.WorkbookBeforeSave, _workbookBeforeSaveHandler
            Catch
            End Try
            _workbookBeforeSaveHandler = Nothing
        End If
    End Sub
    Private Shared Sub LogUndoLine(message As String)
        Dim logPath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Cost",
            "Logs",
            "undo-support.log")

        Dim logLine As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [undo] " & message
        ' CreateDirectory does nothing when the folder already exists, so calling it on every
        ' write is harmless. Any IO error is swallowed, so logging can never break an undo
        ' operation.
        Try
            Dim logDirectory As String = Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(logDirectory) Then
                Directory.CreateDirectory(logDirectory)
            End If
            File.AppendAllText(logPath, logLine & Environment.NewLine, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Result of one capture attempt: the snapshot, if any, a failure reason that defaults to
    ''' empty, and whether preparation finished.
    ''' </summary>
    Friend NotInheritable Class UndoCaptureContext
        Public Property Snapshot As WorkbookUndoSnapshot
        Public Property FailureReason As String = ""
        Public Property IsSnapshotPrepared As Boolean
    End Class

    ''' <summary>
    ''' Row and column range spanning a worksheet's content.
    ''' </summary>
    Private NotInheritable Class WorksheetContentBounds
        Public Property FirstRow As Integer
        Public Property FirstColumn As Integer
        Public Property LastRow As Integer
        Public Property LastColumn As Integer
    End Class

    ''' <summary>
    ''' Identifies a sheet by position, display name and code name, and lists the cells to restore
    ''' on it.
    ''' </summary>
    Friend NotInheritable Class WorksheetUndoRecord
        Public Property SheetIndex As Integer
        Public Property SheetName As String = ""
        Public Property SheetCodeName As String = ""
        Public Property Cells As List(Of CellUndoRecord) = New List(Of CellUndoRecord)()
    End Class

    ''' <summary>
    ''' Workbook and sheet identity plus three row numbers (parent, inserted, previous last child)
    ''' for reverting a row change, kept apart from the cell records.
    ''' </summary>
    Friend NotInheritable Class QuotaStructuralUndoRecord
        Public Property SourceWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Public Property SheetIndex As Integer
        Public Property SheetName As String = ""
        Public Property SheetCodeName As String = ""
        Public Property ParentRow As Integer
        Public Property InsertedRow As Integer
        Public Property PreviousLastChildRow As Integer
    End Class

    ''' <summary>
    ''' RestoreKind defaults to ClearContents, so a record whose kind is never set is restored by
    ''' clearing the cell.
    ''' </summary>
    Friend NotInheritable Class CellUndoRecord
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property RestoreKind As CellUndoRestoreKind = CellUndoRestoreKind.ClearContents
        Public Property FormulaText As String = ""
        ''' <summary>
        ''' Object-typed because Excel's Value2 can be a number, string, boolean, error code or
        ''' empty.
        ''' </summary>
        Private _Value2 As Object
        Public Property Value2 As Object
            Get
                Return _Value2
            End Get
            Set(value As Object)
                _Value2 = value
            End Set
        End Property
        Public Property FormatSnapshot As CellFormatSnapshot
    End Class

    ''' <summary>
    ''' Each Has flag records whether the matching value was read, so restore can tell "not
    ''' captured" from a captured value of Nothing or empty.
    ''' </summary>
    Friend NotInheritable Class CellFormatSnapshot
        Public Property HasNumberFormatLocal As Boolean
        Public Property NumberFormatLocal As String = ""
        Public Property HasHorizontalAlignment As Boolean
        ''' <summary>
        ''' Formatting values are stored as Object so whatever COM returned can be written back
        ''' unchanged.
        ''' </summary>
        Private _HorizontalAlignment As Object
        Public Property HorizontalAlignment As Object
            Get
                Return _HorizontalAlignment
            End Get
            Set(value As Object)
                _HorizontalAlignment = value
            End Set
        End Property
        Public Property HasVerticalAlignment As Boolean
        Private _VerticalAlignment As Object
        Public Property VerticalAlignment As Object
            Get
                Return _VerticalAlignment
            End Get
            Set(value As Object)
                _VerticalAlignment = value
            End Set
        End Property
        Public Property HasWrapText As Boolean
        Private _WrapText As Object
        Public Property WrapText As Object
            Get
                Return _WrapText
            End Get
            Set(value As Object)
                _WrapText = value
            End Set
        End Property
        Public Property HasLocked As Boolean
        Private _Locked As Object
        Public Property Locked As Object
            Get
                Return _Locked
            End Get
            Set(value As Object)
                _Locked = value
            End Set
        End Property
        ''' <summary>
        ''' Both color states are created with the snapshot, so they are never Nothing, and their
        ''' flags start False.
        ''' </summary>
        Public Property FillColorState As UndoColorState = New UndoColorState()
        Public Property HasFontName As Boolean
        Public Property FontName As String = ""
        Public Property HasFontSize As Boolean
        Private _FontSize As Object
        Public Property FontSize As Object
            Get
                Return _FontSize
            End Get
            Set(value As Object)
                _FontSize = value
            End Set
        End Property
        Public Property HasFontBold As Boolean
        Private _FontBold As Object
        Public Property FontBold As Object
            Get
                Return _FontBold
            End Get
            Set(value As Object)
                _FontBold = value
            End Set
        End Property
        Public Property HasFontItalic As Boolean
        Private _FontItalic As Object
        Public Property FontItalic As Object
            Get
                Return _FontItalic
            End Get
            Set(value As Object)
                _FontItalic = value
            End Set
        End Property
        Public Property HasFontUnderline As Boolean
        Private _FontUnderline As Object
        Public Property FontUnderline As Object
            Get
                Return _FontUnderline
            End Get
            Set(value As Object)
                _FontUnderline = value
            End Set
        End Property
        Public Property FontColorState As UndoColorState = New UndoColorState()
    End Class

    ''' <summary>
    ''' ColorIndex and Color each have their own flag, so either, both or neither may have been
    ''' captured.
    ''' </summary>
    Friend NotInheritable Class UndoColorState
        Public Property HasColorIndex As Boolean
        Public Property ColorIndex As Integer
        Public Property HasColor As Boolean
        Public Property Color As Integer
    End Class

    ''' <summary>
    ''' CreatedAt starts at DateTime.MinValue until a capture sets it. ForceFullWorkbookRestore is
    ''' an independent switch alongside the per-cell records.
    ''' </summary>
    Friend NotInheritable Class WorkbookUndoSnapshot
        Public Property SnapshotId As String = ""
        Public Property FeatureName As String = ""
        Public Property ForceFullWorkbookRestore As Boolean
        Public Property CreatedAt As DateTime = DateTime.MinValue
        Public Property RootDirectory As String = ""
        ''' <summary>
        ''' All lists start empty rather than Nothing, so code can add to them or loop over them
        ''' without null checks.
        ''' </summary>
        Public Property Backups As List(Of WorkbookBackupItem) = New List(Of WorkbookBackupItem)()
        ''' <summary>
        ''' Live references to the workbooks recorded at capture, separate from the backup items.
        ''' </summary>
        Public Property InitialWorkbooks As List(Of Microsoft.Office.Interop.Excel.Workbook) = New List(Of Microsoft.Office.Interop.Excel.Workbook)()
        Public Property QuotaStructuralUndoRecords As List(Of QuotaStructuralUndoRecord) = New List(Of QuotaStructuralUndoRecord)()
    End Class

    ''' <summary>
    ''' One workbook's backup: the live workbook reference, its name and active sheet at capture, a
    ''' backup file path, and its worksheet records.
    ''' </summary>
    Friend NotInheritable Class WorkbookBackupItem
        Public Property SourceWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Public Property WorkbookName As String = ""
        Public Property ActiveSheetName As String = ""
        Public Property BackupFilePath As String = ""
        Public Property WorksheetUndoRecords As List(Of WorksheetUndoRecord) = New List(Of WorksheetUndoRecord)()
    End Class

    Partial Private NotInheritable Class SnapshotPreparationUiState
        ''' <summary>
        ''' Each Excel UI setting pairs with a Has flag saying whether it was read, alongside the
        ''' active workbook and sheet name.
        ''' </summary>
        Private _HasScreenUpdating As Boolean
        Private _ScreenUpdating As Boolean
        Private _HasEnableEvents As Boolean
        Private _EnableEvents As Boolean
        Private _HasDisplayAlerts As Boolean
        Private _DisplayAlerts As Boolean
        Private _ActiveWorkbook As Microsoft.Office.Interop.Excel.Workbook
        Private _ActiveSheetName As String
    End Class
End Class
