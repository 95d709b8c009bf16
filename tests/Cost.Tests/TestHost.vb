Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The one test host of the test process: loads the add-in once the way Excel loads it (ThisAddIn on
''' an Excel stand-in application), keeps all data (%APPDATA% = XDG_CONFIG_HOME, %LOCALAPPDATA% =
''' XDG_DATA_HOME, the desktop, the SQLite store) in one temporary folder, starts the modal answerer
''' and the AI stand-in, and reaches private members of the add-in's forms and modules.
''' The area hosts inherit it and add only their own helpers.
''' </summary>
Friend Class TestHost
    Protected Sub New()
    End Sub

    Friend Shared ReadOnly CostAssembly As Assembly = GetType(Global.Cost.ThisAddIn).Assembly
    Private Const AnyMember As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
    Private Shared ReadOnly _loadLock As New Object()
    Private Shared _app As Excel.Application
    Private Shared _dataFolder As String
    Private Shared _aiServer As Process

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

    ''' <summary>The Excel application that Globals.ThisAddIn hands to the features (loaded on first use).</summary>
    Public Shared Function App() As Excel.Application
        SyncLock _loadLock
            If _app IsNot Nothing Then Return _app
            _dataFolder = Path.Combine(Path.GetTempPath(), "cost-tests-" & Guid.NewGuid().ToString("N"))
            ' Mono's file dialogs start on the desktop and stop on a message box when it is missing.
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Directory.CreateDirectory(Path.Combine(_dataFolder, "Desktop")).FullName)
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_dataFolder, "config"))
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_dataFolder, "local"))
            Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = Path.Combine(_dataFolder, "CostData.sqlite")
            Global.Cost.AppDataSqliteDatabase.DataFolderPathOverride = _dataFolder
            ModalAnswerer.StartWatching()
            If Global.Cost.Globals.ThisAddIn Is Nothing Then
                Dim created As New Global.Cost.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(), New HostServices(New Excel.Application()))
                Dim entryPoint As Microsoft.Office.Tools.IAddInEntryPoint = created
                entryPoint.Initialize()
                entryPoint.CreateRibbonObjects()
            End If
            _app = Global.Cost.Globals.ThisAddIn.Application
            Return _app
        End SyncLock
    End Function

    Public Shared ReadOnly Property DataFolder As String
        Get
            App()
            Return _dataFolder
        End Get
    End Property

    ''' <summary>A new empty folder under the run's data folder.</summary>
    Public Shared Function NewFolder(name As String) As String
        Return Directory.CreateDirectory(Path.Combine(DataFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))).FullName
    End Function

    ''' <summary>A path for this file name in a new empty folder.</summary>
    Public Shared Function TempFile(fileName As String) As String
        Return Path.Combine(NewFolder("files"), fileName)
    End Function

    ''' <summary>A new workbook; its first sheet gets the name (when given) and the rows (row 1 first), and is active.</summary>
    Public Shared Function NewBook(sheetName As String, ParamArray rows As Object()()) As Excel.Workbook
        Dim book As Excel.Workbook = App().Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        If sheetName IsNot Nothing Then sheet.Name = sheetName
        Fill(sheet, rows)
        CType(sheet, Excel._Worksheet).Activate()
        Return book
    End Function

    ''' <summary>The active first sheet of a new workbook, filled with the rows.</summary>
    Public Shared Function NewSheet(ParamArray rows As Object()()) As Excel.Worksheet
        Return CType(NewBook(Nothing, rows).Worksheets(1), Excel.Worksheet)
    End Function

    Public Shared Sub Fill(sheet As Excel.Worksheet, rows As Object()())
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then CType(sheet.Cells(r + 1, c + 1), Excel.Range).Value2 = rows(r)(c)
            Next
        Next
    End Sub

    Public Shared Function Text(sheet As Excel.Worksheet, row As Integer, col As Integer) As String
        Return Convert.ToString(CType(sheet.Cells(row, col), Excel.Range).Value2)
    End Function

    '---------------- AI stand-in ----------------

    ''' <summary>Starts stubs/AiServer (built beside the tests) once on a free loopback port and points the add-in at it through COST_AI_API_URL.</summary>
    Public Shared Sub StartAiServer()
        If _aiServer IsNot Nothing AndAlso Not _aiServer.HasExited Then Return
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(TestHost).Assembly.Location), "AiServer.exe")
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' stdin stays open while this test process lives; the server exits when it closes.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & port.ToString() & " --exit-on-stdin-close") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True, .CreateNoWindow = True}
        _aiServer = Process.Start(info)
        Dim started = _aiServer.StandardOutput.ReadLine()
        If started Is Nothing OrElse Not started.Contains("listening") Then Throw New InvalidOperationException("AiServer did not start: " & started)
        Environment.SetEnvironmentVariable("COST_AI_API_URL", "http://127.0.0.1:" & port.ToString())
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e)
                                                            Try
                                                                _aiServer.Kill()
                                                            Catch
                                                            End Try
                                                        End Sub
    End Sub

    '---------------- UI and private members ----------------

    ''' <summary>Runs the message loop until the condition holds (or the time runs out).</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 30000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(15)
        End While
        Return condition()
    End Function

    ''' <summary>The newest open form of type T.</summary>
    Public Shared Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().LastOrDefault()
    End Function

    Public Shared Function AllControls(parent As Control) As List(Of Control)
        Dim result As New List(Of Control)()
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(AllControls(child))
        Next
        Return result
    End Function

    Public Shared Function Field(Of T)(target As Object, name As String) As T
        Dim typ As Type = target.GetType()
        While typ IsNot Nothing
            Dim fi = typ.GetField(name, AnyMember)
            If fi IsNot Nothing Then Return CType(fi.GetValue(target), T)
            ' WithEvents fields are properties over a hidden field.
            Dim pi = typ.GetProperty(name, AnyMember Or BindingFlags.DeclaredOnly)
            If pi IsNot Nothing Then Return CType(pi.GetValue(target), T)
            typ = typ.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    Public Shared Sub SetField(target As Object, name As String, value As Object)
        Dim typ As Type = target.GetType()
        While typ IsNot Nothing
            Dim fi = typ.GetField(name, AnyMember)
            If fi IsNot Nothing Then fi.SetValue(target, value) : Return
            typ = typ.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Sub

    ''' <summary>A type of the add-in by its name under Cost (or its full name).</summary>
    Public Shared Function CostType(name As String) As Type
        Return CostAssembly.GetType(If(name.StartsWith("Cost."), name, "Cost." & name), True)
    End Function

    Public Shared Function GetShared(Of T)(typeName As String, name As String) As T
        Dim typ = CostType(typeName)
        Dim fi = typ.GetField(name, AnyMember)
        If fi IsNot Nothing Then Return CType(fi.GetValue(Nothing), T)
        Return CType(typ.GetProperty(name, AnyMember).GetValue(Nothing), T)
    End Function

    Public Shared Sub SetShared(typeName As String, name As String, value As Object)
        Dim typ = CostType(typeName)
        Dim prop = typ.GetProperty(name, AnyMember)
        If prop IsNot Nothing Then
            prop.SetValue(Nothing, value)
        Else
            typ.GetField(name, AnyMember).SetValue(Nothing, value)
        End If
    End Sub

    Public Shared Function CallShared(typeName As String, name As String, ParamArray args As Object()) As Object
        Return Invoke(CostType(typeName).GetMethods(AnyMember), Nothing, name, args)
    End Function

    ''' <summary>Calls a private method (e.g. a button's Click handler with sender and EventArgs).</summary>
    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Return Invoke(target.GetType().GetMethods(AnyMember), target, name, args)
    End Function

    Private Shared Function Invoke(methods As MethodInfo(), target As Object, name As String, args As Object()) As Object
        Dim mi = methods.First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(target, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    ''' <summary>Invokes a (sender, EventArgs) handler of a form.</summary>
    Public Shared Sub Click(target As Object, handlerName As String)
        [Call](target, handlerName, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Raises a control's Click the way a user click does, visible or not.</summary>
    Public Shared Sub RaiseClick(control As Control)
        [Call](control, "OnClick", EventArgs.Empty)
    End Sub
End Class

''' <summary>
''' Answers every modal window (message boxes, dialogs, file dialogs) of the test process, also ones
''' opened asynchronously, nested or while no test waits for them: a background thread watches the
''' open forms and posts each new modal one to its own thread, where the innermost ModalAnswerer in
''' use (or, when none is, a default one) answers it: Respond first, then a message box gets Yes for
''' a question (No when its text contains NoFor) and OK otherwise, a file dialog takes FilePath (or
''' is cancelled), any other dialog gets OK. Message-box texts are kept in Messages. A modal window
''' still open a minute after it was answered is closed, so a run fails instead of hanging.
''' </summary>
Friend NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private Shared ReadOnly _inUse As New List(Of ModalAnswerer)()
    Private Shared ReadOnly _fallback As New ModalAnswerer(False)
    Private Shared _watcher As Thread
    Private ReadOnly _failures As New List(Of Exception)()

    Public ReadOnly Messages As New List(Of String)()
    ''' <summary>Handles a modal form first; returns True when it did (set its result or drove it).</summary>
    Public Property Respond As Func(Of Form, Boolean)
    ''' <summary>Questions whose text contains this are answered No.</summary>
    Public Property NoFor As String
    ''' <summary>The file a file dialog is given.</summary>
    Public Property FilePath As String

    Public Sub New(Optional respond As Func(Of Form, Boolean) = Nothing)
        Me.New(True)
        Me.Respond = respond
    End Sub

    Private Sub New(use As Boolean)
        If Not use Then Return
        StartWatching()
        SyncLock _inUse
            _inUse.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>An answerer that gives each modal form the result the function returns.</summary>
    Public Shared Function Returning(result As Func(Of Form, DialogResult)) As ModalAnswerer
        Return New ModalAnswerer(Function(f)
                                     f.DialogResult = result(f)
                                     Return True
                                 End Function)
    End Function

    Friend Shared Sub StartWatching()
        SyncLock _inUse
            If _watcher IsNot Nothing Then Return
            _watcher = New Thread(AddressOf Watch) With {.IsBackground = True, .Name = "ModalAnswerer"}
            _watcher.Start()
        End SyncLock
    End Sub

    Private Shared Sub Watch()
        ' When each waiting form was handed on; one still open a minute later is closed.
        Dim posted As New Dictionary(Of Form, DateTime)()
        Do
            Thread.Sleep(50)
            Try
                Dim waiting = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.Visible AndAlso f.IsHandleCreated AndAlso Not f.IsDisposed AndAlso f.DialogResult = DialogResult.None).ToList()
                For Each gone In posted.Keys.Except(waiting).ToList()
                    posted.Remove(gone)
                Next
                For Each f In waiting
                    Dim since As DateTime
                    If Not posted.TryGetValue(f, since) Then
                        Dim answerer As ModalAnswerer
                        SyncLock _inUse
                            answerer = If(_inUse.Count > 0, _inUse(_inUse.Count - 1), _fallback)
                        End SyncLock
                        f.BeginInvoke(New Action(Sub() answerer.Answer(f)))
                        posted(f) = DateTime.UtcNow
                    ElseIf DateTime.UtcNow - since > TimeSpan.FromMinutes(1) Then
                        f.BeginInvoke(New Action(AddressOf f.Close))
                        posted(f) = DateTime.UtcNow
                    End If
                Next
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException
                ' The open forms changed while being read; the next round looks again.
            End Try
        Loop
    End Sub

    Private Sub Answer(f As Form)
        If f.IsDisposed OrElse Not f.Visible OrElse f.DialogResult <> DialogResult.None Then Return
        Const flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim textField = f.GetType().GetField("msgbox_text", flags)
        If textField IsNot Nothing Then Messages.Add(CStr(textField.GetValue(f)))
        Try
            If Respond IsNot Nothing AndAlso Respond(f) Then Return
        Catch ex As Exception
            _failures.Add(ex)
            f.DialogResult = DialogResult.Cancel
            Return
        End Try
        If textField IsNot Nothing Then
            Dim buttons = f.GetType().GetField("msgbox_buttons", flags)
            Dim kind = If(buttons Is Nothing, MessageBoxButtons.OK, CType(buttons.GetValue(f), MessageBoxButtons))
            Dim isQuestion = kind = MessageBoxButtons.YesNo OrElse kind = MessageBoxButtons.YesNoCancel
            Dim answerNo = isQuestion AndAlso Not String.IsNullOrEmpty(NoFor) AndAlso Messages.Last().Contains(NoFor)
            f.DialogResult = If(isQuestion, If(answerNo, DialogResult.No, DialogResult.Yes), DialogResult.OK)
        ElseIf f.GetType().Name = "DialogForm" AndAlso f.AcceptButton IsNot Nothing Then
            If FilePath Is Nothing Then
                f.DialogResult = DialogResult.Cancel
            Else
                TestHost.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FilePath
                f.AcceptButton.PerformClick()
            End If
        Else
            f.DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>Stops answering; a handler that failed fails the test here.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _inUse
            _inUse.Remove(Me)
        End SyncLock
        If _failures.Count > 0 Then ExceptionDispatchInfo.Capture(_failures(0)).Throw()
    End Sub
End Class
