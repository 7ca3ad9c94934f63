Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports BrivoVik.Core

''' <summary>
''' Members of Main that its pieces call and none of them holds: the change notices of the
''' program-wide commands and settings, the replay download and the championship choice of the
''' replay selectors.
''' </summary>
Partial Public Class Main

    ''' <summary>
    ''' Announces that the state behind a ribbon command changed; the notice carries the
    ''' command's name.
    ''' </summary>
    Private Sub RaisePropertyChanged(aCommand As GlobalUICommands)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(aCommand.ToString()))
    End Sub

    ''' <summary>
    ''' Announces that the property of the given name changed.
    ''' </summary>
    Private Sub RaisePropertyChanged(aPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(aPropertyName))
    End Sub

    ''' <summary>
    ''' Announces that the setting behind the property of the same name changed.
    ''' </summary>
    Private Sub OnSettingChanged(aSetting As SettingNames)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(aSetting.ToString()))
    End Sub

    ''' <summary>
    ''' Lets the user choose the active championship among those of the given protocol (the
    ''' others are hidden) and returns it; Nothing when the choice is cancelled.
    ''' </summary>
    Private Function GetChampionshipById(aProtocolID As Guid) As ChampionshipProjectItem
        If SelectActiveChampionsip(
            Sub(x As DevComponents.AdvTree.Node)
                If TypeOf x.Tag Is BrivoVik.ProjectFramework.ProjectTreeNodeItem Then
                    Dim myItem = TryCast(myProject.GetItem(CType(x.Tag, BrivoVik.ProjectFramework.ProjectTreeNodeItem).InMemoryId), ChampionshipProjectItem)
                    If myItem Is Nothing OrElse myItem.ConnectionProtocolID <> aProtocolID Then x.Visible = False
                End If
            End Sub) Then
            Return GetActiveChampionship()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Downloads the replay file through the progress handler (which moves the wait form's bar)
    ''' into its temporary file beside the replay's place in the repository, then moves it there
    ''' and returns that path. The wait form that shows the download closes when it ends, however
    ''' it ends; a failure or a cancel throws to the caller.
    ''' </summary>
    Private Async Function DownloadContentAsync(aProgressHandler As DownloadProgressMessageHandler, anUrl As String, aReplayFile As ReplayFile, aProgress As IProgress(Of ProgressInfo), aCancellationToken As CancellationToken) As Task(Of String)
        Dim myWaitForm As PleaseWaitForm = Application.OpenForms.OfType(Of PleaseWaitForm)().LastOrDefault()
        Try
            Dim myFilePath As String = ApiHelpers.GetFilePathForReplayFile(aReplayFile)
            Dim myTempFilePath As String = ApiHelpers.GetFilePathForTempReplayFile(aReplayFile)
            Directory.CreateDirectory(Path.GetDirectoryName(myTempFilePath))

            Using myClient As New HttpClient(aProgressHandler, False)
                Using myResponse As HttpResponseMessage = Await myClient.GetAsync(anUrl, HttpCompletionOption.ResponseHeadersRead, aCancellationToken)
                    myResponse.EnsureSuccessStatusCode()
                    Using mySource As Stream = Await myResponse.Content.ReadAsStreamAsync(), myTarget As FileStream = File.Create(myTempFilePath)
                        Await mySource.CopyToAsync(myTarget, 81920, aCancellationToken)
                    End Using
                End Using
            End Using
            aProgress?.Report(New ProgressInfo With {.Percentage = 100})

            If File.Exists(myFilePath) Then File.Delete(myFilePath)
            File.Move(myTempFilePath, myFilePath)
            Return myFilePath
        Finally
            myWaitForm?.CloseWithoutCancel()
        End Try
    End Function

End Class
