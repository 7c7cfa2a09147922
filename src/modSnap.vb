' Computes snap results for map input. GetVectorSnapTypes and GetPixelToleranceSnap read snap
' preferences through gobjGeoApp, and fall back to all snap types or to 0 when it is Nothing.
' GetWorldToleranceSnap turns the pixel value into world units on the active map view.
' SnapToLocatedObject locates features near a point and keeps the closest snap, while
' SnapPointToGeometry snaps to one given geometry. Apart from GetVectorSnapTypes, the routines
' show errors in a message box instead of raising them.
Imports System.Math
Imports Microsoft.VisualBasic
Imports System
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PView
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PCSS
Imports Intergraph.GeoMedia.MapviewLib
Imports Intergraph.GeoMedia.GMService
Module modSnap

    ''' <summary>
    ''' Returns the snap-type mask that SnapToLocatedObject accepts as vectorSnapTypes. It is the
    ''' all-snaps constant when there is no application object, otherwise the VectorSnapTypes
    ''' preference converted with CInt. There is no error handler here, so a failing preference read
    ''' propagates to the caller.
    ''' </summary>
    Public Function GetVectorSnapTypes() As Integer
        Dim ret As Object = Nothing

        If gobjGeoApp Is Nothing Then
            'Snap til alle fele
            ret = EnableSnapTypeConstants.gmssAllSnaps
        Else
            Dim preferenceSet As Intergraph.GeoMedia.GMService.PreferenceSet
            preferenceSet = gobjGeoApp.PreferenceSet
            preferenceSet.GetValue("VectorSnapTypes", ret, 0)
            NOReleaseComObject(preferenceSet)
            preferenceSet = Nothing
        End If

        GetVectorSnapTypes = CInt(ret)
    End Function

    ''' <summary>
    ''' Converts the pixel snap tolerance into a world distance on the active map view by mapping
    ''' two window points that many pixels apart horizontally. Returns 0 when there is no
    ''' application object or when any step throws.
    ''' </summary>
    Public Function GetWorldToleranceSnap() As Double
        Dim retValue As Double
        Dim vPixel As Object = Nothing
        Dim WorldX1 As Double
        Dim WorldY As Double
        Dim WorldX2 As Double
        Dim WorldZ As Double
        retValue = 0
        If Not (gobjGeoApp Is Nothing) Then
            Try
                ' Example: with a tolerance of 5 pixels, if window (0,0) maps to X 1000.0 and
                ' window (5,0) maps to X 1002.5, the result is 2.5 world units; a 0-pixel
                ' tolerance gives 0.
                Dim tol As Integer = GetPixelToleranceSnap()
                Dim curMapWindow As Intergraph.GeoMedia.GeoMedia.MapWindow = gobjGeoApp.ActiveWindow
                Dim curMapView As GMMapView = curMapWindow.MapView
                ' Only the X results are used. WorldY and WorldZ are scratch outputs, and the
                ' tolerance assumes the same scale along X and Y.
                curMapView.WindowToWorld(0, 0, WorldX1, WorldY, WorldZ)
                curMapView.WindowToWorld(tol, 0, WorldX2, WorldY, WorldZ)
                NOReleaseComObject(curMapView)
                curMapView = Nothing
                NOReleaseComObject(curMapWindow)
                curMapWindow = Nothing
                'Return absolute value of the x distances
                retValue = Math.Abs(WorldX2 - WorldX1)
            Catch ex As Exception
                MsgBox(ex.Message + vbLf + ex.StackTrace, vbOKOnly, "modSnap.GetWorldToleranceSnap")
            End Try
        End If
        GetWorldToleranceSnap = retValue
    End Function

    ''' <summary>
    ''' Reads the SmartLocatePixelTolerance preference as an Integer, or returns 0 when there is no
    ''' application object or when the read or conversion throws.
    ''' </summary>
    Public Function GetPixelToleranceSnap() As Integer
        Dim retValue As Integer = 0
        Dim vPixel As Object = Nothing
        If Not (gobjGeoApp Is Nothing) Then
            Try
                Dim preferenceSet As Intergraph.GeoMedia.GMService.PreferenceSet
                preferenceSet = gobjGeoApp.PreferenceSet
                preferenceSet.GetValue("SmartLocatePixelTolerance", vPixel, 0)
                NOReleaseComObject(preferenceSet)
                preferenceSet = Nothing
                retValue = CInt(vPixel)
            Catch ex As Exception
                MsgBox(ex.Message + vbLf + ex.StackTrace, vbOKOnly, "modSnap.GetPixelToleranceSnap")
            End Try
        End If
        GetPixelToleranceSnap = retValue
    End Function


    ''' <summary>
    ''' Locates features within pixelLocateDistance pixels of InputPoint in MapView and snaps to the
    ''' closest candidate. retSnapPnt is replaced by a new point holding the input coordinates, so a
    ''' False result without an error still hands back the click position; retSnapType is only
    ''' written when a snap is accepted.
    ''' </summary>
    Public Function SnapToLocatedObject(MapView As GMMapView, _
        InputPoint As point, pixelLocateDistance As Integer, _
        ByRef retSnapPnt As point, ByRef retSnapType As Integer, _
        Optional vectorSnapTypes As Integer = EnableSnapTypeConstants.gmssAllSnaps) As Boolean

        Dim GMLocatedObject As Object = Nothing
        Dim GMLocatedObjectsCollection As LocatedObjectsCollection
        Dim curRSKeys As Object = Nothing
        Dim curSnapToGeom As Object = Nothing
        Dim curSnapToPnt As point = Nothing
        Dim GMPointGeometry As PointGeometry
        Dim minSnapDist As Double
        Dim snapInfo1 As Integer
        Dim snapInfo2 As Integer
        Dim rowNum As Integer
        Dim SnapLoc As Integer
        Dim SnapTolerance As Double
        Dim snapTypeCode As Integer

        ' Any run-time error jumps to goto_Err, which shows the message and resumes at lbl_exit,
        ' so cleanup runs and the result stays False unless a snap was accepted before the error.
        On Error GoTo goto_Err
        'OBJETCS - CREAT
        GMLocatedObjectsCollection = NOCreateObject("GeoMedia.LocatedObjectsCollection")
        GMLocatedObjectsCollection.MaxNumOfObjects = -1
        Dim g_objSmartLocSrvc As SmartLocateService = NOCreateObject("GeoMedia.SmartLocateService")
        retSnapPnt = NOCreateObject("GeoMedia.Point")
        GMPointGeometry = NOCreateObject("GeoMedia.PointGeometry")

        'configure the SnapService
        Dim mobjSnapSvc As SnapService = NOCreateObject("GeoMedia.SnapService")

        ' Seeding the result with the input coordinates makes the unsnapped point the fallback
        ' when no located object yields a snap.
        retSnapPnt.X = InputPoint.X
        retSnapPnt.Y = InputPoint.Y
        retSnapPnt.Z = InputPoint.Z

        GMPointGeometry.Origin.X = InputPoint.X
        GMPointGeometry.Origin.Y = InputPoint.Y
        GMPointGeometry.Origin.Z = InputPoint.Z

        Dim bSnapToLoc As Boolean
        Dim retSnapDist As Double
        bSnapToLoc = False
        snapInfo1 = 0
        snapInfo2 = 0
        SnapLoc = 0
        SnapTolerance = 0.00001 'Dette er definert at man må ha snap, Null dist gir ikke snap, men en variabel til slik at man finner nærmeste


        minSnapDist = 1.0E+25
        GMLocatedObjectsCollection.Clear()
        g_objSmartLocSrvc.PixelTolerance = pixelLocateDistance
        g_objSmartLocSrvc.Locate(GMPointGeometry, MapView, GMLocatedObjectsCollection)
        Dim X1 As Double
        Dim Y1 As Double
        Dim Z1 As Double
        Dim X2 As Double
        MapView.WindowToWorld(0, 0, X1, Y1, Z1)
        ' This is the same pixel-to-world conversion as GetWorldToleranceSnap, but on the given
        ' view and pixel count. The X distance between window (0,0) and (pixelLocateDistance,0)
        ' becomes the snap service's tolerance, so the snap radius matches the locate radius along
        ' X.
        MapView.WindowToWorld(pixelLocateDistance, 0, X2, Y1, Z1)
        '"SnapTolerance defined as the shortest distance in world coordinates from the snap point to the mouse click.
        'This value should be set before using the Snap service"
        SnapTolerance = Math.Abs(X2 - X1)
        mobjSnapSvc.SnapTolerance = SnapTolerance
        mobjSnapSvc.SnapTypes = vectorSnapTypes

        ' Forces the first successful snap to be accepted whatever its distance; the flag is
        ' cleared as soon as a snap is taken.
        bSnapToLoc = True

        For rowNum = 1 To GMLocatedObjectsCollection.Count
            GMLocatedObject = GMLocatedObjectsCollection.Item(rowNum)
            ' Positions the feature's recordset on that feature's own row before the located
            ' object is handed to the snap service.
            GMLocatedObject.Recordset.Bookmark = GMLocatedObject.Bookmark

            ' A True return means the service produced a snap and filled the snap point, its type
            ' code and its distance from InputPoint.
            If mobjSnapSvc.SnapToLocatedObject(GMLocatedObject, InputPoint, curRSKeys, curSnapToGeom, curSnapToPnt, snapTypeCode, retSnapDist, snapInfo1, snapInfo2) Then
                ' Keeps the nearest snap: for distances 0.8, 0.3 and 0.5 from three features, the
                ' first is taken, the second replaces it and the third is ignored, leaving the
                ' point at distance 0.3.
                If (retSnapDist < minSnapDist Or bSnapToLoc) Then
                    SnapLoc = snapTypeCode
                    minSnapDist = retSnapDist
                    retSnapPnt.X = curSnapToPnt.X
                    retSnapPnt.Y = curSnapToPnt.Y
                    retSnapPnt.Z = curSnapToPnt.Z
                    retSnapType = snapTypeCode
                    bSnapToLoc = False
                    SnapToLocatedObject = True
                End If
            End If
            GMLocatedObject = Nothing
        Next

' Cleanup is reached both after the loop and through Resume from the error handler, so it runs
' whether or not every object was created.
lbl_exit:
        If GMLocatedObjectsCollection Is Nothing Then
        Else
            GMLocatedObjectsCollection.Clear()
        End If
        NOFinalReleaseComObject(GMLocatedObjectsCollection)
        GMLocatedObjectsCollection = Nothing
        NOFinalReleaseComObject(g_objSmartLocSrvc)
        g_objSmartLocSrvc = Nothing
        NOFinalReleaseComObject(GMPointGeometry)
        GMPointGeometry = Nothing
        NOFinalReleaseComObject(mobjSnapSvc)
        mobjSnapSvc = Nothing
        NOFinalReleaseComObject(GMLocatedObject)
        GMLocatedObject = Nothing
        NOFinalReleaseComObject(curRSKeys)
        curRSKeys = Nothing
        NOFinalReleaseComObject(curSnapToPnt)
        curSnapToPnt = Nothing
        NOFinalReleaseComObject(curSnapToGeom)
        curSnapToGeom = Nothing
        NOFinalReleaseComObject(GMLocatedObjectsCollection)
        If GMLocatedObject Is Nothing Then Else GMLocatedObject = Nothing
        Exit Function

goto_Err:
        MsgBox(Err.Description, vbOKOnly, "modSnap.SnapToLocatedObject")
        Resume lbl_exit

    End Function

    ''' <summary>
    ''' Snaps one point to a single geometry object with the given tolerance and writes the snapped
    ''' X and Y back. If the service returns no point or throws, snappedPointX and snappedPointY
    ''' keep the caller's values. Z is not set on the input point, and the snap type, distance and
    ''' extra outputs are discarded.
    ''' </summary>
    Public Sub SnapPointToGeometry(ByVal objSnapToGeo As Object, ByVal inPointX As Double, _
        ByVal inPointY As Double, ByRef snappedPointX As Double, _
        ByRef snappedPointY As Double, Optional ByVal snapTol As Double = 0.1)

        Dim pntInput As Point
        Dim lngSnapInfo2 As Long
        Dim lngSnapInfo1 As Long
        Dim dblSnappedDist As Double
        Dim curSnappedToRSKeys As Object
        Dim vSnapExtra As Object
        Dim vSnappedToPnt As Point
        Dim ObjSnapToSvc As SnapService = Nothing

        pntInput = Nothing
        curSnappedToRSKeys = Nothing
        vSnappedToPnt = Nothing
        vSnapExtra = Nothing
        Dim lngSnapType As Long
        Try
            'configure the SnapService
            ObjSnapToSvc = NOCreateObject("GeoMedia.SnapService")
            pntInput = NOCreateObject("GeoMedia.Point")
            pntInput.X = inPointX
            pntInput.Y = inPointY

            ' set the snapping tolerance AND execute the snapping
            ObjSnapToSvc.SnapTolerance = snapTol

            'new GeoMedia SnapService.SnapToGeometry
            ObjSnapToSvc.SnapToGeometry(objSnapToGeo, pntInput, curSnappedToRSKeys, vSnappedToPnt, lngSnapType, dblSnappedDist, lngSnapInfo1, lngSnapInfo2, vSnapExtra)
            'in old code a imsnap function had about 13 parameters (a generic snap function)
            'the new snap functions have been simplified with fewer parameters for each snap type.
            'SnapToGeometry is in fact a generic snap function.

            ' return the snapped point
            If Not (vSnappedToPnt Is Nothing) Then
                snappedPointX = vSnappedToPnt.X
                snappedPointY = vSnappedToPnt.Y
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, vbOKOnly, "SnapPointToGeometry")
        Finally
            NOReleaseComObject(curSnappedToRSKeys)
            curSnappedToRSKeys = Nothing
            NOReleaseComObject(vSnappedToPnt)
            vSnappedToPnt = Nothing
            NOReleaseComObject(pntInput)
            pntInput = Nothing
            NOReleaseComObject(ObjSnapToSvc)
            ObjSnapToSvc = Nothing
        End Try

    End Sub


End Module
