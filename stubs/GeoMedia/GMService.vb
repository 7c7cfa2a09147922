' Stand-in for GeoMedia's Intergraph.GeoMedia.GMService interop types: the host's preference set, a plain
' store of named values, and the map view tooltip, which takes the located objects and shows nothing.
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.GMService

    Public Class PreferenceSet
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>True and the value for a preference that has been set, False otherwise.</summary>
        Public Function GetValue(ByVal name As String, ByRef value As Object, ByVal flags As PService.PreferenceSetConstants) As Boolean
            Return m_values.TryGetValue(name, value)
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            m_values(name) = value
        End Sub
    End Class

    <ProgId("GMService.MapViewTooltip")>
    Public Class MapViewTooltip
        Public Sub ProcessTooltip(ByVal located As PView.LocatedObjectsCollection)
        End Sub
    End Class

End Namespace
