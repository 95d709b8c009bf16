Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Lingxing
''' <summary>
''' Test host for the 零星工具箱 jobs: a new Excel stand-in with one workbook, loaded into the add-in
''' the way Excel loads it, and an answer for every modal window opened while a step runs
''' (message boxes are answered Yes and their text kept; registered dialogs get their handler).
''' The add-in that was loaded before is put back on Dispose.
''' </summary>
Friend NotInheritable Class LingxingHost
    Implements IDisposable, IServiceProvider

    Public ReadOnly App As New Excel.Application()
    Public ReadOnly Book As Excel.Workbook
    Public ReadOnly Messages As New List(Of String)()
    Private ReadOnly _previousAddIn As Global.Cost.ThisAddIn = Global.Cost.Globals.ThisAddIn
    Private ReadOnly _previousFactory As Microsoft.Office.Tools.Excel.ApplicationFactory = Global.Cost.Globals.Factory
    Private ReadOnly _modalHandlers As New Dictionary(Of String, Action(Of Form))()
    Private ReadOnly _handled As New HashSet(Of Form)()
    Private WithEvents _timer As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        Book = App.Workbooks.Add()
        Dim addIn As New Global.Cost.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(), Me)
        Dim entryPoint As Microsoft.Office.Tools.IAddInEntryPoint = addIn
        entryPoint.Initialize()
        entryPoint.CreateRibbonObjects()
        _timer.Start()
    End Sub

    Public ReadOnly Property Sheet As Excel.Worksheet
        Get
            Return DirectCast(App.ActiveSheet, Excel.Worksheet)
        End Get
    End Property

    Private Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
        Return App
    End Function

    ''' <summary>Handler for a modal dialog, by the dialog's type name (the add-in keeps some Friend).</summary>
    Public Sub OnModal(typeName As String, handler As Action(Of Form))
        _modalHandlers(typeName) = handler
    End Sub

    ''' <summary>The one open form of type T (modeless feature dialogs are shown with Show).</summary>
    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function

    Public Shared Function OpenForm(typeName As String) As Form
        Return Application.OpenForms.Cast(Of Form)().Single(Function(f) f.GetType().Name = typeName)
    End Function

    Public Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    Public Shared Function Invoke(owner As Object, name As String, ParamArray args As Object()) As Object
        Return owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic).Invoke(owner, args)
    End Function

    ''' <summary>Clicks the dialog's button field by name.</summary>
    Public Shared Sub Click(owner As Object, buttonField As String)
        ClickButton(Field(Of Button)(owner, buttonField))
    End Sub

    Public Shared Sub ClickButton(button As Button)
        Invoke(button, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>The button with this text anywhere on the form (for buttons the form keeps in locals).</summary>
    Public Shared Function ButtonByText(parent As Control, text As String) As Button
        For Each child As Control In parent.Controls
            If TypeOf child Is Button AndAlso child.Text = text Then Return DirectCast(child, Button)
            Dim found = ButtonByText(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Pumps messages until the condition holds or the time runs out.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse _handled.Contains(f) Then Continue For
            _handled.Add(f)
            Dim handler As Action(Of Form) = Nothing
            If _modalHandlers.TryGetValue(f.GetType().Name, handler) Then
                handler(f)
            ElseIf f.GetType().Name.Contains("MessageBox") Then
                Dim texts = f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                    Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f)))
                Messages.Add(f.Text & "|" & String.Join("|", texts))
                f.DialogResult = DialogResult.Yes
            Else
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
        ' Work still posted to the UI thread (e.g. a finished background run) runs while the timer
        ' can still answer the message it shows.
        Application.DoEvents()
        _timer.Stop()
        Try
            App.DisplayAlerts = False
            App.Quit()
        Catch
        End Try
        Global.Cost.Globals.ThisAddIn = _previousAddIn
        If _previousFactory IsNot Nothing Then Global.Cost.Globals.Factory = _previousFactory
    End Sub
End Class
End Namespace
