Imports BrivoVik.Core.Definitions.Communication
Imports WinSCP
Imports System.Net.FtpClient
Imports System.IO
Imports BeldeVel.Core.NETStandard.Logging

Public Class HHDefaultFtpClient : Inherits FtpClient : Implements IHHFtpWebDAVClient

    Private Shared logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))


    Public Property Session As Session Implements IHHFtpWebDAVClient.Session
    Public Property SessionOptions As SessionOptions Implements IHHFtpWebDAVClient.SessionOptions


    Public Sub DownloadFile(aFileName As String, aTargetDirectory As String) Implements IHHFtpWebDAVClient.DownloadFile
        Dim bufferSize As Integer

        Using sourceStream As Stream = OpenRead(aFileName)
            Using destinationStream As FileStream = File.Create(aTargetDirectory)
                Dim buffer(8191) As Byte
                While InlineAssignHelper(bufferSize, sourceStream.Read(buffer, 0, buffer.Length)) > 0
                    destinationStream.Write(buffer, 0, bufferSize)
                End While
            End Using
        End Using
        GetListing()
    End Sub


    Private Function IHHFtpWebDAVClient_GetNameListing(aWorkingDirectory As String) As String() Implements IHHFtpWebDAVClient.GetNameListing
        Return GetNameListing(aWorkingDirectory)
    End Function

    Public Function GetDetailedListing(aWorkingDirectory As String) As List(Of IHHFtpWebDAVListItem) Implements IHHFtpWebDAVClient.GetDetailedListing

        Dim aListItems = GetListing(aWorkingDirectory)

        If (aListItems Is Nothing) Then
            Return Nothing
        End If

        ' Hack, because WebDAVClient does not give us the last modified date of the files in the directory
        ' so we just get it from the last modified date of the folders. It is a bit of an issue though
        ' as it does not detect if an file in the subdirectories is added and also the first directory
        ' might not have changed.

        ' Get folder modified dates also :-(

        Dim aList As List(Of IHHFtpWebDAVListItem) = New List(Of IHHFtpWebDAVListItem)

        For Each item As FtpListItem In aListItems

            Try
                Dim aChildListItems = GetListing(item.FullName)

                If (aChildListItems IsNot Nothing) Then

                    For Each gitem As FtpListItem In aChildListItems
                        If (gitem.Modified > item.Modified) Then
                            item.Modified = gitem.Modified
                        End If
                    Next

                End If
            Catch ex As Exception
                logger.Error(ex, "{01BA2614-0795-4C00-98B8-6307DC70F778}", "Error getting child folder modified dates.")
            End Try

        Next

        For Each aListItem As FtpListItem In aListItems
            aList.Add(New HHFtpListItem With {
                .FullName = aListItem.FullName,
                .Modified = aListItem.Modified
            })
        Next

        Return aList

    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
End Class
