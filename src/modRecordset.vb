Option Explicit On
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

Partial Public Module modRecordset

    Private Const MODRS_MSGBOX_ERROR As Double = 48

    ''' <summary>
    ''' Create recordset based on feature name.
    ''' </summary>
    ''' <param name="objMapView">Map view.</param>
    ''' <param name="objActiveConnection">GeoMedia active connection.</param>
    ''' <param name="strActiveTableName">Feature name.</param>
    ''' <param name="strFilter">String contain filter.</param>
    ''' <param name="objRSTr">Recordset to be created.</param>
    ''' <param name="bTransform">True to transform to current map view parameters, False otherwise</param>
    ''' <param name="bSpatialFilterConn">True to use spatial filter belongs to the active connection, False otherwise.</param>
    ''' <param name="objGeomSF">Spatial filter geometry from current activity of map view.</param>
    ''' <param name="bForceGeomField">True to force include geometry field for the created recordset, False otherwise.</param>
    ''' <param name="bDoNotOpenRS">True not to open created recordset, False otherwise.</param>
    ''' <remarks>
    ''' By default the transformed recordset is closed.
    ''' </remarks>
    Public Sub CreateRecordset(ByVal objMapView As MapviewLib.GMMapView, _
                               ByVal objActiveConnection As Connection, _
                               ByVal strActiveTableName As String, _
                               ByVal strFilter As String, _
                               ByRef objRSTr As GRecordset, _
                               Optional ByVal bTransform As Boolean = True, _
                               Optional ByVal bSpatialFilterConn As Boolean = False, _
                               Optional ByVal objGeomSF As Object = Nothing, _
                               Optional ByVal bForceGeomField As Boolean = False, _
                               Optional ByVal bDoNotOpenRS As Boolean = False)
        ' Ownership rule: the pipe goes to the caller only when bDoNotOpenRS is set and no
        ' transform runs. On every other path it is released in Finally, after its output
        ' recordset has been taken.
        Dim cRSPipe As OriginatingPipe = Nothing
        Dim objCSSMgr As PCSS.CoordSystemsMgr = Nothing
        Dim objGeomField As GField = Nothing
        Dim objSpatialFilterConn As SpatialFilter = Nothing
        Dim sFieldName As String = ""
        Dim vBlobSF As Object = Nothing
        ' strTmp is a progress marker added to the error message so the failing step can be found.
        ' For example, " 5" points to the connection spatial filter step.
        Dim strTmp As String = " 1"
        Try
            ' An empty table name returns Nothing without building a pipe. Finally still runs, but
            ' has nothing to release.
            If strActiveTableName = "" Then
                objRSTr = Nothing
                Exit Sub
            End If
            strTmp = "1.1"
            objActiveConnection.CreateOriginatingPipe(cRSPipe)
            strTmp = "1.2"
            cRSPipe.Table = strActiveTableName
            strTmp = " 2"
            ' With an empty filter, the pipe's attribute filter is left unset and every row of the
            ' table passes.
            If strFilter <> "" Then
                cRSPipe.Filter = strFilter
            End If
            strTmp = " 3"
            ' The connection filter is used only when it is requested and present. When
            ' bSpatialFilterConn is True, objGeomSF is ignored by the block further down.
            If bSpatialFilterConn AndAlso Not (objActiveConnection.SpatialFilter Is Nothing) Then
                strTmp = " 4"
                ' The map view's coordinate system manager is preferred, and the active document's
                ' manager is the fallback. With neither, no spatial filter is set.
                If Not objMapView Is Nothing Then
                    objCSSMgr = objMapView.CoordSystemsMgr
                ElseIf Not gobjGeoApp Is Nothing Then
                    ' The document is released straight away because only its coordinate system
                    ' manager is kept.
                    Dim objDoc As GeoMedia.Document = gobjGeoApp.Document
                    objCSSMgr = objDoc.CoordSystemsMgr
                    NOReleaseComObject(objDoc)
                    objDoc = Nothing
                End If
                If objCSSMgr Is Nothing Then
                Else
                    strTmp = " 5"
                    ' If the table has no geometry field, no spatial filter is set and only the
                    ' attribute filter applies.
                    objGeomField = GetGeometryFieldFromTable(objActiveConnection, strActiveTableName, sFieldName)
                    If Not (objGeomField Is Nothing) Then
                        objSpatialFilterConn = objActiveConnection.SpatialFilter
                        ' Transform to blob
                        modSpatFilter.SpatialFilterToBlob(objCSSMgr, objGeomField, objSpatialFilterConn.Geometry, vBlobSF)

                        ' Set spatial filter from active connection to pipe
                        cRSPipe.GeometryFieldName = sFieldName
                        cRSPipe.SpatialFilter = vBlobSF
                        ' The operator comes from the connection filter. A geometry passed in
                        ' objGeomSF always uses intersect, as set further down.
                        cRSPipe.SpatialOperator = objSpatialFilterConn.Operator
                    End If
                    strTmp = " 6"
                End If
            End If
            strTmp = " 7"
            ' Check if spatial filter is provided
            If Not bSpatialFilterConn AndAlso Not (objGeomSF Is Nothing) Then
                ' Get Map Coordinate System Manager.
                ' Note that we need to transform geometry using 
                '   map object coordinate system manager.
                If Not objMapView Is Nothing Then
                    strTmp = " 7.1"
                    objCSSMgr = objMapView.CoordSystemsMgr
                ElseIf Not gobjGeoApp Is Nothing Then
                    strTmp = " 7.2"
                    Dim objDoc As GeoMedia.Document = gobjGeoApp.Document
                    objCSSMgr = objDoc.CoordSystemsMgr
                    NOReleaseComObject(objDoc)
                    objDoc = Nothing
                End If
                strTmp = " 8"
                If objCSSMgr Is Nothing Then
                Else
                    ' Get geometry field
                    objGeomField = GetGeometryFieldFromTable(objActiveConnection, strActiveTableName, sFieldName)

                    If Not (objGeomField Is Nothing) Then
                        ' Transform to blob
                        modSpatFilter.SpatialFilterToBlob(objCSSMgr, objGeomField, objGeomSF, vBlobSF)
                        ' Set spatial filter geometry to pipe
                        cRSPipe.GeometryFieldName = sFieldName
                        cRSPipe.SpatialFilter = vBlobSF
                        cRSPipe.SpatialOperator = EgSpatialOperationType.egSpatialOpIntersect
                    End If
                End If
                strTmp = " 9"
            End If
            '*********************************************************************************************
            ' The following will return an empty recordset if 
            ' geometry field is not present
            ' The geometry field can be forced to be added.
            strTmp = " 9.1"
            ' When no spatial filter was set, sFieldName is still empty here, so the name is
            ' looked up for the transform below. Without bForceGeomField, the pipe's geometry
            ' field name stays unset.
            If sFieldName = "" Then
                ' Get the geometry field name that will be used with the 
                ' CoordinateSystem
                sFieldName = GetGeometryFieldNameFromTable(objActiveConnection, strActiveTableName)
                strTmp = "9.2"
                If bForceGeomField Then
                    strTmp = "9.3"
                    cRSPipe.GeometryFieldName = sFieldName
                End If
            End If
            strTmp = " 9.4"
            '*********************************************************************************************

            strTmp = " 10"
            ' There are three outcomes: a transformed output recordset, the pipe object itself, or
            ' the plain output recordset. When a geometry field name is known, bTransform takes
            ' precedence over bDoNotOpenRS.
            If bTransform And Not sFieldName = "" Then
                objRSTr = TransformRS(objMapView, cRSPipe.OutputRecordset, sFieldName)
            ElseIf bDoNotOpenRS Then
                objRSTr = cRSPipe
            Else
                objRSTr = cRSPipe.OutputRecordset
            End If
            strTmp = " 11"
        Catch ex As Exception
            ' On failure, objRSTr keeps whatever value it had on entry.
            MsgBox(ex.Message & strTmp & " " & strFilter & _
                          vbLf & ex.StackTrace, _
                          MsgBoxStyle.OkOnly, "modRecordset.CreateRecordset Error")
        Finally
            strTmp = " 12"

            NOFinalReleaseComObject(objGeomField)
            If Not objGeomField Is Nothing Then
                objGeomField = Nothing
            End If
            NOFinalReleaseComObject(objSpatialFilterConn)
            If Not objSpatialFilterConn Is Nothing Then
                objSpatialFilterConn = Nothing
            End If
            NOReleaseComObject(objCSSMgr)
            If Not objCSSMgr Is Nothing Then
                objCSSMgr = Nothing
            End If
            ' This condition is the inverse of the bDoNotOpenRS branch at the end of Try. The pipe
            ' is released unless it was handed to the caller as objRSTr. If the table name was
            ' empty, cRSPipe is still Nothing and nothing is released.
            If bDoNotOpenRS = False Or (bTransform And Not sFieldName = "") Then
                If Not cRSPipe Is Nothing Then
                    NOFinalReleaseComObject(cRSPipe)
                    cRSPipe = Nothing
                End If
            End If
        End Try
    End Sub

    '=================================================================================
    'Desc: Transform recordset based on coordinate system of a map.
    'Inputs:
    '   objMapView: Map View (GeoMedia.MapView)
    '   objRS: Recordset as output from GeoMedia.CustomDataPipe
    '   sGeometryField: Geometry field name
    'Returns: Recordset transformed (GeoMedia.GRecordset)
    'Notes:
    'Revision:
    '   1) 2007-06-19
    '=================================================================================
    Public Function TransformRS(ByVal objMapView As MapviewLib.GMMapView, _
                                ByVal objRS As GRecordset, _
                                ByVal sGeometryField As String) As GRecordset
        ' Returns objRS unchanged when there is no geometry field name or no coordinate system
        ' manager. Otherwise it returns the output of a CSSTransformPipe bound to that manager.
        Dim objCSSMgr As PCSS.CoordSystemsMgr = Nothing
        Dim pTransPipe As PDBPipe.CSSTransformPipe = Nothing
        Dim objActiveDoc As GeoMedia.Document = Nothing
        Try
            ' Get map object if present otherwise current active document ...

            If sGeometryField = "" Then
                TransformRS = objRS
                Return objRS
            End If

            If Not objMapView Is Nothing Then
                objCSSMgr = objMapView.CoordSystemsMgr
            ElseIf Not gobjGeoApp Is Nothing Then
                objActiveDoc = gobjGeoApp.Document
                objCSSMgr = objActiveDoc.CoordSystemsMgr
            End If

            If objCSSMgr Is Nothing Then
                TransformRS = objRS
                Return objRS
            End If
            ' The following will create a transform pipe
            ' object and automatically call it.
            pTransPipe = NOCreateComObject("GeoMedia.CSSTransformPipe")

            ' Get geometry field name (that will be used 
            ' as the name for the new coordinate system)
            With pTransPipe
                ' The input, the manager and the field name are all set before OutputRecordset is
                ' read. The pipe itself is released in Finally.
                .InputRecordset = objRS
                .CoordSystemsMgr = objCSSMgr
                .InputGeometryFieldName = sGeometryField
                TransformRS = .OutputRecordset
            End With
        Catch ex As Exception
            ' On failure the result is Nothing, unless the output recordset had already been read.
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modRecordset.TransformRS Error")
        Finally
            NOReleaseComObject(objCSSMgr)
            If Not objCSSMgr Is Nothing Then
                objCSSMgr = Nothing
            End If
            NOFinalReleaseComObject(pTransPipe)
            If Not pTransPipe Is Nothing Then
                pTransPipe = Nothing
            End If
            ' The document is fetched only when no map view is given, so it is released only in
            ' that case.
            If Not objActiveDoc Is Nothing Then
                NOReleaseComObject(objActiveDoc)
                objActiveDoc = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Get geometry field name from a Recordset.
    'Inputs:
    '   objRS: Recordset (GeoMedia.GRecordset objects)
    'Returns: Geometry field name (string)
    'Notes:
    'Revision:
    '   1) 2008-02-29
    '=================================================================================
    Public Function GetGeometryFieldNameFromRS(ByVal objRS As GRecordset) As String
        ' The PrimaryGeometryFieldName extended property takes precedence. Otherwise the first
        ' field of geometry or geometry type is used. The result is an empty string when there is
        ' neither.
        Dim sTmp As String = ""
        Dim objExtPS As ExtendedPropertySet = Nothing
        Dim objFields As GFields = Nothing
        Dim objField As GField = Nothing
        GetGeometryFieldNameFromRS = ""
        Try
            sTmp = ""
            objExtPS = objRS.GetExtension("ExtendedPropertySet")
            ' A recordset without that property raises here. The error is ignored so that the
            ' field scan below runs.
            Try
                sTmp = objExtPS.GetValue("PrimaryGeometryFieldName")
            Catch ex As Exception
            End Try

            objField = Nothing
            If sTmp = "" Then
                objFields = objRS.GFields

                For Each objField In objFields
                    ' Only the first geometry field is taken. For example, with fields ID, Geom1,
                    ' Geom2 the result is Geom1.
                    If (objField.Type = EgFieldType.egGeometry) Or (objField.Type = EgFieldType.egGeometryType) Then sTmp = objField.Name
                    If Not objField Is Nothing Then
                        NOReleaseComObject(objField)
                        objField = Nothing
                    End If
                    If Not sTmp = "" Then Exit For
                Next

                If Not objField Is Nothing Then
                    NOFinalReleaseComObject(objField)
                    objField = Nothing
                End If
            End If
            GetGeometryFieldNameFromRS = sTmp
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, , "modRecordset.GetGeometryFieldNameFromRS")
        Finally
            If Not objFields Is Nothing Then
                NOFinalReleaseComObject(objFields)
                objFields = Nothing
            End If
            If Not objExtPS Is Nothing Then
                NOFinalReleaseComObject(objExtPS)
                objExtPS = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Get geometry field subtype from a Recordset.
    'Inputs:
    '   objRS: Recordset (GeoMedia.GRecordset objects)
    '   sGeomFieldName: Geometry field name
    'Returns: Geometry field subtype(enumCollectionType)
    'Notes:
    'Revision:
    '   1) 2008-02-25
    '=================================================================================
    Public Function GetGeometryFieldSubTypeFromRS(ByVal objRS As GRecordset, _
                                         Optional ByVal sGeomFieldName As String = "") As Integer
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing

        ' Nothing converts to 0, so 0 is returned when no geometry field is found or on error.
        GetGeometryFieldSubTypeFromRS = Nothing

        Try
            Dim sFieldName As String
            If sGeomFieldName = "" Then
                sFieldName = GetGeometryFieldNameFromRS(objRS)
            Else
                sFieldName = sGeomFieldName
            End If
            If sFieldName <> "" Then
                objFields = objRS.GFields
                objField = objFields(sFieldName)
                GetGeometryFieldSubTypeFromRS = objField.SubType
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "modRecordset.GetGeometryFieldSubTypeFromRS")
        Finally
            NOFinalReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try

    End Function

    '=================================================================================
    'Desc: Get originating pipe from a recordset.
    'Inputs:
    '   rs: Recordset
    'Returns: Originating pipe
    'Notes:
    '   The routine finds only one Originating Pipe (only the first occurrence).
    '   The routine is also finding Originating Pipe of a subsetted recordset.
    '   This routine can be extended to allow result collection from
    '   multiple transforms and pipes.
    'Revision:
    '   1) 2007-05-06
    '   2) 2007-06-13
    '         - Find originating pipe in branching network
    '           of pipes in recordset
    '
    '=================================================================================
    Public Function GetOriginatingPipeFromRS(ByVal rs As GRecordset) As OriginatingPipe
        ' Walks upstream by recursing on each pipe's input recordset. It passes through attribute
        ' filter, coordinate transform and spatial subset pipes until a recordset exposes an
        ' OriginatingPipe extension. The result is Nothing when none of the four extensions is
        ' found.
        GetOriginatingPipeFromRS = Nothing
        Dim o As Object = Nothing
        ' GetExtension raises for an extension the recordset does not have. Resume Next turns that
        ' into o staying Nothing, so the next kind of pipe is tried.
        On Error Resume Next
        o = rs.GetExtension("OriginatingPipe")
        On Error GoTo errHandler

        If o Is Nothing Then
            ' If no Originating Pipe is found, try to find the
            ' pipe connected to our recordset with
            ' AttributeAttributeFilter
            On Error Resume Next
            o = rs.GetExtension("AttributeFilterPipe")
            On Error GoTo errHandler

            If o Is Nothing Then
                On Error Resume Next
                o = rs.GetExtension("CSSTransformPipe")
                On Error GoTo errHandler
                If o Is Nothing Then
                    On Error Resume Next
                    o = rs.GetExtension("SpatialSubsetPipe")
                    On Error GoTo errHandler
                    If o Is Nothing Then
                        Exit Function
                    Else
                        With CType(o, PPipe.SpatialSubsetPipe)
                            ' Each call moves one pipe upstream. For example, a spatial subset of
                            ' a transformed table takes three calls: subset, then transform, then
                            ' originating.
                            GetOriginatingPipeFromRS = GetOriginatingPipeFromRS(.InputRecordset)
                        End With
                    End If
                Else
                    With CType(o, PDBPipe.CSSTransformPipe)
                        GetOriginatingPipeFromRS = GetOriginatingPipeFromRS(.InputRecordset)
                    End With
                End If
            Else
                With CType(o, PDBPipe.AttributeFilterPipe)
                    GetOriginatingPipeFromRS = GetOriginatingPipeFromRS(.InputRecordset)
                End With
            End If
        Else
            GetOriginatingPipeFromRS = CType(o, OriginatingPipe)
        End If
' Any other error jumps here, and the function returns whatever was assigned so far, normally
' Nothing.
errHandler:
    End Function

    '*******************************************************************
    'Function:      modRecordset.GetMaxValueOfField
    'Description:   This Function returns max value of a field in a table.
    'Return:        Integer
    'Dependencies:
    'Parameters:    objConn (Connection): 
    '           strFClass (string): The feature class name which a field belongs to.
    '           strField (string): Field name to get the max value.
    '               Since this function is designed to be used for increasing 
    '               autonumber type fields, so the function is to be enhanced
    '               to get max value of a field in case of increased number 
    '               field type.
    'Rev:   09.jul.2009     Modified to handle autonumber.
    '********************************************************************
    Public Function GetMaxValueOfField(ByVal objConn As Connection, _
                                        ByVal strFclass As String, _
                                        ByVal strField As String) As Integer
        On Error GoTo errHandlerOut
        On Error Resume Next

        Dim intLabel As Integer = 0
        Dim objDB As GDO.GDatabase
        ' Field and table names are concatenated into the SQL as given, so they must be valid
        ' identifiers for the connection's database.
        Dim strQuery As String = "select max(" & strField & ") from " & _
                                    strFclass
        objDB = objConn.Database
        Dim objRS As GRecordset = objDB.OpenRecordset(strQuery)
        NOReleaseComObject(objDB)
        objDB = Nothing

        ' Errors are resumed, so Err.Number is checked here instead. A failed open leaves the
        ' result at 0.
        If Err.Number = 0 Then
            If Not (objRS.EOF And objRS.BOF) Then
                ' If the maximum is NULL, as on an empty table, the conversion fails and is
                ' resumed, so 0 is returned. A fractional maximum is rounded to the nearest
                ' integer, with halves going to even: 2.5 becomes 2 and 3.5 becomes 4.
                intLabel = objRS.GFields(0).Value
            End If
        End If
errHandler:
        NOFinalReleaseComObject(objRS)
        If Not objRS Is Nothing Then
            objRS = Nothing
        End If

        GetMaxValueOfField = intLabel
        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset.GetMaxValueOfField")
        GoTo errHandler
    End Function

    '*******************************************************************
    'Function:      modRecordset.IsGFieldDisplayable
    'Description:   This function checks if a GField is displayable or not.
    'Return:        TRUE/FALSE
    'Dependencies:
    'Parameters:    objField (GField)
    'Rev:   15.apr.2009     Modified
    '                          a) add attribute Displayable to all attributes in the table
    '********************************************************************
    Public Function IsGFieldDisplayable(ByVal objField As GField) As Boolean
        ' Geometry fields are never reported as displayable. For other fields, the Displayable
        ' extended property is converted with CBool.
        On Error GoTo errHandlerOut
        IsGFieldDisplayable = False
        If objField.Type = EgFieldType.egGeometryType Or _
           objField.Type = EgFieldType.egGeometry Then Exit Function

        Dim objExtPropSet As ExtendedPropertySet = _
            CType(objField.GetExtension("ExtendedPropertySet"), _
            ExtendedPropertySet)
        ' If the property is missing, a message box is shown and the result stays False.
        IsGFieldDisplayable = CBool(objExtPropSet.GetValue("Displayable"))

errHandler:
        NOFinalReleaseComObject(objExtPropSet)
        If Not objExtPropSet Is Nothing Then
            objExtPropSet = Nothing
        End If
        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset.IsGFieldDisplayable")
        GoTo errHandler
    End Function

    '=================================================================================
    'Desc: Check geometry field existence in a recordset,
    '      check field type, geometry type (in case of geometry)
    '      and coordinate system (in case of geometry).
    'Inputs:
    '   objRS: Recordset
    '   strGeomFieldName: String contain geometry field name to be checked.
    '   varCoordSystemGUID: Variant contain coordinate system GUID in case 
    '      of geometry field.
    '   lFieldType: Integer contain field type to be checked.
    '   lGeometryType: Integer contain geometry type in case of geometry
    '      field type.
    'Returns:
    'Notes:
    'Revision:
    '   09 jul 2011    1) Created.
    '=================================================================================
    Public Function CheckGeometryFieldExistenceRS(ByVal objRS As GRecordset, _
                                                  ByVal strGeomFieldName As String, _
                                                  ByVal varCoordSystemGUID As Object, _
                                                  ByVal lFieldType As Integer, _
                                                  ByVal lGeometryType As Integer) As Boolean
        ' True only when the field exists and its type, subtype and coordinate system GUID all
        ' match the arguments. GUIDs are compared as strings.
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing

        CheckGeometryFieldExistenceRS = False

        Try
            Dim bFind As Boolean = False 'False if strFieldName is absent

            objFields = objRS.GFields

            ' Looking up a missing name raises. The error is ignored, so a missing field gives
            ' False without a message.
            Try
                objField = objFields(strGeomFieldName)
            Catch ex As Exception
            End Try

            If objField Is Nothing Then
                CheckGeometryFieldExistenceRS = False
                Exit Try
            End If

            ' AndAlso stops at the first mismatch, so CoordSystemGUID is read only for fields
            ' whose type and subtype match. A Nothing varCoordSystemGUID raises in ToString and
            ' ends in the handler below, with False returned.
            If (objField.Type = lFieldType) AndAlso _
                (objField.SubType = lGeometryType) AndAlso _
                (objField.CoordSystemGUID.ToString = varCoordSystemGUID.ToString) Then
                bFind = True
            End If

            If bFind = True Then CheckGeometryFieldExistenceRS = True

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, , "modRecordset.CheckGeometryFieldExistenceRS")
        Finally
            If Not objField Is Nothing Then
                NOFinalReleaseComObject(objField)
                objField = Nothing
            End If
            NOFinalReleaseComObject(objFields)
            If Not objFields Is Nothing Then
                objFields = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Create Recordset from in-memory table.
    'Inputs:
    '   strGeoField: Geometry field name
    '   vCoordSytemGUID: Coordinate system GUID.
    '   lType: Integer contain value of GmFieldType to be set to the output GField.
    '          By default: 32 (EgFieldType.egGeometryType).
    '   lSubtype: Integer contain value of GMCollectionType in case of geometry
    '             field type for the output GField. By default: 3 for
    '             point related to EgCollectionType.egPoint.
    '   strAttrFieldName: String contain attribute field name to be
    '       to field to be added to the output recordset.
    '   lFType: Integer contain value of GMFieldType to be set to the attribute
    '       field. By default: 7 (desimal).
    'Outputs:
    '   
    'Returns: GeoMedia.GRecordset as in-memory output recordset.
    'Notes:
    '   1) Optional input argument strAttributeFieldName is to be added
    '      to already supported input argument list. It will be used to within
    '      pretreatment and to create output event recorset for event overlay
    '      analysis.
    '   2) Process to create and update in-memory recordset is separated
    '      into 2 functions:
    '      a)modRecordset.CreateInMemoryRS: Create in-memory
    '        recordset.
    '      b)modRecordset.UpdateInMemoryRS: Update record to in-memory recordset.
    '        Input geometry
    '      So, by this way, any geometry type can be used, not just a geometry type
    '      as before.
    'Revision:
    '   01 jul 2011   1) Modified:
    '                        a) Add input parameters lSubtype and strAttributeFieldName
    '                           to already supported input vParams.
    '                          The input parameter lSubtype will be used within handling
    '                           of insert EIA as declared within modEIA and the routines 
    '                           under modEIA.
    '                        b) Set GMCollectionType for geometry field based on 
    '                           the input argument lSubtype.
    '                        c) Modify the process for adding attribute field to
    '                           the output in-memory recordset, based on a proper
    '                           condition.
    '=================================================================================
    Public Function CreateInMemoryRS(ByVal strGeoField As String, _
                                     ByVal vCoordSystemGUID As Object, _
                                     Optional ByVal lType As Integer = EgFieldType.egGeometryType, _
                                     Optional ByVal lSubtype As Integer = EgCollectionType.egPoint, _
                                     Optional ByVal strAttrFieldName As String = "", _
                                     Optional ByVal lFType As Integer = 7) As GRecordset
        ' Builds a CustomDataPipe with one geometry field, plus one attribute field if
        ' strAttrFieldName is given, and returns its output recordset. The pipe is released in
        ' errHandler after its output has been taken.
        On Error GoTo errHandlerOut
        Dim objCustPipe As PDBPipe.CustomDataPipe = _
        NOCreateComObject("GeoMedia.CustomDataPipe")

        CreateInMemoryRS = Nothing

        Dim objGeoField As GField = objCustPipe.CreateField()
        With objGeoField
            ' Type takes a Short, so lType values above 32767 overflow and end in the error
            ' handler.
            .Type = CShort(lType)
            .Name = strGeoField
            .SubType = lSubtype
            .CoordSystemGUID = vCoordSystemGUID
        End With
        objCustPipe.GFields.Append(objGeoField)
        ' The output must be updatable so that UpdateInMemoryRS can call AddNew and Update on it.
        objCustPipe.OutputUpdatable = True


        Dim objExtPropSet As ExtendedPropertySet = CType(objCustPipe.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)
        ' Setting this lets GetGeometryFieldNameFromRS find the field without scanning.
        objExtPropSet.SetValue("PrimaryGeometryFieldName", strGeoField)
        objExtPropSet.SetValue("GeometryType", lSubtype)

        Dim objAttrField As GField = Nothing
        ' The attribute field is appended after the geometry field, so geometry is field 0 and the
        ' attribute is field 1.
        If strAttrFieldName <> "" Then
            objAttrField = objCustPipe.CreateField()
            With objAttrField
                .Type = CShort(lFType)
                .Name = strAttrFieldName
            End With
            objCustPipe.GFields.Append(objAttrField)
        End If

        CreateInMemoryRS = objCustPipe.OutputRecordset

errHandler:
        If Not objAttrField Is Nothing Then
            NOFinalReleaseComObject(objAttrField)
            objAttrField = Nothing
        End If
        If Not objGeoField Is Nothing Then
            NOFinalReleaseComObject(objGeoField)
            objGeoField = Nothing
        End If
        NOFinalReleaseComObject(objExtPropSet)
        If Not objExtPropSet Is Nothing Then
            objExtPropSet = Nothing
        End If
        NOFinalReleaseComObject(objCustPipe)
        If Not objCustPipe Is Nothing Then
            objCustPipe = Nothing
        End If
        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset.CreateInMemoryRS")
        GoTo errHandler
    End Function

    'Name:             modRecordset.UpdateInMemoryRS
    'Description:      Update in-memory recordset
    'Inputs:
    'Outputs:
    'Dependencies:    
    'Returns:
    'Created:          2007-04-20
    'Modification:     30 jun 2011
    '                       Modified:
    '                       a) Change the input parameter strGeoField from
    '                          being the type of GField to be string.
    '                       b) Add input argumens objGeom, vGeomBlob, 
    '                          strAttrFieldName and vValue as already  
    '                           supported input vParams.
    '                       c) Modify the process to update the record
    '                          to in-memory recordset.
    '                       d) Remove referencing to CommonGeomediacode
    '                          on converting geometry to blob. Handle the
    '                          process within the routine as follows.
    '***************************************************************************
    Public Function UpdateInMemoryRS(ByRef objInMemoryRecordset As GRecordset, _
                                    ByVal strGeoField As String, _
                                    Optional ByVal objGeom As Object = Nothing, _
                                    Optional ByVal vGeomBlob As Object = Nothing, _
                                    Optional ByVal strAttributeFieldName As String = "", _
                                    Optional ByVal vValue As Object = "") As Boolean
        ' Adds one record holding either objGeom converted to a storage blob or vGeomBlob as
        ' given, plus an optional attribute value. Returns True only after Update. Returns False
        ' when neither geometry argument is given.
        On Error GoTo errHandlerOut

        Dim objGeoField As GField = Nothing
        Dim objGeometrySS As GeometryStorageService = Nothing
        Dim vBlobGeo As Object = Nothing

        Dim objInMemoryRS As GRecordset
        Dim objFields As GFields = Nothing
        UpdateInMemoryRS = False

        objInMemoryRS = objInMemoryRecordset
        objInMemoryRS.AddNew()

        ' When both are given, objGeom takes precedence over vGeomBlob.
        If Not objGeom Is Nothing Then
            objGeometrySS = CType(NOCreateComObject("GeoMedia.GeometryStorageService"), GeometryStorageService)
            objGeometrySS.GeometryToStorage(objGeom, vBlobGeo)
            objFields = objInMemoryRS.GFields
            objGeoField = objFields(strGeoField)
            objGeoField.Value = vBlobGeo
            NOFinalReleaseComObject(objGeoField)
        ElseIf Not IsNothing(vGeomBlob) Then
            objFields = objInMemoryRS.GFields
            objGeoField = objFields(strGeoField)
            objGeoField.Value = vGeomBlob
            NOFinalReleaseComObject(objGeoField)
        Else
            UpdateInMemoryRS = False
            GoTo errHandler
        End If

        ' The attribute goes into the same new record before Update, using the field set fetched
        ' in the geometry branch.
        If strAttributeFieldName <> "" Then
            objGeoField = objFields(strAttributeFieldName)
            objGeoField.Value = vValue
            NOFinalReleaseComObject(objGeoField)
        End If

        objInMemoryRS.Update()
        UpdateInMemoryRS = True

errHandler:
        ' Only the local reference is cleared. The caller's recordset stays open.
        objInMemoryRS = Nothing
        If Not objGeometrySS Is Nothing Then
            NOReleaseComObject(objGeometrySS)
            objGeometrySS = Nothing
        End If
        If Not objGeoField Is Nothing Then
            objGeoField = Nothing
        End If
        If Not objFields Is Nothing Then
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End If

        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset." & "UpdateInMemoryRS")
        GoTo errHandler

    End Function

    '*******************************************************************
    'Function:      modRecordset.MergeRecordset
    'Description:   This function merges two recordsets into
    '               one recordset.
    'Return:        Merged recordset
    'Dependencies:
    'Parameters:    objRecordset1 (GRecordset): Recordset to add fields from.
    '               objRecordset2 (GRecordset): Output recordset to add fields to.
    'Rev:   09.jul.2009
    '********************************************************************
    Public Function MergeRecordset(ByRef objRecordset1 As GRecordset, _
                                   ByRef objRecordset2 As GRecordset) As GRecordset
        ' Builds an in-memory recordset with the fields of objRecordset1 followed by those of
        ' objRecordset2, then copies the rows. i is a step marker shown in the error message.
        On Error GoTo errHandlerOut
        Dim i, iFields1 As Short
        Dim oFdInMemoryPipe As GField = Nothing
        MergeRecordset = Nothing
        Dim objInMemPipe As PDBPipe.InMemoryRecordset = gobjGeoApp.CreateService("GeoMedia.InMemoryRecordset")
        Dim objMergeRS As GRecordset

        ' Rows are paired by position, not by key, so both recordsets must have the same record
        ' count. When the counts differ, the result is Nothing.
        If objRecordset1.RecordCount = objRecordset2.RecordCount Then
            ' Add fields to the in memory pipe.
            Dim j, iFldRS1 As Integer
            Dim bExist As Boolean
            i = 1
            ' Add Fields from Recordset 1.
            With objRecordset1.GFields
                For j = 0 To .Count - 1
                    ' A field is not added when its name occurs inside the name of the field added
                    ' just before it, compared without case. Its index is kept in iFldRS1. For
                    ' example, after OBJECTID a field named ID is skipped, because InStr finds ID
                    ' inside OBJECTID.
                    If Not oFdInMemoryPipe Is Nothing AndAlso _
                       InStr(1, oFdInMemoryPipe.Name, _
                                .Item(j).Name, CompareMethod.Text) > 0 Then
                        iFldRS1 = j
                        bExist = True
                    Else
                        i = 2
                        oFdInMemoryPipe = objInMemPipe.AddReadWriteField()
                        oFdInMemoryPipe.Type = .Item(j).Type
                        oFdInMemoryPipe.Name = .Item(j).Name
                        If oFdInMemoryPipe.Type = EgFieldType.egGeometryType Then
                            oFdInMemoryPipe.SubType = .Item(j).SubType
                            oFdInMemoryPipe.CoordSystemGUID = .Item(j).CoordSystemGUID
                        End If
                    End If
                Next
            End With

            ' Add Fields from Recordset 2.
            i = 3
            With objRecordset2.GFields
                For j = 0 To .Count - 1
                    oFdInMemoryPipe = objInMemPipe.AddReadWriteField()
                    oFdInMemoryPipe.Type = .Item(j).Type
                    oFdInMemoryPipe.Name = .Item(j).Name
                    If oFdInMemoryPipe.Type = EgFieldType.egGeometryType Then
                        oFdInMemoryPipe.SubType = .Item(j).SubType
                        oFdInMemoryPipe.CoordSystemGUID = .Item(j).CoordSystemGUID
                    End If
                Next
            End With

            ' 3>>4 Merge records.
            ' Define merge recordset.
            '****************************************
            i = 4
            objMergeRS = objInMemPipe.OutputRecordset

            iFields1 = objRecordset1.GFields.Count

            objRecordset1.MoveFirst()
            objRecordset2.MoveFirst()
            i = 5
            ' The loop stops when either recordset reaches EOF.
            While Not objRecordset1.EOF And Not objRecordset2.EOF
                objMergeRS.AddNew()

                ' Set data for merge recordset.
                i = 6
                For j = 0 To objRecordset1.GFields.Count - 1
                    ' When a field was skipped, each later field of recordset 1 moves one place
                    ' left in the merged set. For example, with iFldRS1 = 2, source field 3 goes
                    ' to merged field 2, and source field 2 itself is not copied.
                    If bExist Then
                        If j < iFldRS1 Then
                            i = 7
                            With objRecordset1.GFields
                                objMergeRS.GFields.Item(j).Value = .Item(j).Value
                            End With
                        Else
                            If j > iFldRS1 Then
                                With objRecordset1.GFields
                                    objMergeRS.GFields.Item(j - 1).Value = .Item(j).Value
                                End With
                            End If
                        End If
                    Else
                        With objRecordset1.GFields
                            objMergeRS.GFields.Item(j).Value = .Item(j).Value
                        End With
                    End If
                Next j

                i = 8
                For j = 0 To objRecordset2.GFields.Count - 1
                    With objRecordset2.GFields
                        If bExist Then
                            ' Recordset 2 fields start right after the fields of recordset 1, or
                            ' one place earlier when a field was skipped. For example, if
                            ' recordset 1 has 5 fields and one was skipped, field 0 of recordset 2
                            ' goes to merged field 4.
                            objMergeRS.GFields.Item(j + iFields1 - 1).Value = .Item(j).Value
                        Else
                            objMergeRS.GFields.Item(j + iFields1).Value = .Item(j).Value
                        End If
                    End With
                Next j

                objMergeRS.Update()

                objRecordset1.MoveNext()
                objRecordset2.MoveNext()
            End While
            i = 9
            MergeRecordset = objMergeRS
        End If

errHandler:
        ' Only local references are cleared. After a full merge, both input recordsets are left at
        ' EOF.
        objInMemPipe = Nothing
        objMergeRS = Nothing
        oFdInMemoryPipe = Nothing
        Exit Function

errHandlerOut:
        MsgBox(Err.Description & vbNewLine & i, , "modRecordset.MergeRecordset")
        GoTo errHandler
    End Function

    '*******************************************************************
    'Function:      modRecordset.CreateInMemRsFromRS
    'Description:   This function creates a new in-memory
    '               recordset from an existing recordset.
    '               This means creating new GFields as in the
    '               existing recordset and take over the data if possible.
    'Return:        New in-memory recordset
    'Dependencies:
    'Parameters:    objRS (GRecordset): The recordset to get
    '                   field definition from. The source.
    '                   All fields are created like in the source.
    '               bFillData (Boolean): Flag to indicate that the
    '                   new recordset shall receive the data from objr.
    '                   Data is only taking over if the field name and type
    '                   is equal.
    'Rev:   13.nov.2009     Handle PrimaryGeometryFieldName. Geometry field check.
    '********************************************************************
    Public Function CreateInMemRsFromRS(ByVal objRS As GRecordset, _
                                        Optional ByVal bFillData As Boolean = False) As GRecordset
        ' Copies field definitions into a new CustomDataPipe: type, name, size and default for
        ' every field, subtype and coordinate system for geometry fields, and AllowZeroLength for
        ' date and text fields. It also carries over PrimaryGeometryFieldName and can copy the
        ' rows.
        Dim i As Integer = 0
        CreateInMemRsFromRS = Nothing
        Try
            Dim objCustPipe As PDBPipe.CustomDataPipe
            Dim objExtPropSet As ExtendedPropertySet

            Dim oFSource As GField = Nothing
            Dim oFDest As GField
            Dim orsNew As GRecordset
            Dim objFields As GFields = Nothing
            oFDest = Nothing
            CreateInMemRsFromRS = Nothing

            objCustPipe = NOCreateComObject("GeoMedia.CustomDataPipe")

            ' Copy all fields from source recordset.

            objFields = objRS.GFields
            i = 1
            For Each oFSource In objFields
                oFDest = objCustPipe.CreateField
                oFDest.Type = oFSource.Type
                oFDest.Name = oFSource.Name
                If oFSource.Type = EgFieldType.egGeometryType Or _
                   oFSource.Type = EgFieldType.egGeometry Then
                    oFDest.SubType = oFSource.SubType
                    ' A DBNull coordinate system GUID is not copied, so the destination keeps its
                    ' default.
                    If Not IsDBNull(oFSource.CoordSystemGUID) Then
                        oFDest.CoordSystemGUID = oFSource.CoordSystemGUID
                    End If
                End If
                If oFSource.Type = EgFieldType.egTimeDate Or _
                   oFSource.Type = EgFieldType.egText Then
                    oFDest.AllowZeroLength = oFSource.AllowZeroLength
                End If
                oFDest.Size = oFSource.Size
                oFDest.DefaultValue = oFSource.DefaultValue
                objCustPipe.GFields.Append(oFDest)
                NOReleaseComObject(oFDest)
                oFDest = Nothing
                If Not oFSource Is Nothing Then
                    NOReleaseComObject(oFSource)
                    oFSource = Nothing
                End If
            Next
            If Not objFields Is Nothing Then
                NOFinalReleaseComObject(objFields)
                objFields = Nothing
            End If

            ' Don't forget PrimaryGeometryFieldName
            i = 2
            Dim sPrimaryGeometryFieldName As String = ""
            objExtPropSet = CType(objRS.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)
            ' A source without the property raises here. The error is ignored, and an empty name
            ' is not set on the new pipe.
            Try
                sPrimaryGeometryFieldName = objExtPropSet.GetValue("PrimaryGeometryFieldName")
            Catch ex As Exception
            End Try
            NOFinalReleaseComObject(objExtPropSet)
            objExtPropSet = Nothing
            If Not sPrimaryGeometryFieldName = "" Then
                objExtPropSet = CType(objCustPipe.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)
                objExtPropSet.SetValue("PrimaryGeometryFieldName", sPrimaryGeometryFieldName)
                NOFinalReleaseComObject(objExtPropSet)
                objExtPropSet = Nothing
            End If

            i = 4

            ' The output recordset is read before the pipe reference is released below.
            objCustPipe.OutputUpdatable = True
            orsNew = objCustPipe.OutputRecordset
            If Not oFSource Is Nothing Then
                oFSource = Nothing
            End If
            If Not oFDest Is Nothing Then
                oFDest = Nothing
            End If
            If Not objCustPipe Is Nothing Then
                NOFinalReleaseComObject(objCustPipe)
                objCustPipe = Nothing
            End If

            ' Rows are copied only when requested and the source is not empty. BOF and EOF both
            ' true means no rows.
            If bFillData And Not (objRS.BOF And objRS.EOF) Then
                i = 10
                ImportInMemoryRS(objRS, orsNew)
            End If
            CreateInMemRsFromRS = orsNew
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & _
                   " nErr:" & i & vbCrLf & _
                   "StackTrace:" & ex.StackTrace, , "modRecordset.CreateInMemRsFromRS")
        End Try
    End Function

    '*******************************************************************
    'Function:      modRecordset.ImportInMemoryRS
    'Return:        Number of vecords copied
    'Dependencies:
    'Parameters:    objRS: Recordset to get the data from, the source.
    '                      Either the full recordset will be copied
    '                      or the amount from nRows.
    '               objRsIm: The destination volatile recordset object.
    '               nRows: Number or rows to be copied from the beginning
    '                      of the source. If 0 or not supplied the full
    '                      recordset will be copied.
    'Rev:
    '   14.nov.2008     Fixed problem with date format (Type 8). This failed
    '                   when language setting was English but Norwegian was
    '                   expected.
    '********************************************************************
    Public Function ImportInMemoryRS(ByVal objRS As GRecordset, _
                                     ByVal objRsIM As GRecordset, _
                                     Optional ByVal nRows As Integer = 0) As Integer
        ' Copies rows into objRsIM and returns the number copied. When nRows is given, copying
        ' starts at the current row of objRS, not at the first row.
        Dim nErr As Integer = 0 ' For error handling
        Dim i, j As Integer
        Dim sTmp As String = ""
        j = 0 'Records copied
        ImportInMemoryRS = 0
        Dim iRow As Integer
        Try
            ' MoveLast then MoveFirst makes RecordCount cover all rows and leaves the cursor on
            ' the first row, ready for the copy loop.
            If nRows = 0 Then
                objRS.MoveLast()
                objRS.MoveFirst()
                i = objRS.RecordCount
            Else
                i = nRows
            End If
            ' Fields are matched by index, not by name. The destination must have the same field
            ' order as the source, which is how CreateInMemRsFromRS builds it.
            For iRow = 1 To i
                nErr = 12
                objRsIM.AddNew()
                Dim objFiS As GFields = objRS.GFields
                Dim objFiD As GFields = objRsIM.GFields
                Dim k As Integer
                For k = 0 To objFiS.Count - 1
                    sTmp = ""
                    Dim oFS, oFD As GField
                    nErr = 13
                    oFS = objFiS.Item(k)
                    oFD = objFiD.Item(k)
                    sTmp = " FieldName:" & oFS.Name
                    nErr = 14
                    ' A date value is copied only when it is non-empty and IsDate accepts it. Any
                    ' error here is ignored, so the destination field keeps the value it got from
                    ' AddNew.
                    If oFS.Type = EgFieldType.egDateType Then
                        nErr = 15
                        Try

                            If oFS.Value.ToString <> "" Then
                                nErr = 16
                                If IsDate(oFS.Value) Then
                                    nErr = 17
                                    oFD.Value = oFS.Value
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Else
                        nErr = 18
                        ' DBNull and Nothing are not written, so the destination keeps the value
                        ' it got from AddNew.
                        If Not IsDBNull(oFS.Value) Then
                            nErr = 19
                            If Not IsNothing(oFS.Value) Then
                                nErr = 20
                                oFD.Value = oFS.Value
                            End If
                        End If
                    End If
                    NOReleaseComObject(oFS)
                    NOReleaseComObject(oFD)
                Next
                sTmp = ""
                nErr = 21
                objRsIM.Update()
                nErr = 22
                objRS.MoveNext()
                If Not objFiS Is Nothing Then
                    NOFinalReleaseComObject(objFiS)
                    objFiS = Nothing
                End If
                If Not objFiD Is Nothing Then
                    NOFinalReleaseComObject(objFiD)
                    objFiD = Nothing
                End If
                j += 1
            Next
            ' The count is assigned only after the loop finishes. On failure the result stays 0,
            ' even though earlier rows were already updated.
            ImportInMemoryRS = j
        Catch ex As Exception
            MsgBox(ex.Message & _
                  vbCrLf & " nErr:" & nErr & " sErr (FieldName):" & sTmp & _
                  vbCrLf & "StackTrace:" & ex.StackTrace, , _
                    "modRecordset.ImportInMemoryRS")
        End Try
    End Function

    '************************************************************************
    'Function. modRecordset.GetQueryRecordsetFeatures
    'Description.  Retrieve the recordset that is tied to the query with 
    '              the specified strFeatureName. This function uses the 
    '              standard name for a feature class query which is 
    '              VectorName <tab> TableName.
    'Inputs.      objConnection: Connection object.
    '              strFeatureName: Feature name string.
    '              bReopenRsIfClosed: Boolean. Set to True to reopen 
    '                                 the recordset if the recordset in 
    '                                 the query has been closed. Return 
    '                                 nothing in this case otherwise.
    'Outputs.     Nothing
    'Returns.     Returns the recordset in the query if found; otherwise, 
    '             returns nothing.
    'Revision.    29 oct 2007
    '             08 dec 2008       Call Release on local com objects
    '                               as per GM SDK docs. Use finally to call Release on com
    '                                 objects.
    '************************************************************************
    Public Function GetQueryRecordsetFeatures(ByVal objConn As Connection, _
                                              ByVal strFeatureName As String, _
                                              Optional ByVal bReopenRsIfClosed As Boolean = False) As GRecordset
        ' Looks up the query named connection name, tab, feature name in the Features subfolder,
        ' comparing without case. For example, connection Conn1 and feature Roads give the name
        ' Conn1, tab, Roads.
        Dim bFound As Boolean
        Dim objRS As GRecordset = Nothing
        Dim objDoc As GeoMedia.Document = Nothing
        Dim objQuery As PDBPipe.Query = Nothing
        Dim objQueryfolder As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolderf As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolders As PDBPipe.QueryFolders = Nothing
        Dim objQueries As PDBPipe.Queries = Nothing
        Try
            Dim sQuery As String = objConn.Name & vbTab & strFeatureName
            objDoc = gobjGeoApp.Document
            objQueryfolder = objDoc.QueryFolder
            objQueryfolders = objQueryfolder.QuerySubFolders
            objQueryfolderf = objQueryfolders("Features")
            objQueries = objQueryfolderf.Queries

            Dim iQuery, i As Integer
            i = objQueries.Count
            ' 08.jan.2013. Fix so it is possible to work with strFeatureName in different map windows/docs.
            ' Keep query with different Feature names like: "Woodland"+"VGS_SKOG", "Woodland"+"VGS_SKOG_PROJ".
            If i > 0 Then
                For iQuery = 1 To i
                    objQuery = objQueries.Item(iQuery)
                    ' The first match wins. The matching query is kept, not released, so its
                    ' recordset can be read after the loop.
                    If UCase(objQuery.Name) = UCase(sQuery) Then
                        bFound = True
                        Exit For
                    Else
                        NOReleaseComObject(objQuery)
                        objQuery = Nothing
                    End If
                Next
            End If
            If bFound Then
                If bReopenRsIfClosed Then
                    '************************************
                    Dim objNotification As Notification = Nothing
                    objNotification = objQuery.Recordset.GetExtension("Notification")
                    ' Reopens only when not open, so an already open recordset is returned as it
                    ' is.
                    If objNotification.Status <> EgNotify.egOpen Then
                        objNotification.Reopen()
                    End If
                    If Not objNotification Is Nothing Then
                        NOFinalReleaseComObject(objNotification)
                        objNotification = Nothing
                    End If
                    '************************************
                End If
                ' When no query matches, objRS stays Nothing and Nothing is returned.
                objRS = objQuery.Recordset
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, _
                      MsgBoxStyle.OkOnly, _
                      "modDisplayFeature.GetQueryRecordsetFeatures")
        Finally
            If Not objQuery Is Nothing Then
                NOFinalReleaseComObject(objQuery)
                objQuery = Nothing
            End If
            If Not objQueries Is Nothing Then
                NOReleaseComObject(objQueries)
                objQueries = Nothing
            End If
            If Not (objQueryfolderf Is Nothing) Then
                NOReleaseComObject(objQueryfolderf)
                objQueryfolderf = Nothing
            End If
            If Not (objQueryfolders Is Nothing) Then
                NOReleaseComObject(objQueryfolders)
                objQueryfolders = Nothing
            End If
            If Not (objQueryfolder Is Nothing) Then
                NOReleaseComObject(objQueryfolder)
                objQueryfolder = Nothing
            End If
            If Not objDoc Is Nothing Then
                NOReleaseComObject(objDoc)
                objDoc = Nothing
            End If
        End Try
        GetQueryRecordsetFeatures = objRS
    End Function

    '************************************************************************
    'Function.     modRecordset.FindQueryRecordset
    'Description.  Retrieve the recordset that is tied to the query with the 
    '              specified strFeatureName. This function uses the standard 
    '              name for a feature class query which is VectorName tab TableName.
    '              If the query cannot be found, this function will create 
    '              a new query in the Features query subfolder.
    'Inputs.      objConnection: Connection object.
    '              strFeatureName: String.
    'Returns.     GRecordset. Returns the recordset in the query if found; 
    '             otherwise, this function will create a new query in the 
    '             Features query subfolder and return the newly created 
    '             recordset.
    'Revision.    29 oct 2007
    '             08 dec 2008       Call Release on local objects
    '                               as per GM SDK docs.
    '             12 dec 2008       Use finally to release objects. 
    '                               Use common naming convention for input vars.
    '             08 jan 2013       Call GetQueryRecordsetFeatures with ReOpen rs
    'Dependencies modRecordset.CreateRecordset()
    '************************************************************************
    Public Function FindQueryRecordset(ByVal objConn As Connection, _
                                       ByVal strFeatureName As String) As GRecordset
        ' Returns the recordset of the existing Features query, reopened if closed. Otherwise it
        ' builds a recordset with the first map window's view and appends a new query under the
        ' standard name.
        Dim objRS As GRecordset = Nothing
        Dim objValue As Object = Nothing
        Dim objDoc As GeoMedia.Document = Nothing
        Dim objWin As GeoMedia.Windows
        Dim objMapWin As GeoMedia.MapWindow
        Dim objMapView As MapviewLib.GMMapView
        Dim objQuery As PDBPipe.Query = Nothing
        Dim objQueryfolder As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolderf As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolders As PDBPipe.QueryFolders = Nothing
        Dim objQueries As PDBPipe.Queries = Nothing
        FindQueryRecordset = Nothing
        Try
            objRS = GetQueryRecordsetFeatures(objConn, strFeatureName, True)
            If objRS Is Nothing Then
                ' Not found. Create the query and recordset.
                Dim bTransform As Boolean
                Dim bSpatialFilterConn As Boolean

                Dim sQuery As String = objConn.Name & vbTab & strFeatureName
                ' Could not find it; create query in category.
                objDoc = gobjGeoApp.Document
                ' Get recordset.

                objWin = objDoc.Windows
                Dim i As Integer
                ' Only the first MapWindow found is used. Windows are read from 1 to Count.
                For i = 1 To objWin.Count
                    objValue = objWin.Item(i)
                    If TypeOf objValue Is GeoMedia.MapWindow Then
                        bSpatialFilterConn = False
                        bTransform = True
                        '************************************
                        objMapWin = objValue
                        objMapView = objMapWin.MapView
                        ' Get recordset.
                        CreateRecordset(objMapView, _
                                        objConn, _
                                        strFeatureName, _
                                        "", _
                                        objRS, _
                                        bTransform, _
                                        bSpatialFilterConn)
                        NOReleaseComObject(objMapView)
                        objMapView = Nothing
                        NOReleaseComObject(objValue)
                        objValue = Nothing
                        Exit For
                    End If
                    NOReleaseComObject(objValue)
                    objValue = Nothing
                Next
                NOReleaseComObject(objWin)
                objWin = Nothing
                '************************************
                ' Use the Doc Apps qm_hQueryFolder to add the query
                ' to the Doc App q_hQueries collection ...
                objQueryfolder = objDoc.QueryFolder
                objQueryfolders = objQueryfolder.QuerySubFolders
                objQueryfolderf = objQueryfolders("Features")
                objQueries = objQueryfolderf.Queries
                ' Create query.
                objQuery = objRS.GetExtension("Name")
                ' The name must follow the connection name, tab, feature name form so that
                ' GetQueryRecordsetFeatures finds this query on later calls.
                objQuery.Name = sQuery
                ' Append query.
                objQueries.Append(objQuery)
                ' get reference to query's recordset
                FindQueryRecordset = objQuery.Recordset
                '************************************
            Else
                ' Found. Return the recordset of the existing query.
                FindQueryRecordset = objRS
                ' Cleared so that Finally does not release the recordset being returned.
                objRS = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, , _
                   "modRecordset.FindQureyRecordset")
        Finally
            If Not objQuery Is Nothing Then
                NOFinalReleaseComObject(objQuery)
                objQuery = Nothing
            End If
            If Not objRS Is Nothing Then
                ' On the creation path, objRS is the temporary recordset from CreateRecordset. The
                ' caller receives objQuery.Recordset instead, so releasing objRS here does not
                ' touch the returned recordset.
                NOFinalReleaseComObject(objRS)
                objRS = Nothing
            End If
            If Not objQueries Is Nothing Then
                NOReleaseComObject(objQueries)
                objQueries = Nothing
            End If
            If Not (objQueryfolderf Is Nothing) Then 'Could be Doc.QueryFolder or collection object
                NOReleaseComObject(objQueryfolderf)
                objQueryfolderf = Nothing
            End If
            If Not (objQueryfolders Is Nothing) Then 'Collection object
                NOReleaseComObject(objQueryfolders)
                objQueryfolders = Nothing
            End If

            If Not (objQueryfolder Is Nothing) Then  'Doc object
                NOReleaseComObject(objQueryfolder)
                objQueryfolder = Nothing
            End If
            If Not objDoc Is Nothing Then
                NOReleaseComObject(objDoc)
                objDoc = Nothing
            End If
        End Try
    End Function

    '*******************************************************************
    'Function:      modRecordset.FindQueryRS
    'Description:   This function gets query recordset based on
    '               input feature name.
    'Return:        Query recordset.
    'Dependencies:
    'Parameters:    objConn (Connection): The connection object
    '                       from where the query below Queries -> Queries
    '                       will either be retrieved or created or 
    '                       the recordset replaced if it is closed.
    '               strFeatureName (string): The feature name of the
    '                       query to be retrieved. This is VectorName + \t +
    '                       TableName.
    'Rev:   Jul09          Modified - add error handling.
    '********************************************************************
    Public Function FindQueryRS(ByVal objConn As Connection, _
                                ByVal strFeatureName As String) As GRecordset
        ' Searches the Queries subfolder, not Features, and compares strFeatureName with the whole
        ' query name, without case. The matching recordset is reopened if it is closed.
        On Error GoTo errHandlerOut
        Dim bFound As Boolean
        Dim sTmp As String
        Dim nErr As Short
        Dim objDoc As GeoMedia.Document = Nothing
        Dim objQuery As PDBPipe.Query = Nothing
        Dim objNotification As Notification = Nothing
        Dim objQueryfolder As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolderf As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolders As PDBPipe.QueryFolders = Nothing
        Dim objQueries As PDBPipe.Queries = Nothing
        Dim objValue As Object = Nothing
        ' The query name is the feature name itself, with no connection prefix.
        Dim sQueryName As String = strFeatureName
        bFound = False
        '************************************
        objDoc = gobjGeoApp.Document
        objQueryfolder = objDoc.QueryFolder
        objQueryfolders = objQueryfolder.QuerySubFolders
        objQueryfolderf = objQueryfolders("Queries")
        objQueries = objQueryfolderf.Queries
        ' 2>> Ready to use recordset. Reopen if it is closed.
        '*******************************************************
        sTmp = "for each query"
        Dim iQueries As Integer
        For iQueries = 1 To objQueries.Count
            objQuery = objQueries.Item(iQueries)
            If UCase(objQuery.Name) = UCase(sQueryName) Then
                sTmp = "Query found"
                bFound = True
                Exit For
            End If
            NOReleaseComObject(objQuery)
            objQuery = Nothing
        Next
        '********************
        nErr = 1
        If bFound = False Then
            sTmp = "query not found"
            nErr = 2
        Else
            nErr = 3
            sTmp = "objNotification"
            objNotification = objQuery.Recordset.GetExtension("Notification")
            nErr = 4
            If objNotification.Status <> EgNotify.egOpen Then
                sTmp = "Reopen"
                objNotification.Reopen()
            End If
            nErr = 5
        End If
        nErr = 6
        ' Clears any error left from the search or the reopen, so it cannot affect the steps that
        ' follow.
        Err.Clear()
        '*******************************************************************************
        On Error GoTo errHandlerOut
        sTmp = "findQueryRS " & strFeatureName
        If bFound Then FindQueryRS = objQuery.Recordset
        '*******************************************************************************
errHandler:
        '*******************************************************************************
        'Relese local objects
        '*******************************************************************************
        sTmp = "cleanup"
        If Not objQuery Is Nothing Then
            NOFinalReleaseComObject(objQuery)
            objQuery = Nothing
        End If
        If Not objNotification Is Nothing Then
            NOFinalReleaseComObject(objNotification)
            objNotification = Nothing
        End If
        If Not objValue Is Nothing Then
            NOFinalReleaseComObject(objValue)
            objValue = Nothing
        End If
        If Not objQueries Is Nothing Then
            NOReleaseComObject(objQueries)
            objQueries = Nothing
        End If
        If Not (objQueryfolderf Is Nothing) Then 'Could be Doc.QueryFolder or collection object
            NOFinalReleaseComObject(objQueryfolderf)
            objQueryfolderf = Nothing
        End If
        If Not (objQueryfolders Is Nothing) Then 'Collection object
            NOReleaseComObject(objQueryfolders)
            objQueryfolders = Nothing
        End If
        If Not (objQueryfolder Is Nothing) Then  'Doc object
            NOReleaseComObject(objQueryfolder)
            objQueryfolder = Nothing
        End If
        If Not objDoc Is Nothing Then
            NOReleaseComObject(objDoc)
            objDoc = Nothing
        End If
        Exit Function
errHandlerOut:
        MsgBox(Err.Number & Err.Description & ", " & sTmp & vbLf & nErr, , "modRecordset.FindQureyRS")
        GoTo errHandler
    End Function

    '****************************************************************************************
    'Name:             modRecordset.GetRecordset
    'Description:      Get recordset.
    'Inputs:           objMapView(GeoMedia.MapView), objConn (GeoMedia.Connection),
    '                  strActiveTableName (String): fclass name, 
    '                  strFilter (String): ex. Lable = '5-301',
    '                  bTransform (boolean)
    '                  nOption (Integer): Flag to know which recordset shall be retrieved.
    '                    Options:
    '                           EgSearchType.egAllFeatures
    '                           EgSearchType.egQuery
    'Outputs:
    'Dependencies:
    'Returns:          Recordset
    'Created:          16 may 2007
    'Modification:     30 jun 2011
    '                      Modified:
    '                      a) Add input argument nOption to indicate which
    '                           recordset shall be retrieved.
    '                      b) Use FindQueryRecordset to retrieve a query
    '                          recordset if nOption is EgSearchType.egQuery.
    '                   04 jul 2011    Use finally for releasing com objects
    '                   08 jul 2011    Modified:
    '                                   a) Return recordset within finally.
    '                                   b) Release objGroup
    '                                   c) Do not dispose objQuery and objGroup
    '                                       if recordset shall be returned,
    '                                       dispose them if objRS is not nothing.
    'Revision:
    '                        jan 2013     Released bug apostile objects in the finally block.
    '****************************************************************************************
    Public Function GetRecordset(ByVal objMapView As MapviewLib.GMMapView, _
                                 ByVal objActiveConnection As Connection, _
                                 ByVal strActiveTableName As String, _
                                 ByVal strFilter As String, _
                                 Optional ByVal bTransform As Boolean = False, _
                                 Optional ByVal nOption As Short = EgSearchType.egAllFeatures) As GRecordset
        ' nOption picks the source. egAllFeatures builds a new pipe that uses the connection
        ' spatial filter. egQuery takes the stored Features query and narrows it with an attribute
        ' filter pipe. Any other value returns Nothing.
        On Error GoTo errHandlerOut
        Dim bSpatialFilterConn As Boolean
        Dim objRS As GRecordset = Nothing
        Dim rsFilter As GRecordset = Nothing
        Dim objFilter As PDBPipe.AttributeFilterPipe = Nothing
        '***************************************
        GetRecordset = Nothing
        '***************************************
        Select Case nOption
            Case EgSearchType.egAllFeatures
                bSpatialFilterConn = True
                CreateRecordset(objMapView, _
                                objActiveConnection, _
                                strActiveTableName, _
                                strFilter, _
                                objRS, _
                                bTransform, _
                                bSpatialFilterConn)

            ' On this path, objMapView and bTransform are not used.
            Case EgSearchType.egQuery
                objRS = FindQueryRecordset(objActiveConnection, _
                                           strActiveTableName)

                '**************************************************************
                'TO FILTER REC-SET-- by the VALUE OF  AN ATTRIBUTE FIELD IN FEATURE CLASS.
                If strFilter <> "" Then
                    ' The filter is applied through a separate AttributeFilterPipe, so the stored
                    ' query itself is not changed.
                    objFilter = NOCreateComObject("GeoMedia.AttributeFilterPipe")
                    If Not objRS Is Nothing Then
                        With objFilter
                            .InputRecordset = objRS
                            .Filter = strFilter
                            rsFilter = .OutputRecordset
                        End With
                    End If
                    ' If no query recordset was found, rsFilter is still Nothing, so Nothing is
                    ' returned.
                    objRS = Nothing
                    objRS = rsFilter
                    rsFilter = Nothing
                    NOFinalReleaseComObject(objFilter)
                    If Not objFilter Is Nothing Then
                        objFilter = Nothing
                    End If
                End If
                '**************************************************************
        End Select
        GetRecordset = objRS
errHandler:
        objRS = Nothing
        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset.GetRecordset")
        GoTo errHandler
    End Function

    '*******************************************************************
    'Function:      modRecordset.QueryExists
    'Description:   This function checks the existence of a query.
    'Return        TRUE/FALSE
    'Dependencies:
    'Parameters:    objConn (Connection): The connection object
    '                       from where the query below Queries -> Queries
    '                       will either be retrieved or created or 
    '                       the recordset replaced if it is closed.
    '               strFeatureName (string): The feature name of the
    '                       query to be retrieved. This is VectorName + \t +
    '                       TableName.
    'Rev:   Jul09   Handle closing COM objects
    '*******************************************************************
    Public Function QueryExists(ByVal objConn As Connection, _
                                     ByVal strFeatureName As String) As Boolean
        ' Uses the same search as FindQueryRS: the Queries subfolder, whole name, compared without
        ' case. On error it shows a message and returns False.
        Dim bFound As Boolean
        Dim objDoc As GeoMedia.Document = Nothing
        Dim objQuery As PDBPipe.Query = Nothing
        Dim objQueries As PDBPipe.Queries = Nothing
        Dim objQueryfolder As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolderf As PDBPipe.QueryFolder = Nothing
        Dim objQueryfolders As PDBPipe.QueryFolders = Nothing

        QueryExists = False
        Try
            objDoc = gobjGeoApp.Document
            objQueryfolder = objDoc.QueryFolder
            objQueryfolders = objQueryfolder.QuerySubFolders
            objQueryfolderf = objQueryfolders("Queries")
            objQueries = objQueryfolderf.Queries
            Dim iQueries As Integer
            For iQueries = 1 To objQueries.Count
                objQuery = objQueries.Item(iQueries)
                If UCase(objQuery.Name) = UCase(strFeatureName) Then
                    bFound = True
                    Exit For
                End If
                NOReleaseComObject(objQuery)
                objQuery = Nothing
            Next
            QueryExists = bFound
        Catch ex As Exception
            MsgBox(Err.Description, , "VGSAnalyseSkole.modRecordset.QueryExists")
        Finally
            If Not objQuery Is Nothing Then
                NOReleaseComObject(objQuery)
                objQuery = Nothing
            End If
            If Not objQueries Is Nothing Then
                NOReleaseComObject(objQueries)
                objQueries = Nothing
            End If
            If Not (objQueryfolderf Is Nothing) Then 'Could be Doc.QueryFolder or collection object
                NOFinalReleaseComObject(objQueryfolderf)
                objQueryfolderf = Nothing
            End If
            If Not (objQueryfolders Is Nothing) Then 'Collection object
                NOReleaseComObject(objQueryfolders)
                objQueryfolders = Nothing
            End If

            If Not (objQueryfolder Is Nothing) Then  'Doc object
                NOReleaseComObject(objQueryfolder)
                objQueryfolder = Nothing
            End If
            If Not objDoc Is Nothing Then
                NOReleaseComObject(objDoc)
                objDoc = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Create SD from a {Geometry field}
    'Inputs:
    'Outputs:
    'Returns:
    'Notes: COM servers: ServerTransServ
    'Revision:
    '   2007-08-20
    '=================================================================================
    Private Function CreateCSFromGeomField(ByVal objGeoField As GField) As PCSS.CoordSystem
        ' Builds a coordinate system from the geometry field's definition through
        ' ServerTransService. Returns Nothing on error.
        On Error GoTo errHandlerOut
        '*********************************
        Dim pCoord As PCSS.CoordSystem = Nothing
        '*******************************************
        Dim pServerTransServ As ServerTransService = NOCreateComObject("GeoMedia.ServerTransService")
        pServerTransServ.CreateCSFromGeometryField(objGeoField, pCoord)
        CreateCSFromGeomField = pCoord
errHandler:
        '*********************************************************
        NOFinalReleaseComObject(pServerTransServ)
        If Not pServerTransServ Is Nothing Then
            pServerTransServ = Nothing
        End If
        ' Only the local reference is cleared. The function result still holds the coordinate
        ' system.
        pCoord = Nothing
        '*********************************************************
        Exit Function
errHandlerOut:
        MsgBox(Err.Description, , "modRecordset.CreateCSFromGeomField")
        GoTo errHandler
    End Function

    ''' <summary>
    ''' Computes the bounding box of all geometries in rs, using its primary geometry field. Returns
    ''' True with loRange as the lower-left corner and hiRange as the upper-right corner. Returns
    ''' False on an empty recordset or on error.
    ''' </summary>
    Public Function GetRangeRS(ByVal rs As GDO.GRecordset, _
                               ByRef loRange As PBasic.point, _
                               ByRef hiRange As PBasic.point) As Boolean
        Dim objGeomField As GDO.GField = Nothing
        Dim objGeomFields As GDO.GFields = Nothing
        Dim vBlobGeom As Object
        Dim vGeom As Object = Nothing
        Dim objGeomStorageSrv As GeometryStorageService = Nothing
        Dim sGeomFieldName As String
        Dim poPoint As GeoMathSvc.point = Nothing
        Dim piPoint As GeoMathSvc.point = Nothing
        Dim bFlagIniRange As Boolean  'False until the range is initialized
        Dim objGeoMath As GeoMathSvc.GeoMathService = Nothing
        GetRangeRS = False
        Try
            ' An empty recordset returns False before any output point is created, so loRange and
            ' hiRange keep the values the caller passed in.
            If rs.BOF And rs.EOF Then
                GetRangeRS = False
                Exit Try
            End If
            'Note: The inner rectangle measures, do not consider the stroke.
            objGeomStorageSrv = NOCreateComObject("GeoMedia.GeometryStorageService")
            objGeoMath = NOCreateComObject("GeoMedia.GeoMathService")
            bFlagIniRange = False
            sGeomFieldName = GetGeometryFieldNameFromRS(rs)
            'Iterating through every record
            rs.MoveFirst()
            piPoint = NOCreateComObject("GeoMedia.Point")
            poPoint = NOCreateComObject("GeoMedia.Point")
            ' New point objects replace whatever the caller passed in loRange and hiRange.
            loRange = NOCreateComObject("GeoMedia.Point")
            hiRange = NOCreateComObject("GeoMedia.Point")

            Do While Not rs.EOF
                objGeomFields = rs.GFields
                objGeomField = objGeomFields(sGeomFieldName)
                vBlobGeom = objGeomField.Value
                objGeomStorageSrv.StorageToGeometry(vBlobGeom, vGeom)
                objGeoMath.GetRange(vGeom, piPoint, poPoint)

                ' The first record seeds the box, so no sentinel values are needed. For example,
                ' ranges (0,0)-(2,2) and (1,-1)-(3,1) give (0,-1)-(3,2).
                If bFlagIniRange = False Then
                    bFlagIniRange = True
                    loRange.X = piPoint.X
                    loRange.Y = piPoint.Y
                    hiRange.X = poPoint.X
                    hiRange.Y = poPoint.Y
                Else
                    If piPoint.X < loRange.X Then
                        loRange.X = piPoint.X
                    End If

                    If piPoint.Y < loRange.Y Then
                        loRange.Y = piPoint.Y
                    End If

                    If poPoint.X > hiRange.X Then
                        hiRange.X = poPoint.X
                    End If

                    If poPoint.Y > hiRange.Y Then
                        hiRange.Y = poPoint.Y
                    End If
                End If
                rs.MoveNext()
            Loop
            ' Reached only after every record has been processed, and rs is then left at EOF. On
            ' failure the result is False, and the output points may hold a partial range.
            GetRangeRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, , "modRecordset.GetRangeRS")
        Finally
            NOReleaseComObject(objGeomStorageSrv)
            If Not objGeomStorageSrv Is Nothing Then
                objGeomStorageSrv = Nothing
            End If
            NOFinalReleaseComObject(objGeomField)
            If Not objGeomField Is Nothing Then
                objGeomField = Nothing
            End If
            NOFinalReleaseComObject(objGeomFields)
            If Not objGeomFields Is Nothing Then
                objGeomFields = Nothing
            End If

            NOFinalReleaseComObject(objGeoMath)
            If Not objGeoMath Is Nothing Then
                objGeoMath = Nothing
            End If
            NOFinalReleaseComObject(piPoint)
            If Not piPoint Is Nothing Then
                piPoint = Nothing
            End If
            NOFinalReleaseComObject(poPoint)
            If Not poPoint Is Nothing Then
                poPoint = Nothing
            End If

        End Try
    End Function

    '=================================================================================
    'Desc: Check FieldName existence in the recordset(Attribute field).
    'Inputs:objRS: Recordset
    '       strFieldName: FieldName to be checked
    'Returns:
    'Notes:
    'Revision:
    '   1) 2007-04-20
    '=================================================================================
    Public Function CheckFieldExistenceRS(ByVal objRS As GRecordset, _
                                          ByVal strFieldName As String) As Boolean
        ' Names are compared without case. Errors are ignored without a message, and give False
        ' unless the field was already found.
        CheckFieldExistenceRS = False
        Dim objGeoField As GField = Nothing
        Dim objGeoFields As GFields = Nothing
        Try
            Dim lFieldsIDX As Integer
            Dim lFieldsCnt As Integer
            '***************************************************
            ' Loop through a recordset looking for a field named
            ' strFieldName
            '******************************************************
            objGeoFields = objRS.GFields
            lFieldsCnt = objGeoFields.Count
            For lFieldsIDX = 0 To lFieldsCnt - 1
                objGeoField = objGeoFields.Item(lFieldsIDX)
                If UCase(objGeoField.Name) = UCase(strFieldName) Then
                    CheckFieldExistenceRS = True
                End If
                If Not objGeoField Is Nothing Then
                    NOReleaseComObject(objGeoField)
                    objGeoField = Nothing
                End If
                If CheckFieldExistenceRS = True Then
                    Exit For
                End If
            Next lFieldsIDX
        Catch ex As Exception
        Finally
            If Not objGeoField Is Nothing Then
                NOFinalReleaseComObject(objGeoField)
                objGeoField = Nothing
            End If
            NOFinalReleaseComObject(objGeoFields)
            If Not objGeoFields Is Nothing Then
                objGeoFields = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Get Table Name of field in a recordset.
    'Inputs: objRS: Recordset
    '        strFieldName: Field Name
    'Returns:  Table Name
    'Notes:
    'Revision:
    '   1) 2007-12-29
    '=================================================================================
    Public Function GetFieldTableNameFromRS(ByVal objRs As GRecordset, _
                                            ByVal strFieldName As String) As String
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        ' Returns Nothing on error, after showing a message.
        GetFieldTableNameFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetFieldTableNameFromRS = objField.SourceTable
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldTableNameFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    '=================================================================================
    'Desc: Get Field value of one field in a recordset
    'Inputs: objRS: Recordset
    '        strFieldName: Field Name
    'Returns:  FieldValue
    'Notes:
    'Revision:
    '   1) 2007-04-20
    '   2) 2007-06-13
    '        - local GFields in GetFieldValueFromRS should be released
    '        - first argument objRS should be "ByVal" not "ByRef"
    '=================================================================================
    Public Function GetFieldValueFromRS(ByVal objRs As GRecordset, _
                                        ByVal strFieldName As String) As Object
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        GetFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetFieldValueFromRS = objField.Value
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011
    Public Function GetIntFieldValueFromRS(ByVal objRs As GRecordset, _
                                           ByVal strFieldName As String) As Integer
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        ' Nothing converts to 0, so 0 is returned on error.
        GetIntFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetIntFieldValueFromRS = StringUtilities.ToInt(objField.Value)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011
    Public Function GetIntFieldValueFromRS(ByVal objRs As GDO.GRecordset, _
                                           ByVal strFieldName As String) As Integer
        ' Same as the overload above, but for the GDO recordset type.
        Dim objField As GDO.GField = Nothing
        Dim objFields As GDO.GFields = Nothing
        GetIntFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetIntFieldValueFromRS = StringUtilities.ToInt(objField.Value)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011
    Public Function GetDoubleFieldValueFromRS(ByVal objRs As GRecordset, _
                                              ByVal strFieldName As String) As Double
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        GetDoubleFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetDoubleFieldValueFromRS = StringUtilities.ToDouble(objField.Value)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011
    Public Function GetStringFieldValueFromRS(ByVal objRs As GRecordset, _
                                              ByVal strFieldName As String) As String
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        ' An empty string is returned on error.
        GetStringFieldValueFromRS = ""
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetStringFieldValueFromRS = StringUtilities.ToStr(objField.Value)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '13 jan 2011
    Public Function GetObjectFieldValueFromRS(ByVal objRs As GRecordset, _
                                                  ByVal strFieldName As String) As Object
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        GetObjectFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetObjectFieldValueFromRS = objField.Value
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '13 jan 2011
    Public Function GetDateFieldValueFromRS(ByVal objRs As GRecordset, _
                                                 ByVal strFieldName As String) As Date
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        ' On error the result is the default Date value.
        GetDateFieldValueFromRS = Nothing
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            GetDateFieldValueFromRS = StringUtilities.ToDate(objField.Value)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldValueFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    '=================================================================================
    'Desc: Set Field value of one field in a recordset
    'Inputs: objRS: Recordset
    '        strFieldName: Field Name
    'Returns: True/False
    'Notes:
    'Revision:
    '   1) 2007-12-27
    '   2) 2008-11-13 - String version 
    '=================================================================================
    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As String) As Boolean
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        ' Only sets the field value of the current record. Committing is left to the caller's
        ' Update, as done in UpdateInMemoryRS.
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function


    '=================================================================================
    'Desc:       Set Field value of one field in a recordset
    'Inputs:     objRS: Recordset
    '            strFieldName: Field Name
    'Returns:    True/False
    'Notes:
    'Revision:
    '     01) 2007-12-27
    '     02) 2008-04-22 - Added Integer overload
    '         2008-11-13 - Copied from above for doubles
    '     03) 2009-10-02 - Added Boolean overload
    '=================================================================================
    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As Integer) As Boolean
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As Double) As Boolean
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As Boolean) As Boolean
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    '10 jan 2011 Overload for null values
    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As DBNull) As Boolean
        ' A DBNull.Value argument selects this overload, which writes a database null.
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011 Overload for dates
    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As Date) As Boolean
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '10 jan 2011 overload object
    Public Function SetFieldValueInRS(ByVal objRs As GRecordset, _
                                      ByVal strFieldName As String, _
                                      ByVal fieldValue As Object) As Boolean
        ' Used when no typed overload fits at compile time, for example a value declared As
        ' Object.
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        SetFieldValueInRS = False
        Try
            objFields = objRs.GFields
            objField = objFields.Item(strFieldName)
            objField.Value = fieldValue
            SetFieldValueInRS = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetFieldValueInRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    Public Function GetFieldFromRS(ByVal objRs As GRecordset, _
                                   ByVal strFieldName As String) As GField
        ' The returned field is not released here. The caller owns it.
        Dim objFields As GFields = Nothing
        GetFieldFromRS = Nothing
        Try
            objFields = objRs.GFields
            GetFieldFromRS = objFields.Item(strFieldName)
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetFieldFromRS")
        Finally
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function
    '=================================================================================
    'Desc: Get source table name from a recordset
    'Inputs:
    'Outputs:
    '  returns: Table Name
    'Notes:
    'Revision:
    '   1) 2007-04-19
    '=================================================================================
    Public Function GetSourceTableFromRS(ByVal objRs As GRecordset) As String
        Dim objField As GField = Nothing
        Dim objFields As GFields = Nothing
        GetSourceTableFromRS = ""
        Try
            objFields = objRs.GFields
            ' Use any field, to get the source table name.
            ' We use the first field in the Fields set.
            objField = objFields.Item(0)
            ' An empty field set raises on Item(0), and an empty string is returned after the
            ' message.
            GetSourceTableFromRS = objField.SourceTable
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetSourceTableFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
        End Try
    End Function

    '=================================================================================
    'Desc: Set geometry to a recordset
    'Inputs:
    '  strGeometryFieldName: CoordSystemName
    '  objGeo: geometry
    'Outputs:
    'Notes:
    'Revision:
    '   1) 2007-12-12
    '=================================================================================
    Public Sub SetGeometryToRS(ByRef objRs As GRecordset, _
                               ByVal strGeometryFieldName As String, _
                               ByRef objGeo As Object)
        ' The geometry is stored as a blob in the current record. The caller still has to call
        ' Update.
        Dim objGeomField As GField = Nothing
        Dim objGeometrySS As GeometryStorageService = Nothing
        Dim objFields As GFields = Nothing
        Dim vBlobGeo As Object = Nothing
        Try
            objGeometrySS = NOCreateObject("GeoMedia.GeometryStorageService")
            objFields = objRs.GFields
            objGeomField = objFields.Item(strGeometryFieldName)
            objGeometrySS.GeometryToStorage(objGeo, vBlobGeo)
            objGeomField.Value = vBlobGeo
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.SetGeometryToRS")
        Finally
            NOReleaseComObject(objGeomField)
            objGeomField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
            If Not objGeometrySS Is Nothing Then
                NOReleaseComObject(objGeometrySS)
                objGeometrySS = Nothing
            End If
        End Try
    End Sub

    '=================================================================================
    'Desc: Get geometry from a recordset
    'Inputs:
    'Outputs:
    'Notes:
    'Revision:
    '   1) 2007-04-19
    '   2) 2007-06-13
    '       - GFields in the code should be released
    '       - objRS should be ByVal to be compliant with
    '         in MyEIAInfoRS
    '=================================================================================
    Public Function GetGeometryFromRS(ByVal objRs As GRecordset, _
                                      ByVal strGeometryFieldName As String) As Object
        Dim objField As GField = Nothing
        Dim vField As Object = Nothing
        Dim objGeometrySS As GeometryStorageService = Nothing
        Dim objFields As GFields = Nothing
        ' Returns Nothing on error, after showing a message.
        GetGeometryFromRS = Nothing
        Try
            objGeometrySS = NOCreateObject("GeoMedia.GeometryStorageService")
            objFields = objRs.GFields
            objField = objFields.Item(strGeometryFieldName)
            objGeometrySS.GetGeometry(objField, vField)
            GetGeometryFromRS = vField
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.GetGeometryFromRS")
        Finally
            NOReleaseComObject(objField)
            objField = Nothing
            NOFinalReleaseComObject(objFields)
            objFields = Nothing
            If Not objGeometrySS Is Nothing Then
                NOReleaseComObject(objGeometrySS)
                objGeometrySS = Nothing
            End If
        End Try
    End Function

    '=================================================================================
    'Desc: Apply Spatial Filter To a RS
    'Inputs:
    '  objMapView: Map View
    '  objRS: Recordset
    '  objGeomSF: Spatial filter
    '  sGeometryField: {Geometry field Name}
    '  strFilter: {Other rs filters}
    'Outputs:
    'Returns: boolean
    'Notes:
    'Revision:
    '   1) 2007-12-16
    '=================================================================================
    Public Function ApplySpatialFilterToRS(ByVal objMapView As MapviewLib.GMMapView, _
                                           ByVal objRS As GRecordset, _
                                           ByVal objGeomSF As Object, _
                                           ByVal sGeometryField As String, _
                                           Optional ByVal strFilter As String = "") As Boolean
        ' Changes the originating pipe upstream of objRS. It closes the recordset if open, sets an
        ' intersect spatial filter, replaces the attribute filter, then reopens the recordset.
        ' Returns False when no originating pipe is found.
        Dim pGeomField As GField = Nothing
        Dim objNotific As Notification = Nothing
        Dim pOrigPipe As OriginatingPipe = Nothing
        ApplySpatialFilterToRS = False
        Try
            pOrigPipe = GetOriginatingPipeFromRS(objRS)
            ' Without an originating pipe, the recordset is not closed or changed.
            If pOrigPipe Is Nothing Then
                Exit Try
            End If
            objNotific = objRS.GetExtension("Notification")
            ' The recordset is closed before the pipe settings change and reopened at the end, so
            ' the new filters apply on reopen.
            If objNotific.Status = EgNotify.egOpen Then
                objRS.Close() ' {reopened in this Func.}
            End If

            ' Get geometry field
            pGeomField = GetGeometryFieldFromTable(pOrigPipe.Connection, _
                                                   pOrigPipe.Table, _
                                                   sGeometryField)
            '*********************************
            ' Transform to blob
            Dim pCSSMgr As PCSS.CoordSystemsMgr
            Dim vBlobSF As Object = Nothing
            ' There is no fallback to the document here, unlike CreateRecordset, so objMapView
            ' must be a map view.
            With objMapView
                pCSSMgr = .CoordSystemsMgr
            End With
            SpatialFilterToBlob(pCSSMgr, _
                                pGeomField, _
                                objGeomSF, _
                                vBlobSF)
            NOReleaseComObject(pCSSMgr)
            pCSSMgr = Nothing
            '*********************************
            ' Set mew spatial filter geometry to pipe.
            pOrigPipe.GeometryFieldName = sGeometryField
            pOrigPipe.SpatialFilter = vBlobSF

            pOrigPipe.SpatialOperator = EgSpatialOperationType.egSpatialOpIntersect
            ' Filter.
            If strFilter <> "" Then
                ' An empty strFilter clears any earlier attribute filter on the pipe rather than
                ' keeping it.
                pOrigPipe.Filter = strFilter
            Else
                pOrigPipe.Filter = ""
            End If
            ' The recordset is reopened even if it was closed on entry.
            objNotific.Reopen()

            ApplySpatialFilterToRS = True
        Catch ex As Exception
            ' Not critical if not successful
            MsgBox(ex.Message & vbLf & ex.StackTrace & " modRecordset.ApplySpatialFilterToRS")
        Finally
            If Not (pGeomField Is Nothing) Then
                NOReleaseComObject(pGeomField)
                pGeomField = Nothing
            End If
            If Not objNotific Is Nothing Then
                NOFinalReleaseComObject(objNotific)
                objNotific = Nothing
            End If
            If Not pOrigPipe Is Nothing Then
                NOReleaseComObject(pOrigPipe)
                pOrigPipe = Nothing
            End If
        End Try
    End Function

    '10 jan 2011
    Public Function IsGFieldKey(ByVal objField As GField) As Boolean
        ' A geometry field is never a key. A missing extension or Key property gives False without
        ' a message.
        Dim objExtPropSet As ExtendedPropertySet = Nothing
        IsGFieldKey = False
        Try
            If objField.Type = EgFieldType.egGeometryType Or _
               objField.Type = EgFieldType.egGeometry Then
                IsGFieldKey = False
                Exit Try
            End If

            Try
                ' Get extended property set
                objExtPropSet = CType(objField.GetExtension("ExtendedPropertySet"), ExtendedPropertySet)
            Catch ex As Exception
                IsGFieldKey = False
                Exit Try
            End Try
            Try
                IsGFieldKey = CBool(objExtPropSet.GetValue("Key"))
            Catch ex As Exception
                IsGFieldKey = False
                Exit Try
            End Try

            IsGFieldKey = IsGFieldKey
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, , "modRecordset.IsGFieldKey")
        Finally
            If Not objExtPropSet Is Nothing Then
                NOFinalReleaseComObject(objExtPropSet)
                objExtPropSet = Nothing
            End If
        End Try
    End Function

    '21 jan 2012 This routine assumes that the field is displayable
    Public Function IsGFieldSpatial(ByVal objField As GField) As Boolean
        ' Any other field type returns the default, False.
        If objField.Type = EgFieldType.egGeometryType Or _
           objField.Type = EgFieldType.egGeometry Then
            IsGFieldSpatial = True
        End If
    End Function

    ''' <summary>
    ''' Determines if the recordset is an originating pipe
    ''' recordset or if it is originating from some other pipe.
    ''' If a subset is extracted for example from an originating
    ''' pipe, the newly created subset is not an original one.
    ''' </summary>
    ''' <param name="objRs">Recordset.</param>
    ''' <returns>True if Original recordset. False if not original recordset</returns>
    ''' <remarks>
    ''' Heading: rs extension 'NoReleaseOnRecordsetClose'.
    ''' If a recordset is created from other pipe.
    ''' </remarks>
    Public Function IsOriginatingPipe(ByVal objRs As GRecordset) As Boolean
        ' True when GetExtension("OriginatingPipe") succeeds, and False when it raises, as it does
        ' for a recordset that comes from any other kind of pipe.
        Dim objOrPipe As OriginatingPipe = Nothing
        Try
            objOrPipe = objRs.GetExtension("OriginatingPipe")
            IsOriginatingPipe = True
        Catch ex As Exception
            IsOriginatingPipe = False
        Finally
            If Not objOrPipe Is Nothing Then
                NOReleaseComObject(objOrPipe)
                objOrPipe = Nothing
            End If
        End Try
    End Function


End Module
