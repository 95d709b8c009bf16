' Writes one old-versus-new worksheet comparison into a result sheet laid out side by side: the
' old block on the left, a narrow separator column, the new block on the right, and a change-note
' column at the far end. It takes the row and column alignment already computed by the caller and
' copies the aligned cell text into two arrays, each written in one call. It then walks every
' aligned row to classify it, collect cell addresses per change category and build numbered notes.
' Colors are applied in batches, before and again after general formatting. A second pass counts
' changes and builds navigation entries, which are packaged into a CompareResultData and either
' appended to the caller's list or shown in a task pane.
Imports Microsoft.Office
Imports Microsoft.Office.Interop.Excel

Namespace 工作表工具.工作表对比
Partial Public Class WorksheetCompareModule

#Region "并排对比模式输出 v8：单sheet左右排列（旧表在左，新表在右）"

  ''' <summary>
  ''' v8 输出：单个sheet，旧表与新表左右并排
  ''' - 第1行为表头：旧表表名（合并单元格）、分隔列、新表表名（合并单元格）、变化说明
  ''' - 旧表从A列开始，共 h 列；分隔列为第 h+1 列；新表从第 h+2 列开始，共 h 列
  ''' - 合计新列：最后一列，包含差异说明（编号格式，差异内容红色）
  ''' - 数据从第2行开始，共 m 行（对齐后的行数）
  ''' - 行/列差异与修改的单元格按类别批量着色，并收集导航条目
  ''' </summary>
  Private Shared Sub OutputSideBySideReport(app As Interop.Excel.Application,
                                            progressForm As CompareProgressDialog,
                                            oldSheetName As String,
                                            newSheetName As String,
                                            oldData(,) As Object,
                                            newData(,) As Object,
                                            oldLastRow As Integer,
                                            oldLastCol As Integer,
                                            newLastRow As Integer,
                                            newLastCol As Integer,
                                            alignedRows As List(Of AlignedRow),
                                            alignedCols As List(Of AlignedCol),
                                            Optional opts As CompareOptions = Nothing,
                                            Optional existingResultWb As Interop.Excel.Workbook = Nothing,
                                            Optional resultSheetName As String = "",
                                            Optional showAndActivateAtEnd As Boolean = True,
                                            Optional collectResultData As List(Of CompareResultData) = Nothing)
    ' Without an Excel application there is nothing to read or write, so the method exits before
    ' touching any workbook.
    If app Is Nothing Then Return

    ' 获取旧表工作簿
    Dim oldWb As Interop.Excel.Workbook = Nothing
    Dim oldWs As Interop.Excel.Worksheet = Nothing
    ' The active workbook and sheet are captured before any result workbook is added, because
    ' adding a workbook makes it active. Each lookup is wrapped so that a failure just leaves the
    ' reference as Nothing.
    Try
      oldWb = app.ActiveWorkbook
    Catch
    End Try
    Try
      oldWs = TryCast(app.ActiveSheet, Interop.Excel.Worksheet)
    Catch
    End Try

    ' 创建结果工作簿
    Dim resultWb As Interop.Excel.Workbook = existingResultWb
    ' When the caller passes no result workbook, a new one is created. If creation fails, resultWb
    ' stays Nothing and the method returns without any output.
    If resultWb Is Nothing Then
      Try
        resultWb = app.Workbooks.Add()
      Catch
      End Try
    End If
    If resultWb Is Nothing Then Return

    ' 对比结果表：隐藏和激活
    Dim resultWin As Interop.Excel.Window = Nothing
    ' The result window stays hidden while it is being filled, and the old sheet (or, failing
    ' that, its workbook) is reactivated. It becomes visible again only at the end, and only when
    ' showAndActivateAtEnd is True.
    Try
      resultWin = resultWb.Windows(1)
    Catch
    End Try
    ' 对比结果表隐藏
    If resultWin IsNot Nothing Then
      Try
        resultWin.Visible = False
      Catch
      End Try
    End If
    ' 激活旧表
    If oldWs IsNot Nothing Then
      Try
        oldWs.Activate()
      Catch
      End Try
    ElseIf oldWb IsNot Nothing Then
      Try
        oldWb.Activate()
      Catch
      End Try
    End If

    ' 创建或获取结果sheet（每次对比新增一个sheet，旧的不删除）
    ' 如果是自动对齐新增的结果表（existingResultWb=Nothing），使用第一个sheet
    ' 否则，在结果工作簿末尾新增一个 sheet
    Dim resultWs As Interop.Excel.Worksheet = Nothing
    If existingResultWb Is Nothing Then
      ' 自动新增的结果表，取第一个sheet
      Try
        resultWs = TryCast(resultWb.Worksheets(1), Interop.Excel.Worksheet)
      Catch
        resultWs = Nothing
      End Try
    Else
      ' 用户创建的结果表，在末尾新增sheet
      Try
        resultWs = TryCast(resultWb.Worksheets.Add(After:=resultWb.Worksheets(resultWb.Worksheets.Count)), Interop.Excel.Worksheet)
      Catch
        resultWs = Nothing
      End Try
    End If
    ' If neither branch produced a sheet, nothing is written and the last-result fields below are
    ' left untouched.
    If resultWs Is Nothing Then Return

    ' 设置结果sheet名称
    Dim desiredName As String = If(String.IsNullOrWhiteSpace(resultSheetName), "对比结果", resultSheetName)
    Try
      resultWs.Name = MakeValidWorksheetName(desiredName, resultWb)
    Catch
    End Try

    ' 记录最近一次对比结果（供导航面板初始化时获取）
    _lastCompareResultWorkbook = resultWb
    _lastCompareResultWorksheet = resultWs

    ' === 布局计算 ===
    Dim m As Integer = alignedRows.Count                ' 对齐行总数
    Dim h As Integer = alignedCols.Count                ' 列对齐总数
    Const OLD_START_COL As Integer = 1                  ' 旧表起始列
    Dim SEP_COL As Integer = h + 1                      ' 分隔列
    Dim NEW_START_COL As Integer = SEP_COL + 1          ' 新表起始列
    Dim NEW_INFO_COL As Integer = NEW_START_COL + h     ' 合计新列

    ' === 创建顶部表头行（第1行）===
    Dim headerRow As Integer = 1                        ' 顶部表头在第1行
    ' Each header block sits in its own Try, so a failure while merging or styling one block does
    ' not prevent the others from being written.
    Try
      ' 旧表：填入旧表的表名
      With resultWs.Range(resultWs.Cells(headerRow, OLD_START_COL), resultWs.Cells(headerRow, OLD_START_COL + h - 1))
        .Merge()
        .Value2 = $"旧表（基准）：{oldSheetName}"
        .Font.Bold = True
        .Font.Size = 11
        .Font.Color = ColorTranslator.ToOle(Color.White)
        .Interior.Color = ColorTranslator.ToOle(ColorHeader)
        .HorizontalAlignment = XlHAlign.xlHAlignCenter
      End With
    Catch
    End Try

    Try
      ' 分隔列标题
      resultWs.Cells(headerRow, SEP_COL).Interior.Color = ColorTranslator.ToOle(ColorSeparator)
    Catch
    End Try

    Try
      ' 新表：填入新表的表名
      With resultWs.Range(resultWs.Cells(headerRow, NEW_START_COL), resultWs.Cells(headerRow, NEW_START_COL + h - 1))
        .Merge()
        .Value2 = $"新表（修改后）：{newSheetName}"
        .Font.Bold = True
        .Font.Size = 11
        .Font.Color = ColorTranslator.ToOle(Color.White)
        .Interior.Color = ColorTranslator.ToOle(Color.FromArgb(0, 112, 192))  ' 蓝色
        .HorizontalAlignment = XlHAlign.xlHAlignCenter
      End With
    Catch
    End Try

    Try
      ' 变化说明列标题
      With resultWs.Cells(headerRow, NEW_INFO_COL)
        .Value2 = "变化说明"
        .Font.Bold = True
        .Font.Size = 11
        .Font.Color = ColorTranslator.ToOle(Color.White)
        .Interior.Color = ColorTranslator.ToOle(Color.FromArgb(112, 48, 160))  ' 紫色
        .HorizontalAlignment = XlHAlign.xlHAlignCenter
      End With
    Catch
    End Try

    ' === 内容起始行 ===
    Dim OLD_START_ROW As Integer = headerRow + 1        ' 旧表从第2行开始

    ' === 构建对比数据矩阵（预提取新旧表数据） ===
    progressForm.UpdateStatus("正在构建对比数据...", 50)
    AddInExecutionGuard.Pulse()

    ' 为旧表区域和新表区域分别构建数据数组
    Dim oldOutData(m - 1, h - 1) As Object   ' 旧表区域数据
    Dim newOutData(m - 1, h - 1) As Object   ' 新表区域数据

    For r = 0 To m - 1
      Dim aligned As AlignedRow = alignedRows(r)
      For c = 0 To h - 1
        Dim alignedCol As AlignedCol = alignedCols(c)
        ' 旧表数据
        If aligned.OldRowIndex > 0 AndAlso alignedCol.OldColIndex > 0 Then
          oldOutData(r, c) = GetCellString(oldData, aligned.OldRowIndex, alignedCol.OldColIndex, oldLastRow, oldLastCol)
        Else
          oldOutData(r, c) = Nothing
        End If
        ' 新表数据
        If aligned.NewRowIndex > 0 AndAlso alignedCol.NewColIndex > 0 Then
          newOutData(r, c) = GetCellString(newData, aligned.NewRowIndex, alignedCol.NewColIndex, newLastRow, newLastCol)
        Else
          newOutData(r, c) = Nothing
        End If
      Next
    Next

    ' === 写入旧表数据（从第2行开始） ===
    progressForm.UpdateStatus("正在写入旧表数据...", 55)
    AddInExecutionGuard.Pulse()

    Try
      ' Skipped when there are no aligned rows or no aligned columns, since there is nothing to
      ' write.
      If m > 0 AndAlso h > 0 Then
        resultWs.Range(resultWs.Cells(OLD_START_ROW, OLD_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, OLD_START_COL + h - 1)).Value2 = oldOutData
      End If
    Catch
    End Try

    ' === 写入新表数据（从第2行开始） ===
    progressForm.UpdateStatus("正在写入新表数据...", 60)
    AddInExecutionGuard.Pulse()

    Try
      If m > 0 AndAlso h > 0 Then
        resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_START_COL + h - 1)).Value2 = newOutData
      End If
    Catch
    End Try

    ' === 添加分隔列背景色 ===
    Try
      ' The separator is filled from the header row down to the last data row. Its width is set
      ' again to 1.5 in the column-width step further down.
      With resultWs.Range(resultWs.Cells(headerRow, SEP_COL), resultWs.Cells(OLD_START_ROW + m - 1, SEP_COL))
        .Interior.Color = ColorTranslator.ToOle(ColorSeparator)
        .ColumnWidth = 2
      End With
    Catch
    End Try

    ' === 差异分析与合计列 ===
    progressForm.UpdateStatus("正在分析差异...", 65)
    AddInExecutionGuard.Pulse()

    ' Holds one note per aligned row, shaped m by 1 so the whole note column can be written with a
    ' single Value2 assignment. Rows without any change keep Nothing and stay blank.
    Dim noteOut(m - 1, 0) As Object

    ' === 差异分类列表（批量标记颜色用）===
    Dim modifiedCellAddrs As New List(Of String)      ' 新表区域 修改的单元格
    Dim oldModCellAddrs As New List(Of String)        ' 旧表区域 修改的单元格

    ' === 行/列差异地址收集（两组：旧表区域，新表区域） ===
    Dim oldAddedRowCellAddrs As New List(Of String)   ' 旧表 新增行（空行）
    Dim newAddedRowCellAddrs As New List(Of String)   ' 新表 新增行（有新表内容）
    Dim oldDeletedRowCellAddrs As New List(Of String) ' 旧表 删除行（有旧表内容）
    Dim newDeletedRowCellAddrs As New List(Of String) ' 新表 删除行（空行）
    Dim oldAddedColCellAddrs As New List(Of String)   ' 旧表 新增列（空白区域）
    Dim newAddedColCellAddrs As New List(Of String)   ' 新表 新增列（有新表内容）
    Dim oldDeletedColCellAddrs As New List(Of String) ' 旧表 删除列（有旧表内容）
    Dim newDeletedColCellAddrs As New List(Of String) ' 新表 删除列（空白区域）
    Dim movedOldCellAddrs As New List(Of String)      ' 旧表 移动行
    Dim movedNewCellAddrs As New List(Of String)      ' 新表 移动行

    ' 记录新增列的列号（只记录一次，避免重复填充）
    Dim addedColSet As New HashSet(Of Integer)
    ' 记录删除列的列号
    Dim deletedColSet As New HashSet(Of Integer)

    ' 预计算列字母
    Dim oldColLetters() As String = New String(h - 1) {}
    Dim newColLetters() As String = New String(h - 1) {}
    For c As Integer = 0 To h - 1
      oldColLetters(c) = GetColLetter(OLD_START_COL + c)
      newColLetters(c) = GetColLetter(NEW_START_COL + c)
    Next

    ' Rows are analyzed in alignment order. Aligned row r maps to sheet row OLD_START_ROW + r,
    ' which is kept as a string for building addresses such as "G12".
    For r As Integer = 0 To m - 1
      Dim aligned As AlignedRow = alignedRows(r)
      Dim outRow As Integer = OLD_START_ROW + r
      Dim outRowStr As String = outRow.ToString()

      ' 进度更新
      If r Mod 2000 = 0 Then
        Dim analyzePct As Integer = 65 + CInt(CDbl(r) / CDbl(Math.Max(m, 1)) * 15)
        progressForm.UpdateStatus($"分析差异：{r + 1}/{m}", analyzePct)
        AddInExecutionGuard.Pulse()
      End If

      Select Case aligned.RowType
        ' An added row has no old counterpart. Both side strips get the added-row color, leaving
        ' the old side as an empty placeholder, and the note cites the row number in the new
        ' sheet. No per-cell comparison is made.
        Case RowChangeType.Added
          ' 新增行：旧表是空行，新表有新行（合计新列填入差异）
          ' 记录新表行地址（用于后续标记颜色）
          For c As Integer = 0 To h - 1
            newAddedRowCellAddrs.Add(newColLetters(c) & outRowStr)
            oldAddedRowCellAddrs.Add(oldColLetters(c) & outRowStr)
          Next
          noteOut(r, 0) = $"旧表缺失；新表第{aligned.NewRowIndex}行存在该行"

        ' Mirror of the added case: both strips get the deleted-row color, the new side is the
        ' empty placeholder, and the note cites the old row number.
        Case RowChangeType.Deleted
          ' 删除行：旧表有行，新表是空行（合计新列填入差异）
          ' 记录旧表行地址（用于后续标记颜色）
          For c As Integer = 0 To h - 1
            oldDeletedRowCellAddrs.Add(oldColLetters(c) & outRowStr)
            newDeletedRowCellAddrs.Add(newColLetters(c) & outRowStr)
          Next
          noteOut(r, 0) = $"新表缺失；旧表第{aligned.OldRowIndex}行存在该行"

        ' Moved rows get the moved color on both sides and a leading note line with both row
        ' numbers. Only columns matched on both sides are then compared. Differing cells also go
        ' into the modified lists, which are colored last, so those cells end up showing the
        ' modified color.
        Case RowChangeType.Moved
          ' 移动行：记录地址，填入合计新列
          For c As Integer = 0 To h - 1
            movedOldCellAddrs.Add(oldColLetters(c) & outRowStr)
            movedNewCellAddrs.Add(newColLetters(c) & outRowStr)
          Next
          ' 差异检测（含列差异）
          Dim movedDiffs As New List(Of String)
          movedDiffs.Add($"新表第{aligned.NewRowIndex}行：从旧表第{aligned.OldRowIndex}行移动至此")
          For m2 As Integer = 0 To h - 1
            Dim movedAlignedCol As AlignedCol = alignedCols(m2)
            If movedAlignedCol.ColType = ColChangeType.Matched AndAlso aligned.OldRowIndex > 0 AndAlso aligned.NewRowIndex > 0 AndAlso movedAlignedCol.OldColIndex > 0 AndAlso movedAlignedCol.NewColIndex > 0 Then
              Dim movOldVal As String = GetCellString(oldData, aligned.OldRowIndex, movedAlignedCol.OldColIndex, oldLastRow, oldLastCol)
              Dim movNewVal As String = GetCellString(newData, aligned.NewRowIndex, movedAlignedCol.NewColIndex, newLastRow, newLastCol)
              If Not CompareValues(movOldVal, movNewVal, opts) Then
                oldModCellAddrs.Add(oldColLetters(m2) & outRowStr)
                modifiedCellAddrs.Add(newColLetters(m2) & outRowStr)
                ' The column tag uses the letter of the column in the result sheet's new block,
                ' not the letter in the source sheet.
                Dim movColExcel As String = GetColLetter(NEW_START_COL + m2)
                Dim movColTag As String = $"({movColExcel}列)"
                ' Three wordings: an empty old value means the cell was filled, an empty new value
                ' means it was cleared, and otherwise GetDiffDescription describes the change.
                ' Text longer than 80 characters after ToSingleLine is cut; a 100-character value
                ' shows its first 80 characters followed by "...".
                If String.IsNullOrEmpty(movOldVal) Then
                  Dim sv As String = ToSingleLine(movNewVal)
                  Dim shown As String = If(sv.Length > 80, sv.Substring(0, 80) & "...", sv)
                  movedDiffs.Add($"{movColTag}: 新表填入「{shown}」")
                ElseIf String.IsNullOrEmpty(movNewVal) Then
                  Dim sv As String = ToSingleLine(movOldVal)
                  Dim shown As String = If(sv.Length > 80, sv.Substring(0, 80) & "...", sv)
                  movedDiffs.Add($"{movColTag}: 新表已清空（旧值「{shown}」）")
                Else
                  movedDiffs.Add($"{movColTag}: {GetDiffDescription(movOldVal, movNewVal)}")
                End If
              End If
            End If
          Next
          ' A moved row always has at least its movement line, so it always receives a numbered
          ' note.
          noteOut(r, 0) = BuildNumberedNote(movedDiffs)

        ' Column-level changes surface only on Matched rows. Every Added or Deleted aligned column
        ' colors this row's cell in that column, and only Matched columns have their values
        ' compared. A row with IsReordered set gets a position line first.
        Case RowChangeType.Matched
          ' 正常匹配行：差异检测
          Dim rowDiffs As New List(Of String)
          Dim isMovedRow As Boolean = aligned.IsReordered
          ' 行移动提示（独立提示，不与列变化合并）
          If isMovedRow Then
            rowDiffs.Add($"行位置变化：旧表第{aligned.OldRowIndex}行 -> 新表第{aligned.NewRowIndex}行（内容有修改）")
          End If
          For c2 As Integer = 0 To h - 1
            Dim aCol As AlignedCol = alignedCols(c2)
            Select Case aCol.ColType
              Case ColChangeType.Added
                newAddedColCellAddrs.Add(newColLetters(c2) & outRowStr)
                oldAddedColCellAddrs.Add(oldColLetters(c2) & outRowStr)
                ' Only the first Matched row writes the note for a new column. The name comes from
                ' row 1 of the new sheet at that column, and without a name only the letter is
                ' shown. This letter is derived from the source column index, not from the result
                ' sheet layout.
                If Not addedColSet.Contains(c2) Then
                  addedColSet.Add(c2)
                  Dim addedColName As String = ""
                  If aCol.NewColIndex > 0 Then
                    addedColName = GetCellString(newData, 1, aCol.NewColIndex, newLastRow, newLastCol)
                  End If
                  Dim addedColLetter As String = GetColLetter(aCol.NewColIndex)
                  If String.IsNullOrEmpty(addedColName) Then
                    rowDiffs.Add($"{addedColLetter}列: 新表新增列")
                  Else
                    rowDiffs.Add($"{addedColName}({addedColLetter}列): 新表新增列")
                  End If
                End If
              Case ColChangeType.Deleted
                oldDeletedColCellAddrs.Add(oldColLetters(c2) & outRowStr)
                newDeletedColCellAddrs.Add(newColLetters(c2) & outRowStr)
                ' The same once-per-column rule applies to deleted columns, with the name taken
                ' from row 1 of the old sheet.
                If Not deletedColSet.Contains(c2) Then
                  deletedColSet.Add(c2)
                  Dim delColName As String = ""
                  If aCol.OldColIndex > 0 Then
                    delColName = GetCellString(oldData, 1, aCol.OldColIndex, oldLastRow, oldLastCol)
                  End If
                  Dim delColLetter As String = GetColLetter(aCol.OldColIndex)
                  If String.IsNullOrEmpty(delColName) Then
                    rowDiffs.Add($"{delColLetter}列: 新表已删除该列")
                  Else
                    rowDiffs.Add($"{delColName}({delColLetter}列): 新表已删除该列")
                  End If
                End If
              Case ColChangeType.Matched
                Dim oldVal2 As String = ""
                Dim newVal2 As String = ""
                ' Values default to empty strings when a side has no source index. A value present
                ' on only one side is therefore compared against "" by CompareValues under opts.
                If aligned.OldRowIndex > 0 AndAlso aCol.OldColIndex > 0 Then
                  oldVal2 = GetCellString(oldData, aligned.OldRowIndex, aCol.OldColIndex, oldLastRow, oldLastCol)
                End If
                If aligned.NewRowIndex > 0 AndAlso aCol.NewColIndex > 0 Then
                  newVal2 = GetCellString(newData, aligned.NewRowIndex, aCol.NewColIndex, newLastRow, newLastCol)
                End If
                If Not CompareValues(oldVal2, newVal2, opts) Then
                  oldModCellAddrs.Add(oldColLetters(c2) & outRowStr)
                  modifiedCellAddrs.Add(newColLetters(c2) & outRowStr)
                  Dim mColExcel As String = GetColLetter(NEW_START_COL + c2)
                  Dim mColTag As String = $"({mColExcel}列)"
                  If String.IsNullOrEmpty(oldVal2) Then
                    Dim sv As String = ToSingleLine(newVal2)
                    Dim shown As String = If(sv.Length > 80, sv.Substring(0, 80) & "...", sv)
                    rowDiffs.Add($"{mColTag}: 新表填入「{shown}」")
                  ElseIf String.IsNullOrEmpty(newVal2) Then
                    Dim sv As String = ToSingleLine(oldVal2)
                    Dim shown As String = If(sv.Length > 80, sv.Substring(0, 80) & "...", sv)
                    rowDiffs.Add($"{mColTag}: 新表已清空（旧值「{shown}」）")
                  Else
                    rowDiffs.Add($"{mColTag}: {GetDiffDescription(oldVal2, newVal2)}")
                  End If
                End If
            End Select
          Next
          ' A Matched row with no differences keeps a Nothing note, so its note cell stays blank.
          If rowDiffs.Count > 0 Then
            noteOut(r, 0) = BuildNumberedNote(rowDiffs)
          End If

      End Select
    Next

    ' === 批量标记行/列差异颜色 ===
    progressForm.UpdateStatus("正在批量标记颜色...", 82)
    AddInExecutionGuard.Pulse()

    ' 行/列差异及修改的单元格
    BatchSetColor(resultWs, newAddedRowCellAddrs, ColorAddedRow)
    BatchSetColor(resultWs, oldAddedRowCellAddrs, ColorAddedRow)
    BatchSetColor(resultWs, oldDeletedRowCellAddrs, ColorDeletedRow)
    BatchSetColor(resultWs, newDeletedRowCellAddrs, ColorDeletedRow)
    BatchSetColor(resultWs, newAddedColCellAddrs, ColorAddedCol)
    BatchSetColor(resultWs, oldAddedColCellAddrs, ColorAddedCol)
    BatchSetColor(resultWs, oldDeletedColCellAddrs, ColorDeletedCol)
    BatchSetColor(resultWs, newDeletedColCellAddrs, ColorDeletedCol)
    BatchSetColor(resultWs, movedOldCellAddrs, ColorMovedRow)
    BatchSetColor(resultWs, movedNewCellAddrs, ColorMovedRow)
    BatchSetColor(resultWs, oldModCellAddrs, ColorModified)
    BatchSetColor(resultWs, modifiedCellAddrs, ColorModified)

    ' === 写入合计新列（包含所有变化说明，编号格式） ===
    ' 两侧行/列差异已通过整行/整列填充标记颜色，不再需要在说明列中区分来源
    Try
      ' The note column is filled in one assignment and given smaller, grey, wrapped text.
      If m > 0 Then
        With resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_INFO_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_INFO_COL))
          .Value2 = noteOut
          .Font.Size = 9
          .Font.Color = ColorTranslator.ToOle(Color.FromArgb(80, 80, 80))
          .WrapText = True
        End With
      End If
    Catch
    End Try

    ' === 将noteOut中的差异内容设为红色（说明不超过500行时） ===
    Dim noteRowCount As Integer = 0
    For r = 0 To m - 1
      If noteOut(r, 0) IsNot Nothing Then noteRowCount += 1
    Next
    If noteRowCount <= 500 Then
      Try
        For r = 0 To m - 1
          If noteOut(r, 0) IsNot Nothing Then
            Dim noteCell As Interop.Excel.Range = Nothing
            Try
              noteCell = TryCast(resultWs.Cells(OLD_START_ROW + r, NEW_INFO_COL), Interop.Excel.Range)
            Catch
              noteCell = Nothing
            End Try
            If noteCell IsNot Nothing Then
              ApplyRedQuotedParts(noteCell)
            End If
          End If
        Next
      Catch
      End Try
    End If

    ' === 数据区域（旧表首列至合计新列，从第2行开始） ===
    Dim noteRange As Interop.Excel.Range = Nothing
    Try
      ' The range covers all data rows from the first old column through the note column, so top
      ' alignment and font size 10 apply to both blocks, the separator and the notes.
      If m > 0 AndAlso h > 0 Then
        noteRange = resultWs.Range(resultWs.Cells(OLD_START_ROW, OLD_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_INFO_COL))
      End If
    Catch
      noteRange = Nothing
    End Try

    ' === 统一设置格式 ===
    Try
      If noteRange IsNot Nothing Then
        noteRange.VerticalAlignment = XlVAlign.xlVAlignTop
        noteRange.Font.Size = 10
        ' 旧表、新表、合计新列分别加外边框
        resultWs.Range(resultWs.Cells(OLD_START_ROW, OLD_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, OLD_START_COL + h - 1)).BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)
        resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_START_COL + h - 1)).BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)
        resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_INFO_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_INFO_COL)).BorderAround(LineStyle:=XlLineStyle.xlContinuous, Weight:=XlBorderWeight.xlMedium, ColorIndex:=XlColorIndex.xlColorIndexAutomatic)
        ' 旧表/新表列标题行（第2行）：背景色 + 加粗 + 深蓝色下边框
        With resultWs.Range(resultWs.Cells(OLD_START_ROW, OLD_START_COL), resultWs.Cells(OLD_START_ROW, OLD_START_COL + h - 1))
          .Font.Bold = True
          .Interior.Color = ColorTranslator.ToOle(Color.FromArgb(221, 235, 247))
          .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
          .Borders(XlBordersIndex.xlEdgeBottom).Color = ColorTranslator.ToOle(Color.FromArgb(68, 114, 196))
        End With
        With resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_START_COL), resultWs.Cells(OLD_START_ROW, NEW_START_COL + h - 1))
          .Font.Bold = True
          .Interior.Color = ColorTranslator.ToOle(Color.FromArgb(221, 235, 247))
          .Borders(XlBordersIndex.xlEdgeBottom).Weight = XlBorderWeight.xlMedium
          .Borders(XlBordersIndex.xlEdgeBottom).Color = ColorTranslator.ToOle(Color.FromArgb(68, 114, 196))
        End With
      End If
    Catch
    End Try

    ' 二次着色：防止颜色被格式设置覆盖
    BatchSetColor(resultWs, newAddedRowCellAddrs, ColorAddedRow)
    BatchSetColor(resultWs, oldAddedRowCellAddrs, ColorAddedRow)
    BatchSetColor(resultWs, oldDeletedRowCellAddrs, ColorDeletedRow)
    BatchSetColor(resultWs, newDeletedRowCellAddrs, ColorDeletedRow)
    BatchSetColor(resultWs, newAddedColCellAddrs, ColorAddedCol)
    BatchSetColor(resultWs, oldAddedColCellAddrs, ColorAddedCol)
    BatchSetColor(resultWs, oldDeletedColCellAddrs, ColorDeletedCol)
    BatchSetColor(resultWs, newDeletedColCellAddrs, ColorDeletedCol)
    BatchSetColor(resultWs, movedOldCellAddrs, ColorMovedRow)
    BatchSetColor(resultWs, movedNewCellAddrs, ColorMovedRow)
    BatchSetColor(resultWs, oldModCellAddrs, ColorModified)
    BatchSetColor(resultWs, modifiedCellAddrs, ColorModified)

    ' === 自动调整列宽 ===
    Try
      ' The first column of each block is fixed at 10 and the second at 30 when it exists. The
      ' remaining columns are clamped to the 8–30 range based on their current width: a width of
      ' 45 becomes 30, 5 becomes 8, and 12 is left as it is.
      resultWs.Columns(OLD_START_COL).ColumnWidth = 10
      resultWs.Columns(NEW_START_COL).ColumnWidth = 10
      ' 列宽调整（旧表和新表列宽一致）
      If h >= 2 Then
        resultWs.Columns(OLD_START_COL + 1).ColumnWidth = 30
        resultWs.Columns(NEW_START_COL + 1).ColumnWidth = 30
      End If
      For c As Integer = 2 To h - 1
        Dim oldW As Double = CDbl(resultWs.Columns(OLD_START_COL + c).ColumnWidth)
        If oldW < 8 Then resultWs.Columns(OLD_START_COL + c).ColumnWidth = 8
        If oldW > 30 Then resultWs.Columns(OLD_START_COL + c).ColumnWidth = 30
        Dim newW As Double = CDbl(resultWs.Columns(NEW_START_COL + c).ColumnWidth)
        If newW < 8 Then resultWs.Columns(NEW_START_COL + c).ColumnWidth = 8
        If newW > 30 Then resultWs.Columns(NEW_START_COL + c).ColumnWidth = 30
      Next
      ' 分隔列固定宽度 1.5（只显示背景色作为视觉分隔）
      resultWs.Columns(SEP_COL).ColumnWidth = 1.5
      resultWs.Columns(NEW_INFO_COL).ColumnWidth = 40
      ' Wrapping is enabled on both data blocks so that long text in clamped columns spreads over
      ' several lines within the cell.
      If m > 0 AndAlso h > 0 Then
        resultWs.Range(resultWs.Cells(OLD_START_ROW, OLD_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, OLD_START_COL + h - 1)).WrapText = True
        resultWs.Range(resultWs.Cells(OLD_START_ROW, NEW_START_COL), resultWs.Cells(OLD_START_ROW + m - 1, NEW_START_COL + h - 1)).WrapText = True
      End If
    Catch
    End Try

    ' === 顶部表头行（第1行）调整 ===
    Try
      ' Row 1 is made taller and is centered vertically across every column from the old block to
      ' the note column.
      resultWs.Rows(headerRow).RowHeight = 28
      resultWs.Range(resultWs.Cells(headerRow, OLD_START_COL), resultWs.Cells(headerRow, NEW_INFO_COL)).VerticalAlignment = XlVAlign.xlVAlignCenter
    Catch
    End Try

    ' 激活对比结果sheet并定位到A2冻结窗格，激活结果窗口
    If showAndActivateAtEnd Then
      Try
        ' 显示对比结果窗口（之前为了避免闪烁隐藏了，现在激活前恢复可见）
        If resultWin IsNot Nothing Then
          Try
            resultWin.Visible = True
          Catch
          End Try
        End If
        resultWs.Activate()
        app.Goto(resultWs.Cells(OLD_START_ROW, OLD_START_COL), False)
        app.ActiveWindow.FreezePanes = True
      Catch
      End Try
    End If

    ' === 统计信息（列数统计：只统计列的新增/删除，不统计两侧差异）===
    Dim addedRowCount As Integer = 0    ' 对齐后添加的行数（旧表缺失） = 新增行
    Dim deletedRowCount As Integer = 0  ' 删除的行数（新表缺失） = 删除行
    Dim modifiedRowCount As Integer = 0  ' 修改的行数（同行内有差异，不含移动行）
    Dim movedRowCount As Integer = 0  ' 移动的行数
    Dim modifiedCellCount As Integer = 0  ' 修改的单元格数
    Dim addedColCount As Integer = 0  ' 新增的列数
    Dim deletedColCount As Integer = 0  ' 删除的列数

    ' 统计列的新增/删除数
    For Each col In alignedCols
      If col.ColType = ColChangeType.Added Then addedColCount += 1
      If col.ColType = ColChangeType.Deleted Then deletedColCount += 1
    Next

    ' 统计行的新增/修改/删除数，并遍历收集差异供导航用
    Dim navEntries As New List(Of Tuple(Of String, String, Color))
    ' 去重：记录已添加到 navEntries 的新增/删除列名索引
    Dim addedColNavSet As New HashSet(Of Integer)
    Dim deletedColNavSet As New HashSet(Of Integer)
    For r = 0 To m - 1
      Dim aligned As AlignedRow = alignedRows(r)
      Dim outRow As Integer = OLD_START_ROW + r
      Select Case aligned.RowType
        Case RowChangeType.Added
          ' Added and deleted rows point to the first cell of the side that holds the content: the
          ' new block for added rows and the old block for deleted rows.
          addedRowCount += 1
          ' 导航条目：新表首列单元格地址
          Dim addrStr As String = GetColLetter(NEW_START_COL) & outRow
          navEntries.Add(Tuple.Create(addrStr, $"第{outRow}行：旧表缺失，新表第{aligned.NewRowIndex}行存在", ColorAddedRow))
        Case RowChangeType.Deleted
          deletedRowCount += 1
          ' 导航条目：旧表首列单元格地址
          Dim addrStr As String = GetColLetter(OLD_START_COL) & outRow
          navEntries.Add(Tuple.Create(addrStr, $"第{outRow}行：新表缺失，旧表第{aligned.OldRowIndex}行存在", ColorDeletedRow))
        Case RowChangeType.Moved
          movedRowCount += 1
          ' 导航条目：新表首列单元格地址
          Dim addrStr As String = GetColLetter(NEW_START_COL) & outRow
          navEntries.Add(Tuple.Create(addrStr, $"第{outRow}行：移动行（旧表第{aligned.OldRowIndex}行 -> 新表第{aligned.NewRowIndex}行）", ColorMovedRow))

          ' 遍历每个列，找到实际内容不同的单元格，生成具体差异导航
          For c As Integer = 0 To h - 1
            Dim alCol3 As AlignedCol = alignedCols(c)
            If alCol3.ColType = ColChangeType.Matched AndAlso aligned.OldRowIndex > 0 AndAlso aligned.NewRowIndex > 0 AndAlso alCol3.OldColIndex > 0 AndAlso alCol3.NewColIndex > 0 Then
              Dim oldV As String = GetCellString(oldData, aligned.OldRowIndex, alCol3.OldColIndex, oldLastRow, oldLastCol)
              Dim newV As String = GetCellString(newData, aligned.NewRowIndex, alCol3.NewColIndex, newLastRow, newLastCol)
              If Not CompareValues(oldV, newV, opts) Then
                modifiedCellCount += 1
                Dim cellAddr As String = GetColLetter(NEW_START_COL + c) & outRow
                Dim colLetter As String = GetColLetter(NEW_START_COL + c)
                Dim desc As String
                If String.IsNullOrEmpty(oldV) Then
                  Dim sv As String = ToSingleLine(newV)
                  desc = $"第{outRow}行({colLetter}列)：移动行中新填入「{(If(sv.Length > 80, sv.Substring(0, 80) & "...", sv))}」"
                ElseIf String.IsNullOrEmpty(newV) Then
                  Dim sv As String = ToSingleLine(oldV)
                  desc = $"第{outRow}行({colLetter}列)：移动行中旧值[{(If(sv.Length > 80, sv.Substring(0, 80) & "...", sv))}]被清空"
                Else
                  desc = $"第{outRow}行({colLetter}列)：移动行中{GetDiffDescription(oldV, newV)}"
                End If
                navEntries.Add(Tuple.Create(cellAddr, desc, ColorModified))
              End If
            End If
          Next
        Case RowChangeType.Matched
          ' 检查是否有列层面的差异（新增/删除列）或单元格内容差异，有则算作"行修改"
          Dim hasColChange As Boolean = False
          For c As Integer = 0 To h - 1
            Dim alCol2 As AlignedCol = alignedCols(c)
            If alCol2.ColType = ColChangeType.Added Then
              hasColChange = True
              ' 新增列：每列只添加一次导航条目
              If Not addedColNavSet.Contains(c) Then
                addedColNavSet.Add(c)
                Dim hAddr As String = GetColLetter(NEW_START_COL + c) & outRow
                Dim colName As String = ""
                If alCol2.NewColIndex > 0 Then
                  colName = GetCellString(newData, 1, alCol2.NewColIndex, newLastRow, newLastCol)
                End If
                If String.IsNullOrEmpty(colName) Then colName = $"第{alCol2.NewColIndex}列"
                navEntries.Add(Tuple.Create(hAddr, $"新增列「{colName}」（新表第{alCol2.NewColIndex}列）", ColorAddedCol))
              End If
            ElseIf alCol2.ColType = ColChangeType.Deleted Then
              hasColChange = True
              If Not deletedColNavSet.Contains(c) Then
                deletedColNavSet.Add(c)
                Dim dAddr As String = GetColLetter(OLD_START_COL + c) & outRow
                Dim colName As String = ""
                If alCol2.OldColIndex > 0 Then
                  colName = GetCellString(oldData, 1, alCol2.OldColIndex, oldLastRow, oldLastCol)
                End If
                If String.IsNullOrEmpty(colName) Then colName = $"第{alCol2.OldColIndex}列"
                navEntries.Add(Tuple.Create(dAddr, $"删除列「{colName}」（旧表第{alCol2.OldColIndex}列）", ColorDeletedCol))
              End If
            ElseIf alCol2.ColType = ColChangeType.Matched Then
              ' 检查匹配行的单元格内容差异
              Dim oldV As String = ""
              Dim newV As String = ""
              If aligned.OldRowIndex > 0 AndAlso alCol2.OldColIndex > 0 Then
                oldV = GetCellString(oldData, aligned.OldRowIndex, alCol2.OldColIndex, oldLastRow, oldLastCol)
              End If
              If aligned.NewRowIndex > 0 AndAlso alCol2.NewColIndex > 0 Then
                newV = GetCellString(newData, aligned.NewRowIndex, alCol2.NewColIndex, newLastRow, newLastCol)
              End If
              If Not CompareValues(oldV, newV, opts) Then
                hasColChange = True
                modifiedCellCount += 1
                ' 遍历收集
                Dim cellAddr As String = GetColLetter(NEW_START_COL + c) & outRow
                ' 获取列标题（属于哪一列）
                Dim colHeaderName As String = ""
                If alCol2.NewColIndex > 0 Then
                  colHeaderName = GetCellString(newData, 1, alCol2.NewColIndex, newLastRow, newLastCol)
                End If
                If String.IsNullOrEmpty(colHeaderName) Then colHeaderName = $"{GetColLetter(NEW_START_COL + c)}列"
                Dim colLetter As String = GetColLetter(NEW_START_COL + c)
                Dim desc As String
                If String.IsNullOrEmpty(oldV) Then
                  Dim sv As String = ToSingleLine(newV)
                  desc = $"第{outRow}行({colLetter}列)：新填入「{(If(sv.Length > 80, sv.Substring(0, 80) & "...", sv))}」"
                ElseIf String.IsNullOrEmpty(newV) Then
                  Dim sv As String = ToSingleLine(oldV)
                  desc = $"第{outRow}行({colLetter}列)：旧值[{(If(sv.Length > 80, sv.Substring(0, 80) & "...", sv))}]被清空"
                Else
                  desc = $"第{outRow}行({colLetter}列)：{GetDiffDescription(oldV, newV)}"
                End If
                navEntries.Add(Tuple.Create(cellAddr, desc, ColorModified))
              End If
            End If
          Next
          If hasColChange Then
            modifiedRowCount += 1
          End If
      End Select
    Next  ' For r

    ' 行/列导航条目已在前面遍历中收集到 navEntries

    Try
      ' totalDiffs sums the row and column counts only. modifiedCellCount is reported separately
      ' and is not included.
      Dim totalDiffs As Integer = addedRowCount + deletedRowCount + modifiedRowCount + movedRowCount + addedColCount + deletedColCount
      Dim compareTimeStr As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

      Dim resultData As New CompareResultData With {
          .OldSheetName = oldSheetName,
          .NewSheetName = newSheetName,
          .CompareTime = compareTimeStr,
          .AddedRows = addedRowCount,
          .DeletedRows = deletedRowCount,
          .ModifiedRows = modifiedRowCount,
          .MovedRows = movedRowCount,
          .ModifiedCells = modifiedCellCount,
          .AddedCols = addedColCount,
          .DeletedCols = deletedColCount,
          .TotalDiffs = totalDiffs,
          .ResultSheetName = resultWs.Name
      }
      ' 填充导航条目（映射差异颜色到分类）
      For Each en In navEntries
        ' The category is derived by comparing each entry's color against the constants in this
        ' order, and any color that matches none falls to "modified". If two of these constants
        ' held the same color, the earlier branch would win.
        Dim cat As String = "modified"
        If en.Item3 = ColorAddedRow Then
          cat = "added_row"
        ElseIf en.Item3 = ColorDeletedRow Then
          cat = "deleted_row"
        ElseIf en.Item3 = ColorAddedCol Then
          cat = "added_col"
        ElseIf en.Item3 = ColorDeletedCol Then
          cat = "deleted_col"
        ElseIf en.Item3 = ColorMovedRow Then
          cat = "moved_row"
        End If
        resultData.DiffEntries.Add(New CompareNavEntry With {
            .CellAddress = en.Item1,
            .Description = en.Item2,
            .EntryColor = en.Item3,
            .Category = cat
        })
      Next

      ' 如果是批量模式，收集到列表中；否则显示任务窗格
      If collectResultData IsNot Nothing Then
        collectResultData.Add(resultData)
      Else
        ShowCompareTaskPane(app, resultData)
      End If
    Catch
    End Try

  End Sub

#End Region ' v8 并排对比模式输出

End Class
End Namespace
