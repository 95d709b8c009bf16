Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace ShellTests

''' <summary>
''' The add-in loaded once per run as the Excel host loads it (ThisAddIn on an Excel stand-in
''' application), the portal stand-in started on 127.0.0.1, and access to dialogs' private members.
''' </summary>
Friend NotInheritable Class ShellHost
    Private Sub New()
    End Sub

    Private Shared ReadOnly CostAssembly As Assembly = GetType(Global.Cost.ThisAddIn).Assembly
    Private Const AllMembers As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared _portalPort As Integer
    Private Shared _releasesFolder As String

    Private Class HostServices
        Implements IServiceProvider
        Private ReadOnly _application As Excel.Application
        Public Sub New(application As Excel.Application)
            _application = application
        End Sub
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return _application
        End Function
    End Class

    ' The Excel application of the loaded add-in (loaded here when no test has yet).
    Public Shared Function App() As Excel.Application
        If Global.Cost.Globals.ThisAddIn Is Nothing Then
            Dim created As New Global.Cost.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(), New HostServices(New Excel.Application()))
            DirectCast(created, Microsoft.Office.Tools.IAddInEntryPoint).Initialize()
        End If
        Return Global.Cost.Globals.ThisAddIn.Application
    End Function

    Public Shared Function NewSheet() As Excel.Worksheet
        Dim book As Excel.Workbook = App().Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        CType(sheet, Excel._Worksheet).Activate()
        Return sheet
    End Function

    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "shell-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' The folder whose installers the portal stand-in offers.
    Public Shared ReadOnly Property ReleasesFolder As String
        Get
            If _releasesFolder Is Nothing Then _releasesFolder = TempFolder()
            Return _releasesFolder
        End Get
    End Property

    ' Runs stubs/PortalServer (built beside the tests) once, on a background thread of this
    ' process so it ends with the test run, serving ReleasesFolder.
    Public Shared Function PortalBaseUrl() As String
        If _portalPort = 0 Then
            Dim entryPoint = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(GetType(ShellHost).Assembly.Location), "PortalServer.exe")).EntryPoint
            For attempt = 1 To 5
                Dim port = New Random().Next(20000, 40000)
                Dim server As New Threading.Thread(Sub()
                                                       Try
                                                           entryPoint.Invoke(Nothing, New Object() {New String() {port.ToString(), ReleasesFolder}})
                                                       Catch
                                                           ' The port was taken; the next attempt picks another.
                                                       End Try
                                                   End Sub) With {.IsBackground = True}
                server.Start()
                If PumpUntil(Function() IsListening(port) OrElse Not server.IsAlive) AndAlso server.IsAlive Then
                    _portalPort = port
                    Exit For
                End If
            Next
        End If
        Return "http://127.0.0.1:" & _portalPort.ToString()
    End Function

    Private Shared Function IsListening(port As Integer) As Boolean
        Try
            Using client As New Net.Sockets.TcpClient()
                client.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function GetShared(typeName As String, memberName As String) As Object
        Dim t As Type = CostAssembly.GetType("Cost." & typeName, True)
        Dim prop = t.GetProperty(memberName, AllMembers)
        Return If(prop IsNot Nothing, prop.GetValue(Nothing), t.GetField(memberName, AllMembers).GetValue(Nothing))
    End Function

    Public Shared Sub SetShared(typeName As String, memberName As String, value As Object)
        Dim t As Type = CostAssembly.GetType("Cost." & typeName, True)
        Dim prop = t.GetProperty(memberName, AllMembers)
        If prop IsNot Nothing Then
            prop.SetValue(Nothing, value)
        Else
            t.GetField(memberName, AllMembers).SetValue(Nothing, value)
        End If
    End Sub

    Public Shared Function Field(Of T)(target As Object, name As String) As T
        Dim typ As Type = target.GetType()
        While typ IsNot Nothing
            Dim fi = typ.GetField(name, AllMembers)
            If fi IsNot Nothing Then Return CType(fi.GetValue(target), T)
            typ = typ.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    ''' <summary>Calls a private method (e.g. a button's Click handler with sender and EventArgs).</summary>
    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Dim mi = target.GetType().GetMethods(AllMembers).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Shared Sub Click(target As Object, handlerName As String)
        [Call](target, handlerName, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Pumps the message loop until the condition holds or the time is up.</summary>
    Public Shared Function PumpUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return True
    End Function
End Class

''' <summary>
''' Answers the modal windows a job opens during a test: a WinForms timer on the test thread hands
''' each modal form to Handle (which returns its result) and records message-box texts.
''' </summary>
Friend NotInheritable Class ModalCloser
    Implements IDisposable

    Private ReadOnly _timer As New Timer() With {.Interval = 100}
    Private ReadOnly _handle As Func(Of Form, DialogResult)
    Public ReadOnly Messages As New List(Of String)()

    Public Sub New(Optional handle As Func(Of Form, DialogResult) = Nothing)
        _handle = If(handle, Function(f) DialogResult.OK)
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse f.DialogResult <> DialogResult.None Then Continue For
            Dim textField = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(f)))
                f.DialogResult = DialogResult.OK
            Else
                f.DialogResult = _handle(f)
            End If
            Exit For
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
End Namespace
