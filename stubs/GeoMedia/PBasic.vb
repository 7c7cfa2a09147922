' Stand-in for GeoMedia's Intergraph.GeoMedia.PBasic interop types: geometries that hold real coordinates.
' Collections are 1-based; the kinds are separate classes that are told apart by TypeOf.
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.PBasic

    <ProgId("GeoMedia.Point")>
    Public Class point
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class

    <ProgId("GeoMedia.PointGeometry")>
    Public Class PointGeometry
        Public ReadOnly Property Origin As New point()
    End Class

    <ProgId("GeoMedia.GeometryCollection")>
    Public Class GeometryCollection
        Private ReadOnly m_items As New List(Of Object)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return m_items(index - 1)
            End Get
        End Property

        Public Sub Add(ByVal geometry As Object)
            m_items.Add(geometry)
        End Sub
    End Class

    ''' <summary>The vertices of a geometry, for the services that compute from them.</summary>
    Friend Module GeometryVertices
        Friend Iterator Function Vertices(ByVal geometry As Object) As IEnumerable(Of point)
            If TypeOf geometry Is PointGeometry Then
                Yield DirectCast(geometry, PointGeometry).Origin
            ElseIf TypeOf geometry Is GeometryCollection Then
                Dim collection = DirectCast(geometry, GeometryCollection)
                For i = 1 To collection.Count
                    For Each p In Vertices(collection.Item(i))
                        Yield p
                    Next
                Next
            Else
                Throw New ArgumentException("The stand-in has no vertices for " & TypeName(geometry))
            End If
        End Function
    End Module

End Namespace
