' Stand-in for GeoMedia's Intergraph.GeoMedia.PCSS interop types: a coordinate system that holds the
' properties the library reads, and its manager. It does not transform coordinates.
Namespace Intergraph.GeoMedia.PCSS

    Public Interface CoordSystemsMgr
        ReadOnly Property CoordSystem As CoordSystem
    End Interface

    Public Interface DGMCoordSystem
        ReadOnly Property StorageToProjectionScale As Double
    End Interface

    Public Class CoordSystemsMgrClass
        Implements CoordSystemsMgr
        Public ReadOnly Property CoordSystem As New CoordSystem() Implements CoordSystemsMgr.CoordSystem
    End Class

    Public Class CoordSystem
        Implements DGMCoordSystem
        Public Property StorageToProjectionScale As Double = 1 Implements DGMCoordSystem.StorageToProjectionScale
    End Class

End Namespace
