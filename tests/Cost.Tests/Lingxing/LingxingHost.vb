Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Lingxing
''' <summary>
''' A test of the 零星工具箱 jobs: a new workbook in the shared host's Excel stand-in, and an answer
''' for every modal window opened while a step runs (message boxes are answered and their text kept;
''' registered dialogs get their handler, other dialogs are cancelled). Dispose closes the forms
''' the step left open and the workbook.
''' </summary>
Friend NotInheritable Class LingxingHost
    Inherits TestHost
    Implements IDisposable

    Public ReadOnly Book As Excel.Workbook = App().Workbooks.Add()
    Private ReadOnly _modalHandlers As New Dictionary(Of String, Action(Of Form))()
    Private ReadOnly _answerer As New ModalAnswerer(AddressOf Respond)

    Public ReadOnly Property Sheet As Excel.Worksheet
        Get
            Return DirectCast(App().ActiveSheet, Excel.Worksheet)
        End Get
    End Property

    Public ReadOnly Property Messages As List(Of String)
        Get
            Return _answerer.Messages
        End Get
    End Property

    ''' <summary>Handler for a modal dialog, by the dialog's type name (the add-in keeps some Friend).</summary>
    Public Sub OnModal(typeName As String, handler As Action(Of Form))
        _modalHandlers(typeName) = handler
    End Sub

    Private Function Respond(f As Form) As Boolean
        Dim handler As Action(Of Form) = Nothing
        If _modalHandlers.TryGetValue(f.GetType().Name, handler) Then
            handler(f)
        ElseIf f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing Then
            f.DialogResult = DialogResult.Cancel
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>Clicks the dialog's button field by name.</summary>
    Public Shared Sub ClickField(owner As Object, buttonField As String)
        RaiseClick(Field(Of Button)(owner, buttonField))
    End Sub

    ''' <summary>The button with this text anywhere on the form (for buttons the form keeps in locals).</summary>
    Public Shared Function ButtonByText(parent As Control, text As String) As Button
        Return AllControls(parent).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
        ' Work still posted to the UI thread (e.g. a finished background run) runs while this host
        ' still answers the message it shows.
        Application.DoEvents()
        _answerer.Dispose()
        Try
            Book.Close(False)
        Catch
        End Try
    End Sub
End Class
End Namespace
