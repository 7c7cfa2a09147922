' Stand-in for GeoMedia's Intergraph.GeoMedia.PView interop types (the host's view objects): plain state
' holders. So far only the collection that a locate fills; nothing fills it yet.
Namespace Intergraph.GeoMedia.PView

    Public Class LocatedObjectsCollection
        Private ReadOnly m_items As New List(Of Object)

        Public Property MaxNumOfObjects As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property
    End Class

End Namespace
