Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PBasic

''' <summary>modGeometry's jobs, on coordinates where the answers can be worked by hand.</summary>
Public Class GeometryTests
    Inherits HostTest

    ''' <summary>
    ''' The double overload reads the start from the composite's first part and the end from its
    ''' last part, so neither the shared vertex (1,0) nor any inner vertex affects the result.
    ''' </summary>
    <Fact>
    Public Sub EndPointsOfACompositeComeFromItsFirstAndLastParts()
        Dim first = Line(0, 0, 1, 0), last = Polyline(1, 0, 3, 4)
        ' Distinct Z values show that Z is read too: zs comes from first.Start (1) and ze from the
        ' polyline's second and last vertex (5).
        first.Start.Z = 1 : last.Points(2).Z = 5
        Dim xs, ys, zs, xe, ye, ze As Double
        modGeometry.GetEndPoints(Chain(first, last), xs, ys, zs, xe, ye, ze)
        Assert.Equal({0.0, 0, 1, 3, 4, 5}, {xs, ys, zs, xe, ye, ze})
        Dim s As point = Nothing, e As point = Nothing
        ' The point overload hands back the parts' own point objects, not copies, so moving s or e
        ' would move the geometry.
        modGeometry.GetEndPoints(Chain(first, last), s, e)
        Assert.Same(first.Start, s)
        Assert.Same(last.Points(2), e)
    End Sub

    <Fact>
    Public Sub EndPointsOfAnArcAndOfWrongInput()
        Dim xs, ys, zs, xe, ye, ze As Double
        modGeometry.GetEndPoints(Arc(), xs, ys, zs, xe, ye, ze)
        ' The default arc runs from (5,0) to (0,5), and only its endpoints are reported.
        Assert.Equal({5.0, 0, 0, 5}, {xs, ys, xe, ye})
        Dim s As point = Pt(1, 1), e As point = Pt(1, 1)
        ' For an empty composite, the point overload replaces both outputs, which start as (1,1),
        ' with Nothing.
        modGeometry.GetEndPoints(Chain(), s, e)
        Assert.Null(s)
        Assert.Null(e)
        ' MessageBoxCloser collects the text of each message box shown inside the block, so the
        ' count shows how many failures were reported.
        Using box As New MessageBoxCloser()
            modGeometry.GetEndPoints(Chain(), xs, ys, zs, xe, ye, ze)
            modGeometry.GetEndPoints(Polygon(1, 1, 2, 2), xs, ys, zs, xe, ye, ze)
            ' The arc call above left 5, 0, 0, 5 in these variables, so the zeros show that a
            ' failed call resets the outputs as well as showing one message each.
            Assert.Equal({0.0, 0, 0, 0}, {xs, ys, xe, ye})
            Assert.Equal(2, box.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PointsOfEveryKindAreFlattenedInOrder()
        Dim spot As New PointGeometry(), turned As New OrientedPointGeometry()
        spot.Origin.X = 7 : turned.Origin.Y = 8
        Dim all = Group(spot, turned, Line(1, 1, 2, 2), Arc(), Chain(Polyline(3, 3, 4, 4)), Polygon(6, 6, 7, 7))
        ' Each kind is flattened in order: spot (7,0), turned (0,8), the line's two ends, the
        ' arc's two endpoints only (5,0),(0,5), the chain's polyline vertices, then the polygon's
        ' vertices.
        Assert.Equal({7.0, 0, 0, 8, 1, 1, 2, 2, 5, 0, 0, 5, 3, 3, 4, 4, 6, 6, 7, 7}, Coords(modGeometry.GetPoints(all)))
        Dim poly = Polyline(0, 0, 1, 1)
        ' A plain polyline returns its own Points collection, not a copy.
        Assert.Same(poly.Points, modGeometry.GetPoints(poly))
        Assert.Null(modGeometry.GetPoints(Nothing))
        Using box As New MessageBoxCloser()
            ' A text point is not a supported kind, so it gives Nothing and one message.
            Assert.Null(modGeometry.GetPoints(New TextPointGeometry()))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub CentreIsTheMiddleOfTheBox()
        Dim east, north As Double
        ' The centre is the middle of the bounding box, not the mean of the vertices: x runs 2..6
        ' giving 4, and y runs 1..9 giving 5, where the vertex mean of y would be about 4.33.
        Assert.True(modGeometry.GetCenterPoint(Polygon(2, 1, 6, 3, 4, 9), east, north))
        Assert.Equal({4.0, 5}, {east, north})
        Dim spot As New PointGeometry(), turned As New OrientedPointGeometry()
        spot.Origin.X = -6 : turned.Origin.Y = 6
        Dim centres As New List(Of Double)
        For Each g In {Line(0, 0, 2, 4), Polyline(0, 0, 4, 2, 2, 8), Arc(), Chain(Line(0, 0, 1, 1), Polyline(1, 1, 9, 3)), spot, turned,
                       Group(Line(-1, -1, 1, 1), Polyline(8, 2, 12, 6))}
            Assert.True(modGeometry.GetCenterPoint(g, east, north))
            centres.AddRange({east, north})
        Next
        ' Box middles are (1,2), (2,4) for x 0..4 and y 0..8, (2.5,2.5) for the arc, and (4.5,1.5)
        ' for the chain spanning 0..9 by 0..3. A point gives itself. The group gives (5,2), the
        ' mean of its members' centres (0,0) and (10,4), not the box middle (5.5,2.5).
        Assert.Equal({1.0, 2, 2, 4, 2.5, 2.5, 4.5, 1.5, -6, 0, 0, 6, 5, 2}, centres)
        Using box As New MessageBoxCloser()
            Assert.False(modGeometry.GetCenterPoint(New TextPointGeometry(), east, north))
            ' One unsupported member makes the whole group fail.
            Assert.False(modGeometry.GetCenterPoint(Group(Line(0, 0, 1, 1), New TextPointGeometry()), east, north))
            Assert.Equal(2, box.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PointIsProjectedOntoTheNearestSegment()
        Dim index As Integer
        ' (5,3) drops straight onto the first segment at (5,0). The index is 1, the vertex at or
        ' just before the foot.
        Assert.Equal({5.0, 0}, Coord(modGeometry.ProjectPointToLinearGeometry(Pt(5, 3), Polyline(0, 0, 10, 0, 10, 10), index)))
        Assert.Equal(1, index)
    End Sub

    <Fact>
    Public Sub ProjectionIndexFavoursTheLaterSegmentAndReachesTheLastVertex()
        Dim index As Integer
        ' (11,-1) is √2 from both segments at the shared corner (10,0). The later segment wins, so
        ' the index is 2, the corner vertex itself.
        Assert.Equal({10.0, 0}, Coord(modGeometry.ProjectPointToLinearGeometry(Pt(11, -1), Polyline(0, 0, 10, 0, 10, 10), index)))
        Assert.Equal(2, index)
        ' The foot lands on the final vertex, so the index reaches 3, the vertex count, not the
        ' number of the last segment.
        Assert.Equal({10.0, 10}, Coord(modGeometry.ProjectPointToLinearGeometry(Pt(12, 12), Polyline(0, 0, 10, 0, 10, 10), index)))
        Assert.Equal(3, index)
        ' The arc is centred on (0,0) with radius 5 and runs from (-5,0) to (5,0). (4,3) lies on
        ' that circle, yet the result is (4,0) on the chord, so the arc is projected as the
        ' straight line between its endpoints.
        Assert.Equal({4.0, 0}, Coord(modGeometry.ProjectPointToLinearGeometry(Pt(4, 3), Arc(0, 0, 5, -5, 0, 5, 0))))
        Assert.Null(modGeometry.ProjectPointToLinearGeometry(Pt(0, 0), Nothing))
        Using box As New MessageBoxCloser()
            ' A single-vertex polyline has no segment to project onto.
            Assert.Null(modGeometry.ProjectPointToLinearGeometry(Pt(0, 0), Polyline(1, 1)))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub SegmentMeetsTheGeometryFirstInVertexOrder()
        Dim square = Polyline(0, 0, 10, 0, 10, 10, 0, 10)
        ' The vertical segment crosses the top edge at (5,10) and the bottom edge at (5,0). The
        ' bottom edge comes first in vertex order, so (5,0) wins even though (5,10) is nearer the
        ' segment's start.
        Assert.Equal({5.0, 0}, Coord(modGeometry.IntersectSegmentLinearGeometry(Pt(5, 20), Pt(5, -5), square)))
        Assert.Null(modGeometry.IntersectSegmentLinearGeometry(Pt(20, 0), Pt(20, 10), square))
    End Sub

    <Fact>
    Public Sub StretchBetweenTwoPointsIsCutOut()
        Dim u = Polyline(0, 0, 10, 0, 10, 10, 0, 10)
        ' (2,1) projects to (2,0) on the first edge and (8,11) to (8,10) on the third. The stretch
        ' runs between these feet through the vertices (10,0) and (10,10).
        Assert.Equal({2.0, 0, 10, 0, 10, 10, 8, 10}, Coords(modGeometry.GetSegment(u, Pt(2, 1), Pt(8, 11)).Points))
    End Sub

    <Fact>
    Public Sub StretchRunsInVertexOrderOrForAGivenLength()
        Dim u = Polyline(0, 0, 10, 0, 10, 10, 0, 10)
        ' Swapping the two points gives the same stretch, because points on different segments are
        ' taken in vertex order.
        Assert.Equal({2.0, 0, 10, 0, 10, 10, 8, 10}, Coords(modGeometry.GetSegment(u, Pt(8, 11), Pt(2, 1)).Points))
        ' Both feet, (5,0) and (2,0), lie on the same segment, and the result runs in argument
        ' order from 5 to 2.
        Assert.Equal({5.0, 0, 2, 0}, Coords(modGeometry.GetSegment(u, Pt(5, 1), Pt(2, 1)).Points))
        ' With a length, the run starts at the first point: 8 units from (2,0) to (10,0), then 4
        ' more up to (10,4).
        Assert.Equal({2.0, 0, 10, 0, 10, 4}, Coords(modGeometry.GetSegment(u, Pt(2, 1), Pt(8, 11), 12).Points))
        ' Starting from (8,10) and heading toward the second point against vertex order: 2 units
        ' to (10,10), 10 down to (10,0), then the last 1 unit ends at (9,0).
        Assert.Equal({8.0, 10, 10, 10, 10, 0, 9, 0}, Coords(modGeometry.GetSegment(u, Pt(8, 11), Pt(2, 1), 13).Points))
        Using box As New MessageBoxCloser()
            ' Both points project to (2,0), so the stretch would have no length.
            Assert.Null(modGeometry.GetSegment(u, Pt(2, 1), Pt(2, -1)))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ReorderTurnsEachKindInPlaceAndACompositeIntoANewOne()
        Dim seg = Line(0, 0, 1, 2), poly = Polyline(0, 0, 1, 0, 1, 1)
        ' The composite comes back as a new object with its parts in reverse order. Each part is
        ' reversed in place: the polyline becomes (1,1),(1,0),(0,0) and the line runs from (1,2)
        ' to (0,0).
        Dim turned = DirectCast(modGeometry.ReorderObject(Chain(seg, poly)), CompositePolylineGeometry)
        Assert.Same(poly, turned(1))
        Assert.Same(seg, turned(2))
        Assert.Equal({1.0, 1, 1, 0, 0, 0, 1, 2, 0, 0}, Coords(poly.Points).Concat({seg.Start.X, seg.Start.Y, seg.End.X, seg.End.Y}))
        Dim quarter = Arc(), ring = Polygon(0, 0, 2, 0, 2, 2, 0, 0)
        ' Simple kinds are reversed in place and the same object is returned. The arc's ends swap
        ' and its radius stays 5.
        Assert.Same(quarter, modGeometry.ReorderObject(quarter))
        Assert.Equal({0.0, 5, 5, 0, 5}, {quarter.Start.X, quarter.Start.Y, quarter.End.X, quarter.End.Y, quarter.Radius})
        Assert.Same(ring, modGeometry.ReorderObject(ring))
        ' The ring (0,0),(2,0),(2,2),(0,0) is read backwards, and its closing vertex stays at both
        ' ends.
        Assert.Equal({0.0, 0, 2, 2, 2, 0, 0, 0}, Coords(ring.Points))
        Using box As New MessageBoxCloser()
            ' A bare point cannot be reordered, so the call gives Nothing and shows one message.
            Assert.Null(modGeometry.ReorderObject(Pt(0, 0)))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub CopyIsDeep()
        ' The arguments are origin (1,2), radius 5, start (6,2), end (1,7) and the greater-than-pi
        ' flag.
        Dim original = Arc(1, 2, 5, 6, 2, 1, 7, True)
        Dim copy = DirectCast(modGeometry.DebugSafeCopyGeometry(original), ArcGeometry)
        copy.Start.X = 99
        ' Moving the copy's start leaves original.Start.X at 6, so the points are not shared.
        Assert.Equal({1.0, 2, 6, 2, 1, 7, 5}, {copy.Origin.X, copy.Origin.Y, original.Start.X, copy.Start.Y, copy.End.X, copy.End.Y, copy.Radius})
        Assert.True(copy.GreaterThanPi)
    End Sub

    <Fact>
    Public Sub SubTypeOfEveryKind()
        Dim kinds As Object() = {Arc(), New BoundaryGeometry(), New CompositePolygonGeometry(), Chain(), Line(0, 0, 1, 1), New OrientedPointGeometry(),
            New PointGeometry(), Polygon(), Polyline(), New PRaster.RasterGeometry(), New RectangleGeometry(), New TextPointGeometry()}
        Using box As New MessageBoxCloser()
            ' Arc, composite polyline, line, polyline, raster and rectangle give 1. Boundary,
            ' composite polygon and polygon give 2. Both point kinds give 10, and a text point
            ' gives 5. None of these shows a message.
            Assert.Equal({1, 2, 2, 1, 1, 10, 10, 2, 1, 1, 1, 5}, kinds.Select(AddressOf modGeometry.GetGeometrySubType))
            Assert.Empty(box.Texts)
            ' An empty collection has no subtype, so it gives 0 and a message.
            Assert.Equal(0, modGeometry.GetGeometrySubType(Group()))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub CompositeIsDissolvedIntoOneLine()
        Dim merged = modGeometry.SimplifyGeometryEx(Chain(Line(0, 0, 1, 0), Polyline(1, 0, 2, 0, 2, 1)))
        ' The shared vertex (1,0) appears once in the merged line, so two parts with 2 and 3
        ' vertices give 4.
        Assert.Equal({0.0, 0, 1, 0, 2, 0, 2, 1}, Coords(DirectCast(merged, PolylineGeometry).Points))
    End Sub

    <Fact>
    Public Sub DissolveToleranceIsAMillimetreInStorageUnitsAndSimpleKindsGiveNothing()
        Dim gapped = Chain(Line(0, 0, 1, 0), Line(1.04, 0, 2, 0))
        ' The 0.04 gap between (1,0) and (1.04,0) keeps the parts apart at the starting scale.
        Assert.IsType(Of GeometryCollection)(modGeometry.SimplifyGeometryEx(gapped))
        DirectCast(App.Document, GeoMedia.Document).CoordSystemsMgr.CoordSystem.StorageToProjectionScale = 0.01
        ' Lowering StorageToProjectionScale to 0.01 widens the tolerance in storage units enough
        ' to close the same gap.
        Assert.IsType(Of PolylineGeometry)(modGeometry.SimplifyGeometryEx(gapped))
        ' A geometry that is already simple gives Nothing rather than itself.
        Assert.Null(modGeometry.SimplifyGeometryEx(Polyline(0, 0, 1, 1)))
    End Sub

    <Fact>
    Public Sub PointAndAngleHelpers()
        Dim made = modGeometry.MakePoint(1, 2)
        Assert.Equal({1.0, 2, 0}, {made.X, made.Y, made.Z})
        Dim p = Pt(2, 1, 7)
        ' Rotation is counter-clockwise in degrees about (1,1): offset (1,0) turns to (0,1),
        ' giving (1,2), and Z stays 7.
        modGeometry.RotatePoint(Pt(1, 1), 90, p)
        Assert.Equal({1.0, 2, 7}, Coord(p).Concat({p.Z}))
        ' Directions are in degrees from the positive x axis. Due west gives -180, not 180.
        Assert.Equal({90.0, -135, -180}, {modGeometry.LineDirection(Pt(0, 0), Pt(0, 5)), modGeometry.LineDirection(Pt(0, 0), Pt(-1, -1)),
            modGeometry.LineDirection(Pt(0, 0), Pt(-1, 0))})
        ' Atn2 takes y first: (-1,0) gives -π/2 and (1,-1) gives 3π/4. Both zeros give 0 rather
        ' than failing.
        Assert.Equal({0, -Math.PI / 2, 3 * Math.PI / 4}, {CDbl(modGeometry.Atn2(0, 0)), CDbl(modGeometry.Atn2(-1, 0)), CDbl(modGeometry.Atn2(1, -1))})
        ' The length is three-dimensional: √(9+16+144) = 13.
        Assert.Equal(13, modGeometry.SegmentLength(Pt(0, 0, 0), Pt(3, 4, 12)))
        Dim middle = modGeometry.MidPointOnSegment(Pt(0, 0, 0), Pt(2, 4, 6))
        Assert.Equal({1.0, 2, 3}, {middle.X, middle.Y, middle.Z})
        Dim a = 1, b = 2, p1 = Pt(0, 0), p2 = Pt(1, 1), q1 = p1, q2 = p2
        ' Swap works on values and on object references alike: after the call, q1 and q2 hold each
        ' other's point objects.
        modGeometry.Swap(a, b)
        modGeometry.Swap(q1, q2)
        Assert.Equal({2, 1}, {a, b})
        Assert.Same(p2, q1)
        Assert.Same(p1, q2)
    End Sub
End Class
