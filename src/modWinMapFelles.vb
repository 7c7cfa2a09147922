''' <summary>
''' Holds one GeoMedia Application reference that the whole project can reach; it stays Nothing
''' until something assigns it.
''' </summary>
Public Module modWinMapFelles

    Public gobjGeoApp As Intergraph.GeoMedia.GeoMedia.Application = Nothing

End Module
