' Plain holder pairing a recordset row bookmark with processing, geometry-type, reversal and
' ring-number fields.
Imports Intergraph.GeoMedia.PClient

<CLSCompliant(False)>
Public Class FeatureReference

    Public GRecordset As GRecordset
    Public Bookmark As Object
    Public Processed As Boolean
    Public GeometryType As Integer
    Public IsReversed As Boolean
    Public RingNumber As Integer
End Class
