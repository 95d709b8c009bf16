' Stand-in for AutoCAD's selection sets (not AutoCAD's code). There is no screen to pick on:
' SelectOnScreen takes every model-space entity that matches the DXF filter (code 0 = entity type,
' code 8 = layer, code -4 = "<OR"/"OR>" brackets; values may be comma lists).
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace AutoCadStandIn

    Public Class AcadSelectionSets
        Implements IEnumerable
        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _items As New List(Of AcadSelectionSet)()

        Friend Sub New(doc As AcadDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Add(name As String) As AcadSelectionSet
            If _items.Any(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("Duplicate record name")
            End If
            Dim ss As New AcadSelectionSet(name, _doc, Me)
            _items.Add(ss)
            Return ss
        End Function

        Default Public ReadOnly Property Item(index As Object) As AcadSelectionSet
            Get
                ' A name that is not in the list throws InvalidOperationException from First here,
                ' where AutoCAD raises a COM error.
                If TypeOf index Is String Then Return _items.First(Function(s) String.Equals(s.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                Return _items(CInt(index))
            End Get
        End Property

        Friend Sub Remove(ss As AcadSelectionSet)
            _items.Remove(ss)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function
    End Class

    Public Class AcadSelectionSet
        Implements IEnumerable
        Private ReadOnly _doc As AcadDocument
        Private ReadOnly _owner As AcadSelectionSets
        Private ReadOnly _items As New List(Of AcadEntity)()

        Friend Sub New(name As String, doc As AcadDocument, owner As AcadSelectionSets)
            Me.Name = name
            _doc = doc
            _owner = owner
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function Item(index As Integer) As AcadEntity
            Return _items(index)
        End Function

        Public Sub SelectOnScreen(Optional filterType As Object = Nothing, Optional filterData As Object = Nothing)
            Dim types As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim layers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If filterType IsNot Nothing AndAlso filterData IsNot Nothing Then
                Dim codes = CType(filterType, Array), data = CType(filterData, Array)
                ' Only codes 0 and 8 are read, so -4 brackets and every other code are ignored,
                ' unlike AutoCAD, which applies each filter pair and bracket as written. Here all
                ' listed types form one either-or group and all layers another, and an entity must
                ' match both.
                For i As Integer = 0 To Math.Min(codes.Length, data.Length) - 1
                    Dim code As Integer = Convert.ToInt32(codes.GetValue(i))
                    For Each value In Convert.ToString(data.GetValue(i)).Split(","c)
                        If code = 0 Then types.Add(value.Trim())
                        If code = 8 Then layers.Add(value.Trim())
                    Next
                Next
            End If
            For Each ent As AcadEntity In _doc.ModelSpace
                If types.Count > 0 AndAlso Not types.Contains(DxfName(ent.ObjectName)) Then Continue For
                If layers.Count > 0 AndAlso Not layers.Contains(ent.Layer) Then Continue For
                If Not _items.Contains(ent) Then _items.Add(ent)
            Next
        End Sub

        Public Sub Delete()
            _owner.Remove(Me)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Friend Shared Function DxfName(objectName As String) As String
            Select Case objectName
                Case "AcDbLine" : Return "LINE"
                Case "AcDbPolyline", "AcDbLwPolyline" : Return "LWPOLYLINE"
                Case "AcDb2dPolyline", "AcDb3dPolyline" : Return "POLYLINE"
                Case "AcDbArc" : Return "ARC"
                Case "AcDbCircle" : Return "CIRCLE"
                Case "AcDbHatch" : Return "HATCH"
                Case "AcDbRegion" : Return "REGION"
                Case "AcDbSpline" : Return "SPLINE"
                Case "AcDbText" : Return "TEXT"
                Case "AcDbMText" : Return "MTEXT"
                Case "AcDbBlockReference" : Return "INSERT"
                Case Else
                    If objectName.EndsWith("Dimension", StringComparison.Ordinal) Then Return "DIMENSION"
                    Return objectName.ToUpperInvariant()
            End Select
        End Function
    End Class

End Namespace
