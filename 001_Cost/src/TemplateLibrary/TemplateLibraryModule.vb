' Opens the template library dialog as a single modeless window. If a live dialog already exists,
' it is brought forward and no second one is created. The FormClosed handler clears the field, so
' the next call builds a fresh dialog. Any failure while doing this is reported in an error
' message box.
Imports System.Windows.Forms

Namespace TemplateLibrary
Friend Module TemplateLibraryModule

    Private _currentDialog As TemplateLibraryWinFormsDialog

    Public Sub Execute()
        Try
            If _currentDialog IsNot Nothing AndAlso Not _currentDialog.IsDisposed Then
                _currentDialog.BringToFrontAsTopMost()
                Return
            End If

            Dim excelApp = Globals.ThisAddIn.Application
            _currentDialog = New TemplateLibraryWinFormsDialog(excelApp)
            ' The lambda reads the module field when it runs, so it clears whichever dialog is
            ' current at close time.
            AddHandler _currentDialog.FormClosed, Sub(sender, e) _currentDialog = Nothing
            _currentDialog.Show()
            _currentDialog.BringToFrontAsTopMost()
        Catch ex As Exception
            MessageBox.Show(TextFromCodes(25171, 24320, 27169, 26495, 24211, 22833, 36133, 65306) & ex.Message, TextFromCodes(27169, 26495, 24211), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a string by turning each integer into one UTF-16 character with ChrW, in the order
    ''' given.
    ''' </summary>
    Private Function TextFromCodes(ParamArray codes As Integer()) As String
        Dim chars(codes.Length - 1) As Char
        For codeIndex = 0 To codes.Length - 1
            chars(codeIndex) = ChrW(codes(codeIndex))
        Next
        Return New String(chars)
    End Function

End Module
End Namespace
