' Stand-in for GeoMedia's Intergraph.GeoMedia.MapviewLib interop types. The map view belongs to the host and
' can't be had here: a plain state holder with its own coordinate system manager. It draws nothing.
Namespace Intergraph.GeoMedia.MapviewLib

    Public Class GMMapView
        Public ReadOnly Property CoordSystemsMgr As PCSS.CoordSystemsMgr = New PCSS.CoordSystemsMgrClass()

        Public Sub Refresh()
        End Sub
    End Class

End Namespace
