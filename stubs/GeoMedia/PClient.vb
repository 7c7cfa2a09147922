' Stand-in for GeoMedia's Intergraph.GeoMedia.PClient interop types: services and recordsets that hold their
' data in memory. The geometry storage service writes geometries to blobs of the stand-in's own format
' (see PBasic.vb), not GeoMedia's.
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.PClient

    Public Interface GRecordset
    End Interface

    <ProgId("GeoMedia.GeometryEditService")>
    Public Class GeometryEditService
        Private ReadOnly m_geometries As New List(Of Object)

        Public Function GeometryCount() As Integer
            Return m_geometries.Count
        End Function

        Public Function GetGeometry(ByVal index As Integer) As Object
            Return m_geometries(index - 1)
        End Function

        Public Sub AppendGeometry(ByVal geometry As Object, Optional ByVal style As Object = Nothing)
            m_geometries.Add(geometry)
        End Sub
    End Class

    <ProgId("GeoMedia.GeometryStorageService")>
    Public Class GeometryStorageService
        Public Sub GeometryToStorage(ByVal geometry As Object, ByRef storage As Object)
            storage = PBasic.GeometryStorage.ToBlob(geometry)
        End Sub

        ''' <summary>A new geometry read from the blob; Nothing for no blob.</summary>
        Public Sub StorageToGeometry(ByVal storage As Object, ByRef geometry As Object)
            geometry = If(storage Is Nothing, Nothing, PBasic.GeometryStorage.FromBlob(DirectCast(storage, Byte())))
        End Sub
    End Class

End Namespace
