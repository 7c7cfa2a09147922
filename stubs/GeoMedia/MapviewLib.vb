' Stand-in for GeoMedia's Intergraph.GeoMedia.MapviewLib interop types. The map view belongs to the host and
' can't be had here: a plain state holder with its own coordinate system manager and legend, a linear
' window-to-world mapping a caller sets (world X grows right and Y up from WorldLeft, WorldTop at the top-left
' pixel of a window 800 by 600 pixels, WorldPerPixel world units a pixel), and a mouse-move event a caller
' raises. It counts its refreshes and fits, and lists the geometry edit services bound to it. It draws nothing.
Namespace Intergraph.GeoMedia.MapviewLib

    Public Class GMMapView
        Private Const WindowWidth = 800, WindowHeight = 600
        Public ReadOnly Property CoordSystemsMgr As PCSS.CoordSystemsMgr = New PCSS.CoordSystemsMgrClass()
        Public ReadOnly Property Legend As New PView.Legend()
        Public ReadOnly Property GeometryEditServices As New List(Of PClient.GeometryEditService)
        Public Property MousePointer As Integer
        Public Property hWnd As Integer
        Public Property WorldLeft As Double
        Public Property WorldTop As Double
        Public Property WorldPerPixel As Double = 1
        Public ReadOnly Property RefreshCount As Integer
        Public ReadOnly Property FitCount As Integer

        ''' <summary>X and Y in window pixels.</summary>
        Public Event MouseMove(ByVal X As Integer, ByVal Y As Integer)

        Public ReadOnly Property Dispatch As Object
            Get
                Return Me
            End Get
        End Property

        Public Sub Refresh()
            _RefreshCount += 1
        End Sub

        Public Sub Fit()
            _FitCount += 1
        End Sub

        ''' <summary>Z is 0.</summary>
        Public Sub WindowToWorld(ByVal x As Integer, ByVal y As Integer, ByRef worldX As Double, ByRef worldY As Double, ByRef worldZ As Double)
            worldX = WorldLeft + x * WorldPerPixel
            worldY = WorldTop - y * WorldPerPixel
            worldZ = 0
        End Sub

        ''' <summary>The world range the window shows; both Zs are 0.</summary>
        Public Sub GetRange(ByRef minX As Double, ByRef minY As Double, ByRef minZ As Double, ByRef maxX As Double, ByRef maxY As Double, ByRef maxZ As Double)
            WindowToWorld(0, WindowHeight, minX, minY, minZ)
            WindowToWorld(WindowWidth, 0, maxX, maxY, maxZ)
        End Sub

        Public Sub RaiseMouseMove(ByVal x As Integer, ByVal y As Integer)
            RaiseEvent MouseMove(x, y)
        End Sub
    End Class

End Namespace
