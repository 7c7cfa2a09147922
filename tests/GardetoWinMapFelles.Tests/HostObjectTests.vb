Imports Intergraph.GeoMedia
Imports System.Windows.Forms

''' <summary>
''' Host helpers checked against the per-test application that HostTest installs in gobjGeoApp.
''' </summary>
Public Class HostObjectTests
    Inherits HostTest

    <Fact>
    Public Sub PreferencesReadTrueOnlyWhenSetAndTrue()
        ' The third preference is never set and reads False, as does the one set explicitly to
        ' False.
        Preferences.SetValue("CopyAttributesFromPreviousFeature", True)
        Preferences.SetValue("AutomaticallyAddLegendEntries", False)
        Assert.True(modPreferenceSet.GetPrefSetCopyAttributesFromPreviousFeature())
        Assert.False(modPreferenceSet.GetPrefSetAutomaticallyAddLegendEntries())
        Assert.False(modPreferenceSet.GetPrefSetShowPropertiesDialogAtFeatureCreation())
    End Sub

    <Fact>
    Public Sub ObjectsAreCreatedByProgIdWithAndWithoutAHost()
        ' Objects are created by prog id both through the host and after gobjGeoApp is cleared,
        ' and an unknown prog id raises an exception.
        Assert.IsType(Of PBasic.point)(Felles.NOCreateObject("GeoMedia.Point"))
        gobjGeoApp = Nothing
        Assert.IsType(Of PBasic.point)(modUtilGM.NOCreateObject("GeoMedia.Point"))
        Assert.ThrowsAny(Of Exception)(Function() modUtilGM.NOCreateComObject("GeoMedia.NoSuchThing"))
    End Sub

    <Fact>
    Public Sub ReleasingManagedObjectsSwallowsTheFailure()
        Dim p As New PBasic.point()
        ' These objects are plain .NET objects, so every release call returns 0 without raising,
        ' and so does a release of Nothing.
        Assert.Equal(0, Felles.NOReleaseComObjects(p, Nothing))
        Assert.Equal(0, Felles.NOFinalReleaseComObjects(p))
        Assert.Equal(0, modUtilGM.NOReleaseComObject(p))
        Assert.Equal(0, modUtilGM.NOFinalReleaseComObject(Nothing))
    End Sub

    <Fact>
    Public Sub ActiveWindowIsMapWindowOnlyForAMapWindow()
        ' The default active window is not a map window. Once the host is cleared, the
        ' NullReferenceException reaches the caller.
        Assert.False(modUtilGM.ActiveWindowIsMapWindow())
        App.ActiveWindow = New GeoMedia.MapWindow()
        Assert.True(modUtilGM.ActiveWindowIsMapWindow())
        gobjGeoApp = Nothing
        Assert.Throws(Of NullReferenceException)(Function() modUtilGM.ActiveWindowIsMapWindow())
    End Sub

    <Fact>
    Public Sub ModelessDialogIsShownOwnedByTheHostWindow()
        Using form As New Form()
            modUtilGM.ShowModelessDialogNetGM(form)
            Assert.True(form.Visible)
            ' The dialog is shown and its owner is the host's main window handle.
            Assert.Equal(New IntPtr(App.AppMainhWnd()), form.Owner.Handle)
        End Using
    End Sub

    <Fact>
    Public Sub RangeOfEditServiceGeometries()
        Dim ges As New PClient.GeometryEditService()
        Dim low As PBasic.point = Nothing, high As PBasic.point = Nothing
        ' With no geometries, the call reports False but still assigns low.
        Assert.False(modUtilGM.GetRangeEditSvcGeoms(ges, low, high))
        Assert.NotNull(low)
        For Each xy In {({1.0, 5.0}), ({4.0, 2.0})}
            Dim g As New PBasic.PointGeometry()
            g.Origin.X = xy(0) : g.Origin.Y = xy(1)
            ges.AppendGeometry(g)
        Next
        Assert.True(modUtilGM.GetRangeEditSvcGeoms(ges, low, high))
        ' Minimum and maximum are taken per axis across geometries: (1,5) and (4,2) give low (1,2)
        ' and high (4,5).
        Assert.Equal({1.0, 2.0, 4.0, 5.0}, {low.X, low.Y, high.X, high.Y})
    End Sub

    <Fact>
    Public Sub RangeOfAnUnknownGeometryShowsAMessage()
        Dim ges As New PClient.GeometryEditService()
        ' A string in the service is not a geometry, so the call returns False and shows one
        ' message.
        ges.AppendGeometry("not a geometry")
        Using box As New MessageBoxCloser()
            Assert.False(modUtilGM.GetRangeEditSvcGeoms(ges, Nothing, Nothing))
            Assert.Single(box.Texts)
        End Using
    End Sub
End Class
