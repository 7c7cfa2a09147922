' Stand-in for GeoMedia's Intergraph.GeoMedia.PRaster interop types: only the raster geometry's kind, for
' type tests. It holds no raster.
Namespace Intergraph.GeoMedia.PRaster

    Public Class RasterGeometry
    End Class

End Namespace
