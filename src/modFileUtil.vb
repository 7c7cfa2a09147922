' Small file-system helpers: the default definition folder read from the registry, existence
' checks for files and folders, and a probe that reports whether a file can be opened exclusively.
Option Strict On
Option Explicit On

Imports Microsoft.Win32
Imports System.IO

Public Module modFileUtil

    Function GetDefPath() As String
        Dim defPath As String = ""
        Try
            ' The key is opened read-only. If it is missing or the read fails, the result stays an
            ' empty string.
            Dim strKeyName As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\"
            Dim RegKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(strKeyName, False)
            If Not RegKey Is Nothing Then
                Dim dirpath As String = CStr(RegKey.GetValue("CommonFilesDir", ""))
                If Not dirpath Is Nothing Then
                    defPath = dirpath & "\GMSOSI\DEF"
                End If
                RegKey.Close()
            End If
        Catch ex As Exception
            MsgBox(ex.Message & vbLf & ex.StackTrace, MsgBoxStyle.OkOnly, "modFileUtil.GetDefPath")
        End Try

        Return defPath
    End Function

    Public Function FileExists(ByVal strFileName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(strFileName)
    End Function
    Public Function FolderExists(ByVal strFolderName As String) As Boolean
        Dim blnFolderExists As Boolean = False
        Dim d As System.IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(strFolderName)
        If d.Exists = True Then
            blnFolderExists = True
        End If
        Return blnFolderExists
    End Function

    Function IsFileAlreadyOpen(ByVal fileName As String) As Boolean
        Try
            ' OpenOrCreate with FileShare.None fails while another handle holds the file, and that
            ' is reported as open. A missing file is created empty instead.
            Dim fs As New FileStream(fileName, _
                                     FileMode.OpenOrCreate, _
                                     FileAccess.Read, _
                                     FileShare.None)

            Try
                ' ReadByte on an empty file returns -1 without throwing, so a newly created file
                ' yields False.
                fs.ReadByte()
                IsFileAlreadyOpen = False
            Catch ex As Exception
                IsFileAlreadyOpen = True
            Finally
                fs.Close()
                fs.Dispose()
            End Try
        Catch ex As Exception
            ' Any failure to open, such as a missing directory or denied access, also returns
            ' True.
            IsFileAlreadyOpen = True
        End Try
    End Function

End Module
