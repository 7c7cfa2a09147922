' Stand-in for GeoMedia's Intergraph.GeoMedia.PService interop types: the constants the library names.
Namespace Intergraph.GeoMedia.PService

    Public Enum PreferenceSetConstants
        gmpsDefault = 0
    End Enum

End Namespace
