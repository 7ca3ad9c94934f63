Imports BrivoVik.Core.Definitions.Communication
Imports WinSCP
Imports BeldeVel.Core.NETStandard.Logging

''' <summary>
''' Wraps a WinSCP Session behind IHHFtpWebDAVClient; the session is opened in the constructor and
''' then reused for listings and downloads.
''' </summary>
Public Class HHWinSCPFtpClient : Implements IHHFtpWebDAVClient

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    Public Property Session As Session Implements IHHFtpWebDAVClient.Session
    Public Property SessionOptions As SessionOptions Implements IHHFtpWebDAVClient.SessionOptions

    Public Sub New(aHost As String, anUsername As String, aPassword As String, aPortNumber As Integer, aTimeoutInMilliseconds As Integer)

        aHost = aHost.ToLower.Replace("sftp://", "")
        aHost = aHost.ToLower.Replace("ftp://", "")
        SessionOptions = New SessionOptions With {
            .Protocol = Protocol.Ftp,
            .HostName = aHost,
            .UserName = anUsername,
            .Password = aPassword,
            .PortNumber = aPortNumber,
            .TimeoutInMilliseconds = aTimeoutInMilliseconds,
            .FtpMode = FtpMode.Passive,
            .FtpSecure = FtpSecure.None
        }

        If (aPortNumber = 22) Then
            SessionOptions.Protocol = Protocol.Sftp
            SessionOptions.PortNumber = aPortNumber
            SessionOptions.SshHostKeyPolicy = SshHostKeyPolicy.AcceptNew
        End If

        Session = New Session

        ' Open runs in the constructor, so connection failures are thrown to whoever creates this
        ' object.
        Session.Open(SessionOptions)

    End Sub

    Public Sub DownloadFile(aFileName As String, aTargetDirectory As String) Implements IHHFtpWebDAVClient.DownloadFile
        ' False keeps the remote file after download, and Nothing uses default transfer options.
        Session.GetFileToDirectory(aFileName, aTargetDirectory, False, Nothing)
    End Sub

    ''' <summary>
    ''' Returns the full names of every entry WinSCP lists for the directory, with no filtering, so
    ''' directory entries are included too.
    ''' </summary>
    Private Function IHHFtpWebDAVClient_GetNameListing(aWorkingDirectory As String) As String() Implements IHHFtpWebDAVClient.GetNameListing
        Dim aDirectory = Session.ListDirectory(aWorkingDirectory)
        Dim aList As List(Of String) = New List(Of String)
        For Each aItem As RemoteFileInfo In aDirectory.Files
            aList.Add(aItem.FullName)
        Next
        Return aList.ToArray
    End Function

    ''' <summary>
    ''' Same listing as the name listing, but each entry also carries its last write time as
    ''' Modified.
    ''' </summary>
    Public Function GetDetailedListing(aWorkingDirectory As String) As List(Of IHHFtpWebDAVListItem) Implements IHHFtpWebDAVClient.GetDetailedListing
        Dim aDirectory = Session.ListDirectory(aWorkingDirectory)
        Dim aList As List(Of IHHFtpWebDAVListItem) = New List(Of IHHFtpWebDAVListItem)
        For Each aItem As RemoteFileInfo In aDirectory.Files
            aList.Add(New HHFtpListItem With {
                .FullName = aItem.FullName,
                .Modified = aItem.LastWriteTime
            })
        Next
        Return aList
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function

End Class
