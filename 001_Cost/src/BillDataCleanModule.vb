Imports Excel = Microsoft.Office.Interop.Excel

Namespace 工作表工具.清单数据清洗
    ''' <summary>
    ''' 清单数据清洗：从起始行到最后一行，删除不属于清单的行——整行为空、重复的表头行、
    ''' 无编码的合计/小计行，以及编码、分部工程、单位工程三列都为空的说明行。
    ''' </summary>
    Public NotInheritable Class BillDataCleanModule

        ''' <summary>
        ''' The private constructor leaves the class with shared members only.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' 清单数据清洗命令入口：设置对话框（模态）确认后在活动工作表上清洗。
        ''' </summary>
        Public Shared Sub Execute()
            Try
                Dim app As Excel.Application = Globals.ThisAddIn.Application
                ' Anything that is not a worksheet, such as a chart sheet, gives Nothing here.
                Dim ws = TryCast(app.ActiveSheet, Excel.Worksheet)
                If ws Is Nothing Then
                    MessageBox.Show("请先打开一个工作表。", "清单数据清洗", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Using dialog As New BillDataCleanWinFormsDialog(True)
                    dialog.SetExcelApp(app)
                    ' Cancelling returns here; the Using block still disposes the dialog.
                    If dialog.ShowDialog() <> DialogResult.OK Then Return

                    Dim removedCount As Integer = 0
                    Using progress As New CleanProgressDialog()
                        progress.Show()
                        AddInUndoSupport.InvalidateUndoHistoryForNonUndoableOperation("清单数据清洗", "清单数据清洗会删除行，已关闭插件撤销。")
                        ' removedCount is set inside the lambda so that the closing message can
                        ' report it after the progress window has been disposed.
                        AddInExecutionGuard.RunWithoutUndo("清单数据清洗", Sub() removedCount = ApplyCleanOnWorksheetByDialog(app, ws, dialog, AddressOf progress.UpdateStatus))
                    End Using
                    MessageBox.Show($"清单数据清洗完成，删除了 {removedCount} 行。", "清单数据清洗", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Using
            Catch ex As Exception
                MessageBox.Show("清单数据清洗失败：" & ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the selections committed by dlg.TryCommitSelections. Rows are deleted bottom-up so the
        ''' row numbers still to visit stay valid. Returns the number of rows removed.
        ''' </summary>
        Public Shared Function ApplyCleanOnWorksheetByDialog(app As Excel.Application, ws As Excel.Worksheet, dlg As BillDataCleanWinFormsDialog, progress As Action(Of String, Integer)) As Integer
            ' The column properties stay 0 until TryCommitSelections succeeds, so an uncommitted
            ' dialog deletes nothing.
            If app Is Nothing OrElse ws Is Nothing OrElse dlg Is Nothing OrElse dlg.CodeColumnIndex <= 0 Then Return 0

            ' Searching backwards by rows from A1 wraps round to the last non-empty cell of the
            ' sheet, formulas included; an empty sheet gives Nothing.
            Dim lastCell As Excel.Range = ws.Cells.Find(What:="*", After:=ws.Cells(1, 1), LookAt:=Excel.XlLookAt.xlPart, LookIn:=Excel.XlFindLookIn.xlFormulas, SearchOrder:=Excel.XlSearchOrder.xlByRows, SearchDirection:=Excel.XlSearchDirection.xlPrevious)
            If lastCell Is Nothing OrElse lastCell.Row < dlg.StartRow Then Return 0
            Dim lastRow As Integer = lastCell.Row
            ' The header is taken as the row above the start row; with start row 1 it is "", which
            ' never matches because a repeat needs a non-empty code.
            Dim headerCodeText = If(dlg.StartRow > 1, CellText(ws, dlg.StartRow - 1, dlg.CodeColumnIndex), "")

            Dim removedCount As Integer = 0
            Dim totalRows As Integer = lastRow - dlg.StartRow + 1
            For rowIndex = lastRow To dlg.StartRow Step -1
                Dim r = rowIndex
                Dim codeText = CellText(ws, r, dlg.CodeColumnIndex)
                ' The row text covers columns 1 through the column of the found last cell and is
                ' only searched for 合计 or 小计.
                Dim rowText = String.Join("", From c In Enumerable.Range(1, lastCell.Column) Select CellText(ws, r, c))
                Dim isHeaderRepeat = codeText.Length > 0 AndAlso codeText = headerCodeText
                Dim isTotalRow = codeText.Length = 0 AndAlso (rowText.Contains("合计") OrElse rowText.Contains("小计"))
                ' A row with text in the code column is never a total or loose row; an unselected
                ' section or unit column (index 0) reads as "" here.
                Dim isLooseRow = codeText.Length = 0 AndAlso CellText(ws, rowIndex, dlg.SectionColumnIndex).Length = 0 AndAlso CellText(ws, rowIndex, dlg.UnitColumnIndex).Length = 0
                If isHeaderRepeat OrElse isTotalRow OrElse isLooseRow Then
                    DirectCast(ws.Rows(rowIndex), Excel.Range).Delete()
                    removedCount += 1
                End If

                ' Example: last row 200 and start row 2 give 199 rows; reports fire at rows 200,
                ' 150, 100 and 50, with 100*1/199 rounded to 1% and 100*51/199 to 26%.
                If progress IsNot Nothing AndAlso (lastRow - rowIndex) Mod 50 = 0 Then
                    progress($"正在清洗第 {rowIndex} 行...", CInt(100 * (lastRow - rowIndex + 1) / totalRows))
                End If
            Next

            If progress IsNot Nothing Then progress($"清洗完成，删除了 {removedCount} 行。", 100)
            Return removedCount
        End Function

        Private Shared Function CellText(ws As Excel.Worksheet, rowIndex As Integer, columnIndex As Integer) As String
            If columnIndex <= 0 Then Return ""
            ' Convert.ToString turns an empty cell's Nothing into "", so blank cells read as "".
            Return Convert.ToString(DirectCast(ws.Cells(rowIndex, columnIndex), Excel.Range).Value2).Trim()
        End Function
    End Class
End Namespace
