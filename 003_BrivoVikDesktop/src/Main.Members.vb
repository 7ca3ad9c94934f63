Imports System.ComponentModel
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
    ''' Downloads the replay file through ApiHelpers.DownloadReplayFile, its progress moving the wait
    ''' form's bar, and returns its path (Nothing on a cancel or a failure, which that routine tells
    ''' the user). The wait form that shows the download closes when it ends, however it ends.
    ''' </summary>
    Private Async Function DownloadContentAsync(aProgressHandler As DownloadProgressMessageHandler, anUrl As String, aReplayFile As ReplayFile, aProgress As IProgress(Of ProgressInfo), aCancellationToken As CancellationToken) As Task(Of String)
        Dim myWaitForm As PleaseWaitForm = Application.OpenForms.OfType(Of PleaseWaitForm)().LastOrDefault()
        Try
            Return Await ApiHelpers.DownloadReplayFile(anUrl, aReplayFile, Sub(aTotal, aDone, aPercentage) aProgress?.Report(New ProgressInfo With {.Percentage = If(aPercentage, 0)}), aCancellationToken)
        Finally
            myWaitForm?.CloseWithoutCancel()
        End Try
    End Function

End Class
