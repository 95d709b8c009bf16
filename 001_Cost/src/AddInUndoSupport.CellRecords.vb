' Captures single worksheet cells into undo records, compares cells between a target sheet and a
' backup sheet, and writes captured formatting back onto cells. A record holds a formula, a plain
' value or a clear instruction, plus optional formatting. Each Excel property read or write sits
' in its own Try, and Has* flags mark which values were actually captured. Comparison and restore
' both respect those flags, so an uncaptured property is never compared against a captured one and
' is never overwritten. The rest manages a bounded undo history guarded by SyncRoot: pushing trims
' the oldest entries, and cleanup runs outside the lock. Event and hotkey watchers are attached on
' push and detached once the list is empty.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class AddInUndoSupport

    ''' <summary>
    ''' Builds a record that knows how to restore one cell: a formula cell by its formula text, a
    ''' blank cell by clearing, anything else by its Value2. A null sheet or an unreachable cell
    ''' yields a record with only Row and Column set and RestoreKind left at its default.
    ''' </summary>
    Private Shared Function CreateCellUndoRecord(sourceSheet As Excel.Worksheet, row As Integer, column As Integer, captureMode As LightweightUndoCaptureMode) As CellUndoRecord
        Dim record As New CellUndoRecord() With {
            .Row = row,
            .Column = column
        }

        If sourceSheet Is Nothing Then
            Return record
        End If

        Dim sourceCell As Excel.Range = GetWorksheetCell(sourceSheet, row, column)
        If sourceCell Is Nothing Then
            Return record
        End If

        ' Formatting is captured only in ValuesAndFormats mode; otherwise FormatSnapshot stays
        ' unset, and ApplyCellFormatSnapshot returns immediately for a null snapshot.
        If captureMode = LightweightUndoCaptureMode.ValuesAndFormats Then
            record.FormatSnapshot = CaptureCellFormatSnapshot(sourceCell)
        End If

        Dim sourceHasFormula As Boolean = False
        ' If HasFormula cannot be read or converted, the cell is handled as a value cell.
        Try
            sourceHasFormula = CBool(sourceCell.HasFormula)
        Catch
            sourceHasFormula = False
        End Try

        ' The formula check comes first so a formula cell is restored by its formula, not by its
        ' computed Value2, which would turn it into a constant.
        If sourceHasFormula Then
            record.RestoreKind = CellUndoRestoreKind.Formula
            Try
                record.FormulaText = Convert.ToString(sourceCell.Formula)
            Catch
                ' A failed Formula read still leaves RestoreKind as Formula, with empty text.
                record.FormulaText = ""
            End Try
            Return record
        End If

        Dim sourceValue As Object = Nothing
        Try
            sourceValue = sourceCell.Value2
        Catch
            sourceValue = Nothing
        End Try

        ' A failed Value2 read leaves Nothing, which goes through the same blank test as a real
        ' value.
        If IsBlankCellValue(sourceValue) Then
            record.RestoreKind = CellUndoRestoreKind.ClearContents
        Else
            record.RestoreKind = CellUndoRestoreKind.Value
            record.Value2 = sourceValue
        End If

        Return record
    End Function

    ''' <summary>
    ''' Contents are compared first using the values the caller already read, so the two full format
    ''' captures only run when the contents match.
    ''' </summary>
    Private Shared Function AreWorksheetCellsEquivalent(targetSheet As Excel.Worksheet, backupSheet As Excel.Worksheet, row As Integer, column As Integer, targetFormula As Object, backupFormula As Object) As Boolean
        If Not AreCellContentsEqual(targetFormula, backupFormula) Then
            Return False
        End If

        Dim targetCell As Excel.Range = GetWorksheetCell(targetSheet, row, column)
        Dim backupCell As Excel.Range = GetWorksheetCell(backupSheet, row, column)
        ' A cell that cannot be fetched gives an empty snapshot with every flag false. Two
        ' unreachable cells therefore compare equal, while an unreachable cell and a readable one
        ' differ at the first property the readable one captured.
        Return AreCellFormatsEqual(targetCell, backupCell)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null sheet, a row or column below 1, or any COM failure, so callers
    ''' need only a null check.
    ''' </summary>
    Private Shared Function GetWorksheetCell(sheet As Excel.Worksheet, row As Integer, column As Integer) As Excel.Range
        If sheet Is Nothing OrElse row <= 0 OrElse column <= 0 Then
            Return Nothing
        End If

        Try
            Return TryCast(CType(sheet, Excel._Worksheet).Cells(row, column), Excel.Range)
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function AreCellFormatsEqual(leftCell As Excel.Range, rightCell As Excel.Range) As Boolean
        Return AreCellFormatSnapshotsEqual(CaptureCellFormatSnapshot(leftCell), CaptureCellFormatSnapshot(rightCell))
    End Function

    ''' <summary>
    ''' A failed read only leaves that property's Has flag false instead of discarding the whole
    ''' snapshot. If Interior or Font cannot be obtained, all fields that depend on it stay unset,
    ''' including its color state.
    ''' </summary>
    Private Shared Function CaptureCellFormatSnapshot(cell As Excel.Range) As CellFormatSnapshot
        Dim snapshot As New CellFormatSnapshot()
        If cell Is Nothing Then
            Return snapshot
        End If

        Try
            snapshot.NumberFormatLocal = Convert.ToString(cell.NumberFormatLocal)
            snapshot.HasNumberFormatLocal = True
        Catch
        End Try

        Try
            snapshot.HorizontalAlignment = cell.HorizontalAlignment
            snapshot.HasHorizontalAlignment = True
        Catch
        End Try

        Try
            snapshot.VerticalAlignment = cell.VerticalAlignment
            snapshot.HasVerticalAlignment = True
        Catch
        End Try

        Try
            snapshot.WrapText = cell.WrapText
            snapshot.HasWrapText = True
        Catch
        End Try

        Try
            snapshot.Locked = cell.Locked
            snapshot.HasLocked = True
        Catch
        End Try

        Dim interior As Excel.Interior = Nothing
        Try
            interior = cell.Interior
        Catch
            interior = Nothing
        End Try
        If interior IsNot Nothing Then
            snapshot.FillColorState = CaptureInteriorColorState(interior)
        End If

        Dim cellFont As Excel.Font = Nothing
        Try
            cellFont = cell.Font
        Catch
            cellFont = Nothing
        End Try
        If cellFont IsNot Nothing Then
            snapshot.FontColorState = CaptureFontColorState(cellFont)
            Try
                snapshot.FontName = Convert.ToString(cellFont.Name)
                snapshot.HasFontName = True
            Catch
            End Try
            Try
                snapshot.FontSize = cellFont.Size
                snapshot.HasFontSize = True
            Catch
            End Try
            Try
                snapshot.FontBold = cellFont.Bold
                snapshot.HasFontBold = True
            Catch
            End Try
            Try
                snapshot.FontItalic = cellFont.Italic
                snapshot.HasFontItalic = True
            Catch
            End Try
            Try
                snapshot.FontUnderline = cellFont.Underline
                snapshot.HasFontUnderline = True
            Catch
            End Try
        End If

        Return snapshot
    End Function

    ''' <summary>
    ''' Reads ColorIndex and Color separately. A Nothing result or a failed Convert.ToInt32 leaves
    ''' the matching flag false, so a mixed or unreadable value is treated as not captured rather
    ''' than as zero.
    ''' </summary>
    Private Shared Function CaptureInteriorColorState(interior As Excel.Interior) As UndoColorState
        Dim state As New UndoColorState()
        If interior Is Nothing Then
            Return state
        End If

        Try
            Dim rawIndex As Object = interior.ColorIndex
            If rawIndex IsNot Nothing Then
                state.ColorIndex = Convert.ToInt32(rawIndex)
                state.HasColorIndex = True
            End If
        Catch
        End Try

        Try
            Dim rawColor As Object = interior.Color
            If rawColor IsNot Nothing Then
                state.Color = Convert.ToInt32(rawColor)
                state.HasColor = True
            End If
        Catch
        End Try

        Return state
    End Function

    ''' <summary>
    ''' Same capture rules as the interior color, applied to the font color.
    ''' </summary>
    Private Shared Function CaptureFontColorState(font As Excel.Font) As UndoColorState
        Dim state As New UndoColorState()
        If font Is Nothing Then
            Return state
        End If

        Try
            Dim rawIndex As Object = font.ColorIndex
            If rawIndex IsNot Nothing Then
                state.ColorIndex = Convert.ToInt32(rawIndex)
                state.HasColorIndex = True
            End If
        Catch
        End Try

        Try
            Dim rawColor As Object = font.Color
            If rawColor IsNot Nothing Then
                state.Color = Convert.ToInt32(rawColor)
                state.HasColor = True
            End If
        Catch
        End Try

        Return state
    End Function

    ''' <summary>
    ''' Two null snapshots are equal, and a null snapshot never equals a non-null one. Otherwise
    ''' properties are checked in a fixed order, and the method returns at the first difference.
    ''' </summary>
    Private Shared Function AreCellFormatSnapshotsEqual(left As CellFormatSnapshot, right As CellFormatSnapshot) As Boolean
        If left Is Nothing AndAlso right Is Nothing Then
            Return True
        End If
        If left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        If Not AreOptionalUndoValuesEqual(left.HasNumberFormatLocal, left.NumberFormatLocal, right.HasNumberFormatLocal, right.NumberFormatLocal) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasHorizontalAlignment, left.HorizontalAlignment, right.HasHorizontalAlignment, right.HorizontalAlignment) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasVerticalAlignment, left.VerticalAlignment, right.HasVerticalAlignment, right.VerticalAlignment) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasWrapText, left.WrapText, right.HasWrapText, right.WrapText) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasLocked, left.Locked, right.HasLocked, right.Locked) Then Return False
        If Not AreUndoColorStatesEqual(left.FillColorState, right.FillColorState) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasFontName, left.FontName, right.HasFontName, right.FontName) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasFontSize, left.FontSize, right.HasFontSize, right.FontSize) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasFontBold, left.FontBold, right.HasFontBold, right.FontBold) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasFontItalic, left.FontItalic, right.HasFontItalic, right.FontItalic) Then Return False
        If Not AreOptionalUndoValuesEqual(left.HasFontUnderline, left.FontUnderline, right.HasFontUnderline, right.FontUnderline) Then Return False
        If Not AreUndoColorStatesEqual(left.FontColorState, right.FontColorState) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Two missing values count as equal, and a captured value never equals a missing one. For
    ''' example, left WrapText captured as True and right WrapText unreadable gives False. Only when
    ''' both sides are captured does AreCellContentsEqual decide.
    ''' </summary>
    Private Shared Function AreOptionalUndoValuesEqual(leftHasValue As Boolean, leftValue As Object, rightHasValue As Boolean, rightValue As Object) As Boolean
        If leftHasValue <> rightHasValue Then
            Return False
        End If
        If Not leftHasValue Then
            Return True
        End If
        Return AreCellContentsEqual(leftValue, rightValue)
    End Function

    ''' <summary>
    ''' A missing state is replaced by an empty one, so Nothing compares equal to a state with no
    ''' flags set.
    ''' </summary>
    Private Shared Function AreUndoColorStatesEqual(left As UndoColorState, right As UndoColorState) As Boolean
        If left Is Nothing AndAlso right Is Nothing Then
            Return True
        End If
        If left Is Nothing Then
            left = New UndoColorState()
        End If
        If right Is Nothing Then
            right = New UndoColorState()
        End If

        If left.HasColorIndex <> right.HasColorIndex Then
            Return False
        End If
        ' ColorIndex flags and values must match before RGB is considered.
        If left.HasColorIndex AndAlso left.ColorIndex <> right.ColorIndex Then
            Return False
        End If

        ' When both sides share the automatic or none index, the RGB Color is ignored. For
        ' example, two fills with xlColorIndexNone but different reported Color values compare
        ' equal.
        If left.HasColorIndex AndAlso (left.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic OrElse left.ColorIndex = Excel.XlColorIndex.xlColorIndexNone) Then
            Return True
        End If

        ' For a palette index, or when no index was captured, the RGB Color must also match when
        ' present.
        If left.HasColor <> right.HasColor Then
            Return False
        End If
        If left.HasColor Then
            Return left.Color = right.Color
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes back only flagged properties, so anything that failed to capture keeps its current
    ''' value on the target cell. Each write has its own Try, so a rejected write does not stop the
    ''' later ones.
    ''' </summary>
    Private Shared Sub ApplyCellFormatSnapshot(targetCell As Excel.Range, formatSnapshot As CellFormatSnapshot)
        If targetCell Is Nothing OrElse formatSnapshot Is Nothing Then
            Return
        End If

        Try
            If formatSnapshot.HasNumberFormatLocal Then
                targetCell.NumberFormatLocal = formatSnapshot.NumberFormatLocal
            End If
        Catch
        End Try

        Try
            If formatSnapshot.HasHorizontalAlignment Then
                targetCell.HorizontalAlignment = formatSnapshot.HorizontalAlignment
            End If
        Catch
        End Try

        Try
            If formatSnapshot.HasVerticalAlignment Then
                targetCell.VerticalAlignment = formatSnapshot.VerticalAlignment
            End If
        Catch
        End Try

        Try
            If formatSnapshot.HasWrapText Then
                targetCell.WrapText = formatSnapshot.WrapText
            End If
        Catch
        End Try

        Try
            If formatSnapshot.HasLocked Then
                targetCell.Locked = formatSnapshot.Locked
            End If
        Catch
        End Try

        Dim interior As Excel.Interior = Nothing
        Try
            interior = targetCell.Interior
        Catch
            interior = Nothing
        End Try
        ' Called even when Interior could not be read, because ApplyInteriorColorState itself
        ' returns on Nothing.
        ApplyInteriorColorState(interior, formatSnapshot.FillColorState)

        Dim cellFont As Excel.Font = Nothing
        Try
            cellFont = targetCell.Font
        Catch
            cellFont = Nothing
        End Try
        If cellFont IsNot Nothing Then
            Try
                If formatSnapshot.HasFontName Then
                    cellFont.Name = formatSnapshot.FontName
                End If
            Catch
            End Try
            Try
                If formatSnapshot.HasFontSize Then
                    cellFont.Size = formatSnapshot.FontSize
                End If
            Catch
            End Try
            Try
                If formatSnapshot.HasFontBold Then
                    cellFont.Bold = formatSnapshot.FontBold
                End If
            Catch
            End Try
            Try
                If formatSnapshot.HasFontItalic Then
                    cellFont.Italic = formatSnapshot.FontItalic
                End If
            Catch
            End Try
            Try
                If formatSnapshot.HasFontUnderline Then
                    cellFont.Underline = formatSnapshot.FontUnderline
                End If
            Catch
            End Try
            ApplyFontColorState(cellFont, formatSnapshot.FontColorState)
        End If
    End Sub

    ''' <summary>
    ''' The automatic and none fill states are restored through ColorIndex, since setting an RGB
    ''' Color would give a solid fill instead. Any other state prefers the exact RGB Color and falls
    ''' back to the palette index. If the chosen write throws, Color alone is tried once more.
    ''' </summary>
    Private Shared Sub ApplyInteriorColorState(interior As Excel.Interior, colorState As UndoColorState)
        If interior Is Nothing OrElse colorState Is Nothing Then
            Return
        End If

        Try
            If colorState.HasColorIndex AndAlso (colorState.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic OrElse colorState.ColorIndex = Excel.XlColorIndex.xlColorIndexNone) Then
                interior.ColorIndex = colorState.ColorIndex
            ElseIf colorState.HasColor Then
                interior.Color = colorState.Color
            ElseIf colorState.HasColorIndex Then
                interior.ColorIndex = colorState.ColorIndex
            End If
        Catch
            Try
                If colorState.HasColor Then
                    interior.Color = colorState.Color
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the fill, only the automatic index is restored by index here. A font with
    ''' xlColorIndexNone takes the Color branch when an RGB value was captured.
    ''' </summary>
    Private Shared Sub ApplyFontColorState(font As Excel.Font, colorState As UndoColorState)
        If font Is Nothing OrElse colorState Is Nothing Then
            Return
        End If

        Try
            If colorState.HasColorIndex AndAlso colorState.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic Then
                font.ColorIndex = colorState.ColorIndex
            ElseIf colorState.HasColor Then
                font.Color = colorState.Color
            ElseIf colorState.HasColorIndex Then
                font.ColorIndex = colorState.ColorIndex
            End If
        Catch
            Try
                If colorState.HasColor Then
                    font.Color = colorState.Color
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Newest snapshots go at the end, and the oldest at index 0 are dropped while the count
    ''' exceeds MaxUndoHistoryCount. With a limit of 10 and 10 held, a push makes 11, and one pass
    ''' removes index 0, leaving 10.
    ''' </summary>
    Private Shared Sub PushUndoSnapshot(snapshot As WorkbookUndoSnapshot)
        If snapshot Is Nothing Then
            Return
        End If

        Dim removedSnapshots As New List(Of WorkbookUndoSnapshot)()
        SyncLock SyncRoot
            _undoSnapshots.Add(snapshot)
            Do While _undoSnapshots.Count > MaxUndoHistoryCount
                removedSnapshots.Add(_undoSnapshots(0))
                _undoSnapshots.RemoveAt(0)
            Loop
        End SyncLock

        ' Logging, watcher setup and cleanup of trimmed snapshots run after SyncRoot is released,
        ' so that COM work and handler setup do not hold the lock.
        LogUndoLine("push undo snapshot for [" & snapshot.FeatureName & "], total=" & GetUndoSnapshotCount().ToString() & ".")
        EnsureExcelEventHandlers()
        EnsureUndoHotkeyHandlers()
        For Each removedSnapshot As WorkbookUndoSnapshot In removedSnapshots
            CleanupSnapshot(removedSnapshot)
        Next
        NotifyUndoStateChanged()
    End Sub

    ''' <summary>
    ''' The newest snapshot is the last list element; returns Nothing when the history is empty.
    ''' </summary>
    Private Shared Function GetUndoSnapshot() As WorkbookUndoSnapshot
        SyncLock SyncRoot
            If _undoSnapshots.Count = 0 Then
                Return Nothing
            End If
            Return _undoSnapshots(_undoSnapshots.Count - 1)
        End SyncLock
    End Function

    Private Shared Function GetUndoSnapshotCount() As Integer
        SyncLock SyncRoot
            Return _undoSnapshots.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Reading and removing happen under two separate locks, so RemoveUndoSnapshot searches for the
    ''' snapshot rather than assuming it is still last.
    ''' </summary>
    Private Shared Sub RemoveLatestUndoSnapshot()
        RemoveUndoSnapshot(GetUndoSnapshot())
    End Sub

    Private Shared Sub RemoveUndoSnapshot(snapshot As WorkbookUndoSnapshot)
        If snapshot Is Nothing Then
            Return
        End If

        Dim removedSnapshot As WorkbookUndoSnapshot = Nothing
        SyncLock SyncRoot
            ' Searches from the newest entry backward and removes only the first match found by
            ' IsSameUndoSnapshot.
            For index As Integer = _undoSnapshots.Count - 1 To 0 Step -1
                If IsSameUndoSnapshot(_undoSnapshots(index), snapshot) Then
                    removedSnapshot = _undoSnapshots(index)
                    _undoSnapshots.RemoveAt(index)
                    Exit For
                End If
            Next
        End SyncLock

        ' Cleanup, watcher shutdown and notification happen only when something was actually
        ' removed, and outside the lock.
        If removedSnapshot IsNot Nothing Then
            LogUndoLine("remove latest undo snapshot, remaining=" & GetUndoSnapshotCount().ToString() & ".")
            CleanupSnapshot(removedSnapshot)
            DisableUndoWatchersIfNoSnapshots()
            NotifyUndoStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Returns early when the history is already empty, skipping the log, the watcher check and the
    ''' notification. Otherwise the list is copied and cleared under the lock, and the copy is
    ''' cleaned up afterward.
    ''' </summary>
    Private Shared Sub ClearUndoSnapshots()
        Dim removedSnapshots As List(Of WorkbookUndoSnapshot) = Nothing
        SyncLock SyncRoot
            If _undoSnapshots.Count = 0 Then
                Return
            End If
            removedSnapshots = New List(Of WorkbookUndoSnapshot)(_undoSnapshots)
            _undoSnapshots.Clear()
        End SyncLock

        LogUndoLine("clear undo snapshots, removed=" & removedSnapshots.Count.ToString() & ".")
        For Each removedSnapshot As WorkbookUndoSnapshot In removedSnapshots
            CleanupSnapshot(removedSnapshot)
        Next
        DisableUndoWatchersIfNoSnapshots()
        NotifyUndoStateChanged()
    End Sub

    ''' <summary>
    ''' Watchers are detached only when no snapshots remain, mirroring the attachment done on every
    ''' push.
    ''' </summary>
    Private Shared Sub DisableUndoWatchersIfNoSnapshots()
        If GetUndoSnapshotCount() > 0 Then
            Return
        End If

        RemoveExcelEventHandlers()
        RemoveUndoHotkeyHandlers()
    End Sub

    ''' <summary>
    ''' Exceptions from subscribers are swallowed, so a failing listener cannot interrupt undo
    ''' bookkeeping. The sender is Nothing because the class raises the event from shared members.
    ''' </summary>
    Private Shared Sub NotifyUndoStateChanged()
        Try
            RaiseEvent UndoStateChanged(Nothing, EventArgs.Empty)
        Catch
        End Try
    End Sub

End Class
