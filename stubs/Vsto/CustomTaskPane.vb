' Stand-in for the VSTO task panes (Microsoft.Office.Tools.CustomTaskPane and its collection).
' A pane only holds its control and settings; the host docks the visible panes, and listens to
' the collection's Changed event to lay them out again.
Option Strict On

Imports System.Windows.Forms
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools
    Public Class CustomTaskPane
        Private _visible As Boolean
        Private _width As Integer = 300
        Private _dockPosition As MsoCTPDockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
        Friend Owner As CustomTaskPaneCollection

        Public Event VisibleChanged As EventHandler

        ''' <summary>
        ''' The window argument is ignored, so the pane is tied to no document window; in VSTO, the
        ''' Add overload that takes a window binds the pane to that window.
        ''' </summary>
        Friend Sub New(control As UserControl, title As String, window As Object)
            Me.Control = control
            Me.Title = title
        End Sub

        Public ReadOnly Property Control As UserControl
        Public ReadOnly Property Title As String

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _visible = value Then Return
                _visible = value
                Owner?.NotifyChanged()
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                ' Any width is kept whatever the dock position, whereas VSTO throws when Width is
                ' set while the pane is docked at the top or bottom.
                _width = value
                Owner?.NotifyChanged()
            End Set
        End Property

        Public Property DockPosition As MsoCTPDockPosition
            Get
                Return _dockPosition
            End Get
            Set(value As MsoCTPDockPosition)
                _dockPosition = value
                Owner?.NotifyChanged()
            End Set
        End Property
    End Class

    Public Class CustomTaskPaneCollection
        Implements IEnumerable(Of CustomTaskPane), IDisposable

        Private ReadOnly _items As New List(Of CustomTaskPane)()

        ''' <summary>Raised when a pane is added, removed, shown, hidden or resized.</summary>
        Public Event Changed As EventHandler

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Return Add(control, title, Nothing)
        End Function

        Public Function Add(control As UserControl, title As String, window As Object) As CustomTaskPane
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            Dim pane As New CustomTaskPane(control, title, window) With {.Owner = Me}
            _items.Add(pane)
            NotifyChanged()
            Return pane
        End Function

        Public Function Remove(customTaskPane As CustomTaskPane) As Boolean
            If customTaskPane Is Nothing OrElse Not _items.Remove(customTaskPane) Then Return False
            customTaskPane.Owner = Nothing
            NotifyChanged()
            Return True
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Sub NotifyChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CustomTaskPane) Implements IEnumerable(Of CustomTaskPane).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each pane In _items.ToList()
                Remove(pane)
            Next
        End Sub
    End Class
End Namespace
