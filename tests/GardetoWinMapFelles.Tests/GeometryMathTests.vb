Imports Intergraph.GeoMedia.PBasic
Imports AdvPoint = Intergraph.GeoMedia.AdvGeoMathSvc.point

''' <summary>NOGeometryMath's jobs, on coordinates where the answers can be worked by hand.</summary>
Public Class GeometryMathTests
    Inherits HostTest

    ''' <summary>
    ''' The squares span X 0–2 and 1–3 over Y 0–2. Their union spans X 0–3 and Y 0–2, with an area
    ''' of 3 × 2 = 6.
    ''' </summary>
    <Fact>
    Public Sub MergeUnitesOverlappingPolygonsIntoOne()
        Dim merged = DirectCast(geomath_MergeObjects(Group(Polygon(0, 0, 2, 0, 2, 2, 0, 2), Polygon(1, 0, 3, 0, 3, 2, 1, 2))), PolygonGeometry)
        Dim xs = merged.Points.Cast(Of point)().Select(Function(p) p.X), ys = merged.Points.Cast(Of point)().Select(Function(p) p.Y)
        Assert.Equal({0.0, 0, 3, 2}, {xs.Min(), ys.Min(), xs.Max(), ys.Max()})
        ' Half the absolute sum of X(k)·Y(k+1) − X(k+1)·Y(k) over consecutive vertices, indexed
        ' from 1, is the shoelace area. It is compared with 6 to 9 decimal places.
        Assert.Equal(6.0, Math.Abs(Enumerable.Range(1, merged.Points.Count - 1).Sum(Function(k) merged.Points(k).X * merged.Points(k + 1).Y - merged.Points(k + 1).X * merged.Points(k).Y)) / 2, 9)
    End Sub

    ''' <summary>
    ''' Four rectangles form a 6 × 6 ring around the open square from 2 to 4. The merge is expected
    ''' to give a boundary with that square as its single hole.
    ''' </summary>
    <Fact>
    Public Sub MergeRoundACourtyardKeepsItsHole()
        Dim merged = DirectCast(geomath_MergeObjects(Group(Polygon(0, 0, 6, 0, 6, 2, 0, 2), Polygon(0, 4, 6, 4, 6, 6, 0, 6),
                                                           Polygon(0, 2, 2, 2, 2, 4, 0, 4), Polygon(4, 2, 6, 2, 6, 4, 4, 4))), BoundaryGeometry)
        Assert.Equal(1, merged.Holes.Count)
        Dim hole = DirectCast(merged.Holes(1), PolygonGeometry)
        Assert.Equal({0.0, 0, 0, 6, 6, 0, 6, 6}, Corners(DirectCast(merged.Exterior, PolygonGeometry), 0, 6))
        Assert.Equal({2.0, 2, 2, 4, 4, 2, 4, 4}, Corners(hole, 2, 4))
    End Sub

    ''' <summary>The distinct vertices whose X and Y are both min or max, sorted.</summary>
    Private Shared Function Corners(area As PolygonGeometry, min As Double, max As Double) As Double()
        ' Only vertices whose X and Y both equal min or max are kept. Duplicates are dropped, the
        ' points are sorted by X and then Y, and the result is flattened, so a 0–6 square gives
        ' 0,0, 0,6, 6,0, 6,6.
        Return area.Points.Cast(Of point)().Where(Function(p) {min, max}.Contains(p.X) AndAlso {min, max}.Contains(p.Y)).
            Select(Function(p) Tuple.Create(p.X, p.Y)).Distinct().OrderBy(Function(t) t).SelectMany(Function(t) {t.Item1, t.Item2}).ToArray()
    End Function

    ''' <summary>
    ''' An empty group gives Nothing. With gobjGeoApp cleared, a non-empty group also gives Nothing
    ''' and shows one message.
    ''' </summary>
    <Fact>
    Public Sub MergeOfNothingGivesNothingAndWithoutAHostAMessage()
        Assert.Null(geomath_MergeObjects(Group()))
        gobjGeoApp = Nothing
        Using box As New MessageBoxCloser()
            Assert.Null(geomath_MergeObjects(Group(Polygon(0, 0, 1, 0, 1, 1))))
            Assert.Single(box.Texts)
        End Using
    End Sub

    ''' <summary>
    ''' The quarter arc meets y = 4 at x = 3, because 3² + 4² = 25. The line x = 0 meets y = 9 at
    ''' (0, 9). In the second case, the line y = 4 gives (4, 4) and the arc gives (4, 3), in the
    ''' order of the chain's parts.
    ''' </summary>
    <Fact>
    Public Sub IntersectPolylinesAppendsEveryCrossing()
        Dim hits As New Points()
        Assert.Equal(2, geomath_IntersectPolylines(Polyline(-1, 4, 4, 4, 4, 9, -1, 9), Chain(Arc(), Line(0, 5, 0, 10)), False, hits))
        Assert.Equal({3.0, 4, 0, 9}, Coords(hits))
        hits = New Points()
        Assert.Equal(2, geomath_IntersectPolylines(Chain(Line(0, 4, 10, 4), Arc()), Line(4, 0, 4, 10), False, hits))
        Assert.Equal({4.0, 4, 4, 3}, Coords(hits))
    End Sub

    ''' <summary>
    ''' The arc around (8, 0) runs from (8, 5) to (3, 0). Both circles pass through x = 4, y = ±3,
    ''' and (4, 3) lies on both arcs. The line y = 4 adds (3, 4), and the polyline x = 4 adds (4, 3)
    ''' again, since each part is tested on its own.
    ''' </summary>
    <Fact>
    Public Sub ArcIsIntersectedWithArcLineAndPolylineParts()
        Dim hits As New Points()
        Dim otherArc = Arc(8, 0, 5, 8, 5, 3, 0)
        Assert.Equal(3, geomath_IntersectArcAndPolyline(Arc(), Chain(otherArc, Line(0, 4, 10, 4), Polyline(4, -1, 4, 10)), False, hits))
        Assert.Equal({4.0, 3, 3, 4, 4, 3}, Coords(hits))
    End Sub

    ''' <summary>
    ''' The line y = 4 meets the arc at (3, 4), the line x = 1 at (1, 4), and the open box at its
    ''' sides x = 2 and x = 6; its top at y = 10 is not reached.
    ''' </summary>
    <Fact>
    Public Sub LineIsIntersectedWithArcLineAndPolylineParts()
        Dim hits As New Points()
        Assert.Equal(4, geomath_IntersectLineAndPolyline(Line(0, 4, 10, 4), Chain(Arc(), Line(1, 0, 1, 10), Polyline(2, 0, 2, 10, 6, 10, 6, 0)), False, hits))
        Assert.Equal({3.0, 4, 1, 4, 2, 4, 6, 4}, Coords(hits))
    End Sub

    ''' <summary>
    ''' The segment from (-1, 4) to (10, 4) meets the line x = 1 and then the arc at (3, 4). On the
    ''' box polyline it meets the sides x = 2 and x = 6.
    ''' </summary>
    <Fact>
    Public Sub SegmentCountsHitsOnEveryPart()
        Dim hits As New Points()
        Assert.Equal(2, geomath_IntersectSegmentAndPolyline(Pt(-1, 4), Pt(10, 4), Chain(Line(1, 0, 1, 10), Arc()), False, hits))
        Assert.Equal({1.0, 4, 3, 4}, Coords(hits))
        hits = New Points()
        Assert.Equal(2, geomath_IntersectSegmentAndPolyline(Pt(-1, 4), Pt(10, 4), Polyline(2, 0, 2, 10, 6, 10, 6, 0), False, hits))
        Assert.Equal({2.0, 4, 6, 4}, Coords(hits))
    End Sub

    ''' <summary>
    ''' The triangle would be crossed by y = 4, but it adds no hit, so only the polyline at x = 2
    ''' and the line at x = 1 count. A plain line in place of a collection, or Nothing for the
    ''' points, gives 0.
    ''' </summary>
    <Fact>
    Public Sub LineIsIntersectedWithEachLinearMemberOfACollection()
        Dim hits As New Points()
        Dim members = Group(Polyline(2, 0, 2, 10), Polygon(0, 0, 9, 0, 9, 9), Line(1, 0, 1, 10))
        Assert.Equal(2, geomath_IntersectLineAndGeometryCollection(Line(0, 4, 10, 4), members, False, hits))
        Assert.Equal({2.0, 4, 1, 4}, Coords(hits))
        Assert.Equal(0, geomath_IntersectLineAndGeometryCollection(Line(0, 4, 10, 4), Line(1, 0, 1, 10), False, hits))
        Assert.Equal(0, geomath_IntersectLineAndGeometryCollection(Line(0, 4, 10, 4), members, False, Nothing))
    End Sub

    ''' <summary>
    ''' -1 and -2 mark a first or second geometry of Nothing, -3 and -4 a first or second geometry
    ''' of the wrong kind, and -5 a points collection of Nothing. For the segment form, -5 comes
    ''' before -4 when both apply. No error path adds to hits.
    ''' </summary>
    <Fact>
    Public Sub IntersectionsGiveErrorCodesForWrongInput()
        Dim hits As New Points(), seg As Object = Line(0, 0, 1, 1), area As Object = Polygon(0, 0, 1, 0, 1, 1)
        Assert.Equal({-1, -2, -3, -4, -5}, {geomath_IntersectPolylines(Nothing, seg, False, hits), geomath_IntersectPolylines(seg, Nothing, False, hits),
            geomath_IntersectPolylines(area, seg, False, hits), geomath_IntersectPolylines(seg, area, False, hits), geomath_IntersectPolylines(seg, seg, False, Nothing)})
        Assert.Equal({-1, -2, -4, -5}, {geomath_IntersectArcAndPolyline(Nothing, seg, False, hits), geomath_IntersectArcAndPolyline(Arc(), Nothing, False, hits),
            geomath_IntersectArcAndPolyline(Arc(), area, False, hits), geomath_IntersectArcAndPolyline(Arc(), seg, False, Nothing)})
        Assert.Equal({-1, -2, -3, -4, -5}, {geomath_IntersectLineAndPolyline(Nothing, seg, False, hits), geomath_IntersectLineAndPolyline(seg, Nothing, False, hits),
            geomath_IntersectLineAndPolyline(Arc(), seg, False, hits), geomath_IntersectLineAndPolyline(seg, area, False, hits), geomath_IntersectLineAndPolyline(seg, seg, False, Nothing)})
        Assert.Equal({-1, -1, -2, -5, -4}, {geomath_IntersectSegmentAndPolyline(Nothing, Pt(1, 1), seg, False, hits), geomath_IntersectSegmentAndPolyline(Pt(0, 0), Nothing, seg, False, hits),
            geomath_IntersectSegmentAndPolyline(Pt(0, 0), Pt(1, 1), Nothing, False, hits), geomath_IntersectSegmentAndPolyline(Pt(0, 0), Pt(1, 1), area, False, Nothing),
            geomath_IntersectSegmentAndPolyline(Pt(0, 0), Pt(1, 1), area, False, hits)})
        Assert.Equal(0, hits.Count)
    End Sub

    ''' <summary>
    ''' The line y = 4 crosses the circle at (±3, 4), and both points lie on the upper arc, so kind
    ''' is 2. The segment up from the origin meets it once, at (0, 5). The points (±3, -4) lie below
    ''' the arc's ends at y = -3, so kind is 0.
    ''' </summary>
    <Fact>
    Public Sub SegmentIsIntersectedWithTheArcNotTheWholeCircle()
        ' The arc runs counter-clockwise over the top from (4,-3) to (-4,-3), so the circle's bottom is not on it.
        Dim major = Arc(0, 0, 5, 4, -3, -4, -3, True)
        Dim i1 As AdvPoint = Nothing, i2 As AdvPoint = Nothing, kind As Integer
        NOISSegmentIntersectArc(Pt(-10, 4), Pt(10, 4), major, i1, i2, kind)
        Assert.Equal({2.0, 3, 4, -3, 4}, {kind, i1.X, i1.Y, i2.X, i2.Y})
        NOISSegmentIntersectArc(Pt(0, 0), Pt(0, 10), major, i1, i2, kind)
        Assert.Equal({1.0, 0, 5}, {kind, i1.X, i1.Y})
        NOISSegmentIntersectArc(Pt(-10, -4), Pt(10, -4), major, i1, i2, kind)
        Assert.Equal(0, kind)
        ' The line crosses the quarter arc's circle at (3, 4) on the arc and at (-3, 4) off it.
        NOISSegmentIntersectArc(Pt(-10, 4), Pt(10, 4), Arc(), i1, i2, kind)
        Assert.Equal({1.0, 3, 4}, {kind, i1.X, i1.Y})
    End Sub

    ''' <summary>
    ''' The circle has centre (5, 0) and radius 3. The line y = 0 gives (8, 0) and then (2, 0). The
    ''' tangent y = 3 touches at (5, 3). The segment up x = 5 keeps (5, 3) and not (5, -3), which
    ''' lies below its start. The line y = 4 and the zero-length segment give 0.
    ''' </summary>
    <Fact>
    Public Sub SegmentIsIntersectedWithACircleStrictlyInsideTheSegment()
        Dim r1 = Pt(0, 0), r2 = Pt(0, 0)
        Assert.Equal(2, NOISSegmentIntersecSircle(5, Pt(0, 0), Pt(10, 0), Pt(5, 0), 3, r1, r2))
        Assert.Equal({8.0, 0, 2, 0}, Coord(r1).Concat(Coord(r2)))
        Assert.Equal(1, NOISSegmentIntersecSircle(5, Pt(0, 3), Pt(10, 3), Pt(5, 0), 3, r1, r2))
        Assert.Equal({5.0, 3}, Coord(r1))
        Assert.Equal(1, NOISSegmentIntersecSircle(5, Pt(5, 0), Pt(5, 10), Pt(5, 0), 3, r1, r2))
        Assert.Equal({5.0, 3}, Coord(r1))
        Assert.Equal(0, NOISSegmentIntersecSircle(5, Pt(0, 4), Pt(10, 4), Pt(5, 0), 3, r1, r2))
        Assert.Equal(0, NOISSegmentIntersecSircle(5, Pt(1, 1), Pt(1, 1), Pt(5, 0), 3, r1, r2))
    End Sub

    ''' <summary>
    ''' (5, 3) is 3 from the edge y = 0 and 5 from the edge x = 10, so it lands at (5, 0).
    ''' </summary>
    <Fact>
    Public Sub PointIsProjectedOntoTheNearestSegment()
        Dim projected As point = Nothing
        Assert.Equal(0, geomath_ProjectPointOnPolyline(Polyline(0, 0, 10, 0, 10, 10), Pt(5, 3), projected))
        Assert.Equal({5.0, 0}, Coord(projected))
    End Sub

    ''' <summary>
    ''' Beyond the end of a single line, the projection clamps to (10, 0) and returns 1. With the
    ''' edge x = 10 added, (12, 3) lands at (10, 3) and returns 0. (6, 8) lies 10 from the origin,
    ''' so it scales to (3, 4) on the radius-5 arc. A polyline of one point gives -3.
    ''' </summary>
    <Fact>
    Public Sub ProjectionGivesOneForAnEndAndTakesEveryPartKind()
        Dim projected As point = Nothing
        Assert.Equal(1, geomath_ProjectPointOnPolyline(Line(0, 0, 10, 0), Pt(12, 3), projected))
        Assert.Equal({10.0, 0}, Coord(projected))
        Assert.Equal(0, geomath_ProjectPointOnPolyline(Chain(Line(0, 0, 10, 0), Polyline(10, 0, 10, 10)), Pt(12, 3), projected))
        Assert.Equal({10.0, 3}, Coord(projected))
        Assert.Equal(0, geomath_ProjectPointOnPolyline(Chain(Arc(), Line(20, 0, 20, 20)), Pt(6, 8), projected))
        Assert.Equal({3.0, 4}, Coord(projected))
        Assert.Equal({-1, -2, -3}, {geomath_ProjectPointOnPolyline(Nothing, Pt(0, 0), projected), geomath_ProjectPointOnPolyline(Line(0, 0, 1, 0), Nothing, projected),
            geomath_ProjectPointOnPolyline(Polyline(0, 0), Pt(0, 0), projected)})
    End Sub

    ''' <summary>
    ''' (2, 1) is 1 from the bottom edge and 2 from the left edge, so p1 is (2, 0) on the nearer
    ''' edge and p2 is (0, 1).
    ''' </summary>
    <Fact>
    Public Sub PointIsProjectedOntoThePolygonsTwoNearestEdges()
        Dim p1 = Pt(0, 0), p2 = Pt(0, 0)
        Assert.Equal(0, geomath_ProjectTwoPointsOnPolygon(Polygon(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), Pt(2, 1), p1, p2))
        Assert.Equal({2.0, 0, 0, 1}, Coord(p1).Concat(Coord(p2)))
    End Sub

    ''' <summary>
    ''' -1 and -2 mark a missing polygon or point, -4 a polyline in place of a polygon, and -3 a
    ''' polygon of only two vertices.
    ''' </summary>
    <Fact>
    Public Sub ProjectionOntoAPolygonGivesErrorCodes()
        Dim p1 = Pt(0, 0), p2 = Pt(0, 0), square = Polygon(0, 0, 10, 0, 10, 10)
        Assert.Equal({-1, -2, -4, -3}, {geomath_ProjectTwoPointsOnPolygon(Nothing, Pt(1, 1), p1, p2), geomath_ProjectTwoPointsOnPolygon(square, Nothing, p1, p2),
            geomath_ProjectTwoPointsOnPolygon(Polyline(0, 0, 1, 1), Pt(1, 1), p1, p2), geomath_ProjectTwoPointsOnPolygon(Polygon(0, 0, 10, 0), Pt(1, 1), p1, p2)})
    End Sub

    ''' <summary>
    ''' The very vertex object is returned: (6, 6) is nearest (5, 5), which is Points(2), and (1, 6)
    ''' is nearest the arc's End. With False, the closest vertex pair is (5, 0) and (4, 1), at a
    ''' distance of √2. With True, the expected pair is (0, 0) and (4, 1), at √17, so the middle
    ''' vertex (5, 0) is not used. A Line as the first argument gives -1.
    ''' </summary>
    <Fact>
    Public Sub NearestVertexAndVertexDistances()
        Dim corner = Polyline(1, 0, 5, 5, 9, 0)
        Assert.Same(corner.Points(2), geomath_FindNearestPoint(Chain(Line(0, 0, 1, 0), corner), Pt(6, 6)))
        Dim quarter = Arc()
        Assert.Same(quarter.End, geomath_FindNearestPoint(quarter, Pt(1, 6)))
        Assert.Null(geomath_FindNearestPoint(Polygon(0, 0, 1, 1), Pt(0, 0)))
        Assert.Null(geomath_FindNearestPoint(Nothing, Pt(0, 0)))
        Dim x1, y1, x2, y2 As Double
        Assert.Equal(Math.Sqrt(2), geomath_MinPointDistanceGeo(Polyline(0, 0, 5, 0, 10, 0), Polyline(4, 1, 20, 1), False, x1, y1, x2, y2), 9)
        Assert.Equal({5.0, 0, 4, 1}, {x1, y1, x2, y2})
        Assert.Equal(Math.Sqrt(17), geomath_MinPointDistanceGeo(Polyline(0, 0, 5, 0, 10, 0), Polyline(4, 1, 20, 1), True, x1, y1, x2, y2), 9)
        Assert.Equal({0.0, 0, 4, 1}, {x1, y1, x2, y2})
        Assert.Equal(5.0, geomath_MinPointDistanceGeo(Polyline(0, 0), Polyline(3, 4, 20, 1), True, x1, y1, x2, y2), 9)
        Assert.Equal(-1, geomath_MinPointDistanceGeo(Line(0, 0, 1, 0), Polyline(4, 1, 20, 1), False, x1, y1, x2, y2))
    End Sub

    <Fact>
    Public Sub DistanceEqualityAndDuplicates()
        ' The distance uses X and Y only: it is 5, not 13, although Z differs by 12.
        Assert.Equal(5, geomath_PointDistance(Pt(0, 0, 0), Pt(3, 4, 12)))
        Using box As New MessageBoxCloser()
            Assert.Equal(0, geomath_PointDistance(Nothing, Pt(3, 4)))
            Assert.Single(box.Texts)
        End Using
        ' 1 and 1.0004 count as equal, but 1 and 1.001 do not.
        Assert.True(geomath_IsEqual(1, 1.0004))
        Assert.False(geomath_IsEqual(1, 1.001))
        Dim pts = Polyline(10, 5, 10.25, 5.375, 1, 1, 10.5, 5, 1.25, 1).Points
        ' (10.25, 5.375) lies about 0.45 from (10, 5), and (1.25, 1) lies 0.25 from the
        ' non-adjacent (1, 1), so both go. (10.5, 5) lies exactly 0.5 away and stays.
        geomath_RemoveDuplicatePoints(pts, 0.5)
        Assert.Equal({10.0, 5, 1, 1, 10.5, 5}, Coords(pts))
    End Sub

    <Fact>
    Public Sub DirectionsHelperPointArcMidpointAndLineTest()
        ' geomath_atan2 is read as (x, y) with a result in [0, 2π), so (0, -1) gives 3π/2 and (-1,
        ' -1) gives 5π/4. The direction from (3, 3) to (2, 3) is π.
        Assert.Equal({0, Math.PI / 2, 3 * Math.PI / 2, 5 * Math.PI / 4, Math.PI}, {geomath_atan2(0.0001, 0), geomath_atan2(0, 1), geomath_atan2(0, -1),
            geomath_atan2(-1, -1), geomath_DirectionAngle(3, 3, 2, 3)})
        Dim p = Pt(0, 0)
        ' The helper point lies 2 from the midpoint of the first segment: True puts it to the left
        ' of the segment, or outside an arc, and False to the right, or inside. So the arc gives
        ' radius 7 × cos 45° = 4.949747, and the short arc under the origin gives (0, -7).
        Assert.Equal(0, geomath_GetHelperPoint90(Line(0, 0, 10, 0), 2, True, p))
        Assert.Equal({5.0, 2}, Coord(p))
        geomath_GetHelperPoint90(Chain(Polyline(0, 0, 0, 10, 5, 5)), 2, False, p)
        Assert.Equal({2.0, 5}, Coord(p))
        geomath_GetHelperPoint90(Arc(), 2, True, p)
        Assert.Equal({4.949747, 4.949747}, Coord(p))
        geomath_GetHelperPoint90(Arc(), 2, False, p)
        Assert.Equal({2.12132, 2.12132}, Coord(p))
        geomath_GetHelperPoint90(Arc(0, 0, 5, 3, -4, -3, -4), 2, True, p)
        Assert.Equal({0.0, -7}, Coord(p))
        ' The error codes are -1 for Nothing, -2 for a polygon, and -3 for a chain nested in a
        ' chain.
        Assert.Equal({-1, -2, -3}, {geomath_GetHelperPoint90(Nothing, 2, True, p), geomath_GetHelperPoint90(Polygon(0, 0, 1, 1), 2, True, p),
            geomath_GetHelperPoint90(Chain(Chain(Line(0, 0, 1, 1))), 2, True, p)})
        Assert.Equal({0.707107, 0.707107}, Coord(geomath_GetArcMidpoint(Pt(1, 0), Pt(0, 1), 1)))
        Assert.Equal({True, True, True, True, False, False}, {geomath_ObjectIsLine(Arc()), geomath_ObjectIsLine(Chain()), geomath_ObjectIsLine(Line(0, 0, 1, 1)),
            geomath_ObjectIsLine(Polyline()), geomath_ObjectIsLine(Polygon()), geomath_ObjectIsLine(Nothing)})
    End Sub

    ''' <summary>
    ''' The composite comes back as a new composite with its parts in reverse order, each part
    ''' reversed in place: the polyline runs (1,1), (1,0), (0,0), and the segment's ends are
    ''' swapped. The arc and the ring are the same objects with their direction reversed, and the
    ''' radius is kept. A point gives Nothing and one message.
    ''' </summary>
    <Fact>
    Public Sub ReorderTurnsEachKindInPlaceAndACompositeIntoANewOne()
        Dim seg = Line(0, 0, 1, 2), poly = Polyline(0, 0, 1, 0, 1, 1)
        Dim turned = DirectCast(geomath_ReorderObject(Chain(seg, poly)), CompositePolylineGeometry)
        Assert.Same(poly, turned(1))
        Assert.Same(seg, turned(2))
        Assert.Equal({1.0, 1, 1, 0, 0, 0, 1, 2, 0, 0}, Coords(poly.Points).Concat({seg.Start.X, seg.Start.Y, seg.End.X, seg.End.Y}))
        Dim quarter = Arc(), ring = Polygon(0, 0, 2, 0, 2, 2, 0, 0)
        Assert.Same(quarter, geomath_ReorderObject(quarter))
        Assert.Equal({0.0, 5, 5, 0, 5}, {quarter.Start.X, quarter.Start.Y, quarter.End.X, quarter.End.Y, quarter.Radius})
        Assert.Same(ring, geomath_ReorderObject(ring))
        Assert.Equal({0.0, 0, 2, 2, 2, 0, 0, 0}, Coords(ring.Points))
        Using box As New MessageBoxCloser()
            Assert.Null(geomath_ReorderObject(Pt(0, 0)))
            Assert.Single(box.Texts)
        End Using
    End Sub
End Class
