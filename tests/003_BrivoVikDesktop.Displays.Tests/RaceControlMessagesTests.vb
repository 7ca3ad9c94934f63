Imports System.Threading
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

    Private ReadOnly myDataDistribution As DataDistribution
    Private ReadOnly myDirectory As String = IO.Path.Combine(IO.Path.GetTempPath(), "BrivoVikDesktop.Displays.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myForm As New Form()

    Public Sub New()
        UserOptions.Initialize(UserOptions.UserOptionsMode.Server)
        ' The program's own constructor: UI updates not blocked, its UI timer and processing
        ' thread started, no timing server.
        myDataDistribution = New DataDistribution(False, New List(Of CarDataItem), New Random(), True, False, 0, New RaceProjectionSettingsContainer(), Nothing, False, False)
        IO.Directory.CreateDirectory(myDirectory)
        Dim lFile As String = IO.Path.Combine(myDirectory, "HHDatabase.ixberen2")
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile), True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopUIUpdateTimer()
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectDatabase()
        myForm.Dispose()
        Try
            IO.Directory.Delete(myDirectory, True)
        Catch ex As IO.IOException
        End Try
    End Sub

    Private Function MessageTexts(aGrid As DataGridView) As String()
        Return aGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.DataBoundItem, RaceControlMessage).MessageText).ToArray()
    End Function

    <Fact>
    Public Sub TheRaceControlMessagesDisplayListsTheMessagesOfTheFeed()
        Dim lDisplay As New RaceControlMessagesDisplay With {.Dock = DockStyle.Fill}
        myForm.Controls.Add(lDisplay)
        myForm.Show()
        myDataDistribution.RegisterIUIUpdateControl(lDisplay)
        Dim lGrid = DirectCast(lDisplay.Controls.Find("DataGridViewX1", True).Single(), DataGridView)

        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New GeneralRaceControlMessage("Car 7 drive through penalty", 600, 43200.0),
            New GeneralRaceControlMessage("Track clear", 660, 43260.0)})

        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until MessageTexts(lGrid).Length >= 2 OrElse DateTime.Now > lDeadline
            ' The program's UI timer updates the displays while the message loop runs.
            Application.DoEvents()
            Thread.Sleep(50)
        Loop

        ' Newest first.
        Assert.Equal(New String() {"Track clear", "Car 7 drive through penalty"}, MessageTexts(lGrid))
    End Sub

End Class
