' Reads three boolean options from the GeoMedia application's preference set by key name. Each
' function fetches the preference set, calls GetValue and releases the COM object at once. It
' returns the value converted with CBool only when GetValue reported success, and False otherwise.
Imports Intergraph.GeoMedia
Imports Gardeto.WinMap.Felles.modUtilGM
Public Module modPreferenceSet
    Public Function GetPrefSetCopyAttributesFromPreviousFeature() As Boolean
        Dim b As Boolean
        Dim bRes As Boolean = False
        Dim pf As GMService.PreferenceSet = CType(gobjGeoApp.PreferenceSet, GMService.PreferenceSet)
        Dim val As Object = Nothing

        ' The value comes back through val, so pf can be released before val is converted.
        b = pf.GetValue("CopyAttributesFromPreviousFeature", val, 0)
        NOReleaseComObject(pf)
        pf = Nothing
        If (b = True) Then

            ' If GetValue succeeds but leaves val as Nothing, CBool yields False.
            bRes = CBool(val)

        End If
        Return bRes
    End Function

    Public Function GetPrefSetShowPropertiesDialogAtFeatureCreation() As Boolean
        Dim b As Boolean
        Dim bRes As Boolean = False
        Dim pf As GMService.PreferenceSet = CType(gobjGeoApp.PreferenceSet, GMService.PreferenceSet)
        Dim val As Object = Nothing

        b = pf.GetValue("ShowPropertiesDialogAtFeatureCreation", val, 0)
        NOReleaseComObject(pf)
        pf = Nothing
        If (b = True) Then

            bRes = CBool(val)

        End If
        Return bRes
    End Function

    Public Function GetPrefSetAutomaticallyAddLegendEntries() As Boolean
        Dim b As Boolean
        Dim bRes As Boolean = False
        Dim pf As GMService.PreferenceSet = CType(gobjGeoApp.PreferenceSet, GMService.PreferenceSet)
        Dim val As Object = Nothing

        b = pf.GetValue("AutomaticallyAddLegendEntries", val, 0)
        NOReleaseComObject(pf)
        pf = Nothing
        If (b = True) Then

            bRes = CBool(val)

        End If
        Return bRes
    End Function
End Module
