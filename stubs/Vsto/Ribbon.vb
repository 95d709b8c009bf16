' Stand-in for the VSTO ribbon runtime (Microsoft.Office.Tools.Ribbon): the ribbon classes, the
' controls a ribbon builds (tab, group, button, menu) and their event arguments. A host shows the
' tabs from RibbonBase.Tabs, calls RibbonButton.PerformClick for a click, and redraws a control on
' its Changed event. IRibbonUI (Microsoft.Office.Core) is here because the Office stand-in has no
' ribbon types.
Option Strict On

Imports System.Drawing

Namespace Microsoft.Office.Core
    ''' <summary>
    ''' This interface has only three members, while Office's IRibbonUI also has
    ''' InvalidateControlMso, ActivateTabMso and ActivateTabQ.
    ''' </summary>
    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
        Sub ActivateTab(ControlID As String)
    End Interface
End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    Public Delegate Sub RibbonControlEventHandler(sender As Object, e As RibbonControlEventArgs)
    Public Delegate Sub RibbonUIEventHandler(sender As Object, e As RibbonUIEventArgs)

    Public Class RibbonControlEventArgs
        Inherits EventArgs
        Public Sub New(control As RibbonControl)
            Me.Control = control
        End Sub
        Public ReadOnly Property Control As RibbonControl
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
        Public Sub New(ribbonUI As Microsoft.Office.Core.IRibbonUI)
            Me.RibbonUI = ribbonUI
        End Sub
        Public ReadOnly Property RibbonUI As Microsoft.Office.Core.IRibbonUI
    End Class

    ''' <summary>The ribbons an add-in returns to the host from CreateRibbonObjects.</summary>
    Public Interface IRibbonExtension
        ''' <summary>The host calls this when it shows the ribbon; it raises Load.</summary>
        Sub OnLoad(ribbonUI As Microsoft.Office.Core.IRibbonUI)
    End Interface

    Public Class RibbonFactory
        Private ReadOnly _ribbons As New List(Of RibbonBase)()

        Friend Sub Register(ribbon As RibbonBase)
            _ribbons.Add(ribbon)
        End Sub

        Public ReadOnly Property Ribbons As IList(Of RibbonBase)
            Get
                Return _ribbons.AsReadOnly()
            End Get
        End Property

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function

        Public Function CreateRibbonMenu() As RibbonMenu
            Return New RibbonMenu()
        End Function
    End Class

    Public MustInherit Class RibbonBase
        Implements IRibbonExtension

        Public Event Load As RibbonUIEventHandler

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Register(Me)
        End Sub

        Public ReadOnly Property Factory As RibbonFactory
        Public ReadOnly Property Tabs As New List(Of RibbonTab)()
        Public Property Name As String = ""
        Public Property RibbonType As String = ""
        Public Property RibbonUI As Microsoft.Office.Core.IRibbonUI

        Public Sub OnLoad(ribbonUI As Microsoft.Office.Core.IRibbonUI) Implements IRibbonExtension.OnLoad
            Me.RibbonUI = ribbonUI
            RaiseEvent Load(Me, New RibbonUIEventArgs(ribbonUI))
        End Sub
    End Class

    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly _factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            _factory = factory
        End Sub

        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return _factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    Public MustInherit Class RibbonComponent
        Public Property Name As String = ""
    End Class

    Public MustInherit Class RibbonControl
        Inherits RibbonComponent

        Private _label As String = ""
        Private _enabled As Boolean = True
        Private _visible As Boolean = True

        ''' <summary>Raised when a shown property changes, so the host redraws the control.</summary>
        Public Event Changed As EventHandler

        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
                OnChanged()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                OnChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                OnChanged()
            End Set
        End Property

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonControl
        Public ReadOnly Property Groups As New List(Of RibbonGroup)()
    End Class

    Public Class RibbonGroup
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)()
    End Class

    Public Class RibbonButton
        Inherits RibbonControl

        Private _image As Image

        Public Event Click As RibbonControlEventHandler

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value
                OnChanged()
            End Set
        End Property

        Public Property ShowImage As Boolean

        ''' <summary>The host calls this when the user clicks the button.</summary>
        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    Public Class RibbonMenu
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)()
    End Class
End Namespace
