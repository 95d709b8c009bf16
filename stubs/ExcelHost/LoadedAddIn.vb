' Stand-in for Excel's add-in loading (the VSTO loader): finds the AddInBase class in the add-in
' assembly, creates it with a factory and a service provider that hands out the Excel Application,
' then Initialize, ribbons, Startup, the COM automation object; Shutdown on close.
Option Strict On

Imports System.Reflection
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

Public NotInheritable Class LoadedAddIn
    Private Sub New()
    End Sub

    Public Property AddIn As AddInBase
    Public Property Factory As Microsoft.Office.Tools.Excel.ApplicationFactory
    Public Property Ribbons As RibbonBase()
    Public Property AutomationObject As Object

    Private NotInheritable Class HostServices
        Implements IServiceProvider
        Private ReadOnly _app As Excel.Application
        Public Sub New(app As Excel.Application)
            _app = app
        End Sub
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(Excel.Application), _app, Nothing)
        End Function
    End Class

    Public Shared Function Load(addInAssemblyPath As String, app As Excel.Application) As LoadedAddIn
        Return Load(Assembly.LoadFrom(addInAssemblyPath), app)
    End Function

    Public Shared Function Load(addInAssembly As Assembly, app As Excel.Application) As LoadedAddIn
        Dim addInType = addInAssembly.GetTypes().First(Function(t) GetType(AddInBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Dim loaded As New LoadedAddIn With {.Factory = New Microsoft.Office.Tools.Excel.ApplicationFactory()}
        loaded.AddIn = DirectCast(Activator.CreateInstance(addInType, loaded.Factory, New HostServices(app)), AddInBase)

        Dim entryPoint As IAddInEntryPoint = loaded.AddIn
        entryPoint.Initialize()
        loaded.Ribbons = entryPoint.CreateRibbonObjects().OfType(Of RibbonBase)().ToArray()
        entryPoint.FinishInitialization()
        loaded.AutomationObject = entryPoint.RequestComAddInAutomationService()
        Return loaded
    End Function

    ''' <summary>The add-in's task panes (one collection per add-in).</summary>
    Public ReadOnly Property TaskPanes As IEnumerable(Of CustomTaskPane)
        Get
            Return Factory.CustomTaskPanes.SelectMany(Function(c) c)
        End Get
    End Property

    Public Sub Shutdown()
        DirectCast(AddIn, IAddInEntryPoint).OnShutdown()
    End Sub
End Class
