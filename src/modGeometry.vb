' Geometry helpers for GeoMedia objects: reading end points, vertex lists and extent centres,
' projecting and intersecting points against polylines, cutting sub-polylines, reversing
' direction, merging composites and small vector math. GetPoints is the common flattening step.
' ProjectPointToLinearGeometry and IntersectSegmentLinearGeometry walk its vertex list pairwise as
' segments, GetCenterPoint uses it for composite parts, and GetSegment builds on the projection's
' segment index. The module-level mbDebug flag, set only by DebugOn, makes LocalPoint and
' DebugSafeCopyGeometry produce fresh copies instead of passing objects through. Routines with an
' error handler report the failure in a message box and return instead of throwing to the caller.
Option Strict Off
Option Explicit On

Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia

''' <summary>
''' Modul med funksjoner for å gjøre kall til AdvGeoMathSvc
''' </summary>
'''	<history>
'''		20041102 - Opprettet
'''	</history>
Public Module modGeometry
#Region " USE Geomath module "
'''	<history>
'''		20070504	Lagt til
'''	</history>

    Private mbDebug As Boolean

    ''' <summary>
    ''' Sets the module-wide mbDebug flag that LocalPoint and DebugSafeCopyGeometry test, and
    ''' returns True. Nothing in this module sets the flag back to False, so once this has run,
    ''' copying mode stays on.
    ''' </summary>
    Private Function DebugOn() As Boolean
        mbDebug = True
        Return mbDebug
    End Function


    ''' <summary>
    ''' Hent første og siste punkt i en line geometri
    ''' </summary>
    ''' <param name="LinearGeometry">Intergraph Geometry</param>
    ''' <param name="dXstart">Start x</param>
    ''' <param name="dYstart">Start y</param>
    ''' <param name="dZStart">Start z</param>
    ''' <param name="dXend">Slutt x</param>
    ''' <param name="dYend">Slutt y</param>
    ''' <param name="dZend">Slutt z</param>
    ''' <remarks></remarks>
    ''' <history>
    '''		20041102 Opprettet
    ''' </history>
    Sub GetEndPoints(ByVal LinearGeometry As Object, ByRef dXstart As Double, ByRef dYstart As Double, ByRef dZStart As Double, ByRef dXend As Double, ByRef dYend As Double, ByRef dZend As Double)

        ' Writes the X, Y and Z of the first and last vertex into the ByRef outputs by dispatching
        ' on the concrete geometry type. iOK records which branch was reached so the error message
        ' can name it: 1 before dispatch, 2 line, 3 polyline, 4 arc, 5 composite.
        On Error GoTo PROC_ERR

        Dim objStartComp As Object
        Dim objEndComp As Object
        Dim dXmid As Double
        Dim dYmid As Double
        Dim dZmid As Double
        Dim iOK As Integer
        Dim dpnts As Points = Nothing

        ' Only the X and Y outputs are reset here, so on an unsupported type the Z outputs keep
        ' whatever the caller passed in.
        dXstart = 0
        dYstart = 0
        dXend = 0
        dYend = 0
        iOK = 1

        If TypeOf LinearGeometry Is LineGeometry Then
            iOK = 2
            'LINESEGMENT
            dXstart = CType(LinearGeometry, LineGeometry).Start.X
            dYstart = CType(LinearGeometry, LineGeometry).Start.Y
            dZStart = CType(LinearGeometry, LineGeometry).Start.Z
            dXend = CType(LinearGeometry, LineGeometry).End.X
            dYend = CType(LinearGeometry, LineGeometry).End.Y
            dZend = CType(LinearGeometry, LineGeometry).End.Z
        ElseIf TypeOf LinearGeometry Is PolylineGeometry Then
            iOK = 3
            'POLYLINE
            dpnts = CType(LinearGeometry, PolylineGeometry).Points
            ' Points is indexed from 1, so Item(1) and Item(Count) are the first and last
            ' vertices. A polyline with a single vertex gives the same point for start and end.
            With dpnts.Item(1)
                dXstart = .X
                dYstart = .Y
                dZStart = .Z
            End With
            With dpnts.Item(dpnts.Count)
                dXend = .X
                dYend = .Y
                dZend = .Z
            End With
        ElseIf TypeOf LinearGeometry Is ArcGeometry Then
            iOK = 4
            'ARC
            dXstart = CType(LinearGeometry, ArcGeometry).Start.X
            dYstart = CType(LinearGeometry, ArcGeometry).Start.Y
            dZStart = CType(LinearGeometry, ArcGeometry).Start.Z
            dXend = CType(LinearGeometry, ArcGeometry).End.X
            dYend = CType(LinearGeometry, ArcGeometry).End.Y
            dZend = CType(LinearGeometry, ArcGeometry).End.Z
        ElseIf TypeOf LinearGeometry Is CompositePolylineGeometry Then
            iOK = 5
            'CompositeLineString
            objStartComp = CType(LinearGeometry, CompositePolylineGeometry).Item(1)
            GetEndPoints(objStartComp, dXstart, dYstart, dZStart, dXmid, dYmid, dZmid)
            objEndComp = CType(LinearGeometry, CompositePolylineGeometry).Item(CType(LinearGeometry, CompositePolylineGeometry).Count)
            GetEndPoints(objEndComp, dXmid, dYmid, dZmid, dXend, dYend, dZend)
        Else
            ' Any other type, including Nothing, only shows a warning. No error is raised, and the
            ' X and Y outputs stay 0.
            MsgBox("Ulovlig geometritype i GetEndPoints: " & TypeName(LinearGeometry), MsgBoxStyle.Exclamation, "modGeometry.GetEndPoints")
        End If

PROC_EXIT:

        ' dpnts is only assigned in the polyline branch and is still Nothing here for every other
        ' type.
        NOReleaseComObject(dpnts)
        Exit Sub

PROC_ERR:
        ' The number appended after the error text is iOK, which tells in which geometry branch
        ' the failure happened.
        MsgBox(Err.Description & "  " & iOK, MsgBoxStyle.OkOnly, "VAEditObject.modGeometry.GetEndPoints")
        Resume PROC_EXIT

    End Sub
    ''' <summary>
    ''' Hent første og siste punkt i en linear geometri
    ''' </summary>
    ''' <param name="linearGeometry">Intergraph.GeoMedia.PBasic.Geometry</param>
    ''' <param name="startPoint">Første punkt</param>
    ''' <param name="endPoint">Siste punkt</param>
    ''' <conmment>Første og siste punkt for en composite geometri er med servicekjøring
    '''           Kun protoceue i composite punktene</conmment>
    ''' <remarks></remarks>
    ''' <history>
    '''    20041222	Opprettet
    ''' </history>
    Sub GetEndPoints(ByVal linearGeometry As Object,
                     ByRef startPoint As Intergraph.GeoMedia.PBasic.point,
                     ByRef endPoint As Intergraph.GeoMedia.PBasic.point)
        ' Same dispatch as the coordinate overload, but it hands back point objects taken from the
        ' geometry's Start/End or its Points collection instead of copying coordinates into
        ' doubles.
        Dim comp As CompositePolylineGeometry
        Dim startComp As Object
        Dim endComp As Object
        Dim dPnts As Intergraph.GeoMedia.PBasic.Points = Nothing
        Dim iOK As Integer
        Dim endCompPnt As point = Nothing
        On Error GoTo PROC_ERR

        iOK = 1
        If TypeOf linearGeometry Is Intergraph.GeoMedia.PBasic.LineGeometry Then
            iOK = 2
            startPoint = CType(linearGeometry, Intergraph.GeoMedia.PBasic.LineGeometry).Start
            endPoint = CType(linearGeometry, Intergraph.GeoMedia.PBasic.LineGeometry).End
        ElseIf TypeOf linearGeometry Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
            iOK = 3
            dPnts = CType(linearGeometry, Intergraph.GeoMedia.PBasic.PolylineGeometry).Points
            startPoint = dPnts.Item(1)
            endPoint = dPnts.Item(dPnts.Count)
        ElseIf TypeOf linearGeometry Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
            iOK = 4
            startPoint = CType(linearGeometry, Intergraph.GeoMedia.PBasic.ArcGeometry).Start
            endPoint = CType(linearGeometry, Intergraph.GeoMedia.PBasic.ArcGeometry).End
        ElseIf TypeOf linearGeometry Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
            iOK = 5
            comp = CType(linearGeometry, CompositePolylineGeometry)
            ' An empty composite yields Nothing for both outputs. Otherwise the first component
            ' supplies startPoint and the last supplies endPoint, and endCompPnt is only a
            ' throwaway slot that the second recursive call overwrites.
            If comp.Count > 0 Then
                startComp = comp.Item(1)
                GetEndPoints(startComp, startPoint, endCompPnt)
                endComp = CType(linearGeometry, CompositePolylineGeometry).Item(CType(linearGeometry, CompositePolylineGeometry).Count)
                GetEndPoints(endComp, endCompPnt, endPoint)
            Else
                startPoint = Nothing
                endPoint = Nothing
            End If
        Else
            ' An unsupported type leaves startPoint and endPoint exactly as the caller passed
            ' them, apart from the warning.
            MsgBox("Ulovlig geometritype i GetEndPoints: " & TypeName(linearGeometry), MsgBoxStyle.Exclamation, "modGeometry.GetEndPoints")
        End If

PROC_EXIT:

        NOReleaseComObject(dPnts)
        Exit Sub

PROC_ERR:
        MsgBox(Err.Description & "  " & iOK, MsgBoxStyle.OkOnly, "VAEditObject.modGeometry.GetEndPoints")
        Resume PROC_EXIT

    End Sub
    ''' <summary>
    ''' Hent ut punktcollection for en gitt geometri
    ''' </summary>
    ''' <param name="LinearGeometry">intergraph geometri</param>
    ''' <returns></returns>
    ''' <remarks>Returnerer punkter med global koordinatsystem, ikke internt koordinatsystem</remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Function GetPoints(ByVal LinearGeometry As Object) As Intergraph.GeoMedia.PBasic.Points
        ' Flattens a supported geometry into one Points collection by type. Point types give one
        ' vertex, line and arc give start and end only, and polyline and polygon return their own
        ' Points property. Composites and collections concatenate their parts by recursion. strMsg
        ' is updated before each step so that the error message says which step failed.
        Dim pnts As Intergraph.GeoMedia.PBasic.Points = Nothing
        Dim pnt As Intergraph.GeoMedia.PBasic.point = Nothing
        Dim objGeom As Object = Nothing
        Dim strMsg As String = ""
        Dim i As Integer
        Dim j As Integer

        On Error GoTo PROC_ERR

        strMsg = "Start " & TypeName(LinearGeometry)
        ' The result is preset to Nothing and only assigned once all points are gathered, so
        ' Nothing input and any error both give the caller Nothing.
        GetPoints = Nothing
        If LinearGeometry Is Nothing Then Exit Function

        If TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PointGeometry Then
            strMsg = "PointGeometry"
            ' A new collection is built for point types, since a point geometry exposes only an
            ' Origin and no vertex list.
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "PointGeometry 2"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PointGeometry).Origin)
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.OrientedPointGeometry Then
            strMsg = "OrientedPointGeometry"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "OrientedPointGeometry 2"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.OrientedPointGeometry).Origin)
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
            strMsg = "PolylineGeometry"
            ' Polyline and polygon return their Points property as it stands rather than a newly
            ' built collection.
            pnts = CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PolylineGeometry).Points
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PolygonGeometry Then
            strMsg = "PolygonGeometry"
            pnts = CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PolygonGeometry).Points
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.LineGeometry Then
            strMsg = "LineGeometry"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "LineGeometry Start"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.LineGeometry).Start)
            strMsg = "LineGeometry End"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.LineGeometry).End)
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
            strMsg = "CompositePolylineGeometry"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "CompositePolylineGeometry loop"
            i = 0
            j = 0
            ' Each part's points are appended in order, and this code does no de-duplication, so a
            ' vertex shared by consecutive parts is added twice. Example: a line (0,0)-(5,0)
            ' followed by a polyline (5,0),(5,5),(0,5) gives 5 points, with (5,0) at positions 2
            ' and 3.
            For Each objGeom In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                i = i + 1
                j = 0
                strMsg = "CompositePolylineGeometry loop (i) " & i
                ' If a part has an unsupported type, the recursive call shows its own message and
                ' returns Nothing. Enumerating that Nothing then fails here, which sends this call
                ' to its handler as well, so two messages appear.
                For Each pnt In GetPoints(objGeom)
                    j = j + 1
                    strMsg = "CompositePolylineGeometry Add point (i,j) " & i & "  " & j
                    pnts.Add(pnt)
                Next
            Next
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.GeometryCollection Then
            strMsg = "GeometryCollection"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "CompositePolylineGeometry loop"
            i = 0
            j = 0
            For Each objGeom In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.GeometryCollection)
                i = i + 1
                j = 0
                strMsg = "GeometryCollection loop (i) " & i
                For Each pnt In GetPoints(objGeom)
                    j = j + 1
                    strMsg = "GeometryCollection Add point (i,j) " & i & "  " & j
                    pnts.Add(pnt)
                Next
            Next
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
            ' An arc contributes only its two end points, so callers that walk the list as
            ' segments treat the arc as its chord.
            strMsg = "ArcGeometry"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "LineGeometry Start"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.ArcGeometry).Start)
            strMsg = "LineGeometry End"
            pnts.Add(CType(LinearGeometry, Intergraph.GeoMedia.PBasic.ArcGeometry).End)
        Else
            ' An unsupported type raises a custom error that the local handler turns into a
            ' message box, so the caller receives Nothing rather than an exception.
            Err.Raise(vbObjectError + 1, "modGeometry.GetPoints", "Invalid geometry type: " & TypeName(LinearGeometry))
        End If
        strMsg = "Ferdig"
        GetPoints = pnts

PROC_EXIT:
        NOReleaseComObject(objGeom)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description & "  " & strMsg & "  " & TypeName(LinearGeometry), MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.GetPoints")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Hent ut senter punktet i en geometri
    ''' </summary>
    ''' <param name="LinearGeometry">GeoMedia geometri</param>
    ''' <param name="dEast">Senter x</param>
    ''' <param name="dNorth">Senter y</param>
    ''' <remarks>Suboptimal algoritme som beregner maksimal utstrekning angitt som 2 punkter (ur. nedre høyre og øvre venstre).
    '''          Resultatet blir deretter et gjennomsnitt av dem</remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Function GetCenterPoint(ByVal LinearGeometry As Object, ByRef dEast As Double, ByRef dNorth As Double) As Boolean
        ' Returns the centre of the X/Y bounding box, (min+max)/2 on each axis, rather than a
        ' centroid; Z is not used. Example: a line from (2,4) to (8,10) gives dEast 5 and dNorth
        ' 7.
        Dim pnts As Intergraph.GeoMedia.PBasic.Points = Nothing
        Dim pnt As Intergraph.GeoMedia.PBasic.point = Nothing
        Dim objGeom As Object = Nothing
        Dim dMinXCeneter As Double
        Dim dMinYCeneter As Double
        Dim dMaxXCeneter As Double
        Dim dMaxYCeneter As Double
        Dim dxG As Double
        Dim dyG As Double
        Dim strMsg As String
        Dim i As Integer
        Dim j As Integer

        On Error GoTo PROC_ERR

        strMsg = "Start " & TypeName(LinearGeometry)
        ' The ±999999999 sentinels are replaced by the first point seen. If a geometry yields no
        ' points, the sentinels survive and their averages give (0,0).
        dMinXCeneter = 999999999
        dMinYCeneter = 999999999
        dMaxXCeneter = -999999999
        dMaxYCeneter = -999999999
        ' True is the default result. Nothing input returns True with dEast and dNorth unchanged,
        ' and only an unsupported type or a failing collection member makes the result False.
        GetCenterPoint = True
        If LinearGeometry Is Nothing Then GoTo PROC_EXIT

        If TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PointGeometry Then
            With CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PointGeometry)
                strMsg = "PointGeometry"
                If .Origin.X > dMaxXCeneter Then dMaxXCeneter = .Origin.X
                If .Origin.Y > dMaxYCeneter Then dMaxYCeneter = .Origin.Y
                If .Origin.X < dMinXCeneter Then dMinXCeneter = .Origin.X
                If .Origin.Y < dMinYCeneter Then dMinYCeneter = .Origin.Y
            End With
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.OrientedPointGeometry Then
            strMsg = "OrientedPointGeometry"
            With CType(LinearGeometry, Intergraph.GeoMedia.PBasic.OrientedPointGeometry)
                If .Origin.X > dMaxXCeneter Then dMaxXCeneter = .Origin.X
                If .Origin.Y > dMaxYCeneter Then dMaxYCeneter = .Origin.Y
                If .Origin.X < dMinXCeneter Then dMinXCeneter = .Origin.X
                If .Origin.Y < dMinYCeneter Then dMinYCeneter = .Origin.Y
            End With
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PolylineGeometry Then
            strMsg = "PolylineGeometry"
            For Each pnt In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PolylineGeometry).Points
                If pnt.X > dMaxXCeneter Then dMaxXCeneter = pnt.X
                If pnt.Y > dMaxYCeneter Then dMaxYCeneter = pnt.Y
                If pnt.X < dMinXCeneter Then dMinXCeneter = pnt.X
                If pnt.Y < dMinYCeneter Then dMinYCeneter = pnt.Y
            Next
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.PolygonGeometry Then
            strMsg = "PolygonGeometry"
            For Each pnt In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.PolygonGeometry).Points
                If pnt.X > dMaxXCeneter Then dMaxXCeneter = pnt.X
                If pnt.Y > dMaxYCeneter Then dMaxYCeneter = pnt.Y
                If pnt.X < dMinXCeneter Then dMinXCeneter = pnt.X
                If pnt.Y < dMinYCeneter Then dMinYCeneter = pnt.Y
            Next
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.LineGeometry Then
            strMsg = "LineGeometry"
            With CType(LinearGeometry, Intergraph.GeoMedia.PBasic.LineGeometry)
                If .Start.X > dMaxXCeneter Then dMaxXCeneter = .Start.X
                If .Start.Y > dMaxYCeneter Then dMaxYCeneter = .Start.Y
                If .Start.X < dMinXCeneter Then dMinXCeneter = .Start.X
                If .Start.Y < dMinYCeneter Then dMinYCeneter = .Start.Y
                If .End.X > dMaxXCeneter Then dMaxXCeneter = .End.X
                If .End.Y > dMaxYCeneter Then dMaxYCeneter = .End.Y
                If .End.X < dMinXCeneter Then dMinXCeneter = .End.X
                If .End.Y < dMinYCeneter Then dMinYCeneter = .End.Y
            End With
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.CompositePolylineGeometry Then
            strMsg = "CompositePolylineGeometry"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "CompositePolylineGeometry loop"
            i = 0
            j = 0
            For Each objGeom In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.CompositePolylineGeometry)
                i = i + 1
                j = 0
                strMsg = "CompositePolylineGeometry loop (i) " & i
                ' Composite parts are flattened with GetPoints, so an arc part counts only by its
                ' end points, and the curve between them does not widen the box.
                For Each pnt In GetPoints(objGeom)
                    If pnt.X > dMaxXCeneter Then dMaxXCeneter = pnt.X
                    If pnt.Y > dMaxYCeneter Then dMaxYCeneter = pnt.Y
                    If pnt.X < dMinXCeneter Then dMinXCeneter = pnt.X
                    If pnt.Y < dMinYCeneter Then dMinYCeneter = pnt.Y
                Next
            Next
        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.GeometryCollection Then
            strMsg = "GeometryCollection"
            pnts = NOCreateObject("GeoMedia.Points")
            strMsg = "CompositePolylineGeometry loop"
            i = 0
            j = 0
            For Each objGeom In CType(LinearGeometry, Intergraph.GeoMedia.PBasic.GeometryCollection)
                i = i + 1
                strMsg = "GeometryCollection loop (i) " & i
                ' For a collection, the box is built from the centres of the members, not from
                ' their full extents. Example: members centred at (0,0) and (10,4) give (5,2),
                ' whatever their sizes. The first member returning False stops the loop and makes
                ' this call return False.
                If GetCenterPoint(objGeom, dxG, dyG) Then
                    If dxG > dMaxXCeneter Then dMaxXCeneter = dxG
                    If dyG > dMaxYCeneter Then dMaxYCeneter = dyG
                    If dxG < dMinXCeneter Then dMinXCeneter = dxG
                    If dyG < dMinYCeneter Then dMinYCeneter = dyG
                Else
                    GetCenterPoint = False
                    GoTo PROC_EXIT
                End If
            Next

        ElseIf TypeOf LinearGeometry Is Intergraph.GeoMedia.PBasic.ArcGeometry Then
            ' As in GetPoints, an arc counts only by its start and end, so the box spans its
            ' chord.
            strMsg = "ArcGeometry"
            With CType(LinearGeometry, Intergraph.GeoMedia.PBasic.ArcGeometry)
                If .Start.X > dMaxXCeneter Then dMaxXCeneter = .Start.X
                If .Start.Y > dMaxYCeneter Then dMaxYCeneter = .Start.Y
                If .Start.X < dMinXCeneter Then dMinXCeneter = .Start.X
                If .Start.Y < dMinYCeneter Then dMinYCeneter = .Start.Y
                If .End.X > dMaxXCeneter Then dMaxXCeneter = .End.X
                If .End.Y > dMaxYCeneter Then dMaxYCeneter = .End.Y
                If .End.X < dMinXCeneter Then dMinXCeneter = .End.X
                If .End.Y < dMinYCeneter Then dMinYCeneter = .End.Y
            End With

        Else
            ' False is set before raising so that, after the handler's message box and Resume, the
            ' caller receives False.
            GetCenterPoint = False
            Err.Raise(vbObjectError + 1, "modGeometry.GetPoints", "Invalid geometry type: " & TypeName(LinearGeometry))
        End If

        dEast = (dMinXCeneter + dMaxXCeneter) / 2
        dNorth = (dMinYCeneter + dMaxYCeneter) / 2

        strMsg = "Ferdig"

PROC_EXIT:

        NOReleaseComObject(pnts)
        NOReleaseComObject(objGeom)

        Exit Function

PROC_ERR:
        MsgBox(Err.Description & "  " & strMsg & "  " & TypeName(LinearGeometry), MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.GetCenterPoint")
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Finn nærmeste projeksjonspunktet på en linear Intergraph geometri
    ''' </summary>
    ''' <param name="Point">Punktet som sjekkes</param>
    ''' <param name="Geometry">Intergraph geometri</param>
    ''' <param name="PointIndex">Returnerer indexen til første punktet</param>
    ''' <returns>Projeksjonspunkt</returns>
    ''' <remarks>GeoMedia.GeoMathSvc må være importert!
    ''' Kun for linjegeometri, ikke arealer
    ''' </remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Function ProjectPointToLinearGeometry(ByVal Point As point,
                                          ByVal Geometry As Object,
                                          Optional ByRef PointIndex As Object = Nothing) As point
        ' Finds the closest point on the geometry by projecting onto every consecutive vertex pair
        ' from GetPoints and keeping the nearest projection. Through PointIndex it can also report
        ' the 1-based index of the winning segment's first vertex.
        Dim i As Integer
        Dim n As Integer
        Dim Project As New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Dim pntTemp As point = Nothing
        Dim pntP1 As point = Nothing
        Dim pntBest As point = Nothing
        Dim pntP2 As point = Nothing
        Dim pnts As Points = Nothing
        Dim Distance As Double
        Dim BestDistance As Double
        Dim BestPointIndex As Integer
        Dim TempPointIndex As Integer
        Dim strMsg As String = " 0 "

        On Error GoTo PROC_ERR

        ProjectPointToLinearGeometry = Nothing
        If Geometry Is Nothing Then Exit Function

        Point = MakePoint(Point.X, Point.Y, Point.Z)

        pnts = GetPoints(Geometry)
        strMsg = " 1 "
        ' n is the segment count: k vertices make k-1 segments, so one or zero vertices leave the
        ' loop empty and lead to the error below. If GetPoints returned Nothing, reading Count
        ' fails and the handler returns Nothing.
        n = pnts.Count - 1

        For i = 1 To n
            With pnts
                ' Vertices pass through LocalPoint, so they are copied before reaching the service
                ' only when mbDebug is set.
                pntP1 = LocalPoint(.Item(i))
                pntP2 = LocalPoint(.Item(i + 1))
            End With
            strMsg = " 2 "
            pntTemp = CType(Project.ProjectPointToSegment(pntP1, pntP2, Point), point)
            ' Copying the projection's Z into Point makes the distance below depend only on X and
            ' Y. Point is a copy, so Z on the caller's point stays.
            Point.Z = pntTemp.Z
            Distance = SegmentLength(Point, pntTemp)
            strMsg = " 3 "
            ' i = 1 seeds BestDistance, and <= lets a later segment win a tie, so a point nearest
            ' to a shared vertex is credited to the later segment. Example: with vertices
            ' (0,0),(10,0),(10,10) and point (12,5), segment 1 gives (10,0) at about 5.39 and
            ' segment 2 gives (10,5) at 2, so the result is (10,5) with index 2.
            If (i = 1) Or (Distance <= BestDistance) Then
                pntBest = pntTemp
                BestDistance = Distance
                BestPointIndex = i
                ' When the last segment wins and its projection lands exactly on the final vertex,
                ' the index moves to that vertex (n+1, the vertex count), so PointIndex ranges
                ' from 1 to the vertex count. This happens only when a PointIndex argument was
                ' supplied.
                If i = n Then
                    If Not IsNothing(PointIndex) Then
                        If Project.PointsAreEqual(pntTemp, pntP2) Then BestPointIndex = BestPointIndex + 1
                    End If
                End If
            End If
        Next i
        strMsg = " 4 "
        If Not pntBest Is Nothing Then
            ' The caller gets a new point from MakePoint rather than the projection object
            ' returned by the service.
            ProjectPointToLinearGeometry = MakePoint(pntBest.X, pntBest.Y, pntBest.Z)
        Else
            Err.Raise(vbObjectError + 1, "modGeometry.ProjectPointToLinearGeometry", "Invalid linear geometry (one or zero points)")
        End If
        strMsg = " 5 "
        ' PointIndex is written only when the caller passed a value. A boxed Integer, such as
        ' GetSegment's index variables, is not Nothing even when it holds 0, so those always
        ' receive the index.
        If Not IsNothing(PointIndex) Then PointIndex = BestPointIndex

PROC_EXIT:

        strMsg = " 6 "
        NOReleaseComObject(pntTemp)
        NOReleaseComObject(pntP1)
        NOReleaseComObject(pnts)
        NOReleaseComObject(pntP2)
        NOReleaseComObject(pntP2)
        NOReleaseComObject(Project)

        Exit Function

PROC_ERR:
        MsgBox(Err.Description & strMsg, MsgBoxStyle.OkOnly, "NISContaineTekOk.modGeometry.ProjectPointToLinearGeometry")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Finn kryssuingspunkt mellom et linjesegment og  Intergraph geometri, med global koordinatsytem
    ''' </summary>
    ''' <param name="SegStart">Startpunkt på linjesegment</param>
    ''' <param name="SegEnd">Sluttpunkt på linjesegment</param>
    ''' <param name="Geometry">Intergraph geometri</param>
    ''' <returns>Skjæringspunktet med global koordinatsystem</returns>
    ''' <remarks>Finner de første krysningspunktet etter startpunktet</remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Function IntersectSegmentLinearGeometry(ByVal SegStart As point, ByVal SegEnd As point, ByVal Geometry As Object) As point
        ' Walks the geometry's vertices pairwise in GetPoints order and asks the math service to
        ' intersect the query segment with each pair. It stops at the first pair whose Status
        ' comes back as 1, so the earliest such segment along the geometry wins. There is no error
        ' handler, so failures, including Nothing from GetPoints, reach the caller.
        Dim i As Integer
        Dim n As Integer

        Dim pntP1 As point = Nothing
        Dim pntP2 As point = Nothing
        Dim pntSec As point = Nothing
        Dim pnts As Points = Nothing

        Dim Status As Integer
        Dim Segment As Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService

        Segment = New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService

        ' The segment ends and the vertices below are copied through LocalPoint only when mbDebug
        ' is set.
        SegStart = LocalPoint(SegStart)
        SegEnd = LocalPoint(SegEnd)
        pnts = GetPoints(Geometry)
        n = pnts.Count - 1
        For i = 1 To n
            With pnts
                pntP1 = LocalPoint(.Item(i))
                pntP2 = LocalPoint(.Item(i + 1))
            End With
            Segment.SegmentIntersectSegment(SegStart, SegEnd, pntP1, pntP2, pntSec, Status)
            If Status = 1 Then Exit For
        Next i
        ' The result is whatever the last SegmentIntersectSegment call left in pntSec. When no
        ' segment reports Status 1 it comes from the final segment's call, and with fewer than two
        ' vertices it stays Nothing.
        IntersectSegmentLinearGeometry = pntSec
        ' Cleared so that the release below does not reach the point being returned.
        pntSec = Nothing

        NOReleaseComObject(Segment)
        NOReleaseComObject(pnts)
        NOReleaseComObject(pntP1)
        NOReleaseComObject(pntP2)
        NOReleaseComObject(pntSec)

    End Function
    ''' <summary>
    ''' Da det settes inn objekter i en geometrikollection, settes verdiene til en lokal indre geometri
    ''' </summary>
    ''' <param name="Point">Intergraph punkt</param>
    ''' <returns>Lokal intern punktgeometri</returns>
    ''' <remarks>ved debugging, vil det bli laget nye instanser av lokale punkter</remarks>
    ''' <history>
    '''     2007????    Oppdatert
    ''' </history>
    Function LocalPoint(ByVal Point As point) As point
        ' With mbDebug off, the same point object is returned unchanged. With it on, a new point
        ' carrying the same X, Y and Z is returned instead.
        Dim PointResult As point = Nothing
        If mbDebug Then
            PointResult = New Intergraph.GeoMedia.PBasic.point
            PointResult.X = Point.X
            PointResult.Y = Point.Y
            PointResult.Z = Point.Z
            LocalPoint = PointResult
        Else
            LocalPoint = Point
        End If
        NOReleaseComObject(PointResult)
    End Function


    ''' <summary>
    ''' En funksjon som returnerer en (dyp) kopi av Intergraph geometri
    ''' </summary>
    ''' <param name="Geometry">Intergraph geometri</param>
    ''' <returns>Intergraph geometri av samme type</returns>
    ''' <remarks>Denne funksjonen er tregere enn moderne kopiering</remarks>
    ''' <history>
    '''     2007????    Oppdatert
    ''' </history>
    Function DebugSafeCopyGeometry(ByVal Geometry As Object) As Object
        ' Both paths return a separate geometry. In debug mode the geometry is serialised to a
        ' storage blob and read back; otherwise the math service's CopyGeometry makes the copy.
        Dim Project As Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService
        Project = New Intergraph.GeoMedia.AdvGeoMathSvc.AdvGeoMathService

        Dim GeometryResult As Object = Nothing
        Dim objBlob As Object = Nothing
        Dim Service As GeometryStorageService = Nothing
        If mbDebug Then
            Service = NOCreateObject("GeoMedia.GeometryStorageService")
            Service.GeometryToStorage(Geometry, objBlob)
            Service.StorageToGeometry(objBlob, GeometryResult)
            NOReleaseComObject(Service)
            DebugSafeCopyGeometry = GeometryResult
        Else
            DebugSafeCopyGeometry = Project.CopyGeometry(Geometry)
        End If
        NOReleaseComObject(Service)
        NOReleaseComObject(GeometryResult)
        NOReleaseComObject(objBlob)
        NOReleaseComObject(Project)

    End Function
    ''' <summary>
    ''' Funksjon som regner ut lengden til et segment
    ''' </summary>
    ''' <param name="startPoint">Intergraph punkt (Start)</param>
    ''' <param name="endPoint">Intergraph punkt (Slutt)</param>
    ''' <returns>lengden, i samme enhet som koordinatene</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	20041101	Opprettet
    ''' </history>
    Function SegmentLength(ByVal startPoint As Intergraph.GeoMedia.PBasic.point, ByVal endPoint As Intergraph.GeoMedia.PBasic.point) _
           As Double

        ' Full 3D Euclidean distance, so differing Z values add to the length. Example: (0,0,0) to
        ' (3,4,12) gives sqrt(9+16+144) = 13.
        Dim dx As Double
        Dim dy As Double
        Dim dz As Double

        dx = startPoint.X - endPoint.X
        dy = startPoint.Y - endPoint.Y
        dz = startPoint.Z - endPoint.Z
        SegmentLength = Math.Sqrt(dx ^ 2 + dy ^ 2 + dz ^ 2)

    End Function

    ''' <summary>
    ''' Funksjon som regner ut midtpunktet på en lineær geometri
    ''' </summary>
    ''' <param name="startPoint">Intergraph punkt (Start)</param>
    ''' <param name="endPoint">Intergraph punkt (Slutt)</param>
    ''' <returns>Intergraph punkt</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	20041101	Opprettet
    ''' </history>
    Function MidPointOnSegment(ByVal startPoint As Intergraph.GeoMedia.PBasic.point, ByVal endPoint As Intergraph.GeoMedia.PBasic.point) As Intergraph.GeoMedia.PBasic.point

        ' Halves the difference on each axis, Z included, and returns a new point from MakePoint.
        ' Example: (0,0,0) and (4,2,6) give (2,1,3).
        MidPointOnSegment = MakePoint(startPoint.X + (endPoint.X - startPoint.X) / 2, startPoint.Y + (endPoint.Y - startPoint.Y) / 2, startPoint.Z + (endPoint.Z - startPoint.Z) / 2)

    End Function


    ''' <summary>
    ''' Roter Intergraph geometri om et gitt punkt
    ''' </summary>
    ''' <param name="origin">Origo</param>
    ''' <param name="DegAngle">Rotasjonen</param>
    ''' <param name="Rotate">Punktgeometri som roteres</param>
    ''' <remarks>GeoMedia.GeoMathSvc må være importert</remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Sub RotatePoint(ByVal origin As point, ByVal DegAngle As Double, ByRef Rotate As point)
        ' Rotates Rotate counterclockwise by DegAngle about origin in the X/Y plane, changing its
        ' X and Y in place. Z is untouched, and a negative angle turns clockwise.
        Dim x As Double
        Dim y As Double
        Dim dRadAngle As Double
        Dim Geomath As Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        Geomath = New Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        dRadAngle = DegAngle * Geomath.DegreesToRadiansConversionFactor
        x = Rotate.X - origin.X
        y = Rotate.Y - origin.Y
        ' Both new coordinates come from the offsets x and y saved above, so overwriting Rotate.X
        ' first does not disturb the Rotate.Y result. Example: (2,1) rotated about (1,1) by 90
        ' degrees has offsets (1,0) and becomes (1,2).
        Rotate.X = x * Math.Cos(dRadAngle) - y * Math.Sin(dRadAngle) + origin.X
        Rotate.Y = x * Math.Sin(dRadAngle) + y * Math.Cos(dRadAngle) + origin.Y

        NOReleaseComObject(Geomath)

    End Sub

    ''' <summary>
    ''' Finn retningen mellom to punkter
    ''' </summary>
    ''' <param name="StartPt">Startpunkt</param>
    ''' <param name="EndPt">Sluttpunkt</param>
    ''' <returns>Retning</returns>
    ''' <remarks>GeoMedia.GeoMathSvc må være importert</remarks>
    ''' <history>
    '''     20041101	Opprettet
    '''     20070126    Oppdatert
    ''' </history>
    Function LineDirection(ByVal StartPt As point, ByVal EndPt As point) As Double

        ' Returns the angle of the vector from StartPt to EndPt in degrees, counterclockwise from
        ' the positive X axis; Z is ignored. Example: (0,0) to (0,5) gives 90, and (0,0) to
        ' (-1,-1) gives atan(1) - pi, that is -135.
        Dim x As Double
        Dim y As Double
        Dim Geomath As Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        Geomath = New Intergraph.GeoMedia.GeoMathSvc.GeoMathService


        x = EndPt.X - StartPt.X
        y = EndPt.Y - StartPt.Y
        LineDirection = Geomath.RadiansToDegreesConversionFactor * CDbl(Atn2(y, x))
        NOReleaseComObject(Geomath)


    End Function

    'Map a Y, X coordinate onto an angle between -PI and PI
    'The coordinate (0,0) is returned as 0
    ''' <summary>
    '''Funksjon som konverterer 'rektangulære' til polare koordinater
    ''' </summary>
    ''' <param name="Y">y</param>
    ''' <param name="X">x</param>
    ''' <returns>Vinkelen i radianer</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''     20070126    Oppdatert
    ''' </history>
    Function Atn2(ByVal Y As Double, ByVal X As Double)
        ' Quadrant-aware arctangent built on Math.Atan of Y/X, with X = 0 handled separately to
        ' avoid dividing by zero. The return type is Object, since none is declared. Example: Y =
        ' 1, X = -1 gives atan(-1) + pi = 3pi/4.
        Dim Geomath As Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        Geomath = New Intergraph.GeoMedia.GeoMathSvc.GeoMathService

        If X = 0 Then
            If Y = 0 Then
                Atn2 = 0
            ElseIf Y > 0 Then
                Atn2 = Geomath.PIOver2
            Else
                Atn2 = -Geomath.PIOver2
            End If
        ElseIf X > 0 Then
            'First and Fourth Quadrants
            Atn2 = Math.Atan(Y / X)
        Else
            'Second and Third Quadrants
            If Y > 0 Then
                Atn2 = Math.Atan((Y / X)) + Geomath.PI
            Else
                ' On the negative X axis (Y = 0, X < 0) the Y > 0 test fails, so the result there
                ' is -pi, not pi.
                Atn2 = Math.Atan((Y / X)) - Geomath.PI
            End If
        End If

PROC_EXIT:

        NOReleaseComObject(Geomath)

    End Function

    ''' <summary>
    ''' Funksjon som returnerer geometritypen
    ''' </summary>
    ''' <param name="Geometry">Intergraph geometri</param>
    ''' <returns>Geometritypen som long</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''     20041101    opprettet
    ''' </history>

    Function GetGeometrySubType(ByVal Geometry As Object) As Int32

        ' Maps the concrete geometry type to a numeric code by testing types in a fixed order and
        ' returning on the first match, so the order of the checks decides the code. Anything
        ' unmatched, including Nothing, raises inside the Try; the Catch shows the message, and
        ' the function returns the preset 0.
        GetGeometrySubType = 0


        Try
            If TypeOf Geometry Is ArcGeometry Then
                Return 1
            End If
            If TypeOf Geometry Is BoundaryGeometry Then
                Return 2
            End If
            If TypeOf Geometry Is CompositePolygonGeometry Then
                Return 2
            End If
            If TypeOf Geometry Is CompositePolylineGeometry Then
                Return 1
            End If
            If TypeOf Geometry Is ArcGeometry Then
                Return 3
            End If
            If TypeOf Geometry Is LineGeometry Then
                Return 1
            End If

            If TypeOf Geometry Is OrientedPointGeometry Then
                Return 10
            End If
            If TypeOf Geometry Is PointGeometry Then
                Return 10
            End If

            If TypeOf Geometry Is PolygonGeometry Then
                Return 2
            End If
            If TypeOf Geometry Is PolylineGeometry Then
                Return 1
            End If

            If TypeOf Geometry Is PRaster.RasterGeometry Then
                Return 1
            End If
            If TypeOf Geometry Is RectangleGeometry Then
                Return 1
            End If

            If TypeOf Geometry Is TextPointGeometry Then
                Return 5
            End If
            Err.Raise(vbObjectError + 1, "GetGeometrySubType", "Unknown geometry type ")
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modGeometry.GetGeometrySubType")
        End Try
    End Function

    ''' <summary>
    ''' Funksjon som returneres en Intergraph geometri mellom to punkter
    ''' </summary>
    ''' <param name="Geometry">Intergraph geometri</param>
    ''' <param name="startPoint">Startpunkt (global)</param>
    ''' <param name="endPoint">Sluttpunkt (global)</param>
    ''' <param name="dLength">Segmentlengden som returneres</param>
    ''' <returns>Intergraph geometri</returns>
    ''' <remarks>Observer at linjen blir snudd om TO og FROM indexene er mindre enn FROM indexen</remarks>
    ''' <history>
    ''' 	20041101	Opprettet
    '''     20070126    Oppdatert
    ''' </history>
    Function GetSegment(ByVal Geometry As Intergraph.GeoMedia.PBasic.PolylineGeometry,
                        ByVal startPoint As point,
                        ByVal endPoint As point,
                        Optional ByRef dLength As Double = 0) As Intergraph.GeoMedia.PBasic.PolylineGeometry
        ' Cuts a sub-polyline out of Geometry after projecting both points onto it. With dLength =
        ' 0 it returns the part between the two projections. With dLength non-zero it starts at
        ' the projected start and walks along the line for dLength planar units, ending at an
        ' interpolated point or at the line's end.
        Dim dx As Double
        Dim dy As Double
        Dim dLengthRest As Double
        Dim dxFrom As Double
        Dim dyFrom As Double
        Dim dzFrom As Double
        Dim dLengthPoint As Double
        Dim dLengthSum As Double
        Dim i As Integer
        Dim TempStartPoint As Integer
        Dim TempEndPoint As Integer
        Dim Project As Intergraph.GeoMedia.GeoMathSvc.GeoMathService
        Dim Direction As Integer
        Dim strMsg As String = " 0 "

        On Error GoTo PROC_ERR

        Project = New Intergraph.GeoMedia.GeoMathSvc.GeoMathService
        Direction = 1

        ' The Integer index variables are boxed into the Object parameter and come back holding
        ' the 1-based index of each projection's segment, or the last vertex when the end of the
        ' line is hit.
        startPoint = ProjectPointToLinearGeometry(startPoint, Geometry, TempStartPoint)
        endPoint = ProjectPointToLinearGeometry(endPoint, Geometry, TempEndPoint)
        strMsg = " 1 "
        ' Equal projections are refused by raising, so the handler shows the message and nothing
        ' is built.
        If Project.PointsAreEqual(LocalPoint(startPoint), LocalPoint(endPoint)) = True Then Err.Raise(vbObjectError + 1, "modGeometry.GetSegment", "Start og sluttpunkt for geometrien er lik.  Velg på nytt")

        strMsg = " 2 "
        GetSegment = NOCreateObject("GeoMedia.PolylineGeometry")

        strMsg = " 3 "
        ' Both projections on the same segment with no length given means no vertex lies between
        ' them, so the result is just the two projected points, in argument order.
        If (TempStartPoint = TempEndPoint) And (dLength = 0) Then
            GetSegment.Points.Add(startPoint)
            GetSegment.Points.Add(endPoint)
            Exit Function
        End If

        strMsg = " 4 "
        If dLength <> 0 Then
            ' Length mode keeps the caller's order and chooses a walking direction instead:
            ' backward when the end lies on an earlier segment.
            If (TempEndPoint < TempStartPoint) Then
                Direction = -1
            ElseIf (TempEndPoint = TempStartPoint) Then
                ' On the same segment, both points are compared with geomath_PointDistance against
                ' that segment's first vertex, and a smaller value for endPoint makes the walk go
                ' backward.
                If NoGeometryMath.geomath_PointDistance(endPoint, Geometry.Points.Item(TempEndPoint)) < NoGeometryMath.geomath_PointDistance(startPoint, Geometry.Points.Item(TempEndPoint)) Then
                    Direction = -1
                End If
            End If
        Else
            ' Without a length, an end on an earlier segment is swapped with the start. When the
            ' projections lie on different segments, the result therefore runs in vertex order
            ' whichever argument came first.
            If (TempEndPoint < TempStartPoint) Then
                ' Swap takes Object ByRef. With Option Strict Off, the Integer and point variables
                ' are passed copy-in/copy-out and receive the exchanged values.
                Swap(TempStartPoint, TempEndPoint)
                Swap(startPoint, endPoint)
            End If
        End If

        strMsg = " 5 "
        ' A start projection lies between vertex TempStartPoint and the next vertex, so walking
        ' forward begins at the next vertex and walking backward begins at TempStartPoint itself.
        If Direction > 0 Then
            TempStartPoint = TempStartPoint + 1
        End If
        strMsg = " 6 "
        ' If the end projection sits exactly on the last vertex to be copied, that vertex is
        ' skipped so that endPoint, added after the loop, does not appear twice.
        If Project.PointsAreEqual(LocalPoint(endPoint), LocalPoint(Geometry.Points.Item(TempEndPoint))) Then
            TempEndPoint = TempEndPoint - Direction
        End If

        strMsg = " 7 "
        GetSegment.Points.Add(startPoint)

        strMsg = " 8 "
        ' In length mode the end index is replaced by the first or last vertex, so the walk can
        ' run past endPoint to the end of the line. Distances are measured from the projected
        ' start.
        If dLength <> 0 Then
            dxFrom = startPoint.X
            dyFrom = startPoint.Y
            dzFrom = startPoint.Z
            dLengthSum = 0
            If Direction > 0 Then
                TempEndPoint = Geometry.Points.Count
            Else
                TempEndPoint = 1
            End If
        End If
        strMsg = " 9 "
        ' Example without length: vertices (0,0),(10,0),(10,10),(0,10) with start (5,1) and end
        ' (9,8) project to (5,0) on segment 1 and (10,8) on segment 2. The loop copies only vertex
        ' 2, giving (5,0),(10,0),(10,8).
        For i = TempStartPoint To TempEndPoint Step Direction
            With Geometry.Points.Item(i)
                If dLength <> 0 Then
                    dx = .X - dxFrom
                    dy = .Y - dyFrom
                    dLengthPoint = Math.Sqrt(dx ^ 2 + dy ^ 2)
                    ' Steps are measured in X and Y only, while Z is interpolated. When the next
                    ' vertex would pass dLength, a point is placed the remaining distance along
                    ' that step and the function returns. Example: from (5,0) on the line above
                    ' with dLength 8, vertex (10,0) adds 5 and (10,10) would reach 15, so the last
                    ' point is 3/10 of the way, at (10,3).
                    If dLengthSum + dLengthPoint > dLength Then
                        dLengthRest = dLength - dLengthSum
                        GetSegment.Points.Add(MakePoint(dxFrom + (.X - dxFrom) * dLengthRest / dLengthPoint, _
                                                        dyFrom + (.Y - dyFrom) * dLengthRest / dLengthPoint, _
                                                        dzFrom + (.Z - dzFrom) * dLengthRest / dLengthPoint))
                        Exit Function
                    Else
                        GetSegment.Points.Add(MakePoint(.X, .Y, .Z))
                        dLengthSum = dLengthSum + dLengthPoint
                        dxFrom = .X
                        dyFrom = .Y
                        dzFrom = .Z
                    End If
                Else
                    GetSegment.Points.Add(MakePoint(.X, .Y, .Z))
                End If
            End With
        Next
        strMsg = " 10"
        ' endPoint is appended only in boundary mode. In length mode, a walk that runs out of
        ' vertices before reaching dLength ends at the line's first or last vertex.
        If dLength = 0 Then GetSegment.Points.Add(endPoint)

PROC_EXIT:
        strMsg = " 11"
        NOReleaseComObject(Project)
        Exit Function
PROC_ERR:
        ' On failure, the partly built result is passed to NOReleaseComObject before the message
        ' is shown.
        NOReleaseComObject(GetSegment)
        MsgBox(Err.Description & strMsg, MsgBoxStyle.OkOnly, "NISContaineTekOk.modGeometry.GetSegment")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Bytt om to verdier
    ''' </summary>
    ''' <param name="Val1">Returnerer den første verdien</param>
    ''' <param name="Val2">Returnerer den andre verdien</param>
    ''' <returns>Nothing</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	20041101	Opprettet
    ''' </history>
    Function Swap(ByRef Val1 As Object, ByRef Val2 As Object) As Object
        ' Exchanges the two values through ObTemp. Both arms of each If make the same assignment,
        ' so value and reference arguments are handled alike. The return value is always Nothing.
        Swap = Nothing
        Dim ObTemp As Object

        If IsReference(Val1) = True Then
            ObTemp = Val1
        Else
            ObTemp = Val1
        End If

        If IsReference(Val2) = True Then
            Val1 = Val2
        Else
            Val1 = Val2
        End If

        If IsReference(ObTemp) = True Then
            Val2 = ObTemp
        Else
            Val2 = ObTemp
        End If

    End Function
    'Algoritme for å sjekke geometri leses
    '
    'Finn først et punkt utenfor geometrien
    '
    'Fortsett nordvestover til avstanden (newdist) mellom punktene > length(geom) + 2*max segm avstand
    'Finn alle skjæringspunktet med ytre kant og tell antall skjæringspunkt (N)
    'Hvis N er partall så lengst øst punkt er utenfor geometry
    'Hvis geometry er et areal geometri som ikke lukker, lukk det først
    Function ReorderObject(ByRef objGeom As Object) As Object
        ' Reverses the direction of a line, polyline, arc, polygon or composite. The first four
        ' are reversed in place by the helpers below and the same object is returned. A composite
        ' gets a new composite built from its parts taken last to first, each reversed in turn.
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim CompositeGeom As CompositePolylineGeometry
        Dim TempObj As Object

        ReorderObject = Nothing
        CompositeGeom = Nothing
        TempObj = Nothing

        If TypeOf objGeom Is LineGeometry Then
            ReorderObject = ReorderLineGeometry(CType(objGeom, LineGeometry))
        ElseIf TypeOf objGeom Is PolylineGeometry Then
            ReorderObject = ReorderPolylineGeometry(CType(objGeom, PolylineGeometry))
        ElseIf TypeOf objGeom Is ArcGeometry Then
            ReorderObject = ReorderArcGeometry(CType(objGeom, ArcGeometry))
        ElseIf TypeOf objGeom Is CompositePolylineGeometry Then
            CompositeGeom = NOCreateObject("GeoMedia.CompositePolylineGeometry")
            ' Example: parts A then B become reversed B then reversed A, so the whole path runs
            ' from the old end to the old start.
            For i = CType(objGeom, CompositePolylineGeometry).Count To 1 Step -1
                TempObj = CType(objGeom, CompositePolylineGeometry).Item(i)
                CompositeGeom.Add(ReorderObject(TempObj))
            Next i
            ReorderObject = CompositeGeom
            CompositeGeom = Nothing
        ElseIf TypeOf objGeom Is PolygonGeometry Then
            ReorderObject = ReorderPolygonGeometry(CType(objGeom, PolygonGeometry))
        Else
            ' Other types only show a message, and the result stays Nothing.
            MsgBox("Illegal geometry type : " & TypeName(objGeom), MsgBoxStyle.OkOnly, "modGeometry.ReorderObject")
        End If
PROC_EXIT:
        NOReleaseComObject(CompositeGeom)
        NOReleaseComObject(TempObj)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.ReorderObject")
        Resume PROC_EXIT
    End Function

    Function ReorderLineGeometry(ByRef objGeom As LineGeometry) As LineGeometry
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim Geometry As LineGeometry
        Dim Service As AdvGeoMathSvc.AdvGeoMathService

        Service = New AdvGeoMathSvc.AdvGeoMathService

        i = 1
        ' The coordinates are read from a copy, because writing the new start first would
        ' otherwise lose the old start needed for the new end. The input object itself is changed
        ' and returned.
        Geometry = Service.CopyGeometry(objGeom)
        With objGeom.Start
            .X = Geometry.End.X
            .Y = Geometry.End.Y
            .Z = Geometry.End.Z
        End With
        With objGeom.End
            .X = Geometry.Start.X
            .Y = Geometry.Start.Y
            .Z = Geometry.Start.Z
        End With
        ReorderLineGeometry = objGeom
PROC_EXIT:
        NOReleaseComObject(Geometry)
        NOReleaseComObject(Service)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.ReorderLineGeometry")
        Resume PROC_EXIT
    End Function

    Function ReorderArcGeometry(ByRef objGeom As ArcGeometry) As ArcGeometry
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim Geometry As ArcGeometry
        Dim Service As AdvGeoMathSvc.AdvGeoMathService

        Service = New AdvGeoMathSvc.AdvGeoMathService
        i = 1
        Geometry = Service.CopyGeometry(objGeom)
        With objGeom.Start
            .X = Geometry.End.X
            .Y = Geometry.End.Y
            .Z = Geometry.End.Z
        End With
        With objGeom.End
            .X = Geometry.Start.X
            .Y = Geometry.Start.Y
            .Z = Geometry.Start.Z
        End With
        With objGeom
            ' After the ends are swapped, GreaterThanPi and Radius are written back with the
            ' values the copy held before the swap.
            .GreaterThanPi = Geometry.GreaterThanPi
            .Radius = Geometry.Radius
        End With
        ReorderArcGeometry = objGeom
PROC_EXIT:
        NOReleaseComObject(Geometry)
        NOReleaseComObject(Service)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.ReorderArcGeometry")
        Resume PROC_EXIT
    End Function

    Function ReorderPolylineGeometry(ByRef objGeom As PolylineGeometry) As PolylineGeometry
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim strMsg As String
        Dim Count As Integer
        Dim Geometry As PolylineGeometry
        Dim Service As AdvGeoMathSvc.AdvGeoMathService

        Service = New AdvGeoMathSvc.AdvGeoMathService


        Count = objGeom.Points.Count
        strMsg = "Copy geometry"
        Geometry = Service.CopyGeometry(objGeom)
        i = 1
        strMsg = "Do points"
        ' Vertex i takes the copy's vertex Count+1-i, so with 4 vertices the new order is old 4,
        ' 3, 2, 1. Reading from the copy keeps later reads from seeing values already overwritten.
        ' Only coordinates change; the vertex count stays the same.
        Do Until i > Count
            With objGeom.Points.Item(i)
                .X = Geometry.Points.Item(Count + 1 - i).X
                .Y = Geometry.Points.Item(Count + 1 - i).Y
                .Z = Geometry.Points.Item(Count + 1 - i).Z
            End With
            i = i + 1
        Loop
        strMsg = "end loop"
        ReorderPolylineGeometry = objGeom
        strMsg = "Reordered"
PROC_EXIT:
        NOReleaseComObject(Geometry)
        NOReleaseComObject(Service)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description & ", " & strMsg & ", i: " & i, MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.ReorderPolylineGeometry")
        Resume PROC_EXIT
    End Function

    Function ReorderPolygonGeometry(ByRef objGeom As PolygonGeometry) As PolygonGeometry
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim NumPoints As Integer
        Dim objTemp As PolygonGeometry
        Dim Service As AdvGeoMathSvc.AdvGeoMathService

        Service = New AdvGeoMathSvc.AdvGeoMathService

        NumPoints = objGeom.Points.Count

        i = 1
        objTemp = Service.CopyGeometry(objGeom)
        ' Same mirrored read from a copy as for polylines, applied to the polygon's vertex list so
        ' its vertex order is reversed in place.
        Do Until i > NumPoints
            With objGeom.Points.Item(i)
                .X = objTemp.Points.Item(NumPoints + 1 - i).X
                .Y = objTemp.Points.Item(NumPoints + 1 - i).Y
                .Z = objTemp.Points.Item(NumPoints + 1 - i).Z
            End With
            i = i + 1
        Loop
        ReorderPolygonGeometry = objGeom
PROC_EXIT:
        NOReleaseComObject(objTemp)
        NOReleaseComObject(Service)
        Exit Function
PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "NISCableEditor.modGeometry.ReorderPolygonGeometry")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Dissolve (merge) en Composite geometri
    ''' </summary>
    ''' <param name="objGeo">Complex geometry</param>
    ''' <returns>Simple dissolved geometry (CompositePolyline or PolygonGeometry or Nothing if error)</returns>
    ''' <remarks>This simplifier can be fooled by wonky multiloops and invalid broken geometry. 
    '''   in future, use the geometry validation tools.</remarks>
    Function SimplifyGeometryEx(objGeo As Object) As Object
        ' Merges a composite or collection geometry through the topology factory. The geometry is
        ' serialised to a blob, fed in as one feature of one input group, merged with a tolerance
        ' of about 1 mm in storage units, and read back as a geometry.
        On Error GoTo PROC_ERR

        Dim fTopo As Intergraph.GeoMedia.Topology.TopoFactory = Nothing
        Dim objGeoService As GeometryStorageService = Nothing
        Dim varGeometry As Object = True
        Dim iGroup As Integer
        Dim varBlob As Object = Nothing
        Dim varResult As Object = Nothing
        Dim objTopoSystem As Intergraph.GeoMedia.Topology.TopoSystem = Nothing
        Dim docActive As Intergraph.GeoMedia.GeoMedia.Document = Nothing
        Dim CoordMgr As Intergraph.GeoMedia.PCSS.CoordSystemsMgr = Nothing

        ' Hvis input er av type Point, Line, LineString, Circle eller Arc, gå retur
        If TypeOf objGeo Is PointGeometry _
        Or TypeOf objGeo Is OrientedPointGeometry _
        Or TypeOf objGeo Is TextPointGeometry _
        Or TypeOf objGeo Is LineGeometry _
        Or TypeOf objGeo Is PolylineGeometry _
        Or TypeOf objGeo Is ArcGeometry _
        Or TypeOf objGeo Is RectangleGeometry _
        Or TypeOf objGeo Is PolygonGeometry Then
            ' For these simple types the function ends before any result is assigned, so the
            ' caller gets Nothing, not the input geometry.
            Exit Function
        End If

        fTopo = CreateObject("GeoMedia.TopoFactory")
        objGeoService = gobjGeoApp.CreateService("GeoMedia.GeometryStorageService")

        ' The blob is added inside one feature inside one group, opened and closed in nested
        ' order, before the merge is requested.
        iGroup = fTopo.BeginInputGroup()
        objGeoService.GeometryToStorage(objGeo, varBlob)
        fTopo.BeginInputFeature()
        fTopo.AddGeometryBlob(varBlob)
        fTopo.EndInputFeature()
        fTopo.EndInputGroup()

        ' get clusterTolerance (approximately 1 mm)
        docActive = gobjGeoApp.Document
        CoordMgr = docActive.CoordSystemsMgr
        Dim dScale As Double
        Dim dConvert As Double
        Dim iTolerance As Integer
        Dim iProgress As Integer
        Dim iStatus As Integer

        ' The scale is read from the coordinate system of gobjGeoApp's active document. If that
        ' document or its manager is missing, the read fails and the handler returns Nothing.
        dScale = CType(CoordMgr.CoordSystem, Intergraph.GeoMedia.PCSS.DGMCoordSystem).StorageToProjectionScale
        dConvert = 0.001    'tolerance in metres
        ' The 1 mm tolerance is converted to storage units by dividing by
        ' StorageToProjectionScale. Example: a scale of 1000 gives 0.000001, while a scale at or
        ' below 0.0001 keeps 0.001 as it stands.
        If dScale > 0.0001 Then
            dConvert = 0.001 / dScale
        End If
        iTolerance = 20
        varBlob = fTopo.GetMergedGeometryBlob(dConvert, iTolerance, iProgress, iStatus)

        ' The factory is cleared only after the merged blob has been taken, so the result is read
        ' from varBlob, not from the factory.
        fTopo.ClearAll()
        objGeoService.StorageToGeometry(varBlob, varGeometry)
        varResult = varGeometry
        ' Cleared so that the release below does not reach the geometry being returned.
        varGeometry = Nothing

PROC_EXIT:
        NOReleaseComObject(CoordMgr)
        NOReleaseComObject(docActive)
        NOReleaseComObject(fTopo)
        NOReleaseComObject(fTopo)
        NOReleaseComObject(objTopoSystem)
        NOReleaseComObject(objGeoService)
        NOReleaseComObject(varGeometry)

        ' The error handler also resumes here, so varResult is Nothing unless the merge had
        ' already finished.
        Return varResult

PROC_ERR:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modTopo.SimplifyGeometryEx")
        Resume PROC_EXIT
    End Function

    Function MakePoint(ByVal X As Double, ByVal Y As Double, Optional ByVal Z As Double = 0) As point
        ' Creates a new point with the given coordinates, with Z defaulting to 0. On failure the
        ' caller gets Nothing.
        Dim pntNew As point = Nothing
        MakePoint = Nothing
        Try
            pntNew = NOCreateObject("GeoMedia.Point")
            With pntNew
                .X = X
                .Y = Y
                .Z = Z
            End With
            MakePoint = pntNew
            ' pntNew is cleared once handed to the result, so the Finally call gets Nothing on
            ' success and the new point only if a failure came after it was created.
            pntNew = Nothing
        Catch ex As Exception
            MsgBox(ex.Message, , "TekokAttributes.modOpenNISGlobals.MakePoint")
        Finally
            NOFinalReleaseComObject(pntNew)
        End Try
    End Function

#End Region

End Module
