' Rebuilds scoreboard state from stored session tables and runs file and entry-list imports on a
' BackgroundWorker. The three Read…Table methods replay stored sector, lap and track-limit rows
' into the cars already in myDataScoreboard.ListOfCars. Both import entry points follow the same
' order: end live communication, reset, stop the database timer, the scoreboard processing thread
' and the UI timer, clear shared database memory, then pass their arguments to DoWork as an object
' array. Their completion handlers restart those services and raise BackgroundProcessFinished with
' a user message. The remaining methods forward track, pit-threshold, strategy and technical
' pit-stop settings to myDataScoreboard, several of them under myLockObject.
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DataImport
Imports BrivoVik.Core.Definitions.DataImport.Implementation
Imports BrivoVik.Core.Definitions.DataImport.Implementation.SessionImplementations
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports BrivoVik.Core.Definitions.UIUpdate.Interfaces
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard.Enums
Imports BrivoVik.DAL
Imports System.Text
Imports System.Net.Mail
Imports BrivoVik.DAL.Enums
Imports BrivoVik.Core.CS
Imports System.Collections.Concurrent
Imports BrivoVik.DAL.Models
Imports System.IO.Compression
Imports BrivoVik.DAL.Entities
Imports BrivoVik.Core.Definitions.Communication.Protocols.Circutor
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core
Imports System.Threading
Imports BrivoVik.Core.Definitions
Imports System.Data.Common
Imports System.Drawing

Partial Public Class DataDistribution
    Implements IUIUpdateControl

    ''' <summary>
    ''' Reads every sector row for the session, keyed by car ID, and replays each car's rows in list
    ''' order. Cars with no rows are skipped, and rows whose car ID matches no car in ListOfCars are
    ''' never visited. Track sectors feed best-sector, car and category checks. Non-track sectors
    ''' feed only the non-track best and the car check.
    ''' </summary>
    Public Sub ReadSectorTable(aConnectionString As String, aSessionID As Guid)

        Dim aStartTime As DateTime = DateTime.Now

        Dim aSectorDictionary As Dictionary(Of String, List(Of LapSectorDTO)) = SQLCeSessionDataAccess.ReadSectorTable(aConnectionString, aSessionID)

        For Each aCarItem In Me.myDataScoreboard.ListOfCars

            If aSectorDictionary.ContainsKey(aCarItem.CarID) Then

                Dim aDBCarSectorList As List(Of LapSectorDTO) = aSectorDictionary(aCarItem.CarID)

                For Each aSectorListItem In aDBCarSectorList

                    ' Rows of any other SectorType are passed over entirely.
                    If aSectorListItem.SectorType = DataContainers.TrackDefinition.SectorType.eTrackSector Then

                        ' Runs before the best-time handling, so the car's current driver follows
                        ' the row being replayed. Non-track rows never update the driver.
                        aCarItem.UpdateCurrentDriver(aSectorListItem.DriverID)

                        ' Zero or negative sector times are not offered as bests, but the row
                        ' still reaches CheckSectorDuringActivate below.
                        If aSectorListItem.SectorTime > 0 Then

                            ' A row is dropped as a best candidate only when it is an in-lap with
                            ' BlockBestOnInLap set, or an out-lap with BlockBestOnOutLap set.
                            ' Example: IsInLap True with BlockBestOnInLap False passes. IsOutLap
                            ' True with BlockBestOnOutLap True is skipped.
                            If Not aSectorListItem.IsInLap OrElse Not aSectorListItem.BlockBestOnInLap Then

                                If Not aSectorListItem.IsOutLap OrElse Not aSectorListItem.BlockBestOnOutLap Then

                                    ' Each replayed row passes the same constant False flags and a
                                    ' new BestLapExtraInfo.
                                    Me.myDataScoreboard.HandleBestSector(aCarItem,
                                                                        aSectorListItem.SectorTime,
                                                                        aSectorListItem.LapNumber,
                                                                        aSectorListItem.SectorIndex,
                                                                        aSectorListItem.SectorName,
                                                                        False, False,
                                                                        aSectorListItem.StintID,
                                                                        False,
                                                                        New BestLapExtraInfo)
                                End If
                            End If
                        End If

                        ' Runs for every track-sector row, whatever its time or in/out-lap
                        ' blocking.
                        aCarItem.CheckSectorDuringActivate(aSectorListItem)

                        ' The category is found from the car's CurrentCategoryID, and
                        ' FirstOrDefault takes the first match. With no match the result is
                        ' Nothing, and the category check is skipped.
                        Dim aCategoryItem As CategoryCorrelationItem =
                           Me.myDataScoreboard.CategoryList.FirstOrDefault(Function(s) s.CategoryID = aCarItem.CurrentCategoryID)
                        If aCategoryItem IsNot Nothing Then


                            aCategoryItem.CheckSectorDuringActivate(aSectorListItem)

                        End If
                    ElseIf aSectorListItem.SectorType = DataContainers.TrackDefinition.SectorType.eNonTrackSector Then

                        If aSectorListItem.SectorTime > 0 Then

                            If Not aSectorListItem.IsInLap OrElse Not aSectorListItem.BlockBestOnInLap Then

                                If Not aSectorListItem.IsOutLap OrElse Not aSectorListItem.BlockBestOnOutLap Then

                                    ' Uses the same time and in/out-lap filtering as track
                                    ' sectors, but HandleBestNonTrackSector takes no sector name.
                                    Me.myDataScoreboard.HandleBestNonTrackSector(aCarItem,
                                                                        aSectorListItem.SectorTime,
                                                                        aSectorListItem.LapNumber,
                                                                        aSectorListItem.SectorIndex,
                                                                        False, False,
                                                                        aSectorListItem.StintID,
                                                                        False,
                                                                        New BestLapExtraInfo)
                                End If
                            End If
                        End If
                        ' Non-track rows reach only the car check. No category lookup follows.
                        aCarItem.CheckSectorDuringActivate(aSectorListItem)

                    End If

                Next

            End If

        Next


        Dim anEndTime As DateTime = DateTime.Now

    End Sub

    ''' <summary>
    ''' Replays stored laps per car in the same way as ReadSectorTable. The driver is updated for
    ''' every lap. A lap with LapTime of zero or less skips both HandleBestLaps and SetLapValues, so
    ''' its values never reach the car.
    ''' </summary>
    Public Sub ReadLapTable(aConnectionString As String, aSessionID As Guid)

        Dim aStartTime As DateTime = DateTime.Now

        Dim aLapDictionary As Dictionary(Of String, List(Of LapDTO)) = SQLCeSessionDataAccess.ReadLapTable(aConnectionString, aSessionID)

        For Each aCarItem In Me.myDataScoreboard.ListOfCars

            If aLapDictionary.ContainsKey(aCarItem.CarID) Then

                Dim aDBCarlapList As List(Of LapDTO) = aLapDictionary(aCarItem.CarID)

                For Each aLapItem In aDBCarlapList

                    aCarItem.UpdateCurrentDriver(aLapItem.DriverID)

                    If aLapItem.LapTime > 0 Then

                        ' In, out and pit laps are folded into one flag. Example: IsInLap False,
                        ' IsOutLap True, IsPitLap False gives True. Guid.Parse throws
                        ' FormatException if LapID is not in GUID format, which ends the replay.
                        Me.myDataScoreboard.HandleBestLaps(aCarItem,
                                                           aLapItem.LapTime,
                                                           aLapItem.LapNumber,
                                                           aLapItem.ElapsedTime,
                                                           aLapItem.IsInLap Or aLapItem.IsOutLap Or aLapItem.IsPitLap,
                                                           aLapItem.TrackLimits,
                                                           Guid.Parse(aLapItem.LapID),
                                                           aLapItem.StintID,
                                                           False,
                                                           New BestLapExtraInfo)

                        ' Called after the best-lap handling. It receives the in-lap and out-lap
                        ' flags separately, and the pit-lap flag is not passed.
                        aCarItem.SetLapValues(aLapItem.LapNumber,
                                                           aLapItem.LapTime,
                                                           aLapItem.ElapsedTime,
                                                           aLapItem.TimeOfDay,
                                                           aLapItem.TrackStatus,
                                                           aLapItem.IsInLap,
                                                           aLapItem.IsOutLap,
                                                           aLapItem.TrackLimits,
                                                           Guid.Parse(aLapItem.LapID),
                                                           aLapItem.StintID,
                                                           aLapItem.StintIndex,
                                                           aLapItem.StintLapNumber,
                                                           aLapItem.EnabledForCalculations,
                                                           aLapItem.PowerMode,
                                                           aLapItem.IsJokerLap,
                                                           False)
                    End If

                Next

            End If

        Next


        Dim anEndTime As DateTime = DateTime.Now


    End Sub

    ''' <summary>
    ''' Loads track-limit warnings for the session, joined to LapTable on car, lap and session so
    ''' each warning carries the driver of its lap. Because the join is an inner join, a warning
    ''' with no matching lap row is not returned. Rows come ordered by SessionTime ascending, so
    ''' each car receives its warnings in session-time order.
    ''' </summary>
    Public Sub ReadTLWTable(aConnectionString As String, aSessionID As Guid)

        Dim aStartTime As DateTime = DateTime.Now

        ' The nested Using blocks dispose the reader, the command and then the connection, even if
        ' reading throws.
        Using aDbConnection As New IxbeRenConnection(aConnectionString)

            aDbConnection.Open()

            Dim aSQL As String = "SELECT TLWsTable.CarID AS CarID, TLWsTable.LapNumber AS LapNumber, TLWsTable.SessionTime AS SessionTime, " _
            & "TLWsTable.DayTime AS DayTime, TLWsTable.WarningType AS WarningType, TLWsTable.Location AS Location, " _
            & "LapTable.DriverID AS DriverID " _
            & "FROM TLWsTable JOIN LapTable On TLWsTable.CarID = LapTable.CarID AND TLWsTable.LapNumber = LapTable.LapNumber AND TLWsTable.SessionID = LapTable.SessionID " _
            & "WHERE TLWsTable.SessionID='" & aSessionID.ToString & "' " _
            & "ORDER BY TLWsTable.SessionTime ASC"

            Using aDbCommand As New IxbeRenCommand(aSQL, aDbConnection)

                Using aDBDataReader As DbDataReader = aDbCommand.ExecuteReader

                    ' Read is called once before the Do…Loop While. An empty result set skips the
                    ' loop entirely, and otherwise the first row is handled before Read is called
                    ' again.
                    If aDBDataReader.Read Then

                        Do

                            ' CStr, CInt and CDbl on GetValue throw InvalidCastException when a
                            ' column holds DBNull.
                            Dim aCarID As String = CStr(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("CarID")))
                            Dim aLapNumber As Integer = CInt(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("LapNumber")))
                            Dim aSessionTime As Double = CDbl(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("SessionTime")))
                            Dim aDayTime As Double = CDbl(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("DayTime")))
                            Dim aWarningType As String = CStr(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("WarningType")))
                            Dim aLocation As String = CStr(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("Location")))
                            Dim aDriverID As String = CStr(aDBDataReader.GetValue(aDBDataReader.GetOrdinal("driverID")))

                            ' Linear search for the first car with this ID. Exit For stops after
                            ' that car, and a warning whose car ID matches no car is ignored.
                            For Each aCarItem In Me.myDataScoreboard.ListOfCars
                                If aCarItem.CarID = aCarID Then

                                    aCarItem.AddTrackLimit(aWarningType, aDriverID)

                                    Exit For
                                End If
                            Next

                        Loop While aDBDataReader.Read

                    End If

                End Using


            End Using


        End Using

        Dim anEndTime As DateTime = DateTime.Now


    End Sub

    ''' <summary>
    ''' Sends the messages in list order while holding myLockObject, so the batch is not interleaved
    ''' with other code that takes the same lock. An empty list sends nothing.
    ''' </summary>
    Public Sub AddUIUpdateMessagesToQueue(aListOfMessages As List(Of BaseUIUpdateMessage))

        SyncLock Me.myLockObject

            For Each aMessageItem In aListOfMessages
                SendUIUpdateMessage(aMessageItem)
            Next

        End SyncLock


    End Sub

    ''' <summary>
    ''' Starts an import of one or more file groups, where each inner list is one import call. Live
    ''' processing is shut down first so nothing else touches the scoreboard or database while the
    ''' worker replays. The method returns at once, and the results arrive in
    ''' ListOfMessagesProcessBackgroundWorkerFinished.
    ''' </summary>
    Public Sub ImportData_MultipleFiles(aListOfFiles As List(Of List(Of String)),
                              aProtocolID As Guid,
                              aSessionType As eSessionType,
                              aMergeSessions As Boolean)

        ' With And both sides are evaluated, and communication is ended only when both the thread
        ' and the protocol are set.
        If Me.myCommThread IsNot Nothing And Me.myCommProtocol IsNot Nothing Then

            EndCommunication()

        End If

        CarryOutReset()

        Me.myDatabaseInterface.StopTimer()
        StopScoreboardMessageProcessingThread()
        StopUIUpdateTimer()

        myDatabaseInterface.ClearDBSharedMem()

        ' The event block is turned off, race mode is set to automatic and recovery mode is
        ' cleared for the duration of the import.
        Me.myEventBlockEnabled = False

        Me.RaceModeAuto = True

        Me.myRecoveryMode = False

        ' Progress reports go to UpdateDatabaseRecoverProgress. The sender passed to DoWork is
        ' this worker, and the processing steps receive it.
        Dim aCommBackgroundWorker As New System.ComponentModel.BackgroundWorker
        aCommBackgroundWorker.WorkerSupportsCancellation = True
        aCommBackgroundWorker.WorkerReportsProgress = True

        AddHandler aCommBackgroundWorker.DoWork, AddressOf ProcessListOfMessages_MultipleFiles
        AddHandler aCommBackgroundWorker.ProgressChanged, AddressOf UpdateDatabaseRecoverProgress
        AddHandler aCommBackgroundWorker.RunWorkerCompleted, AddressOf ListOfMessagesProcessBackgroundWorkerFinished

        ' The array order must match the indices read in ProcessListOfMessages_MultipleFiles: 0
        ' protocol ID, 1 file groups, 2 session type, 3 merge flag.
        aCommBackgroundWorker.RunWorkerAsync(New Object() {aProtocolID, aListOfFiles, aSessionType, aMergeSessions})

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Without merging, each file group is imported, mass-read and
    ''' pushed through database processing on its own, with a reset between groups. With merging,
    ''' the messages of all groups build up in aListOfMessages and go through that sequence once
    ''' after the loop.
    ''' </summary>
    Private Sub ProcessListOfMessages_MultipleFiles(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim aProtocolID As Guid = CType(e.Argument(0), Guid)
        Dim aListOfFiles As List(Of List(Of String)) = CType(e.Argument(1), List(Of List(Of String)))
        Dim aSessionType As eSessionType = CType(e.Argument(2), eSessionType)
        Dim aMergeSessions As Boolean = CBool(e.Argument(3))
        Dim aListOfMessages As New List(Of BaseTimingMessage)

        Dim aStartTime As DateTime
        Dim aRolloverStartTime As DateTime
        Dim aRolloverEndTime As DateTime
        Dim aEndTime As DateTime
        For i = 0 To aListOfFiles.Count - 1


            ' The first group relies on the reset already done in ImportData_MultipleFiles.
            ' Example: three groups without merging reset before indices 1 and 2, and with merging
            ' they never reset.
            If i > 0 Then
                If Not aMergeSessions Then
                    CarryOutReset()
                End If
            End If

            aStartTime = Date.Now

            ' A new importer is fetched from the factory for each group.
            Dim aDataImporter As DataImport.Interfaces.IDataImporter = DataImportFactory.GetDataImporter(aProtocolID)
            ' The second argument is True for every group when not merging, and only for the first
            ' group when merging. Example: merging with i = 2 gives False.
            Dim aResult As DataImportResult = aDataImporter.StartDataImport(aListOfFiles(i).ToArray, (Not aMergeSessions) Or (i = 0), aSessionType, aMergeSessions)


            ' Each group that returns messages starts a new session before its messages are
            ' queued, so merging calls StartNewSession once per such group. A Nothing result, or a
            ' successful one without messages, adds nothing and the loop goes on.
            If aResult IsNot Nothing AndAlso aResult.TimingMessages IsNot Nothing Then

                StartNewSession(Nothing, Me.myEventID, False)

                aListOfMessages.AddRange(aResult.TimingMessages)

            ElseIf aResult IsNot Nothing AndAlso Not aResult.IsSuccessful Then

                ' The failing result is handed to the completion handler, which lists its
                ' ImportInformation. Groups already processed stay processed, and when merging,
                ' the messages gathered so far are not processed.
                e.Result = aResult

                Exit Sub

            End If

            If Not aMergeSessions Then
                aRolloverStartTime = DateTime.Now

                ' The flag is set only around the mass read and is cleared straight after it.
                Me.BLOCK_UI_UPDATE_MESSAGES = True

                MassReadListOfMessages(aListOfMessages, CType(sender, System.ComponentModel.BackgroundWorker))

                Me.BLOCK_UI_UPDATE_MESSAGES = False

                aRolloverEndTime = DateTime.Now

                logger.Debug("time for mass read all messages: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

                ' The order is mass read, then clear the SQL statement queue, then reset the
                ' X-percent-best calculations, then process all database timing messages, then
                ' fetch and try to push. The queue is emptied between the mass read and the
                ' database processing.
                Me.myDatabaseSharedMem.ClearSQLStatementSubmissionMessageQueue()

                Me.myDataScoreboard.ResetXPercentBestCalculations()

                aRolloverStartTime = DateTime.Now

                Me.myDatabaseInterface.ProcessAllDataBaseTimingMessages(sender, e)

                aRolloverEndTime = DateTime.Now

                logger.Debug("time for process all messages: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

                aRolloverStartTime = DateTime.Now

                Me.myDbInbox.FetchAndTryPushMessages(sender, e)

                aRolloverEndTime = DateTime.Now

                logger.Debug("time for fetch and try push: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

                aEndTime = DateTime.Now

                logger.Debug("total time: " & (aEndTime - aStartTime).TotalSeconds)

                ' Cleared so the next group is read with only its own messages.
                aListOfMessages.Clear()
            End If
        Next

        ' Merged path: the same sequence runs once over the messages of every group.
        If aMergeSessions Then
            aRolloverStartTime = DateTime.Now

            Me.BLOCK_UI_UPDATE_MESSAGES = True

            MassReadListOfMessages(aListOfMessages, CType(sender, System.ComponentModel.BackgroundWorker))

            Me.BLOCK_UI_UPDATE_MESSAGES = False

            aRolloverEndTime = DateTime.Now

            logger.Debug("time for mass read all messages: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

            Me.myDatabaseSharedMem.ClearSQLStatementSubmissionMessageQueue()

            Me.myDataScoreboard.ResetXPercentBestCalculations()

            aRolloverStartTime = DateTime.Now

            Me.myDatabaseInterface.ProcessAllDataBaseTimingMessages(sender, e)

            aRolloverEndTime = DateTime.Now

            logger.Debug("time for process all messages: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

            aRolloverStartTime = DateTime.Now

            Me.myDbInbox.FetchAndTryPushMessages(sender, e)

            aRolloverEndTime = DateTime.Now

            logger.Debug("time for fetch and try push: " & (aRolloverEndTime - aRolloverStartTime).TotalSeconds)

            aEndTime = DateTime.Now

            ' aStartTime is reassigned on each loop pass, so this elapsed time runs from the start
            ' of the last group's import to here.
            logger.InfoExt("{0594D3F0-89C4-4E6D-B13D-ABE486A6EA3C}", "Finished importing data: " & (aEndTime - aStartTime).TotalSeconds)
        End If

    End Sub

    ''' <summary>
    ''' Completion handler for the file import. Every service is restarted before the outcome is
    ''' checked, so live processing resumes even after a failure. There are three outcomes: an
    ''' exception gives a generic failure, an unsuccessful DataImportResult lists its reasons, and
    ''' anything else, including a Nothing result, reports success.
    ''' </summary>
    Private Sub ListOfMessagesProcessBackgroundWorkerFinished(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)


        RefreshAllUIControls()

        Me.myRecoveryMode = False
        UpdateChampionshipFilter()
        StartUIUpdateTimer()
        StartScoreboardMessageProcessingTimer()
        Me.myDatabaseInterface.StartTimer()

        ' Error is checked first because reading RunWorkerCompletedEventArgs.Result when Error is
        ' set throws.
        If e.Error IsNot Nothing Then

            logger.Error(e.Error, "{1487C741-C611-486A-92E3-F2DF0503452E}", "Exception thrown during import.")

            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("The import has not completed successfully for unknown reasons.  Please contact support to report the issue if this keeps happening.", False, eMessageStyleToShowToUser.ShowMessageBox))

        ElseIf e.Result IsNot Nothing AndAlso TypeOf e.Result Is DataImportResult Then

            Dim aResult As DataImportResult = CType(e.Result, DataImportResult)
            ' DoWork stores a DataImportResult only on its failure path, but a successful one is
            ' still reported as completed here.
            If Not aResult.IsSuccessful Then

                Dim aStringBuilder As New StringBuilder

                If aResult.ImportInformation Is Nothing Then

                    aStringBuilder.AppendLine("The import has failed for unknown reasons.")

                Else

                    aStringBuilder.AppendLine("The import has failed for the folowing reasons:")

                    ' Each entry becomes one line in the form "- Level: UserInformation".
                    For Each aResultInfoItem In aResult.ImportInformation

                        aStringBuilder.AppendLine($"- {aResultInfoItem.Level}: {aResultInfoItem.UserInformation}")

                    Next

                End If
                RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs(aStringBuilder.ToString, False, eMessageStyleToShowToUser.ShowMessageBox))

            Else

                RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Data import completed.", True, eMessageStyleToShowToUser.ShowMessageBox))

            End If

        Else

            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Data import completed.", True, eMessageStyleToShowToUser.ShowMessageBox))

        End If



        ' Raised after BackgroundProcessFinished in every outcome, and then the software state is
        ' set to idle and published.
        RaiseEvent ReadSessionType()

        Me.mySoftwareState = eSoftwareState.eIsIdle
        UpdateSoftwareState()
    End Sub

    ''' <summary>
    ''' Projects the competitor rows of one session into CarModel objects holding number, category
    ''' ID, team and manufacturer. ToList must run inside the Using because the LINQ query is
    ''' deferred and needs the context before it is disposed.
    ''' </summary>
    Private Function GetAllCarsFromASession(aSessionId As String) As List(Of CarModel)
        Using dbContext = BaseDatabaseInterface.GetDBContext(mySoftwareMode)
            Dim carList = From competitors In dbContext.CompetitorTables
                          Where competitors.SessionID = aSessionId
                          Select New CarModel() With {.Number = competitors.CompetitorNumber, .Category = competitors.CategoryID, .Team = competitors.Team, .Manufacturer = competitors.Manufacturer}
            Return carList.ToList
        End Using

    End Function

    ''' <summary>
    ''' Uses the same shutdown order as ImportData_MultipleFiles, but sets recovery mode on and
    ''' leaves RaceModeAuto unchanged. Argument array order is 0 file paths, 1 protocol ID.
    ''' </summary>
    Public Sub ImportEntryList(aFilePaths As String(), aProtocolID As Guid)

        If Me.myCommThread IsNot Nothing And Me.myCommProtocol IsNot Nothing Then

            EndCommunication()

        End If

        CarryOutReset()

        Me.myDatabaseInterface.StopTimer()
        StopScoreboardMessageProcessingThread()
        StopUIUpdateTimer()

        myDatabaseInterface.ClearDBSharedMem()

        ' ImportEntryList_RunWorkerFinished resets this flag.
        Me.myRecoveryMode = True
        Me.myEventBlockEnabled = False

        Dim aCommBackgroundWorker As New System.ComponentModel.BackgroundWorker
        aCommBackgroundWorker.WorkerSupportsCancellation = True
        aCommBackgroundWorker.WorkerReportsProgress = True

        AddHandler aCommBackgroundWorker.DoWork, AddressOf ImportEntryList_DoWork
        AddHandler aCommBackgroundWorker.ProgressChanged, AddressOf UpdateDatabaseRecoverProgress
        AddHandler aCommBackgroundWorker.RunWorkerCompleted, AddressOf ImportEntryList_RunWorkerFinished

        aCommBackgroundWorker.RunWorkerAsync(New Object() {aFilePaths, aProtocolID})

    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread with the array built in ImportEntryList: 0 file paths,
    ''' 1 protocol ID. The entry list goes into the current session, so no new session is started.
    ''' </summary>
    Private Sub ImportEntryList_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim aFilePaths As String() = CType(e.Argument(0), String())
        Dim aProtocolID As Guid = CType(e.Argument(1), Guid)

        Dim anEntryListImporter As BaseEntryListImporter = DataImportFactory.GetEntryListImporter(aProtocolID)
        ' Only the first path is imported, and an empty array throws IndexOutOfRangeException.
        Dim aTimingMessages As List(Of BaseTimingMessage) = anEntryListImporter.Importfile(aFilePaths(0))

        ' Unlike the file import, this path does not set BLOCK_UI_UPDATE_MESSAGES, clear the SQL
        ' statement queue or call FetchAndTryPushMessages.
        MassReadListOfMessages(aTimingMessages, CType(sender, System.ComponentModel.BackgroundWorker))
        Me.myDatabaseInterface.ProcessAllDataBaseTimingMessages(sender, e)

    End Sub

    ''' <summary>
    ''' Restarts the same services as the file-import handler. It neither raises ReadSessionType nor
    ''' changes the software state.
    ''' </summary>
    Private Sub ImportEntryList_RunWorkerFinished(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

        RefreshAllUIControls()
        Me.myRecoveryMode = False
        StartUIUpdateTimer()
        StartScoreboardMessageProcessingTimer()
        Me.myDatabaseInterface.StartTimer()

        ' An exception from DoWork arrives here as e.Error.
        If e.Error IsNot Nothing Then
            logger.Error(e.Error, "{8508E61B-CF33-4AA1-B33C-7899C2611C52}", "Exception thrown during entry list import.")
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("The entry list import has not completed successfully.  Please contact support to report the issue if this keeps happening.", False, eMessageStyleToShowToUser.ShowMessageBox))
        Else
            RaiseEvent BackgroundProcessFinished(Me, New BackgroundWorkerFinishedEventArgs("Entry list import completed.", True, eMessageStyleToShowToUser.ShowMessageBox))
        End If

    End Sub


    ''' <summary>
    ''' Stores the in-lap and out-lap ratios in RaceProjSettingsContainer, then forwards every value
    ''' with the current session ID as a string. The scoreboard call is not made under myLockObject.
    ''' </summary>
    Private Sub UpdateUserDefinedTrackInformation(
                                          aFuelOnlyCutOffTime As Double,
                                          aPitlaneNotAtStartFinish As Boolean,
                                          anAllowFirstLapAsBest As Boolean,
                                          anInLapRatio As Double,
                                          anOutLapRatio As Double,
                                          anUseDefaultMapAverageForExtrapolation As Boolean)

        Me.RaceProjSettingsContainer.InLapRatio = anInLapRatio
        Me.RaceProjSettingsContainer.OutLapRatio = anOutLapRatio

        Me.myDataScoreboard.UpdateUserDefinedTrackInformation(
                                                              aFuelOnlyCutOffTime,
                                                              Me.SessionInfo.CurrentSessionID.ToString,
                                                              aPitlaneNotAtStartFinish,
                                                              anAllowFirstLapAsBest,
                                                              anInLapRatio,
                                                              anOutLapRatio,
                                                              anUseDefaultMapAverageForExtrapolation)

    End Sub

    ''' <summary>
    ''' Sends neutral values: a cut-off of Double.MaxValue, all flags False and both ratios 1. The
    ''' ratios held in RaceProjSettingsContainer are left as they were.
    ''' </summary>
    Public Sub ClearUserDefinedTrackInformation()

        Me.myDataScoreboard.UpdateUserDefinedTrackInformation(Double.MaxValue,
                                                              Me.SessionInfo.CurrentSessionID.ToString,
                                                              False, False, 1, 1, False)

    End Sub


    ''' <summary>
    ''' Replaces the scoreboard's pit-threshold list while holding myLockObject.
    ''' </summary>
    Public Sub HandlePitThresholdLapTimeListChanged(aListOfPitThresholds As List(Of DataContainers.ManualPitStopDetectionThresholdItem))

        SyncLock Me.myLockObject

            Me.myDataScoreboard.SetPitThresholdList(aListOfPitThresholds)

        End SyncLock

    End Sub


    ''' <summary>
    ''' Forwards to the full overload with isCustomCategory False.
    ''' </summary>
    Public Overloads Function GetNewCar(carID As String,
                               carNumber As String,
                               categoryID As String,
                               categoryDesc As String,
                               teamName As String,
                               carMake As String,
                               aCurrentSessionID As Guid,
                               aCarColour As Color,
                               aReportName As String,
                               aLineStyle As eDashStyle,
                               initObject As CarDataItemInitializationObject
                               ) As CarDataItem

        Return GetNewCar(carID, carNumber, categoryID, categoryDesc, teamName, carMake, aCurrentSessionID, aCarColour, False, aReportName, aLineStyle, initObject)

    End Function

    Public Overloads Function GetNewCar(carID As String,
                                   carNumber As String,
                                   currentCategory As String,
                                   categoryDesc As String,
                                   teamName As String,
                                   carMake As String,
                                   aCurrentSessionID As Guid,
                                   aCarColour As Color,
                                   isCustomCategory As Boolean,
                                   aReportName As String,
                                   aLineStyle As eDashStyle,
                                   initObject As CarDataItemInitializationObject
                                   ) As CarDataItem

        ' Adds StatsSettingsContainer to the arguments. Creation is not done under myLockObject.
        Return myDataScoreboard.CreateCar(carID, carNumber, currentCategory, categoryDesc, teamName, carMake, aCurrentSessionID, Me.StatsSettingsContainer, aCarColour, isCustomCategory, aReportName, aLineStyle, initObject)

    End Function


    Public Sub HandleChampionshipParametersUIUpdateMessage(message As ChampionshipParametersUIUpdateMessage)

        ' Only the local container is updated here. The value reaches the scoreboard in a later
        ' clone of the container, such as the one HandleUpdatedManualStrategyParameterValues
        ' sends.
        Me.RaceProjSettingsContainer.FuelTyresInParallel = message.CanChangeTyresAndReFuelInParallel

    End Sub

    ''' <summary>
    ''' Writes the strategy values into RaceProjSettingsContainer outside the lock. It then passes
    ''' the result of Clone, not the container itself, to the scoreboard under myLockObject.
    ''' </summary>
    Public Sub HandleUpdatedManualStrategyParameterValues(
                                                          aStintLengthParameters As BrivoVik.Core.Definitions.DataContainers.StrategyParameterContainer(Of Integer),
                                                          anAverageLapTimes As BrivoVik.Core.Definitions.DataContainers.StrategyParameterContainer(Of Double),
                                                          aSafetyCarFuelConsumptionFactor As Double,
                                                          aLapTimeDegradation As BrivoVik.Core.Definitions.DataContainers.StrategyParameterContainer(Of Double),
                                                          aRefuelRates As BrivoVik.Core.Definitions.DataContainers.StrategyParameterContainer(Of Double),
                                                          aPitLaneTime As Double,
                                                          aTimeForTyreAndDriverChange As Double)

        Me.RaceProjSettingsContainer.UserEnteredStintLengths = aStintLengthParameters
        Me.RaceProjSettingsContainer.UserEnteredAverageLapTimes = anAverageLapTimes
        Me.RaceProjSettingsContainer.YellowFlagFuelConsumptionScalingFactor = aSafetyCarFuelConsumptionFactor
        Me.RaceProjSettingsContainer.LapTimeDegradation = aLapTimeDegradation
        Me.RaceProjSettingsContainer.UserEnteredRefuelRate = aRefuelRates
        Me.RaceProjSettingsContainer.PitLaneTime = aPitLaneTime
        Me.RaceProjSettingsContainer.TimeForTyreChange = aTimeForTyreAndDriverChange

        SyncLock Me.myLockObject

            Me.myDataScoreboard.UpdateRaceProjectionSettingsContainer(Me.RaceProjSettingsContainer.Clone)

        End SyncLock

    End Sub

    ''' <summary>
    ''' Forwards the technical pit stops to the scoreboard while holding myLockObject.
    ''' </summary>
    Public Sub UpdateTechnicalPitStopValues(technicalPitStops As List(Of TechnicalPitStop))

        SyncLock Me.myLockObject
            Me.myDataScoreboard.UpdateTechnicalPitStopValues(technicalPitStops)
        End SyncLock


    End Sub


End Class
