Imports BrivoVik.Core.Communication
Imports BrivoVik.Core.Communication.Implementation
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.DataContainers.Race
Imports BrivoVik.Core.Definitions.Database
Imports BrivoVik.Core.Definitions.UIUpdate
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Microsoft.EntityFrameworkCore
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class DataDistribution
    Implements Definitions.UIUpdate.Interfaces.IUIUpdateControl

#Region "Properties"


#End Region

#Region "Creating and Cleaning Up Database Interface And Thread"


    Public Sub ConnectToExistingDatabase_SQLite(ByVal aDatabaseName As String, ByVal aConnectionString As String, ByVal anIsNewDatabase As Boolean)
        If myDatabaseInterface IsNot Nothing Then
            ' The old interface is exited and cleared before a new one replaces it.
            DisconnectDatabase() 'this handles checking for and disconnecting an old database if one is connected.  
        End If

        myDatabaseInterface = New SQLiteDatabaseInterface(myDatabaseSharedMem, aConnectionString, anIsNewDatabase)

        myDatabaseInterfaceStatusString = "Database " & aDatabaseName & " is recording"
        UpdateSoftwareState()
    End Sub

    ''' <summary>
    ''' Connects a project whose engine is not "sqlite". IxbeRenConnection opens only .ixberen2
    ''' (SQLite) files, so such a project records into the SQLite file named after the database in
    ''' its database folder, the file CreateNewDatabase makes for every new project.
    ''' </summary>
    Public Sub ConnectToExistingDatabase(ByVal aDatabaseName As String, ByVal aConnectionString As String, ByVal aDatabasePath As String, ByVal anIsNewDatabase As Boolean)
        Dim lConnectionString As String = aConnectionString
        If Not aConnectionString.Contains(".ixberen2") Then
            lConnectionString = "Data Source='" & IO.Path.Combine(aDatabasePath, aDatabaseName & ".ixberen2").Replace("'", "''") & "';"
        End If
        ConnectToExistingDatabase_SQLite(aDatabaseName, lConnectionString, anIsNewDatabase)
    End Sub

    ''' <summary>
    ''' This will disconnect from the currently connected database and do all the required cleanup.
    ''' </summary>
    Public Sub DisconnectDatabase()
        If myDatabaseInterface IsNot Nothing Then
            myDatabaseInterface.ExitDatabase()
            myDatabaseInterface = Nothing 'this WILL dispose of all resources that might be held by the database interface class - database connections, etc. 
        End If

        If myDatabaseThread IsNot Nothing Then
            If myDatabaseThread.IsAlive Then
                Dim tempThread As Thread = myDatabaseThread
                ' The thread is copied to a local so the task still joins it after the field is
                ' set to Nothing below. The join waits at most one second on a pool thread, so
                ' this method returns without waiting for the database thread to end.
                Task.Run(Sub() tempThread.Join(1000))

            End If
            myDatabaseThread = Nothing
        End If

        myDatabaseInterfaceStatusString = "Not connected to a database"
        UpdateSoftwareState()
    End Sub

    Public ReadOnly Property CurrentDatabaseConnectionString() As String
        Get
            If myDatabaseInterface IsNot Nothing Then
                Return myDatabaseInterface.ConnectionString
            Else
                Return ""
            End If
        End Get
    End Property

    Public Function IsDatabaseTheCurrentDatabase(ByVal aConnectionString As String) As Boolean
        ' With no database connected the property returns "", so this is False for every argument,
        ' including "".
        Return aConnectionString = CurrentDatabaseConnectionString And CurrentDatabaseConnectionString <> ""
    End Function

#End Region

#Region "compact and recover"

    Public Sub RecoverDatabase(ByVal aDatabaseConnectionString As String, ByVal aReplayType As Globals.ReplayType, ByVal aProtocolID As Guid, ByVal aSessionID As Guid, ByVal aSessionNameFromNetwork As String, ByVal anIPAddress As String, ByVal aPort As Integer, ByVal aFinishedDelegate As RunWorkerCompletedEventHandler, ByVal anOptions As CommunicationInterfaceOptions, ByVal aDatabaseEngine As String, ByVal aSessionIdFromNetwork As String)
        ' Live processing is stopped first so the clear below and the worker's reseeding do not
        ' overlap with it.
        myDatabaseInterface.StopTimer()
        StopScoreboardMessageProcessingThread()
        StopUIUpdateTimer()

        'first clear everything out of the database shared mem to prevent it from accidentally getting recorded if any stale messages were still in there when we start up
        myDatabaseInterface.ClearDBSharedMem()

        Dim tempWorker As New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
        AddHandler tempWorker.DoWork, AddressOf RunRecoverBGWorker
        AddHandler tempWorker.ProgressChanged, AddressOf UpdateDatabaseRecoverProgress

        ' The caller's delegate is the only completion handler, so UI updates and scoreboard
        ' processing stopped above restart only if it restarts them, as
        ' DatabaseRecoverBackgroundWorkerFinished does.
        AddHandler tempWorker.RunWorkerCompleted, aFinishedDelegate


        ' The array order is the contract with RunRecoverBGWorker, which reads indexes 0 to 7 by
        ' position.
        tempWorker.RunWorkerAsync(New Object() {aSessionID, aSessionNameFromNetwork, aDatabaseConnectionString, aReplayType, aProtocolID, anOptions, aDatabaseEngine, aSessionIdFromNetwork})
    End Sub

    Private Sub RunRecoverBGWorker(sender As Object, e As DoWorkEventArgs)
        Dim tempSessionGuid As Guid = e.Argument(0)
        Dim tempSessionName As String = e.Argument(1)
        Dim tempDatabaseConnectionString As String = e.Argument(2)
        Dim tempReplayType As Globals.ReplayType = e.Argument(3)
        Dim tempProtocolID As Guid = e.Argument(4)
        Dim tempOptions As CommunicationInterfaceOptions = e.Argument(5)
        Dim tempDatabaseEngine As String = e.Argument(6)
        Dim tempSessionIdFromNetwork As String = e.Argument(7)

        CarryOutReset()
        ' Recovery mode is set after the reset and stays on until
        ' DatabaseRecoverBackgroundWorkerFinished clears it.
        myRecoveryMode = True

        SessionInfo.InitializeSession(tempSessionGuid, tempSessionName, tempSessionIdFromNetwork)
        ' The scoreboard takes the session ID only after InitializeSession has set it.
        myDataScoreboard.UpdateSessionID(SessionInfo.CurrentSessionID)
        myCommId = tempProtocolID
        myCommOptions = tempOptions

        ' Nothing compared with an enum means its zero value, so the zero ReplayType selects plain
        ' database replay.
        If tempReplayType = Nothing Then
            myCommProtocol = CommunicationInterfaceFactory.GetDatabaseReplayInterface(myCommunicationSharedMem, tempDatabaseConnectionString, tempProtocolID, tempSessionGuid, tempOptions, tempDatabaseEngine)
        ElseIf tempReplayType = Globals.ReplayType.DatabaseTextfile Then
            myCommProtocol = CommunicationInterfaceFactory.GetDatabaseTextFileReplayInterface(myCommunicationSharedMem, tempDatabaseConnectionString, tempProtocolID, tempOptions)
        End If

        ' The interface must implement IReplayInterface or DirectCast throws. Seeking to
        ' Double.MaxValue asks for the whole recording up to its end.
        DirectCast(myCommProtocol, Definitions.Communication.IReplayInterface).SeekToSessionTime(Double.MaxValue)

        'prevent sorting from happening after each update message - (just to improve performance)
        Dim tempSortAtSectors As Boolean = myDataScoreboard.SortScoreboardAtSectors
        myDataScoreboard.SortScoreboardAtSectors = False

        'since everything else is shutdown we can go back to this thread to seed the inboxes in this database with everything from the recovery database.
        BLOCK_UI_UPDATE_MESSAGES = True
        EmptySharedMem(sender, e, myDatabaseInformation)
        BLOCK_UI_UPDATE_MESSAGES = False

        ' The caller's sort setting is restored only after the whole shared memory has been
        ' drained.
        myDataScoreboard.SortScoreboardAtSectors = tempSortAtSectors

        ''need to wait for all insert statements to make it into the database and the database inboxes to be flushed since the UI Update Message parser loads data from the database thread
        myDatabaseSharedMem.ClearSQLStatementSubmissionMessageQueue()

        myDataScoreboard.HandleRecoverFinished()

        myDatabaseInterface.StartTimer()
    End Sub

    'Reporting progress for recover threads
    Public Event UpdateProgressOfBackgroundProcess(aProgressPercentage As Integer)

    ''' <summary>
    ''' BackgroundWorker raises ProgressChanged on the thread that called RunWorkerAsync when that
    ''' thread has a synchronization context. Recover, replay and activate all report through this
    ''' one event.
    ''' </summary>
    Private Sub UpdateDatabaseRecoverProgress(sender As Object, e As ProgressChangedEventArgs)
        RaiseEvent UpdateProgressOfBackgroundProcess(e.ProgressPercentage)
    End Sub

    Public Event BackgroundProcessFinished(sender As Object, e As BackgroundWorkerFinishedEventArgs)

    Public Sub DatabaseRecoverBackgroundWorkerFinished(sender As Object, e As RunWorkerCompletedEventArgs)
        RefreshAllUIControls()
        EndCommunication()

        RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Database recover completed.  Please reconnect without clearing the scoreboard.", True, eMessageStyleToShowToUser.ShowMessageBox))
        ' Recovery mode is cleared only after the finished event is raised, and processing
        ' restarts after that.
        myRecoveryMode = False


        StartUIUpdateTimer()
        StartScoreboardMessageProcessingTimer()

        myDatabaseInterface.StartTimer()
    End Sub

#End Region

#Region "ADvance Replay"

    Public Function GetTrackInfoTimingLineList() As List(Of String)
        Return myDataScoreboard.GetTrackInfoTimingLineList()
    End Function

#Region "Public Method to send in a timing message for action - has ability to defer instead of trying to run when message duplication is happening which would result in a database-scoreboard mismatch"

    Public Sub SetBackToAutoRaceMode()
        IsRaceModeSelected = SessionInfo.AutoIsRaceMode
    End Sub

    Public Function ScoreboardHasData() As Boolean
        Return myDataScoreboard.ScoreboardHasData()
    End Function

    Public Function IsSessionActive() As Boolean
        'return true if there is a session active
        Return SessionInfo.IsSessionActive()
    End Function

    Private Sub HandleBulkTimingMessage(ByVal aMessage As BulkTimingMessage)
        ' A recover handles its messages on its own worker, while recovery mode keeps them out of the database.
        If myRecoveryMode Then
            RunReplayBGWorker(Nothing, New DoWorkEventArgs(New BulkTimingMessage() {aMessage}))
            Return
        End If
        ' Only the database timer and scoreboard processing are stopped here, and UI updates keep
        ' running. RunReplayBGWorkerFinished restarts both.
        myDatabaseInterface.StopTimer()
        StopScoreboardMessageProcessingThread()

        Dim tempWorker As New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
        AddHandler tempWorker.DoWork, AddressOf RunReplayBGWorker
        AddHandler tempWorker.ProgressChanged, AddressOf UpdateDatabaseRecoverProgress
        AddHandler tempWorker.RunWorkerCompleted, AddressOf RunReplayBGWorkerFinished

        ' The message is wrapped in a one-element array so the worker reads it back as
        ' e.Argument(0).
        tempWorker.RunWorkerAsync(New BulkTimingMessage() {aMessage})
    End Sub

    Public Sub RunReplayBGWorker(sender As Object, e As DoWorkEventArgs)
        Dim tempMessage As BulkTimingMessage = e.Argument(0)
        Dim tempWorker As BackgroundWorker
        ' Sender may be Nothing when this is called directly. In that case no progress is
        ' reported.
        If sender IsNot Nothing Then tempWorker = DirectCast(sender, BackgroundWorker)

        myUIUpdateManager.SetAdvancingReplayStatus(True)
        Try
            'first check to see if this is a reset message - if it is then clear everything out to get ready to process more messages into the scoreboard
            If tempMessage.ShouldReset Then
                'Carry out reset as passed in from bulk message, but preserve current database tables
                CarryOutReset_NoNewSession(True)
                DeleteSessionFromDatabase(SessionInfo.CurrentSessionID)
            End If

            'enumerate the list of messages and process them on at a time
            Dim tempIndex As Double = 1
            Dim tempTotalNumberOfMessages As Integer = tempMessage.AllMessages.Count
            For Each tempSingleMessage As BaseTimingMessage In tempMessage.AllMessages
                If tempWorker IsNot Nothing Then
                    ' Progress is tempIndex / total * 100 with a Double index starting at 1, so the
                    ' last message reports 100. With 4 messages the reports are 25, 50, 75 and 100,
                    ' and a value such as 33.33 is rounded to an Integer on the call. An empty list
                    ' skips the loop, so nothing is divided by zero.
                    If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress((tempIndex / tempTotalNumberOfMessages) * 100)
                End If

                SingleMessageProcessing(tempSingleMessage) 'after checking for bulk call the single message processing function directly to avoid duplicate code in this function - with the added benefit of bypassing any windows caused sleeps from the bulk entry function that avoids blocking the windows UI thread

                tempIndex = tempIndex + 1
            Next
        Finally
            ' Replay status is turned off before the accumulated replay UI messages are collected
            ' and sent as one bulk refresh, and also when the replay throws, so that later UI
            ' updates are not held back in the replay buffer.
            myUIUpdateManager.SetAdvancingReplayStatus(False)
        End Try

        'send out a UI update message with all of the updates so that the UI can do a refresh
        SendUIUpdateMessage(New BulkRefreshDataUIUpdateMessage(Guid.Empty, ControlID, myUIUpdateManager.GetAllReplayUIUpdateMessages, eBulkMessageSource.FromMessageManager))
    End Sub

    Private Sub RunReplayBGWorkerFinished(sender As Object, e As RunWorkerCompletedEventArgs)
        'raise a worker completed event to tell everyone that we are done and they can do any cleanup work
        ' An exception from DoWork arrives here as e.Error: the replay was advanced only in part.
        If e.Error IsNot Nothing Then
            logger.Error(e.Error, "{4E0C2B7A-6F3D-4B8E-9A51-2D7C8E1F0B63}", "Exception thrown while advancing replay.")
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Advancing the replay has not completed successfully.  Please contact support to report the issue if this keeps happening.", False, eMessageStyleToShowToUser.ShowMessageBox))
        Else
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Finished advancing replay", True, eMessageStyleToShowToUser.ShowMessageBox, False))
        End If

        StartScoreboardMessageProcessingTimer()
        myDatabaseInterface.StartTimer()
    End Sub

#End Region

#End Region

    Public Event ReadSessionType()
    Public Sub ActivateSession(ByVal aSessionID As Guid, ByVal aSessionNameFromNetwork As String, ByVal aUserAppliedSessionName As String, ByVal aDatabaseConnectionString As String, ByVal aSessionIdFromNetwork As String)
        myDatabaseInterface.StopTimer()
        StopScoreboardMessageProcessingThread()
        StopUIUpdateTimer()

        'first clear everything out of the database shared mem to prevent it from accidentally getting recorded if any stale messages were still in there when we start up
        myDatabaseInterface.ClearDBSharedMem()

        Dim tempWorker As New BackgroundWorker With {.WorkerSupportsCancellation = True, .WorkerReportsProgress = True}
        AddHandler tempWorker.DoWork, AddressOf RunActivateBGWorker
        AddHandler tempWorker.ProgressChanged, AddressOf UpdateDatabaseRecoverProgress
        AddHandler tempWorker.RunWorkerCompleted, AddressOf ActivateBGWorkerFinished
        tempWorker.RunWorkerAsync(New Object() {aSessionID, aSessionNameFromNetwork, aUserAppliedSessionName, aDatabaseConnectionString, aSessionIdFromNetwork})
    End Sub

    Private Sub ActivateBGWorkerFinished(sender As Object, e As RunWorkerCompletedEventArgs)
        'Throw out anything in the pending and custom message queues since they will get recreated by the following refresh
        myUIUpdateManager.ClearUIUpdateQueue()
        RefreshAllUIControls()

        ' An exception from DoWork arrives here as e.Error: the session was loaded only in part.
        If e.Error IsNot Nothing Then
            logger.Error(e.Error, "{9C7B5DA3-9EA3-48AC-98E9-AC5A7942162B}", "Exception thrown during session activate.")
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("The session activate has not completed successfully.  Please contact support to report the issue if this keeps happening.", False, eMessageStyleToShowToUser.ShowMessageBox))
        Else
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Session activate completed.", True, eMessageStyleToShowToUser.Toast))
        End If
        RaiseEvent ReadSessionType()

        StartUIUpdateTimer()
        StartScoreboardMessageProcessingTimer()
        myDatabaseInterface.StartTimer()

        ' The software state becomes SessionRecording only after all timers have restarted, and
        ' only when the session was loaded in full.
        If e.Error Is Nothing Then mySoftwareState = Enums.eSoftwareState.SessionRecording
        UpdateSoftwareState()
    End Sub

    Public Sub RunActivateBGWorker(sender As Object, e As DoWorkEventArgs)
        Dim tempSessionID As Guid = e.Argument(0)

        Dim tempSessionName As String = e.Argument(1)

        Dim tempUserAppliedSessionName As String = e.Argument(2)
        Dim tempDatabaseConnectionString As String = e.Argument(3)
        Dim tempSessionIdFromNetwork As String = e.Argument(4)

        Dim tempWorker As BackgroundWorker
        If sender IsNot Nothing Then tempWorker = DirectCast(sender, BackgroundWorker)

        'Carry out reset - normal database-timing worker reset since this is not creating a new session that all listening views need to reset on - just bringing views up to date for a loaded session
        CarryOutReset()

        'activate the session data - calls the function to populate the summary table for the selected session with all the summary data
        SessionInfo.ActivateSession(tempSessionID, tempSessionName, tempUserAppliedSessionName, SessionInformation.SessionModeEnum.InitializedSession, tempSessionIdFromNetwork, tempDatabaseConnectionString)
        myDataScoreboard.UpdateSessionID(SessionInfo.CurrentSessionID)

        'get session type from database and send it over to the client screen so that it can set the drop down correctly
        Dim aSessionType As Enums.eSessionType = SessionInformation.GetSessionTypeFromDatabase(tempDatabaseConnectionString, tempSessionID)
        ' Any stored session type other than Race switches race mode off on both the scoreboard
        ' and SessionInfo.
        myDataScoreboard.UpdateRaceMode(aSessionType = Enums.eSessionType.Race, False)
        SessionInfo.IsRaceModeSelected = (aSessionType = Enums.eSessionType.Race)

        'submit all messages so that the sessionID and all other summary data gets updated on each client - keeps the UI in sync with the database and vice versa
        SubmitAllDBMessagesFromAllCars()

        Dim tempTrackInfo As Definitions.DataContainers.TrackDefinition = SessionInformation.BuildTrackInfoFromDatabse(tempDatabaseConnectionString, tempSessionID)
        UpdateCurrentTrackInformation(tempTrackInfo)
        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(10)
        End If

        'get list of cars active in this session from database so that we can activate them ASAP just with the car ID and driver ID so that any selects or updates will show up as they come in on the activate
        Dim tempListOfCars As List(Of CarDriverActivateItem) = SessionInformation.GetListOfCarsActiveInSession(tempDatabaseConnectionString, tempSessionID)
        ' Cars must be activated before the stint, pit stop and speed trap reads below, because
        ' those reads attach rows only to cars already in ListOfCars.
        For Each singleCar As CarDriverActivateItem In tempListOfCars
            'activate this car in the scoreboard
            myDataScoreboard.ActivateCarAndDrivers(singleCar)

        Next

        'get list of redflag recods from the database so that we can display them for the user in the UI
        Dim tempRedFlagRecords As List(Of CurrentTrackStatusRecord) = SessionInformation.BuildTrackStatusRecordsFromDb(tempDatabaseConnectionString, tempSessionID)
        myDataScoreboard.UpdateRedTrackStatusRecords(tempRedFlagRecords)

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(20)
        End If

        ReadStintTable(tempDatabaseConnectionString, tempSessionID)
        ReadLapTable(tempDatabaseConnectionString, tempSessionID)

        Call ReadTLWTable(tempDatabaseConnectionString, tempSessionID)

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(25)
        End If

        ReadSpeedTrapTable(tempDatabaseConnectionString, tempSessionID)

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(30)
        End If

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(35)
        End If

        ReadSectorTable(tempDatabaseConnectionString, tempSessionID)

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(40)
        End If

        ReadPitStopTable(tempDatabaseConnectionString, tempSessionID)

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(45)
        End If

        'sort the (newly created) scoreboard data
        myDataScoreboard.SortList()

        'update the current info now that all of the customized data has been populated
        For Each tempCar As CarDataItem In myDataScoreboard.ListOfCars
            ' Calculations run last, after the pit stop read has applied corrected driving times
            ' and the list has been sorted.
            tempCar.UpdateCalculations(myDataScoreboard.DrivingTimeCalculationSettingsContainer, myDataScoreboard.GetSessionLengthForDriveTimeCalculations())
        Next

        If tempWorker IsNot Nothing Then
            If tempWorker.WorkerReportsProgress Then tempWorker.ReportProgress(50)
        End If

        myDatabaseInterface.ProcessAllSelectStatements(sender, e)

    End Sub


#Region "New Recover Database Code"

#Region "Activate selected session for off screen data manipulation"

#Region "DB Load"

    Public Sub ReadStintTable(ByVal aConnectionString As String, ByVal aSessionID As Guid)
        Dim tempTime As DateTime = DateTime.Now

        Using tempConn As New IxbeRenConnection(aConnectionString)
            tempConn.Open()

            Dim tempStatementText As String
            tempStatementText = "SELECT StintID, CarID, StartingLap, TotalNumberOfLaps, NumberOfGreenLaps, AverageLaptime, SanitizedAverageLaptime, " &
                                "LaptimeDegradation, StintNumber, StartTime, EndTime, DriverID " &
                                "FROM Stint WHERE SessionID='" & aSessionID.ToString() & "' ORDER BY StintNumber ASC"
            Using tempCmd As New IxbeRenCommand(tempStatementText, tempConn)
                Using tempReader As Common.DbDataReader = tempCmd.ExecuteReader

                    ' With no matching rows Read returns False and no stint is added. The
                    ' Do...Loop While form consumes the row already read before reading the next.
                    If tempReader.Read = True Then
                        Do
                            ' Every selected column must hold a value, since CType of a DBNull to
                            ' String, Integer or Double throws InvalidCastException.
                            Dim tempStintID As String = CType(tempReader.GetValue(tempReader.GetOrdinal("StintID")), String)
                            Dim tempCarID As String = CType(tempReader.GetValue(tempReader.GetOrdinal("CarID")), String)

                            Dim tempStartingLap As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("StartingLap")), Integer)
                            Dim tempTotalNumberOfLaps As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("TotalNumberOfLaps")), Integer)
                            Dim tempGreenLaps As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("NumberOfGreenLaps")), Integer)
                            Dim tempAverageLaptime As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("AverageLaptime")), Double)

                            Dim tempSanitizedavgLT As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("SanitizedAverageLaptime")), Double)
                            Dim tempLaptimeDegradation As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("LaptimeDegradation")), Double)
                            Dim tempStintNumber As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("StintNumber")), Integer)

                            Dim tempDriverID As String = CType(tempReader.GetValue(tempReader.GetOrdinal("DriverID")), String)

                            ' Start and end times are only read back when the interface is SQLite.
                            ' With any other interface every stint keeps Double.MaxValue for both.
                            Dim tempStartTime As Double = Double.MaxValue
                            Dim tempEndTime As Double = Double.MaxValue
                            If TypeOf myDatabaseInterface Is SQLiteDatabaseInterface Then
                                tempStartTime = tempReader.GetValue(tempReader.GetOrdinal("StartTime"))
                                tempEndTime = tempReader.GetValue(tempReader.GetOrdinal("EndTime"))
                            End If


                            ' A stint whose CarID matches no car on the scoreboard is dropped, and
                            ' only the first matching car receives it.
                            For Each dr As CarDataItem In myDataScoreboard.ListOfCars
                                If dr.CarID = tempCarID Then
                                    'create the stint object with this new read in data and add it to the stint list for the car
                                    dr.AddStint(New Stint(New StintAnalysisResult(1.0, tempTotalNumberOfLaps, tempAverageLaptime, 1.0),
                                                          New StintAnalysisResult(tempLaptimeDegradation, 1, tempSanitizedavgLT, 1.0),
                                                          tempTotalNumberOfLaps, tempGreenLaps, tempStintNumber, tempStartingLap,
                                                          tempStartTime, tempEndTime, Guid.Parse(tempStintID), Me.myDbInbox,
                                                          myUIUpdateManager, tempCarID, tempDriverID, StatsSettingsContainer))

                                    Exit For
                                End If
                            Next
                        Loop While tempReader.Read


                    End If

                End Using
            End Using
        End Using

        ' Debug.WriteLine is compiled only into DEBUG builds, so the elapsed time is written only
        ' there.
        Debug.WriteLine("Elapsed time for stint table read: " & (DateTime.Now - tempTime).TotalMilliseconds)
    End Sub

    Public Sub ReadPitStopTable(ByVal aConnectionString As String, ByVal aSessionID As Guid)
        'This version may be faster than it used to be because the join is done in the database query instead of adding in the driver information later - adding in the driver information is what forced the pit stop table to be read in after the lap table so that we could use the driver information on the lap as we added the stop data into the car

        'Time this function  process
        Dim tempTime As DateTime = DateTime.Now

        Using tempConn As New IxbeRenConnection(aConnectionString)
            tempConn.Open()

            Dim tempStatementText As String = ""
            ' Rows come back ordered by the stop's session elapsed time, so each car receives its
            ' stops chronologically.
            tempStatementText = "SELECT PitStopTable.CarID AS CarID, PitStopTable.PitStopIndex AS PitStopIndex, PitStopTable.StopTime AS StopTime, " &
                                "SIn.DriverID AS InDriver, SOut.DriverID AS OutDriver, LIn.LapNumber AS InLap, LIn.Laptime AS InLapTime, " &
                                "LIn.ElapsedTime AS InLapET, PitStopTable.StopSessionElapsedTime AS PitInET, LOut.Laptime AS OutLapTime, " &
                                "LOut.ElapsedTime AS OutLapET " &
                                "FROM " & DatabaseGlobals.PITSTOP_JOIN_INOUT_LAPS & "WHERE PitStopTable.SessionID='" & aSessionID.ToString() & "' " &
                                "ORDER BY PitStopTable.StopSessionElapsedTime ASC"

            Using tempCmd As New IxbeRenCommand(tempStatementText, tempConn)
                Using tempReader As Common.DbDataReader = tempCmd.ExecuteReader
                    If tempReader.Read() = True Then
                        Do
                            Dim tempCarID As String = CType(tempReader.GetValue(tempReader.GetOrdinal("CarID")), String)
                            Dim tempInDriverId As String = CType(tempReader.GetValue(tempReader.GetOrdinal("InDriver")), String)
                            Dim tempOutDriverId As String = CType(tempReader.GetValue(tempReader.GetOrdinal("OutDriver")), String)
                            Dim tempLapNumber As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("InLap")), Integer)
                            Dim tempStopTime As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("StopTime")), Double)
                            Dim tempPitStopIndex As Integer = CType(tempReader.GetValue(tempReader.GetOrdinal("PitStopIndex")), Integer)
                            Dim tempInLapET As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("InLapET")), Double)
                            Dim tempInLapT As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("InLapTime")), Double)
                            Dim tempPitInET As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("PitInET")), Double)
                            Dim tempOutLapET As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("OutLapET")), Double)
                            Dim tempOutLapTime As Double = CType(tempReader.GetValue(tempReader.GetOrdinal("OutLapTime")), Double)
                            Dim tempInDriverStopTime As Double = -1.0
                            Dim tempOutDriverStopTime As Double = -1.0
                            ' Corrections are only computed when all four lap times and elapsed
                            ' times are positive. Otherwise both values stay at -1, which the
                            ' checks below treat as no correction.
                            If tempInLapT > 0 AndAlso tempInLapET > 0 AndAlso tempOutLapTime > 0 AndAlso tempOutLapET > 0 Then
                                If tempInLapET = tempOutLapET Then
                                    ' When the in and out laps share an elapsed time, the split is
                                    ' measured from the start of that lap: PitInET - (OutLapET -
                                    ' OutLapTime). Example: OutLapET 1120, OutLapTime 120, PitInET
                                    ' 1030, StopTime 20 gives 30, so the out driver gets 50 and
                                    ' the in driver gets -30.
                                    Dim tempInDriversStopTime As Double = tempOutLapTime + tempPitInET - tempOutLapET
                                    tempOutDriverStopTime = tempInDriversStopTime + tempStopTime
                                    tempInDriverStopTime = -tempInDriversStopTime
                                Else
                                    ' Here the in driver is charged InLapET - PitInET and the out
                                    ' driver (PitInET + StopTime) - (OutLapET - OutLapTime).
                                    ' Example: InLapET 1000, PitInET 950, StopTime 60, OutLapET
                                    ' 1120, OutLapTime 120 gives 50 for the in driver and 10 for
                                    ' the out driver, which add up to the 60 second stop.
                                    tempInDriverStopTime = tempInLapT - (tempPitInET - (tempInLapET - tempInLapT))
                                    tempOutDriverStopTime = tempOutLapTime - (tempOutLapET - (tempPitInET + tempStopTime))
                                End If
                            End If

                            ' Only cars already in ListOfCars receive rows. A row whose CarID
                            ' matches no car is dropped, and Exit For stops at the first match.
                            For Each dr As CarDataItem In myDataScoreboard.ListOfCars
                                If dr.CarID = tempCarID Then
                                    ' A negative stop time skips the pit stop record itself, but
                                    ' the driving-time corrections below are still applied.
                                    If tempStopTime >= 0 Then
                                        dr.SetPitStopValues(tempInDriverId, tempOutDriverId, tempLapNumber, tempStopTime, tempPitStopIndex)
                                    End If

                                    ' The in driver's correction can be negative in the shared-lap
                                    ' case, so only the -1 marker is excluded here. The out
                                    ' driver's value must be strictly positive to be applied.
                                    If tempInDriverStopTime <> -1.0 Then
                                        dr.UpdateCorrectedDrivingTime(tempInDriverId, tempInDriverStopTime)
                                    End If

                                    If tempOutDriverStopTime > 0 Then
                                        dr.UpdateCorrectedDrivingTime(tempOutDriverId, tempOutDriverStopTime)
                                    End If
                                    Exit For
                                End If
                            Next
                        Loop While tempReader.Read
                    End If
                End Using
            End Using
        End Using

        Debug.WriteLine("Elapsed time for pit stop table read: " & (DateTime.Now - tempTime).TotalMilliseconds)
    End Sub

    Public Sub ReadSpeedTrapTable(ByVal aConnectionString As String, ByVal aSessionID As Guid)
        Dim tempTime As DateTime = DateTime.Now
        Dim tempResultsDictionary As Dictionary(Of String, List(Of LapSpeedTrapDTO)) = SQLCeSessionDataAccess.ReadSpeedTrapTable(aConnectionString, aSessionID)

        'now we need to add the results into the car object and also update the best speed trap variables
        For Each tempCar As CarDataItem In myDataScoreboard.ListOfCars
            ' Cars with no speed trap rows are skipped, and rows for CarIDs not on the scoreboard
            ' are never visited.
            If tempResultsDictionary.ContainsKey(tempCar.CarID) Then
                Dim tempSTList As List(Of LapSpeedTrapDTO) = tempResultsDictionary(tempCar.CarID)
                'for each speed trap record in the list, get the driver ID from the lap database record, add the speed trap record to the appropriate track, and record the best speed trap info
                For Each dr As LapSpeedTrapDTO In tempSTList

                    ' The car's current driver is switched to each record's driver before the
                    ' record is scored. After the loop it holds the last record's driver.
                    tempCar.UpdateCurrentDriver(dr.DriverID)
                    ' Only positive speeds compete for the best speed trap. Records with zero or
                    ' negative speed are still added to the car below.
                    If dr.TrapSpeed > 0 Then myDataScoreboard.HandleBestSpeedTrap(tempCar, dr.TrapSpeed, dr.LapNumber, dr.TrapIndex, True, New BestLapExtraInfo)

                    'now add the speed trap object to the car which will add it to the current track stats as well as to the correct stat gropus
                    tempCar.CheckSpeedTrapDuringActivate(dr)

                Next

            End If
        Next

        Debug.WriteLine("Elapsed time for speed trap table read: " & (DateTime.Now - tempTime).TotalMilliseconds)
    End Sub

#End Region

#End Region

#End Region

#Region "Recording Job Names and sessions - for tagging and describing data stored"


#End Region

End Class
