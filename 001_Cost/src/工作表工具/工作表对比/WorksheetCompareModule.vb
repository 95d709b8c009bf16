' Runs a worksheet comparison from the Excel add-in. Execute shows one modeless dialog, and its
' confirm event reaches HandleCompareConfirm, which copies the dialog's choices into a
' CompareOptions and sends the work to a single or batch, content or price comparison inside
' AddInExecutionGuard.RunWithoutUndo. ApplyCompare, the single content path, works in a fixed
' order: it resolves both sheets, optionally deletes empty columns and unmerges rows, and reads
' each data range into an array. It then optionally switches to a smart-structure logical view,
' validates headers, aligns columns and then rows, and writes a side-by-side report and/or
' in-place highlights with Excel's screen updating, events, calculation and alerts suspended.
' Shared fields hold the dialog singleton, the results task pane and its control, a sheet-name
' lookup of results, and the last result workbook and sheet. Each early exit and the error handler
' close the progress dialog and the workbooks collected for closing.
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Drawing
Imports LtrChar = Microsoft.Office.Interop.Excel.XlReferenceStyle
Imports Excel_ = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Excel
Imports System.Collections.Generic
Imports System.Linq
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

    ' ──────────────────────────────────────────────
    '  单例对话框引用（模块级）
    ' ──────────────────────────────────────────────
    Private Shared _currentDialog As WorksheetCompareWinFormsDialog
    ''' <summary>
    ''' The pane, its control and the result lookup are checked together in
    ''' EnsureCompareTaskPaneVisible; if any of them is Nothing, the pane is left as it is.
    ''' </summary>
    Private Shared _compareTaskPane As Microsoft.Office.Tools.CustomTaskPane
    Private Shared _compareTaskPaneControl As CompareTaskPaneControl
    ''' <summary>
    ''' Keyed by worksheet name. EnsureCompareTaskPaneVisible first looks up the active sheet's name
    ''' here and otherwise falls back to the first value the dictionary enumerates.
    ''' </summary>
    Private Shared _compareResultLookup As Dictionary(Of String, CompareResultData)
    Private Shared _sheetActivateApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' ApplyCompare resets both of these to Nothing at the start of each run, so a result from an
    ''' earlier comparison is not carried into the next one.
    ''' </summary>
    Private Shared _lastCompareResultWorkbook As Microsoft.Office.Interop.Excel.Workbook
    Private Shared _lastCompareResultWorksheet As Microsoft.Office.Interop.Excel.Worksheet

    Private Const PriceCompareOldPriceHeader As String = "旧表价格"
    Private Const PriceCompareDeltaHeader As String = "差额"
    Private Const PriceCompareUnmatchedText As String = "未匹配"

#Region "外观常量"

    ''' <summary>新增行 - 绿色</summary>
    Private Shared ReadOnly ColorAddedRow As System.Drawing.Color =
        System.Drawing.Color.FromArgb(226, 239, 218)   ' #E2EFDA

    ''' <summary>删除行 - 浅红色</summary>
    Private Shared ReadOnly ColorDeletedRow As System.Drawing.Color =
        System.Drawing.Color.FromArgb(255, 224, 224)   ' #FFE0E0

    ''' <summary>内容修改单元格 - 浅黄色高亮</summary>
    Private Shared ReadOnly ColorModified As System.Drawing.Color =
        System.Drawing.Color.FromArgb(255, 249, 196)   ' #FFF9C4

    ''' <summary>移动行 - 浅紫色</summary>
    Private Shared ReadOnly ColorMovedRow As System.Drawing.Color =
        System.Drawing.Color.FromArgb(232, 224, 245)   ' #E8E0F5

    ''' <summary>新增列 - 浅蓝色</summary>
    Private Shared ReadOnly ColorAddedCol As System.Drawing.Color =
        System.Drawing.Color.FromArgb(221, 235, 247)   ' #DDEBF7

    ''' <summary>删除列</summary>
    Private Shared ReadOnly ColorDeletedCol As System.Drawing.Color =
        System.Drawing.Color.FromArgb(252, 229, 216)   ' #FCE5D8

    ''' <summary>缺失价格单元格</summary>
    Private Shared ReadOnly ColorPriceMissing As System.Drawing.Color =
        System.Drawing.Color.FromArgb(255, 242, 204)   ' #FFF2CC

    ''' <summary>行分隔线颜色</summary>
    Private Shared ReadOnly ColorSeparator As System.Drawing.Color =
        System.Drawing.Color.FromArgb(217, 217, 217)   ' #D9D9D9

    ''' <summary>表头背景色</summary>
    Private Shared ReadOnly ColorHeader As System.Drawing.Color =
        System.Drawing.Color.FromArgb(33, 115, 70)

#End Region


    ''' <summary>
    ''' 入口方法 - 单例模式对话框
    ''' </summary>
    Public Shared Sub Execute()
        ' Any exception while creating or showing the dialog is reported in a top-most message box
        ' instead of reaching Excel.
        Try
            ' 如果已有窗口打开，则激活它
            If Not _currentDialog Is Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                ' Re-showing the results pane is best effort; a failure is swallowed so that
                ' bringing the existing dialog forward still counts as success.
                Try
                    EnsureCompareTaskPaneVisible(Globals.ThisAddIn.Application)
                Catch
                End Try
                Return
            End If

            ' 创建新窗口
            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            ' The dialog receives the Excel application before its handlers are attached and
            ' before it is shown.
            _currentDialog = New WorksheetCompareWinFormsDialog()
            _currentDialog.SetExcelApp(app)

            ' 绑定对比完成回调
            AddHandler _currentDialog.OnConfirm, AddressOf HandleCompareConfirm
            ' Clearing the field when the form closes lets the next Execute build a fresh dialog;
            ' the IsDisposed test above also treats a disposed form as absent.
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
                                                      _currentDialog = Nothing
                                                  End Sub

            ' 使用正确的 Excel 主窗口 Handle 作为 owner
            Dim owner As System.Windows.Forms.IWin32Window = Cost.WinFormsDialogHelper.GetExcelOwnerWindow()
            ' When an owner is found, the dialog is owned by the Excel window and stays above it;
            ' otherwise it is shown without an owner.
            If Not owner Is Nothing Then
                _currentDialog.Show(owner)
            Else
                _currentDialog.Show()
            End If
        Catch ex As Exception
            ShowTopMostMessage($"工作表对比失败：{ex.Message}", "错误", MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' 对话框确认：按对话框的选择组装 CompareOptions，执行单组或批量（内容/价格）对比
    ''' </summary>
    Private Shared Sub HandleCompareConfirm(sender As Object, e As EventArgs)
        ' The sender is preferred, and the singleton is the fallback. If neither is available
        ' there is nothing to read options from, so the confirm is ignored.
        Dim dlg As WorksheetCompareWinFormsDialog = TryCast(sender, WorksheetCompareWinFormsDialog)
        If dlg Is Nothing Then dlg = _currentDialog
        If dlg Is Nothing Then Return
        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

        ' The options are copied from the dialog at confirm time. HighlightInPlace,
        ' OutputToNewSheet and the workbook and sheet names are not copied here; the lambda below
        ' reads them from the dialog when it runs.
        Dim opts As New CompareOptions() With {
            .IgnoreTrimSpaces = dlg.IgnoreTrimSpaces,
            .IgnoreCase = dlg.IgnoreCase,
            .IgnoreNumPrecision = dlg.IgnoreNumPrecision,
            .IgnoreEmptyRows = dlg.IgnoreEmptyRows,
            .SmartStructureCompare = dlg.SmartStructureCompare,
            .DeleteEmptyColumnsBeforeCompare = dlg.DeleteEmptyColumnsBeforeCompare,
            .UnmergeMergedRowsBeforeCompare = dlg.UnmergeMergedRowsBeforeCompare,
            .CompareMode = dlg.CompareMode,
            .KeyColumnIndex = dlg.KeyColumnIndex,
            .OldPriceColumnIndex = dlg.OldPriceColumnIndex,
            .NewPriceColumnIndex = dlg.NewPriceColumnIndex,
            .OldStartCol = dlg.OldStartCol,
            .OldEndCol = dlg.OldEndCol,
            .OldHeaderRow = dlg.OldHeaderRow,
            .NewStartCol = dlg.NewStartCol,
            .NewEndCol = dlg.NewEndCol,
            .NewHeaderRow = dlg.NewHeaderRow}

        ' Batch mode needs selections on both sides. With, for example, two old selections and no
        ' new ones, isBatch is False and the single workbook and sheet names from the dialog are
        ' used instead.
        Dim isBatch As Boolean = dlg.OldSheetSelections.Count > 0 AndAlso dlg.NewSheetSelections.Count > 0
        ' The selections are copied into new lists, so the batch routines work on their own lists
        ' rather than the dialog's collections.
        Dim oldSelections As New List(Of Tuple(Of String, String))(dlg.OldSheetSelections)
        Dim newSelections As New List(Of Tuple(Of String, String))(dlg.NewSheetSelections)

        ' Price mode is tested first, and the batch or single choice is made within each mode.
        ' OutputToNewSheet is passed only to the content comparisons; the price paths receive only
        ' HighlightInPlace.
        AddInExecutionGuard.RunWithoutUndo("工作表对比", Sub()
                                                        If opts.CompareMode = WorksheetCompareMode.PriceCompare Then
                                                            If isBatch Then
                                                                ApplyPriceCompareBatch(app, oldSelections, newSelections, dlg.HighlightInPlace, opts)
                                                            Else
                                                                ApplyPriceCompare(app, dlg.OldWorkbookFullName, dlg.OldSheetName, dlg.NewWorkbookFullName, dlg.NewSheetName, dlg.HighlightInPlace, opts)
                                                            End If
                                                        ElseIf isBatch Then
                                                            ApplyCompareBatch(app, oldSelections, newSelections, dlg.OutputToNewSheet, dlg.HighlightInPlace, opts)
                                                        Else
                                                            ApplyCompare(app, dlg.OldWorkbookFullName, dlg.OldSheetName, dlg.NewWorkbookFullName, dlg.NewSheetName, dlg.OutputToNewSheet, dlg.HighlightInPlace, opts)
                                                        End If
                                                    End Sub)
    End Sub

    ''' <summary>
    ''' Brings the results pane back when the dialog is re-activated. It does nothing unless a pane,
    ''' its control and at least one stored result exist, and every failure is swallowed.
    ''' </summary>
    Private Shared Sub EnsureCompareTaskPaneVisible(app As Microsoft.Office.Interop.Excel.Application)
        Try
            If _compareTaskPane Is Nothing OrElse _compareTaskPaneControl Is Nothing OrElse _compareResultLookup Is Nothing Then
                Return
            End If

            ' With no stored results there is nothing to load, so the pane keeps its current
            ' visibility.
            If _compareResultLookup.Count = 0 Then
                Return
            End If

            Dim pendingResult As CompareResultData = Nothing
            Try
                ' If the active sheet is not a Worksheet, for example a chart sheet, the cast
                ' throws. The catch then leaves pendingResult as Nothing, which triggers the
                ' fallback below.
                Dim activeSheetName As String = CType(CType(app, Microsoft.Office.Interop.Excel._Application).ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Name
                If Not String.IsNullOrEmpty(activeSheetName) AndAlso _compareResultLookup.ContainsKey(activeSheetName) Then
                    pendingResult = _compareResultLookup(activeSheetName)
                End If
            Catch
            End Try

            If pendingResult Is Nothing Then
                Try
                    ' The fallback takes whichever result the dictionary enumerates first. That
                    ' result may belong to a sheet other than the one being viewed.
                    pendingResult = _compareResultLookup.Values.FirstOrDefault()
                Catch
                    pendingResult = Nothing
                End Try
            End If

            If Not pendingResult Is Nothing Then
                ' The result is loaded into the control before the pane is shown, so the pane
                ' never appears with stale content from this call.
                _compareTaskPaneControl.LoadResult(app, pendingResult)
            End If

            ' The pane is made visible even if no result could be loaded.
            _compareTaskPane.Visible = True
        Catch
        End Try
    End Sub

#Region "对比主流程 (ApplyCompare)"

    ''' <summary>
    ''' Compares one old sheet with one new sheet. It reports counts of content, row and column
    ''' differences in a message box, and it can also write a report sheet and/or highlight the new
    ''' sheet. opts may be Nothing and is replaced by defaults once both sheets are resolved.
    ''' </summary>
    Private Shared Sub ApplyCompare(app As Microsoft.Office.Interop.Excel.Application,
                                    oldWbFullName As String, oldSheetName As String,
                                    newWbFullName As String, newSheetName As String,
                                    outputToNewSheet As Boolean, highlightInPlace As Boolean,
                                    Optional opts As CompareOptions = Nothing)

        ' ── 进度窗口 ──
        Dim _progDialog As CompareProgressDialog = Nothing

        ' ── 用于收集打开的临时工作簿（对比结束后统一关闭） ──
        Dim tempWorkbooksToClose As New List(Of String)()

        ' Any exception from here to the end falls to the Catch below, which closes the progress
        ' dialog and the collected workbooks before showing the error.
        Try
            If app Is Nothing Then Return

            ' 清除之前的对比结果工作簿引用
            _lastCompareResultWorkbook = Nothing
            _lastCompareResultWorksheet = Nothing

            ' ── 获取当前活动工作簿/工作表 ──
            Dim oldWb As Microsoft.Office.Interop.Excel.Workbook = Nothing
            Dim oldWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            ' 获取当前活动对象
            Try : oldWb = CType(app, Microsoft.Office.Interop.Excel._Application).ActiveWorkbook : Catch : End Try
            ' The active workbook and sheet are read before either sheet is resolved, so both
            ' calls below receive what was active when the comparison began. A failed read leaves
            ' them as Nothing.
            Try : oldWs = TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet) : Catch : End Try

            ' ── 显示进度窗口 ──
            _progDialog = New CompareProgressDialog()
            ' The progress dialog is shown before the sheets are resolved, because opening
            ' workbooks can take time.
            ShowCompareProgress(_progDialog)
            _progDialog.UpdateStatus("正在获取工作表...", 5)
            AddInExecutionGuard.Pulse()

            ' Both sheets are resolved before either is checked, and both calls share one list.
            ' Any workbook recorded by either call is closed on every later exit.
            Dim wsOld As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, oldWbFullName, oldSheetName, tempWorkbooksToClose, oldWb, oldWs)
            Dim wsNew As Microsoft.Office.Interop.Excel.Worksheet = EnsureWorksheetAvailable(app, newWbFullName, newSheetName, tempWorkbooksToClose, oldWb, oldWs)

            ' Each missing-sheet exit first closes the progress dialog and the collected
            ' workbooks, then shows a warning that names the side (旧表 or 新表).
            If wsOld Is Nothing Then
                If Not _progDialog Is Nothing Then _progDialog.Close()
                CloseTempWorkbooks(app, tempWorkbooksToClose)
                ShowTopMostMessage(BuildWorksheetMissingMessage("旧表", oldWbFullName, oldSheetName), "工作表对比", MessageBoxIcon.Warning)
                Return
            End If

            If wsNew Is Nothing Then
                If Not _progDialog Is Nothing Then _progDialog.Close()
                CloseTempWorkbooks(app, tempWorkbooksToClose)
                ShowTopMostMessage(BuildWorksheetMissingMessage("新表", newWbFullName, newSheetName), "工作表对比", MessageBoxIcon.Warning)
                Return
            End If


            ' ── Step 1: 获取已用数据范围 ──
            _progDialog.UpdateStatus("正在计算数据范围...", 10)
            AddInExecutionGuard.Pulse()

            ' 确保 opts 不为 Nothing
            If opts Is Nothing Then opts = New CompareOptions()

            ' ── 1.2 处理"删除空列" ──
            If opts.DeleteEmptyColumnsBeforeCompare Then
                _progDialog.UpdateStatus("正在清理选区内空列...", 7)
                AddInExecutionGuard.Pulse()
                ' Cleanup runs before the ranges are measured, so the bounds read below describe
                ' the sheet after empty columns are deleted. The Boolean marks the old sheet
                ' (True) versus the new sheet (False).
                DeleteEmptyColumnsInSelectedRange(wsOld, True, opts)
                DeleteEmptyColumnsInSelectedRange(wsNew, False, opts)
            End If

            ' 在读取数据之前取消行合并
            If opts.UnmergeMergedRowsBeforeCompare Then
                _progDialog.UpdateStatus("正在取消选区行合并单元格...", 8)
                AddInExecutionGuard.Pulse()
                ' Unmerging also comes before the data is read, so merged rows reach the
                ' comparison as separate cells rather than as a single top-left value.
                UnmergeMergedRowsInSelectedRange(wsOld, True, opts)
                UnmergeMergedRowsInSelectedRange(wsNew, False, opts)
            End If

            Dim oldStartRow As Long = 0, oldStartCol As Long = 0
            Dim oldEndRow As Long = 0, oldEndCol As Long = 0
            ' An explicit range is used only when the start column, end column and header row are
            ' all positive. For example, OldHeaderRow 3 with columns 2 to 6 starts the data at row
            ' 3, and the last row is searched only within columns 2 to 6.
            If opts.OldStartCol > 0 AndAlso opts.OldEndCol > 0 AndAlso opts.OldHeaderRow > 0 Then
                oldStartRow = opts.OldHeaderRow
                oldStartCol = opts.OldStartCol
                oldEndCol = opts.OldEndCol
                oldEndRow = FindLastRowInRange(wsOld, oldStartRow, oldStartCol, oldEndCol)
            Else
                GetUsedDataRange(wsOld, oldStartRow, oldStartCol, oldEndRow, oldEndCol)
            End If

            Dim newStartRow As Long = 0, newStartCol As Long = 0
            Dim newEndRow As Long = 0, newEndCol As Long = 0
            If opts.NewStartCol > 0 AndAlso opts.NewEndCol > 0 AndAlso opts.NewHeaderRow > 0 Then
                newStartRow = opts.NewHeaderRow
                newStartCol = opts.NewStartCol
                newEndCol = opts.NewEndCol
                newEndRow = FindLastRowInRange(wsNew, newStartRow, newStartCol, newEndCol)
            Else
                GetUsedDataRange(wsNew, newStartRow, newStartCol, newEndRow, newEndCol)
            End If

            ' 两个表都无数据
            If oldEndRow <= 0 AndAlso oldEndCol <= 0 AndAlso newEndRow <= 0 AndAlso newEndCol <= 0 Then
                If Not _progDialog Is Nothing Then _progDialog.Close()
                CloseTempWorkbooks(app, tempWorkbooksToClose)
                ShowTopMostMessage("两个工作表都没有数据。", "工作表对比", MessageBoxIcon.Information)
                Return
            End If


            ' ── Step 2: 读取数据到内存数组 ──
            _progDialog.UpdateStatus("正在读取数据...", 15)
            AddInExecutionGuard.Pulse()

            ' The data is read with absolute sheet bounds. The next lines convert the end values
            ' into counts, for example rows 3 to 12 give 10 rows.
            Dim oldData As Object(,) = ReadSheetData(wsOld, oldStartRow, oldStartCol, oldEndRow, oldEndCol)
            Dim newData As Object(,) = ReadSheetData(wsNew, newStartRow, newStartCol, newEndRow, newEndCol)
            ' From here on, the End variables hold row and column counts. The Start variables are
            ' kept so that relative positions can be mapped back to sheet cells.
            oldEndRow = oldEndRow - oldStartRow + 1
            oldEndCol = oldEndCol - oldStartCol + 1
            newEndRow = newEndRow - newStartRow + 1
            newEndCol = newEndCol - newStartCol + 1

            ' 确保 opts 不为 Nothing
            If opts Is Nothing Then opts = New CompareOptions()
            ' Smart structure comparison is used only when it was requested and the helper accepts
            ' both arrays. The decision is stored on opts as EffectiveSmartStructureCompare so the
            ' code that runs later can read it.
            Dim useSmartStructureCompare As Boolean = opts.SmartStructureCompare AndAlso
                WorksheetCompareSmartStructureHelper.AreBothStructuredWorksheets(
                    oldData, newData, CInt(oldEndRow), CInt(oldEndCol), CInt(newEndRow), CInt(newEndCol))
            opts.EffectiveSmartStructureCompare = useSmartStructureCompare

            ' These sets stay empty when smart structure is off, so the row aligners always
            ' receive non-null sets.
            Dim smartStructureOldContinuationRows As New System.Collections.Generic.HashSet(Of Integer)()
            Dim smartStructureNewContinuationRows As New System.Collections.Generic.HashSet(Of Integer)()
            Dim smartStructureOldParentRows As New System.Collections.Generic.HashSet(Of Integer)()
            Dim smartStructureNewParentRows As New System.Collections.Generic.HashSet(Of Integer)()

            If useSmartStructureCompare Then
                Dim oldLogicalView As WorksheetLogicalComparisonView =
                    WorksheetCompareSmartStructureHelper.BuildLogicalComparisonView(oldData, CInt(oldEndRow), CInt(oldEndCol))
                Dim newLogicalView As WorksheetLogicalComparisonView =
                    WorksheetCompareSmartStructureHelper.BuildLogicalComparisonView(newData, CInt(newEndRow), CInt(newEndCol))

                ' The raw arrays are replaced by the logical views. Everything after this point,
                ' including header validation, alignment, the report and the highlights, works on
                ' the logical data.
                oldData = oldLogicalView.Data
                newData = newLogicalView.Data
                smartStructureOldContinuationRows = oldLogicalView.ContinuationRows
                smartStructureNewContinuationRows = newLogicalView.ContinuationRows
                ' The parent-row sets are built from the distinct values of
                ' ContinuationParentRows, so a parent that has several continuation rows appears
                ' only once.
                smartStructureOldParentRows = New System.Collections.Generic.HashSet(Of Integer)(oldLogicalView.ContinuationParentRows.Values)
                smartStructureNewParentRows = New System.Collections.Generic.HashSet(Of Integer)(newLogicalView.ContinuationParentRows.Values)
            End If

            ' ── Step 3: 表头验证 ──
            _progDialog.UpdateStatus("正在验证表头...", 20)
            AddInExecutionGuard.Pulse()

            ' 第一行作为表头
            Dim errorMsg As String = ""
            ' Header validation is skipped under smart structure. The new sheet is validated only
            ' if the old one passes, so at most one error message is shown.
            If Not useSmartStructureCompare Then
                errorMsg = ValidateHeaders(wsOld, oldStartRow, oldStartCol, oldEndCol, oldData, CInt(oldEndCol), "旧表")
                If String.IsNullOrEmpty(errorMsg) Then
                    errorMsg = ValidateHeaders(wsNew, newStartRow, newStartCol, newEndCol, newData, CInt(newEndCol), "新表")
                End If
            End If

            If Not String.IsNullOrEmpty(errorMsg) Then
                If Not _progDialog Is Nothing Then _progDialog.Close()
                CloseTempWorkbooks(app, tempWorkbooksToClose)
                ShowTopMostMessage(errorMsg, "工作表对比", MessageBoxIcon.Warning)
                Return
            End If

            ' ── 列对齐 ──
            _progDialog.UpdateStatus("正在对齐列...", 25)
            AddInExecutionGuard.Pulse()

            ' Columns are aligned before rows because hash-based row alignment takes alignedCols
            ' as an input.
            Dim alignedCols As List(Of AlignedCol) = AlignColumns(oldData, newData, oldEndRow, oldEndCol, newEndRow, newEndCol, useSmartStructureCompare)

            ' ── 行对齐 ──
            _progDialog.UpdateStatus("正在对齐行...", 30)
            AddInExecutionGuard.Pulse()

            ' The key column is a sheet column, and each side passes its own span as start to
            ' start plus count minus 1. For example, start 2 with 6 columns passes the span 2 to
            ' 7.
            Dim keyColIdx As Integer = GetRelativeColumnIndex(opts.KeyColumnIndex, oldStartCol, oldStartCol + oldEndCol - 1)
            Dim newKeyColIdx As Integer = GetRelativeColumnIndex(opts.KeyColumnIndex, newStartCol, newStartCol + newEndCol - 1)

            Dim alignedRows As List(Of AlignedRow)
            ' Key alignment is used only when a key column is configured and both relative indexes
            ' are positive. Otherwise rows are matched by hash using the aligned columns and the
            ' smart-structure parent rows.
            If opts.KeyColumnIndex > 0 AndAlso keyColIdx > 0 AndAlso newKeyColIdx > 0 Then
                alignedRows = AlignRowsByKey(oldData, newData, oldEndRow, oldEndCol, newEndRow, newEndCol,
                                        keyColIdx, newKeyColIdx, opts, smartStructureOldContinuationRows, smartStructureNewContinuationRows)
            Else
                alignedRows = AlignRowsByHash(oldData, newData, oldEndRow, oldEndCol, newEndRow, newEndCol,
                                       alignedCols, opts, smartStructureOldContinuationRows, smartStructureNewContinuationRows, smartStructureOldParentRows, smartStructureNewParentRows)
            End If


            ' ── 过滤完全空白行 ──
            ' 这一步在行对齐之后、输出之前执行
            If opts.IgnoreEmptyRows Then
                ' Filtering runs on the aligned pairs using the count-based bounds, so blank rows
                ' never reach the report, the highlights or the counts below.
                alignedRows = FilterEmptyRows(
                    alignedRows,
                    oldData, newData,
                    oldEndRow, oldEndCol,
                    newEndRow, newEndCol)
            End If

            ' ── 收集事件/计算选项 ──
            Dim orig_ScreenUpdating As Boolean = True
            ' Default values stand in if reading an original setting fails, and the Finally block
            ' below restores whatever was captured.
            Dim orig_EnableEvents As Boolean = True
            Dim orig_Calculation As Microsoft.Office.Interop.Excel.XlCalculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
            Dim orig_DisplayAlerts As Boolean = True

            ' The inner Finally restores the application settings even if the report or the
            ' highlighting throws. The exception still reaches the outer Catch afterwards.
            Try
                Try
                    orig_ScreenUpdating = CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating
                Catch : End Try
                Try
                    orig_EnableEvents = CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents
                Catch : End Try
                Try
                    orig_Calculation = CType(app, Microsoft.Office.Interop.Excel._Application).Calculation
                Catch : End Try
                Try
                    orig_DisplayAlerts = CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts
                Catch : End Try

                ' 禁用屏幕刷新、事件、自动计算、提示框，提升批量写入性能
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = False : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts = False : Catch : End Try

                ' The report and the in-place highlighting are independent, so either, both or
                ' neither can run on the same alignment.
                If outputToNewSheet Then
                    _progDialog.UpdateStatus("正在生成对比报告...", 45)
                    AddInExecutionGuard.Pulse()

                    ' 生成侧边对比报告
                    OutputSideBySideReport(app, _progDialog,
                        oldSheetName, newSheetName,
                        oldData, newData,
                        oldEndRow, oldEndCol,
                        newEndRow, newEndCol,
                        alignedRows, alignedCols,
                        opts)
                End If

                ' ── Step 9: 在原表上高亮差异（使用已对齐的行数据） ──
                If highlightInPlace Then
                    _progDialog.UpdateStatus("正在高亮差异单元格...", 90)
                    AddInExecutionGuard.Pulse()

                    ' Only the new sheet is highlighted. newStartRow and newStartCol let relative
                    ' array positions be turned back into sheet cells.
                    HighlightDiffsInPlace(wsNew,
                        oldData, newData,
                        oldEndRow, oldEndCol,
                        newEndRow, newEndCol,
                        alignedRows, alignedCols, newStartRow, newStartCol, opts)
                End If

            Finally
                ' ── 恢复性能设置 ──
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).ScreenUpdating = orig_ScreenUpdating : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).EnableEvents = orig_EnableEvents : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).Calculation = orig_Calculation : Catch : End Try
                Try : CType(app, Microsoft.Office.Interop.Excel._Application).DisplayAlerts = orig_DisplayAlerts : Catch : End Try
            End Try

            ' ── Step 10: 收尾 ──
            _progDialog.UpdateStatus("处理完成", 100)
            AddInExecutionGuard.Pulse()
            ' The short pause keeps the completion status visible before the dialog closes.
            System.Threading.Thread.Sleep(300)
            If Not _progDialog Is Nothing Then _progDialog.Close()
            ' Setting the dialog to Nothing stops the outer Catch from closing it a second time if
            ' a later step throws.
            _progDialog = Nothing

            ' 统计差异总数
            Dim contentModCount As Integer = 0
            Dim rowAddedCount As Integer = 0
            Dim rowDeletedCount As Integer = 0
            Dim rowMovedCount As Integer = 0
            Dim colAddedCount As Integer = 0
            Dim colDeletedCount As Integer = 0

            ' Each aligned row counts once, by its type.
            For Each ar As AlignedRow In alignedRows
                If ar.RowType = RowChangeType.Added Then rowAddedCount += 1
                If ar.RowType = RowChangeType.Deleted Then rowDeletedCount += 1
                If ar.RowType = RowChangeType.Moved Then rowMovedCount += 1
            Next
            For Each ac As AlignedCol In alignedCols
                If ac.ColType = ColChangeType.Added Then colAddedCount += 1
                If ac.ColType = ColChangeType.Deleted Then colDeletedCount += 1
            Next
            ' Content changes are counted only where both the row and the column are Matched. Cells
            ' in moved, added or deleted rows and columns are counted only once, through their row
            ' or column.
            For Each ar As AlignedRow In alignedRows
                If ar.RowType <> RowChangeType.Matched Then Continue For
                For Each ac As AlignedCol In alignedCols
                    If ac.ColType <> ColChangeType.Matched Then Continue For
                    Dim ov As String = GetCellString(oldData, ar.OldRowIndex, ac.OldColIndex, oldEndRow, oldEndCol)
                    Dim nv As String = GetCellString(newData, ar.NewRowIndex, ac.NewColIndex, newEndRow, newEndCol)
                    If Not CompareValues(ov, nv, opts) Then contentModCount += 1
                Next
            Next
            ' For example, 3 modified cells, 1 added row and 2 deleted columns give a total of 6.
            ' The message below reports added rows as rows missing from the old sheet and deleted
            ' rows as rows missing from the new sheet.
            Dim totalDiffCount As Integer = contentModCount + rowAddedCount + rowDeletedCount + rowMovedCount + colAddedCount + colDeletedCount

            ' The counts are computed with the same CompareValues and options used during
            ' alignment, so ignored differences such as case or trimmed spaces do not count here.
            If totalDiffCount = 0 Then
                ShowTopMostMessage("两个工作表内容完全一致，没有差异。", "工作表对比", MessageBoxIcon.Information)
            Else
                ShowTopMostMessage("对比完成，发现差异：" & vbCrLf &
                                   $"  内容修改：{contentModCount} 处" & vbCrLf &
                                   $"  旧表缺失行：{rowAddedCount} 行" & vbCrLf &
                                   $"  新表缺失行：{rowDeletedCount} 行" & vbCrLf &
                                   $"  移动行：{rowMovedCount} 行" & vbCrLf &
                                   $"  新增列：{colAddedCount} 列" & vbCrLf &
                                   $"  删除列：{colDeletedCount} 列", "工作表对比", MessageBoxIcon.Information)
            End If

            ' The result page is activated only when a report was written, and this happens before
            ' the collected workbooks are closed.
            If outputToNewSheet Then ActivateCompareResultPage()
            ' ── 关闭临时工作簿 ──
            CloseTempWorkbooks(app, tempWorkbooksToClose)

        Catch ex As Exception
            ' 确保进度窗口被关闭
            Try
                ' Closing is wrapped so that a failure there cannot replace the original error,
                ' which is still shown below.
                If Not _progDialog Is Nothing Then _progDialog.Close()
            Catch : End Try
            ' 关闭临时工作簿
            CloseTempWorkbooks(app, tempWorkbooksToClose)
            ShowTopMostMessage($"工作表对比失败：{ex.Message}", "错误", MessageBoxIcon.Error)
        End Try
    End Sub

#End Region


End Class
End Namespace
