Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PView

''' <summary>clsMarkObjects: geometries and records marked on the edit service of a map view, and the marking styles.</summary>
Public Class MarkObjectsTests
    Inherits DataTest

    ''' <summary>
    ''' xUnit builds a new test class instance for each test, so every test starts with a fresh
    ''' marker and its own edit service state.
    ''' </summary>
    Private ReadOnly m_marks As New clsMarkObjects()

    ''' <summary>The edit service drawing on the view.</summary>
    Private Function Drawn(Optional view As MapviewLib.GMMapView = Nothing) As GeometryEditService
        ' Single() throws if the view holds no edit service or more than one, so each read here
        ' also checks that marking attached exactly one service.
        Return If(view, Me.View).GeometryEditServices.Single()
    End Function

    Private Function Xs(Optional view As MapviewLib.GMMapView = Nothing) As Double()
        Dim ges = Drawn(view)
        ' Geometries are read back in draw order with 1-based indices. The late-bound Origin
        ' access lets any marked kind that has an origin report its X.
        Return Enumerable.Range(1, ges.GeometryCount()).Select(Function(i) CType(ges.GetGeometry(i), Object).Origin.X).Cast(Of Double)().ToArray()
    End Function

    <Fact>
    Public Sub EachKindIsMarkedWithItsStyle()
        m_marks.SetMapView(View)
        ' Twelve kinds in a fixed order. The expected style string below maps onto them one for
        ' one.
        Dim kinds As Object() = {Polygon(0, 0, 1, 0, 1, 1), New CompositePolygonGeometry(), New RectangleGeometry(),
                                 Line(0, 0, 1, 1), Polyline(0, 0, 1, 1), Arc(), Chain(Line(0, 0, 1, 1)), Group(Line(0, 0, 1, 1)),
                                 New BoundaryGeometry(), Spot(1, 1), New OrientedPointGeometry(), Pt(3, 4, 5)}
        Assert.All(kinds, Sub(g) Assert.True(m_marks.MarkGeometry(g)))
        ' Areas, Lines and Handles (points).
        Dim styles = Enumerable.Range(1, Drawn.GeometryCount()).Select(Function(i) TypeName(Drawn.GetGeometryStyle(i))(0))
        ' TypeName's first letter of each style: the first three kinds get an area style and the
        ' next six a linear style, including the ninth, the boundary. The last three get a handle
        ' style.
        Assert.Equal("AAALLLLLLHHH", String.Concat(styles))
        ' The twelfth mark is Pt(3, 4, 5), and it must be drawn with its Z kept.
        Dim spotted = CType(Drawn.GetGeometry(12), PointGeometry)
        Assert.Equal({3.0, 4, 5}, {spotted.Origin.X, spotted.Origin.Y, spotted.Origin.Z})
    End Sub

    <Fact>
    Public Sub TextAndUnknownKindsAreRefused()
        Using box As New MessageBoxCloser()
            Assert.False(m_marks.MarkGeometry(New TextPointGeometry()))
            Assert.False(m_marks.MarkGeometry("a road"))
            ' The text point and the plain string are each refused with their own message box, and
            ' the texts arrive in call order.
            Assert.Equal({"TextPointGeometry kan ikke merkes", "Objekttypen kan ikke merkes String"}, box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAreMarkedInTheSystemOfTheViewSetLast()
        ' Marks before any SetMapView is called. The return value is the number of marks on the
        ' service, here 1.
        Assert.Equal(1, m_marks.MarkId(Conn, "Roads", 2))
        Dim other As New MapviewLib.GMMapView()
        other.CoordSystemsMgr.CoordSystem.RefSpaceMgr.ProjSpace.FalseEasting = 2000
        m_marks.SetMapView(other)
        ' Passing Nothing must not detach the marker, so the later marks still land on the other
        ' view.
        m_marks.SetMapView(Nothing)
        Dim rs = Open("Roads", "ID > 1")
        rs.MoveNext()
        m_marks.RS_MarkCurrent(rs)
        ' RS_MarkCurrent must leave the cursor where it was, still on ID 3.
        Assert.Equal(3, rs.GFields("ID").Value)
        ' ID 9 matches no row, so nothing is added and the count stays at 2.
        Assert.Equal(2, m_marks.MarkId(Conn, "Roads", 9, "ID"))
        ' The first mark keeps the 1005 it got before the switch. Record 3, at raw x 9, lands at
        ' 2009 under the other view's false easting of 2000, and both are read from the other
        ' view's edit service.
        Assert.Equal({1005.0, 2009}, Xs(other))
    End Sub

    <Fact>
    Public Sub RecordsetsAreMarkedWithARunningCount()
        m_marks.SetMapView(View)
        Assert.Equal(3, m_marks.MarkAll(Open("Roads")))
        Assert.Equal("3 av 3 er merket.", App.StatusBar(1))
        ' The countdown run starts its count at 10 and adds the three roads, giving 13. It shows
        ' 25 as the total in the status bar.
        Assert.Equal(13, m_marks.RS_MarkAll_CountDown(Open("Roads"), 10, 25))
        Assert.Equal("13 av 25 er merket.", App.StatusBar(1))
        Assert.Equal({1001.0, 1005, 1009, 1001, 1005, 1009}, Xs())
        ' With no matching rows, MarkAll reports -1, while the countdown returns its unchanged
        ' starting count of 10.
        Assert.Equal(-1, m_marks.MarkAll(Open("Roads", "ID > 5")))
        Assert.Equal(10, m_marks.RS_MarkAll_CountDown(Open("Roads", "ID > 5"), 10, 25))
        Dim owners As New GDO.GTableDef With {.Name = "Owners"}
        owners.GFields.Append(New GFieldClass With {.Name = "ID", .Type = 4})
        Conn.Database.GTableDefs.Append(owners)
        ' Owners has only an ID field and no geometry, so MarkAll reports -1.
        Assert.Equal(-1, m_marks.MarkAll(Open("Owners")))
    End Sub

    <Fact>
    Public Sub CancelledRunAsksAndKeepsTheMarksWhenNotToldToRemoveThem()
        m_marks.SetMapView(View)
        m_marks.MarkGeometry(Spot(1, 1))
        ' With cancel set, both runs stop and each asks once whether to remove earlier marks.
        ' Closing the box does not confirm removal, so the Spot at x 1 survives alone.
        m_marks.SetCancelMark(True)
        Using box As New MessageBoxCloser()
            Assert.Equal(-1, m_marks.MarkAll(Open("Roads")))
            Assert.Equal(-1, m_marks.RS_MarkAll_CountDown(Open("Roads"), 0, 3))
            Assert.Equal(2, box.Texts.Count)
            Assert.All(box.Texts, Sub(t) Assert.Equal("Vil du fjerne allerede foretatte markeringer?", t))
        End Using
        Assert.Equal("Merking avbrutt.", App.StatusBar(1))
        Assert.Equal({1.0}, Xs())
    End Sub

    <Fact>
    Public Sub MarksAreRemovedByIndexLastOrAll()
        m_marks.SetMapView(View)
        ' Removing the last mark from an empty service must not fail.
        m_marks.RemoveLastGeometry()
        For Each x In {1.0, 2, 3}
            m_marks.MarkGeometry(Spot(x, 0))
        Next
        ' Index 1 removes the mark at x 1, then the last one removes x 3, leaving only x 2. Index
        ' 2 is then out of range and only shows a message.
        m_marks.RemoveGeometry(1)
        m_marks.RemoveLastGeometry()
        Assert.Equal({2.0}, Xs())
        Using box As New MessageBoxCloser()
            m_marks.RemoveGeometry(2)
            Assert.Equal("Ulovlig index i clsMarkObjects.removeGeometry 2", box.Texts.Single())
        End Using
        m_marks.UnmarkAll()
        Assert.Equal(0, Drawn.GeometryCount())
    End Sub

    <Fact>
    Public Sub StyleSettingsRefillTheirStyleAtOnceAndDefaultsRestoreThem()
        m_marks.SetMapView(View)
        m_marks.MarkGeometry(Line(0, 0, 1, 1))
        m_marks.MarkGeometry(Spot(0, 0))
        m_marks.MarkGeometry(Polygon(0, 0, 1, 0, 1, 1))
        Dim linear = CType(Drawn.GetGeometryStyle(1), LinearStyle), handle = CType(Drawn.GetGeometryStyle(2), StyleDefinition)
        Dim area = CType(Drawn.GetGeometryStyle(3), AreaStyle)
        Dim lineNames = {"Color", "Width", "SequenceType", "Translucency", "StartCap", "EndCap"}
        m_marks.LineColor = 255 : m_marks.LineWidth = 9 : m_marks.LineStyle = 2
        m_marks.LineTranslucency = 30 : m_marks.LineStartCap = 1 : m_marks.LineEndCap = 2
        ' Each setter restyles the already drawn line at once. Width comes back as Double and
        ' SequenceType as Short.
        Assert.Equal(New Object() {255, 9.0, 2S, 30, 1, 2}, lineNames.Select(Function(n) linear.StyleProperties(n).Value))
        m_marks.PointColor = 7 : m_marks.PointSize = 0.5 : m_marks.PointShape = 3 : m_marks.PointTranslucency = 20
        ' PointSize 0.5 is stored as Size 50, a factor of 100, and PointShape 3 is stored as
        ' Source 3 typed Short.
        Assert.Equal(New Object() {7, 50.0, 3S, 20}, {"OverrideColor", "Size", "Source", "Translucency"}.Select(Function(n) handle.StyleProperties(n).Value))
        m_marks.FillBackColor = 4 : m_marks.FillForeColor = 6
        ' The boundary colour follows the line colour: 255 here, and &H8D again after defaults are
        ' restored.
        Assert.Equal({4, 6, 255}, {area.BackColor, area.ForeColor, area.Boundary.Color})
        ' The public width field is only read at the next fill, which MarkGeometry(…, False) skips.
        m_marks.mdLinearWidth = 4
        m_marks.MarkGeometry(Line(0, 0, 1, 1), False)
        Assert.Equal(9.0, linear.StyleProperties("Width").Value)
        m_marks.MarkGeometry(Line(0, 0, 1, 1))
        ' An ordinary MarkGeometry refills the linear style, so the width of 4 set in the field
        ' now shows.
        Assert.Equal(4.0, linear.StyleProperties("Width").Value)
        m_marks.SetDefaultMarkAll()
        ' Defaults give line colour &H8D, width 5 and zero for the rest. The handle size is 200,
        ' and the area has back colour -2 and fore colour &H25.
        Assert.Equal(New Object() {&H8D, 5.0, 0S, 0, 0, 0}, lineNames.Select(Function(n) linear.StyleProperties(n).Value))
        Assert.Equal(200.0, handle.StyleProperties("Size").Value)
        Assert.Equal({-2, &H25, &H8D}, {area.BackColor, area.ForeColor, area.Boundary.Color})
    End Sub

    <Fact>
    Public Sub LinearStyleDefinitionIsMadeApart()
        ' Builds a standalone style not tied to any edit service, named LinjeStil, with width 50
        ' and the colour stored as a Long.
        Dim style = m_marks.MakeLinearStyleDefinition(77)
        Assert.Equal("LinjeStil", style.Name)
        Assert.Equal(New Object() {50.0, 77L}, {style.StyleProperties("Width").Value, style.StyleProperties("Color").Value})
        ' Without an argument, the colour is 35.
        Assert.Equal(35L, m_marks.MakeLinearStyleDefinition().StyleProperties("Color").Value)
    End Sub
End Class
