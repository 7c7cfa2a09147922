' Stand-in for GeoMedia's Intergraph.GeoMedia.PBasic interop types: geometries that hold real coordinates.
' Collections are 1-based; Points.Add stores a copy, while Start, End, Origin, Points and Item hand out the
' stored objects. Each kind is a class of its own (none inherits another), told apart by TypeOf. OneBasedList,
' no kind, is the stand-in's plain 1-based list that collections here and in other files build on.
' A PolygonGeometry keeps its vertices as given: a closed ring repeats its first vertex. An ArcGeometry is the
' part of the circle round Origin from Start to End that is longer than a half circle exactly when GreaterThanPi
' is set; it has no sense of its own (a half circle runs counter-clockwise from Start).
' Every kind that holds data names itself in Type. A BoundaryGeometry is an Exterior area with Holes.
' It does not: hold text, rectangles or composite polygons (those kinds carry no data yet).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.PBasic

    ''' <summary>The stand-in's plain 1-based list (no kind): Count, Item, Add, For Each.</summary>
    Public MustInherit Class OneBasedList(Of T)
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return Items(index - 1)
            End Get
        End Property

        Public Overridable Sub Add(ByVal item As T)
            Items.Add(item)
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    <ProgId("GeoMedia.Point")>
    Public Class point
        Implements AdvGeoMathSvc.point, GeoMathSvc.point
        Public Property X As Double Implements AdvGeoMathSvc.point.X, GeoMathSvc.point.X
        Public Property Y As Double Implements AdvGeoMathSvc.point.Y, GeoMathSvc.point.Y
        Public Property Z As Double Implements AdvGeoMathSvc.point.Z, GeoMathSvc.point.Z
    End Class

    ''' <summary>Add stores a copy of the point.</summary>
    <ProgId("GeoMedia.Points")>
    Public Class Points
        Inherits OneBasedList(Of point)

        Public Overrides Sub Add(ByVal p As point)
            Items.Add(CopyPoint(p))
        End Sub

        Public Sub Remove(ByVal index As Integer)
            Items.RemoveAt(index - 1)
        End Sub
    End Class

    <ProgId("GeoMedia.Vector")>
    Public Class Vector
        Public Property I As Double
        Public Property J As Double
        Public Property K As Double
    End Class

    <ProgId("GeoMedia.PointGeometry")>
    Public Class PointGeometry
        Public ReadOnly Property Type As String = "PointGeometry"
        Public ReadOnly Property Origin As New point()
    End Class

    Public Class OrientedPointGeometry
        Public ReadOnly Property Type As String = "OrientedPointGeometry"
        Public ReadOnly Property Origin As New point()
    End Class

    Public Class TextPointGeometry
    End Class

    <ProgId("GeoMedia.LineGeometry")>
    Public Class LineGeometry
        Public ReadOnly Property Type As String = "LineGeometry"
        Public ReadOnly Property Start As New point()
        Public ReadOnly Property [End] As New point()
    End Class

    <ProgId("GeoMedia.PolylineGeometry")>
    Public Class PolylineGeometry
        Public ReadOnly Property Type As String = "PolylineGeometry"
        Public ReadOnly Property Points As New Points()
    End Class

    <ProgId("GeoMedia.PolygonGeometry")>
    Public Class PolygonGeometry
        Public ReadOnly Property Type As String = "PolygonGeometry"
        Public ReadOnly Property Points As New Points()
    End Class

    Public Class ArcGeometry
        Public ReadOnly Property Type As String = "ArcGeometry"
        Public ReadOnly Property Origin As New point()
        Public ReadOnly Property Start As New point()
        Public ReadOnly Property [End] As New point()
        Public Property Radius As Double
        Public Property GreaterThanPi As Boolean
    End Class

    <ProgId("GeoMedia.CompositePolylineGeometry")>
    Public Class CompositePolylineGeometry
        Inherits OneBasedList(Of Object)
        Public ReadOnly Property Type As String = "CompositePolylineGeometry"
    End Class

    Public Class CompositePolygonGeometry
    End Class

    Public Class BoundaryGeometry
        Public ReadOnly Property Type As String = "BoundaryGeometry"
        Public Property Exterior As Object
        Public ReadOnly Property Holes As New GeometryCollection()
    End Class

    Public Class RectangleGeometry
    End Class

    <ProgId("GeoMedia.GeometryCollection")>
    Public Class GeometryCollection
        Inherits OneBasedList(Of Object)
        Public ReadOnly Property Type As String = "GeometryCollection"
    End Class

    ''' <summary>Locates on a map view (see PView.vb).</summary>
    <ProgId("GeoMedia.SmartLocateService")>
    Public Class SmartLocateService
        Public Property PixelTolerance As Integer

        Public Sub Locate(ByVal geometry As Object, ByVal mapView As Object, ByVal located As PView.LocatedObjectsCollection)
            PView.Locator.Locate(geometry, DirectCast(mapView, MapviewLib.GMMapView), PixelTolerance, located)
        End Sub
    End Class

    ''' <summary>The vertices of a geometry and the arc rules, for the services that compute from them.</summary>
    Friend Module GeometryVertices
        Friend Function CopyPoint(ByVal p As GeoMathSvc.point) As point
            Return New point With {.X = p.X, .Y = p.Y, .Z = p.Z}
        End Function

        ''' <summary>Arcs give their stroked points (see StrokeArc).</summary>
        Friend Iterator Function Vertices(ByVal geometry As Object) As IEnumerable(Of point)
            If TypeOf geometry Is PointGeometry Then
                Yield DirectCast(geometry, PointGeometry).Origin
            ElseIf TypeOf geometry Is OrientedPointGeometry Then
                Yield DirectCast(geometry, OrientedPointGeometry).Origin
            ElseIf TypeOf geometry Is LineGeometry Then
                Yield DirectCast(geometry, LineGeometry).Start
                Yield DirectCast(geometry, LineGeometry).End
            ElseIf TypeOf geometry Is PolylineGeometry OrElse TypeOf geometry Is PolygonGeometry Then
                For Each p As point In CType(geometry, Object).Points
                    Yield p
                Next
            ElseIf TypeOf geometry Is ArcGeometry Then
                For Each p In StrokeArc(DirectCast(geometry, ArcGeometry))
                    Yield p
                Next
            ElseIf TypeOf geometry Is GeometryCollection OrElse TypeOf geometry Is CompositePolylineGeometry Then
                For Each item In DirectCast(geometry, IEnumerable)
                    For Each p In Vertices(item)
                        Yield p
                    Next
                Next
            ElseIf TypeOf geometry Is BoundaryGeometry Then
                For Each p In Vertices(DirectCast(geometry, BoundaryGeometry).Exterior)
                    Yield p
                Next
            Else
                Throw New ArgumentException("The stand-in has no vertices for " & TypeName(geometry))
            End If
        End Function

        ''' <summary>The point objects a geometry holds (an arc's Origin, Start and End), to move them in place.</summary>
        Friend Iterator Function StoredPoints(ByVal geometry As Object) As IEnumerable(Of point)
            Select Case TypeName(geometry)
                Case "PointGeometry", "OrientedPointGeometry"
                    Yield geometry.Origin
                Case "LineGeometry"
                    Yield geometry.Start
                    Yield geometry.End
                Case "ArcGeometry"
                    Yield geometry.Origin
                    Yield geometry.Start
                    Yield geometry.End
                Case "PolylineGeometry", "PolygonGeometry"
                    For Each p As point In geometry.Points
                        Yield p
                    Next
                Case "BoundaryGeometry", "CompositePolylineGeometry", "GeometryCollection"
                    Dim parts As IEnumerable = If(TypeOf geometry Is BoundaryGeometry, {geometry.Exterior, geometry.Holes}, geometry)
                    For Each part In parts
                        For Each p In StoredPoints(part)
                            Yield p
                        Next
                    Next
                Case Else
                    Throw New ArgumentException("The stand-in cannot move " & TypeName(geometry))
            End Select
        End Function

        ''' <summary>The start angle and the signed sweep (counter-clockwise positive) of an arc, in radians.</summary>
        Friend Sub ArcAngles(ByVal arc As ArcGeometry, ByRef start As Double, ByRef sweep As Double)
            start = Math.Atan2(arc.Start.Y - arc.Origin.Y, arc.Start.X - arc.Origin.X)
            Dim ccw = Math.Atan2(arc.End.Y - arc.Origin.Y, arc.End.X - arc.Origin.X) - start
            If ccw <= 0 Then ccw += 2 * Math.PI
            sweep = If((ccw > Math.PI) = arc.GreaterThanPi, ccw, ccw - 2 * Math.PI)
        End Sub

        ''' <summary>True when the direction from the arc's Origin to (x, y) lies within the arc's sweep.</summary>
        Friend Function OnArc(ByVal arc As ArcGeometry, ByVal x As Double, ByVal y As Double) As Boolean
            Const tolerance = 0.000000001
            Dim start, sweep As Double
            ArcAngles(arc, start, sweep)
            Dim t = (Math.Atan2(y - arc.Origin.Y, x - arc.Origin.X) - start) * If(sweep < 0, -1, 1)
            t -= 2 * Math.PI * Math.Floor(t / (2 * Math.PI))
            Return t <= Math.Abs(sweep) + tolerance OrElse t >= 2 * Math.PI - tolerance
        End Function

        ''' <summary>Points along the arc from Start to End, one chord a degree at most; the ends are copies of Start and End.</summary>
        Friend Function StrokeArc(ByVal arc As ArcGeometry) As List(Of point)
            Dim start, sweep As Double
            ArcAngles(arc, start, sweep)
            Dim n = Math.Max(1, CInt(Math.Ceiling(Math.Abs(sweep) / (Math.PI / 180))))
            Dim result As New List(Of point) From {CopyPoint(arc.Start)}
            For i = 1 To n - 1
                Dim a = start + sweep * i / n
                result.Add(New point With {.X = arc.Origin.X + arc.Radius * Math.Cos(a), .Y = arc.Origin.Y + arc.Radius * Math.Sin(a),
                                           .Z = arc.Start.Z + (arc.End.Z - arc.Start.Z) * i / n})
            Next
            result.Add(CopyPoint(arc.End))
            Return result
        End Function
    End Module

    ''' <summary>
    ''' The stand-in's own storage format: a byte array holding the kind's name and its coordinates, read back
    ''' exactly. Deep copies go through it too.
    ''' </summary>
    Friend Module GeometryStorage
        Friend Function ToBlob(ByVal geometry As Object) As Byte()
            Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
                Write(writer, geometry)
                Return stream.ToArray()
            End Using
        End Function

        Friend Function FromBlob(ByVal blob As Byte()) As Object
            Using reader As New BinaryReader(New MemoryStream(blob))
                Return Read(reader)
            End Using
        End Function

        Friend Function Copy(ByVal geometry As Object) As Object
            Return FromBlob(ToBlob(geometry))
        End Function

        Private Sub Write(ByVal w As BinaryWriter, ByVal g As Object)
            w.Write(TypeName(g))
            Select Case TypeName(g)
                Case "PointGeometry", "OrientedPointGeometry"
                    WritePoints(w, g.Origin)
                Case "LineGeometry"
                    WritePoints(w, g.Start, g.End)
                Case "ArcGeometry"
                    WritePoints(w, g.Origin, g.Start, g.End)
                    w.Write(CDbl(g.Radius))
                    w.Write(CBool(g.GreaterThanPi))
                Case "PolylineGeometry", "PolygonGeometry"
                    WritePoints(w, DirectCast(g.Points, Points).Cast(Of point)().ToArray())
                Case "CompositePolylineGeometry", "GeometryCollection"
                    w.Write(CInt(g.Count))
                    For Each item In DirectCast(g, IEnumerable)
                        Write(w, item)
                    Next
                Case "BoundaryGeometry"
                    Write(w, g.Exterior)
                    Write(w, g.Holes)
                Case "TextPointGeometry", "CompositePolygonGeometry", "RectangleGeometry"
                Case Else
                    Throw New ArgumentException("The stand-in cannot store " & TypeName(g))
            End Select
        End Sub

        Private Sub WritePoints(ByVal w As BinaryWriter, ByVal ParamArray pts As point())
            w.Write(pts.Length)
            For Each p In pts
                w.Write(p.X) : w.Write(p.Y) : w.Write(p.Z)
            Next
        End Sub

        Private Function Read(ByVal r As BinaryReader) As Object
            Dim g = Activator.CreateInstance(GetType(point).Assembly.GetType(GetType(point).Namespace & "." & r.ReadString()))
            Select Case TypeName(g)
                Case "PointGeometry", "OrientedPointGeometry"
                    ReadInto(r, g.Origin)
                Case "LineGeometry"
                    ReadInto(r, g.Start, g.End)
                Case "ArcGeometry"
                    ReadInto(r, g.Origin, g.Start, g.End)
                    g.Radius = r.ReadDouble()
                    g.GreaterThanPi = r.ReadBoolean()
                Case "PolylineGeometry", "PolygonGeometry"
                    For i = 1 To r.ReadInt32()
                        g.Points.Add(New point With {.X = r.ReadDouble(), .Y = r.ReadDouble(), .Z = r.ReadDouble()})
                    Next
                Case "CompositePolylineGeometry", "GeometryCollection"
                    For i = 1 To r.ReadInt32()
                        g.Add(Read(r))
                    Next
                Case "BoundaryGeometry"
                    g.Exterior = Read(r)
                    For Each hole In DirectCast(Read(r), IEnumerable)
                        g.Holes.Add(hole)
                    Next
            End Select
            Return g
        End Function

        Private Sub ReadInto(ByVal r As BinaryReader, ByVal ParamArray pts As point())
            r.ReadInt32()
            For Each p In pts
                p.X = r.ReadDouble() : p.Y = r.ReadDouble() : p.Z = r.ReadDouble()
            Next
        End Sub
    End Module

End Namespace
