' Opens the parameter-extract dialog without blocking Excel and keeps at most one instance through
' a shared field. The field is set when the dialog is created and cleared by its FormClosed
' handler, so calling Execute again brings the open dialog forward rather than opening a second
' one. ExtractSourceCellInfo records one source cell's sheet, position, address and text.
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

Namespace SELREREN.参数提取
Public Class ParameterExtractModule

    Private Shared _currentDialog As ParameterExtractWinFormsDialog

    Public Shared Sub Execute()
        Try
            ' Checking IsDisposed as well stops Execute from activating a dialog that was disposed
            ' but is still referenced.
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.Activate()
                Return
            End If

            Dim excelApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            _currentDialog = New ParameterExtractWinFormsDialog()
            _currentDialog.SetExcelApp(excelApp)

            ' Clearing the field on close lets the next Execute create a new dialog.
            AddHandler _currentDialog.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                                      _currentDialog = Nothing
                                                  End Sub

            _currentDialog.Show()
        Catch ex As Exception
            ' A failure while creating or showing the dialog is reported to the user here and does
            ' not reach the caller.
            MessageBox.Show($"参数提取失败：{ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
Friend Class ExtractSourceCellInfo
    Public Property WorksheetName As String
    Public Property Row As Integer
    Public Property Column As Integer
    Public Property Address As String
    Public Property SourceText As String
End Class
End Namespace
