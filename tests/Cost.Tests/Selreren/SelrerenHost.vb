Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace SelrerenTests

''' <summary>
''' Loads the add-in once per test run the way the Excel host does (ThisAddIn on an Excel
''' stand-in application), points its data files at a temporary folder, and reaches the
''' dialogs' private members.
''' </summary>
Friend NotInheritable Class SelrerenHost
    Private Sub New()
    End Sub

    Private Shared ReadOnly CostAssembly As Assembly = GetType(Global.Cost.ThisAddIn).Assembly
    Private Shared _app As Excel.Application
    Private Shared _dataFolder As String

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

    ''' <summary>The Excel application that Globals.ThisAddIn hands to the features.</summary>
    Public Shared Function App() As Excel.Application
        If _app IsNot Nothing Then Return _app

        _dataFolder = Path.Combine(Path.GetTempPath(), "selreren-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(_dataFolder)
        ' Mono's file dialogs fall back to the desktop folder and stop on a message box when it is missing.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Desktop"))
        ' %APPDATA% under Mono is XDG_CONFIG_HOME; the settings and formula files go there.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dataFolder)
        SetShared("AppDataSqliteDatabase", "DatabaseFilePathOverride", Path.Combine(_dataFolder, "CostData.sqlite"))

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

    ''' <summary>A new workbook whose first sheet is active.</summary>
    Public Shared Function NewSheet(Optional name As String = Nothing) As Excel.Worksheet
        Dim book As Excel.Workbook = App().Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        If name IsNot Nothing Then sheet.Name = name
        CType(sheet, Excel._Worksheet).Activate()
        Return sheet
    End Function

    Public Shared Function TempFile(fileName As String) As String
        Return Path.Combine(DataFolder, Guid.NewGuid().ToString("N") & "-" & fileName)
    End Function

    Public Shared Sub SetShared(typeName As String, memberName As String, value As Object)
        Dim t As Type = CostAssembly.GetType("Cost." & typeName, True)
        Dim flags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim prop = t.GetProperty(memberName, flags)
        If prop IsNot Nothing Then
            prop.SetValue(Nothing, value)
        Else
            t.GetField(memberName, flags).SetValue(Nothing, value)
        End If
    End Sub

    Public Shared Function GetShared(Of T)(typeName As String, memberName As String) As T
        Dim typ As Type = CostAssembly.GetType("Cost." & typeName, True)
        Dim flags = BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
        Return CType(typ.GetField(memberName, flags).GetValue(Nothing), T)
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

    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Dim mi = target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Invokes a button handler of the form (sender, EventArgs).</summary>
    Public Shared Sub Click(target As Object, handlerName As String)
        [Call](target, handlerName, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>All controls under a parent, depth first.</summary>
    Public Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Dim result As New List(Of Control)()
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(AllControls(child))
        Next
        Return result
    End Function
End Class

''' <summary>
''' Answers the modal windows that a feature opens while a test runs: a WinForms timer on the
''' test thread closes each message box (Yes for a question, otherwise OK, unless Respond says
''' otherwise) and keeps its text, and fills a file dialog's name box with FilePath and accepts it.
''' </summary>
Friend NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer() With {.Interval = 100}
    Public ReadOnly Messages As New List(Of String)()
    Public Property Respond As Func(Of Form, DialogResult)
    Public Property FilePath As String

    Public Sub New(Optional respond As Func(Of Form, DialogResult) = Nothing)
        Me.Respond = respond
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse f.DialogResult <> DialogResult.None OrElse Not f.Visible Then Continue For
            Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
            Dim textField = f.GetType().GetField("msgbox_text", flags)
            If textField IsNot Nothing Then Messages.Add(CStr(textField.GetValue(f)))
            If Respond IsNot Nothing Then
                f.DialogResult = Respond(f)
            ElseIf f.GetType().Name = "DialogForm" AndAlso f.AcceptButton IsNot Nothing Then
                Dim nameBox = SelrerenHost.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                nameBox.Text = FilePath
                f.AcceptButton.PerformClick()
            Else
                Dim buttons = f.GetType().GetField("msgbox_buttons", flags)
                Dim kind = If(buttons Is Nothing, MessageBoxButtons.OK, CType(buttons.GetValue(f), MessageBoxButtons))
                f.DialogResult = If(kind = MessageBoxButtons.YesNo OrElse kind = MessageBoxButtons.YesNoCancel, DialogResult.Yes, DialogResult.OK)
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
