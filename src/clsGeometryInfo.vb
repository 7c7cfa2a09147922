Imports Intergraph.GeoMedia.PBasic

''' <summary>
''' Facts about a single geometry.
''' </summary>
<CLSCompliant(False)>
Public Class clsGeometryInfo
    ''' <summary>
    ''' Fills objLow with the smallest and objHigh with the largest X, Y and Z of the geometry. Returns
    ''' False, and leaves both points unchanged, for Nothing or a geometry whose range cannot be found.
    ''' </summary>
    Public Function GetRange(ByVal objGeom As Object, ByVal objLow As point, ByVal objHigh As point) As Boolean
        Dim objGeoMath As Intergraph.GeoMedia.GeoMathSvc.GeoMathService = Nothing
        GetRange = False
        If objGeom Is Nothing Then Exit Function
        Try
            objGeoMath = NOCreateComObject("GeoMedia.GeoMathService")
            objGeoMath.GetRange(objGeom, objLow, objHigh)
            GetRange = True
        Catch ex As Exception
            GetRange = False
        Finally
            NOReleaseComObject(objGeoMath)
            objGeoMath = Nothing
        End Try
    End Function
End Class
