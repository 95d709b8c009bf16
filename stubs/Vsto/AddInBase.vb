' Stand-in for the VSTO add-in runtime (Microsoft.Office.Tools.AddInBase and the Excel application
' factory): a host (stubs/ExcelHost) creates the add-in with a factory and a service provider that
' hands out the Excel Application, then drives it through IAddInEntryPoint.
Option Strict On

Namespace Microsoft.Office.Tools
    ''' <summary>What the host calls on a loaded add-in, in this order.</summary>
    Public Interface IAddInEntryPoint
        Sub Initialize()
        Function CreateRibbonObjects() As Ribbon.IRibbonExtension()
        Sub FinishInitialization()
        Function RequestComAddInAutomationService() As Object
        Sub OnShutdown()
    End Interface

    Public MustInherit Class AddInBase
        Implements IAddInEntryPoint

        Private ReadOnly _serviceProvider As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Microsoft.Office.Tools.Excel.ApplicationFactory, serviceProvider As IServiceProvider)
            _serviceProvider = serviceProvider
        End Sub

        Protected Function GetHostItem(Of T)(type As Type, primaryCookie As String) As T
            Return CType(_serviceProvider.GetService(type), T)
        End Function

        Protected Overridable Sub Initialize() Implements IAddInEntryPoint.Initialize
        End Sub

        Protected Overridable Function CreateRibbonObjects() As Ribbon.IRibbonExtension() Implements IAddInEntryPoint.CreateRibbonObjects
            Return New Ribbon.IRibbonExtension() {}
        End Function

        Protected Overridable Sub FinishInitialization() Implements IAddInEntryPoint.FinishInitialization
            OnStartup()
        End Sub

        Protected Overridable Function RequestComAddInAutomationService() As Object Implements IAddInEntryPoint.RequestComAddInAutomationService
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown() Implements IAddInEntryPoint.OnShutdown
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Excel
    ''' <summary>Hands the add-in its ribbon factory and task-pane collection.</summary>
    Public Class ApplicationFactory
        Private ReadOnly _ribbonFactory As New Microsoft.Office.Tools.Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function

        ''' <summary>The host reads the add-in's panes here to dock them.</summary>
        Public ReadOnly Property CustomTaskPanes As New List(Of Microsoft.Office.Tools.CustomTaskPaneCollection)()

        Public Function CreateCustomTaskPaneCollection(host As Object, container As Object, primaryCookie As String, identifier As String, containerComponent As Object) As Microsoft.Office.Tools.CustomTaskPaneCollection
            Dim panes As New Microsoft.Office.Tools.CustomTaskPaneCollection()
            CustomTaskPanes.Add(panes)
            Return panes
        End Function
    End Class
End Namespace
