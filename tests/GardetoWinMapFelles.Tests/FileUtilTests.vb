Imports System.IO
Imports Microsoft.Win32

Public Class FileUtilTests

    ''' <summary>
    ''' The value is written under HKLM, which needs the right to create that key, and is deleted
    ''' afterwards; GetDefPath is expected to append GMSOSI\DEF to it.
    ''' </summary>
    <Fact>
    Public Sub DefPathComesFromCommonFilesDir()
        Const keyName = "SOFTWARE\Microsoft\Windows\CurrentVersion"
        Using key = Registry.LocalMachine.CreateSubKey(keyName)
            key.SetValue("CommonFilesDir", "C:\Common Files")
        End Using
        Assert.Equal("C:\Common Files\GMSOSI\DEF", GetDefPath())
        Using key = Registry.LocalMachine.OpenSubKey(keyName, True)
            key.DeleteValue("CommonFilesDir")
        End Using
    End Sub

    ''' <summary>
    ''' GetTempFileName creates an empty file, so FileExists is True and FolderExists is False for
    ''' its path. Holding the file open with FileShare.None makes IsFileAlreadyOpen True until the
    ''' stream is closed.
    ''' </summary>
    <Fact>
    Public Sub FilesAndFolders()
        Dim path = IO.Path.GetTempFileName()
        Try
            Assert.True(FileExists(path))
            Assert.False(FolderExists(path))
            Assert.True(FolderExists(IO.Path.GetDirectoryName(path)))
            Assert.False(IsFileAlreadyOpen(path))
            Using held As New FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Assert.True(IsFileAlreadyOpen(path))
            End Using
        Finally
            File.Delete(path)
        End Try
        Assert.False(FileExists(path))
    End Sub

    ''' <summary>
    ''' ShowHelp is expected to return 1 both with and without the topic 42, with no message shown.
    ''' </summary>
    <Fact>
    Public Sub ShowHelpOpensContentsOrATopic()
        Using box As New MessageBoxCloser()
            Assert.Equal(1, modHtmlHelp.ShowHelp("help.chm"))
            Assert.Equal(1, modHtmlHelp.ShowHelp("help.chm", 42))
            Assert.Empty(box.Texts)
        End Using
    End Sub
End Class
