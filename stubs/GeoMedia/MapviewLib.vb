' Stand-in for GeoMedia's Intergraph.GeoMedia.MapviewLib interop types. The map view belongs to the host and
' can't be had here: a plain state holder.
Namespace Intergraph.GeoMedia.MapviewLib

    Public Class GMMapView
    End Class

End Namespace
