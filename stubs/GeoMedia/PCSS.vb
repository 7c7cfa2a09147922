' Stand-in for GeoMedia's Intergraph.GeoMedia.PCSS interop types: a coordinate system that holds the
' properties the library reads (projection, datum, false easting and northing, storage scale), its manager, and
' the path between two systems. Every coordinate system made is found again by its GUID. A path moves
' coordinates only between systems that differ in nothing but false easting and northing (equal systems: not at
' all); any other pair raises an error, as the stand-in does not reproject. Its row format (TableRow) is its own.
Namespace Intergraph.GeoMedia.PCSS

    Public Enum CSGeodeticDatumConstants
        EUREF89 = 49
    End Enum

    Public Enum CSSReferenceSpaceConstants
        Projection = 1
    End Enum

    Public Interface CoordSystemsMgr
        ReadOnly Property CoordSystem As CoordSystem
    End Interface

    Public Interface DGMCoordSystemsMgr
        ReadOnly Property CoordSystem As CoordSystem
    End Interface

    Public Interface DGMCoordSystem
        ReadOnly Property GUID As String
        ReadOnly Property BaseStorageType As Integer
        ReadOnly Property RefSpaceMgr As RefSpaceMgr
        ReadOnly Property StorageToProjectionScale As Double
    End Interface

    Public Class CoordSystemsMgrClass
        Implements CoordSystemsMgr, DGMCoordSystemsMgr
        Public ReadOnly Property CoordSystem As New CoordSystem() Implements CoordSystemsMgr.CoordSystem, DGMCoordSystemsMgr.CoordSystem
    End Class

    Public Class CoordSystem
        Implements DGMCoordSystem
        Private Shared ReadOnly Made As New Dictionary(Of String, CoordSystem)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            GUID = "{" & System.Guid.NewGuid().ToString().ToUpperInvariant() & "}"
            SyncLock Made
                Made(GUID) = Me
            End SyncLock
        End Sub

        Public Property GUID As String Implements DGMCoordSystem.GUID
        Public Property BaseStorageType As Integer Implements DGMCoordSystem.BaseStorageType
        Public Property StorageToProjectionScale As Double = 1 Implements DGMCoordSystem.StorageToProjectionScale
        Public ReadOnly Property RefSpaceMgr As New RefSpaceMgr() Implements DGMCoordSystem.RefSpaceMgr

        ''' <summary>The system made with that GUID; throws for an unknown one.</summary>
        Friend Shared Function Find(ByVal guid As Object) As CoordSystem
            SyncLock Made
                If IsDBNull(guid) OrElse guid Is Nothing OrElse Not Made.ContainsKey(CStr(guid)) Then
                    Throw New ArgumentException("No coordinate system has the GUID " & If(guid, "").ToString())
                End If
                Return Made(CStr(guid))
            End SyncLock
        End Function

        ''' <summary>The stand-in's row format: every property, GUID first.</summary>
        Friend Function TableRow() As Object()
            With RefSpaceMgr
                Return {GUID, BaseStorageType, StorageToProjectionScale, .ProjSpace.ProjAlgorithmVal, .ProjSpace.ProjAlgorithmStr,
                        .ProjSpace.LonOfOrig, .ProjSpace.ZoneVal, .ProjSpace.FalseEasting, .ProjSpace.FalseNorthing,
                        .GeogSpace.GeodeticDatumVal, .GeogSpace.GeodeticDatumStr, .GeogSpace.EllipsoidStr}
            End With
        End Function

        Public Sub LoadFromGCoordSystemTableRowFormat(ByVal values As Object())
            GUID = CStr(values(0)) : BaseStorageType = CInt(values(1)) : StorageToProjectionScale = CDbl(values(2))
            With RefSpaceMgr
                .ProjSpace.ProjAlgorithmVal = CInt(values(3)) : .ProjSpace.ProjAlgorithmStr = CStr(values(4))
                .ProjSpace.LonOfOrig = CDbl(values(5)) : .ProjSpace.ZoneVal = CInt(values(6))
                .ProjSpace.FalseEasting = CDbl(values(7)) : .ProjSpace.FalseNorthing = CDbl(values(8))
                .GeogSpace.GeodeticDatumVal = CInt(values(9)) : .GeogSpace.GeodeticDatumStr = CStr(values(10))
                .GeogSpace.EllipsoidStr = CStr(values(11))
            End With
        End Sub
    End Class

    Public Class RefSpaceMgr
        Public ReadOnly Property ProjSpace As New ProjSpace()
        Public ReadOnly Property GeogSpace As New GeogSpace()
        Public ReadOnly Property UnitFormatSpec As New UnitFormatSpec()
    End Class

    Public Class ProjSpace
        Public Property ProjAlgorithmVal As Integer
        Public Property ProjAlgorithmStr As String = ""
        ''' <summary>In radians.</summary>
        Public Property LonOfOrig As Double
        Public Property ZoneVal As Integer
        Public Property FalseEasting As Double
        Public Property FalseNorthing As Double
    End Class

    Public Class GeogSpace
        Public Property GeodeticDatumVal As Integer
        Public Property GeodeticDatumStr As String = ""
        Public Property EllipsoidStr As String = ""
    End Class

    Public Class UnitFormatSpec
        ''' <summary>An angle in radians as degrees:minutes:seconds with three decimals, e.g. "6:03:22.500".</summary>
        Public Sub FormatValueString(ByVal kind As Integer, ByVal value As Double, ByRef text As String)
            Dim milliseconds = Math.Round(Math.Abs(value) * 180 / Math.PI * 3600000)
            Dim seconds = (milliseconds Mod 60000) / 1000
            Dim minutes = Math.Floor(milliseconds / 60000) Mod 60
            Dim degrees = Math.Floor(milliseconds / 3600000)
            text = If(value < 0, "-", "") & String.Format("{0}:{1:00}:{2:00.000}", degrees, minutes, seconds)
        End Sub
    End Class

    ''' <summary>The way from a coordinate system manager's system to a server (field) system.</summary>
    Public Class AltCoordSystemPath
        Private ReadOnly m_manager, m_server As CoordSystem

        Friend Sub New(ByVal manager As CoordSystem, ByVal server As CoordSystem)
            m_manager = manager
            m_server = server
        End Sub

        ''' <summary>What a point moves by on its way to the server system.</summary>
        Friend Sub Offset(ByRef dx As Double, ByRef dy As Double)
            Dim a = m_manager.TableRow(), b = m_server.TableRow()
            For i = 1 To a.Length - 1
                If i <> 7 AndAlso i <> 8 AndAlso Not Equals(a(i), b(i)) Then
                    Throw New NotSupportedException("The stand-in does not reproject: the coordinate systems differ in more than false easting and northing")
                End If
            Next
            dx = CDbl(b(7)) - CDbl(a(7))
            dy = CDbl(b(8)) - CDbl(a(8))
        End Sub
    End Class

End Namespace
