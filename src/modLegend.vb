' Decides whether a given recordset already has an entry in the active map window's legend. Each
' entry's recordset is unwrapped from a CSSTransformPipe when one is present. If the result passes
' modRecordset.IsOriginatingPipe, its query name (database, tab, table) is matched
' case-insensitively against the connection name and the recordset's source table. A match can
' switch a turned-off entry on and ends the search, while errors are shown in a message box and
' yield False.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia
Imports Gardeto.WinMap.Felles.modUtilGM

''' <summary>
''' Modulen inneholder hjelpe-rutiner for legender i WinMap
''' </summary>
Public Module modLegend

    ''' <summary>
    ''' Sjekk om et recordset blir tegnet inn på kartet.
    ''' </summary>
    ''' <param name="objRecordset">Innkommende recordset</param>
    ''' <param name="objConnection">Databasilkobling til recordsetet</param>
    ''' <param name="turnDisplayModeOn">Sett til true dersom lag som ikke tegnes på kartet skal bli satt til å bli tegnet.</param>
    ''' <returns>True dersom laget er funnet i legenden, ellers false.</returns>
    Public Function IsRecordsetDisplayedInlegend(ByVal objRecordset As Intergraph.GeoMedia.GDO.GRecordset, ByVal objConnection As Intergraph.GeoMedia.PClient.Connection, Optional ByVal turnDisplayModeOn As Boolean = True) As Boolean
        Dim mMap As MapviewLib.GMMapView = Nothing
        Dim mWnd As GeoMedia.MapWindow = Nothing
        Dim mLegend As PView.Legend = Nothing
        Dim mLegendEntries As PView.LegendEntries = Nothing
        Dim mLegendEntry As PView.LegendEntry
        Dim i As Integer
        Dim mCSSTypePipe As PDBPipe.CSSTransformPipe
        Dim mStyleRS As GDO.GRecordset
        Dim mPipeRS As GDO.GRecordset
        Dim mQuery As PDBPipe.Query
        Dim sRS As String
        Dim sRS1 As String
        Dim sDatabase As String
        Dim iIndex As Integer
        Dim sTabellnavn As String
        Dim foundLegend As Boolean
        Dim foundDisplaymode As Boolean

        foundLegend = False
        foundDisplaymode = False
        Try
            ' Casting the active window to MapWindow throws when another kind of window is active;
            ' the outer Catch then reports it and the function returns False.
            mWnd = CType(gobjGeoApp.ActiveWindow, GeoMedia.MapWindow)
            mMap = CType(mWnd.MapView, MapviewLib.GMMapView)
            mLegend = mMap.Legend
            mLegendEntries = mLegend.LegendEntries

            ' Legend entries are indexed from 1, so the loop runs 1 to Count; an empty legend
            ' skips the loop and the result is False.
            For i = 1 To mLegendEntries.Count
                mLegendEntry = mLegendEntries(i)
                mPipeRS = mLegendEntry.InputRecordset
                mCSSTypePipe = Nothing
                Try
                    ' For entries not wrapped in a CSSTransformPipe, GetExtension or the cast
                    ' fails, and the Catch falls back to the entry's own recordset.
                    mCSSTypePipe = CType(mPipeRS.GetExtension("CSSTransformPipe"), PDBPipe.CSSTransformPipe)
                    mStyleRS = CType(mCSSTypePipe.InputRecordset, GDO.GRecordset)
                Catch ex As Exception
                    mStyleRS = mPipeRS
                End Try
                ' The pipe recordset is released here only when a pipe was unwrapped; otherwise
                ' mStyleRS refers to the same recordset and is released below.
                If Not (mCSSTypePipe Is Nothing) Then
                    NOReleaseComObject(mCSSTypePipe)
                    mCSSTypePipe = Nothing

                    If Not (mPipeRS Is Nothing) Then
                        NOReleaseComObject(mPipeRS)
                        mPipeRS = Nothing
                    End If
                End If

                If modRecordset.IsOriginatingPipe(CType(mStyleRS, PClient.GRecordset)) Then
                    mQuery = CType(mStyleRS.GetExtension("Name"), PDBPipe.Query)
                    sRS = mQuery.Name
                    If Not (sRS Is Nothing) Then
                        ' For a name such as "Db1<tab>Roads", the tab at index 3 gives database
                        ' "Db1" and table "Roads"; names without a tab are never compared.
                        If sRS.Contains(vbTab) Then
                            iIndex = sRS.IndexOf(vbTab)
                            sDatabase = sRS.Substring(0, iIndex)
                            sTabellnavn = sRS.Substring(iIndex + 1)
                            'Hent ut tabell fra input-recordsetet
                            sRS1 = modRecordset.GetSourceTableFromRS(CType(objRecordset, PClient.GRecordset))
                            If String.Compare(sRS1, sTabellnavn, True) = 0 AndAlso String.Compare(objConnection.Name, sDatabase, True) = 0 Then
                                'Lag funnet!
                                If turnDisplayModeOn Then
                                    ' Only a turned-off entry is switched on; any other display
                                    ' mode is left as it is.
                                    If mLegendEntry.DisplayMode = PView.ePVLayerDisplayMode.PVLayer_TurnedOff Then
                                        mLegendEntry.DisplayMode = PView.ePVLayerDisplayMode.PVLayer_TurnedOn
                                    End If
                                End If
                                foundLegend = True
                            End If
                        End If
                    End If
                    modUtilGM.NOReleaseComObject(mQuery)
                    mQuery = Nothing
                End If

                If Not (mStyleRS Is Nothing) Then
                    NOReleaseComObject(mStyleRS)
                    mStyleRS = Nothing
                End If

                If Not (mLegendEntry Is Nothing) Then
                    NOReleaseComObject(mLegendEntry)
                    mLegendEntry = Nothing
                End If

                ' Stopping at the first match leaves later entries untouched, even if they show
                ' the same table.
                If foundLegend Then
                    Exit For
                End If
            Next
            ' This is set only after the loop completes, so an exception inside the loop leaves
            ' the result False.
            foundDisplaymode = foundLegend

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, , "modLegend.IsRecordsetDisplayedInlegend")
        Finally
            ' The legend collection and the legend get a final release, while the map view and the
            ' window get an ordinary one.
            If Not (mLegendEntries Is Nothing) Then
                NOFinalReleaseComObject(mLegendEntries)
                mLegendEntries = Nothing
            End If
            If Not (mLegend Is Nothing) Then
                NOFinalReleaseComObject(mLegend)
                mLegend = Nothing
            End If
            If Not (mMap Is Nothing) Then
                NOReleaseComObject(mMap)
                mMap = Nothing
            End If

            If Not (mWnd Is Nothing) Then
                NOReleaseComObject(mWnd)
                mWnd = Nothing
            End If

        End Try

        Return foundDisplaymode

    End Function

End Module
