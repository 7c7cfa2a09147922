Imports Intergraph.GeoMedia

''' <summary>Sets gobjGeoApp to a fresh stand-in application for each test, and clears it after.</summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected ReadOnly App As New GeoMedia.Application()

    Protected Sub New()
        gobjGeoApp = App
    End Sub

    Protected ReadOnly Property Preferences As GMService.PreferenceSet
        Get
            Return CType(App.PreferenceSet, GMService.PreferenceSet)
        End Get
    End Property

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        gobjGeoApp = Nothing
    End Sub
End Class
