Option Strict On
Option Explicit On

Imports Intergraph.GeoMedia.PBasic
Imports Intergraph.GeoMedia.GMEventControlLib
Imports Intergraph.GeoMedia.PView
Imports System.Windows.Forms


''' <summary>
''' All members do nothing, so this class can sit on the stack when no real listener is needed.
''' Subclasses override Activate and Deactivate, and Activate receives the event control and timer
''' owned by the manager.
''' </summary>
Public Class NOISEventListener
    ' Description:
    '   Default implmenetation of class as placeholder when no listener happens to be active.

    <CLSCompliant(False)> Protected _SelectedPoint As Intergraph.GeoMedia.PBasic.point ' used as defined by late child classes

    <CLSCompliant(False)> Public Overridable Sub Activate(ByVal EventCtrl As AxIntergraph.GeoMedia.GMEventControlLib.AxEventControl, ByVal TimerCtrl As Timer)
    End Sub
    Public Overridable Sub Deactivate()
    End Sub
    <CLSCompliant(False)> Public Overridable Sub Reset(ByRef pnt As Intergraph.GeoMedia.PBasic.point)

    End Sub
    <CLSCompliant(False)> Public Overridable Function SelectedPoint() As Intergraph.GeoMedia.PBasic.point
        Return _SelectedPoint
    End Function
    Public Sub New()

    End Sub
End Class
