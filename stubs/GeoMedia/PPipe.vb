' Stand-in for GeoMedia's Intergraph.GeoMedia.PPipe interop types: two pipes over the stand-in's recordsets
' (see PDBPipe.vb). The centre-point pipe adds a point geometry field: an area's interior point, the point half
' way along a line, or the point itself (handed on to NetTopologySuite). The spatial subset pipe only names its
' input: it passes every row on, unfiltered.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PDBPipe
Imports Intergraph.GeoMedia.Topology

Namespace Intergraph.GeoMedia.PPipe

    Public Class SpatialSubsetPipe
        Inherits Pipe

        Friend Overrides Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)
            output.SetFields(input.Fields)
            output.Rows.AddRange(input.Rows)
        End Sub
    End Class

    <ProgId("GeoMedia.CenterPointPipe")>
    Public Class CenterPointPipe
        Inherits Pipe
        Public Property InputGeometryFieldName As String
        Public Property OutputGeometryFieldName As String

        Friend Overrides Sub Fill(ByVal output As GRecordsetClass, ByVal input As GRecordsetClass)
            Dim i = Ordinal(input, InputGeometryFieldName)
            output.SetFields(input.Fields.Concat({New GFieldClass With {.Name = OutputGeometryFieldName, .Type = EgFieldType.egGeometry}}))
            For Each row In input.Rows
                Dim centre = If(IsDBNull(row(i)), DBNull.Value, GeometryStorage.ToBlob(Nts.CenterPoint(GeometryStorage.FromBlob(DirectCast(row(i), Byte())))))
                output.Rows.Add(row.Concat({centre}).ToArray())
            Next
        End Sub
    End Class

End Namespace
