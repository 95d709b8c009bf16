' Stand-in for a DWG drawing (not AutoCAD's code): a plain text file, one entity per line, fields
' separated by tabs. The first field is the entity's ObjectName, the rest are key=value:
'   AcDbLine        handle=1A  layer=墙  pts=0,0;1000,0
'   AcDbPolyline    handle=2B  layer=面积  pts=0,0;1000,0;1000,1000  closed=1
'   AcDbArc         center=0,0  radius=100  start=0  end=90
'   AcDbCircle      center=0,0  radius=100
'   AcDbHatch       pts=0,0;10,0;10,10  (or area=123)
'   AcDbText / AcDbMText   pts=100,200  text=DN100  height=300
'   AcDbRotatedDimension   pts=0,0;1200,0  (measurement=1200  override=text)
'   AcDbBlockReference     pts=5,5  name=阀门  attrs=DN50;闸阀
' "block=NAME" on a line puts the entity into block definition NAME instead of model space.
' PICK  pts=x,y   is a point that Utility.GetPoint returns (in file order). Lines starting # are notes.
Imports System.Globalization

Namespace AutoCadStandIn

    Friend NotInheritable Class DrawingFile
        Private Sub New()
        End Sub

        Friend Shared Sub Load(path As String, doc As AcadDocument, modelSpace As AcadBlock, blocks As AcadBlocks, picks As Queue(Of Double()))
            modelSpace.Document = doc
            For Each rawLine In IO.File.ReadAllLines(path)
                Dim line = rawLine.Trim()
                If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
                Dim fields = line.Split(ControlChars.Tab)
                Dim kind = fields(0).Trim()
                Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 1 To fields.Length - 1
                    Dim kv = fields(i).Split(New Char() {"="c}, 2)
                    If kv.Length = 2 Then values(kv(0).Trim()) = kv(1)
                Next

                If String.Equals(kind, "PICK", StringComparison.OrdinalIgnoreCase) Then
                    picks.Enqueue(ParsePoints(ValueOf(values, "pts"))(0))
                    Continue For
                End If

                Dim ent As New AcadEntity() With {
                    .ObjectName = kind,
                    .Handle = If(ValueOf(values, "handle"), doc.NewHandle()),
                    .Layer = If(ValueOf(values, "layer"), "0"),
                    .Closed = ValueOf(values, "closed") = "1",
                    .TextString = If(ValueOf(values, "text"), ""),
                    .TextOverride = If(ValueOf(values, "override"), ""),
                    .Name = If(ValueOf(values, "name"), ""),
                    .EffectiveName = If(ValueOf(values, "name"), "")
                }
                If values.ContainsKey("pts") Then ent.Points = ParsePoints(values("pts"))
                If values.ContainsKey("center") Then ent.Points = ParsePoints(values("center"))
                ent.Radius = Num(values, "radius", 0)
                ent.StartAngle = Num(values, "start", 0)
                ent.EndAngle = Num(values, "end", 360)
                ent.Height = Num(values, "height", 2.5)
                ent.AreaValue = Num(values, "area", Double.NaN)
                ent.MeasurementValue = Num(values, "measurement", Double.NaN)
                If values.ContainsKey("attrs") Then
                    For Each attText In values("attrs").Split(";"c)
                        ent.Attributes.Add(New AcadEntity() With {.ObjectName = "AcDbAttribute", .TextString = attText, .Handle = doc.NewHandle()})
                    Next
                End If

                Dim blockName = ValueOf(values, "block")
                If String.IsNullOrEmpty(blockName) Then
                    modelSpace.Add(ent)
                Else
                    blocks.GetOrAdd(blockName, doc).Add(ent)
                End If
            Next
        End Sub

        Private Shared Function ValueOf(values As Dictionary(Of String, String), key As String) As String
            Dim v As String = Nothing
            Return If(values.TryGetValue(key, v), v, Nothing)
        End Function

        Private Shared Function Num(values As Dictionary(Of String, String), key As String, fallback As Double) As Double
            Dim v As String = Nothing
            If Not values.TryGetValue(key, v) Then Return fallback
            Return Double.Parse(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ParsePoints(text As String) As List(Of Double())
            Dim result As New List(Of Double())()
            For Each part In text.Split(";"c)
                If part.Trim().Length = 0 Then Continue For
                Dim xy = part.Split(","c)
                result.Add(New Double() {Double.Parse(xy(0), CultureInfo.InvariantCulture), Double.Parse(xy(1), CultureInfo.InvariantCulture), 0})
            Next
            Return result
        End Function
    End Class

End Namespace
