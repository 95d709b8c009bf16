Imports System.Reflection
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Namespace WorksheetTests

''' <summary>
''' Loads the add-in the way the Excel host does (ThisAddIn on an Excel stand-in application),
''' keeps settings and the SQLite store in a temporary folder, builds workbooks from rows, and
''' reaches private members of the modules and dialogs.
''' </summary>
Friend NotInheritable Class WorksheetHost
    Private Sub New()
    End Sub

    Friend Shared ReadOnly CostAssembly As Assembly = GetType(Global.Cost.ThisAddIn).Assembly
    Private Shared _app As Excel.Application
    Private Shared _dataFolder As String
    Private Const AnyMember As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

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
        If _dataFolder Is Nothing Then
            _dataFolder = Path.Combine(Path.GetTempPath(), "worksheet-tests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(_dataFolder)
        End If
        ' %APPDATA% under Mono is XDG_CONFIG_HOME; the settings files and the SQLite store go there.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_dataFolder, "config"))
        Global.Cost.AppDataSqliteDatabase.DatabaseFilePathOverride = Path.Combine(_dataFolder, "CostData.sqlite")
        If _app IsNot Nothing Then Return _app

        Dim globalsType As Type = CostAssembly.GetType("Cost.Globals", True)
        Dim addIn As Object = globalsType.GetProperty("ThisAddIn", AnyMember).GetValue(Nothing)
        If addIn Is Nothing Then
            Dim created As New Global.Cost.ThisAddIn(New Microsoft.Office.Tools.Excel.ApplicationFactory(), New HostServices(New Excel.Application()))
            DirectCast(created, Microsoft.Office.Tools.IAddInEntryPoint).Initialize()
            addIn = created
        End If
        _app = CType(addIn.GetType().GetField("Application", AnyMember).GetValue(addIn), Excel.Application)
        Return _app
    End Function

    Public Shared ReadOnly Property DataFolder As String
        Get
            App()
            Return _dataFolder
        End Get
    End Property

    ''' <summary>A new empty folder under the run's data folder.</summary>
    Public Shared Function NewFolder(name As String) As String
        Dim folder = Path.Combine(DataFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>A new workbook; its first sheet gets the name and the rows (row 1 first), and is active.</summary>
    Public Shared Function NewBook(sheetName As String, ParamArray rows As Object()()) As Excel.Workbook
        Dim book As Excel.Workbook = App().Workbooks.Add()
        Dim sheet = CType(book.Worksheets(1), Excel.Worksheet)
        sheet.Name = sheetName
        Fill(sheet, rows)
        CType(sheet, Excel._Worksheet).Activate()
        Return book
    End Function

    ''' <summary>Adds a sheet after the last one and fills it.</summary>
    Public Shared Function AddSheet(book As Excel.Workbook, sheetName As String, ParamArray rows As Object()()) As Excel.Worksheet
        Dim sheet = CType(book.Worksheets.Add(After:=book.Worksheets(book.Worksheets.Count)), Excel.Worksheet)
        sheet.Name = sheetName
        Fill(sheet, rows)
        Return sheet
    End Function

    Public Shared Sub Fill(sheet As Excel.Worksheet, rows As Object()())
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then sheet.Cells(r + 1, c + 1).Value2 = rows(r)(c)
            Next
        Next
    End Sub

    Public Shared Function Text(sheet As Excel.Worksheet, row As Integer, col As Integer) As String
        Return Convert.ToString(CType(sheet.Cells(row, col), Excel.Range).Value2)
    End Function

    Public Shared Function Sheet(book As Excel.Workbook, name As String) As Excel.Worksheet
        For Each ws As Excel.Worksheet In book.Worksheets
            If ws.Name = name Then Return ws
        Next
        Return Nothing
    End Function

    Public Shared Function SheetNames(book As Excel.Workbook) As List(Of String)
        Dim names As New List(Of String)()
        For Each ws As Excel.Worksheet In book.Worksheets
            names.Add(ws.Name)
        Next
        Return names
    End Function

    ''' <summary>Closes every workbook the tests opened, without saving.</summary>
    Public Shared Sub CloseAll()
        For Each wb As Excel.Workbook In App().Workbooks.Cast(Of Excel.Workbook)().ToList()
            Try
                wb.Close(False)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A double-click on a cell as Excel reports it: the cell is selected, then SheetBeforeDoubleClick
    ''' is raised through the stand-in's raiser (as the host raises it). Returns Cancel.
    ''' </summary>
    Public Shared Function DoubleClick(cell As Excel.Range) As Boolean
        Dim ws = cell.Worksheet
        CType(ws, Excel._Worksheet).Activate()
        cell.Select()
        Return App().OnSheetBeforeDoubleClick(ws, cell)
    End Function

    Public Shared Function CostType(fullName As String) As Type
        Return CostAssembly.GetType(fullName, True)
    End Function

    Public Shared Function GetStatic(Of T)(typeName As String, name As String) As T
        Dim typ = CostType(typeName)
        Dim fi = typ.GetField(name, AnyMember)
        If fi IsNot Nothing Then Return CType(fi.GetValue(Nothing), T)
        Return CType(typ.GetProperty(name, AnyMember).GetValue(Nothing), T)
    End Function

    Public Shared Function CallStatic(typeName As String, name As String, ParamArray args As Object()) As Object
        Dim mi = CostType(typeName).GetMethods(AnyMember).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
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

    Public Shared Function [Call](target As Object, name As String, ParamArray args As Object()) As Object
        Dim mi = target.GetType().GetMethods(AnyMember).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return mi.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Invokes a (sender, EventArgs) handler of a form.</summary>
    Public Shared Sub Click(target As Object, handlerName As String)
        [Call](target, handlerName, Nothing, EventArgs.Empty)
    End Sub

    Public Shared Function AllControls(parent As Control) As List(Of Control)
        Dim result As New List(Of Control)()
        For Each child As Control In parent.Controls
            result.Add(child)
            result.AddRange(AllControls(child))
        Next
        Return result
    End Function
End Class

''' <summary>
''' Answers the modal windows a feature opens while a test runs: a WinForms timer on the test
''' thread closes each message box (Yes for a question, otherwise OK) and keeps its text. Respond
''' may handle a form first (return True when it did).
''' </summary>
Friend NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New Timer() With {.Interval = 100}
    Public ReadOnly Messages As New List(Of String)()
    Private ReadOnly _handled As New HashSet(Of Form)()
    Public Property Respond As Func(Of Form, Boolean)
    ''' <summary>Questions whose text contains this are answered No.</summary>
    Public Property NoFor As String

    Public Sub New(Optional respond As Func(Of Form, Boolean) = Nothing)
        Me.Respond = respond
        AddHandler _timer.Tick, AddressOf OnTick
        _timer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse f.DialogResult <> DialogResult.None OrElse Not f.Visible Then Continue For
            Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
            Dim textField = f.GetType().GetField("msgbox_text", flags)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(f)))
                Dim buttons = f.GetType().GetField("msgbox_buttons", flags)
                Dim kind = If(buttons Is Nothing, MessageBoxButtons.OK, CType(buttons.GetValue(f), MessageBoxButtons))
                Dim isQuestion = kind = MessageBoxButtons.YesNo OrElse kind = MessageBoxButtons.YesNoCancel
                Dim answerNo = isQuestion AndAlso Not String.IsNullOrEmpty(NoFor) AndAlso Messages.Last().Contains(NoFor)
                f.DialogResult = If(isQuestion, If(answerNo, DialogResult.No, DialogResult.Yes), DialogResult.OK)
            ElseIf _handled.Contains(f) Then
            ElseIf Respond IsNot Nothing AndAlso Respond(f) Then
                _handled.Add(f)
            Else
                f.DialogResult = DialogResult.OK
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
