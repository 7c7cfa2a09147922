' Stand-in for GeoMedia's Intergraph.GeoMedia.GeoMathSvc interop types: the math service computes real
' results from the stand-in's geometries (ranges, projection onto a segment, point equality, stroking arcs,
' point in polygon through NetTopologySuite, components of collections, and arcs: chord, midpoint, and the arc
' through three points, with the rules of AdvGeoMathSvc.vb). It does not stroke any kind but arcs.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic
Imports NetTopologySuite.Algorithm
Imports NetTopologySuite.Geometries

Namespace Intergraph.GeoMedia.GeoMathSvc

    ''' <summary>A point as this service sees it; the stand-in's PBasic.point is one.</summary>
    Public Interface point
        Property X As Double
        Property Y As Double
        Property Z As Double
    End Interface

    <ProgId("GeoMedia.GeoMathService")>
    Public Class GeoMathService
        Public ReadOnly Property PI As Double = Math.PI
        Public ReadOnly Property PIOver2 As Double = Math.PI / 2
        Public ReadOnly Property DegreesToRadiansConversionFactor As Double = Math.PI / 180
        Public ReadOnly Property RadiansToDegreesConversionFactor As Double = 180 / Math.PI

        ''' <summary>Points closer than this in X, Y and Z are equal.</summary>
        Public Property PositionalTolerance As Double = 0.000000001

        ''' <summary>Fills low and high with the corners of the box round the geometry's vertices.</summary>
        Public Sub GetRange(ByVal geometry As Object, ByVal low As point, ByVal high As point)
            Dim first = True
            For Each p In Vertices(geometry)
                If first OrElse p.X < low.X Then low.X = p.X
                If first OrElse p.Y < low.Y Then low.Y = p.Y
                If first OrElse p.Z < low.Z Then low.Z = p.Z
                If first OrElse p.X > high.X Then high.X = p.X
                If first OrElse p.Y > high.Y Then high.Y = p.Y
                If first OrElse p.Z > high.Z Then high.Z = p.Z
                first = False
            Next
        End Sub

        Public Function PointsAreEqual(ByVal p1 As point, ByVal p2 As point) As Boolean
            Return Math.Abs(p1.X - p2.X) <= PositionalTolerance AndAlso Math.Abs(p1.Y - p2.Y) <= PositionalTolerance _
                AndAlso Math.Abs(p1.Z - p2.Z) <= PositionalTolerance
        End Function

        ''' <summary>
        ''' A new point: the nearest point in X and Y on the closed segment p1-p2, with Z taken along the segment.
        ''' Beyond an end, and for a segment of no length, it is a copy of that end.
        ''' </summary>
        Public Function ProjectPointToSegment(ByVal p1 As point, ByVal p2 As point, ByVal p As point) As point
            Dim dx = p2.X - p1.X, dy = p2.Y - p1.Y
            Dim length2 = dx * dx + dy * dy
            Dim t = If(length2 = 0, 0, ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / length2)
            If t <= 0 Then Return CopyPoint(p1)
            If t >= 1 Then Return CopyPoint(p2)
            Return New PBasic.point With {.X = p1.X + t * dx, .Y = p1.Y + t * dy, .Z = p1.Z + t * (p2.Z - p1.Z)}
        End Function

        ''' <summary>Gives an arc as a new PolylineGeometry through points on the arc, from its Start to its End.</summary>
        Public Sub StrokeGeometry(ByVal geometry As Object, ByRef stroked As Object)
            If Not TypeOf geometry Is ArcGeometry Then Throw New ArgumentException("The stand-in strokes arcs only")
            Dim polyline As New PolylineGeometry()
            For Each p In StrokeArc(DirectCast(geometry, ArcGeometry))
                polyline.Points.Add(p)
            Next
            stroked = polyline
        End Sub

        ''' <summary>1 inside the ring of points (closed or not), 0 on it, -1 outside; in X and Y.</summary>
        Public Function PointInPolygon(ByVal p As point, ByVal ring As Points) As Integer
            Dim xy = ring.Cast(Of point)().Select(Function(v) New Coordinate(v.X, v.Y)).ToList()
            If Not xy(0).Equals2D(xy(xy.Count - 1)) Then xy.Add(xy(0))
            Select Case PointLocation.LocateInRing(New Coordinate(p.X, p.Y), xy.ToArray())
                Case Location.Interior : Return 1
                Case Location.Boundary : Return 0
            End Select
            Return -1
        End Function

        ''' <summary>The number of members of a collection or composite geometry.</summary>
        Public Function GetComponentCount(ByVal geometry As Object) As Integer
            Return geometry.Count
        End Function

        ''' <summary>A collection's or composite's member, 1-based.</summary>
        Public Function GetComponent(ByVal geometry As Object, ByVal index As Integer) As Object
            Return geometry.Item(index)
        End Function

        Public Sub GetArcChordInfo(ByVal start As point, ByVal [end] As point, ByVal normal As Vector, ByVal greaterThanPi As Boolean,
                                   ByRef halfChord As Double, ByVal centre As point, ByVal direction As Vector)
            Call New AdvGeoMathSvc.AdvGeoMathService().GetArcChordInfo(start, [end], normal, greaterThanPi, halfChord, centre, direction)
        End Sub

        Public Function GetArcMidPoint(ByVal radius As Double, ByVal greaterThanPi As Boolean, ByVal halfChord As Double,
                                       ByVal centre As point, ByVal direction As Vector, ByVal plane As Object) As point
            Return New AdvGeoMathSvc.AdvGeoMathService().GetArcMidPoint(radius, greaterThanPi, halfChord, centre, direction, plane)
        End Function

        ''' <summary>
        ''' The circle through start, a point on the arc, and end: radius gets its (positive) radius, greaterThanPi
        ''' whether the arc is more than a half circle, and normal K = 1 when the arc runs counter-clockwise, -1
        ''' when clockwise. Three points on a line raise an error.
        ''' </summary>
        Public Sub ComputeArcBy3Points(ByVal start As point, ByVal onArc As point, ByVal [end] As point, ByVal normal As Vector,
                                       ByRef radius As Double, ByRef greaterThanPi As Boolean)
            Dim bx = onArc.X - start.X, by = onArc.Y - start.Y, cx = [end].X - start.X, cy = [end].Y - start.Y
            Dim d = 2 * (bx * cy - by * cx)
            If Math.Abs(d) <= PositionalTolerance Then Throw New ArgumentException("The three points are on a line")
            Dim ux = (cy * (bx * bx + by * by) - by * (cx * cx + cy * cy)) / d
            Dim uy = (bx * (cx * cx + cy * cy) - cx * (bx * bx + by * by)) / d
            radius = Math.Sqrt(ux * ux + uy * uy)
            ' The arc point lies right of the chord for a counter-clockwise arc; the centre lies on its side for a long one.
            Dim side = cx * by - cy * bx
            normal.I = 0 : normal.J = 0 : normal.K = If(side < 0, 1, -1)
            greaterThanPi = Math.Sign(cx * uy - cy * ux) = Math.Sign(side)
        End Sub
    End Class

End Namespace
