Imports Intergraph.GeoMedia.ExtendedPSLib

Public Module modUtilities
    Const MODUTIL_MSGBOX_ERROR As Double = 48

    ''' <summary>
    '''  Returns an array of command-line arguments.
    '''  Retrieves a Command-Line Arguement  and splits the string into an array 
    '''  Uses the return of the Visual Basic built-in function as inputs to a  string array
    ''' </summary>
    ''' <remarks>
    '''  Warning:
    '''      Path names may have spaces in them, so you must be sure whether or not quotes occurs in arguments
    ''' </remarks>
    Public Function GetCommandLine(Optional ByRef MaxArgs As Object = Nothing) As String()
        ' Define local variables
        Dim strDelimiter As String
        Dim strCmdLine As String
        Dim arrCmdLine() As String

        ' Use the String.Split function to create an array
        ' Initialize delimiter and retrieve the Command line via Command()
        ' The Split Funtion  accepts an array of delimiters
        strDelimiter = " "

        ' Retrieve the Command line as provided to the GeoMedia Application and explode it
        ' into an array based on the space delimiter. For the original input "##NOT-SET## Report -Custom",
        ' the resulting array will have 3 array elements:
        '   MsgBox arrCmdLine(0)  -> "##NOT-SET##"
        '   MsgBox arrCmdLine(1)  -> "Report"
        '   MsgBox arrCmdLine(2)  -> "-Custom"
        strCmdLine = Command()
        ' Splitting on a single space breaks quoted paths that contain spaces, and consecutive
        ' spaces give empty elements. An empty command line gives a one-element array holding "".
        arrCmdLine = strCmdLine.Split(strDelimiter.ToCharArray())

        GetCommandLine = arrCmdLine
    End Function

    Public Function TransformRStoCurrent(ByRef objCurrentCoordSystemsMgr As Intergraph.GeoMedia.PCSS.CoordSystemsMgr, _
                                         ByRef objRS As Intergraph.GeoMedia.PClient.GRecordset, _
                                         ByRef sGeometryField As String) As Intergraph.GeoMedia.PClient.GRecordset
        On Error GoTo ErrorHandler

        ' Use the cssTransfromPipe to reproject this recordset to match
        ' the current coordsysmgr.
        Dim objCsmgr1 As Intergraph.GeoMedia.PCSS.CoordSystemsMgr
        objCsmgr1 = objCurrentCoordSystemsMgr

        Dim objTP As Intergraph.GeoMedia.PDBPipe.CSSTransformPipe
        ' Through NOCreateObject the pipe comes from the host when it exists, otherwise as a
        ' stand-alone object.
        objTP = NOCreateObject("GeoMedia.CSSTransformPipe")

        objTP.InputRecordset = objRS
        objTP.CoordSystemsMgr = objCsmgr1
        objTP.InputGeometryFieldName = sGeometryField

        ' objRS = objTP.OutputRecordset does not work reliably in all cases.
        ' it seems to work better if the recordset's csgeod is set to the same
        ' csgeod as the csmgr2 after the pipeline is done.
        objTP.OutputCSGUID = objCsmgr1.CoordSystem.GUID

        ' The output recordset is read only after the input, the manager, the field name and the
        ' output GUID are all set.
        TransformRStoCurrent = objTP.OutputRecordset
CleanUp:
        NOReleaseComObject(objTP)

        ' The manager is the caller's, so it is only let go here, not released.
        objCsmgr1 = Nothing
        Exit Function
ErrorHandler:
        ' On error the message is shown and cleanup still runs. The function then returns Nothing,
        ' since no result was assigned.
        MsgBox(Err.Description, vbExclamation + vbOKOnly, "TransformRStoCurrent Error")
        GoTo CleanUp

    End Function

    Public Sub TransformGeometryFromCoordSysMgrToServer( _
          ByRef Geometry As Object, _
          CoordSysMgr As Intergraph.GeoMedia.PCSS.CoordSystemsMgr, _
          Conn As Intergraph.GeoMedia.PClient.Connection, _
        ByVal TableName As String, _
        Optional ByVal FieldName As String = "" _
      )


        Dim sGUID As Object
        Dim altServerPath As Intergraph.GeoMedia.PCSS.AltCoordSystemPath
        Dim objGeoXformSvc As Intergraph.GeoMedia.PClient.ServerTransService
        objGeoXformSvc = Nothing
        altServerPath = Nothing

        ' An empty FieldName is resolved from the table first, because the coordinate-system GUID
        ' is read per field.
        If Len(FieldName) = 0 Then
            FieldName = GetGeometryFieldNameFromTable(Conn, TableName)
        End If

        ' Errors are not caught in this method. A failure in any call below reaches the caller
        ' after the releases in Finally.
        Try
            sGUID = Conn.Database.GTableDefs.Item(TableName).GFields.Item(FieldName).CoordSystemGUID
            objGeoXformSvc = NOCreateObject("GeoMedia.ServerTransService")
            ' The path from the manager's coordinate system to the field's server coordinate system
            ' comes back through altServerPath.
            objGeoXformSvc.CreateSimpleTransFromCSMtoServer(CoordSysMgr, sGUID, Conn.Database, altServerPath)
            ' Geometry is passed ByRef, so the caller's variable holds the server-side result.
            objGeoXformSvc.TransformGeometry(Geometry, altServerPath, Intergraph.GeoMedia.PClient.TransformDirectionConstants.gmtdToServer)
            'geometry of current recodset and its serverTransService canot be used after
        Finally
            NOReleaseComObject(altServerPath)
            altServerPath = Nothing

            NOReleaseComObject(objGeoXformSvc)
            objGeoXformSvc = Nothing
        End Try
    End Sub
    Public Sub TransformGeometryFromServerToServer( _
          ByRef Geometry As Object, _
          objCoordSysMgr As Intergraph.GeoMedia.PCSS.CoordSystemsMgr, _
          ConnIn As Intergraph.GeoMedia.PClient.Connection, _
        strGUIDIn As String, _
          ConnOut As Intergraph.GeoMedia.PClient.Connection, _
        strGUIDOut As String _
      )

        Dim sGUID As String = ""
        Dim altServerPath As Intergraph.GeoMedia.PCSS.AltCoordSystemPath
        Dim objGeoXformSvc As Intergraph.GeoMedia.PClient.ServerTransService
        objGeoXformSvc = Nothing
        altServerPath = Nothing

        Dim theCSM As Object = Nothing

        ' The geometry passes through the manager's coordinate system, the document's when none is given.
        theCSM = objCoordSysMgr
        If theCSM Is Nothing Then theCSM = gobjGeoApp.Document.CoordSystemsMgr
        objGeoXformSvc = NOCreateObject("GeoMedia.ServerTransService")
        ' From the server coordinate system strGUIDIn of ConnIn into the manager's system ...
        objGeoXformSvc.CreateSimpleTransFromCSMtoServer(theCSM, strGUIDIn, ConnIn.Database, altServerPath)
        objGeoXformSvc.TransformGeometry(Geometry, altServerPath, Intergraph.GeoMedia.PClient.TransformDirectionConstants.gmtdFromServer)
        NOReleaseComObject(altServerPath)
        altServerPath = Nothing
        ' ... and on into strGUIDOut of ConnOut. Geometry is ByRef and changed in place, as in
        ' TransformGeometryFromCoordSysMgrToServer.
        objGeoXformSvc.CreateSimpleTransFromCSMtoServer(theCSM, strGUIDOut, ConnOut.Database, altServerPath)
        objGeoXformSvc.TransformGeometry(Geometry, altServerPath, Intergraph.GeoMedia.PClient.TransformDirectionConstants.gmtdToServer)
        NOReleaseComObject(altServerPath)
        altServerPath = Nothing

        NOReleaseComObject(objGeoXformSvc)
        objGeoXformSvc = Nothing
        theCSM = Nothing
    End Sub
    ''' <summary>
    ''' returns field that has (ExtendedPropertySet.Value("KEY") = True
    ''' </summary>
    Public Function GetPrimaryKeyField(ByRef objRS As Intergraph.GeoMedia.PClient.GRecordset) As String
        Dim objExtendedPS As ExtendedPropertySet
        Dim objField As Intergraph.GeoMedia.PClient.GField = Nothing
        objExtendedPS = Nothing
        GetPrimaryKeyField = ""

        On Error GoTo ErrorHandler

        ' Spatial fields are skipped. The first field whose "Key" property is true wins, and "" is
        ' returned when none is.
        For Each objField In objRS.GFields
            If objField.Type <> Intergraph.GeoMedia.PClient.FieldTypeConstants.gdbSpatial Then
                objExtendedPS = objField.GetExtension("ExtendedPropertySet")
                If objExtendedPS.GetValue("Key") Then
                    GetPrimaryKeyField = objField.Name
                    Exit For
                End If
            End If
        Next

Cleanup:
        ' Normal completion and the error handler both arrive here. On error the result stays "".
        NOReleaseComObject(objField)
        NOReleaseComObject(objExtendedPS)

        Return GetPrimaryKeyField

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "WMInnsynGM.modUtil.GetPrimaryKeyField")
        GoTo Cleanup

    End Function

    Public Function GetPrimaryKeyField2(ByRef objConn As Intergraph.GeoMedia.PClient.Connection, ByRef strFeatureClass As String) As String
        Dim objPipe As Intergraph.GeoMedia.PClient.OriginatingPipe = Nothing

        On Error GoTo ErrorHandler

        ' CreateOriginatingPipe fills objPipe through its argument.
        objConn.CreateOriginatingPipe(objPipe)
        With objPipe
            .Table = strFeatureClass
            ' Table must be set before OutputRecordset is read.
            GetPrimaryKeyField2 = GetPrimaryKeyField(.OutputRecordset)
        End With
Cleanup:
        NOReleaseComObject(objPipe)
        Return GetPrimaryKeyField2

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "WMInnsynGM.modUtil.GetPrimaryKeyField")
        ' An error returns "" rather than a partial value.
        GetPrimaryKeyField2 = ""
        GoTo Cleanup

    End Function

    ''' <summary>
    ''' locates with a SmartLocateService
    ''' singe result 
    ''' </summary>
    Public Function LocateSingleObject( _
        ByVal objMapviewDispatch As Object, _
        ByRef objLocateGeometry As Object, _
        ByRef objLoc As Intergraph.GeoMedia.PView.LocatedObjectsCollection) As Boolean

        Dim ObjGMSvc As Object

        ' create & use a SMartLocateService to locate
        ' The locate service is created stand-alone by its ProgID through CreateObject, not through
        ' NOCreateComObject, so the host does not create it.
        ObjGMSvc = CType(CreateObject("GeoMedia.SmartLocateService"), Intergraph.GeoMedia.PBasic.SmartLocateService)
        ' Objects within 6 screen pixels of the locate geometry count as hits.
        ObjGMSvc.PixelTolerance = 6
        ' With the cap at 1, a Count of exactly 1 means something was found. objLoc must be
        ' supplied by the caller.
        objLoc.MaxNumOfObjects = 1
        ObjGMSvc.Locate(objLocateGeometry, objMapviewDispatch, objLoc)

        If objLoc.Count = 1 Then
            LocateSingleObject = True
        Else
            LocateSingleObject = False
        End If
        NOReleaseComObject(ObjGMSvc)
    End Function

    ''' <summary>
    ''' returns a name of the geometry field
    ''' </summary>
    ''' <remarks>
    ''' if a name isn't stored in objRS.GetExtension("ExtendedPropertySet").GetValue("PrimaryGeometryFieldName")
    ''' then the first geometry field is considered the primary
    ''' </remarks>
    Public Function GetPrimaryGeometryFieldName(ByRef objRS As Intergraph.GeoMedia.PClient.GRecordset) As String

        On Error GoTo ErrorHandler

        Dim objExtendedPS As ExtendedPropertySet
        Dim objField As Intergraph.GeoMedia.PClient.GField
        Dim strPrimaryGeometryFieldName As String = ""

        objExtendedPS = objRS.GetExtension("ExtendedPropertySet")

        ' A missing "PrimaryGeometryFieldName" property leaves the name "", which selects the
        ' fallback below.
        On Error Resume Next
        strPrimaryGeometryFieldName = objExtendedPS.GetValue("PrimaryGeometryFieldName")
        On Error GoTo ErrorHandler

        objField = Nothing
        ' The fallback takes the first spatial or graphic field and returns "" if the recordset
        ' has none.
        If strPrimaryGeometryFieldName = "" Then
            For Each objField In objRS.GFields
                If objField.Type = Intergraph.GeoMedia.PClient.FieldTypeConstants.gdbSpatial Or objField.Type = Intergraph.GeoMedia.PClient.FieldTypeConstants.gdbGraphic Then
                    strPrimaryGeometryFieldName = objField.Name
                    Exit For
                End If
            Next
            objField = Nothing
        End If

        ' On the normal path both references are Nothing by the time Cleanup runs, so the release
        ' calls there do nothing. Only the error path releases live objects.
        objExtendedPS = Nothing

        GetPrimaryGeometryFieldName = strPrimaryGeometryFieldName
Cleanup:
        NOReleaseComObject(objExtendedPS)
        NOReleaseComObject(objField)

        Return GetPrimaryGeometryFieldName

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISNewMeasurement.modUtilities.GetPrimaryGeometryFieldName")
        GoTo Cleanup

    End Function

    Public Function GetPrimaryGeometryFieldName2(ByRef objConn As Intergraph.GeoMedia.PClient.Connection, ByRef strFeatureClass As String) As String
        On Error GoTo ErrorHandler

        Dim objPipe As Intergraph.GeoMedia.PClient.OriginatingPipe = Nothing

        On Error GoTo ErrorHandler

        objConn.CreateOriginatingPipe(objPipe)
        With objPipe
            .Table = strFeatureClass
            ' Table must be set before OutputRecordset is read.
            GetPrimaryGeometryFieldName2 = GetPrimaryGeometryFieldName(.OutputRecordset)
        End With
Cleanup:
        NOReleaseComObject(objPipe)
        Return GetPrimaryGeometryFieldName2

ErrorHandler:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISNewMeasurement.modUtilities.GetPrimaryGeometryFieldName2")
        GoTo Cleanup

    End Function

     
    Public Function GetPreferenceSetBoolValue(Name As String) As Boolean
        Dim vValue As Object = Nothing
        GetPreferenceSetBoolValue = False
        Try
            ' Without a host the default is returned and nothing is read.
            If Not gobjGeoApp Is Nothing Then
                gobjGeoApp.PreferenceSet.GetValue(Name, vValue, CType(0, Intergraph.GeoMedia.PService.PreferenceSetConstants))
                ' CBool of Nothing is False, so a value that was never filled gives False. A value
                ' that cannot convert shows the message and returns False.
                GetPreferenceSetBoolValue = CBool(vValue)
            End If
        Catch ex As Exception
            MsgBox(ex.Message + Chr(10) + ex.StackTrace, vbOKOnly, ex.Source)
        End Try
    End Function

    Public Function GetPreferenceSetIntValue(Name As String) As Integer
        Dim vValue As Object = Nothing
        GetPreferenceSetIntValue = 0
        Try
            If Not gobjGeoApp Is Nothing Then
                gobjGeoApp.PreferenceSet.GetValue(Name, vValue, CType(0, Intergraph.GeoMedia.PService.PreferenceSetConstants))
                ' CInt of Nothing is 0. A non-numeric value shows the message and returns 0.
                GetPreferenceSetIntValue = CInt(vValue)
            End If
        Catch ex As Exception
            MsgBox(ex.Message + Chr(10) + ex.StackTrace, vbOKOnly, ex.Source)
        End Try
    End Function

    Public Function GetPreferenceSetDoubleValue(Name As String) As Double
        Dim vValue As Object = Nothing
        GetPreferenceSetDoubleValue = 0
        Try
            If Not gobjGeoApp Is Nothing Then
                gobjGeoApp.PreferenceSet.GetValue(Name, vValue, CType(0, Intergraph.GeoMedia.PService.PreferenceSetConstants))
                ' CDbl of Nothing is 0. A non-numeric value shows the message and returns 0.
                GetPreferenceSetDoubleValue = CDbl(vValue)
            End If
        Catch ex As Exception
            MsgBox(ex.Message + Chr(10) + ex.StackTrace, vbOKOnly, ex.Source)
        End Try
    End Function

End Module
