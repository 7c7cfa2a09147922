' Keeps a stack of event listeners so that only the top entry holds the event control and timer.
' PushListener pauses the timer, deactivates the current top, inserts the new listener at index 1
' and activates it. PopListener reverses this and reactivates whichever listener is then on top.
' Clear pops until the stack is empty and then drops both control references, so the controls must
' be assigned before the first push.
Option Strict On
Option Explicit On

Imports Intergraph.GeoMedia.GMEventControlLib
Imports AxIntergraph.GeoMedia.GMEventControlLib
Imports System.Windows.Forms

Public Class NOISEventManager

    Inherits System.Object
    Friend WithEvents _EventCtrl As AxEventControl
    Friend WithEvents _Timer As Timer

    <CLSCompliant(False)> Public Property EventCtrl() As AxEventControl
        Get
            Return _EventCtrl
        End Get
        Set(ByVal Value As AxEventControl)
            _EventCtrl = Value
        End Set
    End Property
    Public Property TimerCtrl() As Timer
        Get
            Return _Timer
        End Get
        Set(ByVal Value As Timer)
            _Timer = Value
        End Set
    End Property

    ''' <summary>
    ''' One-based Collection used as a stack, where item 1 is always the most recently pushed
    ''' listener.
    ''' </summary>
    Private mobjListenerStack As New Collection


    Public Sub PushListener(ByVal Listener As NOISEventListener)
        ' Pushes the specified listener on the listener stack.
        Try

            Dim sSmartLocateHesitationTime As Object

            ' Pausing the autopan
            If Not _Timer Is Nothing Then
                sSmartLocateHesitationTime = Nothing
                If Not gobjGeoApp Is Nothing Then
                    CType(gobjGeoApp.PreferenceSet, Intergraph.GeoMedia.GMService.PreferenceSet).GetValue("SmartLocateHesitationTime", sSmartLocateHesitationTime, 0)
                    ' Sets the timer to half the hesitation preference, so 500 becomes 250. The /
                    ' operator gives a Double that CInt rounds back, so 501 also gives 250.
                    _Timer.Interval = CInt(CInt(sSmartLocateHesitationTime) / 2)
                End If
                ' The timer stays off while listeners change, and the new listener receives it
                ' disabled.
                _Timer.Enabled = False
            End If


            ' Deactivate current activelistener
            If Not Me.ActiveListener Is Nothing Then
                Me.ActiveListener.Deactivate()
            End If

            ' Adding with a Before index fails on an empty Collection, so the first listener is
            ' appended and later ones are inserted before item 1 to become the top.
            If mobjListenerStack.Count > 0 Then
                mobjListenerStack.Add(Listener, , 1)
            Else
                mobjListenerStack.Add(Listener)
            End If

            ' Activate active listener
            Listener.Activate(_EventCtrl, _Timer)

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "ConstructLine.Activate")
        End Try
    End Sub

    Public Function PopListener() As NOISEventListener
        ' Pops the current listener off the stack.
        Dim objListener As NOISEventListener = Nothing
        Try
            If Not mobjListenerStack Is Nothing Then
                If mobjListenerStack.Count > 0 Then
                    ' Deactivate active listener
                    If Not Me.ActiveListener Is Nothing Then
                        Me.ActiveListener.Deactivate()
                    End If

                    ' Pop the listener off the stack.
                    objListener = Me.ActiveListener
                    ' Removes the top entry, after which ActiveListener returns the next one down,
                    ' or Nothing when the stack is empty.
                    mobjListenerStack.Remove(1)

                    ' Activate current active listener (after pop) 
                    If Not Me.ActiveListener Is Nothing Then
                        Me.ActiveListener.Activate(_EventCtrl, _Timer)
                    End If
                Else
                    ' Popping an empty stack raises an error that the Catch reports; nothing is
                    ' removed and Nothing is returned.
                    Err.Raise(vbObjectError + 1, "NISEventListener.PopListener", "No listener is active!")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "VAEditObject.NISEventManager.PopListener")
            ' After any other failure the current top entry is still removed, so each pop shrinks
            ' the stack.
            If mobjListenerStack.Count > 0 Then
                mobjListenerStack.Remove(1)
            End If
        End Try
        Return objListener
    End Function

    Public ReadOnly Property ActiveListener() As NOISEventListener
        Get
            ' Returns the listener at the top of the stack, or Nothing 
            ' if the stack is empty.
            If mobjListenerStack.Count > 0 Then
                Return CType(mobjListenerStack.Item(1), NOISEventListener) ' The last item added to the stack.
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub Clear()
        ' Pops all the listeners off the stack.
        Do While Not Me.ActiveListener Is Nothing
            PopListener()
        Loop
        ' Unwire references.
        _EventCtrl = Nothing
        _Timer = Nothing
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

End Class
