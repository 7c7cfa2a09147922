' Stand-in for GeoMedia's Intergraph.GeoMedia.GeoMedia interop types (the host application). GeoMedia is the
' host and can't be had here: this is a plain state holder that lets the library run. It creates services by
' ProgID as CreateObject does, and keeps the active window, document (with its coordinate systems, query
' folders "Features" and "Queries", windows and connections) and preferences a caller sets.
Imports System.Windows.Forms

Namespace Intergraph.GeoMedia.GeoMedia

    Public Class Application
        Private m_mainForm As Form

        ''' <summary>The window the host shows: set by the caller, Nothing until then.</summary>
        Public Property ActiveWindow As Object
        Public Property Document As Object = New Document()
        Public ReadOnly Property PreferenceSet As Object = New GMService.PreferenceSet()

        ''' <summary>Makes the class whose ProgId attribute fits, as CreateObject does.</summary>
        Public Function CreateService(ByVal progId As String) As Object
            Return CreateObject(progId)
        End Function

        ''' <summary>The handle of a real, hidden main window, made on first use.</summary>
        Public Function AppMainhWnd() As Integer
            If m_mainForm Is Nothing Then m_mainForm = New Form()
            Return m_mainForm.Handle.ToInt32()
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property CoordSystemsMgr As PCSS.CoordSystemsMgr = New PCSS.CoordSystemsMgrClass()
        Public ReadOnly Property QueryFolder As New PDBPipe.QueryFolder("Features", "Queries")
        Public ReadOnly Property Windows As New Windows()
        Public ReadOnly Property Connections As New PClient.Connections()
    End Class

    ''' <summary>The document's windows, 1-based.</summary>
    Public Class Windows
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

        Public Sub Add(ByVal window As Object)
            m_items.Add(window)
        End Sub
    End Class

    Public Class MapWindow
        Public ReadOnly Property Type As String = "MapWindow"
        Public Property MapView As Object = New MapviewLib.GMMapView()
    End Class

End Namespace
