' Reads geometry information from GeoMedia recordsets. GetGeometryFieldName and GetGeometryName
' find the geometry field by reading the recordset's "PrimaryGeometryFieldName" extended property,
' and fall back to the first spatial or graphic field. GetRange can first transform the recordset
' through a map view. It then walks every row, loads each geometry through a geometry storage
' service, and asks clsGeometryInfo for two corner points. Grow uses those points to widen a
' running low/high box. Each routine sends errors through a message box to a CleanUp label that
' releases the COM objects it made.
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.MapviewLib

<CLSCompliant(False)>
Public Class clsRSUtil
    ''' <summary>
    ''' When objRS is Nothing this returns Nothing, which compares equal to "" in VB, so callers can
    ''' test the result against "" in every case.
    ''' </summary>
    Public Function GetGeometryFieldName(ByVal objRS As GRecordset) As String

        On Error GoTo ErrorHandler

        Dim objGfld As GField = Nothing
        Dim strFieldname As String = Nothing
        Dim objEPS As ExtendedPropertySet = Nothing

        ' This replaces On Error GoTo ErrorHandler, so from here on errors are skipped. A failed property
        ' lookup just leaves the name empty and leads to the field scan below.
        On Error Resume Next
        If objRS IsNot Nothing Then
            objEPS = objRS.GetExtension("ExtendedPropertySet")
            strFieldname = objEPS.GetValue("PrimaryGeometryFieldName")

            ' An empty or missing property falls back to a field scan, and the first spatial or
            ' graphic field in field order wins.
            If strFieldname = "" Then
                For Each objGfld In objRS.GFields
                    If objGfld.Type = FieldTypeConstants.gdbSpatial Or objGfld.Type = FieldTypeConstants.gdbGraphic Then
                        strFieldname = objGfld.Name
                        Exit For
                    End If
                Next objGfld
            End If
        End If

        GetGeometryFieldName = strFieldname

CleanUp:
        ' After the loop objGfld still refers to the matched field, or to the last field visited,
        ' so it is released here rather than inside the loop.
        NOReleaseComObject(objGfld)
        NOReleaseComObject(objEPS)
        Exit Function

ErrorHandler:
        MsgBox(Err.Description, , "NISPlanExportImport.clsRSUtil.GetGeometryFieldName")

        GoTo CleanUp

    End Function

    ''' <summary>
    ''' Works like GetGeometryFieldName and also reports the field subtype through iSubType. An
    ''' error before or after the property read reaches ErrorHandler, so unlike GetGeometryFieldName
    ''' an objRS of Nothing shows a message box.
    ''' </summary>
    Public Function GetGeometryName(ByVal objRS As GRecordset, Optional ByRef iSubType As Integer = -1) As String
        On Error GoTo ErrorHandler
        Dim strFieldname As String
        Dim objGfld As GField
        Dim objEPS As ExtendedPropertySet

        ' Resume Next covers only the property read below. An error anywhere else jumps to ErrorHandler,
        ' shows a message box and returns an empty result.
        objEPS = objRS.GetExtension("ExtendedPropertySet")

        On Error Resume Next
        strFieldname = objEPS.GetValue("PrimaryGeometryFieldName")

        On Error GoTo ErrorHandler
        ' The field scan always writes iSubType, even when the caller left it at its default -1.
        If strFieldname = "" Then
            For Each objGfld In objRS.GFields
                If objGfld.Type = FieldTypeConstants.gdbSpatial Or objGfld.Type = FieldTypeConstants.gdbGraphic Then
                    strFieldname = objGfld.Name
                    iSubType = objGfld.SubType
                    Exit For
                End If
            Next objGfld
            objGfld = Nothing
        Else
            ' When the name comes from the property, the subtype is looked up only if the caller
            ' passed something other than -1. For example, iSubType = 0 in gets the named field's
            ' SubType, while an omitted iSubType stays -1.
            If iSubType <> -1 Then
                iSubType = objRS.GFields(strFieldname).SubType
            End If
        End If

        GetGeometryName = strFieldname

CleanUp:
        ' Only the property set is released here, because the loop variable was set to Nothing
        ' after the scan.
        NOReleaseComObject(objEPS)
        Exit Function

ErrorHandler:
        MsgBox(Err.Description, , "GetGeometryName")
        GoTo CleanUp
    End Function

    ''' <summary>
    ''' Returns the bounding box of all geometries in objRS through the six ByRef values. If objRS
    ''' is Nothing or empty, those values are left exactly as the caller passed them.
    ''' </summary>
    Public Sub GetRange(ByVal objRS As GRecordset, _
                        ByRef X1 As Double, _
                        ByRef Y1 As Double, _
                        ByRef Z1 As Double, _
                        ByRef X2 As Double, _
                        ByRef Y2 As Double, _
                        ByRef Z2 As Double, _
                        Optional ByVal objMapView As GMMapView = Nothing)

        On Error GoTo ErrorHandler

        Dim objGeom As Object = Nothing
        Dim objLow As point
        Dim objHigh As point
        Dim objPoint2 As point
        Dim objPoint As point
        Dim strGeomField As String

        objPoint2 = New point
        objPoint = New point
        objLow = New point
        objHigh = New point

        Dim objGeomStore As GeometryStorageService = Nothing
        Dim objRange As New clsGeometryInfo
        Dim objRS2 As GRecordset = Nothing

        If objRS Is Nothing Then
            ' -- Beslutning: Vi skal returnere en null og returnerer.
            GoTo CleanUp
        ElseIf objRS.EOF And objRS.BOF Then
            ' -- Et tomt recordset gir ingen treff.
            GoTo CleanUp
        End If

        ' - Lager et geometristorage serviceobjekt -
        If gobjGeoApp Is Nothing Then
            ' With no gobjGeoApp the service is created through COM, otherwise through the
            ' application's CreateService.
            objGeomStore = CType(CreateObject("GeoMedia.GeometryStorageService"), GeometryStorageService)
        Else
            objGeomStore = CType(gobjGeoApp.CreateService("GeoMedia.GeometryStorageService"), GeometryStorageService)
        End If

        ' Low starts very large and high very negative, so the first point overwrites both. If no
        ' geometry yields a range, X1 stays 999999999 and X2 stays -999999999, so X1 > X2 signals
        ' an empty box.
        objLow.X = 999999999.0
        objLow.Y = 999999999.0
        objLow.Z = 999999999.0
        objHigh.X = -999999999.0
        objHigh.Y = -999999999.0
        objHigh.Z = -999999999.0

        ' - Finner adressene til objektene/objektene i RS-objektet -
        strGeomField = GetGeometryFieldName(objRS)

        ' -- Transform RS, hvis onskelig
        If objMapView Is Nothing Then
            objRS2 = objRS
        Else
            objRS2 = TransformRS(objMapView, objRS, strGeomField)
        End If

        ' Checked again because the recordset returned by TransformRS may be empty even when the
        ' input was not.
        If objRS2.BOF And objRS2.EOF Then
            GoTo CleanUp
        End If

        ' Starts from the first row whatever the caller's cursor was. When no map view is given
        ' this walks the caller's own recordset, which is left at EOF.
        objRS2.MoveFirst()
        Do Until objRS2.EOF

            ' GetGeometry fills objGeom by reference, and the same variable is reused for every
            ' row.
            objGeomStore.GetGeometry(objRS2.GFields(strGeomField), objGeom)

            ' - Finn geometriens range -
            If objRange.GetRange(objGeom, objPoint2, objPoint) Then
                Call Grow(objLow, objHigh, objPoint2)
                Call Grow(objLow, objHigh, objPoint)
            End If

            objRS2.MoveNext()
        Loop

        ' -- Sender høyre og venstre nedre koordinat ut -
        X1 = objLow.X
        Y1 = objLow.Y
        Z1 = objLow.Z

        X2 = objHigh.X
        Y2 = objHigh.Y
        Z2 = objHigh.Z

CleanUp:
        NOReleaseComObject(objGeom)
        NOReleaseComObject(objPoint2)
        NOReleaseComObject(objPoint)
        NOReleaseComObject(objLow)
        NOReleaseComObject(objHigh)
        NOReleaseComObject(objGeomStore)
        NOReleaseComObject(objRange)
        ' The recordset and map view passed in are the caller's, so only a transformed recordset is released.
        If Not objRS2 Is objRS Then NOReleaseComObject(objRS2)
        ' Clears only this method's ByVal copy of the reference, not the caller's variable.
        objMapView = Nothing
        Exit Sub

ErrorHandler:
        MsgBox(Err.Description, , "clsRSUtil.GetRange")
        GoTo CleanUp
    End Sub
    ''' <summary>
    ''' Widens the box on each axis independently by updating objLow and objHigh in place. For
    ''' example, low (0,0,0), high (10,10,0) and point (12,-3,5) give low (0,-3,0) and high
    ''' (12,10,5).
    ''' </summary>
    Private Sub Grow(ByVal objLow As point, ByVal objHigh As point, ByVal objPoint As point)
        If objPoint.X < objLow.X Then
            objLow.X = objPoint.X
        End If
        If objPoint.Y < objLow.Y Then
            objLow.Y = objPoint.Y
        End If
        If objPoint.Z < objLow.Z Then
            objLow.Z = objPoint.Z
        End If

        If objPoint.X > objHigh.X Then
            objHigh.X = objPoint.X
        End If
        If objPoint.Y > objHigh.Y Then
            objHigh.Y = objPoint.Y
        End If
        If objPoint.Z > objHigh.Z Then
            objHigh.Z = objPoint.Z
        End If


    End Sub

End Class
