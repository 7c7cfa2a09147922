' Stand-in for GeoMedia's Intergraph.GeoMedia.GeoMedia interop types (the host application). GeoMedia is the
' host and can't be had here: this is a plain state holder that lets the library run. It creates services by
' ProgID as CreateObject does, and keeps the active window, document (with its coordinate systems, query
' folders "Features" and "Queries", windows, connections and style folder), preferences a caller sets, and the
' status bar's texts. Named properties (GMProperties) are 1-based, or found by name (throwing when missing).
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Intergraph.GeoMedia.GeoMedia

    Public Class Application
        Private m_mainForm As Form

        ''' <summary>The window the host shows: set by the caller, Nothing until then.</summary>
        Public Property ActiveWindow As Object
        Public ReadOnly Property Document As Object = New Document()
        Public ReadOnly Property PreferenceSet As Object = New GMService.PreferenceSet()

        ''' <summary>Makes the class whose ProgId attribute fits, as CreateObject does.</summary>
        Public Function CreateService(ByVal progId As String) As Object
            Return CreateObject(progId)
        End Function

        ''' <summary>The text last shown in each status bar pane.</summary>
        Public ReadOnly Property StatusBar As New Dictionary(Of Integer, String)

        Public Sub SetStatusBar(ByVal text As String, ByVal pane As Integer)
            StatusBar(pane) = text
        End Sub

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
        Public ReadOnly Property StyleFolder As New PView.StyleFolder()
    End Class

    Public Class Windows
        Inherits PBasic.OneBasedList(Of Object)
    End Class

    Public Class MapWindow
        Public ReadOnly Property Type As String = "MapWindow"
        Public Property MapView As Object = New MapviewLib.GMMapView()
    End Class

    <ProgId("GeoMedia.GMProperty")>
    Public Class GMProperty
        Public Property Name As String = ""
        Public Property Value As Object
    End Class

    Public Class GMProperties
        Private ReadOnly m_items As New List(Of GMProperty)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>1-based, or by name (case-sensitive); throws for a name that is not there.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As GMProperty
            Get
                If Not TypeOf index Is String Then Return m_items(CInt(index) - 1)
                Dim found = m_items.Find(Function(p) p.Name = CStr(index))
                If found Is Nothing Then Throw New ArgumentException("No property " & CStr(index))
                Return found
            End Get
        End Property

        Public Sub Append(ByVal item As GMProperty)
            m_items.Add(item)
        End Sub
    End Class

End Namespace
