Option Explicit On

Imports Intergraph.GeoMedia.GMService
Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.PView
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Shows a tooltip for located features when the cursor has rested over the map view for one
''' second.
''' </summary>
Public Class SelectObjectGM

    Implements IDisposable

    ' Declare the smart locate service and a collection of the located objects.
    Private m_objSLS As SmartLocateService
    Private m_objLocatedObjects As LocatedObjectsCollection
    Private m_tmrNotMoved As Timer
    ' The map view the object was made for. Its mouse moves start the rest timer.
    Private WithEvents m_objMapView As Intergraph.GeoMedia.MapviewLib.GMMapView
    Private m_lOldPointer As Integer
    Private _enablePickQuick As Boolean

    ' A guard against events firing when we want them to stop.
    Private _ignoreMouseEvents As Boolean = True
    ' The world coordinates of the cursor location saved upon the cursor moving.
    Private m_worldX As Double
    Private m_worldY As Double

    ' Private declarations.
    ' The collection for the custom menu.
    Private _locatableFeatureColl As Hashtable
    ' Private declarations.
    ' The MapViewTooltip instance. All the properties are set on this
    ' object in order to display tooltips.
    Private _mapViewTooltip As MapViewTooltip

    ' Declares whether or not to ignore pick away data events.
    Private _ignoreHiliteArea As Boolean

    ' IDisposable
#Region " IDisposable Support "
    Private _disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposedValue Then
            If disposing Then
                ' Cleanup code here.
                ' Stop the timer and remove the event handler.
                m_tmrNotMoved.Enabled = False
                RemoveHandler m_tmrNotMoved.Tick, AddressOf OnTimerEvent
                m_tmrNotMoved.Dispose()
            End If

            ' Free other state (unmanaged objects).
            If Not m_objSLS Is Nothing Then
                ' The COM objects are finally released whether or not disposing is True.
                NOFinalReleaseComObject(m_objSLS)
                m_objSLS = Nothing
            End If
            If Not m_objLocatedObjects Is Nothing Then
                NOFinalReleaseComObject(m_objLocatedObjects)
                m_objLocatedObjects = Nothing
            End If
            ' Destroy the custom items.
            If Not _mapViewTooltip Is Nothing Then
                NOFinalReleaseComObject(_mapViewTooltip)
                _mapViewTooltip = Nothing
            End If
        End If
        Me._disposedValue = True
    End Sub

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Me._ignoreMouseEvents = True
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SuppressFinalize to
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()
        ' Requires gobjGeoApp to have an active window with a MapView. Otherwise the constructor
        ' throws.
        m_objSLS = CType(NOCreateComObject("GeoMedia.SmartLocateService"), SmartLocateService)
        m_objLocatedObjects = CType(NOCreateComObject("GeoMedia.LocatedObjectsCollection"), LocatedObjectsCollection)
        m_objMapView = gobjGeoApp.ActiveWindow.MapView
        m_lOldPointer = CInt(gobjGeoApp.ActiveWindow.MapView.MousePointer)
        m_objSLS.PixelTolerance = modSnap.GetPixelToleranceSnap()

        _mapViewTooltip = CType(NOCreateComObject("GMService.MapViewTooltip"), MapViewTooltip)

        m_tmrNotMoved = New Timer
        ' The cursor must rest one second. Each tick ends by disabling the timer, so the tooltip
        ' is shown once per rest.
        m_tmrNotMoved.Interval = 1000 ' One second
        m_tmrNotMoved.Enabled = False
        AddHandler m_tmrNotMoved.Tick, AddressOf OnTimerEvent
    End Sub


    ' Keeps the cursor's world position, locates the objects there and restarts the rest timer.
    Private Sub OnMapViewMouseMove(ByVal X As Integer, ByVal Y As Integer) Handles m_objMapView.MouseMove
        If _ignoreMouseEvents Then Return
        Dim dblWorldZ As Double
        m_objMapView.WindowToWorld(X, Y, m_worldX, m_worldY, dblWorldZ)
        Dim objLocatePoint As PointGeometry = CType(NOCreateComObject("GeoMedia.PointGeometry"), PointGeometry)
        objLocatePoint.Origin.X = m_worldX
        objLocatePoint.Origin.Y = m_worldY
        m_objLocatedObjects.Clear()
        m_objSLS.Locate(objLocatePoint, m_objMapView, m_objLocatedObjects)
        NOReleaseComObject(objLocatePoint)
        m_tmrNotMoved.Enabled = False
        m_tmrNotMoved.Enabled = True
    End Sub

    ' Before disposing, we need to handle the timer event.
    Private Sub OnTimerEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' If the system timer shows the mouse hasn't moved for a short time,
            ' show the tooltip at the last known mouse position.

            ' Populate the located objects collection if the mouse is within the
            ' current view.
            Dim objMapView As Object = Nothing
            Dim objMapWindow As Object = Nothing

            objMapWindow = gobjGeoApp.ActiveWindow
            ' This file leaves Option Strict off so these late-bound calls on Object compile.
            If objMapWindow.type = "MapWindow" Then

                ' Get a reference to the MapView object through the gobjGeoApp object.
                objMapView = objMapWindow.MapView

                Dim ptMouse As System.Drawing.Point = Control.MousePosition
                Dim lhWnd As Integer = objMapView.hWnd
                Dim pMouse As New Win32API.PointType
                pMouse.x = ptMouse.X
                pMouse.y = ptMouse.Y

                ' Only the window directly under the cursor counts. A window covering the map view
                ' stops the tooltip even when the point lies inside the view.
                Dim hWnd As IntPtr = Win32API.WindowFromPoint(pMouse)

                If hWnd <> IntPtr.Zero _
                    AndAlso hWnd = lhWnd Then

                    Dim dblMinWorldX As Double = Nothing
                    Dim dblMaxWorldX As Double = Nothing
                    Dim dblMinWorldY As Double = Nothing
                    Dim dblMaxWorldY As Double = Nothing
                    Dim dblMinWorldZ As Double = Nothing
                    Dim dblMaxWorldZ As Double = Nothing

                    objMapView.GetRange(dblMinWorldX, dblMinWorldY, dblMinWorldZ, dblMaxWorldX, dblMaxWorldY, dblMaxWorldZ)

                    Dim dblCurrentWorldX As Double
                    Dim dblCurrentWorldY As Double
                    Dim dblCurrentWorldZ As Double

                    ' WindowToWorld expects map view client coordinates, so the screen point is
                    ' converted first.
                    Win32API.ScreenToClient(lhWnd, pMouse)

                    objMapView.WindowToWorld(pMouse.x, pMouse.y, dblCurrentWorldX, dblCurrentWorldY, dblCurrentWorldZ)

                    ' The tooltip is shown only when the cursor's world position lies within the
                    ' range the view reports.
                    If dblCurrentWorldX >= dblMinWorldX _
                            And dblCurrentWorldX <= dblMaxWorldX _
                            And dblCurrentWorldY >= dblMinWorldY _
                            And dblCurrentWorldY <= dblMaxWorldY Then
                        Call ShowMapViewTooltip()

                        ' The check keeps m_lOldPointer from being overwritten with 146 itself.
                        ' The pointer changes only when more than one object is located.
                        If objMapView.MousePointer <> 146 Then
                            If m_objLocatedObjects.Count > 1 Then
                                m_lOldPointer = CInt(objMapView.MousePointer)
                                objMapView.MousePointer = 146
                            End If
                        End If
                    End If

                End If
                If Not objMapView Is Nothing Then
                    NOReleaseComObject(objMapView)
                    objMapView = Nothing
                End If
            End If
            ' Reached for every window type, so the window reference is released even when it is
            ' not a map window.
            NOReleaseComObject(objMapWindow)
            objMapWindow = Nothing

            ' Stop the timer.
            m_tmrNotMoved.Enabled = False

        Catch ex As System.Exception
            ' The timer is stopped before the message, so a failing tick is not repeated.
            m_tmrNotMoved.Enabled = False
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "SelectObjectGM.OnTimerEvent")
        Finally
        End Try
    End Sub

    Private Sub ShowMapViewTooltip()
        Try
            If _mapViewTooltip Is Nothing Then
                Return
            End If

            ' An empty located collection is passed as Nothing.
            If m_objLocatedObjects.Count >= 1 Then
                _mapViewTooltip.ProcessTooltip(m_objLocatedObjects)
            Else
                _mapViewTooltip.ProcessTooltip(Nothing)
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " SelectObjectGM.ShowMapViewTooltip")
        End Try
    End Sub

    Public Property IgnoreMouseEvents() As Boolean
        Get
            Return _ignoreMouseEvents
        End Get
        Set(ByVal Value As Boolean)
            _ignoreMouseEvents = Value
        End Set
    End Property

    Public Property EnablePickQuick() As Boolean
        Get
            Return _enablePickQuick
        End Get
        Set(ByVal value As Boolean)
            _enablePickQuick = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the preference can be read and converts to True. A failed read gives
    ''' False.
    ''' </summary>
    Private Function IsPickQuickAlwaysOn() As Boolean
        Dim objPrefSet As PreferenceSet
        Dim blnRetValue As Boolean = False

        objPrefSet = CType(gobjGeoApp.PreferenceSet, PreferenceSet)

        Dim sValue As Object = Nothing
        If objPrefSet.GetValue("PickQuickAlwaysOn", sValue, 0) Then
            If CBool(sValue) Then
                blnRetValue = True
            End If
        End If
        NOReleaseComObject(objPrefSet)
        objPrefSet = Nothing

        Return blnRetValue
    End Function

    Public Property LocatableFeatureClasses() As Hashtable
        Get
            Return _locatableFeatureColl
        End Get
        Set(ByVal Value As Hashtable)
            _locatableFeatureColl = Value
        End Set
    End Property

    ''' <summary>
    ''' The source table is taken from the first field only. Returns "" after a message box if the
    ''' recordset has no fields or the read fails.
    ''' </summary>
    Private Function GetSourceTableFromRS(ByVal objRs As GRecordset) As String
        Dim strSourceTable As String
        Dim objGFields As GFields = Nothing
        Dim objGField As GField = Nothing

        strSourceTable = ""
        Try
            objGFields = objRs.GFields
            objGField = objGFields.Item(0)
            strSourceTable = objGField.SourceTable
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace & " SelectObjectGM.GetSourceTableFromRS")
        Finally
            NOReleaseComObject(objGField)
            objGField = Nothing
            NOReleaseComObject(objGFields)
            objGFields = Nothing
        End Try

        Return strSourceTable
    End Function

    Public Property IgnoreHiliteArea() As Boolean
        Get
            Return _ignoreHiliteArea
        End Get
        Set(ByVal Value As Boolean)
            _ignoreHiliteArea = Value
        End Set
    End Property

    ''' <summary>
    ''' Finds the connection whose database name equals the first field's source database. If
    ''' several match, the last one wins. Returns "" when none match or on error.
    ''' </summary>
    Private Function GetSourceConnFromRS(ByVal objRS As GRecordset) As String
        Dim strSourceConn As String = ""

        Try
            Dim objGFields As GFields = Nothing
            Dim objGField As GField = Nothing
            objGFields = objRS.GFields
            objGField = objGFields(0)
            Dim strDBName As String = objGField.SourceDatabase
            Dim objDoc As Intergraph.GeoMedia.GeoMedia.Document
            Dim objConns As Connections
            Dim objConn As Connection
            Dim objDB As Intergraph.GeoMedia.GDO.GDatabase
            objDoc = gobjGeoApp.Document
            objConns = objDoc.Connections
            Dim iLoop As Integer
            ' Connections are indexed from 1.
            For iLoop = 1 To objConns.Count
                objConn = objConns.Item(iLoop)
                objDB = objConn.Database
                If objDB.Name = strDBName Then
                    strSourceConn = objConn.Name
                End If
                NOReleaseComObject(objDB)
                objDB = Nothing
                NOReleaseComObject(objConn)
                objConn = Nothing
            Next
            NOReleaseComObject(objConns)
            objConns = Nothing
            NOReleaseComObject(objDoc)
            objDoc = Nothing
            NOReleaseComObject(objGField)
            objGField = Nothing
            NOReleaseComObject(objGFields)
            objGFields = Nothing
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "GetSourceConnFromRS")
        Finally
        End Try

        Return strSourceConn
    End Function

End Class
