' Replays a recorded session from a remote repository into the active championship. The method
' first makes sure a championship is active, asking the user to pick one if none is. It then
' fetches the replay list once and caches it in myReplays, and lets the user choose a replay in a
' selector dialog. If the replay file is already on disk it is loaded from there; otherwise it is
' downloaded behind a modal wait form and then loaded. One cancellation token source is shared by
' the wait forms and the download, so cancelling from the wait form skips the load.
Imports System.Net.Http
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core

Partial Public Class Main
    Implements Core.Definitions.UIUpdate.Interfaces.IUIUpdateControl, ComponentModel.INotifyPropertyChanged


    Public Async Function StartReplayFromRepositoryFromActiveChampionship() As Task
        Dim championship = GetActiveChampionship()
        If championship Is Nothing Then
            ' With no active championship, the user picks one from the ChampConfig folder. The
            ' method ends silently if nothing is chosen or the item has no tree node.
            championship = OpenItemFromTreeUsingAddNewItemToTreeForm(myProject.GetFolderNodeById("Tree1", "ChampConfig"))
            If championship Is Nothing Then
                Return
            End If
            Dim node1 = myProject.GetNodeItem(championship)
            If node1 Is Nothing Then
                Return
            End If
            ActivateChampionship(node1)
        End If
        Using cancellationTokenSource As New Threading.CancellationTokenSource
            Dim cancellationToken = cancellationTokenSource.Token

            Dim pleaseWaitForm = New PleaseWaitForm(cancellationTokenSource)
            ' The list is fetched only when the cache is empty or has no series. A failed fetch
            ' leaves myReplays Nothing, which the next check reports to the user.
            If myReplays Is Nothing OrElse Not myReplays.Series.Any Then
                pleaseWaitForm.Show()
                myReplays = Await ApiHelpers.GetReplays()
                ' The download below starts from the form's Shown, which a form raises once (under Mono not again
                ' for a later ShowDialog): the download waits in a form of its own.
                pleaseWaitForm.CloseWithoutCancel()
                pleaseWaitForm = New PleaseWaitForm(cancellationTokenSource)
            End If
            If myReplays Is Nothing Then
                pleaseWaitForm.Close()
                MessageBox.Show("There was an error downloading the replays from the server.  Please check your internet connection.", "Error loading replays", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            myProject.OpenAllChildrenOfNode(myProject.GetFolderNodeById("Tree1", "ChampConfig"))
            ' The selector gets two callbacks. The first refreshes the list and also updates the
            ' cache. The second lets the user switch to a championship whose protocol matches a
            ' chosen protocol id, and returns the new active championship or Nothing.
            Dim replaySelectorForm = New ReplaySelectorForm(myReplays, championship,
                Async Function()
                    myReplays = Await ApiHelpers.GetReplays()
                    Return myReplays
                End Function,
                Function(protocolGuid As Guid)
                    If SelectActiveChampionsip(
                        Sub(x As DevComponents.AdvTree.Node)
                            If TypeOf x.Tag Is BrivoVik.ProjectFramework.ProjectTreeNodeItem Then
                                Dim treeItem = CType(x.Tag, BrivoVik.ProjectFramework.ProjectTreeNodeItem)
                                Dim item = CType(myProject.GetItem(treeItem.InMemoryId), ChampionshipProjectItem)
                                ' A node is hidden when its item is missing or its protocol
                                ' differs from the requested one, so only matching championships
                                ' stay selectable.
                                If item Is Nothing OrElse item.ConnectionProtocolID <> protocolGuid Then
                                    x.Visible = False
                                End If
                            End If
                        End Sub) Then
                        ' Reassigning the captured local makes every later step use the newly
                        ' chosen championship.
                        championship = GetActiveChampionship()
                        Return championship
                    Else
                        Return Nothing
                    End If
                End Function)
            Dim dialogResult = replaySelectorForm.ShowDialog()
            If dialogResult <> DialogResult.OK Then
                pleaseWaitForm.Close()
                Return
            End If
            Dim selectedReplay = replaySelectorForm.SelectedReplay
            ' The championship's protocol Guid is turned into an invariant lower-case string and
            ' compared with the replay's ProtocolId. A mismatch ends the method without loading.
            If PropertyHelper.ToStringInvariant(championship.ConnectionProtocolID).ToLowerInvariant <> selectedReplay.ProtocolId Then
                pleaseWaitForm.Close()
                Return
            End If
            ' A replay file already on disk is reused and no download happens.
            If IO.File.Exists(ApiHelpers.GetFilePathForReplayFile(selectedReplay)) Then
                pleaseWaitForm.Close()
                LoadReplayFromFile(championship, ApiHelpers.GetFilePathForReplayFile(selectedReplay))
                Return
            End If

            Dim replayUrl = Await ApiHelpers.GetReplayDownloadLink(selectedReplay)
            If String.IsNullOrEmpty(replayUrl) Then
                pleaseWaitForm.Close()
                Return
            End If
            Dim progressMessageHandler As DownloadProgressMessageHandler = New DownloadProgressMessageHandler(pleaseWaitForm)
            Dim progress As Task(Of String) = Nothing
            ' The download starts from the form's Shown handler, so it runs only once the modal
            ' wait form is displayed and reports into that form's progress bar.
            AddHandler pleaseWaitForm.Shown,
                Sub(sender As Object, e As EventArgs)
                    progress = DownloadContentAsync(progressMessageHandler, replayUrl, selectedReplay, (New Progress(Of ProgressInfo)(AddressOf pleaseWaitForm.SetProgressValue)), cancellationToken)
                End Sub
            pleaseWaitForm.ProgressBar.Visible = True
            pleaseWaitForm.ShowDialog()
            pleaseWaitForm.Dispose()

            Dim downloadedFilePath As String = Nothing
            ' progress stays Nothing if Shown never fired. A cancelled download is not awaited, so
            ' nothing is loaded.
            If progress IsNot Nothing AndAlso cancellationToken.IsCancellationRequested = False Then
                Try
                    downloadedFilePath = Await progress.ConfigureAwait(False)
                Catch ex As Exception
                    logger.Error(ex, "{A7F3E2B1-5C8D-4A9E-B6F0-1D2E3C4A5B6F}", "Error downloading replay file.")
                End Try
            End If
            ' An empty path after a failure, a cancellation or an empty download result ends the
            ' method.
            If String.IsNullOrEmpty(downloadedFilePath) Then
                Return
            End If
            LoadReplayFromFile(championship, downloadedFilePath)
        End Using
    End Function

End Class
