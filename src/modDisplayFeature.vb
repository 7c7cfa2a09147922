' These helpers put GeoMedia recordsets into a map view's legend and manage legend groups, query
' folder entries and recordset refreshes. DisplayGRecordset builds or reuses a legend entry, tags
' it with a caller-chosen property name and value, places it in the legend and can move it into a
' named group. RemoveFromLegend, GetRSLegendEntry and ReopenRSLegendEntry find an entry again by
' that same name/value tag, so the property name must match the one given to DisplayGRecordset.
' For a group to be used, CreateLegendGroup must have created it first. Each method releases the
' COM wrappers it obtained in its Finally block, and all but GetRSLegendEntry report errors in a
' message box instead of throwing.
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.GeoMedia
Imports Intergraph.GeoMedia.PDBPipe

Public Module modDisplayFeature
    ''' <summary>
    ''' Shows objRS in objMapView's legend. With bReplaceLegendEntry and a non-empty
    ''' sCustomPropertySet, an existing entry with the same tag is removed, and a copy of it is
    ''' reused at the same position. Otherwise a new entry is created and inserted at position 1.
    ''' Errors are shown to the user and not rethrown, so the caller cannot tell whether the entry
    ''' was added.
    ''' </summary>
    Public Sub DisplayGRecordset(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, _
                                 ByVal objRS As Intergraph.GeoMedia.PClient.GRecordset, _
                                 Optional ByVal sLegendEntryTitle As String = "", _
                                 Optional ByVal oStyle As Intergraph.GeoMedia.PView.StyleDefinition = Nothing, _
                                 Optional ByVal overRideGeomFieldName As String = "", _
                                 Optional ByVal bAddtoQueryFolder As Boolean = False, _
                                 Optional ByVal sCustomPropertySet As String = "", _
                                 Optional ByVal bReplaceLegendEntry As Boolean = False, _
                                 Optional ByVal dMinDisplayScale As Double = 0, _
                                 Optional ByVal dMaxDisplayScale As Double = 0, _
                                 Optional ByVal sLegendGroupName As String = "", _
                                 Optional ByVal bLocatable As Boolean = True, _
                                 Optional ByVal bOverRideStyleforReplacedLegendEntry As Boolean = False)


        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objPropertyTT As GMProperty = Nothing
        Dim objPropertyCPS As GMProperty = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend
        Dim objStyle As Intergraph.GeoMedia.PView.StyleDefinition = Nothing
        Dim objTransformedFeatureRS As Intergraph.GeoMedia.PClient.GRecordset = Nothing
        objLegend = Nothing
        objStyle = Nothing
        Dim oStyleToReplace As Intergraph.GeoMedia.PView.StyleDefinition = Nothing
        Dim objLegendEntrybyCPS As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Try
            Dim sGeomFieldName As String
            Dim iSubType As Integer
            Dim iIndex As Integer
            Dim sCustomPropertyValue As String
            Dim bAppend As Boolean
            Dim bReplace As Boolean


            iIndex = 0

            ' The tag value and the title are the same string. When no title is given, the source
            ' table of the first field is used, so a recordset with no fields fails here.
            If sLegendEntryTitle = "" Then
                sCustomPropertyValue = objRS.GFields(0).SourceTable
            Else
                sCustomPropertyValue = sLegendEntryTitle
            End If

            'check and remove existing legend entry (if flag is set)
            If bReplaceLegendEntry And (sCustomPropertySet <> "") Then

                ' These go into RemoveFromLegend as bCopyStyleUsed=False and
                ' bCopyLegendEntryUsed=True, so only the matched entry is copied. oStyleToReplace
                ' comes back Nothing.
                bAppend = False
                bReplace = True

                ' Returns the 1-based position the old entry held, or 0 if no entry matched, in
                ' which case objLegendEntrybyCPS stays Nothing.
                iIndex = RemoveFromLegend(objMapView, sCustomPropertySet, sCustomPropertyValue, oStyleToReplace, objLegendEntrybyCPS, bAppend, bReplace)

            End If

            objLegend = objMapView.Legend

            ' A copied entry keeps its style, title and tag properties, so the new-entry setup
            ' below is skipped for it.
            If objLegendEntrybyCPS Is Nothing Then
                objLegendEntry = NOCreateComObject("GeoMedia.LegendEntry")
            Else
                objLegendEntry = objLegendEntrybyCPS
            End If

            objPropertyTT = NOCreateComObject("GeoMedia.GMProperty")
            
            ' The geometry field name drives both the subtype lookup for the default style and the
            ' entry's GeometryFieldName, so an override must name a real geometry field in objRS.
            If overRideGeomFieldName <> "" Then
                sGeomFieldName = overRideGeomFieldName
            Else
                sGeomFieldName = GetGeometryFieldNameFromRS(objRS)
            End If

            ' The entry displays the transformed recordset, while objRS itself is still used for
            ' the subtype lookup and the query folder. Only the transformed one is released in
            ' Finally.
            objTransformedFeatureRS = TransformRS(objMapView, objRS, sGeomFieldName)

            ' A style is only chosen for a brand-new entry. A style built here from the geometry
            ' subtype is owned by this method and released in Finally, but a caller-supplied
            ' oStyle is not.
            If objLegendEntrybyCPS Is Nothing AndAlso oStyleToReplace Is Nothing Then
                If oStyle Is Nothing Then

                    'get the geometry field subtype
                    iSubType = GetGeometryFieldSubTypeFromRS(objRS, sGeomFieldName)

                    objStyle = GetStyleObject(iSubType)

                Else
                    objStyle = oStyle
                End If
            End If

            ' Needs the global application object, because the query folder is reached through its
            ' document.
            If bAddtoQueryFolder And (Not gobjGeoApp Is Nothing) Then
                AddtoQueryFolder(objRS, objTransformedFeatureRS)
            End If

            With objPropertyTT
                .Name = "Title"
            End With

            With objLegendEntry
                ' Set on both new and reused entries, because RemoveFromLegend clears
                ' InputRecordset on the copy it returns.
                .InputRecordset = objTransformedFeatureRS
                .GeometryFieldName = sGeomFieldName

                ' New entry: style, title, tag, scale range and locatability are set only here.
                If objLegendEntrybyCPS Is Nothing Then
                    If (Not oStyleToReplace Is Nothing) Then
                        .Style = oStyleToReplace
                    Else
                        .Style = objStyle
                    End If
                    If sLegendEntryTitle = "" Then
                        objPropertyTT.Value = sCustomPropertyValue
                    Else
                        objPropertyTT.Value = sCustomPropertyValue
                    End If

                    .PropertySet.Append(objPropertyTT)

                    ' This tag property is what RemoveFromLegend, GetRSLegendEntry and
                    ' ReopenRSLegendEntry later search for by name and value.
                    If sCustomPropertySet <> "" Then
                        'Make a custom property so we can lookup legend entries in the future
                        objPropertyCPS = NOCreateComObject("GeoMedia.GMProperty")

                        objPropertyCPS.Name = sCustomPropertySet
                        objPropertyCPS.Value = sCustomPropertyValue

                        .PropertySet.Append(objPropertyCPS)

                        ' The property is released right after Append, so the entry's property set
                        ' holds the only reference this method still needs.
                        NOFinalReleaseComObject(objPropertyCPS)

                        If Not objPropertyCPS Is Nothing Then
                            objPropertyCPS = Nothing
                        End If

                    End If

                    ' A scale range is applied only when it is valid and within 1 to
                    ' 1,000,000,000. For example, 500 and 50000 switch the entry to scale display
                    ' mode. The default 0 and 0 fails min < max, so the entry keeps its default
                    ' display mode.
                    If dMinDisplayScale < dMaxDisplayScale And _
                    dMinDisplayScale >= 1 And dMaxDisplayScale <= 1000000000 Then
                        .DisplayMode = Intergraph.GeoMedia.PView.GMLegendEntryDisplayModeConstants.gmlmScale
                        .SetDisplayScaleRange(dMinDisplayScale, dMaxDisplayScale)
                    End If

                    ' Only False is written, so the default True leaves whatever locatability the
                    ' new entry already has.
                    If bLocatable = False Then
                        .Locatable = bLocatable
                    End If

                Else
                    ' A reused entry keeps its copied style unless the caller asks for the
                    ' override and also passes oStyle.
                    If bOverRideStyleforReplacedLegendEntry = True Then
                        If bReplaceLegendEntry AndAlso (Not oStyle Is Nothing) Then
                            .Style = oStyle
                        End If

                    End If
                End If
            End With

            ' The first entry in an empty legend also triggers Fit, so the view zooms to this
            ' data. Later entries leave the view extent alone.
            If objLegend.LegendEntries.Count = 0 Then
                'add the new legend entry at the top of the Legend
                objLegend.LegendEntries.Append(objLegendEntry)
                objLegendEntry.LoadData()
                objMapView.Fit()
            Else
                ' Worked case: 4 entries with the match at 4. After removal 3 remain, and iIndex 4
                ' > 3, so the copy is appended at the end, which is again position 4. A match at 2
                ' of 4 is reinserted at 2.
                If bReplaceLegendEntry AndAlso iIndex > 0 Then
                    If iIndex <= objLegend.LegendEntries.Count Then
                        objLegend.LegendEntries.Append(objLegendEntry, iIndex)
                    Else
                        objLegend.LegendEntries.Append(objLegendEntry)
                    End If
                Else
                    objLegend.LegendEntries.Append(objLegendEntry, 1)
                End If
                objLegendEntry.LoadData()
            End If

            ' The entry was just added to the top level. If a group with this name exists
            ' (compared case-insensitively), the entry is moved into it. If no group matches, the
            ' entry stays at the top level.
            If sLegendGroupName <> "" Then
                Dim objLegGroup As Intergraph.GeoMedia.PView.LegendEntry = Nothing
                Dim bFound As Boolean

                bFound = False

                For Each objLegGroup In objLegend.GroupEntries
                    bAppend = False
                    If UCase(objLegGroup.Name) = UCase(sLegendGroupName) Then
                        'remove the reference from the group entries (top-level), at the position it was appended
                        objLegend.GroupEntries.Remove(If(bReplaceLegendEntry AndAlso iIndex > 0, Math.Min(iIndex, objLegend.LegendEntries.Count), 1))
                        'add it to the group entries (inside)
                        objLegGroup.GroupEntries.Append(objLegendEntry, 1)
                        bAppend = True
                    End If

                    ' Each group wrapper is released as it is visited, including the matching one
                    ' after the move. The loop stops after the first match.
                    NOReleaseComObject(objLegGroup)
                    objLegGroup = Nothing

                    If bAppend = True Then
                        Exit For
                    End If
                Next

            End If

        Catch ex As Exception
            ' Any failure above, including one from the helper calls, ends up here. Finally still
            ' runs.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modDisplayFeature.DisplayGRecordset")
        Finally

            ' objStyle is released only when it was made here. If it is the caller's oStyle, the
            ' caller keeps ownership.
            If Not objStyle Is Nothing Then
                If Not oStyle Is Nothing Then
                    If Not Object.ReferenceEquals(oStyle, objStyle) Then
                        NOReleaseComObject(objStyle)
                    End If
                Else
                    NOReleaseComObject(objStyle)
                End If
            End If

            If Not objStyle Is Nothing Then
                objStyle = Nothing
            End If

            If Not oStyleToReplace Is Nothing Then
                NOReleaseComObject(oStyleToReplace)
                oStyleToReplace = Nothing
            End If

            ' The entry is final-released even when it is already in the legend. The legend holds
            ' its own reference, and the wrapper here is only this method's handle.
            NOFinalReleaseComObject(objLegendEntry)
            If Not objLegendEntry Is Nothing Then
                objLegendEntry = Nothing
            End If

            NOFinalReleaseComObject(objPropertyTT)
            If Not objPropertyTT Is Nothing Then
                objPropertyTT = Nothing
            End If

            NOFinalReleaseComObject(objTransformedFeatureRS)
            If Not objTransformedFeatureRS Is Nothing Then
                objTransformedFeatureRS = Nothing
            End If

            NOFinalReleaseComObject(objLegend)
            If Not objLegend Is Nothing Then
                objLegend = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Registers objRS as a query in the document's "Features" query folder, named by connection
    ''' name and table joined with a tab. If a query of that name already exists, its recordset's
    ''' notification is reopened instead.
    ''' </summary>
    Private Sub AddtoQueryFolder(ByVal objRS As Intergraph.GeoMedia.PClient.GRecordset, ByVal objRsTr As Intergraph.GeoMedia.PClient.GRecordset)
        Dim objDoc As Intergraph.GeoMedia.GeoMedia.Document
        Dim objQuery As Intergraph.GeoMedia.PDBPipe.Query
        Dim objParentFolder As Intergraph.GeoMedia.PDBPipe.QueryFolder = Nothing
        Dim objQuerys As Intergraph.GeoMedia.PDBPipe.Queries
        Dim objappendQuery As Intergraph.GeoMedia.PDBPipe.Query
        Dim objQueryFolder As Intergraph.GeoMedia.PDBPipe.QueryFolder
        Dim objQueryFolders As Intergraph.GeoMedia.PDBPipe.QueryFolders
        Dim objOF As Intergraph.GeoMedia.PClient.OriginatingPipe = Nothing
        Dim objConn As Intergraph.GeoMedia.PClient.Connection
        Dim i As Integer
        objappendQuery = Nothing
        objQuery = Nothing
        objDoc = Nothing
        objQueryFolder = Nothing
        objQueryFolders = Nothing
        objQuerys = Nothing

        Try

            If Not gobjGeoApp Is Nothing Then
                objDoc = gobjGeoApp.Document
                objQueryFolder = objDoc.QueryFolder
                objQueryFolders = objQueryFolder.QuerySubFolders
                ' Item throws if the document has no "Features" subfolder, and the catch below
                ' then reports it.
                objParentFolder = objQueryFolders.Item("Features")
                objQuerys = objParentFolder.Queries

                Dim bFound As Boolean

                ' Recordsets without an originating pipe (GetOriginatingPipeFromRS returning
                ' Nothing) are skipped silently.
                objOF = GetOriginatingPipeFromRS(objRS)

                If Not objOF Is Nothing Then

                    objConn = objOF.Connection

                    ' Both recordsets' Name extensions get the same name. The one taken from objRS
                    ' is what gets appended or matched.
                    objappendQuery = objRsTr.GetExtension("Name")

                    objappendQuery.Name = objConn.Name & vbTab & objOF.Table

                    objappendQuery = objRS.GetExtension("Name")


                    objappendQuery.Name = objConn.Name & vbTab & objOF.Table

                    ' bFound is True here when no query of the same name exists yet. A
                    ' case-insensitive name match sets it False.
                    bFound = True

                    For i = 1 To objQuerys.Count

                        objQuery = objQuerys.Item(i)
                        If UCase(objQuery.Name) = UCase(objappendQuery.Name) Then
                            bFound = False
                        End If
                        NOReleaseComObject(objQuery)
                        objQuery = Nothing

                    Next i

                    ' New name: the query is appended. Existing name: a duplicate is not appended,
                    ' and the existing query's notification is reopened if it is not already open.
                    If bFound = True Then
                        objQuerys.Append(objappendQuery)
                    Else
                        Dim objNotify As Intergraph.GeoMedia.PClient.Notification = Nothing
                        objNotify = objappendQuery.Recordset.GetExtension("Notification")
                        If objNotify.Status <> Intergraph.GeoMedia.PClient.GVNotificationStatusConstants.gvnOpen Then
                            objNotify.Reopen()
                        End If
                        If Not objNotify Is Nothing Then
                            NOFinalReleaseComObject(objNotify)
                            objNotify = Nothing
                        End If
                    End If


                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modDisplayFeature.AddtoQueryFolder")
        Finally
            ' Releases run in the reverse order of acquisition, from query down to document.
            ' objConn is not released here.
            If Not objappendQuery Is Nothing Then
                NOFinalReleaseComObject(objappendQuery)
                objappendQuery = Nothing
            End If

            If Not objQuery Is Nothing Then
                NOFinalReleaseComObject(objQuery)
                objQuery = Nothing
            End If


            If Not objOF Is Nothing Then
                NOReleaseComObject(objOF)
                objOF = Nothing
            End If

            If Not objParentFolder Is Nothing Then
                NOFinalReleaseComObject(objParentFolder)
                objParentFolder = Nothing
            End If

            If Not objQuerys Is Nothing Then
                NOReleaseComObject(objQuerys)
                objQuerys = Nothing
            End If

            If Not objQueryFolders Is Nothing Then
                NOReleaseComObject(objQueryFolders)
                objQueryFolders = Nothing
            End If

            If Not objQueryFolder Is Nothing Then
                NOReleaseComObject(objQueryFolder)
                objQueryFolder = Nothing
            End If

            If Not objDoc Is Nothing Then
                NOReleaseComObject(objDoc)
                objDoc = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Finds the first top-level legend entry whose property named sCustomPropertySet holds
    ''' sCustomPropertyValue, removes it, and returns its 1-based position, or 0 when there is no
    ''' match or an error occurs. The style copy and entry copy go back through the ByRef arguments
    ''' when requested.
    ''' </summary>
    Private Function RemoveFromLegend(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, _
                                ByVal sCustomPropertySet As String, _
                                ByVal sCustomPropertyValue As String, _
                                ByRef StyleUsed As Intergraph.GeoMedia.PView.StyleDefinition, _
                                ByRef LegendEntryUsed As Intergraph.GeoMedia.PView.LegendEntry, _
                                Optional ByVal bCopyStyleUsed As Boolean = False, _
                                Optional ByVal bCopyLegendEntryUsed As Boolean = True) As Integer

        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objProperty As GMProperty = Nothing
        Dim objProperties As GMProperties = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend
        Dim iCount As Integer
        iCount = 0
        Dim iReturnIndex As Integer = 0
        objLegend = Nothing

        ' Both outputs are cleared first, so callers see Nothing whenever no match is found.
        StyleUsed = Nothing

        LegendEntryUsed = Nothing

        Try
            Dim sPropertyValue As String
            Dim bContinue As Boolean
            Dim i As Integer

            objLegend = objMapView.Legend

            If objLegend.LegendEntries.Count > 0 Then

                ' iCount tracks the 1-based position of the entry being examined. If the loop runs
                ' to the end without a match, it finishes at Count + 1, which the test below
                ' treats as not found.
                iCount = 1
                bContinue = False

                For Each objLegendEntry In objLegend.LegendEntries
                    bContinue = False
                    bContinue = True
                    ' Only the first property with the tag name is considered. Entries without
                    ' that property are skipped.
                    If Not objLegendEntry.PropertySet Is Nothing Then
                        objProperties = objLegendEntry.PropertySet
                        For i = 1 To objProperties.Count
                            If objProperties.Item(i).Name = sCustomPropertySet Then 'Must also check to see if the property exists and the value implies this is our legend entry
                                objProperty = objProperties.Item(i)
                                bContinue = False
                                Exit For
                            End If
                        Next i
                    End If

                    ' A tag with an empty value never matches, even when sCustomPropertyValue is
                    ' empty.
                    If bContinue = False Then
                        sPropertyValue = objProperty.Value

                        If sPropertyValue <> "" Then
                            If sPropertyValue = sCustomPropertyValue Then
                                Exit For
                            End If
                        End If
                    End If

                    iCount = iCount + 1
                Next

                ' Example: entries [A, B, C] with the tag on B. The loop exits at iCount 2, and 2
                ' <= 3 means a match.
                If iCount <= objLegend.LegendEntries.Count Then
                    ' A Copy of the style is returned, so the caller owns it and it outlives the
                    ' removed entry.
                    If bCopyStyleUsed Then

                        Dim objStyledefinition As Intergraph.GeoMedia.PView.StyleDefinition
                        objStyledefinition = objLegendEntry.Style

                        StyleUsed = objStyledefinition.Copy()
                        NOFinalReleaseComObject(objStyledefinition)
                        objStyledefinition = Nothing

                    End If

                    ' The copy is made before Remove because objLegendEntry is released
                    ' afterwards.
                    If bCopyLegendEntryUsed Then
                        LegendEntryUsed = objLegendEntry.Copy()
                        If Not objLegendEntry.PropertySet Is Nothing Then
                            objProperties = objLegendEntry.PropertySet
                            For i = 1 To objProperties.Count
                                ' The map tooltip property is carried onto the copy by hand. An
                                ' empty value is not copied.
                                If objProperties.Item(i).Name = "MapWindowToolTip" Then
                                    objProperty = objProperties.Item(i)
                                    If objProperty.Value Is Nothing Then
                                        Exit For
                                    End If

                                    ' A FunctionalAttribute is passed on as the object itself. Any
                                    ' other value is passed as its string form.
                                    If TypeOf objProperty.Value Is FunctionalAttribute Then
                                        SetLegendEntryExtendedProperty(LegendEntryUsed, "MapWindowToolTip", objProperty.Value)
                                    Else
                                        SetLegendEntryExtendedProperty(LegendEntryUsed, "MapWindowToolTip", objProperty.Value.ToString)
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' Removal is by the position found above, which is only valid while the legend
                    ' is not changed in between.
                    objLegend.LegendEntries.Remove(iCount)

                    If Not LegendEntryUsed Is Nothing Then
                        ' The copy is returned without a recordset. DisplayGRecordset assigns a
                        ' new one before re-adding it.
                        LegendEntryUsed.InputRecordset = Nothing
                    End If

                    iReturnIndex = iCount

                End If


            End If

        Catch ex As Exception
            ' On error the return value is 0, even if the entry was already removed. Any outputs
            ' set before the error stay set.
            MsgBox(ex.Message + vbLf + ex.StackTrace, MsgBoxStyle.OkOnly, "modDisplayFeature.RemoveFromLegend")
        Finally
            If Not objProperty Is Nothing Then
                NOFinalReleaseComObject(objProperty)
                objProperty = Nothing
            End If


            If Not objProperties Is Nothing Then
                NOFinalReleaseComObject(objProperties)
                objProperties = Nothing
            End If

            If Not objLegendEntry Is Nothing Then
                NOFinalReleaseComObject(objLegendEntry)
                objLegendEntry = Nothing
            End If

            If Not objLegend Is Nothing Then
                NOFinalReleaseComObject(objLegend)
                objLegend = Nothing
            End If
        End Try

        Return iReturnIndex

    End Function

    ''' <summary>
    ''' Returns the first top-level legend entry whose sCustomPropertySet property equals
    ''' sCustomPropertyValue, or Nothing. The legend is not changed, and errors are swallowed
    ''' silently, giving Nothing.
    ''' </summary>
    Public Function GetRSLegendEntry(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, _
                                ByVal sCustomPropertySet As String, _
                                ByVal sCustomPropertyValue As String) As Intergraph.GeoMedia.PView.LegendEntry

        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objProperty As GMProperty = Nothing
        Dim objProperties As GMProperties = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend = Nothing
        Dim objReturnLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim iCount As Integer

        Try
            Dim sPropertyValue As String
            Dim bContinue As Boolean
            Dim i As Integer

            objLegend = objMapView.Legend

            If objLegend.LegendEntries.Count > 0 Then


                iCount = 1
                bContinue = False

                ' Same matching rule as RemoveFromLegend: the first property with the tag name, a
                ' non-empty value, and an exact value match.
                For Each objLegendEntry In objLegend.LegendEntries
                    bContinue = False
                    bContinue = True
                    If Not objLegendEntry.PropertySet Is Nothing Then
                        objProperties = objLegendEntry.PropertySet
                        For i = 1 To objProperties.Count
                            If objProperties.Item(i).Name = sCustomPropertySet Then
                                objProperty = objProperties.Item(i)
                                bContinue = False
                                Exit For
                            End If
                        Next i
                    End If

                    If bContinue = False Then
                        sPropertyValue = objProperty.Value

                        If sPropertyValue <> "" Then
                            If sPropertyValue = sCustomPropertyValue Then
                                Exit For
                            End If
                        End If
                    End If

                    iCount = iCount + 1
                    ' Non-matching entries are released as the loop passes them. The matching
                    ' entry leaves the loop through Exit For before this release, so it is still
                    ' held.
                    If Not objLegendEntry Is Nothing Then
                        NOReleaseComObject(objLegendEntry)
                        objLegendEntry = Nothing
                    End If
                Next

                ' After a full loop without a match, iCount is Count + 1 and objLegendEntry is
                ' Nothing, so Nothing is returned.
                If iCount <= objLegend.LegendEntries.Count Then
                    objReturnLegendEntry = objLegendEntry
                End If


            End If

        Catch ex As Exception
            
        Finally
            ' The returned entry is deliberately not released here. The caller receives it and is
            ' responsible for it.
            NOFinalReleaseComObject(objProperty)
            If Not objProperty Is Nothing Then
                objProperty = Nothing
            End If


            NOFinalReleaseComObject(objProperties)
            If Not objProperties Is Nothing Then
                objProperties = Nothing
            End If


            NOFinalReleaseComObject(objLegend)
            If Not objLegend Is Nothing Then
                objLegend = Nothing
            End If

        End Try

        Return objReturnLegendEntry

    End Function

    ''' <summary>
    ''' Finds the entry tagged with sCustomPropertyValue, closes and reopens its input recordset
    ''' through the Notification extension, and reloads the data if the entry reports errors.
    ''' Returns the 1-based position, or 0 when there is no match.
    ''' </summary>
    Public Function ReopenRSLegendEntry(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, _
                                ByVal sCustomPropertySet As String, _
                                ByVal sCustomPropertyValue As String) As Integer

        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objProperty As GMProperty = Nothing
        Dim objProperties As GMProperties = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend = Nothing
        Dim iCount As Integer
        Dim iReturnIndex As Integer = 0

        Try
            Dim sPropertyValue As String
            Dim bContinue As Boolean
            Dim i As Integer

            objLegend = objMapView.Legend

            If objLegend.LegendEntries.Count > 0 Then


                iCount = 1
                bContinue = False

                For Each objLegendEntry In objLegend.LegendEntries
                    bContinue = False
                    bContinue = True
                    If Not objLegendEntry.PropertySet Is Nothing Then
                        objProperties = objLegendEntry.PropertySet
                        For i = 1 To objProperties.Count
                            If objProperties.Item(i).Name = sCustomPropertySet Then
                                objProperty = objProperties.Item(i)
                                bContinue = False
                                Exit For
                            End If
                        Next i
                    End If

                    If bContinue = False Then
                        sPropertyValue = objProperty.Value

                        If sPropertyValue <> "" Then
                            If sPropertyValue = sCustomPropertyValue Then
                                Exit For
                            End If
                        End If
                    End If

                    iCount = iCount + 1
                Next

                ' Matching entries lie at positions 1 to Count. A loop that finishes without a
                ' match leaves iCount at Count + 1.
                If iCount <= objLegend.LegendEntries.Count Then
                    Dim objNotify As Intergraph.GeoMedia.PClient.Notification = Nothing
                    ' The notification is taken before Close so it is still in hand to reopen the
                    ' recordset. The membership change broadcast then lets listeners pick up the
                    ' reopened rows.
                    objNotify = objLegendEntry.InputRecordset.GetExtension("Notification")
                    objLegendEntry.InputRecordset.Close()
                    objNotify.Reopen()
                    objNotify.BroadcastMembershipChange()

                    NOFinalReleaseComObject(objNotify)
                    If Not objNotify Is Nothing Then
                        objNotify = Nothing
                    End If

                    ' Only an entry whose load ended with errors is reloaded.
                    If objLegendEntry.Status = Intergraph.GeoMedia.PView.GMLegendEntryLoadStatusConstants.gmlssReadyErrors Then
                        objLegendEntry.LoadData()
                    End If

                    ' Stays 0 if anything above throws, because this assignment is skipped.
                    iReturnIndex = iCount

                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modDisplayFeature.ReopenRSLegendEntry")
        Finally

            NOFinalReleaseComObject(objProperty)
            If Not objProperty Is Nothing Then
                objProperty = Nothing
            End If


            NOFinalReleaseComObject(objProperties)
            If Not objProperties Is Nothing Then
                objProperties = Nothing
            End If

            NOFinalReleaseComObject(objLegendEntry)
            If Not objLegendEntry Is Nothing Then
                objLegendEntry = Nothing
            End If


            NOFinalReleaseComObject(objLegend)
            If Not objLegend Is Nothing Then
                objLegend = Nothing
            End If

        End Try

        Return iReturnIndex

    End Function

    ''' <summary>
    ''' Returns the name of the legend group called sGroupName (matched case-insensitively),
    ''' creating it at the top level if none exists. The returned name is what DisplayGRecordset's
    ''' sLegendGroupName should receive, and "" comes back on error.
    ''' </summary>
    Public Function CreateLegendGroup(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, ByVal sGroupTitle As String, Optional ByVal sGroupName As String = "") As String
        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objProperty As GMProperty = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend = Nothing
        Dim bExist As Boolean = False
        Dim sLegendGroupNameDefault As String = ""

        Try

            objLegend = objMapView.Legend

            ' Without a name, no lookup is done and a new group is always created.
            If sGroupName <> "" Then
                For Each objLegendEntry In objLegend.GroupEntries
                    If UCase(objLegendEntry.Name) = UCase(sGroupName) Then
                        bExist = True
                        ' Returns the stored name with its existing casing, not the casing the
                        ' caller passed.
                        sLegendGroupNameDefault = objLegendEntry.Name
                        Exit For
                    End If
                Next

                NOFinalReleaseComObject(objLegendEntry)
                If Not objLegendEntry Is Nothing Then
                    objLegendEntry = Nothing
                End If

            End If

            ' A new group starts expanded (Collapsed = 0) and visible (GroupVisible = 1), with its
            ' display title taken from sGroupTitle.
            If bExist = False Then
                objLegendEntry = NOCreateComObject("GeoMedia.LegendEntry")

                'add properties to legend entry
                objProperty = NOCreateComObject("GeoMedia.GMProperty")
                'add property
                With objProperty
                    .Name = "Title"
                    .Value = sGroupTitle
                End With
                objLegendEntry.PropertySet.Append(objProperty)
                NOFinalReleaseComObject(objProperty)
                objProperty = Nothing

                objProperty = NOCreateComObject("GeoMedia.GMProperty")
                'add property
                With objProperty
                    .Name = "Collapsed"
                    .Value = 0
                End With
                objLegendEntry.PropertySet.Append(objProperty)
                NOFinalReleaseComObject(objProperty)
                objProperty = Nothing

                objProperty = NOCreateComObject("GeoMedia.GMProperty")
                'add property
                With objProperty
                    .Name = "GroupVisible"
                    .Value = 1
                End With
                objLegendEntry.PropertySet.Append(objProperty)
                objProperty = Nothing

                objLegendEntry.Purpose = Intergraph.GeoMedia.PView.LegendEntryPurposeConstants.gmgpLegendGroup
                ' Sets the group's child list to access by name key.
                objLegendEntry.GroupEntries.AccessMode = Intergraph.GeoMedia.PView.LegendEntriesAccessConstants.AccessNameKey

                If sGroupName <> "" Then
                    objLegendEntry.Name = sGroupName
                End If


                objLegend.GroupEntries.Append(objLegendEntry)
                ' Read after Append, so when no name was given this is the name the entry holds
                ' once it is in the legend.
                sLegendGroupNameDefault = objLegendEntry.Name

                ' Cleared without releasing, so Finally does not final-release the group just
                ' placed in the legend.
                objLegendEntry = Nothing

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modDisplayFeature.CreateLegendGroup")
        Finally
            If Not objLegendEntry Is Nothing Then
                NOFinalReleaseComObject(objLegendEntry)
                objLegendEntry = Nothing
            End If

            NOFinalReleaseComObject(objProperty)
            If Not objProperty Is Nothing Then
                objProperty = Nothing
            End If

            NOFinalReleaseComObject(objLegend)
            If Not objLegend Is Nothing Then
                objLegend = Nothing
            End If
        End Try

        Return sLegendGroupNameDefault

    End Function

    ''' <summary>
    ''' Removes the first top-level group whose name matches sGroupName case-insensitively and
    ''' returns its 1-based position, or 0 if the name is empty, no group matches, or an error
    ''' occurs. The group's child entries go with it.
    ''' </summary>
    Private Function RemoveLegendGroup(ByVal objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView, ByVal sGroupName As String) As Integer
        Dim objLegendEntry As Intergraph.GeoMedia.PView.LegendEntry = Nothing
        Dim objLegend As Intergraph.GeoMedia.PView.Legend = Nothing
        Dim iRemoveIndex As Integer = 0

        Try

            objLegend = objMapView.Legend

            If sGroupName <> "" Then
                Dim iCount As Integer
                iCount = 1
                For Each objLegendEntry In objLegend.GroupEntries
                    If UCase(objLegendEntry.Name) = UCase(sGroupName) Then
                        'remove the reference from the group entries (top-level)
                        objLegend.GroupEntries.Remove(iCount)
                        iRemoveIndex = iCount
                        Exit For
                    End If
                    iCount = iCount + 1
                Next

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "modDisplayFeature.RemoveLegendGroup")
        Finally
            NOFinalReleaseComObject(objLegendEntry)
            If Not objLegendEntry Is Nothing Then
                objLegendEntry = Nothing
            End If
            NOFinalReleaseComObject(objLegend)
            If Not objLegend Is Nothing Then
                objLegend = Nothing
            End If
        End Try

        Return iRemoveIndex

    End Function

    ''' <summary>
    ''' Sets a named property on a legend entry, appending the property first if the entry lacks it.
    ''' Returns True on success and False after showing an error.
    ''' </summary>
    Private Function SetLegendEntryExtendedProperty(ByVal objLE As Intergraph.GeoMedia.PView.LegendEntry, ByVal propertyName As String, ByVal val As Object) As Boolean
        Dim retVal As Boolean = False
        Dim objPS As GMProperties = Nothing
        Dim objPV As GMProperty = Nothing

        Try
            objPS = objLE.PropertySet
            ' A failed lookup for a missing name is expected here, so its exception is swallowed
            ' and objPV stays Nothing.
            Try
                objPV = objPS.Item(propertyName)
            Catch ex As Exception
                ' property does not exist
            End Try
            If objPV Is Nothing Then
                objPV = NOCreateComObject("GeoMedia.GMProperty")
                objPV.Name = propertyName
                objLE.PropertySet.Append(objPV)
            End If
            ' The value is written after the Append, so it works the same for new and existing
            ' properties.
            objPV.Value = val
            retVal = True
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modDisplayFeature.AppendLegendEntryExtendedProperty")
        Finally
            If Not objPV Is Nothing Then
                NOFinalReleaseComObject(objPV)
                objPV = Nothing
            End If

            If Not objPS Is Nothing Then
                NOFinalReleaseComObject(objPS)
                objPS = Nothing
            End If

        End Try
        ' Stays False if anything between the outer Try and the value assignment throws.
        Return retVal
    End Function


End Module
