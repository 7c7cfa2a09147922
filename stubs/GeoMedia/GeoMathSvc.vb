' Stand-in for GeoMedia's Intergraph.GeoMedia.GeoMathSvc interop types: the math service computes real
' results from the stand-in's geometries (ranges, projection onto a segment, point equality, stroking arcs).
' It does not stroke any kind but arcs.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic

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
    End Class

End Namespace
