' Stand-in for GeoMedia's Intergraph.GeoMedia.Topology interop types: the factory merges (unions) every
' geometry fed to it into one, handed on to NetTopologySuite, in X and Y only. Lines are then joined end to end
' where they meet; what stays apart comes back as a GeometryCollection, and an area with holes as a
' BoundaryGeometry. It does not keep input groups apart, or use the number of breaks; the TopoSystem is only named.
' Nts turns the stand-in's geometries into NetTopologySuite's for the other services (arcs by their stroked
' points, a boundary as a polygon with holes), and finds centre points.
Imports System.Runtime.InteropServices
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.LinearReferencing
Imports NetTopologySuite.Operation.Linemerge
Imports NetTopologySuite.Operation.OverlayNG
Imports PB = Intergraph.GeoMedia.PBasic

Namespace Intergraph.GeoMedia.Topology

    <ProgId("GeoMedia.TopoFactory")>
    Public Class TopoFactory
        Private ReadOnly m_inputs As New List(Of Geometry)
        Private m_groups As Integer

        Public Function BeginInputGroup() As Integer
            m_groups += 1
            Return m_groups
        End Function

        Public Sub EndInputGroup()
        End Sub

        Public Sub BeginInputFeature()
        End Sub

        Public Sub EndInputFeature()
        End Sub

        Public Sub AddGeometryBlob(ByVal blob As Object)
            m_inputs.Add(Nts.ToNts(PB.GeometryStorage.FromBlob(DirectCast(blob, Byte()))))
        End Sub

        ''' <summary>The union of every input, on a grid of the tolerance, as a blob; Nothing when it is empty.</summary>
        Public Function GetMergedGeometryBlob(ByVal tolerance As Double, ByVal maxBreaks As Integer, ByRef success As Integer, ByRef outputId As Integer) As Object
            Dim merged = UnaryUnionNG.Union(Nts.Factory.BuildGeometry(m_inputs), New PrecisionModel(1 / tolerance))
            If merged.Dimension = Dimension.Curve Then
                Dim joiner As New LineMerger()
                joiner.Add(merged)
                merged = Nts.Factory.BuildGeometry(joiner.GetMergedLineStrings())
            End If
            Dim result = FromNts(merged)
            success = If(result Is Nothing, 0, 1)
            outputId = m_groups
            Return If(result Is Nothing, Nothing, PB.GeometryStorage.ToBlob(result))
        End Function

        Public Sub ClearAll()
            m_inputs.Clear()
            m_groups = 0
        End Sub

        Private Shared Function FromNts(ByVal g As Geometry) As Object
            If g.IsEmpty Then Return Nothing
            If g.NumGeometries > 1 Then
                Dim collection As New PB.GeometryCollection()
                For i = 0 To g.NumGeometries - 1
                    collection.Add(FromNts(g.GetGeometryN(i)))
                Next
                Return collection
            End If
            g = g.GetGeometryN(0)
            If TypeOf g Is Point Then
                Dim p As New PB.PointGeometry()
                p.Origin.X = g.Coordinate.X : p.Origin.Y = g.Coordinate.Y
                Return p
            End If
            If TypeOf g Is Polygon AndAlso DirectCast(g, Polygon).NumInteriorRings > 0 Then
                Dim boundary As New PB.BoundaryGeometry With {.Exterior = FromNts(Nts.Factory.CreatePolygon(DirectCast(g, Polygon).Shell))}
                For Each hole In DirectCast(g, Polygon).Holes
                    boundary.Holes.Add(FromNts(Nts.Factory.CreatePolygon(hole)))
                Next
                Return boundary
            End If
            Dim points As PB.Points
            Dim result As Object
            If TypeOf g Is Polygon Then
                result = New PB.PolygonGeometry() : points = DirectCast(result, PB.PolygonGeometry).Points
            Else
                result = New PB.PolylineGeometry() : points = DirectCast(result, PB.PolylineGeometry).Points
            End If
            For Each c In If(TypeOf g Is Polygon, DirectCast(g, Polygon).Shell.Coordinates, g.Coordinates)
                points.Add(New PB.point With {.X = c.X, .Y = c.Y})
            Next
            Return result
        End Function
    End Class

    Public Class TopoSystem
    End Class

    Friend Module Nts
        Friend ReadOnly Factory As New GeometryFactory()

        Friend Function ToNts(ByVal g As Object) As Geometry
            If TypeOf g Is PB.GeometryCollection OrElse TypeOf g Is PB.CompositePolylineGeometry Then
                Return Factory.BuildGeometry(DirectCast(g, IEnumerable).Cast(Of Object)().Select(AddressOf ToNts).ToList())
            End If
            If TypeOf g Is PB.BoundaryGeometry Then
                Dim b = DirectCast(g, PB.BoundaryGeometry)
                Return Factory.CreatePolygon(Ring(b.Exterior), b.Holes.Cast(Of Object)().Select(AddressOf Ring).ToArray())
            End If
            Dim xy = PB.Vertices(g).Select(Function(p) New Coordinate(p.X, p.Y)).ToList()
            If TypeOf g Is PB.PointGeometry OrElse TypeOf g Is PB.OrientedPointGeometry Then Return Factory.CreatePoint(xy(0))
            If TypeOf g Is PB.PolygonGeometry Then Return Factory.CreatePolygon(Ring(g))
            Return Factory.CreateLineString(xy.ToArray())
        End Function

        ''' <summary>The closed ring of an area's vertices.</summary>
        Private Function Ring(ByVal area As Object) As LinearRing
            Dim xy = PB.Vertices(area).Select(Function(p) New Coordinate(p.X, p.Y)).ToList()
            If Not xy(0).Equals2D(xy(xy.Count - 1)) Then xy.Add(xy(0))
            Return Factory.CreateLinearRing(xy.ToArray())
        End Function

        ''' <summary>A new PointGeometry: an area's interior point, the point half way along a line, or the point.</summary>
        Friend Function CenterPoint(ByVal g As Object) As PB.PointGeometry
            Dim n = ToNts(g)
            Dim c = If(n.Dimension = Dimension.Curve, New LengthIndexedLine(n).ExtractPoint(n.Length / 2), n.InteriorPoint.Coordinate)
            Dim result As New PB.PointGeometry()
            result.Origin.X = c.X : result.Origin.Y = c.Y
            If TypeOf n Is Point Then result.Origin.Z = PB.Vertices(g).First().Z
            Return result
        End Function
    End Module

End Namespace
