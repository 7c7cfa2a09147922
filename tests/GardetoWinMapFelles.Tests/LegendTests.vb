Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PView

''' <summary>modDisplayFeature and modLegend: recordsets shown as layers of a map view's legend, found, reopened and grouped.</summary>
Public Class LegendTests
    Inherits DataTest

    ''' <summary>
    ''' Legend entries are numbered from 1, and entry 1 is the top of the legend.
    ''' </summary>
    Private ReadOnly Property Entries As LegendEntries
        Get
            Return View.Legend.LegendEntries
        End Get
    End Property

    Private Function Titles() As String()
        ' Titles are listed top first, read from each entry's Title property.
        Return Entries.Cast(Of LegendEntry)().Select(Function(e) CStr(e.PropertySet("Title").Value)).ToArray()
    End Function

    <Fact>
    Public Sub RecordsetIsShownReprojectedAtTheTopOfTheLegend()
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"))
        Dim style = modStyles.GetLineStyle()
        ' A newly shown recordset goes above the existing layers, so "Long road" ends up first.
        modDisplayFeature.DisplayGRecordset(View, Open("Roads", "ID = 2"), "Long road", style)
        Assert.Equal({"Long road", "Roads"}, Titles())
        ' Two layers were shown, yet the view was fitted only once.
        Assert.Equal(1, View.FitCount)
        ' The "ID = 2" filter leaves one row in the layer.
        Assert.Equal({2.0, 1005, 5}, Rows(Entries(1).InputRecordset))
        Assert.Same(style, Entries(1).Style)
        ' The layer shown without a style argument still gets a style.
        Assert.NotNull(Entries(2).Style)
        Assert.Equal(GMLegendEntryLoadStatusConstants.gmlssReady, Entries(1).Status)
    End Sub

    <Fact>
    Public Sub ScaleRangeAppliesOnlyWithinItsBoundsAndAFailureIsShown()
        ' "S" is shown first, so after "T" is added it sits at entry 2.
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "S", dMinDisplayScale:=500, dMaxDisplayScale:=50000, bLocatable:=False)
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "T", dMinDisplayScale:=0.5, dMaxDisplayScale:=50000)
        Assert.Equal(GMLegendEntryDisplayModeConstants.gmlmScale, Entries(2).DisplayMode)
        Assert.Equal({500.0, 50000}, Entries(2).DisplayScaleRange)
        Assert.False(Entries(2).Locatable)
        ' A minimum of 0.5 lies outside the accepted bounds, so "T" is simply turned on, with no
        ' scale range, and stays locatable.
        Assert.Equal(ePVLayerDisplayMode.PVLayer_TurnedOn, Entries(1).DisplayMode)
        Assert.Null(Entries(1).DisplayScaleRange)
        Assert.True(Entries(1).Locatable)
        Using box As New MessageBoxCloser()
            ' A missing view is reported with one message and does not raise.
            modDisplayFeature.DisplayGRecordset(Nothing, Open("Roads"))
            Assert.Single(box.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub ReplacedLayerKeepsItsPlaceTitleStyleAndTooltip()
        Dim style = modStyles.GetLineStyle()
        For Each title In {"A", "B", "C"}
            ' All three layers share the custom key, so only their titles tell them apart. After
            ' the loop the order is C, B, A.
            modDisplayFeature.DisplayGRecordset(View, Open("Roads"), title, style, sCustomPropertySet:="Key")
        Next
        Entries(2).PropertySet.Append(New GeoMedia.GMProperty With {.Name = "MapWindowToolTip", .Value = 42})
        ' Replacing "B" keeps its position, title, old style and tooltip and swaps in the rows of
        ' "ID = 3". The tooltip value comes back as the string "42".
        modDisplayFeature.DisplayGRecordset(View, Open("Roads", "ID = 3"), "B", modStyles.GetSymbolStyle(), sCustomPropertySet:="Key", bReplaceLegendEntry:=True)
        Assert.Equal({"C", "B", "A"}, Titles())
        Assert.Same(style, Entries(2).Style)
        Assert.Equal("42", Entries(2).PropertySet("MapWindowToolTip").Value)
        Assert.Equal({3.0, 1009, 1}, Rows(Entries(2).InputRecordset))
        Dim other = modStyles.GetSymbolStyle()
        ' Only with the override flag does the style passed in replace the existing one.
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "B", other, sCustomPropertySet:="Key", bReplaceLegendEntry:=True,
                                            bOverRideStyleforReplacedLegendEntry:=True)
        Assert.Same(other, Entries(2).Style)
        Assert.Same(Entries(2), modDisplayFeature.GetRSLegendEntry(View, "Key", "B"))
        ' The key lookup is case-sensitive: "key" finds nothing, and neither does an unknown
        ' title.
        Assert.Null(modDisplayFeature.GetRSLegendEntry(View, "key", "B"))
        Assert.Null(modDisplayFeature.GetRSLegendEntry(View, "Key", "D"))
        ' Replaced into a group, the layer leaves the top of the tree from its own place.
        modDisplayFeature.CreateLegendGroup(View, "Roads group", "G")
        ' Replacing into group G removes "B" from the top level.
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "B", sCustomPropertySet:="Key", bReplaceLegendEntry:=True, sLegendGroupName:="G")
        Dim tree = View.Legend.GroupEntries.Cast(Of LegendEntry)()
        Assert.Equal({"C", "A", "Roads group"}, tree.Select(Function(e) CStr(e.PropertySet("Title").Value)))
        Assert.Same(Entries(2), tree.Last().GroupEntries(1))
    End Sub

    <Fact>
    Public Sub ReopenedLayerRereadsItsTableAndReloadsAfterErrors()
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "A", sCustomPropertySet:="Key")
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "B", sCustomPropertySet:="Key")
        ' Entry 2 is layer "A", because "B" was shown after it.
        Dim entry = Entries(2)
        AddRows("Roads", {4, "E39", 1.0, True, DBNull.Value, Spot(2, 2)})
        entry.InputRecordset.Close()
        ' The closed recordset is loaded again, leaving the entry needing a reopen.
        entry.LoadData()
        ' Reopening "A" returns 2 and brings back the ready status. Its record count of 4 includes
        ' the row just added, so the table was read again.
        Assert.Equal(2, modDisplayFeature.ReopenRSLegendEntry(View, "Key", "A"))
        Assert.Equal(GMLegendEntryLoadStatusConstants.gmlssReady, entry.Status)
        Assert.Equal(4, entry.InputRecordset.RecordCount)
        ' A title that no layer has gives 0.
        Assert.Equal(0, modDisplayFeature.ReopenRSLegendEntry(View, "Key", "C"))
    End Sub

    <Fact>
    Public Sub GroupIsMadeOnceAndTakesALayer()
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "A")
        Assert.Equal("Veier", modDisplayFeature.CreateLegendGroup(View, "Roads group", "Veier"))
        ' Group names are matched without regard to case, so "VEIER" returns the existing "Veier"
        ' and adds nothing.
        Assert.Equal("Veier", modDisplayFeature.CreateLegendGroup(View, "Again", "VEIER"))
        ' Without a name, the group gets a generated, non-empty one.
        Dim unnamed = modDisplayFeature.CreateLegendGroup(View, "Unnamed")
        Dim tree = View.Legend.GroupEntries
        ' The top level holds layer A, the named group and the unnamed group.
        Assert.Equal(3, tree.Count)
        Assert.NotEmpty(unnamed)
        Assert.Equal(unnamed, tree(3).Name)
        Dim group = tree(2)
        Assert.Equal(New Object() {"Roads group", 0, 1}, {"Title", "Collapsed", "GroupVisible"}.Select(Function(n) group.PropertySet(n).Value))
        Assert.Equal(LegendEntryPurposeConstants.gmgpLegendGroup, group.Purpose)
        ' The group name in lower case still finds "Veier".
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), "B", sLegendGroupName:="veier")
        ' The flat entry list includes the grouped layer "B", at the top.
        Assert.Equal({"B", "A"}, Titles())
        Assert.Same(Entries(1), group.GroupEntries(1))
        ' The top level keeps A first and puts groups after it, in the order they were made. "B"
        ' appears only inside its group.
        Assert.Equal({Entries(2), group, tree(3)}, tree.Cast(Of LegendEntry)())
    End Sub

    <Fact>
    Public Sub LayerRegisteredAsAFeatureQueryIsFoundAndSwitchedOn()
        Dim roads = Open("Roads")
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"))
        ' A layer shown without the query-folder flag is not found by this check.
        Assert.False(modLegend.IsRecordsetDisplayedInlegend(roads, Conn))
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), bAddtoQueryFolder:=True)
        ' Showing the recordset twice with the flag still registers only one feature query.
        modDisplayFeature.DisplayGRecordset(View, Open("Roads"), bAddtoQueryFolder:=True)
        Dim features = App.GetQueryFolder().QuerySubFolders("Features").Queries
        Assert.Equal(1, features.Count)
        ' The query name is the connection name, a tab, and the table name.
        Assert.Equal("Conn1" & vbTab & "Roads", features(1).Name)
        Entries(1).DisplayMode = ePVLayerDisplayMode.PVLayer_TurnedOff
        ' With the last argument False, a found layer is left switched off.
        Assert.True(modLegend.IsRecordsetDisplayedInlegend(roads, Conn, False))
        Assert.Equal(ePVLayerDisplayMode.PVLayer_TurnedOff, Entries(1).DisplayMode)
        ' By default, a found layer is switched back on.
        Assert.True(modLegend.IsRecordsetDisplayedInlegend(roads, Conn))
        Assert.Equal(ePVLayerDisplayMode.PVLayer_TurnedOn, Entries(1).DisplayMode)
        ' A connection with another name does not match.
        Assert.False(modLegend.IsRecordsetDisplayedInlegend(roads, New Connection With {.Name = "Conn2"}))
        App.ActiveWindow = Nothing
        Using box As New MessageBoxCloser()
            ' Without an active window, the check returns False and shows one message.
            Assert.False(modLegend.IsRecordsetDisplayedInlegend(roads, Conn))
            Assert.Single(box.Texts)
        End Using
    End Sub
End Class
