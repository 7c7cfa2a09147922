''' <summary>
''' Provides 2D geometry helpers for GeoMedia geometries: intersections of lines, arcs, polylines
''' and composite polylines, point projection, distances and angles, perpendicular helper points,
''' reversal of point order, and merging of geometries through the topology factory. The
''' intersection functions share one pattern. A composite polyline is walked part by part, and each
''' part is dispatched by type (arc, line or polyline). Every hit is appended to a caller-supplied
''' Points collection and a count is returned, with negative numbers reserved for argument errors.
''' Arc hits come from NOISSegmentIntersectArc, which solves the segment against the full circle in
''' NOISSegmentIntersecSircle and keeps only hits that IsPointOnArc accepts; IsPointOnArc strokes
''' the arc and calls back into geomath_IntersectLineAndPolyline. Most functions catch their own
''' errors, show a message box and return whatever result they had reached.
''' </summary>
Public Module NoGeometryMath


    ''' <summary>
    ''' Tolerance used by geomath_IsEqual: two doubles count as equal when they differ by less than
    ''' 0.0005, so 2.0003 and 2.0 are equal while 2.001 and 2.0 are not. geomath_atan2 relies on it
    ''' to treat a pair of tiny deltas as coincident points.
    ''' </summary>
    Private Const eps As Double = 0.0005

    ''' <summary>
    ''' Hjelpefunksjon for Union og Difference Polygon/Polygon 
    ''' </summary>
    Public Function geomath_MergeObjects(ByRef objGeoObjects As Intergraph.GeoMedia.PBasic.GeometryCollection)

        Dim dTolerance As Double
        Dim iMaxBreaks As Integer
        Dim bSuccess As Integer
        Dim lOutputID As Integer
        Dim i As Integer
        Dim geoStorageService As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing
        Dim objGeom As Object = Nothing
        Dim objTopoFactory As Intergraph.GeoMedia.Topology.TopoFactory = Nothing
        Dim lInputID As Integer
        Dim objTopoSystem As Intergraph.GeoMedia.Topology.TopoSystem = Nothing
        Dim vGeomBlob As Object = Nothing
        ' The return value stays Nothing unless the merge and the conversion back both complete,
        ' because the only assignment of a geometry comes last inside the Try; on an exception the
        ' message box is shown and Nothing is returned.
        geomath_MergeObjects = Nothing

        Try

            'Dette er nødvendig for å bruke metoden GetMergedGeometryBlob
            objTopoFactory = CreateObject("GeoMedia.TopoFactory")

            'Oppretter servicen for å sette objektene på flat databasestruktur
            geoStorageService = gobjGeoApp.CreateService("GeoMedia.GeometryStorageService")

            ' The factory calls nest strictly: one BeginInputGroup; for each geometry
            ' BeginInputFeature, AddGeometryBlob and EndInputFeature; then EndInputGroup. Only
            ' after the group is closed is the merged blob requested, so all geometries of the
            ' collection are offered to the factory as features of the same group.
            lInputID = objTopoFactory.BeginInputGroup


            'Flate objektene om til binary-struktur
            For i = 1 To objGeoObjects.Count
                ' Each collection item, indexed from 1, becomes its own input feature, so a
                ' collection of three polygons gives the factory three features in the one group.
                objTopoFactory.BeginInputFeature()

                ' vGeomBlob is reused as the blob buffer for every item and afterwards for the merged
                ' result.
                geoStorageService.GeometryToStorage(objGeoObjects.Item(i), vGeomBlob)
                objTopoFactory.AddGeometryBlob(vGeomBlob)

                objTopoFactory.EndInputFeature()
            Next

            objTopoFactory.EndInputGroup()

            ' dTolerance and iMaxBreaks are handed straight to GetMergedGeometryBlob, with
            ' bSuccess and lOutputID passed alongside them; the function does not inspect bSuccess
            ' afterwards.
            dTolerance = 0.0001
            iMaxBreaks = 10
            dTolerance = 0.0001
            iMaxBreaks = 10


            'Gjør den sammentrukne flaten til en ubrudt polygon   
            vGeomBlob = objTopoFactory.GetMergedGeometryBlob(dTolerance, iMaxBreaks, bSuccess, lOutputID)

            ' The merged blob is converted back into a geometry object in objGeom, and that object
            ' becomes the return value.
            geoStorageService.StorageToGeometry(vGeomBlob, objGeom)

            'Returnerer polygonen
            geomath_MergeObjects = objGeom
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "geomath_MergeObjects")
        Finally


            ' These releases run on both the success and the error path. Each variable is cleared
            ' after its release so that no stale reference is left behind. The topology factory
            ' receives a final release rather than a normal one.
            NOReleaseComObject(geoStorageService)
            geoStorageService = Nothing
            NOFinalReleaseComObject(objTopoFactory)
            objTopoFactory = Nothing
            NOFinalReleaseComObject(objTopoSystem)
            objTopoSystem = Nothing

        End Try
    End Function

    'Purpose:
    '   Intersects all VB.NET parts in both composite polyline and
    '   polyline geometries and returns the intersection points found.
    'Input:  
    '   objFirst - the first object (CompositePolylineGeometry, PolylineGeometry, 
    '              ArcGeometry or LineGeometry to be searched against
    '   objSecond - the second object that does the searching
    '   bExtendLine - enable/disable searching in the extension of the segment
    'Output:
    '   objIntersectionPoints - points to fill
    '   geomath_IntersectPolylines - total number of intersections found
    'Notes:
    '   Error codes:
    '       geomath_IntersectPolylines = -1 -> objFirst is Nothing
    '       geomath_IntersectPolylines = -2 -> objSecond is Nothing
    '       geomath_IntersectPolylines = -3 -> objFirst isn't a CompositePolylineGeometry
    '                                          or a PolylineGeometry
    '       geomath_IntersectPolylines = -4 -> objSecond isn't a CompositePolylineGeometry
    '                                          or a PolylineGeometry
    '       geomath_IntersectPolylines = -5 -> objIntersectionPoints is Nothing
    '       
    Public Function geomath_IntersectPolylines(ByRef objFirst As Object, _
                                               ByRef objSecond As Object, _
                                               ByRef bExtendLine As Boolean, _
                                               ByRef objIntersectionPoints As Intergraph.GeoMedia.PBasic.Points) As Integer
        ' Set once objFirst turns out to be a composite. Finally uses it so that only a part
        ' fetched from the composite is released, never the caller's objFirst itself.
        Dim geomCollection As Boolean = False
        Dim objGeom As Object = Nothing

        Dim objCompositeGeom As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        Dim lVBPartSearch As Integer
        Dim lPolySearch As Integer
        Dim lHowMany As Integer

        ' Starts at 0 so the return value becomes the running total of hits. The early exits below
        ' replace it with a negative code. A sub-call's negative error code is never added,
        ' because only positive counts are summed.
        geomath_IntersectPolylines = 0

        Try
            ' The checks run in this fixed order and the first failure decides the code. For
            ' example, Nothing in both objFirst and objIntersectionPoints yields -1, not -5.
            If objFirst Is Nothing Then
                geomath_IntersectPolylines = -1
                Exit Function
            End If
            If objSecond Is Nothing Then
                geomath_IntersectPolylines = -2
                Exit Function
            End If
            If geomath_ObjectIsLine(objFirst) = False Then
                geomath_IntersectPolylines = -3
                Exit Function
            End If
            If geomath_ObjectIsLine(objSecond) = False Then
                geomath_IntersectPolylines = -4
                Exit Function
            End If
            If objIntersectionPoints Is Nothing Then
                geomath_IntersectPolylines = -5
                Exit Function
            End If


            ' lPolySearch indexes composite parts from 1. For a non-composite objFirst the body
            ' runs once, and the Exit Do before Loop While ensures objCompositeGeom, still
            ' Nothing, is never read.
            lPolySearch = 1
            Do
                If TypeOf objFirst Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objCompositeGeom = DirectCast(objFirst, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                    objGeom = objCompositeGeom.Item(lPolySearch)
                    geomCollection = True
                Else
                    objGeom = objFirst
                End If

                ' Each part of objFirst is dispatched by its own type. Every handler receives the
                ' whole objSecond and walks its parts itself, so every part of objFirst is tested
                ' against every part of objSecond.
                If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then

                    Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                    DirectCast(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry)

                    ' An arc part is passed as the arc argument, so arc-versus-arc and
                    ' arc-versus-segment cases are resolved inside
                    ' geomath_IntersectArcAndPolyline, each adding one or two points.
                    lHowMany = geomath_IntersectArcAndPolyline(objTheArc, objSecond, bExtendLine, objIntersectionPoints)
                    If lHowMany > 0 Then
                        geomath_IntersectPolylines += lHowMany
                    End If
                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then
                    ' A single line part is intersected against all of objSecond in one call; only
                    ' a positive count is added to the total.
                    lHowMany = geomath_IntersectLineAndPolyline(objGeom, objSecond, bExtendLine, objIntersectionPoints)
                    If lHowMany > 0 Then
                        geomath_IntersectPolylines += lHowMany
                    End If
                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                    Dim objThePoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                                        DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                    ' Consecutive vertex pairs form the segments. A polyline with 4 points gives
                    ' segments 1-2, 2-3 and 3-4, while a polyline with one point gives none and
                    ' contributes nothing.
                    For lVBPartSearch = 1 To objThePoly.Points.Count - 1
                        Dim objStart As Intergraph.GeoMedia.PBasic.point = _
                                            objThePoly.Points.Item(lVBPartSearch)
                        Dim objEnd As Intergraph.GeoMedia.PBasic.point = _
                                            objThePoly.Points.Item(lVBPartSearch + 1)

                        ' Each segment is tested on its own against every part of objSecond, so a
                        ' hit lying exactly on a shared vertex may be reported by both
                        ' neighbouring segments.
                        lHowMany = geomath_IntersectSegmentAndPolyline(objStart, objEnd, objSecond, bExtendLine, objIntersectionPoints)
                        If lHowMany > 0 Then
                            geomath_IntersectPolylines += lHowMany
                        End If

                        ' The two vertex objects are fetched fresh for each segment and released
                        ' before the next iteration.
                        NOReleaseComObject(objStart)
                        objStart = Nothing
                        NOReleaseComObject(objEnd)
                        objEnd = Nothing

                    Next lVBPartSearch
                    'End of examining each VB part
                End If

                'End of examining each VB object in commposite polyline
                'loop is over if objFirst isn't a composite polyline geometry
                If Not (TypeOf objFirst Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
                ' Advancing past the last part ends the Loop While test against the composite's
                ' part count.
                lPolySearch += 1
            Loop While lPolySearch <= objCompositeGeom.Count

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_IntersectPolylines")
        Finally
            ' Only a part taken from a composite is released here. When objFirst was a plain
            ' geometry, objGeom points at the caller's object and is merely cleared.
            If geomCollection = True Then
                NOReleaseComObject(objGeom)
            End If

            objGeom = Nothing
        End Try
    End Function

    'Purpose:
    '   Verifies that the object passed in is a polyline or arc geometry
    'Input:
    '   objGeom - the geometry being checked
    'Returns:
    '   geomath_ObjectIsLine = True -> line, polyline, arc or vb-part polyline
    '                          False -> other type of geometry or error
    Public Function geomath_ObjectIsLine(ByRef objGeom As Object) As Boolean
        ' Starts as False, so the catch path below also returns False. Any value that is not one
        ' of the checked geometry types, and Nothing, gives False. Callers turn a False result
        ' into their "not a line" error code.
        geomath_ObjectIsLine = False

        Try
            If objGeom Is Nothing Then
                geomath_ObjectIsLine = False
            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
                'arc
                geomath_ObjectIsLine = True
            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                'composite
                geomath_ObjectIsLine = True
            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then
                'line
                geomath_ObjectIsLine = True
            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
                'polyline
                geomath_ObjectIsLine = True
            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
                'vb-part obj
                geomath_ObjectIsLine = True
            Else
                geomath_ObjectIsLine = False
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_ObjectIsLine")
        End Try
    End Function


    'Purpose:
    '   Intersects all VB.NET parts in an ArcGeometry with a PolylineGeomerty 
    'Input:
    '   objArc - the arc geometry to intersect
    '   objPoly - the polyline geometry that will do the intersecting
    '   bExtendLine - enable/disable searching in extensions of segments
    'Output:
    '   objIntersectionPoints - Points to fill
    '   geomath_IntersectArcAndPolyline - the number of point intersections found
    'Notes:
    '   Error codes:
    '       geomath_IntersectArcAndPolyline = -1 -> objArc is Nothing
    '       geomath_IntersectArcAndPolyline = -2 -> objPolyNothing
    '       geomath_IntersectArcAndPolyline = -3 -> objArc isn't an ArcGeometry
    '       geomath_IntersectArcAndPolyline = -4 -> objPoly isn't a CompositePolylineGeometry
    '                                               or PolylineGeometry
    '       geomath_IntersectArcAndPolyline = -5 -> objIntersectionPoints is Nothing 
    '
    Public Function geomath_IntersectArcAndPolyline(ByRef objArc As Intergraph.GeoMedia.PBasic.ArcGeometry, _
                                                    ByRef objPoly As Object, _
                                                    ByRef bExtendLine As Boolean, _
                                                    ByRef objIntersectionPoints As Intergraph.GeoMedia.PBasic.Points) As Integer

        Dim geomCollection As Boolean = False
        Dim objGeom As Object = Nothing
        Dim objIntersect1 As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim objIntersect2 As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim objCompositeGeom As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        Dim objTheAdvGeoMath As Intergraph.GeoMedia.AdvGeoMathSvc._AdvGeoMathService = Nothing
        Dim intersectType As Integer

        Dim i As Integer
        Dim j As Integer

        Try

            ' The checks run in order and the first failure decides the code. For example, a
            ' Nothing objArc yields -1 even when objIntersectionPoints is also Nothing.
            If objArc Is Nothing Then
                geomath_IntersectArcAndPolyline = -1
                Exit Function
            ElseIf objPoly Is Nothing Then
                geomath_IntersectArcAndPolyline = -2
                Exit Function
            ElseIf objArc.Type <> "ArcGeometry" Then
                geomath_IntersectArcAndPolyline = -3
                Exit Function
            ElseIf geomath_ObjectIsLine(objPoly) = False Then
                geomath_IntersectArcAndPolyline = -4
                Exit Function
            ElseIf objIntersectionPoints Is Nothing Then
                geomath_IntersectArcAndPolyline = -5
                Exit Function
            End If

            ' Reset to 0 only after validation succeeds. From here each single hit adds 1 and each
            ' double hit adds 2, matching the number of points appended to objIntersectionPoints.
            geomath_IntersectArcAndPolyline = 0
            i = 1
            Do
                If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objCompositeGeom = CType(objPoly, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                    geomCollection = True
                    objGeom = objCompositeGeom.Item(i)
                Else
                    objGeom = objPoly
                End If


                ' The AdvGeoMath service is created on the first pass only. It is reused for every
                ' later part of a composite and released once in Finally.
                If objTheAdvGeoMath Is Nothing Then objTheAdvGeoMath = NOCreateComObject("GeoMedia.AdvGeoMathService")


                'Intersecting the geometry types
                If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
                    ' ArcIntersectArc reports its result through intersectType. Only the values 1
                    ' and 2 add points, so arcs reported with any other type contribute nothing.
                    objTheAdvGeoMath.ArcIntersectArc(objArc, objGeom, objIntersect1, objIntersect2, intersectType)

                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect1)
                        geomath_IntersectArcAndPolyline += 1
                    ElseIf intersectType = 2 Then
                        objIntersectionPoints.Add(objIntersect1)
                        objIntersectionPoints.Add(objIntersect2)
                        geomath_IntersectArcAndPolyline += 2
                    End If

                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then
                    Dim objTheLine As Intergraph.GeoMedia.PBasic.LineGeometry = _
                              DirectCast(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry)
                    ' A line part goes through the same segment-versus-arc routine as polyline
                    ' segments, with the line's start and end as the segment.
                    NOISSegmentIntersectArc(objTheLine.Start, objTheLine.End, objArc, objIntersect1, objIntersect2, intersectType)
                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect1)
                        geomath_IntersectArcAndPolyline += 1
                    ElseIf intersectType = 2 Then
                        objIntersectionPoints.Add(objIntersect1)
                        objIntersectionPoints.Add(objIntersect2)
                        geomath_IntersectArcAndPolyline += 2
                    End If
                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                    Dim objPolyPoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                              DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                    ' Segments are taken between consecutive vertices. For 5 points j runs 1 to 4,
                    ' and a one-point polyline is skipped.
                    For j = 1 To objPolyPoly.Points.Count - 1

                        Dim pts As Intergraph.GeoMedia.PBasic.Points = Nothing
                        Dim objStart As Intergraph.GeoMedia.PBasic.point = Nothing
                        Dim objEnd As Intergraph.GeoMedia.PBasic.point = Nothing
                        Dim dRadius As Double


                        ' pts, objStart and objEnd are fetched for each segment and released at
                        ' the end of the same iteration.
                        pts = objPolyPoly.Points
                        objStart = pts.Item(j)
                        objEnd = pts.Item(j + 1)
                        dRadius = objArc.Radius


                        ' The result points are passed by reference, so NOISSegmentIntersectArc
                        ' creates them on first use and overwrites the same objects on later
                        ' segments.
                        NOISSegmentIntersectArc(objStart, objEnd, objArc, objIntersect1, objIntersect2, intersectType)
                        If intersectType = 1 Then
                            objIntersectionPoints.Add(objIntersect1)
                            geomath_IntersectArcAndPolyline += 1
                        ElseIf intersectType = 2 Then
                            objIntersectionPoints.Add(objIntersect1)
                            objIntersectionPoints.Add(objIntersect2)
                            geomath_IntersectArcAndPolyline += 2
                        End If

                        NOReleaseComObject(objEnd)
                        objEnd = Nothing
                        NOReleaseComObject(objStart)
                        objStart = Nothing
                        NOReleaseComObject(pts)
                        pts = Nothing
                    Next
                End If

                ' For a non-composite objPoly the single pass ends here, so objCompositeGeom,
                ' which is Nothing in that case, is never read by the Loop While test.
                If Not (TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
                i += 1
            Loop While i <= objCompositeGeom.Count

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_IntersectArcAndPolyline")
        Finally
            ' A part fetched from a composite is released here, while objPoly itself is left alone
            ' because it belongs to the caller.
            If geomCollection = True Then
                NOReleaseComObject(objGeom)
            End If
            objGeom = Nothing
            ' The result points and the service are released here, after the loop. Adding Nothing
            ' checks is not needed for the release calls that follow in the caller's own code,
            ' since each variable is cleared after its release.
            NOReleaseComObject(objIntersect1)
            objIntersect1 = Nothing
            NOReleaseComObject(objIntersect2)
            objIntersect2 = Nothing
            NOReleaseComObject(objTheAdvGeoMath)
            objTheAdvGeoMath = Nothing
        End Try
    End Function


    'Purpose:
    '   Intersects all VB.NET parts in both composite polyline geometry and
    '   polyline geometries with a line and return the intersections found
    'Input:
    '   objLine - a line geometry used to intersect
    '   objPoly - a composite polyline geometry or polyline geometry to
    '             intersect the line
    '   bExtendLine - enables/disables searching in the extensions of segments
    'Output:
    '   objIntersectionPoints - Points to fill
    '   geomath_IntersectLineAndPolyline - the number of point intersections found
    'Notes:
    '   Error Codes:
    '       geomath_IntersectLineAndPolyline = -1 -> objLine is Nothing
    '       geomath_IntersectLineAndPolyline = -2 -> objPoly is Nothing
    '       geomath_IntersectLineAndPolyline = -3 -> objLine isn't an Intergraph.GeoMedia.Piedmont.LineGeometry
    '       geomath_IntersectLineAndPolyline = -4 -> objPoly isn't a CompositePolylineGeometry or a PolylineGeometry
    '       geomath_IntersectLineAndPolyline = -5 -> objIntersectionPoints is Nothing
    '

    Public Function geomath_IntersectLineAndPolyline(ByVal objLine As Object, _
                                                     ByRef objPoly As Object, _
                                                     ByRef bExtendLine As Boolean, _
                                                     ByRef objIntersectionPoints As Intergraph.GeoMedia.PBasic.Points) As Integer

        Dim geomCollection As Boolean = False
        Dim objGeom As Object = Nothing
        Dim objIntersect1 As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim objIntersect2 As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim intersectType As Integer

        Dim objCompositeGeom As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        geomath_IntersectLineAndPolyline = 0


        Dim lThePolySearch As Integer
        Dim lThePolyPartSearch As Integer

        Try
            ' objLine is taken ByVal, unlike the other inputs. The null and type checks all run
            ' before the cast to LineGeometry further down, so that cast only sees a LineGeometry.
            If objLine Is Nothing Then
                geomath_IntersectLineAndPolyline = -1
                Exit Function
            End If

            If objPoly Is Nothing Then
                geomath_IntersectLineAndPolyline = -2
                Exit Function
            End If

            If (TypeOf objLine Is Intergraph.GeoMedia.PBasic.LineGeometry) = False Then
                geomath_IntersectLineAndPolyline = -3
                Exit Function
            End If

            If geomath_ObjectIsLine(objPoly) = False Then
                geomath_IntersectLineAndPolyline = -4
                Exit Function
            End If

            If objIntersectionPoints Is Nothing Then
                geomath_IntersectLineAndPolyline = -5
                Exit Function
            End If

            ' The cast is needed so that the Start and End properties can be read without late
            ' binding in every branch below.
            Dim objLine2 As Intergraph.GeoMedia.PBasic.LineGeometry = CType(objLine, Intergraph.GeoMedia.PBasic.LineGeometry)


            ' The part loop follows the same pattern as the other intersect functions: composite
            ' parts are indexed from 1, and a plain geometry runs one pass.
            lThePolySearch = 1
            Do

                If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objCompositeGeom = CType(objPoly, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                    geomCollection = True
                    objGeom = objCompositeGeom.Item(lThePolySearch)
                Else
                    objGeom = objPoly
                End If

                ' A new AdvGeoMath service is created for every part and released at the end of
                ' that same pass.
                Dim objTheAdvGeoMath As Intergraph.GeoMedia.AdvGeoMathSvc._AdvGeoMathService = NOCreateComObject("GeoMedia.AdvGeoMathService")

                'Intersecting the geometry types
                If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then

                    Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                        CType(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry)

                    ' For an arc part, the line supplies the segment and the part supplies the
                    ' arc, so up to two hits can be added for this part.
                    NOISSegmentIntersectArc(objLine2.Start, objLine2.End, objTheArc, objIntersect1, objIntersect2, intersectType)


                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect1)
                        geomath_IntersectLineAndPolyline += 1
                    ElseIf intersectType = 2 Then
                        objIntersectionPoints.Add(objIntersect1)
                        objIntersectionPoints.Add(objIntersect2)
                        geomath_IntersectLineAndPolyline += 2
                    End If


                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then

                    Dim theLine As Intergraph.GeoMedia.PBasic.LineGeometry
                    theLine = CType(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry)

                    ' SegmentIntersectSegment reports at most one point here. Only intersectType 1
                    ' is counted, so any other reported type adds nothing.
                    objTheAdvGeoMath.SegmentIntersectSegment(theLine.Start, theLine.End, objLine2.Start, objLine2.End, objIntersect1, intersectType)
                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect1)
                        geomath_IntersectLineAndPolyline += 1
                    End If

                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                    Dim objPolyPoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                                                        CType(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                    ' Each pair of consecutive vertices is tested as a segment against the line. A
                    ' polyline of n points gives n - 1 tests.
                    For lThePolyPartSearch = 1 To objPolyPoly.Points.Count - 1
                        objTheAdvGeoMath.SegmentIntersectSegment(objPolyPoly.Points.Item(lThePolyPartSearch), objPolyPoly.Points.Item(lThePolyPartSearch + 1), objLine2.Start, objLine2.End, objIntersect1, intersectType)
                        If intersectType = 1 Then
                            objIntersectionPoints.Add(objIntersect1)
                            geomath_IntersectLineAndPolyline += 1
                        End If
                    Next
                End If

                ' The service released here is the one created at the top of this pass, so every
                ' pass creates and releases its own instance.
                NOReleaseComObject(objTheAdvGeoMath)
                If Not (TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
                lThePolySearch += 1
            Loop While lThePolySearch <= objCompositeGeom.Count

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_IntersectLineAndPolyline")
        Finally
            ' objGeom is released only if it came out of a composite, and the two result points
            ' are released after the loop.
            If geomCollection = True Then
                NOReleaseComObject(objGeom)
            End If
            objGeom = Nothing
            NOReleaseComObject(objIntersect1)
            objIntersect1 = Nothing
            NOReleaseComObject(objIntersect2)
            objIntersect2 = Nothing
        End Try
    End Function


    'Purpose:
    '   Intersects all VB.NET parts in a composite polyline and polyline geometry
    '   with a line segment.
    'Input:
    '   objStart - the start point if the line segment
    '   objEnd - the end point of the line segment
    '   objPoly - the polyline geometry to intersect with
    '   bExtendLine - enable/disable search in extended segments
    'Output:
    '   geomath_IntersectSegmentAndPolyline = the number of point intersections found
    'Notes:
    '   Error codes:
    '       geomath_IntersectSegmentAndPolyline = -1 -> objStart and/or objEnd is Nothing
    '       geomath_IntersectSegmentAndPolyline = -2 -> objPoly is Nothing
    '       geomath_IntersectSegmentAndPolyline = -4 -> objPoly isn't a CompositePolylineGeometry
    '                                                   or PolylineGeometry
    '       geomath_IntersectSegmentAndPolyline = -5 -> objIntersectionPoints is Nothing
Public Function geomath_IntersectSegmentAndPolyline(ByRef objStart As Intergraph.GeoMedia.PBasic.point, _
                                                    ByRef objEnd As Intergraph.GeoMedia.PBasic.point, _
                                                    ByRef objPoly As Object, _
                                                    ByRef bExtendLine As Boolean, _
                                                    ByRef objIntersectionPoints As Intergraph.GeoMedia.PBasic.Points) As Integer
        Dim geomCollection As Boolean = False
        Dim objGeom As Object = Nothing
        Dim objIntersect As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim objIntersect2 As Intergraph.GeoMedia.AdvGeoMathSvc.point = Nothing
        Dim objTheAdvGeoMath As Intergraph.GeoMedia.AdvGeoMathSvc._AdvGeoMathService = Nothing
        Dim intersectType As Integer

        Dim objCompositeGeom As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        geomath_IntersectSegmentAndPolyline = 0

        Dim lThePolyGeomSearch As Integer
        Dim lThePolyPartSearch As Integer

        Dim sTxt As String

        Try

            sTxt = "start"
            ' A missing start or a missing end both give -1. Unlike the other intersect functions,
            ' objIntersectionPoints (-5) is checked before the geometry type (-4), so a Nothing
            ' collection together with a wrong-type objPoly returns -5.
            If objStart Is Nothing Then
                geomath_IntersectSegmentAndPolyline = -1
                Exit Function
            End If

            If objEnd Is Nothing Then
                geomath_IntersectSegmentAndPolyline = -1
                Exit Function
            End If

            If objPoly Is Nothing Then
                geomath_IntersectSegmentAndPolyline = -2
                Exit Function
            End If

            If objIntersectionPoints Is Nothing Then
                geomath_IntersectSegmentAndPolyline = -5
                Exit Function
            End If

            If geomath_ObjectIsLine(objPoly) = False Then
                geomath_IntersectSegmentAndPolyline = -4
                Exit Function
            End If

            ' Composite parts are indexed from 1. The Exit Do before Loop While stops a plain
            ' geometry after one pass, before objCompositeGeom is read.
            lThePolyGeomSearch = 1
            Do
                sTxt = "CompositePolylineGeometry test 1?"
                If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objCompositeGeom = DirectCast(objPoly, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                    geomCollection = True
                    objGeom = objCompositeGeom.Item(lThePolyGeomSearch)
                Else
                    objGeom = objPoly
                End If

                'Intersecting the geometry types
                sTxt = "Case test"

                ' The service is created lazily on the first pass and shared by all later parts.
                ' It is released once in Finally.
                If objTheAdvGeoMath Is Nothing Then objTheAdvGeoMath = NOCreateComObject("GeoMedia.AdvGeoMathService")

                If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then

                    Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                    DirectCast(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry)

                    sTxt = "Case ArcGeometry"

                    ' For an arc part, the given segment is intersected with the arc, and one or
                    ' two points are added according to intersectType.
                    NOISSegmentIntersectArc(objStart, objEnd, objTheArc, objIntersect, objIntersect2, intersectType)
                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect)
                        geomath_IntersectSegmentAndPolyline += 1
                    ElseIf intersectType = 2 Then
                        objIntersectionPoints.Add(objIntersect)
                        objIntersectionPoints.Add(objIntersect2)
                        geomath_IntersectSegmentAndPolyline += 2
                    End If


                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then

                    Dim objTheLine As Intergraph.GeoMedia.PBasic.LineGeometry = _
                    DirectCast(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry)

                    sTxt = "Case LineGeometry"

                    ' Here the given segment is passed first and the line part second, whereas the
                    ' polyline branch below passes the part's vertices first. Both orders call the
                    ' same SegmentIntersectSegment.
                    objTheAdvGeoMath.SegmentIntersectSegment(objStart, objEnd, objTheLine.Start, objTheLine.End, objIntersect, intersectType)
                    If intersectType = 1 Then
                        objIntersectionPoints.Add(objIntersect)
                        geomath_IntersectSegmentAndPolyline += 1
                    End If

                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                    sTxt = "Case PolylineGeometry"

                    Dim objPolyPoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                        DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                    ' Segments run between consecutive vertices of the part. A polyline of n
                    ' points gives n - 1 segment tests, and a single point gives none.
                    For lThePolyPartSearch = 1 To objPolyPoly.Points.Count - 1

                        sTxt = "Case PolylineGeometry " + CStr(lThePolyPartSearch) + _
                                                "   av " + CStr(objPolyPoly.Points.Count)

                        objTheAdvGeoMath.SegmentIntersectSegment( _
                                            objPolyPoly.Points.Item(lThePolyPartSearch), _
                                            objPolyPoly.Points.Item(lThePolyPartSearch + 1), _
                                            objStart, objEnd, objIntersect, intersectType)
                        sTxt = "Funnet skjæring? " + CStr(intersectType)

                        If intersectType = 1 Then
                            objIntersectionPoints.Add(objIntersect)
                            geomath_IntersectSegmentAndPolyline += 1
                        End If
                    Next
                End If

                sTxt = "CompositePolylineGeometry test 2?"

                If Not (TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
                lThePolyGeomSearch += 1
            Loop While lThePolyGeomSearch <= objCompositeGeom.Count

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_IntersectSegmentAndPolyline")
        Finally
            ' The shared service is released once, after all parts have been processed, together
            ' with any composite part and the result points.
            NOReleaseComObject(objTheAdvGeoMath)
            objTheAdvGeoMath = Nothing
            If geomCollection = True Then
                NOReleaseComObject(objGeom)
            End If
            objGeom = Nothing
            NOReleaseComObject(objIntersect)
            objIntersect = Nothing
            NOReleaseComObject(objIntersect2)
            objIntersect2 = Nothing

        End Try
    End Function





    'Purpose:
    '   Projects a point onto the nearest polyline 
    'Input:
    '   objPoly - the polyline to project against
    '   objPoint - the point you want to project
    'Output:
    '   objProjPoint - the returned projected point
    '   geomath_ProjectPointOnPolyline = 0 -> good call
    '                                    1 -> ambiguous value, one or more projections exist
    '                                         with the same distance to objPoint
    'Notes:
    '   Error codes:
    '       geomath_ProjectPointOnPolyline = -1 -> objPoly is Nothing
    '       geomath_ProjectPointOnPolyline = -2 -> objPoint is Nothing
    '       geomath_ProjectPointOnPolyline = -3 -> can't create objProjPoint
    '       geomath_ProjectPointOnPolyline = -4 -> unknown error
    Public Function geomath_ProjectPointOnPolyline(ByVal objPoly As Object, _
                                                   ByVal objPoint As Intergraph.GeoMedia.PBasic.point, _
                                                   ByRef objProjPoint As Intergraph.GeoMedia.PBasic.point) As Integer

        ' Tracks the closest projection over all parts. Result 0 means the best projection lies
        ' inside a segment, or, for an arc, that the line from the arc origin through it meets the arc.
        ' Result 1 means an endpoint candidate, which is kept only while no 0 result exists.
        Dim objCompositeGeom As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        ' dDist is the distance of the current candidate. dCurDist is the bound a candidate must
        ' beat; it starts at 9999999, so projections at that distance or farther are never taken.
        Dim dDist As Double
        Dim dCurDist As Double

        Dim lPolySearch As Integer
        Dim lVBPartSearch As Integer

        Dim sTxt As String
        Dim geomCollection As Boolean
        Dim objGeom As Object = Nothing
        sTxt = "Før try"
        objCompositeGeom = Nothing
        ' The return value is set just before each check, so an early Exit Function leaves the
        ' matching code. It is -1 for no polyline and -2 for no point. It is -3 when creating
        ' objProjPoint fails, and -3 also remains when no part yields a candidate, for example a
        ' one-point polyline.
        geomath_ProjectPointOnPolyline = -4

        Try
            dCurDist = 9999999

            sTxt = "start"
            geomath_ProjectPointOnPolyline = -1
            If objPoly Is Nothing Then
                Exit Function
            End If

            geomath_ProjectPointOnPolyline = -2
            If objPoint Is Nothing Then
                Exit Function
            End If


            'initializing output point
            geomath_ProjectPointOnPolyline = -3
            ' objProjPoint is always replaced with a new point once both inputs are present, so
            ' whatever the caller passed in is discarded.
            objProjPoint = NOCreateComObject("GeoMedia.Point")


            'examining polyline geometry
            lPolySearch = 1
            Do
                sTxt = "CompositePolylineGeometry test 1 ?"
                ' A part taken from a composite on the previous pass is released before the next
                ' one is fetched. Because geomCollection is False for a plain geometry, the
                ' caller's objPoly is never released.
                If Not (objGeom Is Nothing) And geomCollection = True Then
                    NOReleaseComObject(objGeom)
                    objGeom = Nothing
                End If

                If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objCompositeGeom = DirectCast(objPoly, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                    objGeom = objCompositeGeom.Item(lPolySearch)
                    geomCollection = True
                Else
                    objGeom = objPoly
                    geomCollection = False
                End If

                sTxt = "Case test"
                If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then

                    Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                            DirectCast(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry)

                    Dim objTheCenter As Intergraph.GeoMedia.PBasic.point
                    Dim objTheProjPoint As Intergraph.GeoMedia.PBasic.point
                    Dim dRadius As Double

                    sTxt = "Case ArcGeometry"

                    objTheCenter = objTheArc.Origin


                    ' dRadius here is the distance from the arc's origin to the input point, not
                    ' the arc's radius. It is used to scale the origin-to-point vector down to the
                    ' circle.
                    dRadius = geomath_PointDistance(objTheCenter, objPoint)

                    objTheProjPoint = NOCreateComObject("GeoMedia.Point")

                    ' The projection is the point on the full circle along the ray from the origin
                    ' to objPoint. For origin (0,0), radius 5 and point (6,8), dRadius is 10, the
                    ' projection is (3,4) and dDist is 5. If objPoint sits on the origin, 0/0
                    ' gives NaN coordinates; the NaN distance then fails dDist < dCurDist, so the
                    ' arc part is skipped.
                    objTheProjPoint.X = objTheCenter.X + (objPoint.X - objTheCenter.X) * objTheArc.Radius / dRadius
                    objTheProjPoint.Y = objTheCenter.Y + (objPoint.Y - objTheCenter.Y) * objTheArc.Radius / dRadius

                    dDist = geomath_PointDistance(objTheProjPoint, objPoint)

                    If dDist < dCurDist Then
                        'objProjPoint is closer the objTheProjPoint
                        Dim objInterRes As Intergraph.GeoMedia.PBasic.Points = NOCreateComObject("GeoMedia.Points")
                        ' The segment from the origin out through the projected point to twice the
                        ' radius is tested against this arc part. It meets the circle only at the
                        ' projected point, so one or two hits count as the projection lying on the arc.
                        Dim objTheFarPoint As Intergraph.GeoMedia.PBasic.point = NOCreateComObject("GeoMedia.Point")
                        ' Continuing the example, the projection (3,4) from origin (0,0) gives a
                        ' far point of (6,8). The test segment therefore runs from (6,8) back to
                        ' the origin.
                        objTheFarPoint.X = 2 * objTheProjPoint.X - objTheCenter.X
                        objTheFarPoint.Y = 2 * objTheProjPoint.Y - objTheCenter.Y
                        ' A count of 1 or 2 from the segment test accepts the projection as lying
                        ' on the arc and gives result 0. If the first call does not return 1, the
                        ' test is run again and compared with 2. Otherwise the projection is
                        ' treated like an endpoint candidate with result 1.
                        If geomath_IntersectSegmentAndPolyline(objTheFarPoint, objTheCenter, objGeom, False, objInterRes) = 1 Then
                            'Projection point on an object means that the
                            'projected point has a zero distance from the polyline
                            'if objProjPoint is on the objGeom then uncertainty = 0
                            geomath_ProjectPointOnPolyline = 0
                            dCurDist = dDist
                            objProjPoint.X = objTheProjPoint.X
                            objProjPoint.Y = objTheProjPoint.Y
                        ElseIf geomath_IntersectSegmentAndPolyline(objTheFarPoint, objTheCenter, objGeom, False, objInterRes) = 2 Then
                            geomath_ProjectPointOnPolyline = 0
                            dCurDist = dDist
                            objProjPoint.X = objTheProjPoint.X
                            objProjPoint.Y = objTheProjPoint.Y
                        ElseIf geomath_ProjectPointOnPolyline <> 0 Then
                            'this is the first shortest projection point
                            geomath_ProjectPointOnPolyline = 1
                            ' dCurDist is not updated when the result is 1. Only a 0 result
                            ' tightens the bound that later parts must beat.
                            objProjPoint.X = objTheProjPoint.X
                            objProjPoint.Y = objTheProjPoint.Y
                        End If
                        NOReleaseComObject(objInterRes)
                        objInterRes = Nothing
                        NOReleaseComObject(objTheFarPoint)
                    End If
                    NOReleaseComObject(objTheProjPoint)
                    objTheProjPoint = Nothing
                    NOReleaseComObject(objTheCenter)
                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then

                    Dim objTheLine As Intergraph.GeoMedia.PBasic.LineGeometry = _
                        DirectCast(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry)
                    Dim objTheProjPoint As Intergraph.GeoMedia.PBasic.point

                    sTxt = "Case LineGeometry"

                    ' A GeoMathService is created for this single projection and final-released
                    ' right after it.
                    Dim objTheGOM As Intergraph.GeoMedia.GeoMathSvc.GeoMathService = NOCreateComObject("GeoMedia.GeoMathService")

                    ' The projected point is then compared exactly with the segment's endpoints to
                    ' decide between result 0 and result 1.
                    objTheProjPoint = objTheGOM.ProjectPointToSegment(objTheLine.Start, objTheLine.End, objPoint)
                    NOFinalReleaseComObject(objTheGOM)
                    objTheGOM = Nothing

                    dDist = geomath_PointDistance(objTheProjPoint, objPoint)
                    ' VB's And binds tighter than Or, so the test inside reads (equals start) Or
                    ' (equals end). Coordinates are compared exactly, with no tolerance, so a
                    ' projection a tiny distance away from an endpoint counts as lying inside the
                    ' segment and gives result 0.
                    If dDist < dCurDist Then
                        'objProjPoint is closer the objTheProjPoint
                        'if objProjPoint is on the objGeom then uncertainty = 0
                        If objTheProjPoint.X = objTheLine.Start.X And objTheProjPoint.Y = objTheLine.Start.Y Or objTheProjPoint.X = objTheLine.End.X And objTheProjPoint.Y = objTheLine.End.Y Then
                            'examined line intersects the boundary of the intersections or
                            'touches one of buildings or close to its boundary,
                            'so the answer is ambiguous
                            If geomath_ProjectPointOnPolyline <> 0 Then
                                ' An endpoint candidate is taken only while no inside projection
                                ' has been recorded. Once the result is 0, later endpoint
                                ' candidates are ignored however close they are.
                                geomath_ProjectPointOnPolyline = 1
                                objProjPoint.X = objTheProjPoint.X
                                objProjPoint.Y = objTheProjPoint.Y
                            End If
                        Else
                            'found a better projection point
                            geomath_ProjectPointOnPolyline = 0
                            ' An inside projection always wins over an earlier endpoint candidate,
                            ' as long as it beats the current bound. Its distance becomes the new
                            ' bound.
                            objProjPoint.X = objTheProjPoint.X
                            objProjPoint.Y = objTheProjPoint.Y
                            dCurDist = dDist
                        End If
                    End If
                    NOReleaseComObject(objTheProjPoint)
                    objTheProjPoint = Nothing
                ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
                    ' One GeoMathService serves every segment of this polyline part and is
                    ' final-released after the segment loop.
                    Dim objTheGOM As Intergraph.GeoMedia.GeoMathSvc.GeoMathService = NOCreateComObject("GeoMedia.GeoMathService")
                    Dim objThePoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                            DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                    Dim objThePoints As Intergraph.GeoMedia.PBasic.Points = objThePoly.Points
                    Dim objTheProjPoint As Intergraph.GeoMedia.PBasic.point

                    ' Segments are consecutive vertex pairs. A polyline of n points gives n - 1
                    ' projections, and each projection object is released within its own
                    ' iteration.
                    For lVBPartSearch = 1 To objThePoints.Count - 1

                        objTheProjPoint = objTheGOM.ProjectPointToSegment(objThePoints.Item(lVBPartSearch), objThePoints.Item(lVBPartSearch + 1), objPoint)
                        dDist = geomath_PointDistance(objTheProjPoint, objPoint)

                        ' A point nearest to a shared vertex projects onto that vertex from both
                        ' neighbouring segments. This gives result 1 unless some segment yields an
                        ' inside projection that beats the current bound.
                        If dDist < dCurDist Then
                            'objProjPoint is closer the objTheProjPoint
                            'if objProjPoint is on the objGeom then uncertainty = 0

                            If objTheProjPoint.X = objThePoints.Item(lVBPartSearch).X And objTheProjPoint.Y = objThePoints.Item(lVBPartSearch).Y Or objTheProjPoint.X = objThePoints.Item(lVBPartSearch + 1).X And objTheProjPoint.Y = objThePoints.Item(lVBPartSearch + 1).Y Then
                                'examined line intersects the boundary of the intersections or
                                'touches one of buildings or close to its boundary,
                                'so the answer is ambiguous
                                If geomath_ProjectPointOnPolyline <> 0 Then
                                    geomath_ProjectPointOnPolyline = 1
                                    objProjPoint.X = objTheProjPoint.X
                                    objProjPoint.Y = objTheProjPoint.Y
                                End If
                            Else
                                'found a better projection point
                                geomath_ProjectPointOnPolyline = 0
                                objProjPoint.X = objTheProjPoint.X
                                objProjPoint.Y = objTheProjPoint.Y
                                dCurDist = dDist
                            End If
                        End If
                        If IsNothing(objTheProjPoint) = False Then
                            NOFinalReleaseComObject(objTheProjPoint)
                            objTheProjPoint = Nothing
                        End If
                        NOReleaseComObject(objTheProjPoint)
                        objTheProjPoint = Nothing
                    Next

                    ' The service and the points collection of this part are released before the
                    ' next part is examined.
                    If IsNothing(objTheGOM) = False Then
                        NOFinalReleaseComObject(objTheGOM)
                        objTheGOM = Nothing
                    End If

                    If IsNothing(objThePoints) = False Then
                        NOFinalReleaseComObject(objThePoints)
                        objThePoints = Nothing
                    End If

                    NOReleaseComObject(objThePoints)
                    objThePoints = Nothing
                End If
                sTxt = "CompositePolylineGeometry test 2?"

                'jump out if objPoly isn't a composite polyline geom
                If Not (TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
                ' Only reached for a composite, so objCompositeGeom is set when Loop While
                ' compares the index with its part count.
                lPolySearch += 1
            Loop While lPolySearch <= objCompositeGeom.Count

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & vbLf & sTxt & ex.StackTrace, MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_ProjectPointOnPolyline")
        Finally
            ' This releases the last composite part still held. Earlier parts were released at the
            ' top of each later pass.
            If Not (objGeom Is Nothing) And geomCollection = True Then
                NOReleaseComObject(objGeom)
                objGeom = Nothing
            End If
        End Try
    End Function

    'Purpose:
    '   Intersects a line with a composite polyline or polyline geometry 
    'Input:
    '   objLine - the line doing the intersection
    '   objPoly - the composite polyline or polyline geometry to be intersected
    'Output:
    '   bExtendLine - enables/disables searching in the extensions of segments
    '   objIntersectionPoints - the points filled
    '   geomath_IntersectLineAndGeometryCollection - total number of intersections found
    '
    Public Function geomath_IntersectLineAndGeometryCollection(ByRef objLine As Object, _
                                           ByRef objPoly As Object, _
                                           ByRef bExtendLine As Boolean, _
                                           ByRef objIntersectionPoints As Intergraph.GeoMedia.PBasic.Points) As Integer
        Dim objIntersectionPointsPart As Intergraph.GeoMedia.PBasic.Points
        Try
            ' Returns 0, never a negative code, when objIntersectionPoints is Nothing or when
            ' objPoly is not a GeometryCollection.
            geomath_IntersectLineAndGeometryCollection = 0

            If objIntersectionPoints Is Nothing Then Exit Function

            If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.GeometryCollection Then
                Dim objGeometryCollection As Intergraph.GeoMedia.PBasic.GeometryCollection = _
                DirectCast(objPoly, Intergraph.GeoMedia.PBasic.GeometryCollection)

                Dim i, j As Integer

                For i = 1 To objGeometryCollection.Count
                    ' Each collection item gets its own fresh Points collection. An item that
                    ' fails with a negative code therefore contributes nothing, and its points
                    ' never mix with those of other items.
                    objIntersectionPointsPart = NOCreateObject("GeoMedia.Points")
                    ' Each item goes through geomath_IntersectLineAndPolyline, so objLine must be
                    ' a LineGeometry, and items that are not line-like return a negative code and
                    ' are skipped.
                    If geomath_IntersectLineAndPolyline(objLine, objGeometryCollection.Item(i), bExtendLine, objIntersectionPointsPart) > 0 Then
                        ' Points are copied one by one into the caller's collection. The returned
                        ' total is the sum of the positive per-item counts.
                        For j = 1 To objIntersectionPointsPart.Count
                            objIntersectionPoints.Add(objIntersectionPointsPart.Item(j))
                            geomath_IntersectLineAndGeometryCollection += 1
                        Next
                    End If
                    objIntersectionPointsPart = Nothing
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NoVegSkjerFyll.NOGeometryMath.geomath_IntersectLineAndGeometryCollection")

        Finally
            objIntersectionPointsPart = Nothing
        End Try

    End Function


    '   Purpose:    To remove the duplicate points from the Points collection.
    '               The points are removed if the difference in their X & Y coordinates
    '               is less than the dTolerance provided.
    '   Inputs:     A Points collection 'objPoints'
    '                A difference tolerance 'dTollerance' 
    '   Outputs:    None
    '   Returns:    Nothing
    Public Sub geomath_RemoveDuplicatePoints(ByRef objPoints As Intergraph.GeoMedia.PBasic.Points, ByRef dTollerance As Double)
        Dim bIsDup As Boolean
        Dim i, j As Integer
        Dim objPoint1, objPoint2 As Intergraph.GeoMedia.PBasic.point

        Try
            ' i advances only when the current point is kept. After Remove(i) the next point
            ' shifts into index i and is examined without incrementing. Example with tolerance
            ' 0.01 and points (0,0), (0.005,0.003), (1,1): the second point is within 0.01 of the
            ' first on both axes and is removed; the third is then compared with (0,0) only and
            ' kept.
            i = 1
            While (i <= objPoints.Count)

                objPoint1 = objPoints.Item(i)
                bIsDup = False

                'Check for points with similar values that were added eariler
                For j = 1 To i - 1
                    ' Only earlier points are compared, and all of them have already survived, so
                    ' the first point of each cluster is the one kept.
                    objPoint2 = objPoints.Item(j)

                    ' Both axis differences must be strictly below the tolerance. A difference
                    ' exactly equal to it keeps the point, and a tolerance of 0 or less removes
                    ' nothing.
                    If Math.Abs(objPoint2.X - objPoint1.X) < (dTollerance) _
                        And Math.Abs(objPoint2.Y - objPoint1.Y) < (dTollerance) _
                        Then bIsDup = True

                    NOReleaseComObject(objPoint2)
                    objPoint2 = Nothing
                Next
                NOReleaseComObject(objPoint1)
                objPoint1 = Nothing

                ' Removing the point shortens the collection, so the While condition is re-read
                ' against the new count on the next pass.
                If bIsDup Then
                    'delete the current point
                    objPoints.Remove(i)
                Else
                    i += 1
                End If

            End While

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "NoVegSkjerFyll.NOGeometryMath.geomath_RemoveDuplicatePoints")
        End Try
    End Sub

    ' Purpose:  To find the distance between 2 points
    ' Inputs:   Two points
    ' Outputs:  None
    ' Returns:  Distance as Double
    Public Function geomath_PointDistance(ByRef objPoint1 As Intergraph.GeoMedia.PBasic.point, _
                                          ByRef objPoint2 As Intergraph.GeoMedia.PBasic.point) As Double
        Dim dDist As Double = 0

        Try

            ' This is the plain 2D Euclidean distance, and Z is ignored. For (0,0) and (3,4) the
            ' sum of squares is 25 and the result is 5.
            dDist = (objPoint1.X - objPoint2.X) * (objPoint1.X - objPoint2.X) + _
                    (objPoint1.Y - objPoint2.Y) * (objPoint1.Y - objPoint2.Y)
            dDist = Math.Sqrt(dDist)

            geomath_PointDistance = dDist

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " NOGeometryMath.geomath_PointDistance")
            ' If reading a coordinate throws, for example on a Nothing point, the message is shown
            ' and the value reached so far, 0, is returned.
            geomath_PointDistance = dDist
        End Try

    End Function
    'Purpose:
    '   Finds the minimal distance between two polyline geometries
    'Input:
    '   geo1 - one polyline geometry
    '   geo2 - another polyline geometry
    '   onlyEndPoints - would you like to find the distance for endpoints
    '                   or all points in the Points collection?
    ' Returns:
    '   Minimal distance between two geometries
    '
    Public Function geomath_MinPointDistanceGeo(ByVal geo1 As Object, ByVal geo2 As Object, ByVal onlyEndPoints As Boolean,
                                                 ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Double
        'This function is used when we have 2 geometries as an input
        geomath_MinPointDistanceGeo = -1

        Dim iFor As Integer
        Dim jFor As Integer
        Dim points1 As Intergraph.GeoMedia.PBasic.Points
        Dim points2 As Intergraph.GeoMedia.PBasic.Points
        Dim point1 As Intergraph.GeoMedia.PBasic.point
        Dim minDist As Double
        ' -1 means that no pair has been measured yet. The ElseIf branch below takes the very
        ' first pair; after that only strictly smaller distances replace it, so on ties the
        ' earliest pair wins. If either polyline has no points, the result stays -1.
        Dim newMinDist As Double = -1
        Dim point2 As Intergraph.GeoMedia.PBasic.point
        Dim dist As Double
        Dim point3 As Intergraph.GeoMedia.PBasic.point
        Dim point4 As Intergraph.GeoMedia.PBasic.point
        Dim dist2 As Double

        Try
            ' Only two PolylineGeometry inputs are handled. Any other combination returns -1 and
            ' leaves x1, y1, x2 and y2 untouched.
            If TypeOf geo1 Is Intergraph.GeoMedia.PBasic.PolylineGeometry And _
               TypeOf geo2 Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                points1 = DirectCast(geo1, Intergraph.GeoMedia.PBasic.PolylineGeometry).Points
                points2 = DirectCast(geo2, Intergraph.GeoMedia.PBasic.PolylineGeometry).Points

                minDist = 0
                If onlyEndPoints = False Then
                    ' All vertex pairs are compared, so polylines of 3 and 4 points give 12
                    ' distances. Only vertices are measured, not points along the segments.
                    For iFor = 1 To points1.Count
                        point1 = points1.Item(iFor)
                        For jFor = 1 To points2.Count
                            point2 = points2.Item(jFor)
                            dist = geomath_PointDistance(point1, point2)
                            ' The first condition replaces an existing minimum with a smaller one.
                            ' The ElseIf seeds the minimum from the first pair, while newMinDist
                            ' is still -1. In both cases the pair's coordinates are written to the
                            ' ByRef outputs.
                            If dist < newMinDist And newMinDist > -1 Then
                                newMinDist = dist
                                x1 = point1.X
                                y1 = point1.Y
                                x2 = point2.X
                                y2 = point2.Y
                            ElseIf newMinDist < 0 Then
                                newMinDist = dist
                                x1 = point1.X
                                y1 = point1.Y
                                x2 = point2.X
                                y2 = point2.Y
                            End If
                            NOReleaseComObject(point2)
                            point2 = Nothing
                        Next
                        NOReleaseComObject(point1)
                        point1 = Nothing
                    Next
                Else
                    ' Step Count-1 visits only the first and last vertex: for 5 points iFor is 1
                    ' and 5, and for 2 points it is 1 and 2. A single point is visited once.
                    For iFor = 1 To points1.Count Step Math.Max(points1.Count - 1, 1)
                        point3 = points1.Item(iFor)
                        ' The same first-and-last stepping is applied to the second polyline, so
                        ' at most four distances are computed: start-start, start-end, end-start
                        ' and end-end.
                        For jFor = 1 To points2.Count Step Math.Max(points2.Count - 1, 1)
                            point4 = points2.Item(jFor)
                            dist2 = geomath_PointDistance(point3, point4)
                            If dist2 < newMinDist And newMinDist > -1 Then
                                newMinDist = dist2
                                x1 = point3.X
                                y1 = point3.Y
                                x2 = point4.X
                                y2 = point4.Y
                            ElseIf newMinDist < 0 Then
                                newMinDist = dist2
                                x1 = point3.X
                                y1 = point3.Y
                                x2 = point4.X
                                y2 = point4.Y
                            End If
                            NOReleaseComObject(point4)
                            point4 = Nothing
                        Next
                        NOReleaseComObject(point3)
                        point3 = Nothing
                    Next
                End If

                'Return the smallest distance found
                geomath_MinPointDistanceGeo = newMinDist
                ' The points collections are released only on the polyline path, since that is the
                ' only path that fetches them.
                NOReleaseComObject(points1)
                points1 = Nothing
                NOReleaseComObject(points2)
                points2 = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace)
        End Try
    End Function


    Public Function geomath_GetHelperPoint90(ByVal objGeomIn As Object, _
                                             ByVal dDist As Double, _
                                             ByVal bLeft As Boolean, _
                                             ByVal objPointOut As Intergraph.GeoMedia.PBasic.point) As Integer
        'Purpose:
        '   Find a point perpendicular to the line with a given distance.
        'Input:
        '   objGeomIn - the line or arc geometry (polyline not implemented yet)
        '   dDist - distance from geom to objPointOut
        '   bLeft - True do found point 90 deg to left looking forward
        '           False find point to the right
        'Output:
        '   objPointOut - The returned point
        '   geomath_GetHelperPoint90 = Zero for Success
        'Notes:
        '   Error codes:
        '       geomath_GetHelperPoint90 = -1 -> no geometry on input
        '       geomath_GetHelperPoint90 = -2 -> object is not supported
        '       geomath_GetHelperPoint90 = -3 -> unknown error
        '       geomath_GetHelperPoint90 = -4 -> no point on output
        On Error GoTo geomath_GetHelperPoint90_err

        Dim dAngle, dAngleBegin, dAngleEnd As Double
        Dim dXStart, dYStart, dXEnd, dYEnd As Double
        Dim dMidX, dMidY As Double
        Dim objGeomCheck As Object
        ' The GeoMathService instance supplies only the PI and PIOver2 constants here. It is
        ' released at the exit label on every path.
        Dim geomath As New Intergraph.GeoMedia.GeoMathSvc.GeoMathService
        Dim sTxt As String

        sTxt = "Start"
        ' A result code is assigned in every branch below. Errors jump to the handler, which shows
        ' the message together with sTxt, the last step reached, and then resumes at the exit
        ' label.
        If objGeomIn Is Nothing Then
            geomath_GetHelperPoint90 = -1
        Else
            If geomath_ObjectIsLine(objGeomIn) = False Then
                geomath_GetHelperPoint90 = -2
            Else
                sTxt = "Composit sjekk 1"
                ' Only the first part of a composite is used. For a composite of a line followed
                ' by an arc, the helper point is therefore placed beside the line.
                If TypeOf objGeomIn Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                    objGeomCheck = DirectCast(objGeomIn, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry).Item(1)
                Else
                    objGeomCheck = objGeomIn
                End If

                sTxt = "Case type test"
                ' Composites and plain geometries meet the same type tests here, because
                ' objGeomCheck already holds either the first part or the input itself.
                If TypeOf objGeomCheck Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
                    ' We assume a circular arc geometry
                    Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                        DirectCast(objGeomCheck, Intergraph.GeoMedia.PBasic.ArcGeometry)

                    sTxt = "ArcGeometry"
                    dXStart = objTheArc.Start.X
                    dYStart = objTheArc.Start.Y
                    dXEnd = objTheArc.End.X
                    dYEnd = objTheArc.End.Y
                    With objTheArc.Origin
                        ' Both angles come from geomath_atan2, whose range runs from -PI/2 to
                        ' 3PI/2. Example: origin (0,0), start direction (-1,-1) at 5PI/4 and end
                        ' direction (1,-1) at -PI/4. They differ by 3PI/2, so the mean PI/2 is
                        ' turned to 3PI/2, which points downward between the two ends.
                        dAngleBegin = geomath_DirectionAngle(.X, .Y, dXStart, dYStart)
                        dAngleEnd = geomath_DirectionAngle(.X, .Y, dXEnd, dYEnd)
                    End With
                    'Har fått ny huskeregel for å finne punkt på buelengde
                    dAngle = (dAngleBegin + dAngleEnd) / 2
                    ' Directions more than PI apart straddle the jump in geomath_atan2's range, so
                    ' their plain mean points away from the arc and is turned back.
                    If Math.Abs(dAngleBegin - dAngleEnd) > geomath.PI Then dAngle = dAngle + geomath.PI

                    ' For an arc, bLeft means outside the circle (radius plus dDist) and False
                    ' means toward the origin (radius minus dDist), whatever direction the arc
                    ' runs. Example: origin (0,0), radius 10, ends at angles 0 and PI/2, dDist 2:
                    ' dAngle is PI/4 and the left point is about (8.49, 8.49). A dDist larger than
                    ' the radius puts the right point past the origin.
                    If bLeft = True Then
                        objPointOut.X = objTheArc.Origin.X + (objTheArc.Radius + dDist) * Math.Cos(dAngle)
                        objPointOut.Y = objTheArc.Origin.Y + (objTheArc.Radius + dDist) * Math.Sin(dAngle)
                    Else
                        objPointOut.X = objTheArc.Origin.X + (objTheArc.Radius - dDist) * Math.Cos(dAngle)
                        objPointOut.Y = objTheArc.Origin.Y + (objTheArc.Radius - dDist) * Math.Sin(dAngle)
                    End If

                    geomath_GetHelperPoint90 = 0

                Else
                    'Find the angle for the given segment
                    If TypeOf objGeomCheck Is Intergraph.GeoMedia.PBasic.LineGeometry Then
                        ' A line contributes its two endpoints directly as the segment that the
                        ' helper point is placed beside.
                        Dim objTheLine As Intergraph.GeoMedia.PBasic.LineGeometry = DirectCast(objGeomCheck, Intergraph.GeoMedia.PBasic.LineGeometry)
                        sTxt = "LineGeometry"
                        With objTheLine
                            dXStart = .Start.X
                            dYStart = .Start.Y
                            dXEnd = .End.X
                            dYEnd = .End.Y
                        End With
                    ElseIf TypeOf objGeomCheck Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
                        ' Only the first segment of a polyline, vertices 1 and 2, is used. The
                        ' helper point sits beside that segment's midpoint, whatever the rest of
                        ' the polyline does.
                        Dim objThePoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = DirectCast(objGeomCheck, Intergraph.GeoMedia.PBasic.PolylineGeometry)
                        sTxt = "PolylineGeometry"
                        With objThePoly.Points
                            dXStart = .Item(1).X
                            dYStart = .Item(1).Y
                            dXEnd = .Item(2).X
                            dYEnd = .Item(2).Y
                        End With
                    Else
                        ' Nope don't evaluate the geometry can find the angle
                        sTxt = "else"
                        ' Jumping to the exit label skips the point calculation but still releases
                        ' the service.
                        geomath_GetHelperPoint90 = -3
                        GoTo geomath_GetHelperPoint90_exit
                    End If

                    sTxt = "retningsvinkel"
                    'Find the angle for the given segment
                    dAngle = geomath_DirectionAngle(dXStart, dYStart, dXEnd, dYEnd)

                    sTxt = "Valg av side"
                    'Find the angle perpendicular to the line
                    If bLeft = True Then
                        ' Angles run counter-clockwise from the X axis. Adding a quarter turn
                        ' therefore points to the left of the travel direction, and subtracting
                        ' one points to the right.
                        dAngle = dAngle + geomath.PIOver2
                    Else
                        dAngle = dAngle - geomath.PIOver2
                    End If

                    ' The input angle lies between -PI/2 and 3PI/2, and the shift is PI/2, so one
                    ' correction in either direction is enough to bring it back into 0..2PI.
                    If dAngle < 0 Then
                        dAngle = dAngle + geomath.PI * 2
                    End If
                    If dAngle > geomath.PI * 2 Then
                        dAngle = dAngle - geomath.PI * 2
                    End If

                    'Now lets find a point on the line produced midway
                    dMidX = (dXStart + dXEnd) / 2
                    ' Example: start (0,0), end (10,0), dDist 3. The direction is 0 and the
                    ' midpoint is (5,0). Left uses PI/2 and gives (5,3). Right uses -PI/2, folded
                    ' to 3PI/2, and gives (5,-3).
                    dMidY = (dYStart + dYEnd) / 2

                    sTxt = "Setter punkt"
                    'Move the mid point the distance perpendicular to the line
                    objPointOut.X = dMidX + dDist * Math.Cos(dAngle)
                    objPointOut.Y = dMidY + dDist * Math.Sin(dAngle)

                    geomath_GetHelperPoint90 = 0

                End If

            End If

        End If

' Both the normal path and the error handler (through Resume) end here, so the service is released
' exactly once on every path.
geomath_GetHelperPoint90_exit:
        NOReleaseComObject(geomath)
        Exit Function

geomath_GetHelperPoint90_err:
        MsgBox(Err.Description & "  " & sTxt, , "NOGeometryMath.GetHelperPoint90")
        Resume geomath_GetHelperPoint90_exit

    End Function

    ' Purpose:  Finds the direction angle (radian) of the line formed by
    '           the input start and end points
    ' Inputs:   StartX, StartY, EndX, EndY all as Double
    ' Outputs:  None
    ' Returns:  Direction angle as Double
    Public Function geomath_DirectionAngle(ByVal dStartX As Double, ByVal dStartY As Double, ByVal dEndX As Double, ByVal dEndY As Double) As Double

        On Error GoTo geomath_DirectionAngle_err
        Dim dDeltaX, dDeltaY As Double
        ' The direction is measured from start to end, counter-clockwise from the +X axis. For
        ' (0,0) to (0,5) it is PI/2, and for (0,0) to (-3,0) it is PI.
        dDeltaX = dEndX - dStartX
        dDeltaY = dEndY - dStartY

        ' geomath_atan2 takes the X delta first, the reverse of Math.Atan2's order. If an error
        ' occurs, the handler below shows it and the function returns 0.
        Return (geomath_atan2(dDeltaX, dDeltaY))
geomath_DirectionAngle_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_DirectionAngle")

    End Function

    ' Purpose:  Function that checks for the equality of two numbers
    ' Inputs:   Two Numbers to check for difference
    ' Outputs:  NOne
    ' Returns:  True if numbers are equal, False otherwise
    Public Function geomath_IsEqual(ByVal dNum1 As Double, ByVal dNum2 As Double) As Boolean
        Dim dDiff As Double
        ' The absolute difference is compared strictly with eps, so 1.0 and 1.0004 are equal while
        ' 1.0 and 1.001 are not.
        dDiff = dNum1 - dNum2
        If dDiff < 0 Then dDiff = -dDiff
        If dDiff < eps Then
            geomath_IsEqual = True
        Else
            geomath_IsEqual = False
        End If
    End Function

    ' Purpose:  Calculates the direction angle (radians) of a segment defined 
    '           by DeltaX and DeltaY 
    ' Inputs:   DeltaX and DeltaY as Double
    ' Outputs:  None
    ' Returns:  Direction angle as Double
    Public Function geomath_atan2(ByVal dDeltaX As Double, ByVal dDeltaY As Double) As Double

        On Error GoTo geomath_atan2_err

        Dim dTheta As Double
        Dim objTheGOM As New Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        ' Both deltas within eps of zero mean that the two points coincide, and 0 is returned
        ' instead of an undefined direction.
        If geomath_IsEqual(dDeltaX, 0) And geomath_IsEqual(dDeltaY, 0) Then
            geomath_atan2 = 0
        ElseIf dDeltaX = 0 Then
            ' vertical
            If dDeltaY < 0 Then
                ' A downward vertical gives 3PI/2, not -PI/2, so an exactly vertical result is
                ' either PI/2 or 3PI/2. This test is exact, so a tiny nonzero dDeltaX goes to the
                ' Atan branch instead.
                geomath_atan2 = objTheGOM.PIOver2 + objTheGOM.PI
            Else
                geomath_atan2 = objTheGOM.PIOver2
            End If
        Else
            ' Math.Atan returns a value between -PI/2 and PI/2, which already covers dDeltaX > 0.
            ' For dDeltaX < 0, PI is added. Example: (-1, 1) gives -PI/4 + PI = 3PI/4, while (1,
            ' -1) stays at -PI/4.
            dTheta = Math.Atan(dDeltaY / dDeltaX)
            If dDeltaX < 0 Then
                geomath_atan2 = dTheta + objTheGOM.PI
            Else
                geomath_atan2 = dTheta
            End If
        End If

geomath_atan2_exit:
        ' This runs after both the normal path and the error handler, so the service created at
        ' the top is always released.
        NOReleaseComObject(objTheGOM)
        Exit Function

geomath_atan2_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_atan2")
        Resume geomath_atan2_exit

    End Function

    'Purpose:
    '   Projects to points onto the nearest polygon
    'Input:
    '   objPoly - the polyline to project against
    '   objPoint - the point you want to project
    'Output:
    '   objProjPoint1 - the first returned projected point
    '   objProjPoint2 - the second returned projected point (if any)
    '   geomath_ProjectTwoPointsOnPolygon = 0 -> call is good
    'Notes:
    '   Error codes:
    '       geomath_ProjectPointOnPolygon = -1 -> objPoly is Nothing
    '       geomath_ProjectPointOnPolygon = -2 -> objPoint is Nothing
    '       geomath_ProjectPointOnPolygon = -3 -> objProjPoint1 or objProjPoint2 is Nothing
    '       geomath_ProjectPointOnPolygon = -4 -> objPoly isn't a polygon geometry
    Public Function geomath_ProjectTwoPointsOnPolygon(ByVal objPoly As Object, _
                                               ByVal objPoint As Intergraph.GeoMedia.PBasic.point, _
                                               ByRef objProjPoint1 As Intergraph.GeoMedia.PBasic.point, _
                                               ByRef objProjPoint2 As Intergraph.GeoMedia.PBasic.point) As Integer
        On Error GoTo geomath_ProjectTwoPointsOnPolygon_err

        Dim objTheProjPoint As New Intergraph.GeoMedia.PBasic.point
        Dim objThePoints As New Intergraph.GeoMedia.PBasic.Points
        Dim objTheAdvGeoMath As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim lVBPartSearch, iRet As Integer
        Dim dDist, dCurDist1, dCurDist2 As Double
        Dim sTxt As String
        Dim objThePoly As Intergraph.GeoMedia.PBasic.PolygonGeometry


        ' Both bounds start at 9999999. A first candidate must beat that value, and projections at
        ' that distance or farther are never taken.
        dCurDist1 = 9999999
        dCurDist2 = 9999999

        sTxt = "start"
        ' iRet is set before each check, so jumping to the exit label returns the matching code:
        ' -1 for no polygon, -2 for no point, -4 for a non-polygon.
        iRet = -1
        If objPoly Is Nothing Then
            GoTo geomath_ProjectTwoPointsOnPolygon_exit
        End If

        iRet = -2
        If objPoint Is Nothing Then
            GoTo geomath_ProjectTwoPointsOnPolygon_exit
        End If

        iRet = -4
        If Not TypeOf objPoly Is Intergraph.GeoMedia.PBasic.PolygonGeometry Then
            GoTo geomath_ProjectTwoPointsOnPolygon_exit
        End If

        ' -3 stays as the result until a second candidate is recorded. A polygon with only two
        ' stored vertices, one segment, ends with -3 even though objProjPoint1 was filled.
        iRet = -3

        objThePoly = DirectCast(objPoly, Intergraph.GeoMedia.PBasic.PolygonGeometry)

        ' Fresh points are always assigned to both outputs, replacing whatever objects the caller
        ' passed in.
        objProjPoint1 = New Intergraph.GeoMedia.PBasic.point
        objProjPoint2 = New Intergraph.GeoMedia.PBasic.point
        ' Segments run between consecutive stored vertices, from 1-2 up to (n-1)-n, and each is
        ' projected onto independently.
        For lVBPartSearch = 1 To objThePoly.Points.Count - 1
            objTheProjPoint = objTheAdvGeoMath.ProjectPointToSegment(objThePoly.Points.Item(lVBPartSearch), _
                objThePoly.Points.Item(lVBPartSearch + 1), objPoint)
            dDist = geomath_PointDistance(objTheProjPoint, objPoint)
            ' A new nearest projection pushes the old nearest down to second place. Example with
            ' segment distances 5, 3, 4: after the first segment the nearest is 5; the second
            ' makes 3 the nearest and 5 the second, with iRet 0; the third replaces the second
            ' with 4.
            If dDist < dCurDist1 Then
                'found the first point 
                If dCurDist1 < 9999998 Then
                    objProjPoint2.X = objProjPoint1.X
                    objProjPoint2.Y = objProjPoint1.Y
                    dCurDist2 = dCurDist1
                    iRet = 0
                End If
                objProjPoint1.X = objTheProjPoint.X
                objProjPoint1.Y = objTheProjPoint.Y

                dCurDist1 = dDist
            ElseIf dDist < dCurDist2 Then
                'found the second point
                objProjPoint2.X = objTheProjPoint.X
                objProjPoint2.Y = objTheProjPoint.Y

                dCurDist2 = dDist
                iRet = 0
            End If

        Next
geomath_ProjectTwoPointsOnPolygon_exit:
        ' Reached on every path, including after the error handler resumes. iRet is returned as it
        ' stood, so an error in the loop returns the last code set.
        NOReleaseComObject(objTheProjPoint)
        NOReleaseComObject(objThePoints)
        NOReleaseComObject(objTheAdvGeoMath)
        Return (iRet)

geomath_ProjectTwoPointsOnPolygon_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ProjectTwoPointsOnPolygon")
        Resume geomath_ProjectTwoPointsOnPolygon_exit
    End Function

    'Purpose:
    '   Finds the nearest point of the given polyline geometry
    '   which is the nearest to the given search point
    'Input:
    '   objPoly - the composite polyline geometry or polyline geometry
    '   objSearchPoint - the point geometry
    'Output:
    '   geomath_FindNearestPoint - the closest point of
    '                              all VB-parts in objPoly
    'Notes:
    '   if error occurred then the function returns Nothing
    Public Function geomath_FindNearestPoint(ByVal objPoly As Object, _
                                             ByVal objSearchPoint As Intergraph.GeoMedia.PBasic.point) As Intergraph.GeoMedia.PBasic.point
        On Error GoTo geomath_FindNearestPoint_Err

        Dim geomath As New Intergraph.GeoMedia.GeoMathSvc.GeoMathService
        Dim lThePolySearch As Integer
        Dim lThePolyPartSearch As Integer
        Dim sTxt As String
        Dim objGeom As Object = Nothing
        Dim dist As Double
        Dim minDist As Double
        Dim geomComposite As Intergraph.GeoMedia.PBasic.CompositePolylineGeometry = Nothing
        Dim nearestPoint As Intergraph.GeoMedia.PBasic.point = Nothing

        ' Returns Nothing for missing inputs. It also returns Nothing when no vertex lies within
        ' 9999999 of the search point.
        If objPoly Is Nothing Then GoTo geomath_FindNearestPoint_exit
        If objSearchPoint Is Nothing Then GoTo geomath_FindNearestPoint_exit
        minDist = 9999999

        ' Composite parts are indexed from 1. The Exit Do for a plain geometry runs before Loop
        ' While reads geomComposite.
        lThePolySearch = 1
        geomath.PositionalTolerance = 0.01

        Do
            sTxt = "CompositePolylineGeometry test 1?"

            If TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
                geomComposite = DirectCast(objPoly, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                objGeom = geomComposite.Item(lThePolySearch)
            Else
                objGeom = objPoly
            End If

            'Intersecting the geometry types
            sTxt = "Case test"
            ' For an arc only the two endpoints are candidates, so a point along the curve that is
            ' closer to the search point is never returned.
            If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then

                Dim objTheArc As Intergraph.GeoMedia.PBasic.ArcGeometry = _
                DirectCast(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry)

                sTxt = "Case ArcGeometry"

                'start
                dist = geomath_PointDistance(objTheArc.Start, objSearchPoint)
                If dist < minDist Then
                    nearestPoint = objTheArc.Start
                    minDist = dist
                End If

                'end
                dist = geomath_PointDistance(objTheArc.End, objSearchPoint)
                If dist < minDist Then
                    nearestPoint = objTheArc.End
                    minDist = dist
                End If


            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then

                Dim objTheline As Intergraph.GeoMedia.PBasic.LineGeometry = _
                    DirectCast(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry)

                sTxt = "Case LineGeometry"

                'start
                dist = geomath_PointDistance(objTheline.Start, objSearchPoint)
                If dist < minDist Then
                    nearestPoint = objTheline.Start
                    minDist = dist
                End If

                'end
                dist = geomath_PointDistance(objTheline.End, objSearchPoint)
                If dist < minDist Then
                    nearestPoint = objTheline.End
                    minDist = dist
                End If


            ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then

                Dim objThePoly As Intergraph.GeoMedia.PBasic.PolylineGeometry = _
                    DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry)

                sTxt = "Case PolylineGeometry"

                ' Each pass measures vertex i and vertex i+1, so inner vertices are measured
                ' twice; only strictly smaller distances replace the best, so the second visit
                ' never changes the result, and ties keep the earlier vertex. A polyline with a
                ' single vertex adds nothing.
                For lThePolyPartSearch = 1 To objThePoly.Points.Count - 1

                    dist = geomath_PointDistance(objThePoly.Points.Item(lThePolyPartSearch), objSearchPoint)
                    If dist < minDist Then
                        nearestPoint = objThePoly.Points.Item(lThePolyPartSearch)
                        minDist = dist
                    End If
                    dist = geomath_PointDistance(objThePoly.Points.Item(lThePolyPartSearch + 1), objSearchPoint)
                    If dist < minDist Then
                        nearestPoint = objThePoly.Points.Item(lThePolyPartSearch + 1)
                        minDist = dist
                    End If

                Next
            End If

            sTxt = "CompositePolylineGeometry test 2?"
            'not composite so we don't have to search more
            If Not (TypeOf objPoly Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry) Then Exit Do
            lThePolySearch += 1
        Loop While lThePolySearch <= geomComposite.Count


geomath_FindNearestPoint_exit:
        ' A plain objPoly is the caller's own geometry, so only a composite's part is released.
        If Not objGeom Is objPoly Then NOReleaseComObject(objGeom)
        NOReleaseComObject(geomath)
        ' This is the nearest vertex found over all parts, or Nothing if the inputs were missing
        ' or an error stopped the search before any vertex was taken.
        geomath_FindNearestPoint = nearestPoint


        Exit Function
geomath_FindNearestPoint_Err:
        MsgBox(Err.Description, , "NOTangentCircle.NOGeometryMath.geomath_FindNearestPoint")
        Resume geomath_FindNearestPoint_exit

    End Function

    'Purpose:
    '   Finds the middlepoint of arc or circle
    'Input:
    '   objStart, objEnd - the arc start and end points
    '   dRadius - the arc radius
    'Output:
    '   geomath_GetArcMidpoint - the arc central point
    'Notes:
    '   If error occurred then the function returns Nothing 
    Public Function geomath_GetArcMidpoint(ByVal objStart As Intergraph.GeoMedia.PBasic.point, _
                                           ByVal objEnd As Intergraph.GeoMedia.PBasic.point, _
                                           ByVal dRadius As Double) As Intergraph.GeoMedia.PBasic.point

        Dim objTheADVGeoMathSvc As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim objResArcInfo As Intergraph.GeoMedia.PBasic.point = Nothing
        Dim objResVector As Intergraph.GeoMedia.PBasic.Vector

        On Error GoTo geomath_GetArcMidpoint_err
        Dim objArcInfo As Intergraph.GeoMedia.PBasic.point = Nothing
        Dim objVector As Intergraph.GeoMedia.PBasic.Vector
        Dim objArcCenter As Intergraph.GeoMedia.PBasic.point
        Dim objArcMid As Intergraph.GeoMedia.PBasic.point
        Dim objBegin As Intergraph.GeoMedia.PBasic.point
        Dim objCurrPoint As Intergraph.GeoMedia.PBasic.point
        Dim dChordLen As Double

        ' These points and the vector are created before the service calls so that they exist as
        ' objects to be filled. Each one is released at the exit label.
        objArcCenter = New Intergraph.GeoMedia.PBasic.point
        objArcInfo = New Intergraph.GeoMedia.PBasic.point
        objVector = New Intergraph.GeoMedia.PBasic.Vector

        objBegin = New Intergraph.GeoMedia.PBasic.point
        objCurrPoint = New Intergraph.GeoMedia.PBasic.point


        objCurrPoint.X = 0
        objCurrPoint.Y = -1
        objCurrPoint.Z = 0


        ' The chord length, centre and vector produced here are passed unchanged into
        ' GetArcMidPoint, together with dRadius, which is used only in that second call.
        objTheADVGeoMathSvc.GetArcChordInfo(objStart, objEnd, objTheADVGeoMathSvc.ZAxis, False, dChordLen, objArcCenter, objVector)
        objArcMid = objTheADVGeoMathSvc.GetArcMidPoint(dRadius, False, dChordLen, objArcCenter, objVector, objCurrPoint)


' Every temporary is released on both the normal and the error path. objArcMid is returned to the
' caller; if either service call fails, it was never assigned and Nothing is returned.
geomath_GetArcMidpoint_exit:
        NOReleaseComObject(objTheADVGeoMathSvc)
        objTheADVGeoMathSvc = Nothing
        NOReleaseComObject(objArcInfo)
        objArcInfo = Nothing
        NOReleaseComObject(objVector)
        objVector = Nothing
        NOReleaseComObject(objArcCenter)
        objArcCenter = Nothing
        NOReleaseComObject(objBegin)
        objBegin = Nothing
        NOReleaseComObject(objCurrPoint)
        objCurrPoint = Nothing

        Return (objArcMid)

geomath_GetArcMidpoint_err:
        MsgBox(Err.Description, , "NOTangentCircle.NOGeometryMath.geomath_GetArcMidpoint")
        Resume geomath_GetArcMidpoint_exit

    End Function

    'Purpose:
    '   Reorder a linestring from the end to the beginning
    'Input:
    '   the geometry to reorder
    'Returned:
    '   The geometry in the new order or Nothing if an error occured

    Public Function geomath_ReorderObject(ByVal objGeom As Object) As Object
        On Error GoTo geomath_ReorderObject_err
        Dim lPointer As Integer
        Dim objNewGeom As Object = Nothing
        geomath_ReorderObject = Nothing
        ' Lines, polylines, arcs and polygons are reversed in place, so the argument object itself
        ' is changed and then returned. A composite is rebuilt as a new composite instead.
        If TypeOf objGeom Is Intergraph.GeoMedia.PBasic.LineGeometry Then
            Return geomath_ReorderLineGeometry(DirectCast(objGeom, Intergraph.GeoMedia.PBasic.LineGeometry))
        ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
            Return geomath_ReorderPolylineGeometry(DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolylineGeometry))
        ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
            Return geomath_ReorderArcGeometry(DirectCast(objGeom, Intergraph.GeoMedia.PBasic.ArcGeometry))
        ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
            ' Parts are added from last to first, and each part is itself reversed through this
            ' same function. A composite of line A then polyline B becomes reversed B then
            ' reversed A.
            objNewGeom = NOCreateObject("GeoMedia.CompositePolylineGeometry")
            With DirectCast(objGeom, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                For lPointer = .Count To 1 Step -1
                    DirectCast(objNewGeom, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry).Add(geomath_ReorderObject(.Item(lPointer)))
                Next
            End With
            geomath_ReorderObject = objNewGeom
            objNewGeom = Nothing
        ElseIf TypeOf objGeom Is Intergraph.GeoMedia.PBasic.PolygonGeometry Then
            Return geomath_ReorderPolygonGeometry(DirectCast(objGeom, Intergraph.GeoMedia.PBasic.PolygonGeometry))
        Else
            ' An unsupported type shows a message and returns Nothing.
            MsgBox("Illegal geometry type ", MsgBoxStyle.OkOnly, "NOGeometryMath.geomath_ReorderObject")
            Exit Function
        End If

geomath_ReorderObject_Exit:
        Exit Function

geomath_ReorderObject_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ReorderObject")
        Resume geomath_ReorderObject_Exit

    End Function

    'Purpose:
    '   Reorder a line geometry from the end to the beginning
    '
    Public Function geomath_ReorderLineGeometry(ByVal objGeom As Intergraph.GeoMedia.PBasic.LineGeometry) As Object
        On Error GoTo geomath_ReorderLineGeometry_err

        Dim objAdvGeo As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim objDummyGeom As Intergraph.GeoMedia.PBasic.LineGeometry

        ' The copy keeps the original endpoint values available while the same coordinates are
        ' being overwritten on objGeom. Without it, End would be read after Start had already been
        ' replaced.
        objDummyGeom = objAdvGeo.CopyGeometry(objGeom)
        objGeom.Start.X = objDummyGeom.End.X
        objGeom.Start.Y = objDummyGeom.End.Y
        objGeom.Start.Z = objDummyGeom.End.Z

        objGeom.End.X = objDummyGeom.Start.X
        objGeom.End.Y = objDummyGeom.Start.Y
        objGeom.End.Z = objDummyGeom.Start.Z

        geomath_ReorderLineGeometry = objGeom

geomath_ReorderLineGeometry_Exit:
        objDummyGeom = Nothing
        NOReleaseComObject(objAdvGeo)

        Exit Function
geomath_ReorderLineGeometry_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ReorderLineGeometry")
        Resume geomath_ReorderLineGeometry_Exit

    End Function

    'Purpose:
    '   Reorder an arc geometry from the end to the beginning
    '
    Public Function geomath_ReorderArcGeometry(ByVal objGeom As Intergraph.GeoMedia.PBasic.ArcGeometry) As Intergraph.GeoMedia.PBasic.ArcGeometry
        On Error GoTo geomath_ReorderArcGeometry_err

        Dim objAdvGeo As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim objDummyGeom As Intergraph.GeoMedia.PBasic.ArcGeometry

        ' The endpoints are swapped from a copy, as in the line version, so the values are read
        ' before any of them is overwritten.
        objDummyGeom = objAdvGeo.CopyGeometry(objGeom)
        objGeom.Start.X = objDummyGeom.End.X
        objGeom.Start.Y = objDummyGeom.End.Y
        objGeom.Start.Z = objDummyGeom.End.Z

        objGeom.End.X = objDummyGeom.Start.X
        objGeom.End.Y = objDummyGeom.Start.Y
        objGeom.End.Z = objDummyGeom.Start.Z
        objGeom.GreaterThanPi = objDummyGeom.GreaterThanPi
        objGeom.Radius = objDummyGeom.Radius

        geomath_ReorderArcGeometry = objGeom

geomath_ReorderArcGeometry_Exit:
        NOReleaseComObject(objDummyGeom)
        NOReleaseComObject(objAdvGeo)

        Exit Function
geomath_ReorderArcGeometry_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ReorderArcGeometry")
        Resume geomath_ReorderArcGeometry_Exit

    End Function

    'Purpose:
    '   Reorder a polyline geometry from the end to the beginning
    '
    Public Function geomath_ReorderPolylineGeometry(ByVal objGeom As Intergraph.GeoMedia.PBasic.PolylineGeometry) As Intergraph.GeoMedia.PBasic.PolylineGeometry
        On Error GoTo geomath_ReorderPolylineGeometry_err
        Dim objAdvGeo As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim lCount As Integer
        Dim lNumPoints As Integer
        Dim objDummyGeom As Intergraph.GeoMedia.PBasic.PolylineGeometry

        lCount = 1
        lNumPoints = objGeom.Points.Count

        ' The copy is the read-only source for the reversal. Writing vertex 1 in place would
        ' otherwise destroy a value still needed for the last vertex.
        objDummyGeom = objAdvGeo.CopyGeometry(objGeom)


        ' Vertex k takes the copy's vertex n + 1 - k. For 3 points, vertex 1 receives old vertex
        ' 3, vertex 2 keeps old vertex 2, and vertex 3 receives old vertex 1.
        For lCount = 1 To lNumPoints
            objGeom.Points.Item(lCount).X = objDummyGeom.Points.Item(lNumPoints + 1 - lCount).X
            objGeom.Points.Item(lCount).Y = objDummyGeom.Points.Item(lNumPoints + 1 - lCount).Y
            objGeom.Points.Item(lCount).Z = objDummyGeom.Points.Item(lNumPoints + 1 - lCount).Z
        Next

        geomath_ReorderPolylineGeometry = objGeom

geomath_ReorderPolylineGeometry_Exit:
        NOReleaseComObject(objDummyGeom)
        NOReleaseComObject(objAdvGeo)

        Exit Function
geomath_ReorderPolylineGeometry_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ReorderPolylineGeometry")
        Resume geomath_ReorderPolylineGeometry_Exit
    End Function

    'Purpose:
    '   Reorder a polygon geometry from the end to the beginning
    'Input:
    '   objGeom - the polygon geometry to be reordered
    '
    Public Function geomath_ReorderPolygonGeometry(ByVal objGeom As Intergraph.GeoMedia.PBasic.PolygonGeometry) As Intergraph.GeoMedia.PBasic.PolygonGeometry
        On Error GoTo geomath_ReorderPolygonGeometry_err
        Dim objTheAdvGeoMath As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim lCounter As Integer
        Dim lNumPoints As Integer
        Dim objDummyGeom As Intergraph.GeoMedia.PBasic.PolygonGeometry

        lNumPoints = objGeom.Points.Count
        lCounter = 1

        ' The copy serves as the source while objGeom's own vertices are overwritten in reverse
        ' order.
        objDummyGeom = objTheAdvGeoMath.CopyGeometry(objGeom)

        ' The same mirror mapping as for polylines applies, vertex k taking copy vertex n + 1 - k;
        ' the first and last stored vertices trade places.
        While lCounter <= lNumPoints
            objGeom.Points.Item(lCounter).X = objDummyGeom.Points.Item(lNumPoints + 1 - lCounter).X
            objGeom.Points.Item(lCounter).Y = objDummyGeom.Points.Item(lNumPoints + 1 - lCounter).Y
            objGeom.Points.Item(lCounter).Z = objDummyGeom.Points.Item(lNumPoints + 1 - lCounter).Z
            lCounter += 1
        End While

        geomath_ReorderPolygonGeometry = objGeom

geomath_ReorderPolygonGeometry_Exit:
        NOReleaseComObject(objDummyGeom)
        NOReleaseComObject(objTheAdvGeoMath)

        Exit Function
geomath_ReorderPolygonGeometry_err:
        MsgBox(Err.Description, , "NOGeometryMath.geomath_ReorderPolygonGeometry")
        Resume geomath_ReorderPolygonGeometry_Exit
    End Function


    ''' <summary>
    ''' Intersects the segment with the full circle of the arc, then keeps each hit only if
    ''' IsPointOnArc returns True. intersectionType is 0 for none, 1 for one point in intersect1,
    ''' and 2 for points in intersect1 and intersect2. The out points are created only when Nothing;
    ''' otherwise the caller's objects are overwritten.
    ''' </summary>
    Public Sub NOISSegmentIntersectArc(ByVal segmentStart As Intergraph.GeoMedia.PBasic.point, ByVal segmentEnd As Intergraph.GeoMedia.PBasic.point, ByVal arc As Intergraph.GeoMedia.PBasic.ArcGeometry, ByRef intersect1 As Intergraph.GeoMedia.AdvGeoMathSvc.point, ByRef intersect2 As Intergraph.GeoMedia.AdvGeoMathSvc.point, ByRef intersectionType As Integer)
        Try
            Dim arcCenter As Intergraph.GeoMedia.PBasic.point
            Dim objOrigin As Intergraph.GeoMedia.PBasic.point
            Dim ix As Double
            Dim iy As Double
            Dim pt1 As Intergraph.GeoMedia.PBasic.point
            Dim pt2 As Intergraph.GeoMedia.PBasic.point
            Dim il1 As Boolean
            Dim il2 As Boolean
            Dim temp1 As Intergraph.GeoMedia.PBasic.point
            Dim temp2 As Intergraph.GeoMedia.PBasic.point
            Dim offset As Double
            Dim roffset As Double
            Dim count As Integer

            'Translate
            arcCenter = New Intergraph.GeoMedia.PBasic.point
            ' arcCenter, pt1 and pt2 are new points that hold copies of the X and Y values, so the
            ' arithmetic below never writes to the caller's segment points or to the arc's origin.
            arcCenter = NOCreateComObject("GeoMedia.Point")
            objOrigin = arc.Origin
            arcCenter.X = arc.Origin.X
            arcCenter.Y = arc.Origin.Y
            NOReleaseComObject(objOrigin)
            objOrigin = Nothing


            pt1 = New Intergraph.GeoMedia.PBasic.point
            pt1 = NOCreateComObject("GeoMedia.Point")
            pt1.X = segmentStart.X
            pt1.Y = segmentStart.Y


            pt2 = New Intergraph.GeoMedia.PBasic.point
            pt2 = NOCreateComObject("GeoMedia.Point")
            pt2.X = segmentEnd.X
            pt2.Y = segmentEnd.Y

            ' temp1 and temp2 receive the circle hits. They are created up front because the
            ' circle routine writes into them rather than creating them.
            temp1 = New Intergraph.GeoMedia.PBasic.point
            temp1 = NOCreateComObject("GeoMedia.Point")
            temp2 = New Intergraph.GeoMedia.PBasic.point
            temp2 = NOCreateComObject("GeoMedia.Point")

            il1 = False
            il2 = False
            offset = 0
            roffset = 0

            'First, translate all points into the first octant
            'Translate 
            ix = arcCenter.X - arc.Radius
            iy = arcCenter.Y - arc.Radius

            If pt1.X < ix Then ix = pt1.X
            If pt1.Y < iy Then iy = pt1.Y
            If pt2.X < ix Then ix = pt2.X
            If pt2.Y < iy Then iy = pt2.Y

            offset = 0
            roffset = 0

            'Translate the arc, endpoints, and line origin
            'by (-offset, -roffset)

            'Translate point 1
            pt1.X = pt1.X - offset
            pt1.Y = pt1.Y - roffset
            'Translate point 2
            pt2.X = pt2.X - offset
            pt2.Y = pt2.Y - roffset
            'Translate arc origin
            arcCenter.X = arcCenter.X - offset
            arcCenter.Y = arcCenter.Y - roffset

            'Intersect the segment and the circle
            count = NOISSegmentIntersecSircle(5, pt1, pt2, arcCenter, arc.Radius, temp1, temp2)


            'Restore pt1, pt2
            pt1.X = pt1.X + offset
            pt1.Y = pt1.Y + roffset

            pt2.X = pt2.X + offset
            pt2.Y = pt2.Y + roffset

            arcCenter.X = arcCenter.X + offset
            arcCenter.Y = arcCenter.Y + roffset


            temp1.X = temp1.X + offset
            temp1.Y = temp1.Y + roffset

            temp2.X = temp2.X + offset
            temp2.Y = temp2.Y + roffset


            ' The circle routine reports 0, 1 or 2 hits, with up to 5 rotated retry levels. Only
            ' reported hits are checked against the arc; with a count of 1, temp2 is never tested
            ' and il2 stays False.
            If count > 0 Then
                If IsPointOnArc(arc, segmentStart, segmentEnd, temp1.X, temp1.Y) Then
                    il1 = True
                Else
                    il1 = False
                End If
                If count = 2 Then
                    If IsPointOnArc(arc, segmentStart, segmentEnd, temp2.X, temp2.Y) Then
                        il2 = True
                    Else
                        il2 = False
                    End If
                End If
            End If


            ' If only the second hit lies on the arc it is moved into intersect1, so a type-1
            ' result always sits in intersect1.
            If il1 = False And il2 = False Then
                intersectionType = 0
            ElseIf il1 = True And il2 = True Then
                intersectionType = 2
                If intersect1 Is Nothing Then intersect1 = NOCreateComObject("GeoMedia.Point")
                If intersect2 Is Nothing Then intersect2 = NOCreateComObject("GeoMedia.Point")
                intersect1.X = temp1.X
                intersect1.Y = temp1.Y

                intersect2.X = temp2.X
                intersect2.Y = temp2.Y
            Else
                intersectionType = 1
                If intersect1 Is Nothing Then intersect1 = NOCreateComObject("GeoMedia.Point")
                If il1 Then
                    intersect1.X = temp1.X
                    intersect1.Y = temp1.Y
                Else
                    intersect1.X = temp2.X
                    intersect1.Y = temp2.Y
                End If
            End If

            ' All working points are released here, so only intersect1 and intersect2 outlive the
            ' call.
            NOReleaseComObject(temp2)
            temp2 = Nothing
            NOReleaseComObject(temp1)
            temp1 = Nothing
            NOReleaseComObject(pt1)
            pt1 = Nothing
            NOReleaseComObject(pt2)
            pt2 = Nothing
            NOReleaseComObject(arcCenter)
            arcCenter = Nothing


        Catch ex As Exception
            MsgBox(ex.Message + vbLf + ex.StackTrace)
        End Try
    End Sub
    Private Function IsPointOnArc(ByVal objArc As Intergraph.GeoMedia.PBasic.ArcGeometry, ByVal startP As Intergraph.GeoMedia.PBasic.point, ByVal endP As Intergraph.GeoMedia.PBasic.point, ByVal iPointX As Double, ByVal ipointY As Double) As Boolean
        ' True when the hit (iPointX, ipointY) on the arc's circle lies on the arc: the segment from
        ' the arc origin out through the hit to twice its distance crosses the arc after
        ' StrokeGeometry has turned the arc into line pieces. The answer is only as fine as that
        ' stroking. Any exception gives False.
        IsPointOnArc = False


        Try

            Dim objGOM As Intergraph.GeoMedia.GeoMathSvc.GeoMathService = Nothing
            objGOM = NOCreateComObject("GeoMedia.GeoMathService")

            Dim objStrokeGeom As Object = Nothing
            ' StrokeGeometry puts a line approximation of the arc into objStrokeGeom. That stroked
            ' geometry is what geomath_IntersectLineAndPolyline tests against, and it is
            ' final-released below.
            objGOM.StrokeGeometry(objArc, objStrokeGeom)

            Dim objTempLine As Intergraph.GeoMedia.PBasic.LineGeometry
            objTempLine = NOCreateComObject("GeoMedia.LineGeometry")


            objTempLine.Start.X = objArc.Origin.X
            objTempLine.Start.Y = objArc.Origin.Y

            objTempLine.End.X = 2 * iPointX - objArc.Origin.X
            ' The end point is the hit mirrored through itself from the origin, making the hit the
            ' midpoint of the test line. For origin (0,0) and hit (3,4) the line runs from (0,0)
            ' to (6,8).
            objTempLine.End.Y = 2 * ipointY - objArc.Origin.Y

            Dim objPoints As Intergraph.GeoMedia.PBasic.Points
            objPoints = NOCreateComObject("GeoMedia.Points")

            ' Any positive count accepts the hit. A count of 0 or a negative error code from the
            ' call both leave the result False.
            If geomath_IntersectLineAndPolyline(objTempLine, objStrokeGeom, False, objPoints) > 0 Then
                IsPointOnArc = True
            End If

            NOReleaseComObject(objPoints)
            objPoints = Nothing
            NOReleaseComObject(objTempLine)
            objTempLine = Nothing
            NOFinalReleaseComObject(objStrokeGeom)
            objStrokeGeom = Nothing
            NOReleaseComObject(objGOM)
            objGOM = Nothing

        Catch ex As Exception
            MsgBox(ex.Message + Chr(10) + ex.StackTrace)
        End Try

    End Function
    Public Function NOISSegmentIntersecSircle(ByVal maxRekursjon As Integer, ByVal p1 As Intergraph.GeoMedia.PBasic.point, ByVal p2 As Intergraph.GeoMedia.PBasic.point, ByVal sc As Intergraph.GeoMedia.PBasic.point, ByVal r As Double, ByRef retP1 As Intergraph.GeoMedia.PBasic.point, ByRef retP2 As Intergraph.GeoMedia.PBasic.point) As Integer

        Try
            Dim a As Double
            Dim b As Double
            Dim c As Double
            Dim discriminant As Double
            Dim u1 As Double
            Dim u2 As Double
            Dim d1 As Double
            Dim dy As Double
            Dim dx As Double
            Dim retVal As Integer
            Dim sqrtDiscriminant As Double

            ' Segment points are p1 + u*(p2 - p1) for u from 0 to 1, and dx, dy are the direction
            ' of that parametric form.
            dx = p2.X - p1.X
            dy = p2.Y - p1.Y

            ' Substituting the segment into (x - sc.X)² + (y - sc.Y)² = r² gives a*u² + b*u + c =
            ' 0. Here c is the expanded form of |p1 - sc|² - r².
            a = dx * dx + dy * dy
            b = 2 * (dx * (p1.X - sc.X) + dy * (p1.Y - sc.Y))
            c = sc.X * sc.X + sc.Y * sc.Y
            c = c + p1.X * p1.X + p1.Y * p1.Y
            c = c - 2 * (sc.X * p1.X + sc.Y * p1.Y)
            c = c - (r * r)
            discriminant = b * b - 4 * a * c

            ' A zero-length segment (a below Double.Epsilon) or a negative discriminant leads to
            ' the rotated retry instead of solving.
            If System.Math.Abs(a) < Double.Epsilon Or discriminant < 0 Then
                ' Create new objects
                Dim p1New As Intergraph.GeoMedia.PBasic.point
                p1New = NOCreateComObject("GeoMedia.Point")
                ' Each retry turns all three points a quarter turn counter-clockwise with (x, y)
                ' mapped to (-y, x). For example, (2,1) becomes (-1,2).
                p1New.Y = p1.X
                p1New.X = -p1.Y

                Dim p2New As New Intergraph.GeoMedia.PBasic.point
                p2New = NOCreateComObject("GeoMedia.Point")
                p2New.Y = p2.X
                p2New.X = -p2.Y

                Dim scNew As Intergraph.GeoMedia.PBasic.point
                scNew = NOCreateComObject("GeoMedia.Point")
                scNew.Y = sc.X
                scNew.X = -sc.Y

                Dim ret1 As Intergraph.GeoMedia.PBasic.point
                Dim ret2 As Intergraph.GeoMedia.PBasic.point
                ret1 = NOCreateComObject("GeoMedia.Point")
                ret2 = NOCreateComObject("GeoMedia.Point")

                ' Every level lowers maxRekursjon by one. When it reaches 0, the function returns
                ' 0 without recursing, so a call with 5 nests at most five times.
                If maxRekursjon > 0 Then
                    retVal = NOISSegmentIntersecSircle(maxRekursjon - 1, p1New, p2New, scNew, r, ret1, ret2)

                    If retVal > 0 Then
                        ' Hits from the rotated copy are turned back with (x, y) mapped to (y,
                        ' -x). For example, (-1,2) returns to (2,1), so results are in the
                        ' caller's coordinates.
                        retP1.X = ret1.Y
                        retP1.Y = -ret1.X
                    End If

                    If retVal = 2 Then
                        retP2.X = ret2.Y
                        retP2.Y = -ret2.X
                    End If
                Else
                    retVal = 0
                End If

                NOReleaseComObject(ret2)
                ret2 = Nothing
                NOReleaseComObject(ret1)
                ret1 = Nothing
                NOReleaseComObject(scNew)
                sc = Nothing
                NOReleaseComObject(p2New)
                p2New = Nothing
                NOReleaseComObject(p1New)
                p1New = Nothing
                Return retVal
            End If
            sqrtDiscriminant = System.Math.Sqrt(discriminant)
            ' These are the two roots of the quadratic as positions along the segment. Example: p1
            ' (0,0), p2 (10,0), sc (5,0), r 3 give a 100, b -100, c 16 and a discriminant of 3600,
            ' so u1 is 0.8 and u2 is 0.2.
            u1 = (-b + sqrtDiscriminant) / (2 * a)
            u2 = (-b - sqrtDiscriminant) / (2 * a)

            d1 = sqrtDiscriminant * sqrtDiscriminant - discriminant

            ' Only roots strictly between 0 and 1 count. In the example both do, so the result is
            ' 2, with hits (8,0) and (2,0). Roots exactly at 0 or 1 satisfy none of the tests and
            ' fall to the final Else, which returns 0.
            If (u1 < 0 Or u1 > 1) And (u2 < 0 Or u2 > 1) Then
                retVal = 0
            ElseIf u1 > 0 And u1 < 1 And (u2 < 0 Or u2 > 1) Then
                retVal = 1
                retP1.X = p1.X + (p2.X - p1.X) * u1
                retP1.Y = p1.Y + (p2.Y - p1.Y) * u1
            ElseIf u2 > 0 And u2 < 1 And (u1 < 0 Or u1 > 1) Then
                retVal = 1
                retP1.X = p1.X + (p2.X - p1.X) * u2
                retP1.Y = p1.Y + (p2.Y - p1.Y) * u2
            ElseIf u1 > 0 And u1 < 1 And u2 > 0 And u2 < 1 Then
                ' Equal roots mean that the line touches the circle at one point, which is
                ' reported once.
                If u1 = u2 Then
                    retVal = 1
                    retP1.X = p1.X + (p2.X - p1.X) * u1
                    retP1.Y = p1.Y + (p2.Y - p1.Y) * u1
                Else
                    retVal = 2
                    retP1.X = p1.X + (p2.X - p1.X) * u1
                    retP1.Y = p1.Y + (p2.Y - p1.Y) * u1
                    retP2.X = p1.X + (p2.X - p1.X) * u2
                    retP2.Y = p1.Y + (p2.Y - p1.Y) * u2
                End If
            Else
                retVal = 0
            End If
            Return retVal

        Catch ex As Exception
            ' After an exception the message is shown and the Integer result keeps its default of
            ' 0, meaning no hits.
            MsgBox(ex.Message + Chr(10) + ex.StackTrace)
        End Try

    End Function
    Private Function GetPointAngle(ByVal originX As Double, ByVal originY As Double, ByVal pointX As Double, ByVal pointY As Double) As Double
        GetPointAngle = 0

        Try

            Dim dDist As Double
            Dim dAngle As Double
            dAngle = Math.PI


            dDist = (originX - pointX) * (originX - pointX) + (originY - pointY) * (originY - pointY)
            dDist = Math.Sqrt(dDist)


            'arccos((C-Cy)/dDist) 0-PI
            'pi+aros((C-Cy)/dDist) PI-2PI


            'point is on the eastside
            If pointX > originX Then
                If pointY > originY Then
                    GetPointAngle = Math.Acos((pointY - originY) / dDist)
                ElseIf pointY < originY Then
                    GetPointAngle = dAngle + Math.Acos((pointY - originY) / dDist)
                Else
                    GetPointAngle = 0
                End If
                'point is on the westside
            ElseIf pointX < originX Then
                If pointY > originY Then
                    GetPointAngle = Math.Acos((pointY - originY) / dDist)
                ElseIf pointY < originY Then
                    GetPointAngle = 2 * dAngle - Math.Acos((pointY - originY) / dDist)
                Else
                    GetPointAngle = dAngle
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message + Chr(10) + ex.StackTrace)
        End Try

    End Function

End Module
