' Lists the replay catalogue from a remote data API, resolves a signed download link for one
' replay attachment and downloads that file into a local repository folder. GetReplays asks for
' every championship on one account and folds the results into a Series, Year, Event, Session and
' ReplayFile tree, keeping only replays whose protocol matches a known communication interface. A
' ReplayFile from that tree is then passed to GetReplayDownloadLink to obtain a URL. That URL and
' the same ReplayFile go to DownloadReplayFile, which writes to a temporary file and then moves it
' to its final path. All remote calls share one static API client.
Imports System
Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Http
Imports BeldeVel.DataManagement.Api.Models
Imports BeldeVel.DataManagement.ApiClientWrapper

Public Class ApiHelpers
    Private Const ReplaysAccountId As String = "<replays-account-id>"
    Private Const ApiEndpoint As String = "https://api.replays.example/"
    Private Const ApiKey As String = "<api-key>"

    ''' <summary>
    ''' Built once for the whole type with API-key authentication; both GetReplays and
    ''' GetReplayDownloadLink go through this single instance.
    ''' </summary>
    Private Shared _apiClient As ApiClient = New ApiClient(New BeldeVel.DataManagement.Client.Authentication.AuthenticationManager(BeldeVel.DataManagement.Client.Authentication.eAuthenticationMode.ApiKey, ApiKey), New ApiClientConfig(ApiEndpoint))

    ''' <summary>
    ''' Root of every local replay path, so it must be assigned before the path helpers or
    ''' DownloadReplayFile are used.
    ''' </summary>
    Public Shared ReplayRepoPath As String

    ''' <summary>
    ''' Each replay gets its own folder named by its attachment id. For example, a root of C:\Repo,
    ''' an id of abc and a file name of lap.rpl give C:\Repo\abc\lap.rpl.
    ''' </summary>
    Public Shared Function GetFilePathForReplayFile(replayFile As ReplayFile)
        Return Path.Combine(ReplayRepoPath, replayFile.AttachedFileId, replayFile.FileName)
    End Function

    Public Shared Function GetFilePathForTempReplayFile(replayFile As ReplayFile)
        ' Adds ".tmp" to the final path, so the partial download sits next to its target. With the
        ' example above this is C:\Repo\abc\lap.rpl.tmp.
        Return Path.Combine(GetFilePathForReplayFile(replayFile)) & ".tmp"
    End Function

    Public Shared Async Function GetReplays() As Task(Of ReplaysResult)
        ' Limits the response to the fields read below. These are the championship name, series
        ' and year, the event and session names, and the replay items with their attached files.
        Dim getOptions As New ApiGetOptions With {.ParametersToInclude = New List(Of String) From {"Name", "Series", "Year", "Events.Name", "Events.DisplayName", "Events.Sessions.Name", "Events.Sessions.DisplayName", "Events.Sessions.Replays.*", "Events.Sessions.AttachedFiles.*", "Events.Sessions.Replays.AttachedFiles.*"}}
        Dim championshipsResult = Await _apiClient.GetAllChampionships(ReplaysAccountId, getOptions)

        If (championshipsResult.Success) Then
            Dim replaysResult As New ReplaysResult
            For Each championship As ApiChampionshipModel In championshipsResult.ReturnValue
                ' Championships that share a series name are merged under one SeriesReplay. Years
                ' are not merged: each championship adds its own YearReplay.
                Dim seriesReplay As SeriesReplay = replaysResult.Series.FirstOrDefault(Function(x) x.Name = championship.Parameters("Series").Name)
                If seriesReplay Is Nothing Then
                    seriesReplay = New SeriesReplay(championship.Parameters("Series").Name)
                    replaysResult.Series.Add(seriesReplay)
                End If

                ' The null-conditional makes a championship without a Year value give a year label
                ' of Nothing rather than throwing.
                Dim yearReplay As New YearReplay(championship.Parameters("Year")?.ToString())

                For Each ev As ApiEventModel In championship.Events
                    Dim eventReplay As New EventReplay(ev.Id, ev.Name)

                    For Each session As ApiSessionModel In ev.Sessions
                        ' Sessions that have no collection dictionary, no "Replays" key or an
                        ' empty replay list are skipped before any item is read.
                        If session.Collections IsNot Nothing AndAlso session.Collections.ContainsKey("Replays") AndAlso session.Collections("Replays").Any Then
                            ' An item is kept only if it has a Protocol parameter and at least one
                            ' attached file. Items that fail any later check map to Nothing and
                            ' are filtered out after the Select.
                            Dim replayFiles = session.Collections("Replays").Where(Function(x) x.Parameters.ContainsKey("Protocol") AndAlso x.AttachedFiles.Any).Select(Function(x)
                                                                                                                                                Dim protocol As ApiPartModel = x.Parameters("Protocol")
                                                                                                                                                If protocol Is Nothing Then
                                                                                                                                                    Return Nothing
                                                                                                                                                End If

                                                                                                                                                Dim protocolFullRef As String = protocol.Parameters("DisplayName")
                                                                                                                                                Dim protocolId As String = protocol.Parameters("ProtocolId")

                                                                                                                                                Dim communicationInterface As CommunicationInterfaceDefinition = Nothing

                                                                                                                                                If String.IsNullOrEmpty(protocolId) Then
                                                                                                                                                    Return Nothing
                                                                                                                                                End If


                                                                                                                                                ' Finds the interface by comparing its
                                                                                                                                                ' invariant-formatted ID with the protocol id,
                                                                                                                                                ' ignoring case. For example, a protocol id of "ABC"
                                                                                                                                                ' matches an interface whose ID formats as "abc".
                                                                                                                                                communicationInterface = CommunicationInterfaceFactory.CommunicationInterfaceDefinitions.Values.FirstOrDefault(Function(y) PropertyHelper.ToStringInvariant(y.ID).ToLower() = protocolId.ToLower())
                                                                                                                                                If communicationInterface Is Nothing Then
                                                                                                                                                    Return Nothing
                                                                                                                                                End If

                                                                                                                                                ' Only the first attached file of the item is used.
                                                                                                                                                ' The protocol id is stored in lower case, and the
                                                                                                                                                ' display name falls back to the protocol's
                                                                                                                                                ' DisplayName when the matched interface has no
                                                                                                                                                ' Name.
                                                                                                                                                Return New ReplayFile(session.Id, x.Id, x.AttachedFiles.First.Id, x.AttachedFiles.First.Parameters("Name"), x.AttachedFiles.First.Parameters("FileName"), protocolFullRef, PropertyHelper.ToStringInvariant(protocolId).ToLower(), If(communicationInterface.Name, protocolFullRef))
                                                                                                                                            End Function).Where(Function(x) x IsNot Nothing).ToList()

                            ' Sessions whose replays were all rejected are dropped, just as events
                            ' and years are dropped below when they end up empty.
                            If replayFiles.Any Then
                                eventReplay.Sessions.Add(New SessionReplay(session.Id, session.Name, replayFiles))
                            End If
                        End If
                    Next

                    If eventReplay.Sessions.Any Then
                        yearReplay.Events.Add(eventReplay)
                    End If
                Next

                If yearReplay.Events.Any Then
                    seriesReplay.Years.Add(yearReplay)
                End If
            Next

            ' Removes series that have no years, which happens when every championship in that
            ' series gave no usable replays.
            replaysResult.Series = replaysResult.Series.Where(Function(x) x.Years.Any()).ToList()

            Return replaysResult
        End If

        ' A failed championship request gives Nothing rather than an empty result, so callers must
        ' check for it.
        Return Nothing
    End Function

    Public Shared Async Function GetReplayDownloadLink(replayFile As ReplayFile) As Task(Of String)
        ' Asks only for the single attachment id stored in the ReplayFile, under the "Replays"
        ' collection of its session item.
        Dim attachmentInfoResult = Await _apiClient.GetSessionCollectionItemAttachmentsById(ReplaysAccountId, replayFile.SessionId, "Replays", replayFile.ItemId, {replayFile.AttachedFileId})

        ' Both a failed call and an empty attachment list show an error dialog and return Nothing.
        ' The dialog text adds the API's Message.
        If Not attachmentInfoResult.Success OrElse Not attachmentInfoResult.ReturnValue.Any Then
            MessageBox.Show($"Unable to download replay file. {attachmentInfoResult.Message}", "Cannot download replay file", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' The signed URL of the first returned attachment is the value meant to be passed on to
        ' DownloadReplayFile.
        Return attachmentInfoResult.ReturnValue.First.SignedURL
    End Function

    Public Shared Async Function DownloadReplayFile(url As String, replayFile As ReplayFile, processChangedHandler As ProgressChangedHandler, cancellationToken As CancellationToken) As Task(Of String)
        Using httpClient As New HhHttpClient()
            Dim tempFilePath As String
            Dim filePath As String = GetFilePathForReplayFile(replayFile)
            tempFilePath = GetFilePathForTempReplayFile(replayFile)

            ' The per-attachment folder may not exist yet, so it is created before the download
            ' writes its temporary file.
            If Not Directory.Exists(Path.GetDirectoryName(tempFilePath)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(tempFilePath))
            End If

            Dim status As eTransferCompletedStatus
            Dim errorMessage As String = ""

            'If we get a valid result, save it to disk at filePath provided
            Await httpClient.StartDownload(url,
                                                       tempFilePath,
                                                       cancellationToken,
                                                       processChangedHandler,
                                                       Sub(transferCompletedStatus, responseHeaders, exception)
                                                           ' The completion callback is the only source of the
                                                           ' final status and error text that the Select below
                                                           ' reads.
                                                           status = transferCompletedStatus
                                                           errorMessage = exception?.Message
                                                       End Sub, True, New List(Of KeyValuePair(Of String, String))({New KeyValuePair(Of String, String)("User-Agent", $"BrivoVik Replay Repository {Assembly.GetExecutingAssembly().GetName.Version}")}))

            ' A cancelled or failed transfer deletes the partial temporary file and ignores any
            ' error from that delete. Only a failed transfer shows a dialog; both end by returning
            ' Nothing.
            Select Case status
                Case eTransferCompletedStatus.Cancelled
                    Try
                        File.Delete(tempFilePath)
                    Catch ex As Exception

                    End Try
                    Return Nothing
                Case eTransferCompletedStatus.Errored
                    Try
                        File.Delete(tempFilePath)
                    Catch ex As Exception

                    End Try
                    MessageBox.Show($"Unable to download replay file. {errorMessage}", "Cannot download replay file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Case eTransferCompletedStatus.Success
                    Try
                        ' The existing replay is deleted first so that File.Move can put the new
                        ' download in its place. If the delete or the move fails, a dialog is
                        ' shown and the method returns Nothing.
                        If File.Exists(filePath) Then File.Delete(filePath)
                        File.Move(tempFilePath, filePath)
                        Return filePath
                    Catch ex As Exception
                        MessageBox.Show($"Unable to save replay file. {ex.Message}", "Cannot save replay file", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
            End Select
            ' Reached after an error, after a failed save, or when the status matches none of the
            ' three cases.
            Return Nothing
        End Using
    End Function
End Class

''' <summary>
''' Root of the tree that GetReplays builds.
''' </summary>
Public Class ReplaysResult
    Public Property Series As List(Of SeriesReplay)

    Public Sub New()
        ' Starts with an empty list so GetReplays can add series straight away.
        Series = New List(Of SeriesReplay)
    End Sub
End Class
