Imports System.Threading
Imports BrivoVik.Core
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Microsoft.Data.Sqlite
Imports Xunit

' One class after the other: run beside the session database tests, the race's laps did not
' reach its store within the wait.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Timing messages go into DataDistribution through its T and S receiver, the queue a feed
''' writes to, and its scoreboard thread turns them into the race model and UI updates.
''' </summary>
Public Class DataDistributionTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own temporary folder under a new GUID, so session database files of
    ''' different tests never meet. Dispose deletes it.
    ''' </summary>
    Private ReadOnly myDirectory As String = Path.Combine(Path.GetTempPath(), "BrivoVikCore.Tests", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A fresh DataDistribution for each test, since xUnit creates the class anew per test. No
    ''' cars, laps or registered controls carry over.
    ''' </summary>
    Private ReadOnly myDataDistribution As New DataDistribution()

    Public Sub New()
        Directory.CreateDirectory(myDirectory)
        ' Messages fed in are only turned into cars, laps and UI updates on this thread. It is
        ' started before any test feeds and stopped in Dispose.
        myDataDistribution.StartScoreboardMessageProcessingThread()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Processing is stopped before the database is let go, the reverse of the order in which
        ' they are set up.
        myDataDistribution.StopScoreboardMessageProcessingThread()
        myDataDistribution.DisconnectDatabase()
        ' An IOException, for example from a file still held open, leaves the folder behind
        ' without failing the test.
        Try
            Directory.Delete(myDirectory, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Session, class, three cars and their drivers, as a feed announces them before the laps.
    ''' </summary>
    Private Shared Function RaceStart() As List(Of BaseTimingMessage)
        ' Each car's first crossing has elapsed time equal to its lap time: 100, 101 and 103 s.
        ' The green heartbeat comes before them, so lap 1 is run under green.
        Return New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New CompetitorMessage("2", "2", 0, 0, "GT3", "Team B", "Audi"),
            New CompetitorMessage("3", "3", 0, 0, "GT3", "Team C", "BMW"),
            New DriverMessage("Anna", "Alpha", "1", True),
            New DriverMessage("Ben", "Beta", "2", True),
            New DriverMessage("Carl", "Gamma", "3", True),
            New HeartbeatMessage(eTrackStatus.Green, -1, 3600, 1),
            New BasicTimeCrossingMessage("1", 100.0, 1, 100.0, False, True),
            New BasicTimeCrossingMessage("2", 101.0, 1, 101.0, False, True),
            New BasicTimeCrossingMessage("3", 103.0, 1, 103.0, False, True)}
    End Function

    ''' <summary>
    ''' Laps 2 and 3: car 3 stops in the pits on lap 2 under a yellow, car 2 sets the fastest lap.
    ''' </summary>
    Private Shared Function RaceRest() As List(Of BaseTimingMessage)
        ' Only car 3's lap 2 crossing has the fifth argument True, its in-lap. Car 2's 94.5 is the
        ' lowest lap of the race. The yellow heartbeat arrives after cars 1 and 2 finish lap 2 and
        ' before car 3 does.
        Return New List(Of BaseTimingMessage) From {
            New PitInMessage("3", 190.0),
            New BasicTimeCrossingMessage("1", 95.0, 2, 195.0, False, True),
            New BasicTimeCrossingMessage("2", 94.5, 2, 195.5, False, True),
            New HeartbeatMessage(eTrackStatus.Yellow, -1, 3400, 200),
            New BasicTimeCrossingMessage("3", 110.0, 2, 213.0, True, True),
            New PitOutMessage("3", 215.0, 25.0, -1),
            New BasicTimeCrossingMessage("1", 96.0, 3, 291.0, False, True),
            New BasicTimeCrossingMessage("2", 96.0, 3, 291.5, False, True),
            New BasicTimeCrossingMessage("3", 100.0, 3, 313.0, False, True)}
    End Function

    ''' <summary>
    ''' The queue is handled on the scoreboard thread, so a test must wait for the result rather
    ''' than read it straight after Feed.
    ''' </summary>
    Private Sub Feed(aMessages As List(Of BaseTimingMessage))
        myDataDistribution.TandSMessageReceiver.AddMessagesToQueue(aMessages)
    End Sub

    ''' <summary>
    ''' Polls every 50 ms for up to 20 s. The final Assert evaluates the condition once more, so a
    ''' timeout fails here, naming the wait, rather than at a later assert.
    ''' </summary>
    Private Shared Sub WaitFor(aCondition As Func(Of Boolean))
        Dim lDeadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until aCondition() OrElse DateTime.Now > lDeadline
            Thread.Sleep(50)
        Loop
        Assert.True(aCondition())
    End Sub

    Private Function Car(aCarID As String) As CarDataItem
        ' The list is copied with ToArray before searching because the scoreboard thread adds cars
        ' to it while tests read. Nothing comes back for an unknown car, which is why the wait
        ' conditions check IsNot Nothing first.
        Return myDataDistribution.ListOfCars.ToArray().FirstOrDefault(Function(x) x.CarID = aCarID)
    End Function

    Private Function AllCarsCompleted(aLaps As Integer) As Boolean
        ' The count check comes first because All is True on an empty or partly filled list.
        ' Without it the wait could end before all three cars exist.
        Return myDataDistribution.ListOfCars.Count = 3 AndAlso myDataDistribution.ListOfCars.ToArray().All(Function(x) x.NumberOfLapsCompleted >= aLaps)
    End Function

    Private Shared Function LastOf(Of T As IUIUpdateMessage)(aControl As UIControlRecorder, aCarID As String, Optional aFilter As Func(Of T, Boolean) = Nothing) As T
        ' Filters the recorded messages by type, car and optional predicate. LastOrDefault returns
        ' the most recent one, or Nothing when none matches.
        Return aControl.Received.OfType(Of T).Where(Function(x) x.ItemID = aCarID AndAlso (aFilter Is Nothing OrElse aFilter(x))).LastOrDefault()
    End Function

    <Fact>
    Public Sub AShortRaceGivesPositionsGapsBestLapsAndStints()
        Dim lControl As New UIControlRecorder
        ' Registered before anything is fed, so the recorder sees every update of the race.
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        Feed(RaceStart())
        Feed(RaceRest())
        ' Car 3's gap message for lap 3 comes from the last crossing in RaceRest, so the asserts
        ' below read the final state.
        WaitFor(Function() AllCarsCompleted(3) AndAlso LastOf(Of GapUIUpdateMessage)(lControl, "3", Function(x) x.LapNumber = 3) IsNot Nothing)

        ' All three cars are on lap 3, ordered by elapsed time at the line: 291 < 291.5 < 313.
        Assert.Equal({1, 2, 3}, {Car("1").Position, Car("2").Position, Car("3").Position})
        ' Gaps to the leader at the line on lap 3: 291.5 - 291 and 313 - 291.
        Assert.Equal(0.5, LastOf(Of GapUIUpdateMessage)(lControl, "2").Gap, 3)
        ' Car 3 crossed the line at 313 and the leader at 291, which gives the 22 s gap.
        Assert.Equal(22.0, LastOf(Of GapUIUpdateMessage)(lControl, "3").Gap, 3)

        ' Car 3's in-lap (110) and out-lap (100) do not count: its best stays the first lap.
        Assert.Equal({95.0, 94.5, 103.0}, {Car("1").BestLap, Car("2").BestLap, Car("3").BestLap})
        ' Car 1's 95 on lap 2 beats 100 and 96, and car 2's 94.5 on lap 2 beats 101 and 96. Car 3
        ' keeps lap 1 because its other laps are excluded.
        Assert.Equal({2, 2, 1}, {Car("1").BestLapIn, Car("2").BestLapIn, Car("3").BestLapIn})
        ' Beta is car 2's driver. The lap counts as the overall best because 94.5 is lower than
        ' every other car's best.
        Assert.Contains(lControl.Received.OfType(Of BestLapUIUpdateMessage), Function(x) x.BestDriver = "Beta" AndAlso x.BestLapIn = 2 AndAlso x.BestType = eBestType.OverallBestTime)

        ' The pit stop closes car 3's first stint at the pit-in and opens the second at lap 3.
        Assert.Equal(1, Car("3").NumberOfPitStops)
        ' The stop time is the 25.0 carried by the PitOutMessage.
        Assert.Equal(25.0, LastOf(Of PitstopUIUpdateMessage)(lControl, "3").StopTime, 3)
        ' Stints are numbered from 0, so car 3's first stint is 0 and the one after the stop is 1.
        Dim lFirstStint = LastOf(Of StintUIUpdateMessage)(lControl, "3", Function(x) x.StintNumber = 0)
        Dim lSecondStint = LastOf(Of StintUIUpdateMessage)(lControl, "3", Function(x) x.StintNumber = 1)
        Assert.Equal(103.0, lFirstStint.BestLapTime, 3)
        ' The second stint starts on lap 3, the first lap after the pit-out, and at the pit-out
        ' time 215.
        Assert.Equal(3, lSecondStint.StartingLap)
        Assert.Equal(215.0, lSecondStint.StartTime, 3)
        Assert.Equal(0, LastOf(Of StintUIUpdateMessage)(lControl, "1").StintNumber)
        ' Car 1 never pitted: its only stint is 0 and it holds all 3 laps.
        Assert.Equal(3, LastOf(Of StintUIUpdateMessage)(lControl, "1").TotalNumberOfLaps)

        ' The last heartbeat fed was yellow, and no later message changed the status.
        Assert.Equal(eTrackStatus.Yellow, myDataDistribution.SessionInfo.GetTrackStatus())
    End Sub

    <Fact>
    Public Sub ALapDeletedEarlierDoesNotComeBackWhenTheBestLapIsDeleted()
        Feed(RaceStart())
        Feed(New List(Of BaseTimingMessage) From {
            New BasicTimeCrossingMessage("1", 95.0, 2, 195.0, False, True),
            New BasicTimeCrossingMessage("1", 96.0, 3, 291.0, False, True),
            New BasicTimeCrossingMessage("1", 97.0, 4, 388.0, False, True),
            New DeletedLapMessage("1", 3, DateTime.Now, 291.0),
            New DeletedLapMessage("1", 2, DateTime.Now, 195.0)})
        ' Laps are 1: 100, 2: 95, 3: 96, 4: 97. Deleting lap 3 and then lap 2 leaves 100 and 97.
        ' Waiting for BestLapIn to leave 2 makes sure both deletions have been handled; the
        ' deleted 96 must not come back as best.
        WaitFor(Function() Car("1") IsNot Nothing AndAlso Car("1").NumberOfLapsCompleted = 4 AndAlso Car("1").BestLapIn <> 2)

        Assert.Equal(4, Car("1").BestLapIn)
        Assert.Equal(97.0, Car("1").BestLap)
        ' After the deletions the second best is lap 1's 100, not the deleted 96.
        Assert.Equal(100.0, Car("1").SecondBestLap)
    End Sub

    <Fact>
    Public Sub ABestLapDeletedFromAnEarlierStintGivesWayToTheCurrentStintsBest()
        Feed(RaceStart())
        ' Laps are 1: 100, 2: 94, 3: 96, 4: 100 (in-lap), 5: 110 (out-lap), 6: 95.5. Deleting lap
        ' 2 leaves 95.5 as the lowest, ahead of 96 from the first stint.
        Feed(New List(Of BaseTimingMessage) From {
            New BasicTimeCrossingMessage("1", 94.0, 2, 194.0, False, True),
            New BasicTimeCrossingMessage("1", 96.0, 3, 290.0, False, True),
            New PitInMessage("1", 380.0),
            New BasicTimeCrossingMessage("1", 100.0, 4, 390.0, True, True),
            New PitOutMessage("1", 392.0, 2.0, -1),
            New BasicTimeCrossingMessage("1", 110.0, 5, 500.0, False, True),
            New BasicTimeCrossingMessage("1", 95.5, 6, 595.5, False, True),
            New DeletedLapMessage("1", 2, DateTime.Now, 194.0)})
        WaitFor(Function() Car("1") IsNot Nothing AndAlso Car("1").NumberOfLapsCompleted = 6 AndAlso Car("1").BestLapIn <> 2)

        Assert.Equal(6, Car("1").BestLapIn)
        Assert.Equal(95.5, Car("1").BestLap)
    End Sub

    <Fact>
    Public Sub ARegisteredControlReceivesItsInitializationAndThenTheUpdates()
        ' Feeding first and waiting for lap 1 means the controls below register mid-race, with
        ' cars and laps already present.
        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))

        ' Registered mid-race: the control is first brought up to the present state.
        Dim lControl As New UIControlRecorder
        ' This second recorder is deregistered later, to show that messages stop once a control is
        ' taken off.
        Dim lGone As New UIControlRecorder
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        myDataDistribution.RegisterIUIUpdateControl(lGone)
        ' The initialization has arrived once there is a CarUIUpdateMessage for each of the three
        ' cars.
        WaitFor(Function() lControl.Received.OfType(Of CarUIUpdateMessage).Select(Function(x) x.ItemID).Distinct().Count() = 3)
        Assert.Contains(lControl.Received.OfType(Of LapUIUpdateMessage), Function(x) x.ItemID = "1" AndAlso x.LapNumber = 1)

        myDataDistribution.DeregisterIUIUpdateControl(lGone)
        ' Counted right after deregistering. Any message delivered afterwards would raise the
        ' count checked at the end.
        Dim lGoneCount As Integer = lGone.Received.Count
        Feed(RaceRest())
        ' Car 3's lap 3 is the last crossing of RaceRest, so all of its updates have been sent
        ' once this arrives.
        WaitFor(Function() LastOf(Of LapUIUpdateMessage)(lControl, "3", Function(x) x.LapNumber = 3) IsNot Nothing)

        Assert.Contains(lControl.Received.OfType(Of LapUIUpdateMessage), Function(x) x.ItemID = "2" AndAlso x.LapNumber = 2 AndAlso x.Laptime = 94.5)
        Assert.Contains(lControl.Received.OfType(Of TrackStatusChangedUIUpdateMessage), Function(x) x.TrackStatus = eTrackStatus.Yellow)
        ' A deregistered control gets nothing more.
        Assert.Equal(lGoneCount, lGone.Received.Count)
    End Sub

    <Fact>
    Public Sub AFirstLapIsABestLapOnlyWhenTheFeedAllowsIt()
        ' Car 1's crossings have the last argument False and car 2's True. Car 1's best is
        ' therefore 95 from lap 2, not its faster 90 on lap 1, while car 2's 91 on lap 1 beats its
        ' 96.
        Feed(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("R1", "Race 1", eSessionType.eRace, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New CompetitorMessage("2", "2", 0, 0, "GT3", "Team B", "Audi"),
            New DriverMessage("Anna", "Alpha", "1", True),
            New DriverMessage("Ben", "Beta", "2", True),
            New BasicTimeCrossingMessage("1", 90.0, 1, 90.0, False, False),
            New BasicTimeCrossingMessage("2", 91.0, 1, 91.0, False, True),
            New BasicTimeCrossingMessage("1", 95.0, 2, 185.0, False, False),
            New BasicTimeCrossingMessage("2", 96.0, 2, 187.0, False, True)})
        WaitFor(Function() myDataDistribution.ListOfCars.Count = 2 AndAlso myDataDistribution.ListOfCars.ToArray().All(Function(x) x.NumberOfLapsCompleted = 2))

        Assert.Equal(95.0, Car("1").BestLap)
        Assert.Equal(91.0, Car("2").BestLap)
    End Sub

    <Fact>
    Public Sub ABestLapResultThatMovesACarUpdatesItsOwnClassPosition()
        ' Practice results, then car 3 improves to 99 on lap 3. By best time the order becomes car
        ' 3 (99), car 1 (100), car 2 (101).
        Feed(New List(Of BaseTimingMessage) From {
            New SessionInfoMessage("P1", "Practice 1", eSessionType.Practice, New RMonitorProtocol(), DateTime.Now),
            New ClassInformationMessage("GT3", "GT3"),
            New ClassInformationMessage("LMP2", "LMP2"),
            New CompetitorMessage("1", "1", 0, 0, "GT3", "Team A", "Porsche"),
            New CompetitorMessage("2", "2", 0, 0, "LMP2", "Team B", "Oreca"),
            New CompetitorMessage("3", "3", 0, 0, "GT3", "Team C", "BMW"),
            New SessionResultsUpdateMessage(False, "1", 2, 100.0, 200.0),
            New SessionResultsUpdateMessage(False, "2", 2, 101.0, 201.0),
            New SessionResultsUpdateMessage(False, "3", 2, 102.0, 202.0),
            New SessionResultsUpdateMessage(False, "3", 3, 99.0, 301.0),
            New DriverMessage("Carl", "Gamma", "3", True)})
        ' The driver comes after the results, so once it is in, the results are handled.
        WaitFor(Function() Car("3") IsNot Nothing AndAlso Car("3").GetCurrentDriverLastName() = "Gamma")

        ' Car 3 moves from last to first, past the LMP2 car: its own class is re-sorted.
        Assert.Equal({2, 3, 1}, {Car("1").Position, Car("2").Position, Car("3").Position})
        ' In GT3, car 3 now leads car 1. Car 2, the only LMP2 car, stays first in its class.
        Assert.Equal({2, 1, 1}, {Car("1").PositionInClass, Car("2").PositionInClass, Car("3").PositionInClass})
    End Sub

    <Fact>
    Public Sub TheRaceIsRecordedIntoASessionDatabaseMadeFromTheTemplate()
        ' A new project copies the shipped template into its database folder.
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        ' Each test copies the template into its own temporary folder, so the database starts
        ' empty of sessions.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        Dim lConnectionString As String = SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", lConnectionString, True)
        Assert.Equal(lConnectionString, myDataDistribution.CurrentDatabaseConnectionString)

        Feed(RaceStart())
        Feed(RaceRest())
        WaitFor(Function() AllCarsCompleted(3))
        ' The session ID is the one the feed's SessionInfoMessage created, read only after the
        ' laps arrived.
        Dim lSessionID As String = myDataDistribution.SessionInfo.CurrentSessionID.ToString()

        Dim lLaps As New List(Of Tuple(Of String, Long, Double))
        ' The lambda reassigns lLaps on every poll, so the asserts below use the last read made.
        WaitFor(Function()
                    lLaps = ReadLaps(lConnectionString, lSessionID)
                    ' The wait accepts 12 or more rows. The exact assert after it then fails if
                    ' more were stored.
                    Return lLaps.Count >= 12
                End Function)
        ' Three laps a car, and the lap each car is on stands with the time -1 until it ends.
        Assert.Equal(12, lLaps.Count)
        ' ReadLaps orders rows by car, then lap. Car 1's laps 1 to 3 come first, then lap 4, the
        ' running lap, with -1.
        Assert.Equal({100.0, 95.0, 96.0, -1.0}, lLaps.Where(Function(x) x.Item1 = "1").Select(Function(x) x.Item3))
        Assert.Equal({103.0, 110.0, 100.0, -1.0}, lLaps.Where(Function(x) x.Item1 = "3").Select(Function(x) x.Item3))
        ' Car 3 has laps 1 to 4 like the others. Its in-lap and out-lap are stored even though
        ' they do not count as best laps.
        Assert.Equal({1L, 2L, 3L, 4L}, lLaps.Where(Function(x) x.Item1 = "3").Select(Function(x) x.Item2))
    End Sub

    <Fact>
    Public Sub AProjectOnAnotherEngineRecordsIntoTheSQLiteFileInItsDatabaseFolder()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), Path.Combine(myDirectory, "HHDatabase.ixberen2"))

        ' The connection string names a file with a different extension in the same folder. The
        ' asserts below check that the store actually used is the copied .ixberen2 file.
        myDataDistribution.ConnectToExistingDatabase("HHDatabase", "DataSource='" & myDirectory & "\HHDatabase.ixberen';Max Database Size=4091", myDirectory, True)

        Assert.Contains("HHDatabase.ixberen2", myDataDistribution.CurrentDatabaseConnectionString)
        ' The copied template was opened as a new store and taken on to the current version.
        Using lConnection As New SqliteConnection(myDataDistribution.CurrentDatabaseConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand("SELECT DatabaseVersion FROM DatabaseInfo", lConnection)
                ' The version is compared as text because CStr turns the scalar into a string.
                Assert.Equal("38", CStr(lCommand.ExecuteScalar()))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shared setup for the later tests: a fresh copy of the template, connected as the session
    ''' database. The connection string is returned for direct SQL checks.
    ''' </summary>
    Private Function ConnectNewSessionDatabase() As String
        Dim lFile As String = Path.Combine(myDirectory, "HHDatabase.ixberen2")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "HHDatabase_v24.ixberen2"), lFile)
        Dim lConnectionString As String = SQLiteDatabaseInterface.GetDatabaseConnectionStringFromFilePath(lFile)
        myDataDistribution.ConnectToExistingDatabase_SQLite("HHDatabase", lConnectionString, True)
        Return lConnectionString
    End Function

    Private Shared Function Scalar(aConnectionString As String, aSql As String, aSessionID As String) As Object
        Using lConnection As New SqliteConnection(aConnectionString)
            lConnection.Open()
            Using lCommand As New SqliteCommand(aSql, lConnection)
                lCommand.Parameters.AddWithValue("@SessionID", aSessionID)
                ' ExecuteScalar returns the first column of the first row. COUNT(*) comes back as
                ' a 64-bit integer, hence the CLng at the callers.
                Return lCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub TheTimingFlagCommandsChangeTheTrackStatusAndRecordAYellowSegment()
        Dim lConnectionString As String = ConnectNewSessionDatabase()
        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))
        Dim lSessionID As String = myDataDistribution.SessionInfo.CurrentSessionID.ToString()

        ' Each forced flag is awaited before the next command, so the three status changes happen
        ' in order.
        myDataDistribution.ForceFullCourseYellowFlag()
        WaitFor(Function() myDataDistribution.SessionInfo.GetTrackStatus() = eTrackStatus.FullCourseYellow)
        ' The yellow segment is polled separately because the database write lands later than the
        ' status change in SessionInfo.
        WaitFor(Function() CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM YellowFlagSegmentsTable WHERE SessionID = @SessionID AND TrackStatus = " & CInt(eTrackStatus.FullCourseYellow), lSessionID)) > 0)
        myDataDistribution.ForceCheckeredFlag()
        WaitFor(Function() myDataDistribution.SessionInfo.GetTrackStatus() = eTrackStatus.Chequered)
        myDataDistribution.ForceGreenFlag()
        WaitFor(Function() myDataDistribution.SessionInfo.GetTrackStatus() = eTrackStatus.Green)
    End Sub

    <Fact>
    Public Sub AStoredLapCarriesTheSessionsTrackStatus()
        Dim lConnectionString As String = ConnectNewSessionDatabase()
        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))
        Dim lSessionID As String = myDataDistribution.SessionInfo.CurrentSessionID.ToString()

        ' The crossings carry no status of their own: the session was green.
        WaitFor(Function() CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM LapTable WHERE SessionID = @SessionID AND LapNumber = 1", lSessionID)) = 3)
        Assert.Equal(3L, CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM LapTable WHERE SessionID = @SessionID AND LapNumber = 1 AND TrackStatus = " & CInt(eTrackStatus.Green), lSessionID)))
    End Sub

    <Fact>
    Public Sub AnAlKamelPremiumLapUnderAGreenSessionIsStoredGreen()
        Dim lConnectionString As String = ConnectNewSessionDatabase()
        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))
        Dim lSessionID As String = myDataDistribution.SessionInfo.CurrentSessionID.ToString()

        ' Car 1's second lap as the Al Kamel V2 feed sends its finish-line crossing.
        Feed(New AlKamelPremiumProtocol().ProcessSocketStream("JSON:::{""timing"":{""liveEvents"":{""fl"":{""dayTime"":36195000,""elapsedTime"":195000,""lapTime"":95000,""lapNumber"":2,""participant"":""1""}}}}" & vbCrLf, "test").ToList())
        ' Laptime > 0 skips the -1 row stored for a lap still running, so the wait ends only once
        ' lap 2 itself is recorded.
        WaitFor(Function() CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM LapTable WHERE SessionID = @SessionID AND CarID = '1' AND LapNumber = 2 AND Laptime > 0", lSessionID)) = 1)
        Assert.Equal(CLng(eTrackStatus.Green), CLng(Scalar(lConnectionString, "SELECT TrackStatus FROM LapTable WHERE SessionID = @SessionID AND CarID = '1' AND LapNumber = 2", lSessionID)))
    End Sub

    <Fact>
    Public Sub ATracksPitThresholdMakesAStopFromALongGreenLap()
        Dim lControl As New UIControlRecorder
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        ' As the track item hands its rows on: a Clone of each.
        myDataDistribution.HandlePitThresholdLapTimeListChanged(New List(Of ManualPitStopDetectionThresholdItem) From {New PitThresholdItemDescription("GT3", 120, 200).Clone()})
        Feed(RaceStart())
        Feed(New List(Of BaseTimingMessage) From {New BasicTimeCrossingMessage("1", 150.2, 2, 250.2, False, True)})
        WaitFor(Function() LastOf(Of PitstopUIUpdateMessage)(lControl, "1", Function(x) x.StopTime > 0) IsNot Nothing)

        Assert.Equal(1, Car("1").NumberOfPitStops)
        ' The stop time is the lap's excess over the green threshold: 150.2 − 120 = 30.2.
        Assert.Equal(30.2, LastOf(Of PitstopUIUpdateMessage)(lControl, "1").StopTime, 3)
    End Sub

    <Fact>
    Public Sub AnUnsetPitThresholdIsSavedAndLoadedBack()
        Dim lDocument As New Xml.XmlDocument
        Dim lRoot As Xml.XmlElement = lDocument.CreateElement("Track")
        lDocument.AppendChild(lRoot)
        ' Double.MaxValue stands for an unset yellow threshold. The round trip must bring back
        ' exactly that value.
        Dim lSaved As New PitThresholdItemDescription("GT3", 120.5, Double.MaxValue)
        lSaved.SaveToXML(lRoot)

        Dim lLoaded As New PitThresholdItemDescription
        ' SaveToXML added the item as the root's first child, which is read back here.
        lLoaded.LoadFromXML(CType(lRoot.FirstChild, Xml.XmlElement))

        Assert.Equal(120.5, lLoaded.GreenThresholdTime)
        Assert.Equal(Double.MaxValue, lLoaded.YellowThresholdTime)
    End Sub

    <Fact>
    Public Sub AValueEnteredOnACopyOfTheProjectionSettingsLeavesTheOriginal()
        ' Only the copy is edited. The original must still report Integer.MaxValue and
        ' Double.MaxValue, its values for an entry never set.
        Dim lCopy As RaceProjectionSettingsContainer = myDataDistribution.RaceProjSettingsContainer.Clone()
        lCopy.UserEnteredStintLengths.AddCarValue("1", 30)
        lCopy.LapTimeDegradation.AddCategoryValue("GT3", 0.1)

        Assert.Equal(Integer.MaxValue, myDataDistribution.RaceProjSettingsContainer.UserEnteredStintLengths.GetCarValue("1"))
        Assert.Equal(Double.MaxValue, myDataDistribution.RaceProjSettingsContainer.LapTimeDegradation.GetCategoryValue("GT3"))
        Assert.Equal(30, lCopy.UserEnteredStintLengths.GetCarValue("1"))
    End Sub

    <Fact>
    Public Sub ADriverTheFeedNamesNewInTheCarBecomesItsCurrentDriver()
        Feed(RaceStart())
        WaitFor(Function() Car("1") IsNot Nothing AndAlso Car("1").GetCurrentDriverLastName() = "Alpha")

        ' The driver message names a last name car 1 has not had before. The wait below ends as
        ' soon as the current driver changes.
        Feed(New List(Of BaseTimingMessage) From {New DriverUpdateMessage("1", 0, "Delta")})
        WaitFor(Function() Car("1").GetCurrentDriverLastName() <> "Alpha")

        Assert.Equal("Delta", Car("1").GetCurrentDriverLastName())
    End Sub

    <Fact>
    Public Sub TheLapsAroundAStopComeAsItsInLapAndOutLapTimes()
        Dim lControl As New UIControlRecorder
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        myDataDistribution.HandlePitThresholdLapTimeListChanged(New List(Of ManualPitStopDetectionThresholdItem) From {New PitThresholdItemDescription("GT3", 120, 200).Clone()})
        Feed(RaceStart())
        ' A 150.2 s lap (a 30.2 s stop, out at 280.4), then the out lap to the line at 350.2.
        Feed(New List(Of BaseTimingMessage) From {New BasicTimeCrossingMessage("1", 150.2, 2, 250.2, False, True), New BasicTimeCrossingMessage("1", 100.0, 3, 350.2, False, True)})
        ' Waits for both the in-lap and the out-lap message of car 1.
        WaitFor(Function() lControl.Received.OfType(Of InOutLapUIUpdateMessage)().Count(Function(x) x.ItemID = "1") >= 2)

        Assert.Equal(150.2, LastOf(Of InOutLapUIUpdateMessage)(lControl, "1", Function(x) x.InOutLapType = eInOutLapType.InLap).LapTime, 3)
        Assert.Equal(69.8, LastOf(Of InOutLapUIUpdateMessage)(lControl, "1", Function(x) x.InOutLapType = eInOutLapType.OutLap).LapTime, 3)
    End Sub

    <Fact>
    Public Sub AnExportedEntryListImportedBackGivesItsCarsClassesAndDrivers()
        ConnectNewSessionDatabase()
        ' As Main.ExportEntryList writes it: the car with the most drivers sets the driver columns.
        Dim lFile As String = Path.Combine(myDirectory, "EntryList.csv")
        ' The header repeats the driver columns up to the car with the most drivers, here two. Car
        ' 12 leaves its second driver empty and so gets one driver.
        File.WriteAllLines(lFile, {
            "Car #,Car Report Name,Class,Tyre Manufacturer,Team Name,Car Make,Car Colour,Driver 1 Name, Driver 1 Report Name,Driver 2 Name, Driver 2 Report Name",
            "7,Car 7,LMP2,Michelin,Team Red,Oreca,#FF0000,Anna Berg,A. BERG,Carl Dahl,C. DAHL",
            "12,Car 12,GT3,Pirelli,Team Blue,Porsche,#0000FF,Eva Fors,E. FORS,,"})
        ' As the start fills the registry and Import Entry List offers its importers.
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        ' Single throws unless exactly one registered importer has this interface type.
        Dim lImporter = DataImportFactory.EntryListImporterDefinitions.Values.Single(Function(x) x.InterfaceType Is GetType(HHCSVEntryListImport))

        myDataDistribution.ImportEntryList({lFile}, lImporter.ID)
        ' Waits for the driver counts too, because a car can appear before its drivers are added.
        WaitFor(Function() Car("7") IsNot Nothing AndAlso Car("12") IsNot Nothing AndAlso Car("7").ListOfDrivers.Count = 2 AndAlso Car("12").ListOfDrivers.Count = 1)

        Assert.Equal(2, myDataDistribution.ListOfCars.Count)
        Assert.Equal({"LMP2", "GT3"}, {Car("7").CurrentCategoryID, Car("12").CurrentCategoryID})
    End Sub

    <Fact>
    Public Sub TheLapsOfAFeedConnectedAfterAnEntryListImportAreRecorded()
        Dim lConnectionString As String = ConnectNewSessionDatabase()
        Dim lFile As String = Path.Combine(myDirectory, "EntryList.csv")
        File.WriteAllLines(lFile, {"Car #,Car Report Name,Class,Tyre Manufacturer,Team Name,Car Make,Car Colour,Driver 1 Name, Driver 1 Report Name", "1,Car 1,GT3,Michelin,Team A,Porsche,#FF0000,Anna Alpha,A. ALPHA"})
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim lImporter = DataImportFactory.EntryListImporterDefinitions.Values.Single(Function(x) x.InterfaceType Is GetType(HHCSVEntryListImport))
        Dim lFinished As BackgroundWorkerFinishedEventArgs = Nothing
        ' The handler keeps the event arguments of the finished background process. WaitFor polls
        ' them from this thread.
        AddHandler myDataDistribution.BackgroundProcessFinished, Sub(sender, e) lFinished = e
        myDataDistribution.ImportEntryList({lFile}, lImporter.ID)
        ' The import must finish before the feed starts, so the feed's new session comes after the
        ' entry list.
        WaitFor(Function() lFinished IsNot Nothing)

        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))

        ' Car 1, kept from the entry list through the feed's new session, times its lap too.
        WaitFor(Function() CLng(Scalar(lConnectionString, "SELECT COUNT(*) FROM LapTable WHERE SessionID = @SessionID AND LapNumber = 1 AND Laptime > 0", myDataDistribution.SessionInfo.CurrentSessionID.ToString())) = 3)
    End Sub

    <Fact>
    Public Sub AnEntryListFileThatCannotBeReadEndsWithAFailure()
        ConnectNewSessionDatabase()
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim lImporter = DataImportFactory.EntryListImporterDefinitions.Values.Single(Function(x) x.InterfaceType Is GetType(HHCSVEntryListImport))
        Dim lFinished As BackgroundWorkerFinishedEventArgs = Nothing
        AddHandler myDataDistribution.BackgroundProcessFinished, Sub(sender, e) lFinished = e

        ' The file picked is no longer there when the import reads it.
        myDataDistribution.ImportEntryList({Path.Combine(myDirectory, "EntryList.csv")}, lImporter.ID)
        WaitFor(Function() lFinished IsNot Nothing)

        Assert.False(lFinished.IsSuccessful)
    End Sub

    <Fact>
    Public Sub ActivatingASessionTheDatabaseDoesNotHoldEndsWithAFailure()
        Dim lConnectionString As String = ConnectNewSessionDatabase()
        Dim lFinished As BackgroundWorkerFinishedEventArgs = Nothing
        AddHandler myDataDistribution.BackgroundProcessFinished, Sub(sender, e) lFinished = e

        ' A new random GUID, so the freshly copied database cannot hold this session.
        myDataDistribution.ActivateSession(Guid.NewGuid(), "R1", "Race 1", lConnectionString, "")
        WaitFor(Function() lFinished IsNot Nothing)

        Assert.False(lFinished.IsSuccessful)
    End Sub

    <Fact>
    Public Sub AReplayBulkThatThrowsEndsWithAFailureAndTheScreensGetTheNextLaps()
        ConnectNewSessionDatabase()
        Feed(RaceStart())
        WaitFor(Function() AllCarsCompleted(1))
        Dim lControl As New UIControlRecorder
        myDataDistribution.RegisterIUIUpdateControl(lControl)
        Dim lFinished As BackgroundWorkerFinishedEventArgs = Nothing
        AddHandler myDataDistribution.BackgroundProcessFinished, Sub(sender, e) lFinished = e

        ' A bulk without its list of messages throws in the replay worker.
        Feed(New List(Of BaseTimingMessage) From {New BulkTimingMessage(False, Nothing)})
        WaitFor(Function() lFinished IsNot Nothing)
        Assert.False(lFinished.IsSuccessful)

        Feed(RaceRest())
        ' After the failed bulk, later laps still reach the registered screen, so the feed keeps
        ' being processed.
        WaitFor(Function() LastOf(Of LapUIUpdateMessage)(lControl, "3", Function(x) x.LapNumber = 3) IsNot Nothing)
    End Sub

    <Fact>
    Public Sub AWigeFileWithoutAStartTimeEndsWithTheImportersMessage()
        ConnectNewSessionDatabase()
        Dim lFile As String = Path.Combine(myDirectory, "Sectors.xml")
        File.WriteAllText(lFile, "<SectorAnalysis><Event><Name>Test</Name><Heat><Name>Race</Name></Heat></Event></SectorAnalysis>")
        DataImportFactory.LoadDataImporterDefinitions(GetType(DataImportFactory).Assembly.GetTypes())
        Dim lFinished As BackgroundWorkerFinishedEventArgs = Nothing
        AddHandler myDataDistribution.BackgroundProcessFinished, Sub(sender, e) lFinished = e

        ' The importer is chosen by its ID. The file has an event and a heat but no start time.
        myDataDistribution.ImportData_MultipleFiles(New List(Of List(Of String)) From {New List(Of String) From {lFile}}, New Guid("96E97004-C8B4-42FC-B841-FF105C90B087"), eSessionType.Race, False)
        WaitFor(Function() lFinished IsNot Nothing)

        Assert.False(lFinished.IsSuccessful)
        ' The importer's own message is passed on in the finished event's text for the user.
        Assert.Contains("No session start time was provided in the file.", lFinished.MessageToShowToUser)
    End Sub

    Private Shared Function TowLap(aCarID As String, aLapNumber As Integer, anElapsedTime As Double) As LapUIUpdateMessage
        ' Builds a green lap of 95 s for the given car, lap number and elapsed time, as the tow
        ' analysis receives lap updates.
        Return New LapUIUpdateMessage(aCarID, Guid.Empty, Guid.NewGuid(), Guid.Empty, aLapNumber, 95.0, "Alpha", eTrackStatus.Green, anElapsedTime, False, False, 0, aLapNumber, True, 0, False, 36000 + anElapsedTime, 1, 1)
    End Function

    ''' <summary>
    ''' The lap gaps the tow analysis hands a screen that opens now, one entry per gap it holds.
    ''' </summary>
    Private Shared Function TowLapGaps(aTow As TowAnalysisUIUpdateControl) As Integer()
        ' Reads back what a newly opened screen would get. A lap held twice shows as a repeated
        ' number in the sorted array.
        Return aTow.GetInitializationMessages(Guid.Empty).OfType(Of TowLapGapUIUpdateMessage).Select(Function(x) x.LapNumber).OrderBy(Function(x) x).ToArray()
    End Function

    <Fact>
    Public Sub TheTowAnalysisHoldsEachLapOnceAfterAReplayAndARefresh()
        ' As Main registers it: the snapshot comes as one bulk, a Reset first, then the laps so far.
        Dim lTow As New TowAnalysisUIUpdateControl
        ' A bulk for this control that starts with a Reset, followed by lap 1.
        lTow.ReceiveUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(lTow.ControlID, New List(Of IUIUpdateMessage) From {New ResetUIUpdateMessage(), TowLap("1", 1, 100.0)}, eBulkMessageSource.System))
        ' An advanced replay hands on its updates as one bulk without a Reset.
        lTow.ReceiveUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(Guid.Empty, Guid.Empty, New List(Of IUIUpdateMessage) From {TowLap("1", 2, 195.0)}, eBulkMessageSource.FromMessageManager))
        ' The replay's lap 2 is added to the snapshot's lap 1, without clearing it.
        Assert.Equal({1, 2}, TowLapGaps(lTow))

        ' Refreshing the screens sends the snapshot again: the old laps must not stay beside it.
        lTow.ReceiveUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(lTow.ControlID, New List(Of IUIUpdateMessage) From {New ResetUIUpdateMessage(), TowLap("1", 1, 100.0), TowLap("1", 2, 195.0)}, eBulkMessageSource.System))
        ' The Reset in the second snapshot clears the held laps, so laps 1 and 2 appear once each,
        ' not twice.
        Assert.Equal({1, 2}, TowLapGaps(lTow))
    End Sub

    Private Shared Function ReadLaps(aConnectionString As String, aSessionID As String) As List(Of Tuple(Of String, Long, Double))
        Dim lResult As New List(Of Tuple(Of String, Long, Double))
        Using lConnection As New SqliteConnection(aConnectionString)
            lConnection.Open()
            ' The order by car and lap is what the sequence asserts in the recording test depend
            ' on.
            Using lCommand As New SqliteCommand("SELECT CarID, LapNumber, Laptime FROM LapTable WHERE SessionID = @SessionID ORDER BY CarID, LapNumber", lConnection)
                lCommand.Parameters.AddWithValue("@SessionID", aSessionID)
                Using lReader = lCommand.ExecuteReader()
                    While lReader.Read()
                        ' Values are read with GetValue and converted, because the SQLite column
                        ' values come back as their stored types: text, integer or real.
                        lResult.Add(Tuple.Create(CStr(lReader.GetValue(0)), CLng(lReader.GetValue(1)), CDbl(lReader.GetValue(2))))
                    End While
                End Using
            End Using
        End Using
        Return lResult
    End Function
End Class
