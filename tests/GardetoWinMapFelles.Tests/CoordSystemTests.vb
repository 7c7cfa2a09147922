Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient

''' <summary>Spatial-filter geometries and transforms, coordinate-system ids and zones, preferences, command line.</summary>
Public Class CoordSystemTests
    Inherits DataTest

    <Fact>
    Public Sub FilterGeometryMovesFromTheViewToTheServer()
        ' Each call to Open("Roads") is made afresh, so the field and the recordset handed to
        ' TransFormGeomToServer are separate objects over the same layer.
        Dim field = Open("Roads").GFields("GEOM")
        Dim csm = View.CoordSystemsMgr
        Dim box = modSpatFilter.SpatialFilterGeometry(1000, 0, 1010, 5)
        ' The box comes back as a closed five-point ring starting at (minX, minY) and going up,
        ' right, down and back to the start.
        Assert.Equal({1000.0, 0, 1000, 5, 1010, 5, 1010, 0, 1000, 0}, Coords(box.Points))
        ' Here the server coordinates are the view's shifted by -1000 in X: (1000,0) becomes
        ' (0,0). The reverse direction adds 1000, so the box's point 1 at X 1000 comes back at
        ' 2000.
        Dim server = {0.0, 0, 0, 5, 10, 5, 10, 0, 0, 0}
        Assert.Equal(server, Coords(modSpatFilter.TransFormGeomToServer(csm, Open("Roads"), "GEOM", box).Points))
        Assert.Equal(server, Coords(modSpatFilter.TransFormGeomToServer2(csm, field, box).Points))
        Assert.Equal(2000.0, modSpatFilter.TransFormGeom(csm, field, box, TransformDirectionConstants.gmtdFromServer).Points(1).X)
        ' The box still holds its view coordinates, so the transforms return new geometry rather
        ' than moving it.
        Assert.Equal(1000.0, box.Points(1).X)
        Dim filterBlob As Object = Nothing
        Assert.True(modSpatFilter.SpatialFilterToBlob(csm, field, box, filterBlob))
        ' On success the blob is the server-side polygon, not the view-side box.
        Assert.Equal(Blob(Polygon(server)), filterBlob)
    End Sub

    <Fact>
    Public Sub FailedTransformsAreShownAndGiveNothing()
        Dim field = Open("Roads").GFields("GEOM")
        Using box As New MessageBoxCloser()
            ' "SHAPE" is not a field of Roads, so the transform yields Nothing.
            Assert.Null(modSpatFilter.TransFormGeomToServer(View.CoordSystemsMgr, Open("Roads"), "SHAPE", Spot(0, 0)))
            ' Datum 49 on the server makes the next transforms fail. Each failure returns Nothing
            ' or False and shows a message.
            Server.RefSpaceMgr.GeogSpace.GeodeticDatumVal = 49
            Assert.Null(modSpatFilter.TransFormGeom(View.CoordSystemsMgr, field, Spot(0, 0)))
            Dim blob As Object = "kept"
            Assert.False(modSpatFilter.SpatialFilterToBlob(View.CoordSystemsMgr, field, Spot(0, 0), blob))
            ' A failed SpatialFilterToBlob leaves the ByRef blob as it was.
            Assert.Equal("kept", blob)
            Assert.Contains("does not reproject", box.Texts(1))
            Assert.Equal(4, box.Texts.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GeometryMovesInPlaceFromTheManagerOrAServerToAServer()
        ' These helpers change g through ByRef instead of returning a result: (1001,1) becomes
        ' (1,1) on the server.
        Dim g As Object = Spot(1001, 1)
        modUtilities.TransformGeometryFromCoordSysMgrToServer(g, View.CoordSystemsMgr, Conn, "Roads")
        Assert.Equal({1.0, 1}, Coord(g.Origin))
        Dim north As New PCSS.CoordSystem()
        north.RefSpaceMgr.ProjSpace.FalseNorthing = 50
        ' A false northing of 50 on the target system adds 50 to Y. Going back the other way
        ' without a manager restores Y to 1.
        modUtilities.TransformGeometryFromServerToServer(g, View.CoordSystemsMgr, Conn, Server.GUID, Conn, north.GUID)
        Assert.Equal({1.0, 51}, Coord(g.Origin))
        modUtilities.TransformGeometryFromServerToServer(g, Nothing, Conn, north.GUID, Conn, Server.GUID)
        Assert.Equal({1.0, 1}, Coord(g.Origin))
    End Sub

    <Fact>
    Public Sub CoordinateSystemsOfAFieldAndOfTheDocument()
        Server.RefSpaceMgr.ProjSpace.ZoneVal = 32
        Dim cs = Open("Roads").CoordSystem()
        ' The field's system is a separate object that carries the server's GUID and its zone 32.
        Assert.NotSame(Server, cs)
        Assert.Equal({Server.GUID, "32"}, {cs.GUID, CStr(cs.RefSpaceMgr.ProjSpace.ZoneVal)})
        Assert.Same(App.Document.CoordSystemsMgr.CoordSystem, App.GetCoordSystem())
    End Sub

    ''' <summary>A stored coordinate system; lon in degrees.</summary>
    Private Shared Function Cs(datum As Integer, datumName As String, algorithm As String, Optional algorithmValue As Integer = 0,
                               Optional lon As Double = 0, Optional zone As Integer = 0, Optional ellipsoid As String = "") As PCSS.CoordSystem
        Dim result As New PCSS.CoordSystem()
        With result.RefSpaceMgr
            .GeogSpace.GeodeticDatumVal = datum : .GeogSpace.GeodeticDatumStr = datumName : .GeogSpace.EllipsoidStr = ellipsoid
            .ProjSpace.ProjAlgorithmStr = algorithm : .ProjSpace.ProjAlgorithmVal = algorithmValue
            ' LonOfOrig is stored in radians. For example, lon 10.5 degrees gives about 0.1833.
            .ProjSpace.LonOfOrig = lon * Math.PI / 180 : .ProjSpace.ZoneVal = zone
        End With
        Return result
    End Function

    <Fact>
    Public Sub CoordinateSystemIdsAndZones()
        Dim utm = Cs(49, "EUREF89 (ETRS89)", "Universal Transverse Mercator", zone:=32)
        Dim ed50 = Cs(4, "European 1950", "Universal Transverse Mercator", zone:=33)
        Dim ngo = Cs(75, "NGO 1948", "transverse mercator", lon:=10 + 43 / 60 + 22.5 / 3600)
        Dim ntm = Cs(49, "EUREF89 (ETRS89)", "Transverse Mercator", algorithmValue:=6, lon:=10.5)
        ' A system with datum 50 gets id 0 even with a UTM zone set.
        Assert.Equal({22, 33, 3, 210, 0}, {modCoorsystem.GetKoordSysId(utm), modCoorsystem.GetKoordSysId(ed50), modCoorsystem.GetKoordSysId(ngo),
                     modCoorsystem.GetKoordSysId(ntm), modCoorsystem.GetKoordSysId(Cs(50, "WGS84", "Universal Transverse Mercator", zone:=32))})
        Assert.Equal({32, 33, 0}, {modCoorsystem.GetUtmZone(utm), modCoorsystem.GetUtmZone(ed50), modCoorsystem.GetUtmZone(ngo)})
        Assert.Equal({3, 3, 0}, {modCoorsystem.GetNGOZone(ngo), modCoorsystem.GetZoneValueFromLonOrigin(ngo), modCoorsystem.GetNGOZone(utm)})
        Assert.Equal(1, modCoorsystem.GetZoneValueFromLonOrigin(Cs(75, "NGO 1948", "Transverse Mercator", lon:=6 + 3 / 60 + 22.5 / 3600)))
        ' The same local datum counts as local only with the "Modified Bessel" ellipsoid.
        Assert.True(modCoorsystem.IsCoordSystemLocal(Cs(0, "Local - Oslo", "Rectangular Grid", ellipsoid:="Modified Bessel")))
        Assert.False(modCoorsystem.IsCoordSystemLocal(Cs(0, "Local - Oslo", "Rectangular Grid", ellipsoid:="Bessel")))
        ' With BaseStorageType 1, the id is 0 for systems that gave 3 and 22 before.
        ngo.BaseStorageType = 1
        utm.BaseStorageType = 1
        Assert.Equal({0, 0}, {modCoorsystem.GetKoordSysId(ngo), modCoorsystem.GetKoordSysId(utm)})
    End Sub

    <Fact>
    Public Sub PreferencesAreReadWithDefaults()
        Preferences.SetValue("On", True)
        Preferences.SetValue("Count", "12")
        Preferences.SetValue("Scale", 2.5)
        ' Names that were never set read as False or 0, with no message.
        Assert.Equal({True, False}, {modUtilities.GetPreferenceSetBoolValue("On"), modUtilities.GetPreferenceSetBoolValue("Unset")})
        Assert.Equal({12, 0}, {modUtilities.GetPreferenceSetIntValue("Count"), modUtilities.GetPreferenceSetIntValue("Unset")})
        Assert.Equal({2.5, 0}, {modUtilities.GetPreferenceSetDoubleValue("Scale"), modUtilities.GetPreferenceSetDoubleValue("Unset")})
        Using box As New MessageBoxCloser()
            ' A count that cannot be read as a number gives 0 and exactly one message.
            Preferences.SetValue("Count", "many")
            Assert.Equal(0, modUtilities.GetPreferenceSetIntValue("Count"))
            Assert.Single(box.Texts)
        End Using
        ' With no application object, even a set preference reads as False.
        gobjGeoApp = Nothing
        Assert.False(modUtilities.GetPreferenceSetBoolValue("On"))
    End Sub

    <Fact>
    Public Sub CommandLineIsSplitOnSpaces()
        Dim args = modUtilities.GetCommandLine()
        ' Joining the parts with single spaces gives back Command(), and no part keeps a space
        ' inside it.
        Assert.Equal(Command(), String.Join(" ", args))
        Assert.DoesNotContain(args, Function(a) a.Contains(" "))
    End Sub
End Class
