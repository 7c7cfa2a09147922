Imports Intergraph.GeoMedia.PBasic
Imports GeoPoint = Intergraph.GeoMedia.GeoMathSvc.point

''' <summary>Builds stand-in geometries from coordinates, and reads coordinates back rounded to 6 decimals.</summary>
Module Geo
    ''' <summary>
    ''' Z defaults to 0, so calls with two arguments make flat points.
    ''' </summary>
    Function Pt(x As Double, y As Double, Optional z As Double = 0) As point
        Return New point With {.X = x, .Y = y, .Z = z}
    End Function

    Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As LineGeometry
        Dim g As New LineGeometry()
        g.Start.X = x1 : g.Start.Y = y1 : g.End.X = x2 : g.End.Y = y2
        Return g
    End Function

    ''' <summary>
    ''' Vertices come as a flat run of X, Y pairs, so Polyline(0, 0, 10, 0, 10, 10) has three
    ''' vertices.
    ''' </summary>
    Function Polyline(ParamArray xy As Double()) As PolylineGeometry
        Dim g As New PolylineGeometry()
        AddPoints(g.Points, xy)
        Return g
    End Function

    Function Polygon(ParamArray xy As Double()) As PolygonGeometry
        Dim g As New PolygonGeometry()
        AddPoints(g.Points, xy)
        Return g
    End Function

    ''' <summary>The arc round (0, 0) with radius 5 from (5, 0) to (0, 5), or one given in full.</summary>
    Function Arc(Optional ox As Double = 0, Optional oy As Double = 0, Optional r As Double = 5, Optional sx As Double = 5, Optional sy As Double = 0,
                 Optional ex As Double = 0, Optional ey As Double = 5, Optional greaterThanPi As Boolean = False) As ArcGeometry
        ' Coordinates are set on the arc's own Origin, Start and End points; GreaterThanPi chooses
        ' the long way round, as in the test with the arc from (4, -3) to (-4, -3).
        Dim g As New ArcGeometry With {.Radius = r, .GreaterThanPi = greaterThanPi}
        g.Origin.X = ox : g.Origin.Y = oy : g.Start.X = sx : g.Start.Y = sy : g.End.X = ex : g.End.Y = ey
        Return g
    End Function

    ''' <summary>
    ''' Parts are added in the order given, and the tests index them from 1, so turned(1) is the
    ''' first part.
    ''' </summary>
    Function Chain(ParamArray parts As Object()) As CompositePolylineGeometry
        Dim g As New CompositePolylineGeometry()
        For Each part In parts
            g.Add(part)
        Next
        Return g
    End Function

    Function Group(ParamArray parts As Object()) As GeometryCollection
        Dim g As New GeometryCollection()
        For Each part In parts
            g.Add(part)
        Next
        Return g
    End Function

    ''' <summary>
    ''' Rounding to 6 decimals lets computed values, such as 7/√2 read as 4.949747, compare exactly
    ''' with literals.
    ''' </summary>
    Function Coord(p As GeoPoint) As Double()
        Return {Math.Round(p.X, 6), Math.Round(p.Y, 6)}
    End Function

    ''' <summary>
    ''' The points are flattened into X1, Y1, X2, Y2 and so on, in collection order.
    ''' </summary>
    Function Coords(points As IEnumerable) As Double()
        Return points.Cast(Of GeoPoint)().SelectMany(AddressOf Coord).ToArray()
    End Function

    ''' <summary>
    ''' xy must hold an even count of values; each step reads xy(i) as X and xy(i + 1) as Y.
    ''' </summary>
    Private Sub AddPoints(points As Points, xy As Double())
        For i = 0 To xy.Length - 1 Step 2
            points.Add(Pt(xy(i), xy(i + 1)))
        Next
    End Sub
End Module
