' Reads the active Excel selection into a NumberToChineseSelectionInfo, and writes converted text
' back into the selection. ReadSelectionInfo fetches the selection and hands it to
' CreateSelectionInfo, which records the address and the value of the top-left cell.
' InsertTextToSelection checks its input before writing and reports the outcome as a
' NumberToChineseOperationResult instead of throwing.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.小写转大写
Public NotInheritable Class NumberToChineseExcelSelectionHelper

    Private Sub New()
    End Sub

    Public Shared Function ReadSelectionInfo(ByVal app As Microsoft.Office.Interop.Excel.Application) As NumberToChineseSelectionInfo
        If app Is Nothing Then Return New NumberToChineseSelectionInfo()

        ' Any COM failure gives the default info with HasSelection left False. So does a selection
        ' that is not a Range, such as a chart or shape, because TryCast then gives Nothing.
        Try
            Return CreateSelectionInfo(TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).Selection, Microsoft.Office.Interop.Excel.Range))
        Catch
            Return New NumberToChineseSelectionInfo()
        End Try
    End Function

    Public Shared Function CreateSelectionInfo(ByVal rng As Microsoft.Office.Interop.Excel.Range) As NumberToChineseSelectionInfo
        Dim info = New NumberToChineseSelectionInfo()
        If rng Is Nothing Then Return info

        info.HasSelection = True

        Try
            ' The address is in relative A1 style without dollar signs, so a selection from B2
            ' through C5 becomes "B2:C5".
            info.SelectionAddress = rng.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
        Catch
            info.SelectionAddress = "(无)"
        End Try

        Try
            ' Only the top-left cell is read, and the other cells of a multi-cell selection are
            ' ignored. For example, 1234.5 in that cell sets NumericValue to 1234.5 and
            ' SourceValueText to "1234.5".
            Dim sourceValue = CType(rng.Cells(1, 1), Microsoft.Office.Interop.Excel.Range).Value
            If sourceValue IsNot Nothing AndAlso IsNumeric(sourceValue) Then
                info.HasNumericValue = True
                info.NumericValue = CDec(sourceValue)
                info.SourceValueText = sourceValue.ToString()
            Else
                info.HasNumericValue = False
                info.SourceValueText = "(非数字)"
            End If
        Catch
            ' Reached when reading the cell or converting it with CDec fails, for instance for a
            ' number too large for Decimal.
            info.HasNumericValue = False
            info.SourceValueText = "-"
        End Try

        Return info
    End Function

    Public Shared Function InsertTextToSelection(ByVal app As Microsoft.Office.Interop.Excel.Application,
                                                 ByVal text As String) As NumberToChineseOperationResult
        ' Blank text is rejected before Excel is touched, using the same test as the view model's
        ' HasConvertedText.
        If String.IsNullOrWhiteSpace(text) Then
            Return NumberToChineseOperationResult.Fail("请先转换数字。", "提示", NumberToChineseMessageKind.Information)
        End If

        If app Is Nothing Then
            Return NumberToChineseOperationResult.Fail("未能获取 Excel 应用程序。", "错误", NumberToChineseMessageKind.Error)
        End If

        Try
            Dim targetCell = TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).Selection, Microsoft.Office.Interop.Excel.Range)
            If targetCell Is Nothing Then
                Return NumberToChineseOperationResult.Fail("请先选择一个单元格。", "提示", NumberToChineseMessageKind.Information)
            End If
            ' Assigning to a multi-cell Range writes the same text into every cell of the
            ' selection.
            targetCell.Value = text
            Return NumberToChineseOperationResult.Success("")
        Catch ex As Exception
            Return NumberToChineseOperationResult.Fail("插入失败：" & ex.Message, "错误", NumberToChineseMessageKind.Error)
        End Try
    End Function

End Class
End Namespace
