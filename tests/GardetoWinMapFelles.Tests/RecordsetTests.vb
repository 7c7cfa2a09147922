Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

''' <summary>modRecordset's jobs on whole recordsets: opening, reprojecting, re-filtering and stored queries.</summary>
Public Class RecordsetTests
    Inherits DataTest

    <Fact>
    Public Sub TableOpensFilteredSpatiallyFilteredAndReprojected()
        Dim rs As GRecordset = Nothing
        ' Rows come back as triples of ID and coordinates. The spatial filter is given in view
        ' coordinates, where X is shifted by 1000, and only ID 1 at (1001,1) passes both filters.
        modRecordset.CreateRecordset(View, Conn, "Roads", "NAME LIKE 'E*'", rs, objGeomSF:=modGeom.RectToPolygonGeom(1000, 0, 1010, 3))
        Assert.Equal({1.0, 1001, 1}, Rows(rs))
        Conn.SpatialFilter = New SpatialFilter With {.Geometry = modGeom.RectToPolygonGeom(1004, 0, 1010, 6)}
        Assert.Equal({3.0, 1009, 1}, Rows(modRecordset.GetRecordset(View, Conn, "Roads", "ID > 2", True)))
        ' Without the transform flag, the rows keep their raw coordinates. The connection's
        ' spatial filter from x 1004 still drops ID 1 at 1001.
        Assert.Equal({2.0, 5, 5, 3, 9, 1}, Rows(modRecordset.GetRecordset(View, Conn, "Roads", "")))
    End Sub

    <Fact>
    Public Sub CreateRecordsetHandsBackNothingThePipeOrTheConnectionsChoice()
        Dim rs As GRecordset = Open("Roads")
        ' An empty table name replaces the recordset passed in with Nothing.
        modRecordset.CreateRecordset(View, Conn, "", "", rs)
        Assert.Null(rs)
        ' bDoNotOpenRS leaves the pipe closed until its Notification reopens it. Since bTransform
        ' is False, x stays at 9.
        modRecordset.CreateRecordset(View, Conn, "Roads", "ID = 3", rs, bTransform:=False, bDoNotOpenRS:=True)
        Dim notification = CType(rs.GetExtension("Notification"), Notification)
        Assert.Equal(EgNotify.egClosed, notification.Status)
        notification.Reopen()
        Assert.Equal({3.0, 9, 1}, Rows(rs))
        Conn.SpatialFilter = New SpatialFilter With {.Geometry = modGeom.RectToPolygonGeom(1000, 0, 1002, 2)}
        ' With no view, the connection's spatial filter (x 1000–1002) is used instead of the
        ' geometry passed in. So ID 1 appears at 1001 and not ID 3 at 1009.
        modRecordset.CreateRecordset(Nothing, Conn, "Roads", "", rs, True, True, modGeom.RectToPolygonGeom(1008, 0, 1010, 2))
        Assert.Equal({1.0, 1001, 1}, Rows(rs))
    End Sub

    <Fact>
    Public Sub TableWithoutGeometryIsOnlyAttributeFilteredAndAnUnknownTableIsReported()
        AddTable("Owners", {"ID", 4})
        AddRows("Owners", {7}, {8})
        Dim rs As GRecordset = Nothing
        ' Owners has no geometry field, so the spatial geometry is ignored and only ID > 7
        ' applies.
        modRecordset.CreateRecordset(View, Conn, "Owners", "ID > 7", rs, objGeomSF:=Spot(0, 0))
        Assert.Equal(8, rs.GFields("ID").Value)
        Assert.Equal(1, rs.RecordCount)
        Using box As New MessageBoxCloser()
            Dim before = rs
            ' An unknown table leaves rs as it was and shows two messages.
            modRecordset.CreateRecordset(View, Conn, "Bridges", "", rs)
            Assert.Same(before, rs)
            Assert.Equal(2, box.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RecordsetIsReprojected()
        ' Reprojecting to the view shifts every X by 1000 and leaves Y unchanged.
        Assert.Equal({1.0, 1001, 1, 2, 1005, 5, 3, 1009, 1}, Rows(modRecordset.TransformRS(View, Open("Roads"), "GEOM")))
        Dim other As New PCSS.CoordSystemsMgrClass()
        other.CoordSystem.RefSpaceMgr.ProjSpace.FalseNorthing = -10
        ' A false northing of -10 turns the raw Y of 5 into -5, and the field then reports the
        ' target system's GUID.
        Dim rs = modUtilities.TransformRStoCurrent(other, Open("Roads", "ID = 2"), "GEOM")
        Assert.Equal({2.0, 5, -5}, Rows(rs))
        Assert.Equal(other.CoordSystem.GUID, rs.GFields("GEOM").CoordSystemGUID)
    End Sub

    <Fact>
    Public Sub ReprojectionNeedsAFieldAndSystemsThatDifferOnlyInFalseOrigin()
        Dim rs = Open("Roads")
        ' An empty field name hands back the same recordset untouched.
        Assert.Same(rs, modRecordset.TransformRS(View, rs, ""))
        Assert.Equal(1001.0, Rows(modRecordset.TransformRS(Nothing, rs, "GEOM"))(1))
        ' A different zone makes the systems differ by more than their false origin, so
        ' TransformRS gives Nothing and a message.
        View.CoordSystemsMgr.CoordSystem.RefSpaceMgr.ProjSpace.ZoneVal = 32
        Using box As New MessageBoxCloser()
            Assert.Null(modRecordset.TransformRS(View, rs, "GEOM"))
            Assert.Contains("does not reproject", box.Texts.Single())
        End Using
    End Sub

    <Fact>
    Public Sub PipelineIsRefilteredAtItsOrigin()
        Dim rs As GRecordset = Nothing
        modRecordset.CreateRecordset(View, Conn, "Roads", "ID = 1", rs)
        ' The filters are applied at the origin pipe: ID = 1 is replaced by ID > 2 together with
        ' the rectangle, which leaves ID 3.
        Assert.True(modRecordset.ApplySpatialFilterToRS(View, rs, modGeom.RectToPolygonGeom(1004, 0, 1010, 6), "GEOM", "ID > 2"))
        Assert.Equal({3.0, 1009, 1}, Rows(rs))
        Dim origin = modRecordset.GetOriginatingPipeFromRS(rs)
        Assert.Equal("ID > 2", origin.Filter)
        Assert.False(modRecordset.IsOriginatingPipe(rs))
        Assert.True(modRecordset.IsOriginatingPipe(origin.OutputRecordset))
    End Sub

    <Fact>
    Public Sub OriginIsFoundThroughFilterTransformAndSubsetPipes()
        Dim origin = Open("Roads")
        Dim filter As New PDBPipe.AttributeFilterPipe With {.InputRecordset = origin, .Filter = "ID > 1"}
        Dim subset As New PPipe.SpatialSubsetPipe With {.InputRecordset = modRecordset.TransformRS(View, filter.OutputRecordset, "GEOM")}
        ' The search walks back from the subset pipe through the transform and attribute filter
        ' pipes to the recordset first opened.
        Assert.Same(origin, modRecordset.GetOriginatingPipeFromRS(subset.OutputRecordset))
        Dim memory = modRecordset.CreateInMemoryRS("G", Server.GUID)
        ' An in-memory recordset has no origin, so filtering it returns False.
        Assert.Null(modRecordset.GetOriginatingPipeFromRS(memory))
        Assert.False(modRecordset.ApplySpatialFilterToRS(View, memory, Spot(0, 0), "G"))
    End Sub

    <Fact>
    Public Sub FeatureQueryIsMadeOnceReprojectedAndFoundAfter()
        Conn.SpatialFilter = New SpatialFilter With {.Geometry = modGeom.RectToPolygonGeom(1000, 0, 1002, 2)}
        ' No feature query exists yet, so Get gives Nothing. Find then builds one, ignoring the
        ' connection's spatial filter, since all three reprojected rows appear.
        Assert.Null(modRecordset.GetQueryRecordsetFeatures(Conn, "Roads"))
        Dim rs = modRecordset.FindQueryRecordset(Conn, "roads")
        Assert.Equal({1.0, 1001, 1, 2, 1005, 5, 3, 1009, 1}, Rows(rs))
        ' Names are matched ignoring case. After Close, Find hands back the same object reopened.
        ' It is stored in the Features folder under the connection name, a tab and the upper-case
        ' name.
        Assert.Same(rs, modRecordset.GetQueryRecordsetFeatures(Conn, "ROADS"))
        rs.Close()
        Assert.Same(rs, modRecordset.FindQueryRecordset(Conn, "Roads"))
        Assert.False(rs.EOF)
        Assert.Same(rs, App.GetQueryFolder().QuerySubFolders("Features").GetQueryRs("Conn1" & vbTab & "ROADS"))
    End Sub

    <Fact>
    Public Sub QueryRecordsetIsNarrowedByAFilterPipe()
        ' The egQuery option narrows the feature query through a filter pipe, and the query itself
        ' keeps its 3 rows. Option 7 gives Nothing.
        Assert.Equal({1.0, 1001, 1, 2, 1005, 5}, Rows(modRecordset.GetRecordset(Nothing, Conn, "Roads", "NAME > 'E'", nOption:=EgSearchType.egQuery)))
        Assert.Equal(3, modRecordset.FindQueryRecordset(Conn, "Roads").RecordCount)
        Assert.Null(modRecordset.GetRecordset(View, Conn, "Roads", "", nOption:=7))
    End Sub

    <Fact>
    Public Sub StoredQueryIsFoundByItsWholeNameAndReopened()
        Dim query = CType(Open("Roads", "ID = 2").GetExtension("Name"), PDBPipe.Query)
        query.Name = "Long roads"
        App.GetQueryFolder().QuerySubFolders("Queries").Queries.Append(query)
        query.Recordset.Close()
        ' A stored query is found by its whole name, ignoring case, and its closed recordset is
        ' reopened. A plain table name is not a query, and FindQueryRS then returns Nothing
        ' without a message.
        Assert.True(modRecordset.QueryExists(Conn, "LONG ROADS"))
        Assert.Equal({2.0, 5, 5}, Rows(modRecordset.FindQueryRS(Conn, "long roads")))
        Assert.False(modRecordset.QueryExists(Conn, "Roads"))
        Using box As New MessageBoxCloser()
            Assert.Null(modRecordset.FindQueryRS(Conn, "Roads"))
            Assert.Empty(box.Texts)
        End Using
    End Sub
End Class
