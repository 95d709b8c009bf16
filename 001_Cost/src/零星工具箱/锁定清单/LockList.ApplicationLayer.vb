' Keeps a shared, per-process dictionary from a "workbook|sheet" key to the set of locked column
' numbers, and uses Excel's own events to enforce it. ReadCurrentSheetSnapshot turns that state
' into column options for a picker. LockColumns replaces the active sheet's set and attaches the
' SheetChange and SheetActivate handlers. UnlockCurrentSheet removes the entry and detaches both
' handlers once no sheet in any workbook is locked. OnSheetChange undoes any edit that touches a
' locked column. UpdateRibbonButtonLabel switches the ribbon button between lock and unlock for
' the active sheet. Every public entry point refreshes the cached Application that the handlers
' depend on.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Namespace 零星工具箱.锁定清单

''' <summary>
''' 锁定清单：应用层
''' 
''' <b>锁定机制</b>
'''   ① 读：用户勾选的全部列（可选部分或全部列）
'''   ② 写：存入已锁定字典（每张表的锁列集合）
'''   ③ 用：工作表编辑事件中，若改动落在锁定列则撤销并提示解锁
'''
''' <b>跨工作薄 / 跨工作表识别</b>
'''   键 = 工作薄名称 + "|" + 工作表名称，避免两个工作薄同名 Sheet 冲突。
''' </summary>
Partial Public NotInheritable Class LockListUseCase

    ''' <summary>
    ''' Cached Application used by OnSheetChange for Intersect, Undo and EnableEvents. It is
    ''' refreshed by each public entry point and by UpdateRibbonButtonLabel, and the handler does
    ''' nothing while it is Nothing.
    ''' </summary>
    Private Shared _excelApp As Application

    ''' <summary>已锁定列：sheetKey(WB|Sheet) → HashSet(ColumnIndex)</summary>
    Private Shared ReadOnly _lockedSheets As New Dictionary(Of String, HashSet(Of Integer))

    ''' <summary>
    ''' These flags stop a second AddHandler call, which would make the handler run twice for every
    ''' edit.
    ''' </summary>
    Private Shared _isChangeHandlerAttached As Boolean
    Private Shared _isActivateHandlerAttached As Boolean

    ''' <summary>
    ''' Private constructor, because every member of the class is shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " 读取快照 "

    ''' <summary>读取当前工作表状态快照</summary>
    Public Shared Function ReadCurrentSheetSnapshot(app As Application) As LockListSheetSnapshot
        ' A null app, or an active sheet that is not a Worksheet (a chart sheet, for example),
        ' yields a snapshot with empty lists.
        Dim snapshot As New LockListSheetSnapshot()
        If app Is Nothing Then Return snapshot

        _excelApp = app

        Dim ws = TryCast(app.ActiveSheet, Worksheet)
        If ws Is Nothing Then Return snapshot

        ' 获取工作薄引用
        Dim wb As Workbook = Nothing
        ' If Parent fails, wb stays Nothing and GetLockedSheetNames returns an empty list.
        Try : wb = TryCast(ws.Parent, Workbook) : Catch : wb = Nothing : End Try

        ' 获取已锁定的表名列表
        snapshot.LockedSheetNames = GetLockedSheetNames(wb)

        ' 获取列选项
        Dim sheetKey = MakeSheetKey(ws)
        ' Nothing here means the sheet has never been locked or has been unlocked.
        Dim lockedCols = GetLockedColumns(sheetKey)
        Dim maxCol = GetLastColumn(ws)
        ' Offers at least one and at most fifty columns. If the last used column is 80, columns 1
        ' to 50 are listed. An empty sheet gives GetLastColumn = 1, so only column A is listed.
        For col As Integer = 1 To Math.Max(1, Math.Min(maxCol, 50))
            Dim header = GetHeaderText(ws, col)
            Dim letter = GetColumnLetter(col)
            Dim displayText = letter & "列"
            ' IsSelected mirrors IsLocked, so columns that are already locked come pre-checked.
            Dim wasLocked = lockedCols IsNot Nothing AndAlso lockedCols.Contains(col)

            snapshot.ColumnOptions.Add(New LockListColumnOption() With {
                .ColumnIndex = col,
                .ColumnLetter = letter,
                .HeaderText = header,
                .DisplayText = displayText,
                .IsLocked = wasLocked,
                .IsSelected = wasLocked
            })
        Next

        Return snapshot
    End Function

#End Region

#Region " 锁定列 "

    ''' <summary>锁定所选列，注册编辑事件，任何编辑自动撤销</summary>
    Public Shared Function LockColumns(app As Application, selectedColumns As IEnumerable(Of Integer)) As LockListExecutionResult
        Try
            If app Is Nothing Then
                Return LockListExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", LockListMessageKind.Error)
            End If

            Dim ws = TryCast(app.ActiveSheet, Worksheet)
            If ws Is Nothing Then
                Return LockListExecutionResult.Fail("请先激活一个工作表。", "锁定清单", LockListMessageKind.Information)
            End If

            ' 收集列索引
            Dim colSet As New HashSet(Of Integer)()
            If selectedColumns IsNot Nothing Then
                For Each idx As Integer In selectedColumns
                    ' Indices of zero or less are dropped and duplicates collapse, so {3, 3, 0, 5}
                    ' becomes {3, 5}.
                    If idx > 0 Then colSet.Add(idx)
                Next
            End If

            If colSet.Count = 0 Then
                Return LockListExecutionResult.Fail("请至少选择一列进行锁定。", "锁定清单", LockListMessageKind.Information)
            End If

            _excelApp = app

            ' 写明细：用 SheetKey（带工作薄名）存入已锁定字典
            Dim sheetKey = MakeSheetKey(ws)
            ' Replaces the whole set instead of merging into it, so a column left unchecked when
            ' locking again becomes editable.
            _lockedSheets(sheetKey) = New HashSet(Of Integer)(colSet)

            ' Handlers are attached only after the entry and _excelApp are set, so the first
            ' change event already sees this sheet's columns.
            EnsureEventHandlers(app)
            UpdateRibbonButtonLabel()

            Dim colLetters As New List(Of String)()
            For Each idx As Integer In colSet
                colLetters.Add(GetColumnLetter(idx))
            Next
            ' Letters sort as strings, so columns 2 and 27 are reported as "AA, B".
            colLetters.Sort()

            Return LockListExecutionResult.Success(
                $"已锁定 {colSet.Count} 列（{String.Join(", ", colLetters)}）。" & vbCrLf &
                "双击可查看 / 复制内容，任何编辑将被自动撤销。", "锁定清单")

        Catch ex As Exception
            Return LockListExecutionResult.Fail("锁定失败：" & ex.Message, "错误", LockListMessageKind.Error)
        End Try
    End Function

#End Region

#Region " 解锁当前工作表 "

    ''' <summary>解锁当前工作表所有锁定列</summary>
    Public Shared Function UnlockCurrentSheet(app As Application) As LockListExecutionResult
        Try
            If app Is Nothing Then
                Return LockListExecutionResult.Fail("无法获取 Excel 应用程序。", "错误", LockListMessageKind.Error)
            End If

            Dim ws = TryCast(app.ActiveSheet, Worksheet)
            If ws Is Nothing Then
                Return LockListExecutionResult.Fail("请先激活一个工作表。", "锁定清单", LockListMessageKind.Information)
            End If

            _excelApp = app

            Dim sheetKey = MakeSheetKey(ws)
            ' Removing a missing key does nothing, so unlocking a sheet that was never locked
            ' still reports success.
            _lockedSheets.Remove(sheetKey)

            ' 如果所有表都解锁了，摘除事件处理器
            If _lockedSheets.Count = 0 Then
                ' Handlers stay attached while any other sheet, in any open workbook, still has an
                ' entry.
                DetachEventHandlers(app)
            End If

            UpdateRibbonButtonLabel()

            Return LockListExecutionResult.Success("已解锁当前工作表，所有列均可编辑。", "锁定清单")

        Catch ex As Exception
            Return LockListExecutionResult.Fail("解锁失败：" & ex.Message, "错误", LockListMessageKind.Error)
        End Try
    End Function

#End Region

#Region " 公共工具方法 "

    ''' <summary>
    ''' Returns a copy, so callers cannot change the shared set. Nothing, not an empty set, signals
    ''' that the sheet has no entry.
    ''' </summary>
    Public Shared Function GetLockedColumns(sheetKey As String) As HashSet(Of Integer)
        Dim cols As HashSet(Of Integer) = Nothing
        If _lockedSheets.TryGetValue(sheetKey, cols) Then
            Return New HashSet(Of Integer)(cols)
        End If
        Return Nothing
    End Function

    ''' <summary>生成工作表唯一键：工作薄名|工作表名</summary>
    Public Shared Function MakeSheetKey(ws As Worksheet) As String
        ' An empty key for a null sheet. If the parent cannot be cast to a Workbook, the bare
        ' sheet name is used instead.
        If ws Is Nothing Then Return ""
        Try
            Return DirectCast(ws.Parent, Workbook).Name & "|" & ws.Name
        Catch
            Return ws.Name
        End Try
    End Function

    ''' <summary>更新 Ribbon 按钮标签</summary>
    Public Shared Sub UpdateRibbonButtonLabel()
        Try
            ' Any failure in this method, such as the ribbon not being created yet, is swallowed
            ' and the button is left as it was.
            Dim btn = Globals.Ribbons.Ribbon1.btnLockList
            If btn Is Nothing Then Return

            Dim excelApp = _excelApp
            If excelApp Is Nothing Then
                ' When nothing has been cached yet, the add-in's own Application is used and then
                ' cached.
                Try : excelApp = Globals.ThisAddIn.Application : Catch : excelApp = Nothing : End Try
            End If
            If excelApp IsNot Nothing Then _excelApp = excelApp

            Dim isLocked = False
            If excelApp IsNot Nothing Then
                Try
                    Dim ws = TryCast(excelApp.ActiveSheet, Worksheet)
                    If ws IsNot Nothing Then
                        Dim key = MakeSheetKey(ws)
                        Dim cols As HashSet(Of Integer) = Nothing
                        ' The sheet counts as locked only if its set is non-empty.
                        If _lockedSheets.TryGetValue(key, cols) AndAlso cols IsNot Nothing AndAlso cols.Count > 0 Then
                            isLocked = True
                        End If
                    End If
                Catch
                End Try
            End If

            ' 更新Ribbon按钮标签
            btn.Label = If(isLocked, "解锁清单", "锁定清单")

            ' 更新 Ribbon 按钮图片
            Try
                ' A failed image load leaves the label update in place.
                Dim imgName = If(isLocked, "lock_list.png", "unlock_list.png")
                Dim img = Globals.Ribbons.Ribbon1.LoadRibbonImageAsDrawingImage(imgName)
                If img IsNot Nothing Then btn.Image = img
            Catch
            End Try

        Catch
        End Try
    End Sub

#End Region

#Region " 事件处理器 "

    Private Shared Sub OnSheetChange(sh As Object, target As Range)
        Try
            ' _excelApp is required below for Intersect and Undo.
            If _excelApp Is Nothing OrElse target Is Nothing Then Return

            Dim ws = TryCast(sh, Worksheet)
            If ws Is Nothing Then Return

            Dim sheetKey = MakeSheetKey(ws)
            Dim cols As HashSet(Of Integer) = Nothing
            If Not _lockedSheets.TryGetValue(sheetKey, cols) OrElse cols Is Nothing OrElse cols.Count = 0 Then Return

            ' Holds the top-left cell where the edit meets the first matching locked column in set
            ' iteration order. It is not necessarily the lowest column number.
            Dim lastLockedCol As Range = Nothing
            For Each colIdx As Integer In cols
                Try
                    ' An error on one column is skipped and the remaining columns are still
                    ' checked.
                    Dim colRange As Range = DirectCast(ws.Columns(colIdx), Range)
                    Dim inter = _excelApp.Intersect(target, colRange)
                    If inter IsNot Nothing Then
                        lastLockedCol = DirectCast(inter.Cells(1, 1), Range)
                        Exit For
                    End If
                Catch
                End Try
            Next

            If lastLockedCol Is Nothing Then Return

            ' The value after the edit is captured before undoing, so it can be compared
            ' afterwards.
            Dim originalValue As Object = Nothing
            Try : originalValue = lastLockedCol.Value2 : Catch : originalValue = Nothing : End Try

            ' Events are off so that the Undo does not raise SheetChange again and re-enter this
            ' handler.
            _excelApp.EnableEvents = False
            ' Undo reverts the user's whole last action, including any cells outside the locked
            ' columns changed in the same step.
            Try : _excelApp.Undo() : Catch : End Try

            Dim undoValue As Object = Nothing
            Try : undoValue = lastLockedCol.Value2 : Catch : undoValue = Nothing : End Try
            _excelApp.EnableEvents = True

            Dim origText = If(originalValue IsNot Nothing, originalValue.ToString(), "")
            Dim undoText = If(undoValue IsNot Nothing, undoValue.ToString(), "")
            ' Compared as text. If undo left the probed cell unchanged (for example, 5 typed over
            ' 5 gives "5" and "5"), no prompt is shown.
            If origText.Equals(undoText) Then Return

            If MessageBox.Show(
                "该列已锁定，不允许编辑。" & vbCrLf &
                "如需修改，请先解锁清单。" & vbCrLf & vbCrLf &
                "是否立即打开「锁定清单」？",
                "锁定清单",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Information) = DialogResult.Yes Then
                LockListModule.Execute()
            End If

        Catch
        Finally
            ' Finally turns events back on even after an exception, because EnableEvents applies
            ' to the whole Excel application.
            If _excelApp IsNot Nothing Then
                Try : _excelApp.EnableEvents = True : Catch : End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the ribbon button in step with whichever sheet becomes active.
    ''' </summary>
    Private Shared Sub OnSheetActivate(sh As Object)
        UpdateRibbonButtonLabel()
    End Sub

    ''' <summary>挂接工作表编辑 / 激活事件（已挂接则跳过）</summary>
    Private Shared Sub EnsureEventHandlers(app As Application)
        If app Is Nothing Then Return
        If Not _isChangeHandlerAttached Then
            AddHandler app.SheetChange, AddressOf OnSheetChange
            _isChangeHandlerAttached = True
        End If
        If Not _isActivateHandlerAttached Then
            AddHandler app.SheetActivate, AddressOf OnSheetActivate
            _isActivateHandlerAttached = True
        End If
    End Sub

    ''' <summary>摘除工作表编辑 / 激活事件</summary>
    Private Shared Sub DetachEventHandlers(app As Application)
        If app Is Nothing Then Return
        If _isChangeHandlerAttached Then
            ' RemoveHandler with the same method address removes the delegate that
            ' EnsureEventHandlers added.
            RemoveHandler app.SheetChange, AddressOf OnSheetChange
            _isChangeHandlerAttached = False
        End If
        If _isActivateHandlerAttached Then
            RemoveHandler app.SheetActivate, AddressOf OnSheetActivate
            _isActivateHandlerAttached = False
        End If
    End Sub

#End Region

#Region " 辅助 "

    Private Shared Function GetLastColumn(ws As Worksheet) As Integer
        ' Searching "*" backward by columns from A1 wraps around to the last non-empty column.
        ' Looking in formulas means cells with formulas count too. On an empty sheet Find returns
        ' Nothing and the result stays 1.
        If ws Is Nothing Then Return 1
        Dim maxCol As Integer = 1
        Try
            Dim found As Range = ws.Cells.Find("*", ws.Cells(1, 1),
                    XlFindLookIn.xlFormulas, XlLookAt.xlPart, XlSearchOrder.xlByColumns, XlSearchDirection.xlPrevious)
            If found IsNot Nothing Then maxCol = found.Column
        Catch
            maxCol = 1
        End Try
        Return Math.Max(1, maxCol)
    End Function

    Private Shared Function GetHeaderText(ws As Worksheet, columnIndex As Integer) As String
        If ws Is Nothing OrElse columnIndex <= 0 Then Return ""
        Try
            ' The header comes from row 1, trimmed. An empty cell or a read error gives "".
            Dim val = ws.Cells(1, columnIndex).Value2
            If val IsNot Nothing Then Return val.ToString().Trim()
        Catch
        End Try
        Return ""
    End Function

    Private Shared Function GetLockedSheetNames(workbook As Workbook) As List(Of String)
        Dim result As New List(Of String)()
        If workbook Is Nothing Then Return result
        Try
            For Each item As Object In workbook.Worksheets
                Dim ws = TryCast(item, Worksheet)
                If ws IsNot Nothing Then
                    Dim cols As HashSet(Of Integer) = Nothing
                    ' Checks only this workbook's sheets and returns plain sheet names, without
                    ' the workbook prefix.
                    If _lockedSheets.TryGetValue(MakeSheetKey(ws), cols) AndAlso cols IsNot Nothing AndAlso cols.Count > 0 Then
                        result.Add(ws.Name)
                    End If
                End If
            Next
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts using bijective base 26. For 28, n becomes 27, 27 mod 26 = 1 gives "B", then n = 1,
    ''' then n = 0 gives "A", so the result is "AB". Zero or a negative number returns "".
    ''' </summary>
    Private Shared Function GetColumnLetter(columnIndex As Integer) As String
        Dim result As String = ""
        Dim n = columnIndex
        While n > 0
            n -= 1
            result = Chr(65 + n Mod 26) & result
            n \= 26
        End While
        Return result
    End Function

#End Region

End Class


#Region " DTO 数据传输对象 "

Public Class LockListSheetSnapshot
    ''' <summary>
    ''' Both lists start non-null, so callers can add to them directly.
    ''' </summary>
    Public Property LockedSheetNames As New List(Of String)()
    Public Property ColumnOptions As New List(Of LockListColumnOption)()
End Class

Public Class LockListColumnOption
    Public Property ColumnIndex As Integer
    Public Property ColumnLetter As String = ""
    Public Property HeaderText As String = ""
    Public Property DisplayText As String = ""
    Public Property IsLocked As Boolean
    Public Property IsSelected As Boolean

    ''' <summary>
    ''' Clone turns any Nothing string into "".
    ''' </summary>
    Public Function Clone() As LockListColumnOption
        Return New LockListColumnOption() With {
            .ColumnIndex = Me.ColumnIndex,
            .ColumnLetter = If(Me.ColumnLetter, ""),
            .HeaderText = If(Me.HeaderText, ""),
            .DisplayText = If(Me.DisplayText, ""),
            .IsLocked = Me.IsLocked,
            .IsSelected = Me.IsSelected
        }
    End Function
End Class

Public Class LockListExecutionResult
    Public Property IsSuccess As Boolean
    Public Property Message As String = ""
    Public Property Caption As String = ""
    Public Property MessageKind As LockListMessageKind = LockListMessageKind.None

    ''' <summary>
    ''' A message that is only whitespace counts as no message.
    ''' </summary>
    Public ReadOnly Property HasMessage As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Me.Message)
        End Get
    End Property

    ''' <summary>
    ''' MessageKind is Information only when the message is not blank. Otherwise it is None.
    ''' </summary>
    Public Shared Function Success(Optional message As String = "", Optional caption As String = "") As LockListExecutionResult
        Return New LockListExecutionResult() With {
            .IsSuccess = True,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = If(String.IsNullOrWhiteSpace(message), LockListMessageKind.None, LockListMessageKind.Information)
        }
    End Function

    ''' <summary>
    ''' Unlike Success, Fail keeps the kind the caller passes in.
    ''' </summary>
    Public Shared Function Fail(message As String, caption As String, kind As LockListMessageKind) As LockListExecutionResult
        Return New LockListExecutionResult() With {
            .IsSuccess = False,
            .Message = If(message, ""),
            .Caption = If(caption, ""),
            .MessageKind = kind
        }
    End Function
End Class

#End Region

End Namespace
