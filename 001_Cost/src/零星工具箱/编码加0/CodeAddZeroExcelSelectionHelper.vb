' Reads the active Excel selection into a CodeAddZeroSelectionInfo that holds only whether a Range
' is selected and its address. ReadSelectionInfo gets the selection and hands it to
' CreateSelectionInfo. Any failure, or a selection that is not a Range, returns the default info:
' HasSelection False and address "(无)".
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.编码加0
Public NotInheritable Class CodeAddZeroExcelSelectionHelper

    Private Sub New()
    End Sub

    Public Shared Function ReadSelectionInfo(ByVal app As Microsoft.Office.Interop.Excel.Application) As CodeAddZeroSelectionInfo
        If app Is Nothing Then Return New CodeAddZeroSelectionInfo()

        Try
            Return CreateSelectionInfo(TryCast(CType(app, Microsoft.Office.Interop.Excel._Application).Selection, Microsoft.Office.Interop.Excel.Range))
        Catch
            Return New CodeAddZeroSelectionInfo()
        End Try
    End Function

    Public Shared Function CreateSelectionInfo(ByVal rng As Microsoft.Office.Interop.Excel.Range) As CodeAddZeroSelectionInfo
        Dim info = New CodeAddZeroSelectionInfo()
        If rng Is Nothing Then Return info

        info.HasSelection = True

        Try
            ' The address is in relative A1 form, for example "A1:A20".
            info.SelectionAddress = rng.Address(False, False, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
        Catch
            info.SelectionAddress = "(无)"
        End Try

        Return info
    End Function

End Class
End Namespace
