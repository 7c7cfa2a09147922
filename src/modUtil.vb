''' <summary>
''' Declares the user32 calls for finding windows, reading their class, caption and extended style,
''' restoring and raising them, and converting coordinates, with the constants and point and
''' rectangle layouts those calls take. WindowWrapper presents a raw handle as the IWin32Window type
''' WinForms accepts as a dialog owner.
''' </summary>
Public Class Win32API

#Region "Constants"
    'ShowWindow() Commands
    Public Const SW_RESTORE = 9
    Public Const SW_SHOW = 5

    'GetWindowLong constants used to get a Window's Exstyle
    Public Const GWL_EXSTYLE As Integer = -20

    'Extended Window Styles
    Public Const WS_EX_TOOLWINDOW As Integer = 128
    Public Const WS_EX_APPWINDOW As Integer = 262144

    'GetWindow() Constants
    Public Const GW_CHILD As Integer = 5
    Public Const GW_OWNER As Integer = 4

#End Region

#Region "Declares"
    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point; Nothing for either argument leaves it out of the
    ''' search, and 0 means no window matched.
    ''' </summary>
    Declare Auto Function FindWindow Lib "user32.dll" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    ''' <summary>
    ''' The StringBuilder needs a capacity of at least cch; the result is the count of characters
    ''' written, 0 on failure.
    ''' </summary>
    Declare Function GetClassName Lib "user32.dll" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As System.Text.StringBuilder, ByVal cch As Integer) As Integer
    Declare Function GetWindow Lib "user32.dll" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Declare Sub GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hWnd As Integer, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer)
    Declare Function IsIconic Lib "user32.dll" (ByVal hwnd As Integer) As Boolean
    Declare Function IsWindowVisible Lib "user32.dll" (ByVal hwnd As Integer) As Boolean
    Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As Integer) As Integer
    Declare Function ShowWindow Lib "user32.dll" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
#End Region

#Region "Point stuff"

    Public Structure PointType
        Public x As Integer
        Public y As Integer
    End Structure

    Declare Function GetClientRect Lib "user32" (ByVal hWnd As Integer, ByRef lpRect As RectType) As Integer

    ''' <summary>
    ''' Both calls rewrite lpPoint in place between the client coordinates of hwnd and screen
    ''' coordinates.
    ''' </summary>
    Declare Function ClientToScreen Lib "user32" (ByVal hwnd As Integer, ByRef lpPoint As PointType) As Integer

    Declare Function ScreenToClient Lib "user32" (ByVal hwnd As Integer, ByRef lpPoint As PointType) As Integer

    Declare Function WindowFromPoint Lib "user32.dll" (ByVal point As PointType) As IntPtr

#End Region

#Region "Rectangle stuff"

    ''' <summary>
    ''' Fields follow the Win32 RECT order left, top, right, bottom, which GetClientRect relies on
    ''' when it writes through ByRef.
    ''' </summary>
    Structure RectType
        Dim iLeft As Integer
        Dim iTop As Integer
        Dim iright As Integer
        Dim ibottom As Integer
    End Structure

#End Region

End Class

Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window
    Private _hwnd As IntPtr

    ''' <summary>
    ''' The handle is only stored and handed back; the wrapper never closes it.
    ''' </summary>
    Public Sub New(ByVal handle As IntPtr)
        _hwnd = handle
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return _hwnd
        End Get
    End Property
End Class
