' Validates numeric input and reports bad values in message boxes, positions a form over a parent
' window, splits dotted owner.name feature strings, and checks or deletes registry keys. The
' TextBox_ functions call the IsNumeric* tests on the box text, then a message helper, then focus
' the box and select its text so the user can retype. AlignForm, IsInstalled and DeleteSubKeyTree
' catch exceptions and show them in a message box instead of passing them to the caller.
Imports System.Text

Public Module modUtilNet

    ''' <summary>
    ''' The limits are shown through CStr, so 1 and 10 give "Invalid value. Value must be between 1
    ''' and 10", and a caption is passed only when a title is supplied.
    ''' </summary>
    Public Sub MsgBoxInvalidValue(ByVal varMin As Object, ByVal varMax As Object, Optional ByVal varTitle As Object = Nothing)
        If IsNothing(varTitle) Then
            MsgBox("Invalid value. Value must be between " & CStr(varMin) & " and " & CStr(varMax))
        Else
            MsgBox("Invalid value. Value must be between " & CStr(varMin) & " and " & CStr(varMax), MsgBoxStyle.OkOnly, varTitle)
        End If
    End Sub

    ''' <summary>
    ''' Both ends are inclusive: with limits 1 and 10, "1" and "10" pass, "10.5" fails, and "abc"
    ''' fails at the IsNumeric test before any CDbl conversion of the expression; the limits must
    ''' still convert with CDbl.
    ''' </summary>
    Public Function IsNumericBetween(ByVal varExpression As Object, ByVal varMin As Object, ByVal varMax As Object) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumeric(varExpression) Then
            functionReturnValue = False
        ElseIf (CDbl(varExpression) < CDbl(varMin)) Or (CDbl(varExpression) > CDbl(varMax)) Then
            functionReturnValue = False
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The limits go through Val before the compare, so a string "10" compares as 10, while the
    ''' message shows varMin and varMax as given.
    ''' </summary>
    Public Function TextBox_IsNumericBetween(ByRef txtBoxControl As TextBox, ByVal varMin As Object, ByVal varMax As Object, Optional ByVal varTitle As Object = Nothing) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumericBetween(txtBoxControl.Text, Val(varMin), Val(varMax)) Then
            If IsNothing(varTitle) Then
                MsgBoxInvalidValue(varMin, varMax)
            Else
                MsgBoxInvalidValue(varMin, varMax, varTitle)
            End If
            ' Focusing and selecting the whole text lets the next keystroke replace the rejected
            ' entry.
            txtBoxControl.Focus()
            txtBoxControl.SelectionStart = 0
            txtBoxControl.SelectionLength = Len(txtBoxControl.Text)
            functionReturnValue = False
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The test is strict: with a limit of 0, "0" fails and "0.1" passes.
    ''' </summary>
    Public Function IsNumericGT(ByVal varExpression As Object, ByVal varMin As Object) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumeric(varExpression) Then
            functionReturnValue = False
        ElseIf CDbl(varExpression) <= CDbl(varMin) Then
            functionReturnValue = False
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The test is inclusive: with a limit of 0, "0" passes and "-1" fails.
    ''' </summary>
    Public Function IsNumericGE(ByVal varExpression As Object, ByVal varMin As Object) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumeric(varExpression) Then
            functionReturnValue = False
        ElseIf CDbl(varExpression) < CDbl(varMin) Then
            functionReturnValue = False
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Here varMin is the one excluded value: with 0, "0" fails and every other number passes,
    ''' which rejects a zero entry.
    ''' </summary>
    Public Function IsNumericNE(ByVal varExpression As Object, ByVal varMin As Object) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumeric(varExpression) Then
            functionReturnValue = False
        ElseIf CDbl(varExpression) = CDbl(varMin) Then
            functionReturnValue = False
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' The operator string picks the test; only "&gt;", "&gt;=" and "&lt;&gt;" are handled, and any
    ''' other string leaves b False, so the call returns False. A message appears only when
    ''' bDisplayMessage is True.
    ''' </summary>
    Public Function IsNumericValid(ByVal varExpression As Object, ByVal varMin As Object, ByVal strOperator As String, Optional ByVal varTitle As Object = Nothing, Optional ByVal bDisplayMessage As Boolean = False) As Boolean
        Dim b As Boolean
        On Error GoTo ErrorHandler
        ' Assigning to the function name sets the result that Exit Function returns when the test
        ' passes.
        IsNumericValid = True
        Select Case strOperator
            Case ">"
                b = IsNumericGT(varExpression, Val(varMin))
            Case ">="
                b = IsNumericGE(varExpression, Val(varMin))
            Case "<>"
                b = IsNumericNE(varExpression, Val(varMin))
        End Select

        If Not b Then
            If bDisplayMessage Then
                If IsNothing(varTitle) Then
                    MsgBoxInvalidValueOperator(varMin, strOperator)
                Else
                    MsgBoxInvalidValueOperator(varMin, strOperator, varTitle)
                End If
            End If

            Return False
        End If

        ' Exit Function keeps the success path from falling into the error handler.
        Exit Function
ErrorHandler:
        ' A runtime error is shown with the routine name as the caption instead of being raised to
        ' the caller.
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "modUtil.IsNumericValid")
    End Function

    ''' <summary>
    ''' Does the same dispatch as IsNumericValid on the box text, but always shows the message on
    ''' failure and has no error handler. An unrecognised operator also fails and shows the message.
    ''' </summary>
    Public Function TextBox_IsNumericValid(ByRef txtBoxControl As TextBox, ByVal varMin As Object, ByVal strOperator As String, Optional ByVal varTitle As Object = Nothing) As Boolean
        Dim b As Boolean
        Select Case strOperator
            Case ">"
                b = IsNumericGT(txtBoxControl.Text, Val(varMin))
            Case ">="
                b = IsNumericGE(txtBoxControl.Text, Val(varMin))
            Case "<>"
                b = IsNumericNE(txtBoxControl.Text, Val(varMin))
        End Select

        If Not b Then
            If IsNothing(varTitle) Then
                MsgBoxInvalidValueOperator(varMin, strOperator)
            Else
                MsgBoxInvalidValueOperator(varMin, strOperator, varTitle)
            End If
            txtBoxControl.Focus()
            txtBoxControl.SelectionStart = 0
            txtBoxControl.SelectionLength = Len(txtBoxControl.Text)

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' With varMin 0 and "&gt;", the text reads "Invalid value. Value must be &gt; 0".
    ''' </summary>
    Public Sub MsgBoxInvalidValueOperator(ByVal varMin As Object, ByVal strOperator As String, Optional ByVal varTitle As Object = Nothing)
        If IsNothing(varTitle) Then
            MsgBox("Invalid value. Value must be " & strOperator & " " & CStr(varMin))
        Else
            MsgBox("Invalid value. Value must be " & strOperator & " " & CStr(varMin), MsgBoxStyle.OkOnly, varTitle)
        End If
    End Sub

    ''' <summary>
    ''' Checks only that the text is numeric, with no range, then handles a failure the same way as
    ''' the other TextBox_ functions.
    ''' </summary>
    Public Function TextBox_IsNumeric(ByRef txtBoxControl As TextBox, Optional ByVal varTitle As Object = Nothing) As Boolean
        Dim functionReturnValue As Boolean = True

        If Not IsNumeric(txtBoxControl.Text) Then
            If IsNothing(varTitle) Then
                MsgBox("Invalid value. Value must be a number")
            Else
                MsgBox("Invalid value. Value must be a number.", MsgBoxStyle.OkOnly, varTitle)
            End If
            txtBoxControl.Focus()
            txtBoxControl.SelectionStart = 0
            txtBoxControl.SelectionLength = Len(txtBoxControl.Text)
            functionReturnValue = False
        End If
        Return functionReturnValue
    End Function

    Public Structure PointType
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' hAlignment and vAlignment take 1 for the left or top edge, 2 for centre and 3 for the right
    ''' or bottom edge, all measured on the parent's client area in screen coordinates. Any other
    ''' value leaves that coordinate 0. For example, a client area at screen x 100 that is 800 wide
    ''' with a form 200 wide and hAlignment 2 gives a middle of 500 and a form left of 400.
    ''' </summary>
    Public Sub AlignForm(ByVal hWndParent As Integer, ByVal hAlignment As Integer, ByVal vAlignment As Integer, ByVal frmForm As System.Windows.Forms.Form, Optional ByVal bConsiderMDIParent As Boolean = True, Optional ByVal bForceFitToScreenWorkingAreaHeight As Boolean = True)
        Dim ParentWidth As Double = 0
        Dim ParentHeight As Double = 0
        Dim pXMiddle As Double = 0
        Dim pYMiddle As Double = 0
        Dim sngX As Integer = 0
        Dim sngY As Integer = 0

        Try
            Dim hwd As Integer = 0
            If bConsiderMDIParent Then
                ' GW_CHILD gives the first child window of the parent. Positioning uses that
                ' child only when its class is MDIClient, so dialogs are placed over the MDI
                ' client area instead of the whole parent.
                hwd = Win32API.GetWindow(hWndParent, Win32API.GW_CHILD)
                ' A child handle above zero means the parent has a child window, and that child is
                ' kept only if its class is MDIClient.
                If hwd > 0 Then
                    'we've got something other than the parent window
                    'thus, it is an mdi form
                    Dim buff As New StringBuilder(255)
                    Dim iClassNameLen As Integer = Win32API.GetClassName(hwd, buff, 255)
                    If iClassNameLen > 0 Then
                        ' Both names are upper-cased, so the class name check ignores case.
                        If UCase(buff.ToString()) <> UCase("MDIClient") Then
                            hwd = hWndParent
                        End If
                    Else
                        'default to the parent if error
                        hwd = hWndParent
                    End If
                Else
                    hwd = hWndParent
                End If
            Else
                hwd = hWndParent
            End If

            Dim pRect As Win32API.RectType
            ' GetClientRect gives client coordinates whose top-left is the origin, so the two
            ' corners are converted with ClientToScreen below before they are used as form
            ' positions.
            Win32API.GetClientRect(hwd, pRect)

            ParentWidth = pRect.iright - pRect.iLeft
            ParentHeight = pRect.ibottom - pRect.iTop

            Dim pLoc1 As Win32API.PointType
            Dim pLoc2 As Win32API.PointType

            pLoc1.x = pRect.iLeft
            pLoc1.y = pRect.iTop
            pLoc2.x = pRect.iright
            pLoc2.y = pRect.ibottom

            Win32API.ClientToScreen(hwd, pLoc1)
            Win32API.ClientToScreen(hwd, pLoc2)

            ' The middle adds half the width and height to the screen top-left, which matches the
            ' midpoint of pLoc1 and pLoc2.
            pXMiddle = pLoc1.x + ParentWidth / 2
            pYMiddle = pLoc1.y + ParentHeight / 2

            'horizontal alignment
            Select Case hAlignment
                Case 1
                    sngX = pLoc1.x
                Case 2
                    sngX = CInt(pXMiddle - frmForm.Width / 2)
                Case 3
                    ' Subtracting the form width puts the form's right edge on the client area's
                    ' right edge.
                    sngX = pLoc2.x - frmForm.Width
            End Select
            'vertical alignment
            Select Case vAlignment
                Case 1
                    sngY = pLoc1.y
                Case 2
                    sngY = CInt(pYMiddle - frmForm.Height / 2)
                Case 3
                    sngY = pLoc2.y - frmForm.Height
            End Select

            ' BoundsSpecified.Location makes SetBounds move the form only, so the zero width and
            ' height are ignored.
            frmForm.SetBounds(sngX, sngY, 0, 0, System.Windows.Forms.BoundsSpecified.Location)

            ' Only a form placed above the screen working area is corrected: it is moved down to
            ' the working-area top and shrunk to the working-area height if it is taller.
            If bForceFitToScreenWorkingAreaHeight Then
                If frmForm.Top < My.Computer.Screen.WorkingArea.Top Then
                    frmForm.Top = My.Computer.Screen.WorkingArea.Top
                    If frmForm.Height > My.Computer.Screen.WorkingArea.Height Then
                        frmForm.Height = My.Computer.Screen.WorkingArea.Height
                    End If

                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modUtilNet.AlignForm")
        End Try
    End Sub

    ''' <summary>
    ''' Drops everything up to and including the first dot, so "OWNER.ROADS" gives "ROADS", "A.B.C"
    ''' gives "B.C", and a name without a dot is returned unchanged. Len(sOwner) + 2 equals iDotPos
    ''' + 1, the first character after the dot.
    ''' </summary>
    Public Function StripUsernameOffFeature(ByVal sFeatName As String) As String
        Dim iDotPos As Integer = InStr(1, sFeatName, ".", CompareMethod.Text)
        Dim aStr As String
        If iDotPos > 0 Then
            Dim sOwner As String = Strings.Left(sFeatName, iDotPos - 1)
            aStr = Mid(sFeatName, Len(sOwner) + 2)
        Else
            aStr = sFeatName
        End If
        Return aStr
    End Function

    ''' <summary>
    ''' Returns the text before the position StringUtilities.StrChr gives for ".", so "OWNER.ROADS"
    ''' yields "OWNER". When that position is not above zero, the owner is an empty string.
    ''' </summary>
    Public Function GetOraOwnerFromFeature(ByVal sFeatName As String) As String
        Dim sOraOwner As String = ""

        If StringUtilities.StrChr(sFeatName, ".") > 0 Then
            sOraOwner = Strings.Left(sFeatName, StringUtilities.StrChr(sFeatName, ".") - 1)
        Else
            sOraOwner = ""
        End If

        Return sOraOwner
    End Function

    ''' <summary>
    ''' Looks for the application's class name as a subkey of HKEY_CLASSES_ROOT and reports True
    ''' when it opens. An enum value outside the three cases leaves sAppKey Nothing, so the result
    ''' is False.
    ''' </summary>
    Public Function IsInstalled(ByVal App As MSApplications) As Boolean
        Dim regkey As Microsoft.Win32.RegistryKey = Nothing
        Dim regkey2 As Microsoft.Win32.RegistryKey = Nothing
        Dim Installed As Boolean = False

        Try
            Dim sAppKey As String = Nothing
            Select Case App
                Case MSApplications.ACCESS
                    sAppKey = "Access.Application"
                Case MSApplications.EXCEL
                    sAppKey = "Excel.Application"
                Case MSApplications.WORD
                    sAppKey = "Word.Application"
            End Select

            'Get root key
            regkey = Microsoft.Win32.Registry.ClassesRoot

            'Check for app in registry
            If sAppKey IsNot Nothing Then
                regkey2 = regkey.OpenSubKey(sAppKey)
            End If

            If regkey2 Is Nothing Then
                Installed = False
            Else
                Installed = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modUtilNet.IsInstalled")
        Finally
            If regkey2 IsNot Nothing Then
                regkey2.Close()
            End If
            If regkey IsNot Nothing Then
                regkey.Close()
            End If
        End Try
        Return Installed
    End Function

    ''' <summary>
    ''' Deletes a key and all its subkeys under HKEY_CURRENT_USER. A key that does not exist still
    ''' counts as success, and the result is False only when an exception is caught.
    ''' </summary>
    Public Function DeleteSubKeyTree(ByVal subKey As String) As Boolean
        Dim b As Boolean = False
        Try
            Dim currentUserKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser

            Dim keyToDelete As Microsoft.Win32.RegistryKey = currentUserKey.OpenSubKey(subKey)

            If keyToDelete IsNot Nothing Then
                ' The handle opened only to test that the key exists is closed before the tree is
                ' deleted.
                keyToDelete.Close()
                My.Computer.Registry.CurrentUser.DeleteSubKeyTree(subKey)
            End If
            b = True
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modUtilNet.DeleteSubKeyTree")
            b = False
        End Try
        Return b
    End Function

End Module
