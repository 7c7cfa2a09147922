Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PView

''' <summary>The active map view, locating, snapping (modSnap) and the hover object (SelectObjectGM).</summary>
Public Class MapTests
    Inherits DataTest

    <Fact>
    Public Sub ActiveMapViewIsFoundAndRefreshed()
        ' GetMapView returns the map view of the active window, and a second application answers
        ' for its own window.
        Assert.Same(View, App.GetMapView())
        Dim other As New GeoMedia.Application With {.ActiveWindow = New GeoMedia.MapWindow()}
        Assert.Same(other.ActiveWindow.MapView, other.GetMapView())
        App.RefreshActiveMapView()
        Assert.Equal(1, View.RefreshCount)
        ' A window that is not a map window gives Nothing from GetMapView, yet makes
        ' RefreshActiveMapView throw InvalidCastException.
        App.ActiveWindow = New Object()
        Assert.Null(App.GetMapView())
        Assert.Throws(Of InvalidCastException)(Sub() App.RefreshActiveMapView())
    End Sub

    <Fact>
    Public Sub SingleObjectIsLocatedWithinSixPixelsOfLocatableLayers()
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"))
        Dim located As New LocatedObjectsCollection()
        ' The search reaches six pixels around the spot in world units, on locatable layers only.
        Assert.True(modUtilities.LocateSingleObject(View.Dispatch, Spot(1005, 8), located))
        Assert.Equal(1, located.Item(1).Bookmark)
        Assert.False(modUtilities.LocateSingleObject(View.Dispatch, Spot(1015, 3), located))
        View.WorldPerPixel = 2
        ' At 2 world units per pixel the reach grows to 12 units, enough to find the road from
        ' (1015,3).
        Assert.True(modUtilities.LocateSingleObject(View.Dispatch, Spot(1015, 3), located))
        View.Legend.LegendEntries(1).Locatable = False
        ' A layer that is not locatable is skipped even within reach.
        Assert.False(modUtilities.LocateSingleObject(View.Dispatch, Spot(1015, 3), located))
    End Sub

    <Fact>
    Public Sub SnapSettingsComeFromThePreferencesAndTheActiveView()
        Preferences.SetValue("VectorSnapTypes", 3)
        Preferences.SetValue("SmartLocatePixelTolerance", 4)
        View.WorldPerPixel = 2.5
        ' The world tolerance is the pixel tolerance times world per pixel: 4 × 2.5 = 10.
        Assert.Equal({3.0, 4, 10}, {modSnap.GetVectorSnapTypes(), modSnap.GetPixelToleranceSnap(), modSnap.GetWorldToleranceSnap()})
        App.ActiveWindow = New Object()
        Using box As New MessageBoxCloser()
            ' A window that is not a map window gives 0 and one message.
            Assert.Equal(0.0, modSnap.GetWorldToleranceSnap())
            Assert.Single(box.Texts)
        End Using
        gobjGeoApp = Nothing
        ' With no host, these defaults are returned without a message.
        Assert.Equal({1023.0, 0, 0}, {modSnap.GetVectorSnapTypes(), modSnap.GetPixelToleranceSnap(), modSnap.GetWorldToleranceSnap()})
    End Sub

    <Fact>
    Public Sub PointSnapsToTheNearestLocatedFeature()
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"))
        Dim snapped As point = Nothing, kind = -5
        ' The point moves to (1009,1), and kind is overwritten from -5 to 1.
        Assert.True(modSnap.SnapToLocatedObject(View, Pt(1008, 2), 5, snapped, kind))
        Assert.Equal({1009.0, 1, 1}, {snapped.X, snapped.Y, kind})
        ' The same point fails when the last argument is 2.
        Assert.False(modSnap.SnapToLocatedObject(View, Pt(1008, 2), 5, snapped, kind, 2))
        Assert.False(modSnap.SnapToLocatedObject(View, Pt(1100, 100), 5, snapped, kind))
        ' On a miss, the output is set to the input point and kind is still set to 1.
        Assert.Equal({1100.0, 100, 1}, {snapped.X, snapped.Y, kind})
    End Sub

    <Fact>
    Public Sub PointSnapsToAVertexOrEdgeOfAGeometryWithinTheTolerance()
        Dim x = 1.0, y = 2.0
        ' Without the last argument, (5,1) does not snap, and x and y keep their previous values 1
        ' and 2.
        modSnap.SnapPointToGeometry(Line(0, 0, 10, 0), 5, 1, x, y)
        Assert.Equal({1.0, 2}, {x, y})
        ' With 2 as the last argument, (5,1) snaps onto the edge at (5,0).
        modSnap.SnapPointToGeometry(Line(0, 0, 10, 0), 5, 1, x, y, 2)
        Assert.Equal({5.0, 0}, {x, y})
        ' (9.95,0.05) snaps to the vertex (10,0).
        modSnap.SnapPointToGeometry(Line(0, 0, 10, 0), 9.95, 0.05, x, y)
        Assert.Equal({10.0, 0}, {x, y})
        ' (5,9.96) snaps onto the polygon's top edge at (5,10).
        modSnap.SnapPointToGeometry(Polygon(0, 0, 10, 0, 10, 10, 0, 10), 5, 9.96, x, y)
        Assert.Equal({5.0, 10}, {x, y})
        Using box As New MessageBoxCloser()
            ' Input that is not a geometry is reported with one message.
            modSnap.SnapPointToGeometry("no geometry", 5, 1, x, y)
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub HoverObjectFollowsItsViewsMouseUntilDisposed()
        Preferences.SetValue("SmartLocatePixelTolerance", 4)
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"))
        View.WorldLeft = 1000 : View.WorldTop = 10
        Dim hover As New SelectObjectGM()
        ' The hover object starts with mouse events ignored, so the first move below locates
        ' nothing.
        Assert.True(hover.IgnoreMouseEvents)
        ' Private fields read by reflection. These are live objects, so later checks see the hover
        ' object's changes.
        Dim located = CType(Field(hover, "m_objLocatedObjects"), LocatedObjectsCollection)
        Dim timer = CType(Field(hover, "m_tmrNotMoved"), System.Windows.Forms.Timer)
        View.RaiseMouseMove(5, 5)
        Assert.Equal(0, located.Count)
        hover.IgnoreMouseEvents = False
        View.RaiseMouseMove(5, 5)
        ' The same move, once accepted, finds road 1 and starts the not-moved timer.
        Assert.Equal(1, located.Item(1).Bookmark)
        Assert.True(timer.Enabled)
        View.RaiseMouseMove(300, 300)
        ' A move far from any feature empties the located collection.
        Assert.Equal(0, located.Count)
        ' A tick that fails is reported once and stops the timer.
        App.ActiveWindow = Nothing
        Using box As New MessageBoxCloser()
            hover.GetType().GetMethod("OnTimerEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(hover, {timer, EventArgs.Empty})
            Assert.Single(box.Texts)
        End Using
        Assert.False(timer.Enabled)
        hover.Dispose()
        ' Dispose switches mouse events off again. The later move is ignored, and a second Dispose
        ' does not raise.
        Assert.True(hover.IgnoreMouseEvents)
        View.RaiseMouseMove(5, 5)
        hover.Dispose()
        ' With no active window left, constructing another hover object raises an exception.
        Assert.ThrowsAny(Of Exception)(Function() New SelectObjectGM())
    End Sub

    Private Shared Function Field(owner As Object, name As String) As Object
        ' Reads a private instance field by exact name. A renamed field makes GetField return
        ' Nothing, and the call fails.
        Return owner.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(owner)
    End Function
End Class
