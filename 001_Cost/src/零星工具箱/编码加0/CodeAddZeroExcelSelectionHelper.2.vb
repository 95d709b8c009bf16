' Reads the active Excel selection into a CodeAddZeroSelectionInfo; ReadSelectionInfo shields
' against a missing application or failed lookup and delegates to CreateSelectionInfo.
Imports Microsoft.Office.Interop.Excel

Namespace 零星工具箱.编码加0

    ''' <summary>
    ''' 读取 Excel 选区信息
    ''' </summary>
    Public NotInheritable Class CodeAddZeroExcelSelectionHelper
        Private Sub New()
        End Sub

        Public Shared Function ReadSelectionInfo(app As Microsoft.Office.Interop.Excel.Application) As CodeAddZeroSelectionInfo
            If app Is Nothing Then
                Return New CodeAddZeroSelectionInfo()
            End If

            Try
                ' A selection that is not a Range, such as a shape, becomes Nothing and so yields
                ' an empty info.
                Return CreateSelectionInfo(TryCast(app.Selection, Range))
            Catch
                Return New CodeAddZeroSelectionInfo()
            End Try
        End Function

        Public Shared Function CreateSelectionInfo(rng As Range) As CodeAddZeroSelectionInfo
            Dim info As New CodeAddZeroSelectionInfo()
            If rng Is Nothing Then
                Return info
            End If

            info.HasSelection = True
            Try
                ' Relative A1 form without dollar signs, e.g. B2:C5; if reading fails,
                ' HasSelection stays True with placeholder text.
                info.SelectionAddress = rng.Address(False, False, XlReferenceStyle.xlA1)
            Catch
                info.SelectionAddress = "(无)"
            End Try
            Return info
        End Function
    End Class
End Namespace
