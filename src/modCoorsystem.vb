' Classifies GeoMedia coordinate systems and derives a zone number for them. The IsCoordSystem
' predicates test the reference space manager's projection algorithm, ellipsoid and geodetic
' datum, and release the COM sub-objects they fetch. GetKoordSysId selects by datum value, calls a
' predicate, and then either computes a zone from the longitude of origin or reads the
' projection's zone value, returning 0 when nothing matches. GetNGOZone and GetUtmZone are
' separate lookups: the first matches a formatted longitude string and the second returns ZoneVal
' unchanged. Option Strict Off allows the implicit integer-to-enum assignment in GetKoordSysId.
Option Strict Off

Imports Intergraph.GeoMedia.PCSS
Public Module modCoorsystem


    ''' <summary>
    ''' Datum 75 gives an NGO zone 1–8 by matching the longitude of origin against eight fixed
    ''' meridians. Datum 49 gives 200 plus the longitude, rounded, and this branch does not check
    ''' the projection. Any other datum, or an unmatched NGO meridian, returns 0.
    ''' </summary>
    Public Function GetZoneValueFromLonOrigin(ByVal CS As Intergraph.GeoMedia.PCSS.CoordSystem) As Integer
        Dim iZone As Integer = 0

        ' REM In GM the defined center meridians for the GM-zones for NTM and NGO 48 are as follows:
        ' REM    NGO zone 1  -  6:03:22.5  10.722916666666666
        ' REM    NGO zone 2  -  8:23:22.5  8.390625
        ' REM    NGO zone 3  - 10:43:22.5  6.0589583333333335
        ' REM    NGO zone 4  - 13:13:22.5  3.5227083333333332
        ' REM    NGO zone 5  - 16:53:22.5  0.35625
        ' REM    NGO zone 6  - 20:53:22.5  -3.6189583333333336
        ' REM    NGO zone 7  - 24:53:22.5  -7.64375
        ' REM    NGO zone 8  - 29:03:22.5  -11.890625
        ' REM    NTM central meridians
        ' REM    Zone 0  -    0:00:00.0   0
        ' REM    Zone 5  -    5:00:00.0   5
        ' REM    Zone 6  -    6:00:00.0   6
        ' REM    Zone 7  -    7:30:00.0   7.5
        ' REM    Zone 8  -    8:15:00.0   8.25
        ' REM    Zone 9  -    9:00:00.0   9
        ' REM    Zone 10 -   10:20:00.0   10.333333333333334
        ' REM    Zone 11 -   11:30:00.0   11.5
        ' REM    Zone 12 -   12:15:00.0   12.25
        ' REM    Zone 13 -   13:30:00.0   13.5
        ' REM    Zone 14 -   14:10:00.0   14.166666666666666
        ' REM    Zone 15 -   15:00:00.0   15
        ' REM    Zone 16 -   16:00:00.0   16
        ' REM    Zone 17 -   17:30:00.0   17.5
        ' REM    Zone 18 -   18:45:00.0   18.75
        ' REM    Zone 19 -   20:00:00.0   20
        ' REM    Zone 20 -   22:00:00.0   22
        ' REM    Zone 21 -   24:00:00.0   24
        ' REM    Zone 22 -   26:00:00.0   26
        ' REM    Zone 23 -   28:00:00.0   28
        ' REM    Zone 24 -   35:00:00.0   35
        ' REM    Zone 25 -   40:10:00.0   40.166666666666664

        Dim dLonOfOrig As Double
        ' LonOfOrig is read in radians and converted to degrees here, so every comparison below is
        ' in decimal degrees.
        dLonOfOrig = CS.RefSpaceMgr.ProjSpace.LonOfOrig() * 180 / Math.PI
        If CS.RefSpaceMgr.GeogSpace.GeodeticDatumVal = 75 Then
            ' REM  NGO
            Dim dLonOfOrigFor0 As Double = 10.722916666666666
            ' Rounding the difference to four decimals accepts a match within about 0.00005
            ' degrees, which absorbs floating-point noise from the radian conversion.
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 - 4.666666666666667), 4) = 0 Then Return 1
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 - 2.3333333333333335), 4) = 0 Then Return 2
            If Math.Round(dLonOfOrig - dLonOfOrigFor0, 4) = 0 Then Return 3
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 + 2.5), 4) = 0 Then Return 4
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 + 6.166666666666667), 4) = 0 Then Return 5
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 + 10.166666666666666), 4) = 0 Then Return 6
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 + 14.166666666666666), 4) = 0 Then Return 7
            If Math.Round(dLonOfOrig - (dLonOfOrigFor0 + 18.333333333333332), 4) = 0 Then Return 8
        ElseIf CS.RefSpaceMgr.GeogSpace.GeodeticDatumVal = 49 Then
            ' REM   NTM
            Return CInt(200 + dLonOfOrig - 0.5)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Sample results: NGO gives 1–8, NTM on EUREF89 gives values near 200 plus the longitude, UTM
    ''' EUREF zone 32 gives 22, and ED50 zone 32 gives 32. Everything unrecognized gives 0.
    ''' </summary>
    Public Function GetKoordSysId(ByVal CS As Intergraph.GeoMedia.PCSS.CoordSystem) As Integer

        Dim result As Integer = 0

        Try

            Dim datum As Intergraph.GeoMedia.PCSS.CSGeodeticDatumConstants
            ' Option Strict Off lets the integer datum value be stored in the enum, and the Case
            ' labels compare against plain numbers.
            datum = CS.RefSpaceMgr.GeogSpace.GeodeticDatumVal
            Select Case datum
                Case 75 ' NGO 1948
                    If modCoorsystem.IsCoordSystemNGO(CS) Then
                        result = modCoorsystem.GetZoneValueFromLonOrigin(CS)
                    Else
                        result = 0
                    End If
                Case 49 ' EUREF89
                    ' The UTM test runs before the NTM test, so a system that passes both is
                    ' treated as UTM.
                    If modCoorsystem.IsCoordSystemUtmEuref(CS) Then
                        result = CS.RefSpaceMgr.ProjSpace.ZoneVal - 10
                    ElseIf modCoorsystem.IsCoordSystemNtmEuref(CS) Then
                        result = modCoorsystem.GetZoneValueFromLonOrigin(CS)
                    Else
                        result = 0
                    End If
                Case 4 ' European 1950
                    If modCoorsystem.IsCoordSystemUtmEd50(CS) Then
                        result = CS.RefSpaceMgr.ProjSpace.ZoneVal
                    Else
                        result = 0
                    End If
            End Select
        Catch ex As Exception
            ' Assigning result to itself has no effect, so exceptions are swallowed without a
            ' message and whatever result held is returned.
            result = result
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Requires BaseStorageType 0, a "Transverse Mercator" algorithm and the "NGO 1948" datum
    ''' string. These compare case-insensitively, unlike the other predicates. A failed cast shows a
    ''' message box and returns False.
    ''' </summary>
    Public Function IsCoordSystemNGO(ByVal coordSystem As CoordSystem) As Boolean
        Dim result As Boolean = False
        Try
            If CType(coordSystem, DGMCoordSystem).BaseStorageType = 0 Then

                Dim prSpace As ProjSpace
                Dim rsMgr As RefSpaceMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
                prSpace = rsMgr.ProjSpace

                If prSpace.ProjAlgorithmStr.ToLower = "Transverse Mercator".ToLower Then

                    Dim geoSpace As GeogSpace = rsMgr.GeogSpace
                    If geoSpace.GeodeticDatumStr.ToLower = "NGO 1948".ToLower Then
                        result = True
                    End If
                    ' Each sub-object is released and then set to Nothing in the same block that
                    ' fetched it, so nothing is released twice.
                    NOReleaseComObject(geoSpace)
                    geoSpace = Nothing
                End If
                NOReleaseComObject(prSpace)
                prSpace = Nothing
                NOReleaseComObject(rsMgr)
                rsMgr = Nothing
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.IsCoordSystemNGO")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Matches the longitude of origin as text rather than as a number. If the Try fails, nothing
    ''' is assigned, so the function returns the default 0 after the message box.
    ''' </summary>
    Public Function GetNGOZone(ByVal CoordSystem As Intergraph.GeoMedia.PCSS.CoordSystem) As Integer
        Dim iResult As Integer = 0

        Try

            Dim sLongOfOrigin As String = modCoorsystem.GetLonOfOrig(CoordSystem)

            Select Case sLongOfOrigin
                ' 22.5 is turned into text using the current culture. Where the decimal separator
                ' is a period this gives "6:03:22.500", which must equal the formatted string
                ' exactly.
                Case "6:03:" & 22.5 & "00"
                    iResult = 1
                Case "8:23:" & 22.5 & "00"
                    iResult = 2
                Case "10:43:" & 22.5 & "00"
                    iResult = 3
                Case "13:13:" & 22.5 & "00"
                    iResult = 4
                Case "16:53:" & 22.5 & "00"
                    iResult = 5
                Case "20:53:" & 22.5 & "00"
                    iResult = 6
                Case "24:53:" & 22.5 & "00"
                    iResult = 7
                Case "29:03:" & 22.5 & "00"
                    iResult = 8
                Case Else
                    iResult = 0
            End Select

            GetNGOZone = iResult

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.GetNGOZone")
        End Try

    End Function
    ''' <summary>
    ''' Formats the projection's longitude of origin through the reference space's UnitFormatSpec.
    ''' FormatValueString writes its output into s by reference. On any error it returns "", which
    ''' matches no zone in GetNGOZone.
    ''' </summary>
    Private Function GetLonOfOrig(ByVal coordSystem As CoordSystem) As String
        Dim result As String = ""
        Try
            Dim value As Double
            Dim prSpace As ProjSpace
            Dim rsMgr As RefSpaceMgr
            Dim ufSpec As UnitFormatSpec
            Dim s As String = ""

            ' Get projspace instance
            rsMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
            prSpace = rsMgr.ProjSpace

            ' Get unit format spec
            ufSpec = rsMgr.UnitFormatSpec
            value = prSpace.LonOfOrig
            ufSpec.FormatValueString(2, value, s)
            result = s

            ' The format spec, projection space and manager are each released once the string has
            ' been copied into result.
            NOReleaseComObject(ufSpec)
            ufSpec = Nothing
            NOReleaseComObject(prSpace)
            prSpace = Nothing
            NOReleaseComObject(rsMgr)
            rsMgr = Nothing

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.GetLonOfOrig")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' True only for a "Rectangular Grid" projection on the "Modified Bessel" ellipsoid whose datum
    ''' string is one of the listed names. All of these are exact, case-sensitive matches.
    ''' </summary>
    Public Function IsCoordSystemLocal(ByVal coordSystem As CoordSystem) As Boolean
        Dim result As Boolean = False
        Dim prSpace As ProjSpace
        Dim rsMgr As RefSpaceMgr
        Dim geoSpace As GeogSpace

        Try
            If CType(coordSystem, DGMCoordSystem).BaseStorageType = 0 Then

                rsMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
                prSpace = rsMgr.ProjSpace

                If prSpace.ProjAlgorithmStr = "Rectangular Grid" Then

                    geoSpace = rsMgr.GeogSpace
                    If geoSpace.EllipsoidStr = "Modified Bessel" Then
                        Select Case geoSpace.GeodeticDatumStr
                            Case "user-defined (non-standard)", "Local - Oslo", "Local - Baerum", "Local - Drammen", "Local - Trondheim", "Local - Bodoe", "Local - Kristiansund", "Local - Aalesund", "Local - Bergen-Askoy", "Moere NGO-64 Akse A", "Moere NGO-64 Akse B"
                                result = True
                        End Select
                    End If
                    NOReleaseComObject(geoSpace)
                    geoSpace = Nothing

                End If
                NOReleaseComObject(prSpace)
                prSpace = Nothing
                NOReleaseComObject(rsMgr)
                rsMgr = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.IsCoordSystemLocal")
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Tests numeric codes instead of strings: projection algorithm value 6 and datum value 49, the
    ''' same datum value GetKoordSysId treats as EUREF89.
    ''' </summary>
    Public Function IsCoordSystemNtmEuref(ByVal coordSystem As CoordSystem) As Boolean
        Dim result As Boolean = False
        Try
            If CType(coordSystem, DGMCoordSystem).BaseStorageType = 0 Then

                Dim prSpace As ProjSpace
                Dim rsMgr As RefSpaceMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
                prSpace = rsMgr.ProjSpace

                If prSpace.ProjAlgorithmVal = 6 Then

                    Dim geoSpace As GeogSpace = rsMgr.GeogSpace
                    If geoSpace.GeodeticDatumVal = 49 Then
                        result = True
                    End If
                    NOReleaseComObject(geoSpace)
                    geoSpace = Nothing

                End If
                NOReleaseComObject(prSpace)
                prSpace = Nothing
                NOReleaseComObject(rsMgr)
                rsMgr = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.IsCoordSystemNtmEuref")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Accepts either the "EUREF89 (ETRS89)" or the "WGS84" datum string with a "Universal
    ''' Transverse Mercator" projection.
    ''' </summary>
    Public Function IsCoordSystemUtmEuref(ByVal coordSystem As CoordSystem) As Boolean
        Dim result As Boolean = False
        Try
            If CType(coordSystem, DGMCoordSystem).BaseStorageType = 0 Then

                Dim prSpace As ProjSpace
                Dim rsMgr As RefSpaceMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
                prSpace = rsMgr.ProjSpace

                If prSpace.ProjAlgorithmStr = "Universal Transverse Mercator" Then
                    Dim geoSpace As GeogSpace = rsMgr.GeogSpace
                    If geoSpace.GeodeticDatumStr = "EUREF89 (ETRS89)" Or geoSpace.GeodeticDatumStr = "WGS84" Then
                        result = True
                    End If
                    NOReleaseComObject(geoSpace)
                    geoSpace = Nothing
                End If
                NOReleaseComObject(prSpace)
                prSpace = Nothing
                NOReleaseComObject(rsMgr)
                rsMgr = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.IsCoordSystemUtmEuref")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' The same check as IsCoordSystemUtmEuref, but with the "European 1950" datum string.
    ''' </summary>
    Public Function IsCoordSystemUtmEd50(ByVal coordSystem As CoordSystem) As Boolean
        Dim result As Boolean = False
        Try
            If CType(coordSystem, DGMCoordSystem).BaseStorageType = 0 Then

                Dim prSpace As ProjSpace
                Dim rsMgr As RefSpaceMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr
                prSpace = rsMgr.ProjSpace

                If prSpace.ProjAlgorithmStr = "Universal Transverse Mercator" Then
                    Dim geoSpace As GeogSpace = rsMgr.GeogSpace
                    If geoSpace.GeodeticDatumStr = "European 1950" Then
                        result = True
                    End If
                    NOReleaseComObject(geoSpace)
                    geoSpace = Nothing
                End If
                NOReleaseComObject(prSpace)
                prSpace = Nothing
                NOReleaseComObject(rsMgr)
                rsMgr = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.IsCoordSystemUtmEd50")
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Returns ZoneVal unchanged for both UTM kinds, so unlike GetKoordSysId it does not subtract
    ''' 10 for EUREF. It returns 0 for non-UTM systems.
    ''' </summary>
    Public Function GetUtmZone(ByVal coordSystem As CoordSystem) As Integer
        Dim iResult As Integer = 0

        Try
            If IsCoordSystemUtmEuref(coordSystem) Or IsCoordSystemUtmEd50(coordSystem) Then
                Dim prSpace As ProjSpace
                Dim rsMgr As RefSpaceMgr = Nothing

                ' Both variables start as Nothing so the Finally block has a defined value to
                ' release even if the fetch fails.
                prSpace = Nothing
                Try
                    rsMgr = CType(coordSystem, DGMCoordSystem).RefSpaceMgr


                    prSpace = rsMgr.ProjSpace
                    iResult = prSpace.ZoneVal
                    ' Exit Try still runs the Finally block, so the objects are released on
                    ' success as well.
                    Exit Try
                Catch ex As Exception
                Finally
                    NOReleaseComObject(prSpace)
                    prSpace = Nothing

                    NOReleaseComObject(rsMgr)
                    rsMgr = Nothing
                End Try
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modCoorsystem.GetUtmZone")
        End Try

        Return iResult
    End Function

End Module
