' Geometry helpers built on GeoMedia COM objects: they build closed rectangles and octagons,
' flatten geometries into point lists, test points against polygons with holes, find
' representation points, compute arc parameters and measure length and area.
' GeomFunctionalAttributes does most of the work: it wraps one geometry in an in-memory recordset,
' runs a functional-attribute expression through a pipe and returns the result geometries.
' GetRepresentationPoint and IsPointInPolygon call it, and IsPointInPolygon passes each result
' through GetPoints. When no map view is given, GeomFunctionalAttributes and GeometryMeasure take
' their coordinate system from the global gobjGeoApp. The three arc routines share one sign rule:
' a negative radius pairs with a normal vector whose K is +1. Most routines report failures in a
' message box and return Nothing, False or zero instead of raising.
Option Strict Off
Option Explicit On

Imports Intergraph.GeoMedia

Module modGeom

    ''' <summary>
    ''' Starting value for the minimum searches in GetCornersOrientation and GetBoundingRectangle;
    ''' its negation starts the maximum searches, so any real coordinate replaces it on the first
    ''' comparison.
    ''' </summary>
    Const MAXDOUBLE = 1.7E+308


    ''' <summary>
    ''' Builds a closed five-point ring from two opposite corners, in the order (X1,Y1), (X1,Y2),
    ''' (X2,Y2), (X2,Y1), (X1,Y1). For X1=0, Y1=0, X2=10, Y2=5 the ring is (0,0), (0,5), (10,5),
    ''' (10,0), (0,0), which runs clockwise with y up; swapping the corners reverses the direction.
    ''' The ByRef arguments are only read.
    ''' </summary>
    Function RectToPolygonGeom(ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double) As PBasic.PolygonGeometry
        Dim pPolygonGeom As PBasic.PolygonGeometry = Nothing	' local value
        Dim pPoint As PBasic.point = Nothing

        Try
            pPolygonGeom = CType(modUtilGM.NOCreateComObject("GeoMedia.PolygonGeometry"), PBasic.PolygonGeometry)
            pPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)

            ' Z is set once and keeps its value for all five vertices, so the ring is planar at Z
            ' = 0.
            pPoint.Z = 0
            pPoint.X = X1
            pPoint.Y = Y1
            pPolygonGeom.Points.Add(pPoint)
            pPoint.X = X1
            pPoint.Y = Y2
            pPolygonGeom.Points.Add(pPoint)
            pPoint.X = X2
            pPoint.Y = Y2
            pPolygonGeom.Points.Add(pPoint)
            pPoint.X = X2
            pPoint.Y = Y1
            pPolygonGeom.Points.Add(pPoint)
            ' The fifth vertex repeats the first so the ring is closed.
            pPoint.X = X1
            pPoint.Y = Y1
            pPolygonGeom.Points.Add(pPoint)

            ' The result is assigned only after all five vertices are added; if any step raises,
            ' the catch shows a message and the function returns Nothing.
            RectToPolygonGeom = pPolygonGeom

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.RectToPolygonGeomt")
        Finally
            modUtilGM.NOFinalReleaseComObject(pPoint)
            If Not pPoint Is Nothing Then
                pPoint = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs in two stages. The first stage asks the functional-attribute engine for the centre
    ''' point of the geometry's areal parts. If that gives nothing, the second stage pushes the
    ''' geometry through a CenterPointPipe. In both stages the X, Y and Z of the result's Origin are
    ''' copied into a new Point.
    ''' </summary>
    Function GetRepresentationPoint(objGeom As Object, objMapView As Object, Optional bIgnoreZ As Boolean = True) As PBasic.point
        ' Finds a representaion point for the geometry
        ' Uses the first area component if it is an areal geometry
        ' Uses a center point pipe otherwise
        Dim colFunctionalAttributes As Collection
        Dim pRepPoint As PBasic.point = Nothing
        Dim objRepresentationPoint As Object = Nothing

        Try
            pRepPoint = Nothing
            ' The map view is passed so that GeomFunctionalAttributes uses its coordinate system
            ' rather than the global application's. The call returns Nothing when the expression
            ' gives no rows, when no coordinate-system source exists, or on error; it may also
            ' show its own message first.
            colFunctionalAttributes = GeomFunctionalAttributes(objGeom, "CENTERPOINT(COMPRESS(FILTERAREAL(Input.Geometry)))", objMapView)
            If Not colFunctionalAttributes Is Nothing Then
                ' Only the first result geometry is used. VB Collection indexes start at 1.
                objRepresentationPoint = colFunctionalAttributes(1)
                pRepPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
                pRepPoint.X = objRepresentationPoint.Origin.X
                pRepPoint.Y = objRepresentationPoint.Origin.Y
                pRepPoint.Z = objRepresentationPoint.Origin.Z
                modUtilGM.NOFinalReleaseComObject(objRepresentationPoint)
                colFunctionalAttributes.Clear()
                modUtilGM.NOFinalReleaseComObject(objRepresentationPoint)
                colFunctionalAttributes = Nothing
            End If
            ' The fallback runs whenever the functional-attribute stage did not produce a point,
            ' so non-areal input still gets a representation point.
            If pRepPoint Is Nothing Then
                Dim strGeomField As String
                Dim pField As GDO.GField = Nothing
                Dim pGeometryStorageService As PClient.GeometryStorageService = Nothing
                Dim CenterPointPipe As PPipe.CenterPointPipe
                Dim recordset As PClient.GRecordset = Nothing
                Dim outputRecordset As PClient.GRecordset = Nothing
                Dim pStorage As Object = Nothing
                Dim fields As GDO.GFields = Nothing
                Dim srs As Object

                ' The in-memory recordset must carry the map view's coordinate system GUID, so
                ' that the stored geometry and the pipe output share the view's reference system.
                srs = objMapView.CoordSystemsMgr.CoordSystem.Guid
                strGeomField = "Geometry"
                recordset = modRecordset.CreateInMemoryRS(strGeomField, srs, 32, 3, "", 7)
                pGeometryStorageService = CType(modUtilGM.NOCreateObject("GeoMedia.GeometryStorageService"), PClient.GeometryStorageService)
                ' The geometry is converted into its storage form because a recordset field holds
                ' that form, not the geometry object. The converted value comes back through the
                ' ByRef pStorage argument.
                pGeometryStorageService.GeometryToStorage(objGeom, pStorage)

                recordset.AddNew()

                fields = recordset.GFields
                pField = fields(strGeomField)
                pField.Value = pStorage
                recordset.Update()

                ' The pipe reads the Geometry field of the single row and writes its centre point
                ' into the output field named REPRPUNKT. GetGeometry then turns that field value
                ' back into a geometry object.
                CenterPointPipe = CType(modUtilGM.NOCreateObject("GeoMedia.CenterPointPipe"), PPipe.CenterPointPipe)
                CenterPointPipe.InputRecordset = recordset
                CenterPointPipe.InputGeometryFieldName = strGeomField
                CenterPointPipe.OutputGeometryFieldName = "REPRPUNKT"
                outputRecordset = CenterPointPipe.OutputRecordset
                fields = outputRecordset.GFields
                pField = fields("REPRPUNKT")
                pGeometryStorageService.GetGeometry(pField, objRepresentationPoint)

                pRepPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
                pRepPoint.X = objRepresentationPoint.Origin.X
                pRepPoint.Y = objRepresentationPoint.Origin.Y
                pRepPoint.Z = objRepresentationPoint.Origin.Z

                modUtilGM.NOFinalReleaseComObject(pField)
                pField = Nothing
                modUtilGM.NOFinalReleaseComObject(fields)
                fields = Nothing
                modUtilGM.NOFinalReleaseComObject(objRepresentationPoint)
                objRepresentationPoint = Nothing
                modUtilGM.NOFinalReleaseComObject(recordset)
                recordset = Nothing
                modUtilGM.NOFinalReleaseComObject(outputRecordset)
                outputRecordset = Nothing
                modUtilGM.NOFinalReleaseComObject(CenterPointPipe)
                CenterPointPipe = Nothing
                modUtilGM.NOReleaseComObject(pGeometryStorageService)
                pGeometryStorageService = Nothing
            End If
            ' With bIgnoreZ left at its default of True, Z is forced to 0 whichever stage produced
            ' the point, so callers get a planar point.
            If bIgnoreZ Then
                pRepPoint.Z = 0
            End If
            GetRepresentationPoint = pRepPoint
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, Title:="modGeom.GetRepresentationPoint")
        End Try
    End Function
    ''' <summary>
    ''' Tests the point against every exterior ring and stops at the first ring that contains it.
    ''' For a GeometryCollection or BoundaryGeometry it then tests every hole. The code reads the
    ''' PointInPolygon result as 1 inside, 0 on the ring and negative outside.
    ''' bOnPolygonReturnsInside decides whether a point lying on an exterior or hole ring counts as
    ''' inside. The result stays False on error.
    ''' </summary>
    Function IsPointInPolygon(oGeometry As Object, pt As PBasic.point, Optional bOnPolygonReturnsInside As Boolean = True) As Boolean

        Dim pGeoMathService As GeoMathSvc.GeoMathService = Nothing
        Dim colFunctionalAttributes As Collection
        Dim obj As Object = Nothing

        IsPointInPolygon = False
        Try
            pGeoMathService = CType(modUtilGM.NOCreateComObject("GeoMedia.GeoMathService"), GeoMathSvc.GeoMathService)
            colFunctionalAttributes = Nothing
            ' No map view is passed, so this path needs gobjGeoApp to be set. Otherwise
            ' GeomFunctionalAttributes returns Nothing, the loop is skipped and the result is
            ' False.
            colFunctionalAttributes = GeomFunctionalAttributes(oGeometry, "COMPRESS(GEOMETRIES(EXTERIOR(Input.Geometry)))")
            ' Arcs are stroked into line segments so that PointInPolygon receives a plain vertex
            ' list rather than only the start and end points of each arc.
            Const bStrokeArcs = True
            If Not colFunctionalAttributes Is Nothing Then
                For Each obj In colFunctionalAttributes
                    ' Boundary counts as inside here, so a result of 0 (on the ring) or 1 (inside)
                    ' both satisfy the test.
                    If (bOnPolygonReturnsInside) Then
                        IsPointInPolygon = (pGeoMathService.PointInPolygon(pt, GetPoints(obj, bStrokeArcs)) >= 0)
                    Else
                        ' Strict mode: only a result of 1 counts as inside, so a point exactly on
                        ' the exterior ring is outside.
                        IsPointInPolygon = (pGeoMathService.PointInPolygon(pt, GetPoints(obj, bStrokeArcs)) = 1)
                    End If
                    If IsPointInPolygon Then
                        Exit For
                    End If
                Next
                colFunctionalAttributes.Clear()
                colFunctionalAttributes = Nothing
            End If
            ' Holes are checked only after some exterior contains the point, and only for the two
            ' types that can carry holes. For other types the result of the exterior test stands.
            If (IsPointInPolygon) Then
                Select Case oGeometry.Type
                    Case _
                    "GeometryCollection", _
                    "BoundaryGeometry"
                        ' Holes from all components are tested, not only those of the component
                        ' whose exterior matched. A hole of one component that overlaps another
                        ' component's exterior can therefore still exclude the point.
                        colFunctionalAttributes = GeomFunctionalAttributes(oGeometry, "COMPRESS(GEOMETRIES(HOLES(Input.Geometry)))")
                        If Not colFunctionalAttributes Is Nothing Then
                            For Each obj In colFunctionalAttributes
                                If (bOnPolygonReturnsInside) Then
                                    ' With boundary-inside semantics the point stays inside unless
                                    ' it lies strictly within the hole. A point on a hole ring
                                    ' (result 0) still counts as inside.
                                    IsPointInPolygon = Not (pGeoMathService.PointInPolygon(pt, GetPoints(obj, bStrokeArcs)) = 1)
                                Else
                                    ' In strict mode the point must be strictly outside every
                                    ' hole; lying on a hole ring (result 0) makes it outside.
                                    IsPointInPolygon = (pGeoMathService.PointInPolygon(pt, GetPoints(obj, bStrokeArcs)) < 0)
                                End If
                                If Not IsPointInPolygon Then
                                    Exit For
                                End If
                            Next
                            colFunctionalAttributes.Clear()
                            colFunctionalAttributes = Nothing
                        End If
                End Select
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.IsPointInPolygon")
        Finally
            modUtilGM.NOFinalReleaseComObject(pGeoMathService)
            If Not pGeoMathService Is Nothing Then
                pGeoMathService = Nothing
            End If
            modUtilGM.NOFinalReleaseComObject(obj)
            If Not obj Is Nothing Then
                obj = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Evaluates a functional-attribute expression against one geometry and returns a Collection
    ''' with one result geometry per output row. It returns Nothing when no coordinate-system source
    ''' exists, when writing the geometry fails, when the pipe yields no rows, or on any error.
    ''' Write "Input.Geometry" in the expression for the input geometry. nErr records the step
    ''' reached so that the error message names it.
    ''' </summary>
    Function GeomFunctionalAttributes(objGeometry As Object, strExpression As String, Optional objMapView As Object = Nothing) As Collection
        On Error GoTo LocalError

        Dim nErr As Short = 0
        Dim CoordSysMgr As PCSS.CoordSystemsMgr = Nothing
        Dim srs As Object

        Dim functionalAttributePipe As PDBPipe.FunctionalAttributesPipe
        Dim fa As PDBPipe.FunctionalAttribute
        Dim overriddenExpression As String
        Dim strGeomField As String

        Dim objFunctionalAttribute As Object
        Dim pGeometryStorageService As PClient.GeometryStorageService = Nothing
        Dim recordset As PClient.GRecordset = Nothing
        Dim outputRecordset As PClient.GRecordset = Nothing

        pGeometryStorageService = Nothing
        objFunctionalAttribute = Nothing
        fa = Nothing
        functionalAttributePipe = Nothing
        GeomFunctionalAttributes = Nothing

        ' try up to two ways to get the reference system
        If objMapView IsNot Nothing Then
            ' A map view argument takes precedence over the global application document's
            ' coordinate system manager.
            CoordSysMgr = objMapView.CoordSystemsMgr
        ElseIf Not gobjGeoApp Is Nothing Then
            CoordSysMgr = gobjGeoApp.Document.CoordSystemsMgr
        Else
            ' With neither source there is no coordinate system for the recordset, so the function
            ' skips to cleanup and returns Nothing.
            MsgBox("Illegal call, MapView not found")
            GoTo lExit
        End If

        ' Only the GUID of the active coordinate system is needed, because CreateInMemoryRS takes
        ' it to tag the geometry field.
        srs = DirectCast(CType(CoordSysMgr, PCSS.DGMCoordSystemsMgr).CoordSystem, PCSS.DGMCoordSystem).GUID
        strGeomField = "Geometry"

        nErr = 1
        recordset = modRecordset.CreateInMemoryRS(strGeomField, srs, 32, 2, "", 7)
        nErr = 2
        ' If the geometry cannot be written into the single row, the pipe would have nothing to
        ' evaluate, so the function leaves early and returns Nothing.
        If Not (modRecordset.UpdateInMemoryRS(recordset, strGeomField, objGeometry, Nothing, "", "")) Then
            GoTo lExit
        End If
        recordset.MoveFirst()

        ' The expression must name the real field of the input recordset. For example,
        ' "COMPRESS(GEOMETRIES(EXTERIOR(Input.Geometry)))" becomes
        ' "COMPRESS(GEOMETRIES(EXTERIOR(Geometry)))". Replace compares case-sensitively by
        ' default, so a differently cased placeholder is left unchanged.
        overriddenExpression = Replace(strExpression, "Input.Geometry", strGeomField)

        fa = CType(modUtilGM.NOCreateObject("GeoMedia.FunctionalAttribute"), PDBPipe.FunctionalAttribute)

        functionalAttributePipe = CType(modUtilGM.NOCreateObject("GeoMedia.FunctionalAttributesPipe"), PDBPipe.FunctionalAttributesPipe)

        ' The result column is named FAGeometry; the read loop below looks it up by that name.
        Dim strResultField = "FA" + strGeomField

        nErr = 3
        With fa
            nErr = 4
            .Expression = overriddenExpression
            nErr = 5
            .FieldName = strResultField
        End With

        nErr = 6
        With functionalAttributePipe
            nErr = 7
            .InputRecordset = recordset
            nErr = 8
            ' The functional attribute must be appended before OutputRecordset is read, because
            ' the output recordset is taken after the pipe is fully configured.
            .OutputFunctionalAttributes.Append(fa)
        End With
        nErr = 9
        outputRecordset = functionalAttributePipe.OutputRecordset

        ' Results are collected into a separate collection, which is assigned to the function
        ' result only after every row has been read. An error part-way through therefore returns
        ' Nothing rather than a partial list.
        Dim funcGeoms As New Collection
        nErr = 10
        If Not outputRecordset Is Nothing Then
            nErr = 11
            ' MoveFirst on an empty output may raise, so errors are ignored for this one call. The
            ' BOF-and-EOF check below is what detects the empty case.
            On Error Resume Next
            outputRecordset.MoveFirst()
            On Error GoTo LocalError
            nErr = 110
            If Not (outputRecordset.BOF And outputRecordset.EOF) Then
                pGeometryStorageService = CType(modUtilGM.NOCreateObject("GeoMedia.GeometryStorageService"), PClient.GeometryStorageService)
                nErr = 12
                outputRecordset.MoveFirst()
                Dim flds As GDO.GFields = Nothing
                Dim fld As GDO.GField = Nothing

                ' Each output row gives one geometry. Expressions built with GEOMETRIES or
                ' COMPRESS can produce several rows from a single input, and the caller receives
                ' them in row order.
                While Not outputRecordset.EOF
                    nErr = 13
                    flds = outputRecordset.GFields
                    fld = flds(strResultField)
                    ' GetGeometry writes a geometry object into the ByRef variable, and the Add
                    ' below stores the object that variable then holds.
                    pGeometryStorageService.GetGeometry(fld, objFunctionalAttribute)
                    nErr = 14
                    funcGeoms.Add(objFunctionalAttribute)
                    nErr = 15
                    nErr = 16
                    outputRecordset.MoveNext()

                End While
                modUtilGM.NOFinalReleaseComObject(fld)
                fld = Nothing
                modUtilGM.NOFinalReleaseComObject(flds)
                flds = Nothing
                nErr = 17
                GeomFunctionalAttributes = funcGeoms
            End If
        End If

' Both the normal path and the error path pass through here, so every COM object created above is
' handed to the release helpers exactly once per call.
lExit:
        modUtilGM.NOFinalReleaseComObject(fa)
        fa = Nothing
        modUtilGM.NOFinalReleaseComObject(functionalAttributePipe)
        functionalAttributePipe = Nothing
        modUtilGM.NOFinalReleaseComObject(CoordSysMgr)
        CoordSysMgr = Nothing
        modUtilGM.NOFinalReleaseComObject(recordset)
        recordset = Nothing
        modUtilGM.NOFinalReleaseComObject(outputRecordset)
        outputRecordset = Nothing
        modUtilGM.NOReleaseComObject(pGeometryStorageService)
        pGeometryStorageService = Nothing
        Exit Function
' The error handler shows the failing step number and the rewritten expression, then jumps to the
' shared cleanup, leaving the function result Nothing.
LocalError:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modGeom.GeomFunctionalAttributes nErr:" & CStr(nErr) & " Expression:" & overriddenExpression)
        GoTo lExit
    End Function
    ''' <summary>
    ''' Flattens a geometry into a single Points collection. Composite and collection types are
    ''' handled by recursing into their components and concatenating the results in component order.
    ''' A BoundaryGeometry contributes only its exterior. Unsupported types raise an error that the
    ''' catch turns into a message box, and the function returns Nothing.
    ''' </summary>
    Private Function GetPoints(oGeometry As Object, Optional bStrokeArcs As Boolean = False) As PBasic.Points

        ' Returns the begin (X,Y) and end (X,Y) points of each
        ' segment of a LineGeometry, PolylineGeometry, RectangleGeometry,
        ' PolygonGeometry, ArcGeometry, BoundaryGeometry, GeometryCollection,
        ' CompositePolylineGeometry or CompositePolygonGeometry
        Static nDepth As Integer = 0
        Dim colPoints As PBasic.Points = Nothing
        Dim colCompPoints As PBasic.Points = Nothing
        Dim pt As PBasic.point = Nothing
        Dim pGeoMathService As GeoMathSvc.GeoMathService = Nothing
        Try
            ' nDepth is a Static shared by all calls, nested or separate, and counts the current
            ' recursion depth. The Finally block uses it so that only the outermost call releases
            ' its own locals.
            nDepth += 1
            pGeoMathService = CType(modUtilGM.NOCreateComObject("GeoMedia.GeoMathService"), GeoMathSvc.GeoMathService)
            ' The switch is on the Type string reported by the COM geometry, so the spelling of
            ' each case label must match exactly.
            Select Case oGeometry.Type
                Case "LineGeometry"
                    colPoints = New PBasic.Points
                    colPoints.Add(oGeometry.Start)
                    colPoints.Add(oGeometry.End)
                Case "PolylineGeometry"
                    ' Polyline and polygon geometries already expose a Points collection, and the
                    ' function returns that object itself.
                    colPoints = oGeometry.Points
                Case "PolygonGeometry"
                    colPoints = oGeometry.Points
                Case "RectangleGeometry"
                    ' The corners are built from Origin, Width and Height and closed back to the
                    ' origin. For origin (10,20), Width 4 and Height 3 the points are (10,20),
                    ' (14,20), (14,23), (10,23), (10,20).
                    colPoints = New PBasic.Points
                    colPoints.Add(oGeometry.Origin)
                    pt = New PBasic.point
                    pt.X = colPoints.Item(1).X + oGeometry.Width
                    pt.Y = colPoints.Item(1).Y
                    colPoints.Add(pt)
                    pt = New PBasic.point
                    pt.X = colPoints.Item(2).X
                    pt.Y = colPoints.Item(1).Y + oGeometry.Height
                    colPoints.Add(pt)
                    pt = New PBasic.point
                    pt.X = colPoints.Item(1).X
                    pt.Y = colPoints.Item(3).Y
                    colPoints.Add(pt)
                    colPoints.Add(colPoints.Item(1))
                Case "ArcGeometry"
                    ' With stroking on, the arc is turned into a segmented geometry and that
                    ' result is flattened recursively. Without stroking, only the start and end
                    ' points are kept, which loses the curvature.
                    If bStrokeArcs Then
                        Dim geometry As Object
                        geometry = Nothing
                        pGeoMathService.StrokeGeometry(oGeometry, geometry)
                        colPoints = GetPoints(geometry, bStrokeArcs)
                        modUtilGM.NOFinalReleaseComObject(geometry)
                        geometry = Nothing
                    Else
                        colPoints = New PBasic.Points
                        colPoints.Add(oGeometry.Start)
                        colPoints.Add(oGeometry.End)
                    End If
                Case "BoundaryGeometry"
                    colPoints = GetPoints(oGeometry.Exterior, bStrokeArcs)
                Case "GeometryCollection"
                    colPoints = New PBasic.Points
                    ' Components are fetched by 1-based index up to GetComponentCount, and the
                    ' points of each component are appended after those of the previous one.
                    For i As Integer = 1 To pGeoMathService.GetComponentCount(oGeometry)
                        colCompPoints = GetPoints(pGeoMathService.GetComponent(oGeometry, i), bStrokeArcs)
                        For Each pt In colCompPoints
                            colPoints.Add(pt)
                        Next
                    Next
                Case "CompositePolylineGeometry"
                    colPoints = New PBasic.Points
                    For i As Integer = 1 To pGeoMathService.GetComponentCount(oGeometry)
                        colCompPoints = GetPoints(pGeoMathService.GetComponent(oGeometry, i), bStrokeArcs)
                        For Each pt In colCompPoints
                            colPoints.Add(pt)
                        Next
                    Next
                Case "CompositePolygonGeometry"
                    colPoints = New PBasic.Points
                    For i As Integer = 1 To pGeoMathService.GetComponentCount(oGeometry)
                        colCompPoints = GetPoints(pGeoMathService.GetComponent(oGeometry, i), bStrokeArcs)
                        For Each pt In colCompPoints
                            colPoints.Add(pt)
                        Next
                    Next
                ' Any other Type value is treated as invalid input.
                Case Else
                    Err.Raise(vbObjectError + 1, "GetPoints()", "Illegal geometry object")
            End Select
            GetPoints = colPoints
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.GetPoints")
        Finally
            ' Because nDepth is shared, an exception that escapes before the increment would
            ' unbalance the counter. Here the increment is the first statement in the Try, so each
            ' call adds one and removes one.
            nDepth -= 1
            If nDepth = 0 Then
                If Not pt Is Nothing Then
                    modUtilGM.NOFinalReleaseComObject(pt)
                    pt = Nothing
                End If
                If Not colCompPoints Is Nothing Then
                    modUtilGM.NOFinalReleaseComObject(colCompPoints)
                    colCompPoints = Nothing
                End If
                If Not pGeoMathService Is Nothing Then
                    modUtilGM.NOFinalReleaseComObject(pGeoMathService)
                    pGeoMathService = Nothing
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' For each reference corner of the box, picks which of the four input points (indexes 1 to 4)
    ''' lies nearest to it. CornerIndexes(1) is nearest (xMin,yMin), CornerIndexes(2) nearest
    ''' (xMax,yMin), CornerIndexes(3) nearest (xMax,yMax) and CornerIndexes(4) nearest (xMin,yMax).
    ''' The arrays are read at indexes 1 to 4, so Easting, Northing and CornerIndexes must all allow
    ''' index 4.
    ''' </summary>
    Sub GetCornersOrientation(ByRef Easting() As Double, _
                           ByRef Northing() As Double, _
                           ByVal xMin As Double, _
                           ByVal yMin As Double, _
                           ByVal xMax As Double, _
                           ByVal yMax As Double, _
                           ByRef CornerIndexes() As Short)

        ' This function find wich corners of the rectangle are
        ' put into Corner array
        'i = 1 upperleft
        'i = 2 lower left
        'i = 3 upper right
        'i = 4 lower Right

        'Easting, Northing       [NEEDS TO BE ORDERED IN CLOCKWISE DIRECTION]
        ' _____________ 4   3
        '|             |
        '|             |
        '|             |
        '|_____________|
        '1             2

        On Error GoTo LocalError

        Dim dDistance As Double = 0.0#
        Dim minDistance As Double = MAXDOUBLE
        Dim iPoint As Short

        'Assume the rectangle has four corners (probably not good!)
        ' start with [1] upperleft
        '
        For iPoint = 1 To 4
            ' The strict less-than means that on equal distances the lower point index wins. Two
            ' corners can also end up pointing at the same input point when the points are not
            ' near the box corners.
            dDistance = modGeom.Distance(xMin, yMin, Easting(iPoint), Northing(iPoint))
            If (dDistance < minDistance) Then
                CornerIndexes(1) = iPoint
                minDistance = dDistance
            End If
        Next iPoint

        '[2] lower right
        minDistance = MAXDOUBLE
        For iPoint = 1 To 4
            ' This fills slot 3 from the (xMax,yMax) corner, not slot 2, so the slot order follows
            ' the corner walk used by the caller.
            dDistance = modGeom.Distance(xMax, yMax, Easting(iPoint), Northing(iPoint))
            If (dDistance < minDistance) Then
                CornerIndexes(3) = iPoint
                minDistance = dDistance
            End If
        Next iPoint

        '[3] upper right
        minDistance = MAXDOUBLE
        For iPoint = 1 To 4
            ' Slot 2 is taken from the (xMax,yMin) corner.
            dDistance = modGeom.Distance(xMax, yMin, Easting(iPoint), Northing(iPoint))
            If (dDistance < minDistance) Then
                CornerIndexes(2) = iPoint
                minDistance = dDistance
            End If
        Next iPoint

        ' [4] lower left
        minDistance = MAXDOUBLE
        For iPoint = 1 To 4
            ' Slot 4 is taken from the (xMin,yMax) corner.
            dDistance = modGeom.Distance(xMin, yMax, Easting(iPoint), Northing(iPoint))
            If (dDistance < minDistance) Then
                CornerIndexes(4) = iPoint
                minDistance = dDistance
            End If
        Next iPoint

        Exit Sub

LocalError:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modGeom.GetCornersOrientation")
    End Sub

    ''' <summary>
    ''' Computes the axis-aligned extent of points 1 to nPointCount, using 1-based indexing into
    ''' Easting and Northing.
    ''' </summary>
    Sub GetBoundingRectangle(ByVal nPointCount As Integer, _
                        ByRef Easting() As Double, _
                        ByRef Northing() As Double, _
                        ByRef xMin As Double, _
                        ByRef yMin As Double, _
                        ByRef xMax As Double, _
                        ByRef yMax As Double)

        ' This routine gets bounding rectangle in WCS for
        ' passed polygon or polyline.
        On Error GoTo LocalError

        Dim nPoint As Integer


        ' Reset min/max values
        xMin = MAXDOUBLE
        yMin = MAXDOUBLE
        xMax = -xMin
        yMax = -yMin

        ' With nPointCount 0 or less the loop does not run, so xMin and yMin stay at MAXDOUBLE and
        ' xMax and yMax at -MAXDOUBLE. Callers can detect that inverted box.
        For nPoint = 1 To nPointCount
            xMin = System.Math.Min(xMin, Easting(nPoint))
            yMin = System.Math.Min(yMin, Northing(nPoint))
            xMax = System.Math.Max(xMax, Easting(nPoint))
            yMax = System.Math.Max(yMax, Northing(nPoint))
        Next nPoint

        Exit Sub

LocalError:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modGeom.GetBoundingRectangle")
    End Sub

    ''' <summary>
    ''' Returns nine points: eight vertices placed every 45 degrees on a circle of radius dRadius
    ''' around (dCX,dCY), plus the first vertex repeated to close the ring.
    ''' </summary>
    Function CalcOctagon(dCX As Double, _
                         dCY As Double, _
                         dRadius As Double) _
                         As PBasic.Points
        'Desc: find an 8 sided global polygon circumscribing a circle
        'Inputs: dCX - double, center x
        '        dCY - double, center y
        '        dRadius - double, circle radius
        'Returns: global 8 sided polygon
        'Assumptions: none
        'Effects: none

        On Error GoTo LocalError

        Dim adEasting(8) As Double
        Dim adNorthing(8) As Double
        Dim oPoint As PBasic.point
        Dim oPoints As PBasic.Points
        Dim i As Short
        Dim dcos45 As Double
        Dim dsin45 As Double
        Dim dPI As Double

        ' 4·atan(1) gives pi to full double precision, so cos and sin of pi/4 both come out as
        ' about 0.7071.
        dPI = 4 * System.Math.Atan(1) ' same as 3.14159265359

        dcos45 = System.Math.Cos(dPI / 4)
        dsin45 = System.Math.Sin(dPI / 4)
        ' The walk starts at the top of the circle and runs counterclockwise: top, upper left,
        ' left, lower left, bottom, lower right, right, upper right. For centre (0,0) and radius
        ' 10 the first three points are (0,10), (-7.07,7.07) and (-10,0).
        adEasting(0) = dCX
        adEasting(1) = dCX - dRadius * dcos45
        adEasting(2) = dCX - dRadius
        adEasting(3) = dCX - dRadius * dcos45
        adEasting(4) = dCX
        adEasting(5) = dCX + dRadius * dcos45
        adEasting(6) = dCX + dRadius
        adEasting(7) = dCX + dRadius * dcos45
        adEasting(8) = adEasting(0)
        adNorthing(0) = dCY + dRadius
        adNorthing(1) = dCY + dRadius * dsin45
        adNorthing(2) = dCY
        adNorthing(3) = dCY - dRadius * dsin45
        adNorthing(4) = dCY - dRadius
        adNorthing(5) = dCY - dRadius * dsin45
        adNorthing(6) = dCY
        adNorthing(7) = dCY + dRadius * dsin45
        adNorthing(8) = adNorthing(0)

        ' One Point object is refilled with each coordinate pair and passed to Add for each of the
        ' nine vertices.
        oPoint = CType(modUtilGM.NOCreateObject("GeoMedia.Point"), PBasic.point)
        oPoints = CType(modUtilGM.NOCreateObject("GeoMedia.Points"), PBasic.Points)
        For i = 0 To 8
            oPoint.X = adEasting(i)
            oPoint.Y = adNorthing(i)
            oPoints.Add(oPoint)
        Next i
        CalcOctagon = oPoints

lExit:
        modUtilGM.NOFinalReleaseComObject(oPoint)
        oPoint = Nothing

        Exit Function
LocalError:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modGeom.CalcOctagon")
        GoTo lExit
    End Function

    ''' <summary>
    ''' Euclidean distance between two points; (0,0) to (3,4) gives sqrt(9+16) = 5.
    ''' </summary>
    Function Distance(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Double

        Dim dDX As Double
        Dim dDY As Double

        Distance = 0#
        dDX = X2 - X1
        dDY = Y2 - Y1

        Dim dSquared = dDX * dDX + dDY * dDY
        ' Sqrt is called only for a positive sum of squares, so identical points return exactly 0.
        ' A NaN sum fails the comparison and also returns 0.
        If dSquared > 0.0# Then Distance = System.Math.Sqrt(dSquared)
    End Function

    ''' <summary>
    ''' A chord of length d fits on a circle only if Abs(radius) is at least d/2. From (0,0) to
    ''' (6,8), d is 10 and half is 5: a radius of 7 is legal and is suggested back unchanged, a
    ''' radius of -3 is illegal and -5 is suggested, keeping the sign.
    ''' </summary>
    Function IsRadiusLegal(dStartX As Double, dStartY As Double, _
                           dEndX As Double, dEndY As Double, _
                           dRadius As Double, _
                           ByRef dSuggestedRadius As Double) _
                           As Boolean
        ' Return true if abs(dRadius) is greater or equal half the distance between start and end point
        ' Returns also a suggestion within dSuggestedRadius
        Dim bLegal As Boolean
        Dim dDX, dDY As Double

        Try
            bLegal = True

            dDX = dEndX - dStartX
            dDY = dEndY - dStartY

            ' When start and end coincide the radius is accepted, and dSuggestedRadius is left
            ' exactly as the caller passed it.
            If (dDX <> 0.0# Or dDY <> 0.0#) Then
                Dim dHalfDistance As Double
                dHalfDistance = System.Math.Sqrt(dDX * dDX + dDY * dDY) / 2.0#
                If dHalfDistance > System.Math.Abs(dRadius) Then
                    bLegal = False
                    dSuggestedRadius = Math.Sign(dRadius) * dHalfDistance
                    ' Math.Sign(0) is 0, which would turn the suggestion into 0. A zero radius is
                    ' therefore given the positive half distance instead.
                    If Math.Sign(dRadius) = 0.0# Then
                        dSuggestedRadius = dHalfDistance
                    End If
                Else
                    bLegal = True
                    dSuggestedRadius = dRadius
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, Title:="modGeom.IsRadiusLegal")
        End Try
        ' bLegal starts as True, so an exception caught above still returns True after the message
        ' is shown.
        Return bLegal
    End Function

    ''' <summary>
    ''' Returns Abs(radius) minus the square root of |radius² - dHalfChord²|, using the dHalfChord
    ''' that GetArcChordInfo returns. For radius 5 and dHalfChord 4 the result is 5 - 3 = 2. Returns
    ''' -1 on error without showing a message.
    ''' </summary>
    Function GetArcPilhøyde(startX As Double, startY As Double,
                            endX As Double, endY As Double,
                            radius As Double, greaterThanPi As Boolean) _
                            As Double
        Dim pGeoMathService As GeoMathSvc.GeoMathService = Nothing
        Dim pStartPoint As PBasic.point = Nothing
        Dim pEndPoint As PBasic.point = Nothing
        Dim pVector As PBasic.Vector = Nothing
        Dim pCenterPoint As PBasic.point = Nothing
        Dim pArcMidPoint As PBasic.point = Nothing
        Dim pCenterNormal As PBasic.Vector = Nothing

        Try
            pGeoMathService = CType(modUtilGM.NOCreateComObject("GeoMedia.GeoMathService"), GeoMathSvc.GeoMathService)
            pStartPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pEndPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pVector = CType(modUtilGM.NOCreateComObject("GeoMedia.Vector"), PBasic.Vector)

            pVector.I = 0.0#
            pVector.J = 0.0#
            ' The sign of the radius chooses the arc's side by setting the normal to +Z for
            ' negative radii and -Z otherwise. ComputeArcByRadiusAndPoints uses the same rule, and
            ' ComputeArcBy3Points reverses it.
            If radius < 0.0# Then
                pVector.K = 1
            Else
                pVector.K = -1
            End If
            pStartPoint.X = startX
            pStartPoint.Y = startY
            pStartPoint.Z = 0.0#
            pEndPoint.X = endX
            pEndPoint.Y = endY
            pEndPoint.Z = 0.0#

            pCenterPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pCenterNormal = CType(modUtilGM.NOCreateComObject("GeoMedia.Vector"), PBasic.Vector)

            Dim dHalfChord As Double
            ' dHalfChord comes back through the ByRef argument. Only the magnitude of the radius
            ' goes on to GetArcMidPoint, because the side is already encoded in pVector.
            pGeoMathService.GetArcChordInfo(pStartPoint, pEndPoint, pVector, greaterThanPi, dHalfChord, pCenterPoint, pCenterNormal)
            pArcMidPoint = pGeoMathService.GetArcMidPoint(System.Math.Abs(radius), greaterThanPi, dHalfChord, pCenterPoint, pCenterNormal, pVector)

            Dim L1 As Double
            Dim rad2 As Double
            L1 = 0.0#
            ' Abs keeps the square root defined when dHalfChord exceeds Abs(radius). When the two
            ' are equal, L1 stays 0.
            rad2 = System.Math.Abs(radius * radius - dHalfChord * dHalfChord)
            If rad2 > 0.0# Then
                L1 = System.Math.Sqrt(rad2)
            End If
            ' Only the half chord and the radius feed the result.
            GetArcPilhøyde = System.Math.Abs(radius) - L1
        Catch ex As Exception
            ' Failure is signalled with -1, a value the normal path cannot produce because it
            ' never goes below 0, and no message box is shown.
            GetArcPilhøyde = -1.0#
        Finally
            If Not pGeoMathService Is Nothing Then
                modUtilGM.NOFinalReleaseComObject(pGeoMathService)
                pGeoMathService = Nothing
            End If
            modUtilGM.NOFinalReleaseComObject(pStartPoint)
            pStartPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pEndPoint)
            pEndPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pArcMidPoint)
            pArcMidPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pVector)
            pVector = Nothing
            modUtilGM.NOFinalReleaseComObject(pCenterPoint)
            pCenterPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pCenterNormal)
            pCenterNormal = Nothing
        End Try

    End Function
    Sub ComputeArcByRadiusAndPoints(startX As Double, startY As Double,
                                    endX As Double, endY As Double,
                                    radius As Double, greaterThanPi As Boolean,
                                    ByRef arcPointX As Double, ByRef arcPointY As Double)

        Dim pGeoMathService As GeoMathSvc.GeoMathService = Nothing
        Dim pStartPoint As PBasic.point = Nothing
        Dim pEndPoint As PBasic.point = Nothing
        Dim pVector As PBasic.Vector = Nothing
        Dim pCenterPoint As PBasic.point = Nothing
        Dim pArcMidPoint As PBasic.point = Nothing
        Dim pCenterNormal As PBasic.Vector = Nothing

        Try
            pGeoMathService = CType(modUtilGM.NOCreateComObject("GeoMedia.GeoMathService"), GeoMathSvc.GeoMathService)
            pStartPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pEndPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pVector = CType(modUtilGM.NOCreateComObject("GeoMedia.Vector"), PBasic.Vector)

            pVector.I = 0.0#
            pVector.J = 0.0#
            ' Same sign rule as GetArcPilhøyde: a negative radius gives K = +1, otherwise K = -1.
            ' Together with greaterThanPi it selects which of the four possible arcs through the
            ' two end points is meant.
            If radius < 0.0# Then
                pVector.K = 1
            Else
                pVector.K = -1
            End If
            pStartPoint.X = startX
            pStartPoint.Y = startY
            pStartPoint.Z = 0.0#
            pEndPoint.X = endX
            pEndPoint.Y = endY
            pEndPoint.Z = 0.0#

            pCenterPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pCenterNormal = CType(modUtilGM.NOCreateComObject("GeoMedia.Vector"), PBasic.Vector)

            Dim dHalfChord As Double
            pGeoMathService.GetArcChordInfo(pStartPoint, pEndPoint, pVector, greaterThanPi, dHalfChord, pCenterPoint, pCenterNormal)
            ' The arc midpoint is the one output. If any call raises, arcPointX and arcPointY keep
            ' whatever values the caller passed in.
            pArcMidPoint = pGeoMathService.GetArcMidPoint(System.Math.Abs(radius), greaterThanPi, dHalfChord, pCenterPoint, pCenterNormal, pVector)
            arcPointX = pArcMidPoint.X
            arcPointY = pArcMidPoint.Y

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.ComputeArcByRadiusAndPoints")
        Finally
            If Not pGeoMathService Is Nothing Then
                modUtilGM.NOFinalReleaseComObject(pGeoMathService)
                pGeoMathService = Nothing
            End If
            modUtilGM.NOFinalReleaseComObject(pStartPoint)
            pStartPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pEndPoint)
            pEndPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pArcMidPoint)
            pArcMidPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pVector)
            pVector = Nothing
            modUtilGM.NOFinalReleaseComObject(pCenterPoint)
            pCenterPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pCenterNormal)
            pCenterNormal = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reverse of ComputeArcByRadiusAndPoints: from start, a point on the arc and end, it returns
    ''' the radius and the greaterThanPi flag for the matching arc. The radius's sign encodes the
    ''' side using the same K rule, so the results can be passed straight back to produce the arc
    ''' again.
    ''' </summary>
    Sub ComputeArcBy3Points(startX As Double, startY As Double, arcPointX As Double, arcPointY As Double, endX As Double, endY As Double, ByRef radius As Double, ByRef greaterThanPi As Boolean)
        Dim pGeoMathService As GeoMathSvc.GeoMathService = Nothing
        Dim pStartPoint As PBasic.point = Nothing
        Dim pEndPoint As PBasic.point = Nothing
        Dim pArcPoint As PBasic.point = Nothing
        Dim pVector As PBasic.Vector = Nothing

        Try
            pGeoMathService = CType(modUtilGM.NOCreateComObject("GeoMedia.GeoMathService"), GeoMathSvc.GeoMathService)
            pStartPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pEndPoint = CType(modUtilGM.NOCreateComObject("GeoMedia.Point"), PBasic.point)
            pArcPoint = CType(modUtilGM.NOCreateObject("GeoMedia.Point"), PBasic.point)
            pVector = CType(modUtilGM.NOCreateComObject("GeoMedia.Vector"), PBasic.Vector)

            pStartPoint.X = startX
            pStartPoint.Y = startY
            pStartPoint.Z = 0.0#
            pEndPoint.X = endX
            pEndPoint.Y = endY
            pEndPoint.Z = 0.0#
            pArcPoint.X = arcPointX
            pArcPoint.Y = arcPointY
            pArcPoint.Z = 0.0#
            ' All three points are flattened to Z = 0 so the arc normal comes out as pure +Z or
            ' -Z, which the sign test below depends on.
            pGeoMathService.ComputeArcBy3Points(pStartPoint, pArcPoint, pEndPoint, pVector, radius, greaterThanPi)
            ' A positive K normal is reported as a negative radius, matching the rule that the
            ' other arc routines use to set K from the radius sign.
            If pVector.K > 0 Then
                radius = -radius
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.ComputeArcBy3Points")
        Finally
            If Not pGeoMathService Is Nothing Then
                modUtilGM.NOFinalReleaseComObject(pGeoMathService)
                pGeoMathService = Nothing
            End If
            modUtilGM.NOFinalReleaseComObject(pStartPoint)
            pStartPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pEndPoint)
            pEndPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pArcPoint)
            pArcPoint = Nothing
            modUtilGM.NOFinalReleaseComObject(pVector)
            pVector = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Fills Length and Area by geometry Type. Areal types get their perimeter in Length and their
    ''' area in Area. Linear types get only Length and leave Area at 0. Any other type, Nothing, or
    ''' an error leaves both at 0.
    ''' </summary>
    Sub GeometryMeasure(ByRef objGeom As Object, _
                        ByRef Length As Double, _
                        ByRef Area As Double)

        Dim pMeasurementService As PClient.MeasurementService = Nothing

        Try
            ' Initialize to 0
            Length = 0
            Area = 0

            ' Be safe and don't attempt to measure a Visual Basic Nothing.
            ' The calling code treats zero as failure so leave the initial
            ' zeroes in place.
            If objGeom Is Nothing Then Exit Sub

            ' The measurement uses the coordinate system of the active window's map view, so it
            ' needs gobjGeoApp with an open map window. Without one, the failure is caught and
            ' both results stay 0.
            pMeasurementService = CType(modUtilGM.NOCreateComObject("GeoMedia.MeasurementService"), PClient.MeasurementService)
            ' Build the measurement service and set properties

            With pMeasurementService
                .Geometry = objGeom
                .ReferenceSpace = CType(1, PCSS.CSSReferenceSpaceConstants)
                .CoordSystem = gobjGeoApp.ActiveWindow.MapView.CoordSystemsMgr.CoordSystem
            End With

            ' Measure requested value from geometry
            Dim dLength, dArea As Double
            dLength = 0.0#
            dArea = 0.0#
            ' Dispatch is by the COM geometry's Type string, so a type missing from both lists
            ' measures as zero without any error.
            Select Case objGeom.Type
                Case _
                    "BoundaryGeometry", _
                    "PolygonGeometry", "RectangleGeometry", _
                    "CompositePolygonGeometry", "GeometryCollection"
                    dLength = pMeasurementService.Perimeter
                    dArea = pMeasurementService.Area
                Case _
                    "LineGeometry", "ArcGeometry", "PolylineGeometry", _
                    "CompositePolylineGeometry"
                    dLength = pMeasurementService.Length
            End Select

            ' The ByRef outputs are written only after every measurement call has succeeded, so a
            ' failure part-way through still leaves both values at 0.
            Length = dLength
            Area = dArea

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeom.GeometryMeasure")
        Finally
            modUtilGM.NOFinalReleaseComObject(pMeasurementService)
            pMeasurementService = Nothing
        End Try
    End Sub

End Module
