' Stand-in for GeoMedia's event control (Intergraph.GeoMedia.GMEventControlLib and its ActiveX wrapper).
' Nothing hosts ActiveX here: the control is a plain class that the listener stack hands on.
Namespace AxIntergraph.GeoMedia.GMEventControlLib

    Public Class AxEventControl
    End Class

End Namespace
