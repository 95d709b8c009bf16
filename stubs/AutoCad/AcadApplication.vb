' Stand-in for AutoCAD the program (not AutoCAD's code): a plain object with ProgId
' "AutoCAD.Application" holding one drawing, whose entities are read from the plain text file that
' the environment variable COST_ACAD_DRAWING names (format: see DrawingFile.vb).
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace AutoCadStandIn

    <ComVisible(True), ProgId("AutoCAD.Application")>
    Public Class AcadApplication
        Public Const DrawingSettingName As String = "COST_ACAD_DRAWING"

        Private ReadOnly _documents As New AcadDocuments()

        Public Sub New()
            Dim path As String = Environment.GetEnvironmentVariable(DrawingSettingName)
            If Not String.IsNullOrWhiteSpace(path) AndAlso IO.File.Exists(path) Then
                _documents.Add(New AcadDocument(path))
            End If
        End Sub

        Public ReadOnly Property Name As String = "AutoCAD"
        Public Property Visible As Boolean
        ''' <summary>
        ''' Always 0 in this stub, unlike AutoCAD, where HWND gives the handle of its main window.
        ''' </summary>
        Public ReadOnly Property HWND As Long = 0

        Public ReadOnly Property Documents As AcadDocuments
            Get
                Return _documents
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Return If(_documents.Count > 0, _documents.Item(0), Nothing)
            End Get
        End Property

        ''' <summary>The window last zoomed to: (xmin, ymin, xmax, ymax).</summary>
        Public Property LastZoomWindow As Double()

        ''' <summary>
        ''' Only records the corners in LastZoomWindow, unlike AutoCAD, whose ZoomWindow changes the
        ''' view shown in the drawing window.
        ''' </summary>
        Public Sub ZoomWindow(lowerLeft As Object, upperRight As Object)
            Dim a = DirectCast(lowerLeft, Double()), b = DirectCast(upperRight, Double())
            LastZoomWindow = {a(0), a(1), b(0), b(1)}
        End Sub
    End Class

    Public Class AcadDocuments
        Implements IEnumerable
        Private ReadOnly _items As New List(Of AcadDocument)()

        Friend Sub Add(doc As AcadDocument)
            _items.Add(doc)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As AcadDocument
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public Class AcadDocument
        Private ReadOnly _modelSpace As New AcadBlock("*Model_Space")
        Private ReadOnly _blocks As New AcadBlocks()
        Private ReadOnly _selectionSets As AcadSelectionSets
        Private ReadOnly _utility As AcadUtility
        Private _nextHandle As Integer = &H1000

        Friend Sub New(path As String)
            FullName = IO.Path.GetFullPath(path)
            Name = IO.Path.GetFileName(path)
            _selectionSets = New AcadSelectionSets(Me)
            Dim picks As New Queue(Of Double())()
            DrawingFile.Load(path, Me, _modelSpace, _blocks, picks)
            _utility = New AcadUtility(picks)
        End Sub

        Public ReadOnly Property FullName As String
        Public ReadOnly Property Name As String

        Public ReadOnly Property ModelSpace As AcadBlock
            Get
                Return _modelSpace
            End Get
        End Property

        Public ReadOnly Property Blocks As AcadBlocks
            Get
                Return _blocks
            End Get
        End Property

        Public ReadOnly Property SelectionSets As AcadSelectionSets
            Get
                Return _selectionSets
            End Get
        End Property

        Public ReadOnly Property Utility As AcadUtility
            Get
                Return _utility
            End Get
        End Property

        ''' <summary>
        ''' Searches model-space entities only, unlike AutoCAD, where HandleToObject finds any
        ''' object in the drawing database by its handle, including entities inside block
        ''' definitions.
        ''' </summary>
        Public Function HandleToObject(handle As String) As AcadEntity
            For Each ent As AcadEntity In _modelSpace
                If String.Equals(ent.Handle, handle, StringComparison.OrdinalIgnoreCase) Then Return ent
            Next
            Throw New COMException("Unknown handle: " & handle)
        End Function

        Friend Function NewHandle() As String
            _nextHandle += 1
            Return _nextHandle.ToString("X")
        End Function
    End Class

    ''' <summary>Prompts go to the console; GetPoint returns the drawing file's PICK points in turn,
    ''' then fails as a right-click/Esc does.</summary>
    Public Class AcadUtility
        Private ReadOnly _picks As Queue(Of Double())

        Friend Sub New(picks As Queue(Of Double()))
            _picks = picks
        End Sub

        Public Sub Prompt(message As String)
            Console.WriteLine("[AutoCAD] " & If(message, "").Trim())
        End Sub

        ''' <summary>
        ''' basePoint and promptText are ignored here, unlike AutoCAD, which shows the prompt and
        ''' draws a rubber-band line from the base point.
        ''' </summary>
        Public Function GetPoint(Optional basePoint As Object = Nothing, Optional promptText As String = "") As Object
            If _picks.Count = 0 Then Throw New COMException("User input is a keyword")
            Return _picks.Dequeue()
        End Function
    End Class

End Namespace
