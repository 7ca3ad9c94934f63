Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Desktop
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Xunit

''' <summary>
''' The race control messages display as the program joins it to DataDistribution: registered as an
''' update control and fed race-control messages through the feed queue.
''' </summary>
Public Class RaceControlMessagesTests
    Implements IDisposable

    Private ReadOnly myForm As New Form()
    ' The program's own constructor: UI updates not blocked, its UI timer and processing
    ' thread started, no timing server.
    Private ReadOnly myDataDistribution As DataDistribution = NewLiveDataDistribution(aSortScoreboardAtSectors:=True)
    Private ReadOnly myDirectory As String = myDataDistribution.ConnectNewSessionDatabase()

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopAndClose(myForm)
        myDataDistribution.DisconnectSessionDatabase(myDirectory)
    End Sub

    Private Function MessageTexts(aGrid As DataGridView) As String()
        Return aGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, RaceControlMessage).MessageText).ToArray()
    End Function

    <Fact>
    Public Sub TheRaceControlMessagesDisplayListsTheMessagesOfTheFeed()
        Dim lDisplay As New RaceControlMessagesDisplay With {.Dock = DockStyle.Fill}
        myDataDistribution.ShowRegistered(myForm, lDisplay)
        Dim lGrid = DirectCast(lDisplay.Controls.Find("DataGridViewX1", True).Single(), DataGridView)

        myDataDistribution.Feed(RaceSession(),
            New GeneralRaceControlMessage("Car 7 drive through penalty", 600, 43200.0),
            New GeneralRaceControlMessage("Track clear", 660, 43260.0))

        ' The program's UI timer updates the displays while the message loop runs.
        RunMessageLoopUntil(Function() MessageTexts(lGrid).Length >= 2)

        ' Newest first.
        Assert.Equal(New String() {"Track clear", "Car 7 drive through penalty"}, MessageTexts(lGrid))
    End Sub

    <Fact>
    Public Sub MessagesHiddenByTheSearchTakeTheBackgroundChosenMeanwhile()
        Dim lDisplay As New RaceControlMessagesDisplay With {.Dock = DockStyle.Fill, .BlackBackground = False}
        myDataDistribution.ShowRegistered(myForm, lDisplay)
        Dim lGrid = DirectCast(lDisplay.Controls.Find("DataGridViewX1", True).Single(), DataGridView)

        myDataDistribution.Feed(RaceSession(),
            New GeneralRaceControlMessage("Car 7 drive through penalty", 600, 43200.0),
            New GeneralRaceControlMessage("Track clear", 660, 43260.0))
        RunMessageLoopUntil(Function() MessageTexts(lGrid).Length >= 2)

        lDisplay.Search = "Car 7"
        lDisplay.BlackBackground = True
        lDisplay.Search = ""

        Assert.All(lGrid.Rows.Cast(Of DataGridViewRow)(), Sub(r) Assert.True(DirectCast(r.DataBoundItem, RaceControlMessage).BlackBackground))
    End Sub

End Class
