' Opens a help file through Windows Forms at its contents or at a numbered topic. It returns 1 on
' success and 0 after showing the error.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

Public Module modHtmlHelp

    Public Function ShowHelp(ByVal strHelpFile As String, Optional ByVal IdTopic As Integer = 0) As Integer
        ' Topic ID 0, the default, means no topic, so the table of contents is shown instead.
        If IdTopic = 0 Then
            Return ShowHelpContents(strHelpFile)
        Else
            Return ShowHelpByTopicID(strHelpFile, IdTopic)
        End If
    End Function

    Private Function ShowHelpContents(ByVal strHelpFile As String) As Integer
        Try
            Help.ShowHelp(Nothing, strHelpFile, HelpNavigator.TableOfContents)
            Return 1
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modHtmlhelp.ShowHelpContents")
            Return 0
        End Try
    End Function

    Private Function ShowHelpByTopicID(ByVal strHelpFile As String, ByVal IdTopic As Integer) As Integer
        Try
            ' The topic ID is passed in string form, as the TopicId navigator expects.
            Help.ShowHelp(Nothing, strHelpFile, HelpNavigator.TopicId, CStr(IdTopic))
            Return 1
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "StackTrace:" & ex.StackTrace, MsgBoxStyle.OkOnly, "modHtmlhelp.ShowHelpByTopicID")
            Return 0
        End Try
    End Function

End Module
