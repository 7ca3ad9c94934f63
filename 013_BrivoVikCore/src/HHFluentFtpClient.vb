' Wraps a FluentFTP client behind the shared FTP/WebDAV client interface, passing calls through to
' the inherited FtpClient methods. The detailed listing reads a directory, then lists each entry
' in turn, so that an entry's Modified time is raised to the newest time found among its children.
' The entries are then copied into plain list items. A failure while listing one entry is logged
' and that entry keeps its own time, so the rest of the listing still completes.
Imports FluentFTP
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports WinSCP

Public Class HHFluentFtpClient
    Inherits FtpClient
    Implements IHHFtpWebDAVClient


    Public Property Session As Session Implements IHHFtpWebDAVClient.Session
    Public Property SessionOptions As SessionOptions Implements IHHFtpWebDAVClient.SessionOptions

    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)


    Public Sub DownloadFile(aFileName As String, aTargetDirectory As String) Implements IHHFtpWebDAVClient.DownloadFile
        ' The base call takes the local path first and the remote path second, so the target
        ' directory is passed before the file name.
        MyBase.DownloadFile(aTargetDirectory, aFileName)

        Dim myDirectoryContents = GetListing()
    End Sub

    ' We've inherited from the class so this is now resolved
    Private Function GetNameListing(aWorkingDirectory As String) As String() Implements IHHFtpWebDAVClient.GetNameListing
        Return MyBase.GetNameListing(aWorkingDirectory)
    End Function

    Public Function GetDetailedListing(aWorkingDirectory As String) As List(Of IHHFtpWebDAVListItem) Implements IHHFtpWebDAVClient.GetDetailedListing
        Dim myDirectoryContents = GetListing(aWorkingDirectory)
        If myDirectoryContents Is Nothing Then Return Nothing
        Dim myResult As New List(Of IHHFtpWebDAVListItem)
        For Each myFolderItem In myDirectoryContents
            Try
                Dim myFolderContents = GetListing(myFolderItem.FullName)
                If myFolderContents IsNot Nothing Then
                    For Each myChildFolder In myFolderContents
                        ' Keeps the latest time: a folder stamped 09:00 whose children are stamped
                        ' 10:15 and 08:00 ends up at 10:15.
                        If myChildFolder.Modified > myFolderItem.Modified Then
                            myFolderItem.Modified = myChildFolder.Modified
                        End If
                    Next
                End If
            Catch ex As Exception
                logger.Error(ex, "{01BA2614-0795-4C00-98B8-6307DC70F778}", "Error getting child folder modified dates.")
            End Try
        Next

        For Each myItem In myDirectoryContents
            myResult.Add(New HHFtpListItem() With {.FullName = myItem.FullName, .Modified = myItem.Modified})
        Next

        Return myResult
    End Function

End Class

Public Class HHFtpListItem
    Implements IHHFtpWebDAVListItem

    Public Property FullName As String Implements IHHFtpWebDAVListItem.FullName

    Public Property Modified As Date Implements IHHFtpWebDAVListItem.Modified
End Class
