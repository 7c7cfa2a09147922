Imports Intergraph.GeoMedia.PBasic

''' <summary>modGeom's jobs: rectangles, boxes, corners, octagons, point in area, arcs, centre points, measures.</summary>
Public Class ModGeomTests
    Inherits DataTest

    ''' <summary>A 10 by 10 square with a 2 by 2 hole in its middle.</summary>
    Private Shared Function Holed() As BoundaryGeometry
        ' The perimeter is 40 outside plus 8 for the hole, 48 in all, and the area is 100 minus 4,
        ' 96 in all. These figures are checked in the measures test.
        Dim area As New BoundaryGeometry With {.Exterior = Polygon(0, 0, 10, 0, 10, 10, 0, 10)}
        area.Holes.Add(Polygon(4, 4, 6, 4, 6, 6, 4, 6))
        Return area
    End Function

    <Fact>
    Public Sub RectangleBoxCornersAndOctagon()
        ' The closed ring starts and ends at (0,0) and runs through (0,5), (10,5) and (10,0),
        ' which is five points.
        Assert.Equal({0.0, 0, 0, 5, 10, 5, 10, 0, 0, 0}, Coords(modGeom.RectToPolygonGeom(0, 0, 10, 5).Points))
        ' The arrays are read from index 1 with a count of 4, so the 99 at index 0 must not reach
        ' the bounds.
        Dim east = {99.0, 10, 10, 0, 0}, north = {99.0, 5, 0, 0, 5}
        Dim xMin, yMin, xMax, yMax As Double
        modGeom.GetBoundingRectangle(4, east, north, xMin, yMin, xMax, yMax)
        Assert.Equal({0.0, 0, 10, 5}, {xMin, yMin, xMax, yMax})
        Dim corners(4) As Short
        modGeom.GetCornersOrientation(east, north, xMin, yMin, xMax, yMax, corners)
        ' The corners are numbered counter-clockwise from the lower left: (10,5) is 3, (10,0) is
        ' 2, (0,0) is 1 and (0,5) is 4.
        Assert.Equal(New Short() {3, 2, 1, 4}, corners.Skip(1))
        Dim octagon = modGeom.CalcOctagon(1, 2, 10)
        Assert.Equal(9, octagon.Count)
        ' Centre (1,2) with distance 10 gives point 1 directly north at (1,12) and point 3 west at
        ' (-9,2), in 45° steps. Point 9 repeats point 1 to close the ring.
        Assert.Equal({1.0, 12, -9, 2, 1, 12}, {octagon(1).X, octagon(1).Y, octagon(3).X, octagon(3).Y, octagon(9).X, octagon(9).Y})
    End Sub

    <Fact>
    Public Sub PointInAreaCountsHolesAndEdges()
        Dim area = Holed()
        ' Points inside the hole or outside the exterior are out. A point on an edge, whether the
        ' exterior edge at (0,5) or the hole's edge at (4,5), counts as inside by default and as
        ' outside when the flag is False.
        Assert.Equal({True, False, False, True, False, True, False},
                     {modGeom.IsPointInPolygon(area, Pt(2, 2)), modGeom.IsPointInPolygon(area, Pt(5, 5)), modGeom.IsPointInPolygon(area, Pt(12, 5)),
                      modGeom.IsPointInPolygon(area, Pt(0, 5)), modGeom.IsPointInPolygon(area, Pt(0, 5), False),
                      modGeom.IsPointInPolygon(area, Pt(4, 5)), modGeom.IsPointInPolygon(area, Pt(4, 5), False)})
        Assert.True(modGeom.IsPointInPolygon(Polygon(0, 0, 4, 0, 0, 4), Pt(1, 1)))
        ' A line encloses no area, so no point is inside it.
        Assert.False(modGeom.IsPointInPolygon(Line(0, 0, 4, 4), Pt(1, 1)))
    End Sub

    <Fact>
    Public Sub ArcRadiusRiseMidpointAndThreePoints()
        Dim suggested As Double
        ' The chord from (0,0) to (6,8) is 10 long, so the radius must be at least 5 in size. -4
        ' is refused and -5 is suggested with its sign kept, while 7 is accepted as given.
        Assert.False(modGeom.IsRadiusLegal(0, 0, 6, 8, -4, suggested))
        Assert.Equal(-5.0, suggested)
        Assert.True(modGeom.IsRadiusLegal(0, 0, 6, 8, 7, suggested))
        Assert.Equal(7.0, suggested)
        ' Chord 8 and radius 5 give a rise of 5 - √(25 - 16) = 2.
        Assert.Equal(2.0, modGeom.GetArcPilhøyde(0, 0, 8, 0, 5, False), 9)
        Dim radius As Double, greaterThanPi As Boolean, x, y As Double
        ' East through north to west is a half circle. The sign of the radius, -5, carries the
        ' turning direction, and exactly π is not greater than π.
        modGeom.ComputeArcBy3Points(5, 0, 0, 5, -5, 0, radius, greaterThanPi)
        Assert.Equal(-5.0, radius, 9)
        Assert.False(greaterThanPi)
        modGeom.ComputeArcByRadiusAndPoints(5, 0, -5, 0, radius, greaterThanPi, x, y)
        Assert.Equal({0.0, 5}, {Math.Round(x, 9), Math.Round(y, 9)})
        ' East through west to north spans 270°, which gives radius +5 and the greater-than-π
        ' flag.
        modGeom.ComputeArcBy3Points(5, 0, -5, 0, 0, 5, radius, greaterThanPi)
        Assert.Equal(5.0, radius, 9)
        Assert.True(greaterThanPi)
        modGeom.ComputeArcByRadiusAndPoints(5, 0, 0, 5, radius, greaterThanPi, x, y)
        ' For the 270° arc from east to north, the midpoint lies at 225°: 5·(-√½) ≈ -3.535534 on
        ' both axes.
        Assert.Equal({-3.535534, -3.535534}, {Math.Round(x, 6), Math.Round(y, 6)})
    End Sub

    <Fact>
    Public Sub RepresentativePointOfAnAreaALineAndAPoint()
        Assert.Equal({2.0, 2}, Coord(modGeom.GetRepresentationPoint(Polygon(0, 0, 4, 0, 4, 4, 0, 4), View)))
        ' The polyline is 4 + 2 long, so halfway along it, at 3, lies at (3,0).
        Assert.Equal({3.0, 0}, Coord(modGeom.GetRepresentationPoint(Polyline(0, 0, 4, 0, 4, 2), View)))
        Dim raised = Spot(3, -4)
        raised.Origin.Z = 5
        ' With bIgnoreZ False, a point keeps its Z of 5.
        Dim centre = modGeom.GetRepresentationPoint(raised, View, bIgnoreZ:=False)
        Assert.Equal({3.0, -4, 5}, {centre.X, centre.Y, centre.Z})
    End Sub

    <Fact>
    Public Sub FunctionalAttributesGiveAGeometryARowAndNeedACoordinateSystem()
        ' Without a view, the coordinate system comes from the application. GEOMETRIES splits the
        ' group into its parts in their original order.
        Dim parts = modGeom.GeomFunctionalAttributes(Group(Line(0, 0, 1, 1), Holed()), "GEOMETRIES(Input.Geometry)")
        Assert.Equal({"LineGeometry", "BoundaryGeometry"}, parts.Cast(Of Object)().Select(Function(g) CStr(g.Type)))
        Assert.Null(modGeom.GeomFunctionalAttributes(Line(0, 0, 1, 1), "FILTERAREAL(Input.Geometry)", View))
        ' Once the application is gone and no view is passed, the call shows the message and gives
        ' Nothing.
        gobjGeoApp = Nothing
        Using box As New MessageBoxCloser()
            Assert.Null(modGeom.GeomFunctionalAttributes(Line(0, 0, 1, 1), "GEOMETRIES(Input.Geometry)"))
            Assert.Equal("Illegal call, MapView not found", box.Texts.Single())
        End Using
    End Sub

    <Fact>
    Public Sub MeasuresOfAreasLinesAndPoints()
        Dim length, area As Double
        modGeom.GeometryMeasure(Holed(), length, area)
        Assert.Equal({48.0, 96}, {length, area})
        ' The segments are 5 and 6 long, so the length is 11. A line has no area.
        modGeom.GeometryMeasure(Polyline(0, 0, 3, 4, 3, 10), length, area)
        Assert.Equal({11.0, 0}, {length, area})
        modGeom.GeometryMeasure(Spot(1, 1), length, area)
        Assert.Equal({0.0, 0}, {length, area})
    End Sub
End Class
