' Stand-in for GeoMedia's Intergraph.GeoMedia.AdvGeoMathSvc interop types: the advanced math service computes
' real results from the stand-in's geometries (segment and arc intersections, projection, point equality, deep
' copies, arc chord and midpoint). Arcs follow the stand-in's rule in PBasic.vb. It does not intersect
' extensions of segments, nor report overlaps: parallel segments and arcs on one circle give type 0.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic

Namespace Intergraph.GeoMedia.AdvGeoMathSvc

    ''' <summary>A point as this service sees it; the stand-in's PBasic.point is one.</summary>
    Public Interface point
        Property X As Double
        Property Y As Double
        Property Z As Double
    End Interface

    Public Interface _AdvGeoMathService
        Sub ArcIntersectArc(ByVal arc1 As ArcGeometry, ByVal arc2 As ArcGeometry, ByRef p1 As point, ByRef p2 As point, ByRef intersectType As Integer)
        Sub SegmentIntersectSegment(ByVal a1 As point, ByVal a2 As point, ByVal b1 As point, ByVal b2 As point, ByRef p As point, ByRef intersectType As Integer)
    End Interface

    <ProgId("GeoMedia.AdvGeoMathService")>
    Public Class AdvGeoMathService
        Implements _AdvGeoMathService
        Private Const Tolerance = 0.000000001

        Public ReadOnly Property ZAxis As New Vector With {.K = 1}

        ''' <summary>
        ''' Type 1 and a new point in p when the segments cross or touch in one point (ends included); otherwise
        ''' type 0 and Nothing.
        ''' </summary>
        Public Sub SegmentIntersectSegment(ByVal a1 As point, ByVal a2 As point, ByVal b1 As point, ByVal b2 As point, ByRef p As point, ByRef intersectType As Integer) Implements _AdvGeoMathService.SegmentIntersectSegment
            Dim ax = a2.X - a1.X, ay = a2.Y - a1.Y, bx = b2.X - b1.X, by = b2.Y - b1.Y
            Dim d = ax * by - ay * bx
            p = Nothing
            intersectType = 0
            If Math.Abs(d) <= Tolerance * Math.Sqrt((ax * ax + ay * ay) * (bx * bx + by * by)) Then Return
            Dim t = ((b1.X - a1.X) * by - (b1.Y - a1.Y) * bx) / d
            Dim u = ((b1.X - a1.X) * ay - (b1.Y - a1.Y) * ax) / d
            If t < -Tolerance OrElse t > 1 + Tolerance OrElse u < -Tolerance OrElse u > 1 + Tolerance Then Return
            p = New PBasic.point With {.X = a1.X + t * ax, .Y = a1.Y + t * ay}
            intersectType = 1
        End Sub

        ''' <summary>The points on both arcs: type 0, 1 (p1) or 2 (p1 and p2); outputs without a point get Nothing.</summary>
        Public Sub ArcIntersectArc(ByVal arc1 As ArcGeometry, ByVal arc2 As ArcGeometry, ByRef p1 As point, ByRef p2 As point, ByRef intersectType As Integer) Implements _AdvGeoMathService.ArcIntersectArc
            Dim found As New List(Of point)
            Dim dx = arc2.Origin.X - arc1.Origin.X, dy = arc2.Origin.Y - arc1.Origin.Y
            Dim d = Math.Sqrt(dx * dx + dy * dy)
            Dim r1 = arc1.Radius, r2 = arc2.Radius
            If d > Tolerance AndAlso d <= r1 + r2 + Tolerance AndAlso d >= Math.Abs(r1 - r2) - Tolerance Then
                Dim a = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
                Dim h = Math.Sqrt(Math.Max(0, r1 * r1 - a * a))
                For Each side In If(h <= Tolerance, {0}, {1, -1})
                    Dim x = arc1.Origin.X + (a * dx - side * h * dy) / d
                    Dim y = arc1.Origin.Y + (a * dy + side * h * dx) / d
                    If OnArc(arc1, x, y) AndAlso OnArc(arc2, x, y) Then found.Add(New PBasic.point With {.X = x, .Y = y})
                Next
            End If
            intersectType = found.Count
            p1 = found.ElementAtOrDefault(0)
            p2 = found.ElementAtOrDefault(1)
        End Sub

        Public Function ProjectPointToSegment(ByVal p1 As point, ByVal p2 As point, ByVal p As point) As point
            Return New GeoMathSvc.GeoMathService().ProjectPointToSegment(CopyPoint(p1), CopyPoint(p2), CopyPoint(p))
        End Function

        Public Function PointsAreEqual(ByVal p1 As point, ByVal p2 As point) As Boolean
            Return New GeoMathSvc.GeoMathService().PointsAreEqual(CopyPoint(p1), CopyPoint(p2))
        End Function

        ''' <summary>A deep copy, of the same kind, that shares no object with the geometry.</summary>
        Public Function CopyGeometry(ByVal geometry As Object) As Object
            Return GeometryStorage.Copy(geometry)
        End Function

        ''' <summary>
        ''' For the chord start-end: halfChord gets half its length, centre its midpoint and direction the unit
        ''' vector across it towards the side an arc bulges to: right of start-end for a normal with K >= 0
        ''' (counter-clockwise), left otherwise. greaterThanPi does not change the side.
        ''' </summary>
        Public Sub GetArcChordInfo(ByVal start As point, ByVal [end] As point, ByVal normal As Vector, ByVal greaterThanPi As Boolean,
                                   ByRef halfChord As Double, ByVal centre As point, ByVal direction As Vector)
            Dim dx = [end].X - start.X, dy = [end].Y - start.Y
            Dim length = Math.Sqrt(dx * dx + dy * dy)
            Dim side = If(normal.K < 0, -1, 1)
            halfChord = length / 2
            centre.X = (start.X + [end].X) / 2 : centre.Y = (start.Y + [end].Y) / 2 : centre.Z = (start.Z + [end].Z) / 2
            direction.I = side * dy / length : direction.J = -side * dx / length : direction.K = 0
        End Sub

        ''' <summary>
        ''' The midpoint of the arc of that radius over the chord that GetArcChordInfo described: the chord's centre
        ''' moved along direction by the arc's rise, r - sqrt(r² - h²), or r + sqrt(r² - h²) when greaterThanPi.
        ''' The last argument is not used.
        ''' </summary>
        Public Function GetArcMidPoint(ByVal radius As Double, ByVal greaterThanPi As Boolean, ByVal halfChord As Double,
                                       ByVal centre As point, ByVal direction As Vector, ByVal plane As Object) As point
            Dim r = Math.Abs(radius)
            Dim rest = Math.Sqrt(Math.Max(0, r * r - halfChord * halfChord))
            Dim rise = If(greaterThanPi, r + rest, r - rest)
            Return New PBasic.point With {.X = centre.X + rise * direction.I, .Y = centre.Y + rise * direction.J, .Z = centre.Z}
        End Function
    End Class

End Namespace
