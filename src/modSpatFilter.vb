' Prepares geometries for spatial filtering. SpatialFilterGeometry builds a rectangular polygon,
' TransFormGeom moves a geometry between the coordinate-system manager's space and a geometry
' field's space, and SpatialFilterToBlob serializes a transformed geometry to a blob.
' TransFormGeomToServer, TransFormGeomToServer2 and SpatialFilterToBlob all reach TransFormGeom
' with the gmtdToServer direction, and the first of these looks the field up by name. Errors are
' shown in a message box rather than rethrown, leaving Nothing or False as the result.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PCSS
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PView
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PDBPipe
Imports Intergraph.GeoMedia.GMService
Module modSpatFilter
    'Lag polygongeometrien som defninerer spatial filter'n  
    Public Function SpatialFilterGeometry(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As PolygonGeometry
        ' Builds a closed rectangle from two opposite corners at Z 0: for X1=0, Y1=0, X2=10, Y2=5
        ' the vertices are (0,0), (0,5), (10,5), (10,0) and back to (0,0). One Point object is
        ' reset and added for each vertex, and on an error the function returns Nothing.
        Dim pntTemp As Point
        Dim vPolygon As PolygonGeometry = Nothing
        pntTemp = Nothing
        Try
            vPolygon = NOCreateObject("GeoMedia.PolygonGeometry")
            pntTemp = NOCreateObject("GeoMedia.Point")
            pntTemp.Z = 0
            pntTemp.X = X1
            pntTemp.Y = Y1
            vPolygon.Points.Add(pntTemp)
            pntTemp.X = X1
            pntTemp.Y = Y2
            vPolygon.Points.Add(pntTemp)
            pntTemp.X = X2
            pntTemp.Y = Y2
            vPolygon.Points.Add(pntTemp)
            pntTemp.X = X2
            pntTemp.Y = Y1
            vPolygon.Points.Add(pntTemp)
            pntTemp.X = X1
            pntTemp.Y = Y1
            vPolygon.Points.Add(pntTemp)
            SpatialFilterGeometry = vPolygon
        Catch ex As Exception
            MsgBox(Err.Description, , "modSpatFilter.SpatialFilterGeometry")
        Finally
            ' Only the local reference is cleared; the polygon has already been assigned as the
            ' return value.
            vPolygon = Nothing
            If pntTemp Is Nothing Then
            Else
                NOFinalReleaseComObject(pntTemp)
                pntTemp = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Looks up the geometry field named strGeomName in the recordset's fields and transforms
    ''' objGeomIn toward that field's space. Returns Nothing if the lookup or the transform fails.
    ''' </summary>
    Public Function TransFormGeomToServer(CoordSystemsMgr As CoordSystemsMgr, _
        objRS As GRecordset, strGeomName As String, objGeomIn As Object) As Object
        Dim objGeomField As GField = Nothing
        Dim objGFields As GFields = Nothing
        Try
            objGFields = objRS.GFields
            objGeomField = objGFields.Item(strGeomName)
            TransFormGeomToServer = TransFormGeomToServer2(CoordSystemsMgr, objGeomField, objGeomIn)
        Catch ex As Exception
            MsgBox(Err.Description, , "modSpatFilter.TransFormGeomToServer")
        Finally
            NOFinalReleaseComObject(objGeomField)
            NOFinalReleaseComObject(objGFields)
        End Try
    End Function

    ''' <summary>
    ''' Fixes the direction to gmtdToServer, so callers that already hold the field need not pass a
    ''' direction.
    ''' </summary>
    Public Function TransFormGeomToServer2(CoordSystemsMgr As CoordSystemsMgr, _
            objGeomField As GField, _
            objGeomIn As Object) As Object
        TransFormGeomToServer2 = TransFormGeom(CoordSystemsMgr, _
            objGeomField, objGeomIn, TransFormDirectionConstants.gmtdToServer)
    End Function

    'Trnsformerer geom Ut eller inn..
    Public Function TransFormGeom(ByVal CoordSystemsMgr As CoordSystemsMgr, _
        ByVal objGeomField As GField, _
        ByVal objGeomIn As Object,
        Optional Direction As TransformDirectionConstants = TransFormDirectionConstants.gmtdToServer) As Object

        ' Builds a transformation path between the coordinate-system manager and the geometry
        ' field, rebuilds objGeomIn from a storage blob, then transforms the rebuilt geometry
        ' along that path in Direction. objGeomIn itself is never passed to the transform. Returns
        ' Nothing when any step fails.
        Dim objCSMtoGFieldPath As AltCoordSystemPath
        Dim objGeomOut
        Dim objStorageService As GeometryStorageService
        Dim objTrans As ServerTransService = Nothing

        objCSMtoGFieldPath = Nothing
        objStorageService = Nothing
        objGeomOut = Nothing
        Dim objBlob = Nothing
        Try
            objTrans = NOCreateObject("GeoMedia.ServerTransService")
            objCSMtoGFieldPath = Nothing
            'lag transformasjonskjede
            objTrans.CreateSimpleTransFromCSMtoGeometryField(CoordSystemsMgr, _
                objGeomField, objCSMtoGFieldPath)
            'deserialiser geomtri 
            objStorageService = NOCreateObject("GeoMedia.GeometryStorageService")
            ' Storing to a blob and reading it back yields objGeomOut, which is the object the
            ' transform then acts on.
            objStorageService.GeometryToStorage(objGeomIn, objBlob)
            objStorageService.StorageToGeometry(objBlob, objGeomOut)
            'uttrans geometri
            objTrans.TransformGeometry(objGeomOut, objCSMtoGFieldPath, _
                Direction)
            TransFormGeom = objGeomOut
        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "modSpatFilter.TransFormGeom")
        Finally
            NOFinalReleaseComObject(objCSMtoGFieldPath)
            If objCSMtoGFieldPath Is Nothing Then Else objCSMtoGFieldPath = Nothing
            NOReleaseComObject(objStorageService)
            If objStorageService Is Nothing Then Else objStorageService = Nothing
            NOFinalReleaseComObject(objTrans)
            If objTrans Is Nothing Then Else objTrans = Nothing
        End Try
    End Function
    'Gaph object to blob - måndatory only for first one
    Public Function SpatialFilterToBlob(CoordSystemsMgr As CoordSystemsMgr, _
        objGeomField As GField, _
        objGeomIn As Object, ByRef vSFblob As Object) As Boolean
        ' Turns objGeomIn into a filter blob in the field's space through three steps: a storage
        ' round trip, the to-server transform via TransFormGeomToServer2, and serialization of the
        ' result into vSFblob. Returns True when no exception reaches this function's handler.
        ' TransFormGeom reports its own failures and yields Nothing instead of throwing.
        Dim objGeomOut = Nothing
        Dim objGeomInOut = Nothing
        Dim objStorageService As GeometryStorageService = Nothing
        Dim objBlob = Nothing
        SpatialFilterToBlob = False

        Try
            'Serialiser geom slik at det kan transformeres
            objStorageService = NOCreateObject("GeoMedia.GeometryStorageService")
            objStorageService.GeometryToStorage(objGeomIn, objBlob)
            objStorageService.StorageToGeometry(objBlob, objGeomOut)
            objGeomInOut = TransFormGeomToServer2(CoordSystemsMgr, _
                objGeomField, objGeomOut)
            objStorageService.GeometryToStorage(objGeomInOut, vSFblob)
            SpatialFilterToBlob = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, vbOKOnly, "modSpatFilter.SpatialFilterToBlob")
        Finally
            NOFinalReleaseComObject(objGeomOut)
            If objGeomOut Is Nothing Then Else objGeomOut = Nothing
            NOFinalReleaseComObject(objGeomInOut)
            If objGeomInOut Is Nothing Then Else objGeomInOut = Nothing
            NOReleaseComObject(objStorageService)
            If objStorageService Is Nothing Then Else objStorageService = Nothing
        End Try
    End Function

End Module
