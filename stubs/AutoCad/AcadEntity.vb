' Stand-in for AutoCAD's drawing entities (not AutoCAD's code): the geometry a line of the drawing
' file gives, with the read-only measures (Length, Area, ArcLength, Measurement) computed from it.
Imports System.Collections

Namespace AutoCadStandIn

    Public Class AcadEntity
        Friend Points As New List(Of Double())()
        Friend Radius As Double
        Friend StartAngle As Double
        Friend EndAngle As Double
        Friend AreaValue As Double = Double.NaN
        Friend Owner As AcadBlock

        Public Property ObjectName As String = ""
        Public Property Handle As String = ""
        Public Property Layer As String = "0"
        Public Property Color As Integer = 256
        Public Property Closed As Boolean
        Public Property TextString As String = ""
        Public Property TextOverride As String = ""
        Public Property Height As Double = 2.5
        Public Property Name As String = ""
        Public Property EffectiveName As String = ""
        Public Property Highlighted As Boolean
        Friend Attributes As New List(Of AcadEntity)()
        Friend MeasurementValue As Double = Double.NaN

        Public ReadOnly Property TextHeight As Double
            Get
                Return Height
            End Get
        End Property

        ''' <summary>Polyline/line length (closing segment included when Closed).</summary>
        Public ReadOnly Property Length As Double
            Get
                If ObjectName = "AcDbCircle" Then Return 2 * Math.PI * Radius
                If ObjectName = "AcDbArc" Then Return ArcLength
                Dim total As Double = 0
                For i As Integer = 1 To Points.Count - 1
                    total += Distance(Points(i - 1), Points(i))
                Next
                If Closed AndAlso Points.Count > 2 Then total += Distance(Points(Points.Count - 1), Points(0))
                Return total
            End Get
        End Property

        Public ReadOnly Property ArcLength As Double
            Get
                Dim sweep As Double = EndAngle - StartAngle
                If sweep <= 0 Then sweep += 360
                Return Radius * sweep * Math.PI / 180
            End Get
        End Property

        ''' <summary>Circle πr², a given area, or the shoelace area of the outline.</summary>
        Public ReadOnly Property Area As Double
            Get
                If ObjectName = "AcDbCircle" Then Return Math.PI * Radius * Radius
                If Not Double.IsNaN(AreaValue) Then Return AreaValue
                Dim sum As Double = 0
                For i As Integer = 0 To Points.Count - 1
                    Dim a = Points(i), b = Points((i + 1) Mod Points.Count)
                    sum += a(0) * b(1) - b(0) * a(1)
                Next
                Return Math.Abs(sum) / 2
            End Get
        End Property

        ''' <summary>A dimension's measured distance: given, or between its two points.</summary>
        Public ReadOnly Property Measurement As Double
            Get
                If Not Double.IsNaN(MeasurementValue) Then Return MeasurementValue
                If Points.Count >= 2 Then Return Distance(Points(0), Points(1))
                Return 0
            End Get
        End Property

        Public ReadOnly Property Center As Object
            Get
                Dim mn As Object = Nothing, mx As Object = Nothing
                GetBoundingBox(mn, mx)
                Dim a = DirectCast(mn, Double()), b = DirectCast(mx, Double())
                Return New Double() {(a(0) + b(0)) / 2, (a(1) + b(1)) / 2, 0}
            End Get
        End Property

        Public Function HasAttributes() As Boolean
            Return Attributes.Count > 0
        End Function

        Public Function GetAttributes() As Object
            Return Attributes.Cast(Of Object)().ToArray()
        End Function

        Public Sub GetBoundingBox(ByRef minPoint As Object, ByRef maxPoint As Object)
            Dim pts As New List(Of Double())(Points)
            ' An arc gets the box of its whole circle here, whereas AutoCAD bounds only the swept
            ' part: for centre 0,0, radius 100, start 0 and end 90 this gives
            ' (-100,-100)-(100,100) instead of (0,0)-(100,100).
            If ObjectName = "AcDbCircle" OrElse ObjectName = "AcDbArc" Then
                Dim c = Points(0)
                pts = New List(Of Double()) From {New Double() {c(0) - Radius, c(1) - Radius}, New Double() {c(0) + Radius, c(1) + Radius}}
            ElseIf (ObjectName = "AcDbText" OrElse ObjectName = "AcDbMText") AndAlso Points.Count = 1 Then
                ' Text runs right from its insertion point: width ≈ 0.8 × height per character.
                Dim p = Points(0)
                pts.Add(New Double() {p(0) + Math.Max(1, If(TextString, "").Length) * Height * 0.8, p(1) + Height})
            End If
            If pts.Count = 0 Then pts.Add(New Double() {0, 0})
            minPoint = New Double() {pts.Min(Function(p) p(0)), pts.Min(Function(p) p(1)), 0}
            maxPoint = New Double() {pts.Max(Function(p) p(0)), pts.Max(Function(p) p(1)), 0}
        End Sub

        Public Sub Highlight(highlightFlag As Boolean)
            Highlighted = highlightFlag
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, unlike AutoCAD, whose Update redraws the entity on screen.
        ''' </summary>
        Public Sub Update()
        End Sub

        Public Sub Delete()
            If Owner IsNot Nothing Then Owner.Remove(Me)
        End Sub

        Private Shared Function Distance(a As Double(), b As Double()) As Double
            Return Math.Sqrt((a(0) - b(0)) ^ 2 + (a(1) - b(1)) ^ 2)
        End Function
    End Class

    ''' <summary>Model space or a block definition: an ordered list of entities.</summary>
    Public Class AcadBlock
        Implements IEnumerable
        Private ReadOnly _items As New List(Of AcadEntity)()
        Friend Document As AcadDocument

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As AcadEntity
            Get
                Return _items(index)
            End Get
        End Property

        Friend Sub Add(ent As AcadEntity)
            ent.Owner = Me
            _items.Add(ent)
        End Sub

        Friend Sub Remove(ent As AcadEntity)
            _items.Remove(ent)
        End Sub

        ''' <summary>Adds a lightweight polyline from a flat x,y array.</summary>
        Public Function AddLightWeightPolyline(vertices As Object) As AcadEntity
            Dim flat = DirectCast(vertices, Double())
            Dim ent As New AcadEntity() With {.ObjectName = "AcDbPolyline", .Handle = Document.NewHandle()}
            For i As Integer = 0 To flat.Length - 2 Step 2
                ent.Points.Add(New Double() {flat(i), flat(i + 1)})
            Next
            Add(ent)
            Return ent
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Filled only through GetOrAdd, so the model-space block is not in it, unlike AutoCAD, whose
    ''' Blocks always contains *Model_Space and *Paper_Space.
    ''' </summary>
    Public Class AcadBlocks
        Implements IEnumerable
        Private ReadOnly _items As New Dictionary(Of String, AcadBlock)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Looks up by name only, unlike AutoCAD, whose Blocks.Item also takes an integer index.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As AcadBlock
            Get
                Dim block As AcadBlock = Nothing
                If Not _items.TryGetValue(name, block) Then Throw New Runtime.InteropServices.COMException("Key not found: " & name)
                Return block
            End Get
        End Property

        Friend Function GetOrAdd(name As String, doc As AcadDocument) As AcadBlock
            Dim block As AcadBlock = Nothing
            If Not _items.TryGetValue(name, block) Then
                block = New AcadBlock(name) With {.Document = doc}
                _items(name) = block
            End If
            Return block
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.Values.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
