Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' The moving lap-time average: a larger window reads the car's clean laps back from the session
''' database, where each lap carries the session's track status.
''' </summary>
Public Class MovingAverageTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, so the copied database files of
    ''' different tests never share a path.
    ''' </summary>
    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Tests", Guid.NewGuid().ToString("N"))
    Private ReadOnly myDataDistribution As New DataDistribution()

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
        ' The scoreboard processing thread runs for the whole test and is stopped in Dispose.
        myDataDistribution.StartScoreboardMessageProcessingThread()
    End Sub

    ''' <summary>
    ''' Stops processing before disconnecting, and disconnects before deleting the folder. An
    ''' IOException from the delete is swallowed, so cleanup never fails a test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectDatabase()
        Try
            Directory.Delete(myDirectory, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 20 seconds. It evaluates the condition once more at the end, so
    ''' the result reflects the state after the deadline, not a stale check.
    ''' </summary>
    Private Shared Function WaitFor(aCondition As Func(Of Boolean)) As Boolean
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            Thread.Sleep(50)
        Loop
        Return aCondition()
    End Function

    ''' <summary>
    ''' Opens a fresh connection per call and counts only rows with a positive Laptime.
    ''' </summary>
    Private Shared Function StoredLaps(aConnectionString As String) As Long
        Using lConnection As New SqliteConnection(aConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand("SELECT COUNT(*) FROM LapTable WHERE Laptime > 0", lConnection)
                Return CLng(lCommand.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub AWiderWindowReadsTheStoredGreenLaps()
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        ' The test works on a copy, so the fixture under Data is never written to.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        Dim lConnectionString As String = SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", lConnectionString, True)
        Dim lControl As New UIControlRecorder
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        ' Sets up session, class, car 1 and its driver under green, then three crossings of 100,
        ' 95 and 96 s at elapsed 100, 195 and 291 s.
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New DriverMessage("Anna", "Alpha", "1", True),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            New BasicTimeCrossingMessage("1", 100.0, 1, 100.0, False, True),
            New BasicTimeCrossingMessage("1", 95.0, 2, 195.0, False, True),
            New BasicTimeCrossingMessage("1", 96.0, 3, 291.0, False, True)})
        ' The wider window reads laps back from the database, so all three must be stored before
        ' it is widened.
        Assert.True(WaitFor(Function() StoredLaps(lConnectionString) = 3))

        ' Twenty laps, the best two: the three green laps come back from the store, 95 and 96 count.
        myDataDistribution.UpdateMovingLaptimeAverageNumberOfLaps(20, 2)

        ' The average of 95 and 96 is (95 + 96) / 2 = 95.5. It is compared with a 0.001 tolerance
        ' because it is a floating-point value.
        Assert.True(WaitFor(Function() lControl.Received.OfType(Of XBestAverageUIUpdateMessage).Any(
                                Function(x) x.CalculationType = XBestAverageUIUpdateMessage.CalculationTypeEnum.MovingAverage AndAlso x.ItemID = "1" AndAlso Math.Abs(x.AverageValue - 95.5) < 0.001)))
    End Sub

    <Fact>
    Public Sub ANewBestLapCountsWhenTheLapLeavingTheWindowWasNotABestOne()
        ' Three laps, the best two: 92 leaves the window as 89 comes, so the best are 89 and 90.
        Dim lMoving As New MovingAverage("Lap", 3, 2, "LapNumber", "Laptime", "LapTable", {"1", "R1"}, {"CarID", "SessionID"}, New SelectResultInbox(New DatabaseSharedMem), ComponentModel.ListSortDirection.Ascending)
        ' Window of 3 holding 92, 90, 91; the best two are 90 and 91, giving 90.5.
        lMoving.UpdateMovingLaptimeAverage(1, 92.0)
        lMoving.UpdateMovingLaptimeAverage(2, 90.0)
        lMoving.UpdateMovingLaptimeAverage(3, 91.0)

        ' Lap 4 pushes 92 out, leaving 90, 91, 89; the best two are 89 and 90, so (89 + 90) / 2 =
        ' 89.5.
        Assert.Equal(89.5, lMoving.UpdateMovingLaptimeAverage(4, 89.0), 3)
    End Sub

    <Fact>
    Public Sub ALapHeldDuringAReadThatFindsNoStoredLapStillCounts()
        ' A read that finds no row comes back as the short, unsuccessful result, as the database
        ' sends it, and the inbox hands it on.
        Dim lSharedMem As New DatabaseSharedMem
        Dim lInbox As New SelectResultInbox(lSharedMem)
        ' Answers the average's first outstanding transaction with the short, unsuccessful result,
        ' then has the inbox push it on. TransactionIDList(0) requires a read to be outstanding
        ' when this runs.
        Dim lAnswerNoRows = Sub(anAverage As AbstractBaseAverge(Of Integer))
                                lSharedMem.AddSelectResultMessageToQueue(New DB_SelectStatementResultMessage(anAverage.ClientID, anAverage.TransactionIDList(0)))
                                lInbox.FetchAndTryPushMessages()
                            End Sub
        Dim lSubject As String() = {"1", "R1"}
        Dim lColumns As String() = {"CarID", "SessionID"}

        ' Moving average widened from 10 to 20 laps, best 2: 95 and 96 come while the read is out.
        Dim lMoving As New MovingAverage("Lap", 10, 2, "LapNumber", "Laptime", "LapTable", lSubject, lColumns, lInbox, ComponentModel.ListSortDirection.Ascending)
        ' Widening from 10 to 20 laps is what sends the read; laps 2 and 3 arrive before its
        ' answer.
        lMoving.UpdateMovingLaptimeAverageQuantities(20, 2)
        lMoving.UpdateMovingLaptimeAverage(2, 95.0)
        lMoving.UpdateMovingLaptimeAverage(3, 96.0)
        lAnswerNoRows(lMoving)
        Assert.Equal(95.5, lMoving.Average, 3)

        ' Best 2 of 90 and 91, refreshed: 95 comes while the read is out, 96 after it.
        Dim lXBest As New XBestAverage("Lap", 2, "LapNumber", "Laptime", "LapTable", lSubject, lColumns, lInbox, ComponentModel.ListSortDirection.Ascending, True, True)
        lXBest.UpdateXBestAverage(2, 90.0)
        lXBest.UpdateXBestAverage(3, 91.0)
        ' After the refresh, 90 and 91 no longer count. 95 arrives during the read and 96 after
        ' it, and the asserted 95.5 is (95 + 96) / 2.
        lXBest.RefreshCalculation()
        lXBest.UpdateXBestAverage(4, 95.0)
        lAnswerNoRows(lXBest)
        lXBest.UpdateXBestAverage(5, 96.0)
        Assert.Equal(95.5, lXBest.Average, 3)

        ' All laps (100 %), refreshed: 95 and 96 come while the reads are out.
        Dim lPercent As New XPercentBestAverage("Lap", 100, "LapNumber", "Laptime", "LapTable", lSubject, lColumns, lInbox, ComponentModel.ListSortDirection.Ascending, True, True)
        ' The refresh comes before any lap, so both later laps arrive while reads are out. 100 %
        ' of two laps is both, giving 95.5.
        lPercent.RefreshCalculation(1)
        lPercent.UpdateXPercentBestLapsAverage(2, 95.0, 1)
        lPercent.UpdateXPercentBestLapsAverage(3, 96.0, 2)
        lAnswerNoRows(lPercent)
        Assert.Equal(95.5, lPercent.Average, 3)
    End Sub

End Class
