' Stand-in for GeoMedia's Intergraph.GeoMedia.ExtendedPSLib interop types: the property-set interface that
' PClient's ExtendedPropertySetClass also implements (see PClient.vb), with only the GetValue the library reads.
Namespace Intergraph.GeoMedia.ExtendedPSLib

    Public Interface ExtendedPropertySet
        Function GetValue(ByVal name As String) As Object
    End Interface

End Namespace
