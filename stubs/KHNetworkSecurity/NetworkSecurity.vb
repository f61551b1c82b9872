' Stand-in for the maker's KHNetworkSecurity library, which no package registry serves. It holds
' only the Shared members that KHFileShare calls, each doing the plain file-system work.
Imports System.IO

Public Class NetworkSecurity

    Public Shared Function DirectoryExists(sPath As String) As Boolean
        Return Directory.Exists(sPath)
    End Function

    Public Shared Sub DirectoryCreate(sPath As String)
        Directory.CreateDirectory(sPath)
    End Sub

    Public Shared Function DirectoryEnumerateFiles(sPath As String) As IEnumerable(Of String)
        Return Directory.EnumerateFiles(sPath)
    End Function

    Public Shared Function DirectoryEnumerateDirectories(sPath As String) As IEnumerable(Of String)
        Return Directory.EnumerateDirectories(sPath)
    End Function

    Public Shared Function DirectoryGetDirectories(sPath As String) As String()
        Return Directory.GetDirectories(sPath)
    End Function

    Public Shared Sub DirectoryDelete(sPath As String, bRecursive As Boolean)
        Directory.Delete(sPath, bRecursive)
    End Sub

    ''' <summary>
    ''' Deletes a file even when it is marked read-only.
    ''' </summary>
    Public Shared Sub DeleteFileHard(sPath As String)
        File.SetAttributes(sPath, FileAttributes.Normal)
        File.Delete(sPath)
    End Sub

    Public Shared Function FileExists(sPath As String) As Boolean
        Return File.Exists(sPath)
    End Function

    Public Shared Function FileGetCreationTimeUtc(sPath As String) As Date
        Return File.GetCreationTimeUtc(sPath)
    End Function

    Public Shared Function FileGetLastWriteTimeUtc(sPath As String) As Date
        Return File.GetLastWriteTimeUtc(sPath)
    End Function

End Class
