' Highlights features on a GeoMedia map view through a geometry edit service, either by leaving
' them drawn ("marking") or by drawing, hiding and redrawing them briefly ("blinking"). Colour,
' width, shape and translucency settings live in private fields, and the Fill*Style routines copy
' them into three style objects: area, line and point. The marking methods then attach geometries
' to the edit service using those styles. Recordsets are first passed through TransformRS with the
' edit service's map view, so SetMapView should come before any recordset-based call. The two loop
' methods check a cancel flag and call DoEvents so they can be stopped partway.
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PView
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.MapviewLib


<System.CLSCompliant(False)> Public Class clsMarkObjects
    '.NET
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    'HANDLE STYLES
    Private objStyleService As PView.StyleService
    'Area
    Private miAreaStyleUnits As Integer
    ''' <summary>
    ''' Area settings. FillAreaStyle copies only the area-level values into the area style; the
    ''' outline is filled from the line fields further down, not from the boundary fields.
    ''' </summary>
    Private mlAreaBackColor As Integer
    Private mbAreaBoundaryOn As Boolean
    Private miAreaFillMode As Short
    Private miAreaFillType As Short
    Private mlAreaForeColor As Integer
    Private mdAreaHatchSpacing As Double
    Private mdHatchWidth As Double
    Private mlBoundaryBackColor As Integer
    Private miBoundaryBackStyle As Integer
    Private mdBoundaryBackWidth As Double
    Private mlBoundaryColor As Integer
    Private mlBoundaryForeColor As Integer
    Private miBoundaryForeStyle As Integer
    Private mdBoundaryForeWidth As Double
    Private miBoundaryLineStyle As Integer
    Private miBoundaryMode As Integer
    Private miBoundaryStyleUnits As Integer
    Private mdBoundaryWidth As Double
    'Linje
    Private mbCancelMark As Boolean
    Private mlLinearBackColor As Integer
    Private miLinearBackStyle As Short
    Private mdLinearBackWidth As Double
    Private mlLinearColor As Integer
    Private mlLinearForeColor As Integer
    Private miLinearForeStyle As Short
    Private mdLinearForeWidth As Double
    Private miLinearLineStyle As Short
    Private miLinearMode As Short
    Private miLinearStyleUnits As Short
    Private miLineEndCap As Integer
    Private miLineStartCap As Integer
    ''' <summary>
    ''' Public, so it can be assigned directly, but that skips FillLinearStyle; the line style
    ''' object only picks up the new value on the next fill.
    ''' </summary>
    Public mdLinearWidth As Double
    ''' <summary>
    ''' Like mdLinearWidth, a direct assignment is not pushed to the style object until the next
    ''' FillLinearStyle or FillAllStyles.
    ''' </summary>
    Public mlLinearTranslucency As Integer
    'Punkt
    Private miColor As Integer
    Private mbOverrideDefaultColor As Boolean
    Private mbOverrideDefaultSize As Boolean
    Private miStyleUnits As Short
    ''' <summary>
    ''' Stored in its own units; FillPointStyle writes it to the style's Size property multiplied by
    ''' 100, so the default 2 becomes 200.
    ''' </summary>
    Private mdPointMarkSize As Double
    Private miHandleShape As Short
    Private miHandleMode As Short
    Private mlPointTranslucency As Integer
    ''' <summary>
    ''' Style objects created in the constructor and reused for every geometry appended. The Fill*
    ''' routines change them in place.
    ''' </summary>
    Private mobjLinearStyle As PView.StyleDefinition
    Private mobjAreaStyle As PView.AreaStyle
    Private mobjPointStyle As PView.StyleDefinition
    ''' <summary>
    ''' Holds all marked geometries. Its 1-based GeometryCount is what MarkId returns and what the
    ''' Remove methods index against.
    ''' </summary>
    Private mobjGeomEditService As PClient.GeometryEditService
    Private mobjGSS As PClient.GeometryStorageService
    Private mobjStatusBar As Object

    ''' <summary>
    ''' Resets every area, line and point field and then pushes them into the style objects. The
    ''' individual SetDefault* methods only change fields, so calling one alone has no visible
    ''' effect until some fill runs.
    ''' </summary>
    Public Sub SetDefaultMarkAll()
        SetDefaultMarkArea()
        SetDefaultMarkLines()
        SetDefaultMarkPoints()
        FillAllStyles()
    End Sub

    Public Sub SetDefaultMarkLines()
        mlLinearBackColor = &H8D
        miLinearBackStyle = 0
        mdLinearBackWidth = 5
        mlLinearColor = &H8D
        mlLinearForeColor = &H8D
        miLinearForeStyle = 0
        mdLinearForeWidth = 5
        miLinearLineStyle = 0
        miLinearMode = 0
        miLinearStyleUnits = 2
        mdLinearWidth = 5
        mlLinearTranslucency = 0
        miLineStartCap = 0
        miLineEndCap = 0
        mlLinearTranslucency = 0
    End Sub

    Public Sub SetDefaultMarkArea()
        miAreaStyleUnits = 2
        mlAreaBackColor = -2
        mbAreaBoundaryOn = True
        miAreaFillMode = 0
        miAreaFillType = 0
        mlAreaForeColor = &H25
        mdAreaHatchSpacing = 10
        mdHatchWidth = 1
        mlBoundaryBackColor = &H8D
        miBoundaryBackStyle = 0
        mdBoundaryBackWidth = 5
        mlBoundaryColor = &H8D
        mlBoundaryForeColor = &H8D
        miBoundaryForeStyle = 0
        mdBoundaryForeWidth = 5
        miBoundaryLineStyle = 0
        miBoundaryMode = 0
        miBoundaryStyleUnits = 2
        mdBoundaryWidth = 5
    End Sub

    Public Sub SetDefaultMarkPoints()
        mdPointMarkSize = 2
        miColor = &H8D
        mbOverrideDefaultColor = True
        mbOverrideDefaultSize = True
        miStyleUnits = 3
        miHandleMode = 0
        ' Converted from a string, so this becomes the Short value 6.
        miHandleShape = CShort("6")
        mlPointTranslucency = 0
    End Sub

    ''' <summary>
    ''' Builds a filter of the form KeyField = ID, for example "ID = 42", marks the current record
    ''' of the result, and returns the total number of geometries now held by the edit service, not
    ''' just those added here. With 3 already marked and one match, it returns 4.
    ''' </summary>
    Public Function MarkId(ByVal Conn As Connection, _
                           ByVal strFeature As String, _
                           ByVal ID As Integer, _
                           Optional ByVal KeyField As String = "ID") As Integer
        Dim OP As OriginatingPipe = Nothing
        ' The pipe object is created through the connection and returned in OP, which is why OP
        ' starts out as Nothing.
        Conn.CreateOriginatingPipe(OP)
        Dim objRS As GRecordset
        With OP
            .Table = strFeature
            .Filter = KeyField & " = " & ID
            objRS = .OutputRecordset
        End With
        ' Only the record the recordset is positioned on is marked. If the filter matches several
        ' rows, the others are ignored.
        RS_MarkCurrent(objRS)
        NOReleaseComObject(objRS)
        NOReleaseComObject(OP)
        Return mobjGeomEditService.GeometryCount
    End Function


    Public Sub RS_BlinkCurrent(ByRef objRS As GRecordset)
        Dim objStorage As Object
        Dim objGeom As Object

        ' Until the switch below, errors show a message and then jump to CleanUp. After
        ' it, errors while reading or blinking the geometry go straight to CleanUp without a message.
        On Error GoTo ErrorHandler

        Dim objLib As New clsRSUtil()
        objGeom = Nothing

        ' Styles are filled once here, and BlinkGeometry is then told not to refill them.
        FillAllStyles()

        Dim strGeomField As String = objLib.GetGeometryFieldName(objRS)
        ' The recordset is run through TransformRS with the edit service's map view and the
        ' geometry field name. The geometry is read from the resulting objERS rather than from the
        ' caller's recordset.
        Dim objERS As GRecordset = TransformRS(mobjGeomEditService.MapView, objRS, strGeomField)

        With objERS
            ' An empty recordset skips straight to cleanup without blinking anything.
            If .EOF And .BOF Then GoTo CleanUp

            On Error GoTo CleanUp

            objStorage = .GFields(strGeomField).Value
            ' The stored field value is converted into a geometry object here, whereas
            ' RS_MarkCurrent uses GetGeometry for the same step.
            mobjGSS.StorageToGeometry(objStorage, objGeom)

            BlinkGeometry(objGeom, False)
        End With

CleanUp:

        NOFinalReleaseComObject(objERS)
        NOFinalReleaseComObject(objGeom)
        objGeom = Nothing

        objLib = Nothing
        objERS = Nothing

        Exit Sub

ErrorHandler:
        ' Reached only for errors raised before the switch to GoTo CleanUp, that is, while filling
        ' styles, finding the geometry field or transforming the recordset.
        MsgBox(Err.Description, , "NISCableAttributes.clsMarkObjects.RS_BlinkCurrent")
        GoTo CleanUp
    End Sub

    'Marker geometrien fra Gjeldende post i RS
    Public Sub RS_MarkCurrent(ByRef objRS As GRecordset)

        ' Marks the current record with styles refilled (MarkGeometry's default). Errors while
        ' reading or marking that one geometry are caught silently; errors earlier in the setup
        ' show a message.
        Dim objLib As New clsRSUtil
        Dim objERS As GRecordset = Nothing

        Dim objGeom As Object = Nothing

        Try
            Dim strGeomField As String = objLib.GetGeometryFieldName(objRS)
            objERS = TransformRS(mobjGeomEditService.MapView, objRS, strGeomField)

            With objERS
                ' Exit Sub inside the Try still runs the Finally block, so the cleanup below
                ' happens on empty recordsets too.
                If .EOF And .BOF Then Exit Sub

                Try

                    mobjGSS.GetGeometry(GetFieldFromRS(objERS, strGeomField), objGeom)
                    MarkGeometry(objGeom)

                Catch ex As Exception
                End Try
            End With

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, ex.Source)
        Finally
            NOFinalReleaseComObject(objGeom)
            objGeom = Nothing
            objLib = Nothing
            ' TransformRS may hand back the caller's own recordset. In that case it is left
            ' unreleased, so the caller can keep using it.
            If Not objERS Is objRS Then NOFinalReleaseComObject(objERS)
            objERS = Nothing
        End Try

    End Sub

    Public Sub UnmarkAll()
        ' The guard makes this a no-op before the edit service exists or when nothing is marked.
        If (Not mobjGeomEditService Is Nothing) AndAlso (mobjGeomEditService.GeometryCount > 0) Then
            mobjGeomEditService.RemoveAllGeometries()
        End If
    End Sub

    'Fjerner geometrien med sistemerkingsindex
    Public Sub RemoveLastGeometry()
        ' Indexes are 1-based, so the count itself is the index of the most recently appended
        ' geometry. With 5 marked, index 5 is removed.
        If mobjGeomEditService.GeometryCount > 0 Then
            mobjGeomEditService.RemoveGeometry(mobjGeomEditService.GeometryCount)
        End If
    End Sub

    'Fjerner geometrien med oppgitt index
    Public Sub RemoveGeometry(ByVal index As Integer)
        Try

            ' Accepts 1 through GeometryCount. Zero, negative or too-large indexes show a message
            ' instead of calling the service.
            If ((index > 0) And (mobjGeomEditService.GeometryCount >= index)) Then
                mobjGeomEditService.RemoveGeometry(index)
            Else
                'Feilmelding. Ulovlig index i clsMarkObjects.RemoveGeometry
                MsgBox("Ulovlig index i clsMarkObjects.removeGeometry " & index, MsgBoxStyle.Exclamation)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, ex.Source)
        End Try
    End Sub

    Public Sub SetMapView(ByVal objMapView As GMMapView)
        ' The edit service is given the view's Dispatch object. A Nothing view leaves the previous
        ' view in place.
        If Not objMapView Is Nothing Then mobjGeomEditService.MapView = objMapView.Dispatch
    End Sub

    ''' <summary>
    ''' Called before marking so the style objects match the current field values. The constructor
    ''' depends on this through SetDefaultMarkAll.
    ''' </summary>
    Private Sub FillAllStyles()
        FillAreaStyle()
        FillLinearStyle()
        FillTextStyle()
        FillPointStyle()
    End Sub

    Private Sub FillAreaStyle()
        Dim objLinearStyle As LinearStyle
        mobjAreaStyle.StyleUnits = miAreaStyleUnits
        mobjAreaStyle.BackColor = mlAreaBackColor
        mobjAreaStyle.BoundaryOn = mbAreaBoundaryOn
        mobjAreaStyle.FillMode = miAreaFillMode
        mobjAreaStyle.FillType = miAreaFillType
        mobjAreaStyle.ForeColor = mlAreaForeColor
        mobjAreaStyle.HatchSpacing = mdAreaHatchSpacing
        mobjAreaStyle.HatchWidth = mdHatchWidth
        ' The outline of marked areas is filled from the line fields, so LineColor, LineWidth and
        ' LineStyle also change area outlines, but only when FillAreaStyle next runs.
        objLinearStyle = mobjAreaStyle.Boundary
        objLinearStyle.BackColor = mlLinearBackColor
        objLinearStyle.BackStyle = miLinearBackStyle
        objLinearStyle.BackWidth = mdLinearBackWidth
        objLinearStyle.Color = mlLinearColor
        objLinearStyle.ForeColor = mlLinearForeColor
        objLinearStyle.ForeStyle = miLinearForeStyle
        objLinearStyle.ForeWidth = mdLinearForeWidth
        objLinearStyle.LineStyle = miLinearLineStyle
        objLinearStyle.Mode = miLinearMode
        objLinearStyle.StyleUnits = miLinearStyleUnits
        objLinearStyle.Width = mdLinearWidth
    End Sub

    Private Sub FillLinearStyle()
        With mobjLinearStyle
            ' Style properties are set by name on the StyleDefinition. The single colour written
            ' is the fore colour, which LineColor keeps equal to the line and back colours.
            .StyleProperties.Item("UnitType").Value = miLinearStyleUnits
            .StyleProperties.Item("Width").Value = mdLinearWidth
            .StyleProperties.Item("Color").Value = mlLinearForeColor
            .StyleProperties.Item("SequenceType").Value = miLinearLineStyle
            .StyleProperties.Item("Translucency").Value = mlLinearTranslucency
            .StyleProperties.Item("StartCap").Value = miLineStartCap
            .StyleProperties.Item("EndCap").Value = miLineEndCap
        End With
    End Sub

    Private Sub FillPointStyle()
        On Error GoTo ErrorHandler

        With mobjPointStyle
            .StyleProperties.Item("UnitType").Value = miStyleUnits
            ' Size is scaled by 100 from mdPointMarkSize; for example, PointSize 2.5 writes 250.
            .StyleProperties.Item("Size").Value = mdPointMarkSize * 100
            .StyleProperties.Item("OverrideColor").Value = miColor
            .StyleProperties.Item("Translucency").Value = mlPointTranslucency
            .StyleProperties.Item("Source").Value = miHandleShape
        End With

        Exit Sub

ErrorHandler:
        ' Any failure setting a point property shows a message and leaves the rest of the point
        ' style as it was. Properties after the failing one are not written.
        MsgBox(Err.Description, , "NISConnAttributes.clsMarkObjects.FillPointStyle")
    End Sub

    Private Sub FillTextStyle()

    End Sub

    ''' <summary>
    ''' The style and service objects are created by ProgID before SetDefaultMarkAll, because its
    ''' final FillAllStyles writes into them. Reversing the order would fail on Nothing objects.
    ''' </summary>
    Sub New()
        mobjAreaStyle = DirectCast( _
                            NOCreateObject("Geomedia.AreaStyle"), _
                            PView.AreaStyle)

        mobjLinearStyle = DirectCast( _
                            NOCreateObject("Geomedia.LinearStyle"), _
                            PView.StyleDefinition)

        mobjPointStyle = DirectCast( _
                            NOCreateObject("GeoMedia.HandleStyle"), _
                            PView.StyleDefinition)

        mobjGeomEditService = DirectCast( _
                                NOCreateObject("GeoMedia.GeometryEditService"), _
                                PClient.GeometryEditService)

        mobjGSS = DirectCast( _
                      NOCreateObject("GeoMedia.GeometryStorageService"), _
                            PClient.GeometryStorageService)

        mbCancelMark = False

        SetDefaultMarkAll()
    End Sub

    Public Sub SetCancelMark(ByVal bCancel As Boolean)
        mbCancelMark = bCancel
    End Sub

    ''' <summary>
    ''' Picks the style by geometry type and appends the geometry to the edit service. It returns
    ''' True if appended and False with a message for text points, unknown types or errors. Pass
    ''' FillStyles False when the caller has already filled the styles, as the loop methods do.
    ''' </summary>
    Public Function MarkGeometry(ByVal objGeom As Object, Optional ByVal FillStyles As Boolean = True) As Boolean
        Try
            If FillStyles = True Then FillAllStyles()
            ' Set before the type test, so every branch that appends keeps True as the result.
            MarkGeometry = True

            ' The ElseIf chain is tested top to bottom and the first matching type wins, so moving
            ' a branch can change which style a geometry gets.
            If TypeOf objGeom Is PBasic.ArcGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.Point Then
                ' A bare Point is not appended directly. Its X, Y and Z are copied into a new
                ' PointGeometry, which is appended with the point style.
                Dim objGPoint As PBasic.PointGeometry
                objGPoint = NOCreateObject("GeoMedia.PointGeometry")
                objGPoint.Origin.X = CType(objGeom, PBasic.Point).X
                objGPoint.Origin.Y = CType(objGeom, PBasic.Point).Y
                objGPoint.Origin.Z = CType(objGeom, PBasic.Point).Z
                objGeom = objGPoint
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                ' Only this method's reference to the wrapper is released after it has been
                ' appended.
                NOReleaseComObject(objGPoint)
            ElseIf TypeOf objGeom Is PBasic.BoundaryGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.CompositePolygonGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.CompositePolylineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.GeometryCollection Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.LineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.OrientedPointGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
            ElseIf TypeOf objGeom Is PBasic.PointGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
            ElseIf TypeOf objGeom Is PBasic.PolygonGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.PolylineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.RectangleGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.TextPointGeometry Then
                ' Text points are refused with a message rather than appended.
                MsgBox("TextPointGeometry kan ikke merkes", MsgBoxStyle.Exclamation, "clsMarkObjects.MarkGeometry")
                Return False
            Else
                MsgBox("Objekttypen kan ikke merkes " & TypeName(objGeom), MsgBoxStyle.Exclamation, "clsMarkObjects.MarkGeometry")
                Return False
            End If
        Catch ex As Exception
            MsgBox("Feil ved merking av geometri" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Merking av geometri")
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Shows a geometry, hides it, and shows it again, pausing lTimeOut milliseconds between steps,
    ''' and leaves it appended at the end. Lines and areas take two pauses (400 ms); points and
    ''' oriented points take four (800 ms). The calling thread is blocked throughout.
    ''' </summary>
    Public Function BlinkGeometry(ByVal objGeom As Object, Optional ByVal FillStyles As Boolean = True) As Boolean
        Dim lTimeOut As Integer
        lTimeOut = 200

        BlinkGeometry = True

        Try
            If FillStyles = True Then FillAllStyles()

            If TypeOf objGeom Is PBasic.ArcGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                ' Removal here passes the geometry object itself rather than an index.
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.Point Then
                Dim objGPoint As PBasic.PointGeometry
                objGPoint = NOCreateObject("GeoMedia.PointGeometry")

                objGPoint.Origin.X = CType(objGeom, PBasic.Point).X
                objGPoint.Origin.Y = CType(objGeom, PBasic.Point).Y
                objGPoint.Origin.Z = CType(objGeom, PBasic.Point).Z

                ' From here on objGeom refers to the new PointGeometry wrapper, so the removes
                ' below act on that same object.
                objGeom = objGPoint

                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                ' Points go through two hide-and-show cycles instead of one, ending with the point
                ' appended.
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)

                ' Releases this method's reference to the wrapper while the edit service still
                ' holds the appended geometry.
                NOReleaseComObject(objGPoint)

            ElseIf TypeOf objGeom Is PBasic.BoundaryGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.CompositePolygonGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.CompositePolylineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.GeometryCollection Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.LineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PBasic.OrientedPointGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
            ElseIf TypeOf objGeom Is PBasic.PointGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjPointStyle)
            ElseIf TypeOf objGeom Is PBasic.PolygonGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.PolylineGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjLinearStyle)
            ElseIf TypeOf objGeom Is PRaster.RasterGeometry Then
                ' Raster geometries are rejected here. MarkGeometry has no raster branch and
                ' reports them through its generic message.
                MsgBox("Raster kan ikke merkes")
                Return False
            ElseIf TypeOf objGeom Is PBasic.RectangleGeometry Then
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
                Sleep(lTimeOut)
                mobjGeomEditService.RemoveGeometry(objGeom)
                Sleep(lTimeOut)
                mobjGeomEditService.AppendGeometry(objGeom, mobjAreaStyle)
            ElseIf TypeOf objGeom Is PBasic.TextPointGeometry Then
                MsgBox("TextPointGeometry kan ikke merkes")
                Return False
            Else
                MsgBox("Objekttypen kan ikke merkes")
                Return False
            End If
        Catch ex As Exception
            MsgBox("Feil ved blinking av geometri" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Blinking av geometri")
            Return False
        Finally
        End Try
    End Function

#Region "Marker"

    ''' <summary>
    ''' Marks every record and returns the number marked. It returns -1 when no geometry field is
    ''' found, the recordset is empty or the user cancels, and 0 after an exception. It does not
    ''' refill styles, so the style objects keep whatever was last filled.
    ''' </summary>
    Public Function MarkAll(ByVal objGRS As Object) As Integer

        Dim lResult As Integer
        Dim NoOfObj As Integer
        Dim lCountDown As Integer

        lCountDown = 0
        ' Taken before the loop and used only as the "of N" total in the status text.
        NoOfObj = objGRS.RecordCount
        MarkAll = -1

        Dim objLib As New clsRSUtil
        Dim sGeomFieldName As String = objLib.GetGeometryFieldName(objGRS)
        ' Returns -1 before any COM object is created, so there is nothing to release.
        If sGeomFieldName = "" Then Exit Function

        Dim objGeom As Object = Nothing

        ' A separate storage service is created for this call and released in Finally, rather than
        ' reusing mobjGSS.
        Dim gss = DirectCast( _
                    NOCreateObject("GeoMedia.GeometryStorageService"), _
                          PClient.GeometryStorageService)
        Dim objTRS As GRecordset = TransformRS(mobjGeomEditService.MapView, objGRS, sGeomFieldName)

        Try
            With objTRS
                ' Exit Function inside the Try still runs Finally, and the return value stays -1.
                If (.EOF And .BOF) Then Exit Function

                While Not .EOF
                    If mbCancelMark = False Then
                        ' Unlike MarkId, the result of MarkGeometry is not checked, so a refused
                        ' geometry is still counted.
                        gss.GetGeometry(.GFields(sGeomFieldName), objGeom)
                        MarkGeometry(objGeom, False)
                        lCountDown = lCountDown + 1
                        StatMess(lCountDown & " av " & NoOfObj & " er merket.")
                        .MoveNext()
                    Else
                        ' On cancel the user chooses whether to remove every marked geometry,
                        ' including ones marked before this call, or to keep them. The result is
                        ' -1 either way.
                        MarkAll = -1
                        Dim Retur As Integer = MsgBox("Vil du fjerne allerede foretatte markeringer?", _
                                                      MsgBoxStyle.YesNo, _
                                                      "Merking avbrutt.")
                        If Retur = MsgBoxResult.Yes Then
                            StatMess("Merking avbrutt. Merking fjernes...")
                            UnmarkAll()
                            StatMess("Merking avbrutt. Allerede foretatte markeringer fjernet.")

                            Exit Function
                        Else
                            StatMess("Merking avbrutt.")
                            Exit Function
                        End If
                    End If
                    ' Lets pending window messages run between records, which is how a handler can
                    ' set the cancel flag while this loop is running.
                    System.Windows.Forms.Application.DoEvents()
                End While
                MarkAll = lCountDown
            End With
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, ex.Source)
            MarkAll = 0
        Finally
            NOFinalReleaseComObject(gss)
            NOFinalReleaseComObject(objTRS)
            objGeom = Nothing
            objLib = Nothing
            objTRS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like MarkAll, but the count continues from lCountDown and the status shows lNrOfObj as the
    ''' total, so several recordsets can report one running tally. For example, lCountDown 10, five
    ''' records and lNrOfObj 30 show "11 av 30" through "15 av 30" and return 15.
    ''' </summary>
    Public Function RS_MarkAll_CountDown(ByVal objRS As GRecordset, _
                                 ByVal lCountDown As Integer, _
                                 ByVal lNrOfObj As Integer) As Integer

        Dim NoOfObj As Integer
        NoOfObj = lNrOfObj

        Dim lCount As Integer

        lCount = lCountDown

        Dim objLib As New clsRSUtil
        Dim objGeom As Object = Nothing

        Dim objERS As GRecordset = Nothing

        Dim GSS As PClient.GeometryStorageService = Nothing

        Try
            GSS = DirectCast( _
                      NOCreateObject("GeoMedia.GeometryStorageService"), _
                            PClient.GeometryStorageService)

            ' Styles are filled once up front, and each MarkGeometry call below skips refilling.
            FillAllStyles()

            Dim strGeomField As String = objLib.GetGeometryFieldName(objRS)
            objERS = TransformRS(mobjGeomEditService.MapView, objRS, strGeomField)

            With objERS

                ' An empty recordset skips the loop and returns lCountDown unchanged.
                If Not (.EOF And .BOF) Then

                    While Not .EOF
                        If mbCancelMark = False Then
                            GSS.GetGeometry(.GFields(strGeomField), objGeom)

                            MarkGeometry(objGeom, False)

                            lCount = lCount + 1
                            StatMess(lCount & " av " & NoOfObj & " er merket.")
                            .MoveNext()
                        Else

                            Dim intAnswer As Integer

                            ' Set before asking, so both answers return -1. UnmarkAll removes
                            ' everything the edit service holds, not just geometries from this
                            ' recordset.
                            RS_MarkAll_CountDown = -1

                            intAnswer = MsgBox("Vil du fjerne allerede foretatte markeringer?", MsgBoxStyle.YesNo, "Merking avbrutt.")
                            If intAnswer = MsgBoxResult.Yes Then
                                StatMess("Merking avbrutt. Merking fjernes...")
                                UnmarkAll()
                                StatMess("Merking avbrutt. Allerede foretatte markeringer fjernet.")
                                Exit Function
                            Else
                                StatMess("Merking avbrutt.")
                                Exit Function
                            End If
                        End If
                        System.Windows.Forms.Application.DoEvents()
                    End While

                End If

                RS_MarkAll_CountDown = lCount
            End With
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly, ex.Source)

            ' An exception returns 0 and discards the running count.
            RS_MarkAll_CountDown = 0

        Finally
            NOFinalReleaseComObject(GSS)
            NOFinalReleaseComObject(objERS)

            objGeom = Nothing
            objLib = Nothing
            objERS = Nothing
        End Try
    End Function

#End Region

#Region "Styles"

    Private Sub StatMess(ByVal strMess As String, Optional ByVal iFrame As Integer = 1)
        ' Shows the message in status-bar frame iFrame, which defaults to 1.
        gobjGeoApp.SetStatusBar(strMess, iFrame)
    End Sub

    ''' <summary>
    ''' Builds a new, independent line style definition each call. It does not touch the class's
    ''' style objects or fields, and returns Nothing if any step fails.
    ''' </summary>
    Public Function MakeLinearStyleDefinition(Optional ByVal lColor As Int64 = 35) As PView.StyleDefinition
        'create a StyleDefinition object
        On Error GoTo ErrorHandler

        Dim objStyleDef As PView.StyleDefinition = Nothing
        ' A new style service is created locally for each call; the objStyleService field is not
        ' used here.
        Dim objStyleService As PView.StyleService = New PView.StyleServiceClass()
        MakeLinearStyleDefinition = Nothing

        'call GetStyle method on StyleService object
        'pass in name of a registered style type
        objStyleService.GetStyle("Simple Line Style", objStyleDef)

        'set some properties
        objStyleDef.Name = "LinjeStil"
        With objStyleDef.StyleProperties
            .Item("Width").Value = 50.0
            .Item("Color").Value = lColor
        End With

        'return StyleDefinition
        MakeLinearStyleDefinition = objStyleDef

CleanUp:
        ' Clears only the local reference. The return value was already assigned, so the caller
        ' still receives the definition.
        objStyleDef = Nothing
        Exit Function

ErrorHandler:
        MsgBox(Err.Description, , "modStyles.MakeLinearStyleDefinition")
        ' Resume CleanUp ends error handling and returns whatever the function value holds, which
        ' is Nothing if the failure came before the final assignment.
        Resume CleanUp
    End Function

#End Region

#Region "Egenskaper for punktdef.+symb."

    'godtar bare en av varianten av hver
    Public Property LineStyle() As Short
        Get
            Return miLinearLineStyle
        End Get
        Set(ByVal value As Short)
            ' One value is copied into the line, back and fore styles so they stay identical, and
            ' then the line style is refilled. Area outlines change only on the next
            ' FillAreaStyle.
            miLinearLineStyle = value
            miLinearBackStyle = value
            miLinearForeStyle = value
            FillLinearStyle()
        End Set
    End Property

    Public Property LineColor() As Integer
        Get
            Return mlLinearColor
        End Get
        Set(ByVal value As Integer)
            ' FillLinearStyle writes the fore colour, so keeping all three colour fields equal is
            ' what makes this setter visible.
            mlLinearColor = value
            mlLinearBackColor = value
            mlLinearForeColor = value
            FillLinearStyle()
        End Set
    End Property

    Public Property LineTranslucency() As Integer
        Get
            Return mlLinearTranslucency
        End Get
        Set(ByVal value As Integer)
            mlLinearTranslucency = value
            FillLinearStyle()
        End Set
    End Property

    Public Property LineWidth() As Double
        Get
            Return mdLinearWidth
        End Get
        Set(ByVal value As Double)
            ' The three width fields are kept equal. Only the main width reaches the line style
            ' object.
            mdLinearWidth = value
            mdLinearForeWidth = value
            mdLinearBackWidth = value
            FillLinearStyle()
        End Set
    End Property

    Public Property LineEndCap() As Integer
        Get
            Return miLineEndCap
        End Get
        Set(ByVal value As Integer)
            miLineEndCap = value
            FillLinearStyle()
        End Set
    End Property

    Public Property LineStartCap() As Integer
        Get
            Return miLineStartCap
        End Get
        Set(ByVal value As Integer)
            miLineStartCap = value
            FillLinearStyle()
        End Set
    End Property

    Public Property PointColor() As Integer
        Get
            Return miColor
        End Get
        Set(ByVal value As Integer)
            ' Refills only the point style, where this value is written as the override colour.
            miColor = value
            FillPointStyle()
        End Set
    End Property

    Public Property PointSize() As Double
        Get
            Return mdPointMarkSize
        End Get
        Set(ByVal value As Double)
            ' The stored value is unscaled; FillPointStyle multiplies it by 100 when writing Size.
            mdPointMarkSize = value
            FillPointStyle()
        End Set
    End Property

    Public Property PointShape() As Short
        Get
            Return miHandleShape
        End Get
        Set(ByVal value As Short)
            miHandleShape = value
            FillPointStyle()
        End Set
    End Property

    Public Property PointTranslucency() As Integer
        Get
            Return mlPointTranslucency
        End Get
        Set(ByVal value As Integer)
            mlPointTranslucency = value
            FillPointStyle()
        End Set
    End Property

    Public Property FillBackColor() As Integer
        Get
            Return mlAreaBackColor
        End Get
        Set(ByVal value As Integer)
            ' Refills only the area style. Line and point styles are untouched, and geometries
            ' already marked keep their look unless they are marked again.
            mlAreaBackColor = value
            FillAreaStyle()
        End Set
    End Property

    Public Property FillForeColor() As Integer
        Get
            Return mlAreaForeColor
        End Get
        Set(ByVal value As Integer)
            mlAreaForeColor = value
            FillAreaStyle()
        End Set
    End Property

#End Region

End Class
