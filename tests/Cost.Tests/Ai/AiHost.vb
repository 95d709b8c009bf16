Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace AiTests

''' <summary>
''' Test host for the knowledge/AI jobs: loads the add-in on the Excel stand-in the way the host
''' does, keeps all data (SQLite, settings, credentials, template store) in one temporary folder per
''' test run, starts stubs/AiServer on a free loopback port for the jobs that call the AI API, and
''' reaches private members of the forms.
''' </summary>
Friend NotInheritable Class AiHost
    Private Sub New()
    End Sub

    Private Shared ReadOnly CostAssembly As Assembly = GetType(Global.Cost.ThisAddIn).Assembly
    Private Shared _app As Excel.Application
    Private Shared _dataFolder As String
    Private Shared _server As Process
    Private Shared _serverUrl As String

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

    ''' <summary>The add-in's Excel application, with this run's data folder in force.</summary>
    Public Shared Function App() As Excel.Application
        If _dataFolder Is Nothing Then
            _dataFolder = Path.Combine(Path.GetTempPath(), "ai-tests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(_dataFolder)
        End If
        ' %APPDATA% / %LOCALAPPDATA% under Mono follow XDG_CONFIG_HOME / XDG_DATA_HOME.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_dataFolder, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_dataFolder, "local"))
        Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = Path.Combine(_dataFolder, "CostData.sqlite")
        Global.Cost.AppDataSqliteDatabase.DataFolderPathOverride = _dataFolder
        If _app IsNot Nothing Then Return _app

        Dim globalsType As Type = CostAssembly.GetType("Cost.Globals", True)
        Dim addIn As Object = globalsType.GetProperty("ThisAddIn", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing)
        If addIn Is Nothing Then
            Dim application As New Excel.Application()
            Dim created As New Global.Cost.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(), New HostServices(application))
            DirectCast(created, Microsoft.Office.Tools.IAddInEntryPoint).Initialize()
            addIn = created
        End If
        _app = CType(addIn.GetType().GetField("Application", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(addIn), Excel.Application)
        Return _app
    End Function

    Public Shared ReadOnly Property DataFolder As String
        Get
            App()
            Return _dataFolder
        End Get
    End Property

    Public Shared Function TempFile(fileName As String) As String
        Dim folder = Path.Combine(DataFolder, "files-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, fileName)
    End Function

    ''' <summary>A new workbook whose first sheet is active, filled row by row from 1.</summary>
    Public Shared Function NewSheet(ParamArray rows As Object()()) As Excel.Worksheet
        Dim book As Excel.Workbook = App().Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        CType(sheet, Excel._Worksheet).Activate()
        Fill(sheet, rows)
        Return sheet
    End Function

    Public Shared Sub Fill(sheet As Excel.Worksheet, rows As Object()())
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then CType(sheet.Cells(r + 1, c + 1), Excel.Range).Value2 = rows(r)(c)
            Next
        Next
    End Sub

    ''' <summary>Saves a one-sheet workbook with these rows as .xlsx and closes it.</summary>
    Public Shared Function SaveWorkbook(fileName As String, ParamArray rows As Object()()) As String
        Dim path = TempFile(fileName)
        Dim sheet = NewSheet(rows)
        Dim book = CType(sheet.Parent, Excel.Workbook)
        book.SaveAs(path)
        book.Close(False)
        Return path
    End Function

    Public Shared Function Text(sheet As Excel.Worksheet, row As Integer, col As Integer) As String
        Return Convert.ToString(CType(sheet.Cells(row, col), Excel.Range).Value2)
    End Function

    '---------------- AI stand-in ----------------

    ''' <summary>Starts stubs/AiServer once and points the add-in at it through COST_AI_API_URL.</summary>
    Public Shared Sub StartAiServer()
        If _server IsNot Nothing AndAlso Not _server.HasExited Then
            Environment.SetEnvironmentVariable("COST_AI_API_URL", _serverUrl)
            Return
        End If
        Dim exe = FindAiServerExe()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' stdin stays open while this test process lives; the server exits when it closes.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & port.ToString() & " --exit-on-stdin-close") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True, .CreateNoWindow = True}
        _server = Process.Start(info)
        Dim started = _server.StandardOutput.ReadLine()
        If started Is Nothing OrElse Not started.Contains("listening") Then Throw New InvalidOperationException("AiServer did not start: " & started)
        _serverUrl = "http://127.0.0.1:" & port.ToString()
        Environment.SetEnvironmentVariable("COST_AI_API_URL", _serverUrl)
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) StopAiServer()
    End Sub

    Public Shared Sub StopAiServer()
        Try
            If _server IsNot Nothing AndAlso Not _server.HasExited Then _server.Kill()
        Catch
        End Try
        _server = Nothing
    End Sub

    ''' <summary>AiServer.exe, copied beside this test build by the project reference.</summary>
    Private Shared Function FindAiServerExe() As String
        Return Path.Combine(Path.GetDirectoryName(GetType(AiHost).Assembly.Location), "AiServer.exe")
    End Function

    '---------------- UI helpers ----------------

    ''' <summary>Runs the message loop until the condition holds (or the time runs out).</summary>
    Public Shared Function Pump(condition As Func(Of Boolean), Optional timeoutMs As Integer = 30000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(15)
        End While
        Return condition()
    End Function

    Public Shared Function Field(Of T)(target As Object, name As String) As T
        Dim typ As Type = target.GetType()
        While typ IsNot Nothing
            Dim fi = typ.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If fi IsNot Nothing Then Return CType(fi.GetValue(target), T)
            typ = typ.BaseType
        End While
        Throw New MissingFieldException(target.GetType().Name, name)
    End Function

    Public Shared Function SharedField(Of T)(type As Type, name As String) As T
        Return CType(type.GetField(name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing), T)
    End Function

    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Dim mi = target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Raises a control's Click the way a user click does, visible or not.</summary>
    Public Shared Sub RaiseClick(control As Control)
        [Call](control, "OnClick", EventArgs.Empty)
    End Sub

    Public Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Dim result As New List(Of Control)()
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(AllControls(child))
        Next
        Return result
    End Function

    Public Shared Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function
End Class

''' <summary>
''' Answers modal windows (message boxes, modal dialogs) opened while a test runs: a WinForms timer
''' hands each one to Respond and records message-box texts.
''' </summary>
Friend NotInheritable Class ModalCloser
    Implements IDisposable

    Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 100}
    Public ReadOnly Messages As New List(Of String)()
    Public Property Respond As Func(Of Form, DialogResult) = Function(f) DialogResult.OK

    Public Sub New(Optional respond As Func(Of Form, DialogResult) = Nothing)
        If respond IsNot Nothing Then Me.Respond = respond
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse f.DialogResult <> DialogResult.None Then Continue For
            Dim textField = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If textField IsNot Nothing Then Messages.Add(CStr(textField.GetValue(f)))
            _timer.Stop()
            Try
                f.DialogResult = Respond(f)
            Finally
                _timer.Start()
            End Try
            Exit For
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
End Namespace

Namespace AiTests
''' <summary>Builds cost libraries straight into the SQLite store (the store the 成本库 panel saves to).</summary>
Friend NotInheritable Class LibraryData
    Private Sub New()
    End Sub

    Public Shared Sub Save(fileName As String, nodeName As String, headers As String(), ParamArray rows As String()())
        Dim data As New Global.Cost.知识库.成本库.CostLibraryData()
        If fileName IsNot Nothing Then
            Dim fileNode As New Global.Cost.知识库.成本库.FileNode With {.FileName = fileName}
            fileNode.Headers.AddRange(headers)
            Dim node As New Global.Cost.知识库.成本库.CostNode With {.Name = nodeName, .Level = 1, .FileName = fileName}
            For Each row In rows
                Dim item As New Global.Cost.知识库.成本库.CostItem()
                For i = 0 To headers.Length - 1
                    item(headers(i)) = If(i < row.Length, row(i), "")
                Next
                node.Items.Add(item)
            Next
            fileNode.RootNodes.Add(node)
            data.FileNodes.Add(fileNode)
            data.Headers.AddRange(headers)
            data.RootNodes.Add(node)
        End If
        Global.Cost.知识库.成本库.CostLibrarySqliteStore.SaveSnapshotState(New Global.Cost.知识库.成本库.LoadSnapshot With {
            .Data = data, .WritebackModeText = "MultiColumn", .HeaderRowIndex = 1})
    End Sub

    Public Shared Sub SaveEmpty()
        Save(Nothing, Nothing, New String() {})
    End Sub
End Class
End Namespace
