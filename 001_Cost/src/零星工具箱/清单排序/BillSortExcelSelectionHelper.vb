' Reads Excel's current selection into a BillSortSelectionInfo without touching any form.
' ReadSelectionInfo fetches Application.Selection, casts it to a Range and hands it to
' CreateSelectionInfo, which fills in the flag and address. A missing application, a failed read
' or a selection that is not a Range all yield an empty info object instead of an exception.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace 零星工具箱.清单排序

'================================================================================
' BillSortExcelSelectionHelper
' 描述：封装不依赖窗体的 Excel 选区读取逻辑
'================================================================================
Public NotInheritable Class BillSortExcelSelectionHelper
    ''' <summary>
    ''' Private constructor, so the class is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function ReadSelectionInfo(app As Excel.Application) As BillSortSelectionInfo
        If app Is Nothing Then
            Return New BillSortSelectionInfo()
        End If

        Try
            ' TryCast gives Nothing for a non-Range selection, which CreateSelectionInfo then
            ' reports as no selection.
            Return CreateSelectionInfo(TryCast(CType(app, Excel._Application).Selection, Excel.Range))
        Catch
            Return New BillSortSelectionInfo()
        End Try
    End Function

    Public Shared Function CreateSelectionInfo(rng As Excel.Range) As BillSortSelectionInfo
        Dim info As New BillSortSelectionInfo()

        If rng Is Nothing Then
            Return info
        End If

        ' The flag is set before the address is read, so a failing Address call still counts as a
        ' selection, shown as "(无)".
        info.HasSelection = True
        Try
            ' Passing False, False gives a relative address such as A1:C5 rather than $A$1:$C$5.
            info.SelectionAddress = rng.Address(False, False)
        Catch
            info.SelectionAddress = "(无)"
        End Try

        Return info
    End Function

End Class

End Namespace
