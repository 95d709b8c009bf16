' Writes AI-produced text or a tab-separated table into Excel, starting at the top-left cell of
' the current selection, and reports the outcome as a small JSON string. Plain text fills one
' cell. A table is first parsed into rows, padded out to its widest row, and written as a single
' 2D array. Each write is bracketed by an undo capture of cell values, and every exit returns
' through BuildResult, so callers get the same JSON shape on success or failure.
Imports System.Runtime.InteropServices
Imports Cost.DordeLix.Infrastructure
Imports Excel = Microsoft.Office.Interop.Excel

Namespace DordeLix
    Public NotInheritable Class KnowledgeAiExcelInteractionService
        ''' <summary>
        ''' Private constructor, so the class is used only through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function WriteTextToActiveCell(ByVal text As String) As String
            If String.IsNullOrWhiteSpace(text) Then
                Return BuildResult(False, "没有可写回的内容。")
            End If

            Try
                Dim range = TryCast(Globals.ThisAddIn.Application.Selection, Excel.Range)
                If range Is Nothing Then
                    Return BuildResult(False, "请先选中要写入的单元格。")
                End If

                ' Only the first cell of a multi-cell selection is used as the write target.
                Dim targetCell = TryCast(range.Cells(1, 1), Excel.Range)
                If targetCell Is Nothing Then
                    Return BuildResult(False, "无法识别当前单元格。")
                End If

                ' The undo capture starts before the write, and the Finally block closes it even
                ' if the assignment throws.
                Dim undoContext = AddInUndoSupport.BeginRangeFeatureExecution("知识库 AI 写回", targetCell, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)

                Try
                    targetCell.Value = text
                Finally
                    AddInUndoSupport.CompleteFeatureExecution(undoContext)
                End Try

                Return BuildResult(True, "已写入当前单元格。")
            Catch ex As Exception
                Return BuildResult(False, "写回失败：" & ex.Message)
            End Try
        End Function

        Public Shared Function WriteTableToActiveCell(ByVal tsv As String) As String
            Dim rows As List(Of List(Of String)) = ParseTsvTable(tsv)
            If rows.Count = 0 Then
                Return BuildResult(False, "没有可写回的表格内容。")
            End If

            Try
                Dim range = TryCast(Globals.ThisAddIn.Application.Selection, Excel.Range)
                If range Is Nothing Then
                    Return BuildResult(False, "请先选中要写入的起始单元格。")
                End If

                Dim targetCell = TryCast(range.Cells(1, 1), Excel.Range)
                If targetCell Is Nothing Then
                    Return BuildResult(False, "无法识别当前单元格。")
                End If

                Dim rowCount As Integer = rows.Count
                Dim columnCount As Integer = 0

                ' The column count is the widest row, so rows of 3, 1 and 2 fields give 3 columns.
                For Each row As List(Of String) In rows
                    If row IsNot Nothing AndAlso row.Count > columnCount Then
                        columnCount = row.Count
                    End If
                Next

                If columnCount = 0 Then
                    Return BuildResult(False, "没有可写回的表格内容。")
                End If

                ' The range grows from the start cell, so 2 rows by 3 columns starting at B2
                ' covers B2:D3.
                Dim targetRange As Excel.Range = targetCell.Resize(rowCount, columnCount)
                ' The bounds are upper indexes, so this is a zero-based rowCount by columnCount
                ' array that is assigned in one call.
                Dim values(rowCount - 1, columnCount - 1) As Object

                Dim rowIndex As Integer = 0
                While rowIndex < rowCount
                    Dim columnIndex As Integer = 0
                    While columnIndex < columnCount
                        ' Rows shorter than columnCount are padded with empty strings, so cells
                        ' left over from earlier content are blanked.
                        values(rowIndex, columnIndex) = If(columnIndex < rows(rowIndex).Count, rows(rowIndex)(columnIndex), "")
                        columnIndex += 1
                    End While
                    rowIndex += 1
                End While

                ' The undo capture covers the whole resized range, not just the start cell.
                Dim undoContext = AddInUndoSupport.BeginRangeFeatureExecution("知识库 AI 表格写回", targetRange, AddInUndoSupport.LightweightUndoCaptureMode.ValuesOnly)

                Try
                    targetRange.Value2 = values
                Finally
                    AddInUndoSupport.CompleteFeatureExecution(undoContext)
                End Try

                ' Padded blanks are counted too, so a 2 by 3 table reports 6.
                Return BuildResult(True, "已写入表格。", rowCount * columnCount)
            Catch ex As Exception
                Return BuildResult(False, "表格写回失败：" & ex.Message)
            End Try
        End Function

        Private Shared Function ParseTsvTable(ByVal tsv As String) As List(Of List(Of String))
            Dim result As New List(Of List(Of String))()
            If String.IsNullOrWhiteSpace(tsv) Then
                Return result
            End If

            ' CRLF is replaced before lone CR, so "a\r\nb" becomes two lines rather than three.
            Dim normalized As String = tsv.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim lines As String() = normalized.Split(New String() {vbLf}, StringSplitOptions.None)
            For Each line As String In lines
                ' Blank lines, including trailing newlines and tab-only lines, add no row.
                If String.IsNullOrWhiteSpace(line) Then
                    Continue For
                End If

                ' StringSplitOptions.None keeps empty fields, so "a\t\tb" gives three cells.
                Dim row As New List(Of String)(line.Split(New String() {vbTab}, StringSplitOptions.None))
                result.Add(row)
            Next

            Return result
        End Function

        Private Shared Function BuildResult(ByVal success As Boolean, ByVal message As String, Optional ByVal writtenCount As Integer = 1) As String
            ' The JSON is built by concatenation, and only the message is escaped. On failure
            ' writtenCount is forced to 0; otherwise it defaults to 1 for a single cell.
            Return "{""type"":""writebackResult"",""success"":" & If(success, "true", "false") & ",""message"":""" & SiliconFlowApiClient.EscapeJson(message) & """,""writtenCount"":" & If(success, writtenCount.ToString(), "0") & "}"
        End Function
    End Class
End Namespace
