' Stand-in for GeoMedia's Intergraph.GeoMedia.GeoMathSvc interop types: the math service computes real
' results from the stand-in's geometries.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic

Namespace Intergraph.GeoMedia.GeoMathSvc

    <ProgId("GeoMedia.GeoMathService")>
    Public Class GeoMathService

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
    End Class

End Namespace
