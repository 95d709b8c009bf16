' Reads the current Excel selection into an AlternateRowInsertSelectionInfo snapshot and absorbs
' COM failures, so callers get an info object back instead of an exception. ReadSelectionInfo
' casts the application's selection to a Range and passes it to CreateSelectionInfo.
' CreateSelectionInfo fills in the sheet name, the address, whether the selection is contiguous,
' and the row span. When a contiguous selection covers every row of the sheet,
' NormalizeWholeColumnSelection narrows the start and count to the used range before the end row
' is computed. Multi-area selections record only a summed row count.
Imports Microsoft.Office.Interop.Excel
Namespace 零星工具箱.批量处理.批量隔行插行
Public NotInheritable Class AlternateRowInsertExcelSelectionHelper
    Private Sub New()
    End Sub

    Public Shared Function ReadSelectionInfo(app As Microsoft.Office.Interop.Excel.Application) As AlternateRowInsertSelectionInfo
        If app Is Nothing Then
            Return New AlternateRowInsertSelectionInfo()
        End If

        Try
            ' A selection that is not a Range, such as a chart or shape, casts to Nothing and
            ' yields a snapshot with HasSelection False.
            Return CreateSelectionInfo(TryCast(app.Selection, Microsoft.Office.Interop.Excel.Range))
        Catch
            Return New AlternateRowInsertSelectionInfo()
        End Try
    End Function

    Public Shared Function CreateSelectionInfo(rng As Microsoft.Office.Interop.Excel.Range) As AlternateRowInsertSelectionInfo
        Dim info As New AlternateRowInsertSelectionInfo()
        If rng Is Nothing Then
            Return info
        End If

        ' HasSelection is set before any COM read, so it stays True even if every read below
        ' fails.
        info.HasSelection = True

        Try
            info.WorksheetName = If(rng.Worksheet Is Nothing, "", rng.Worksheet.Name)
        Catch
            info.WorksheetName = ""
        End Try

        Try
            ' Relative A1 address without dollar signs, e.g. A1:C10, which becomes Sheet1!A1:C10
            ' when the sheet name is known.
            Dim rangeAddress As String = rng.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
            If Not String.IsNullOrWhiteSpace(info.WorksheetName) Then
                info.SelectionAddress = info.WorksheetName & "!" & rangeAddress
            Else
                info.SelectionAddress = rangeAddress
            End If
        Catch
            info.SelectionAddress = "(无)"
        End Try

        ' If Areas cannot be read, the selection is treated as a single contiguous area.
        Dim areasCount As Integer = 1
        Try
            areasCount = rng.Areas.Count
        Catch
            areasCount = 1
        End Try

        info.IsContinuousSelection = areasCount <= 1
        If info.IsContinuousSelection Then
            Try
                info.StartRowIndex = rng.Row
                info.SelectedRowCount = rng.Rows.Count
                ' This must run after SelectedRowCount is read and before EndRowIndex is computed,
                ' because it may replace both start and count. For example, a whole-column
                ' selection with used range A3:D12 gives start 3, count 10 and end 12.
                NormalizeWholeColumnSelection(rng, info)
                info.EndRowIndex = info.StartRowIndex + info.SelectedRowCount - 1
            Catch
                ' Any failure resets all three row fields to zero, which the view model then
                ' rejects as having no rows to process.
                info.StartRowIndex = 0
                info.SelectedRowCount = 0
                info.EndRowIndex = 0
            End Try
        Else
            Dim totalRows As Long = 0
            Try
                For Each area As Microsoft.Office.Interop.Excel.Range In rng.Areas
                    totalRows += area.Rows.Count
                Next
            Catch
                totalRows = 0
            End Try

            ' Start and end rows keep their defaults here; only the summed count across areas is
            ' stored.
            info.SelectedRowCount = totalRows
        End If

        Return info
    End Function

    Private Shared Sub NormalizeWholeColumnSelection(rng As Microsoft.Office.Interop.Excel.Range, info As AlternateRowInsertSelectionInfo)
        If rng Is Nothing OrElse info Is Nothing Then
            Return
        End If

        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            ws = rng.Worksheet
        Catch
            ws = Nothing
        End Try

        If ws Is Nothing Then
            Return
        End If

        ' Falls back to the current worksheet row limit when Rows.Count cannot be read.
        Dim sheetRows As Long = 1048576
        Try
            sheetRows = ws.Rows.Count
        Catch
        End Try

        ' Only a selection spanning every sheet row is narrowed; partial selections keep their own
        ' span.
        If info.SelectedRowCount < sheetRows Then
            Return
        End If

        Dim usedRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            usedRange = ws.UsedRange
        Catch
            usedRange = Nothing
        End Try

        If usedRange Is Nothing Then
            Return
        End If

        ' If Row succeeds but Rows.Count fails, the start comes from the used range while the
        ' count stays at the full sheet height.
        Try
            info.StartRowIndex = usedRange.Row
            info.SelectedRowCount = usedRange.Rows.Count
        Catch
        End Try
    End Sub
End Class
End Namespace
