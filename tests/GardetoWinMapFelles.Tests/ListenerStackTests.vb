Imports System.Windows.Forms

''' <summary>
''' NOISEventManager keeps a stack of listeners. Only the top one is active.
''' </summary>
Public Class ListenerStackTests
    Inherits HostTest

    Private ReadOnly m_log As New List(Of String)

    ''' <summary>
    ''' Writes "name+" on Activate and "name-" on Deactivate into the shared log, so the test can
    ''' check the order of the switches.
    ''' </summary>
    Private Class RecordingListener
        Inherits NOISEventListener
        Private ReadOnly m_name As String
        Private ReadOnly m_log As List(Of String)
        Public Sub New(name As String, log As List(Of String))
            m_name = name
            m_log = log
        End Sub
        Public Overrides Sub Activate(EventCtrl As AxIntergraph.GeoMedia.GMEventControlLib.AxEventControl, TimerCtrl As Timer)
            m_log.Add(m_name & "+")
        End Sub
        Public Overrides Sub Deactivate()
            m_log.Add(m_name & "-")
        End Sub
    End Class

    <Fact>
    Public Sub PushPopAndClearSwitchTheActiveListener()
        Dim manager As New NOISEventManager()
        Dim a As New RecordingListener("a", m_log), b As New RecordingListener("b", m_log)
        ' Pushing a activates it. Pushing b then deactivates a before activating b.
        manager.PushListener(a)
        manager.PushListener(b)
        Assert.Same(b, manager.ActiveListener)
        ' Popping returns b, deactivates it and reactivates a.
        Assert.Same(b, manager.PopListener())
        Assert.Same(a, manager.ActiveListener)
        manager.EventCtrl = New AxIntergraph.GeoMedia.GMEventControlLib.AxEventControl()
        ' Clear deactivates the last listener, empties the stack and drops EventCtrl.
        manager.Clear()
        Assert.Null(manager.ActiveListener)
        Assert.Null(manager.EventCtrl)
        ' The full trace of the calls above, in order.
        Assert.Equal({"a+", "a-", "b+", "b-", "a+", "a-"}, m_log)
    End Sub

    <Fact>
    Public Sub PushStopsTheTimerAtHalfTheHesitationTime()
        Dim manager As New NOISEventManager With {.TimerCtrl = New Timer With {.Enabled = True}}
        ' A hesitation time of 500 gives a timer interval of 250.
        Preferences.SetValue("SmartLocateHesitationTime", 500)
        manager.PushListener(New NOISEventListener())
        Assert.Equal(250, manager.TimerCtrl.Interval)
        ' The push leaves the timer stopped.
        Assert.False(manager.TimerCtrl.Enabled)
    End Sub

    <Fact>
    Public Sub PopOnAnEmptyStackShowsAMessageAndReturnsNothing()
        Using box As New MessageBoxCloser()
            Assert.Null(New NOISEventManager().PopListener())
            ' The message shown for popping an empty stack.
            Assert.Contains("No listener is active!", box.Texts.Single())
        End Using
    End Sub
End Class
