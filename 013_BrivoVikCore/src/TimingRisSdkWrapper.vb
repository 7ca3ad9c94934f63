' Converts timing data from two RIS client data sets into the program's timing messages and passes
' them on through SendMessages. CreateAndSynchronizeDataSets loads a track-information set and a
' session set, then picks the run to follow. InitializeSession sends event, session, track and
' entry-list messages for that run, then optional history ordered by elapsed time, then any stored
' results. After that, created and modified objects arrive through HandleCustomObjectCreated and
' HandleCustomObjectModified, which pass each object by type to a Process method. These methods
' share per-session state: the active run, the time-zone offset, session start ticks, the highest
' time of day seen, the track status and a per-car table that holds lap messages back until the
' car's next lap-counter crossing.
Imports System.Threading
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.CS
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports IndyCarDomain
Imports IndyCarSchema
Imports IndyCarSchema.Types
Imports IndyCarSchema.EnumTypes
Imports VALRAVIA.RIS

''' <summary>
''' Each SendMessages call labels its container with "V" plus _currentVersion plus "-Timing" and
''' passes True, so every path in this class sends its output the same way.
''' </summary>
Public Class TimingRisSdkWrapper
    Inherits BaseRisSdkWrapper

#Region "RIS Configuration and variables"
    ''' <summary>
    ''' Shared by all instances; the GUID-like strings passed to InfoExt and Error tag individual
    ''' log sites.
    ''' </summary>
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' Data set code looked up in CreateAndSynchronizeDataSets; it selects the data set that holds
    ''' runs, laps, crossings, results and entry data.
    ''' </summary>
    Private _targetDataSetName As String = ""
    ''' <summary>
    ''' Holds the session objects (events, runs, competitors, laps, crossings, messages, flags,
    ''' results). It is Nothing until CreateAndSynchronizeDataSets finds both data sets.
    ''' </summary>
    Private _clientDataSet As VALRAVIA.RIS.Sdk.ClientDataSet
    ''' <summary>
    ''' Holds the track objects (tracks, track solutions, sections, loops, track temperatures,
    ''' weather, heartbeats) from the data set with code "Track Information".
    ''' </summary>
    Private _trackClientDataSet As VALRAVIA.RIS.Sdk.ClientDataSet
    ''' <summary>
    ''' Run that all Process methods filter on; objects whose RunId differs are ignored. It is
    ''' replaced in ProcessRun and in HandleFullSessionInformation.
    ''' </summary>
    Private _activeRun As Run = Nothing
    ''' <summary>
    ''' Track of the active session; IsOvalQualfying needs it together with _activeRun, so both must
    ''' be set before oval qualifying is detected.
    ''' </summary>
    Private _risTrack As Track = Nothing
    ''' <summary>
    ''' When empty, ProcessRun may switch to any newly active run; when set, the run is chosen once
    ''' by trimmed name and never switched automatically.
    ''' </summary>
    Private _targetSessionName As String = ""
    Private _readSessionHistory As Boolean = False
    ''' <summary>
    ''' Always True here, so after startup the only history gate is _readSessionHistory.
    ''' </summary>
    Private _allowReadHistory As Boolean = True
    ''' <summary>
    ''' Registered with speed trap sections in GetTrackMessages and fed every timed crossing in
    ''' ProcessLineCrossing; reset for each new session.
    ''' </summary>
    Private mySpeedTrapCalculator As New SpeedTrapCalculator()
    ''' <summary>
    ''' Maps loop Id to loop for the current session; rebuilt in HandleFullSessionInformation and
    ''' used to resolve LoopId on line crossings.
    ''' </summary>
    Private _loopIdLookup As New Dictionary(Of UInteger, [Loop])
    ''' <summary>
    ''' Set by GetTrackMessages when the track solution has no lap sections; ProcessLap then queues
    ''' an extra sector crossing on line "1".
    ''' </summary>
    Private myIsOneSectorTrack As Boolean = False
    ''' <summary>
    ''' True only when GetTrackMessages found both a "WI" and a "WO" section and could name both
    ''' loops below; it gates every PitCommitBlendMessage.
    ''' </summary>
    Private myHasPitCommitLines As Boolean = False
    Private myPitInCommitLine As String
    Private myPitOutBlendLine As String
#End Region

#Region "Track time and run time"
    ''' <summary>
    ''' Track time-zone offset in hours. ConvertTodToUtc and the UTC start-time formulas subtract
    ''' it, so a negative offset moves times later.
    ''' </summary>
    Private _timeZoneOffset As Double = 0
#End Region

    ''' <summary>
    ''' Initialized with the options in both constructors; reset for each session and asked for
    ''' extra sectors, speed traps and loop-crossing messages.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager()
    ''' <summary>
    ''' Only passed on to SessionInfoMessage in GetSessionInfoMessage.
    ''' </summary>
    Private _messageParser As IMessageParser

#Region "Constructor chain"
    ''' <summary>
    ''' This overload sets no host, credentials or target data set, so it only suits calling the
    ''' public Process and Handle methods directly.
    ''' </summary>
    Public Sub New(ByVal aMessageParser As IMessageParser, ByVal anOptions As CommunicationInterfaceOptions)
        myFeedManager.Initialize(anOptions, 0)
        _messageParser = aMessageParser
    End Sub

    Public Sub New(ByVal host As String,
                   ByVal username As String,
                   ByVal password As String,
                   ByVal targetDataSetName As String,
                   ByVal targetSessionName As String,
                   ByVal readSessionHistory As Boolean,
                   ByVal aMessageParser As IMessageParser,
                   ByVal anOptions As CommunicationInterfaceOptions)
        ' The base class receives the connection details and the label "Timing SDK"; the remaining
        ' arguments only configure this class.
        MyBase.New(host, username, password, "Timing SDK")
        _messageParser = aMessageParser
        _targetDataSetName = targetDataSetName
        _targetSessionName = targetSessionName
        _readSessionHistory = readSessionHistory

        myFeedManager.Initialize(anOptions, 0)
    End Sub
#End Region

#Region "State Changes and New Data Sets"
    ''' <summary>
    ''' Builds the complete session snapshot for _activeRun from both data sets and sends it, then
    ''' history and results. The caller must set _activeRun before the call, and both data sets must
    ''' be loaded.
    ''' </summary>
    Private Sub InitializeSession(ByVal allowReadHistory As Boolean, ByVal version As Integer)
        ' SingleOrDefault throws when two events share the Id; when none matches, the method logs
        ' and returns before anything is sent.
        Dim thisEvent As [Event] = _clientDataSet.All(Of [Event]).SingleOrDefault(Function(x) x.Item2.Id = _activeRun.EventId).Item2
        If thisEvent Is Nothing Then
            logger.InfoExt("{D0C866C0-8F70-4143-8115-5CFB4CB26E9A}", $"RIS: Could not find event {_activeRun.EventId} for run {_activeRun.Id}")
            Return
        End If

        Dim runTrackSolution = _trackClientDataSet.All(Of TrackSolution).SingleOrDefault(Function(x) x.Item2.Id = _activeRun.TrackSolutionId).Item2
        If runTrackSolution Is Nothing Then
            logger.InfoExt("{F472143C-BD5F-436E-B271-C7949604A264}", $"RIS: Could not find track solution {_activeRun.TrackSolutionId} for run {_activeRun.Id}")
            Return
        End If

        ' Drivers, entrants and teams are taken across the whole data set, not only the run;
        ' GetEntryListMessages later matches them to competitors by Id.
        Dim thisDriverList As IEnumerable(Of Driver) = _clientDataSet.All(Of Driver).Select(Function(x) x.Item2)
        Dim thisEntrantList As IEnumerable(Of Entrant) = _clientDataSet.All(Of Entrant).Select(Function(x) x.Item2)
        Dim thisTeamList As IEnumerable(Of Team) = _clientDataSet.All(Of Team).Select(Function(x) x.Item2)
        Dim track = _trackClientDataSet.All(Of Track).FirstOrDefault(Function(x) x.Item2.Id = runTrackSolution.TrackId).Item2
        ' Only sections of this track solution are kept, deduplicated first by Id and then by Name
        ' with the first item winning. For example, sections "S1"(Id 4), "S1"(Id 9) and "S2"(Id 5)
        ' reduce to "S1"(Id 4) and "S2"(Id 5).
        Dim sections = _trackClientDataSet.All(Of Section).Where(Function(x) x.Item2.TrackSolutionId = runTrackSolution.Id).Select(Function(x) x.Item2).GroupBy(Function(x) x.Id).Select(Function(g) g.First()).GroupBy(Function(x) x.Name).Select(Function(g) g.First())
        ' Loops are not filtered by track solution, only deduplicated by Id and then by Name.
        ' Unique Ids matter because HandleFullSessionInformation adds them to a dictionary keyed
        ' by Id.
        Dim loops = _trackClientDataSet.All(Of [Loop]).Select(Function(x) x.Item2).GroupBy(Function(x) x.Id).Select(Function(g) g.First()).GroupBy(Function(x) x.Name).Select(Function(g) g.First())
        Dim competitors = _clientDataSet.All(Of Competitor).Where(Function(x) x.Item2.RunId.HasValue AndAlso x.Item2.RunId.Value = _activeRun.Id).Select(Function(x) x.Item2)
        Dim receiveTime As DateTime = DateTime.Now
        Dim fullSessionInformation As New FullSessionInformation(_activeRun, runTrackSolution, thisEvent, competitors.ToList, thisDriverList.ToList, thisEntrantList.ToList, thisTeamList.ToList, track, sections.ToList, loops.ToList)
        ' This call resets all per-session state and fills the car table. It must run before the
        ' history below, because ProcessLap drops laps for cars not in that table.
        Dim timingMessages As BaseTimingMessage() = HandleFullSessionInformation(fullSessionInformation, receiveTime)
        SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(timingMessages, fullSessionInformation, receiveTime), True)

        ' History is replayed only on the first initialization path and when the constructor asked
        ' for it; ProcessRun passes True as well, so a run switch also replays history.
        If allowReadHistory AndAlso _readSessionHistory Then
            'read history : laps, linecrossings, racecontrol messages, flags
            Dim laps As IEnumerable(Of Lap) = _clientDataSet.All(Of Lap).Where(Function(x) x.Item2.RunId = _activeRun.Id).Select(Function(x) x.Item2)
            Dim lineCrossings As IEnumerable(Of LineCrossing) = _clientDataSet.All(Of LineCrossing).Where(Function(x) x.Item2.RunId = _activeRun.Id).Select(Function(x) x.Item2)
            Dim messages As IEnumerable(Of IndyCarSchema.Types.Message) = _clientDataSet.All(Of IndyCarSchema.Types.Message).Where(Function(x) x.Item2.RunId = _activeRun.Id).Select(Function(x) x.Item2)
            Dim flags As IEnumerable(Of Flag) = _clientDataSet.All(Of Flag).Where(Function(x) x.Item2.RunId = _activeRun.Id).Select(Function(x) x.Item2)
            ' Weather stays Nothing when no session start is known, and GetOrderedCrossingMessages
            ' then adds no weather.
            Dim weatherItems As IEnumerable(Of Weather) = Nothing
            If _sessionStartTimeTicks > 0 Then
                weatherItems = _trackClientDataSet.All(Of Weather).Select(Function(x) x.Item2).ToList
                ' Converts the local session start into UTC ticks: offset hours times 3600 seconds
                ' times 10,000,000 ticks. With an offset of -4 this subtracts -144,000,000,000
                ' ticks, which adds four hours.
                Dim sessionStartTimeTicksUtc As Long = _sessionStartTimeTicks - CLng(_timeZoneOffset * 3600 * 10000000.0)
                ' Weather time is turned into ticks since 1970-01-01 UTC before it is compared, so
                ' only samples from the session start on are replayed.
                weatherItems = weatherItems.Where(Function(x) x.MessageTime.UtcDateTime.Ticks - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks >= sessionStartTimeTicksUtc)
            End If


            ' All history sources are merged into one list sorted by elapsed time, so laps,
            ' crossings, flags, messages and weather replay in their real order through the same
            ' Process methods used for live data.
            Dim timeStampedMessageContainers As List(Of TimeStampedMessageContainer) = GetOrderedCrossingMessages(lineCrossings, laps, messages, weatherItems, flags)
            Dim msgs As New ReadHistoryResult(timeStampedMessageContainers.Select(Function(x) x.Message).ToList)
            ' Replayed line crossings pass isReadHistory True, so crossings marked Resend are kept
            ' here even though live handling drops them.
            Dim histMessages As IEnumerable(Of BaseTimingMessage) = GetTimingHistoryMessages(msgs, version)
            SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(histMessages, msgs, DateTime.Now), True)
        End If

        'Read past results: IndyCarSchema.Types.Results
        For Each result As Results In _clientDataSet.All(Of Results).Where(Function(x) x.Item2.RunId = _activeRun.Id).Select(Function(x) x.Item2)
            ' Each stored result for the run is sent in its own container, after the session and
            ' history messages, so positions and best laps reflect the latest stored state.
            SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(ProcessResults(result), result, DateTime.Now), True)
        Next result
    End Sub
    ''' <summary>
    ''' Returns Nothing for an Id not in _loopIdLookup rather than throwing.
    ''' </summary>
    Private Function GetLoopName(loopId As UInteger) As String
        Dim lp As [Loop] = Nothing
        If _loopIdLookup.TryGetValue(loopId, lp) = False Then
            Return Nothing
        Else
            Return lp.Name
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown loop Id; ProcessLineCrossing then drops the crossing.
    ''' </summary>
    Private Function GetLoop(loopId As UInteger) As [Loop]
        Dim lp As [Loop] = Nothing
        If _loopIdLookup.TryGetValue(loopId, lp) = False Then
            Return Nothing
        Else
            Return lp
        End If
    End Function

    ''' <summary>
    ''' Resets all per-session state and builds the opening messages for a session: event and
    ''' session info, then track layout, then entry list. Its order matters: the offset must be set
    ''' before the session info uses it, the pit-commit and one-sector flags are cleared before
    ''' GetTrackMessages may set them again, and the car table is cleared before the entry list
    ''' fills it.
    ''' </summary>
    Public Function HandleFullSessionInformation(ByVal fullSessionInformation As FullSessionInformation, ByVal receiveTime As DateTime) As BaseTimingMessage()
        ' Track status restarts at SoftRed; it changes only when a run, lap or flag-state
        ' conversion yields a value.
        _runTrackStatus = eTrackStatus.SoftRed
        myFeedManager.Reset()
        mySpeedTrapCalculator.Reset()
        _loopIdLookup.Clear()
        myListOfCars.Clear()
        myIsOneSectorTrack = False
        myHasPitCommitLines = False
        _activeRun = fullSessionInformation.Run
        _risTrack = fullSessionInformation.Track
        For Each l As [Loop] In fullSessionInformation.Loops
            ' Dictionary.Add throws on a duplicate loop Id, so callers must pass unique Ids;
            ' InitializeSession deduplicates them first.
            _loopIdLookup.Add(l.Id, l)
        Next l
        ' A missing track leaves the offset at 0, so local times are then treated as UTC.
        _timeZoneOffset = 0
        If fullSessionInformation.Track IsNot Nothing Then
            _timeZoneOffset = fullSessionInformation.Track.TimeZoneOffset
        End If


        Dim ret As New List(Of BaseTimingMessage)
        ret.AddRange(GetEventSessionMessages(fullSessionInformation.Eventt, fullSessionInformation.Run, receiveTime))
        ret.Add(GetTrackMessages(fullSessionInformation.TrackSolution, fullSessionInformation.Sections, fullSessionInformation.Loops))

        Dim entryListInformation As New EntryListInformation(fullSessionInformation.Competitors, fullSessionInformation.Drivers, fullSessionInformation.Entrants, fullSessionInformation.Teams)
        ret.AddRange(GetEntryListMessages(entryListInformation))

        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' Handles objects newly created in either data set. Most types produce messages that go into
    ''' one container with the created object. An exception is logged, and whatever messages were
    ''' built before it are still sent.
    ''' </summary>
    Private Sub HandleCustomObjectCreated(ByVal identifier As String, ByVal type As Type, ByVal customObject As Object)
        Dim timingMessages As New List(Of BaseTimingMessage)
        Try
            ' Laps, crossings and live data always use _currentVersion, while history replay
            ' passes the version given to InitializeSession.
            If TypeOf customObject Is Lap Then
                timingMessages.AddRange(ProcessLap(CType(customObject, Lap), Me._currentVersion))
            ElseIf TypeOf customObject Is LineCrossing Then
                timingMessages.AddRange(ProcessLineCrossing(CType(customObject, LineCrossing), False, Me._currentVersion))
            ElseIf TypeOf customObject Is Weather Then
                timingMessages.AddRange(ProcessWeather(CType(customObject, Weather)))
            ElseIf TypeOf customObject Is IndyCarSchema.Types.Message Then
                timingMessages.AddRange(ProcessRaceControlMessage(CType(customObject, IndyCarSchema.Types.Message)))
            ElseIf TypeOf customObject Is Flag Then
                timingMessages.AddRange(ProcessFlag(CType(customObject, Flag)))
            ElseIf TypeOf customObject Is Competitor OrElse TypeOf customObject Is Driver Then
                Dim entryListMessages As (EntryListInformation, List(Of BaseTimingMessage))? = GetEntryListMessages()
                If Not entryListMessages.HasValue Then
                    Return
                Else
                    SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(entryListMessages.Value.Item2, entryListMessages.Value.Item1, DateTime.Now), True)
                End If
                Return
            End If
        Catch ex As Exception
            logger.Error(ex, "{94187721-5E7D-4630-ABA7-7985B30E2177}", $"Error processing message of type {[type]}")
        End Try
        SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(timingMessages, New CreatedCustomObject(customObject), DateTime.Now), True)
    End Sub

    ''' <summary>
    ''' Handles changed objects from either data set. A modified run can start a new session through
    ''' ProcessRun, and a heartbeat only moves the time of day forward. Even when no messages
    ''' result, a container with the modified object is still sent.
    ''' </summary>
    Private Sub HandleCustomObjectModified(ByVal identifier As String, ByVal type As Type, ByVal customObject As Object)

        Dim timingMessages As New List(Of BaseTimingMessage)

        Try
            ' Track temperatures are re-read from the whole data set and cached for the next
            ' weather message; the container is sent at once with an empty message list.
            If TypeOf customObject Is TrackTemperature Then
                Dim trackTemperatureInformation As TrackTemperatureInformation = ProcessTrackTemperature()
                SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(timingMessages, trackTemperatureInformation, DateTime.Now), True)
                Return
            ElseIf TypeOf customObject Is Run Then
                ' Passing True lets a newly active run with a different Id start a session, but
                ' only when no target session name was configured.
                timingMessages.AddRange(ProcessRun(CType(customObject, Run), True, DateTime.Now, Me._currentVersion))
            ElseIf TypeOf customObject Is Results Then
                timingMessages.AddRange(ProcessResults(CType(customObject, Results)))
            ElseIf TypeOf customObject Is HeartBeat Then
                ProcessHeartBeat(CType(customObject, HeartBeat))
            ElseIf TypeOf customObject Is Lap Then
                Dim l As Lap = CType(customObject, Lap)
                timingMessages.AddRange(HandleModifiedLap(l))
            End If
        Catch ex As Exception
            logger.Error(ex, "{B95ECBF0-6659-492D-AE73-7B77883EE321}", $"Error processing message of type {[type]}")
        End Try
        SendMessages($"V{_currentVersion}-Timing", New RISMessageContainer(timingMessages, New ModifiedCustomObject(customObject), DateTime.Now), True)
    End Sub

    ''' <summary>
    ''' Public entry point that works out the displayed lap number first; see GetAdjustedLapNumber.
    ''' </summary>
    Public Function HandleModifiedLap(ByVal lap As Lap) As List(Of BaseTimingMessage)
        Dim actualLapNumber As Integer = GetAdjustedLapNumber(lap)
        Return HandleModifiedLap(lap, actualLapNumber)
    End Function

    Private Function HandleModifiedLap(ByVal lap As Lap, adjustedLapNumber As Integer) As List(Of BaseTimingMessage)
        Dim ret As New List(Of BaseTimingMessage)
        ' Laps from other runs, or laps arriving before any run is active, produce no messages.
        If _activeRun Is Nothing OrElse Not lap.RunId = _activeRun.Id Then
            Return ret
        End If

        ' A deleted or inactive lap becomes a DeletedLapMessage with the adjusted lap number, no
        ' time of day (DateTime.MinValue) and the lap's elapsed seconds.
        If lap.LapState = LapState.Deleted OrElse lap.LapState = LapState.Inactive Then
            Dim deleteLap As New DeletedLapMessage(lap.CarNo, adjustedLapNumber, DateTime.MinValue, lap.ElapsedTime.TotalSeconds())
            ret.Add(deleteLap)
        End If

        Dim flagState As eTrackStatus? = ConvertFlagState(lap.FlagState)
        ' A lap under red marks the car's status Deleted. During oval qualifying ConvertFlagState
        ' returns Nothing for red, so this never fires there.
        If flagState.HasValue AndAlso flagState.Value = eTrackStatus.Red Then
            ret.Add(New CarStatusUpdateMessage(lap.CarNo, eCarStatus.Deleted))
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Shifts lap numbers by one outside races when the car's first crossing was not the SFP loop,
    ''' because TrySendBasicTimeCrossingMessageForAlternateTrackMap then counted an extra lap start.
    ''' For example, LapCount 5 gives 6 in practice for such a car, and 5 in a race or for a car not
    ''' yet in the table.
    ''' </summary>
    Public Function GetAdjustedLapNumber(ByVal lap As Lap) As Integer
        Dim thisCar As Car = Nothing
        If Not myListOfCars.TryGetValue(lap.CarNo, thisCar) Then
            Return CInt(lap.LapCount)
        ElseIf mySessionType <> eSessionType.Race AndAlso Not thisCar.FirstCrossingIsSFP Then
            Return CInt(lap.LapCount) + 1
        Else
            Return CInt(lap.LapCount)
        End If
    End Function

    ''' <summary>
    ''' Keeps _timeOfDayTicks as the highest value seen, so heartbeats never move back in time when
    ''' older laps or crossings arrive.
    ''' </summary>
    Private Sub UpdateTimeOfDay(ByVal ticks As Long)
        If ticks > _timeOfDayTicks Then
            _timeOfDayTicks = ticks
        End If
    End Sub

    ''' <summary>
    ''' Per-car state keyed by car number; filled from the entry list and on a car's first line
    ''' crossing, cleared for each new session.
    ''' </summary>
    Private myListOfCars As New Dictionary(Of String, Car)

    ''' <summary>
    ''' Tracks one car's lap-start state for non-race sessions and queues messages that are released
    ''' together at the car's next lap-counter crossing.
    ''' </summary>
    Private Class Car
        Public Property CarID As String
        ''' <summary>
        ''' Filled by ProcessLap and by the fallback crossing in
        ''' TrySendBasicTimeCrossingMessageForAlternateTrackMap; emptied when the car crosses a
        ''' lap-counter loop.
        ''' </summary>
        Public Property ExtraCrossingMessages As New List(Of BaseTimingMessage)
        ''' <summary>
        ''' UTC seconds of day of the last lap start; ProcessLineCrossing seeds it with the car's
        ''' first crossing.
        ''' </summary>
        Public Property TimeOfDayOfLastSFCrossing As Double? = Nothing
        ''' <summary>
        ''' Set once the car crosses a timing loop that is on track and is not a pit loop or
        ''' pit-commit line; until then SFP crossings do not produce lap times.
        ''' </summary>
        Public Property HasCrossedASectorOnTrack As Boolean = False
        Public Property FirstCrossingIsSFP As Boolean = False

        Public Sub New(ByVal aCarID As String)
            Me.CarID = aCarID
        End Sub

        ''' <summary>
        ''' Returns the seconds since the stored crossing and stores the new time. For example,
        ''' stored 100.0 and new 172.5 returns 72.5 and stores 172.5. With nothing stored it returns
        ''' Double.MaxValue and stores nothing; since ProcessLineCrossing seeds the value first, a
        ''' car's very first crossing returns 0.
        ''' </summary>
        Public Function HandleSFCrossing(ByVal sfCrossingTimeOfDay As Double) As Double
            If Not Me.TimeOfDayOfLastSFCrossing.HasValue Then
                Return Double.MaxValue
            Else
                Dim elapsedTime As Double = sfCrossingTimeOfDay - Me.TimeOfDayOfLastSFCrossing.Value
                Me.TimeOfDayOfLastSFCrossing = sfCrossingTimeOfDay
                Return elapsedTime
            End If
        End Function

    End Class

    ''' <summary>
    ''' Sent in every message label and passed as the version for live data. Because it is above 2,
    ''' GetTrackStatusForHeartbeatMessage turns live heartbeat status into SoftRed.
    ''' </summary>
    Private _currentVersion As Integer = 3

    ''' <summary>
    ''' Highest time of day seen from heartbeats, laps and crossings, in ticks; 0 means none yet,
    ''' and ProcessRun then sends no heartbeat.
    ''' </summary>
    Private _timeOfDayTicks As Long = 0
    ''' <summary>
    ''' Time of day of the last heartbeat sent by ProcessRun, used to send at most one such
    ''' heartbeat per 5 seconds of feed time.
    ''' </summary>
    Private _lastRunheartbeatMessageSendTime As Long = 0

    Public Sub ProcessHeartBeat(ByVal hb As HeartBeat)
        UpdateTimeOfDay(hb.TimeOfDay)
    End Sub

    ''' <summary>
    ''' Maps one stored or updated result row to championship points, position, push-to-pass, tyres,
    ''' tow, oval qualifying, live rank and laps-led messages. Rows for other runs, or rows arriving
    ''' with no active run, yield an empty array.
    ''' </summary>
    Public Function ProcessResults(ByVal results As Results) As BaseTimingMessage()
        Dim ret As New List(Of BaseTimingMessage)

        If _activeRun Is Nothing OrElse Not results.RunId = _activeRun.Id Then
            Return ret.ToArray()
        End If

        ret.Add(New ChampionshipPointsMessage(results.CarNo, CInt(results.Points.Entrant), CInt(results.Points.Driver)))

        If mySessionType = eSessionType.Race Then
            ' In a race, a TotalTime of 0 or Long.MaxValue means no time yet. If the rank then
            ' still equals the start position, the car is placed at its start position.
            If results.TotalTime = 0 OrElse results.TotalTime = Long.MaxValue Then
                If results.Rank = results.StartPosition Then
                    ret.Add(New PositionUpdateMessage(results.CarNo, CInt(results.StartPosition), CInt(results.StartPosition), False))
                End If
            End If
        End If

        ' Rows marked as towed get no push-to-pass or tyre messages.
        If Not results.Marker = TrackMarker.Tow Then
            If results.TotalTime < Long.MaxValue Then
                ' TotalTime goes to FromTicks as it is, while the tow, qualifying and best-lap
                ' times below are multiplied by 10 first.
                ret.Add(New PushToPassMessage(results.CarNo, TimeSpan.FromTicks(CLng(results.TotalTime)).TotalSeconds, CInt(results.Telemetry.OvertakeRemaining)))
            End If

            ' Unmatched tyre types stay "U"; the same letter is used for both tyre fields and all
            ' four corners.
            Dim tyreType As String = "U"
            Select Case results.Telemetry.TireType
                Case TireType.Alternate
                    tyreType = "A"
                Case TireType.Primary
                    tyreType = "P"
                Case TireType.Unknown
                    tyreType = "U"
                Case TireType.Wet
                    tyreType = "W"
            End Select

            Dim Tyre As New StintTyre(tyreType, tyreType, True)
            Dim TyreSet As New StintTyreSet(Tyre, Tyre, Tyre, Tyre)
            ret.Add(New StintTyresMessage(results.CarNo, TyreSet))
        End If


        If results.NonTow IsNot Nothing Then
            ' A tow rank of 0 sends a tow message with all values Nothing.
            If results.NonTow.Rank = 0 Then
                ret.Add(New BasicTowInformationMessage(results.CarNo, Nothing, Nothing, Nothing))
            Else
                ' Time times 10 gives ticks. For example, 41,250,000 becomes 412,500,000 ticks,
                ' which is 41.25 seconds.
                ret.Add(New BasicTowInformationMessage(results.CarNo, CInt(results.NonTow.Rank), CInt(results.NonTow.Lap), TimeSpan.FromTicks(CLng((CDbl(results.NonTow.Time)) * 10)).TotalSeconds()))
            End If
        End If

        If results.OvalQualifying IsNot Nothing Then
            ' need to handle the dh qualifying scenario
            Dim dhRank1 As Integer = CInt(results.Rank)
            ' Both DH ranks and statuses start from the overall rank and qualifying status;
            ' entries 1 and 2 of OvalDHQualifying override them one by one.
            Dim dhRank2 As Integer = CInt(results.Rank)
            Dim dhRank1Diff As Integer = 0
            Dim dhRank2Diff As Integer = 0

            Dim dhRank1Exit As String = results.OvalQualifying.Status.ToString
            Dim dhRank2Exit As String = results.OvalQualifying.Status.ToString
            ' Qualifying total times 10 gives ticks, and 0 is sent as Nothing rather than a time
            ' of zero.
            Dim qTime1 As Double? = TimeSpan.FromTicks(CLng((CDbl(results.OvalQualifying.TotalTime)) * 10)).TotalSeconds
            If qTime1 = 0 Then qTime1 = Nothing
            If results.OvalQualifying.OvalDHQualifying IsNot Nothing Then
                If results.OvalQualifying.OvalDHQualifying.ContainsKey(1) Then
                    Dim result = results.OvalQualifying.OvalDHQualifying(1)
                    dhRank1 = CInt(result.Rank)
                    dhRank1Exit = result.Status.ToString()
                    dhRank1Diff = CInt(result.Diff)
                End If

                If results.OvalQualifying.OvalDHQualifying.ContainsKey(2) Then
                    Dim result = results.OvalQualifying.OvalDHQualifying(2)
                    dhRank2 = CInt(result.Rank)
                    dhRank2Exit = result.Status.ToString()
                    dhRank2Diff = CInt(result.Diff)
                End If
            End If

            ' Lap times 0 to 4 come from the Times dictionary, and any missing index is sent as
            ' Nothing.
            Dim q As New IndyCarQualifyingMessage(results.CarNo,
                                                  dhRank1,
                                                  dhRank2,
                                                  GetOvalQualiTime(results.OvalQualifying.Times, 0),
                                                  GetOvalQualiTime(results.OvalQualifying.Times, 1),
                                                  GetOvalQualiTime(results.OvalQualifying.Times, 2),
                                                  GetOvalQualiTime(results.OvalQualifying.Times, 3),
                                                  GetOvalQualiTime(results.OvalQualifying.Times, 4),
                                                  qTime1,
                                                  dhRank1Diff,
                                                  dhRank2Diff,
                                                  dhRank1Exit,
                                                  dhRank2Exit,
                                                  1)
            ret.Add(q)
        End If

        Dim bestLapTime As Double? = Nothing
        ' A missing best lap or one equal to Long.MaxValue leaves bestLapTime Nothing; otherwise
        ' the value times 10 gives ticks.
        If results.BestLap?.Time IsNot Nothing AndAlso results.BestLap.Time < Long.MaxValue Then
            Dim t As TimeSpan = TimeSpan.FromTicks(CLng((Convert.ToInt64(results.BestLap.Time)) * 10))
            bestLapTime = t.TotalSeconds()
        End If

        Dim SpeedDiff As Double? = Nothing
        ' The gap to the car ahead (value times 10 ticks) fills both gap fields, and LiveRank
        ' fills both rank fields of the message.
        If results.LiveDiff?.Ahead IsNot Nothing Then
            Dim gapAhead = TimeSpan.FromTicks(CLng((results.LiveDiff.Ahead) * 10))
            SpeedDiff = gapAhead.TotalSeconds()
        Else
            SpeedDiff = Nothing
        End If
        Dim liveResult As New TimingFeedResultsMessage(results.CarNo, Convert.ToInt32(results.LiveRank), Convert.ToInt32(results.LiveRank), bestLapTime, SpeedDiff, SpeedDiff)
        ret.Add(liveResult)

        ' Laps led are sent only in races.
        If mySessionType = eSessionType.Race Then
            ret.Add(New LapsLedMessage(results.CarNo, CInt(results.LapsLed)))
        End If

        Return ret.ToArray()
    End Function


    ''' <summary>
    ''' Returns Nothing for a missing dictionary or index; otherwise the stored value times 10 gives
    ''' ticks, so 30,000,000 becomes 30 seconds.
    ''' </summary>
    Private Function GetOvalQualiTime(ByVal lapTimes As Dictionary(Of Integer, ULong), ByVal index As Integer) As Double?
        If lapTimes Is Nothing Then
            Return Nothing
        Else
            If lapTimes.ContainsKey(index) = False Then
                Return Nothing
            Else
                Return TimeSpan.FromTicks(CLng((CDbl(lapTimes(index))) * 10)).TotalSeconds()
            End If
        End If
    End Function

    Public ReadOnly Property SessionStartTimeTicks As Long
        Get
            Return _sessionStartTimeTicks
        End Get
    End Property

    ''' <summary>
    ''' Local start ticks shifted by the offset. For example, with offset -5, 18,000 seconds
    ''' (180,000,000,000 ticks) are added.
    ''' </summary>
    Public ReadOnly Property SessionStartTimeTicksUtc As Long
        Get
            Return _sessionStartTimeTicks - CLng(_timeZoneOffset * 3600 * 10000000.0)
        End Get
    End Property

    ''' <summary>
    ''' Local session start as ticks of time of day; 0 means unknown. It is set from
    ''' run.ElapsedStartTime and used as the reference for elapsed times of flags, messages and
    ''' history.
    ''' </summary>
    Private _sessionStartTimeTicks As Long = 0

    ''' <summary>
    ''' Handles a run update: it may switch sessions, refreshes session info when the start time
    ''' changes, and emits a throttled heartbeat with remaining time, elapsed time, UTC time of day
    ''' and flag time totals. Runs other than the active one only take part in the switch check.
    ''' </summary>
    Public Function ProcessRun(ByVal run As Run, ByVal allowStartNewSession As Boolean, ByVal messageTime As DateTime, ByVal version As Integer) As BaseTimingMessage()
        Dim messages As New List(Of BaseTimingMessage)
        Try
            ' An automatic switch needs permission from the caller, no configured target session
            ' name, an active run and a different Id from the current one; InitializeSession then
            ' resends the full snapshot.
            If allowStartNewSession AndAlso String.IsNullOrEmpty(_targetSessionName) AndAlso run.Active Then
                If _activeRun Is Nothing OrElse _activeRun.Id <> run.Id Then
                    _activeRun = run
                    InitializeSession(True, version)
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "{19DBFCDA-617E-4223-9F77-90679B424085}", "Error processing the Run")
        End Try

        If _activeRun Is Nothing Then
            Return messages.ToArray()
        ElseIf Not run.Id = _activeRun.Id Then
            Return messages.ToArray()
        Else
            _activeRun = run

            ' Session info is resent only when a positive start time differs from the known one,
            ' and the stored start changes before the message is built because
            ' GetSessionInfoMessage reads it.
            If (run.ElapsedStartTime > 0) AndAlso Not run.ElapsedStartTime = _sessionStartTimeTicks Then
                _sessionStartTimeTicks = run.ElapsedStartTime
                messages.Add(GetSessionInfoMessage(run, messageTime))
            End If

            If _timeOfDayTicks = 0 Then
                Return messages.ToArray()
            ElseIf (TimeSpan.FromTicks(_timeOfDayTicks) - TimeSpan.FromTicks(_lastRunheartbeatMessageSendTime)).TotalSeconds < 5 Then
                Return messages.ToArray()
            Else
                _lastRunheartbeatMessageSendTime = _timeOfDayTicks
                Dim elapsedTicks As Long = _timeOfDayTicks - run.ElapsedStartTime
                Dim elapsedTime As Double = TimeSpan.FromTicks(elapsedTicks).TotalSeconds()
                ' Elapsed time is sent as 0 when the run has no start or when the difference
                ' exceeds two days, which covers a start from a different day.
                If run.ElapsedStartTime = 0 OrElse
                    (TimeSpan.FromTicks(elapsedTicks).TotalDays > 2) Then
                    elapsedTime = 0
                End If

                Dim FlagGreenTimeSeconds As Double = 0
                Dim FlagYellowTimeSeconds As Double = 0
                Dim FlagRedTimeSeconds As Double = 0

                If run.FlagTotalTime IsNot Nothing Then
                    ' A flag total of Long.MaxValue means no time and stays 0.
                    If (run.FlagTotalTime.Green < Long.MaxValue) Then
                        FlagGreenTimeSeconds = TimeSpan.FromTicks(run.FlagTotalTime.Green).TotalSeconds
                    End If
                    If (run.FlagTotalTime.Yellow < Long.MaxValue) Then
                        FlagYellowTimeSeconds = TimeSpan.FromTicks(run.FlagTotalTime.Yellow).TotalSeconds
                    End If
                    If (run.FlagTotalTime.Red < Long.MaxValue) Then
                        FlagRedTimeSeconds = TimeSpan.FromTicks(run.FlagTotalTime.Red).TotalSeconds
                    End If
                End If

                Dim runTimeRemainingSeconds As Double = 0
                ' A TimeToGo of Long.MaxValue means unknown and is sent as 0 seconds remaining.
                If (run.TimeToGo < Long.MaxValue) Then
                    runTimeRemainingSeconds = TimeSpan.FromTicks(Convert.ToInt64(run.TimeToGo)).TotalSeconds
                End If

                ' Flag states that convert to Nothing keep the previous track status.
                Dim statusFromStatusMessagee = ConvertFlagState(run.CurrentFlagState)
                If statusFromStatusMessagee.HasValue Then
                    _runTrackStatus = statusFromStatusMessagee.Value
                End If

                ' The -1 is passed for the second heartbeat field, and the time of day is sent as
                ' UTC seconds.
                messages.Add(New HeartbeatMessage(GetTrackStatusForHeartbeatMessage(_runTrackStatus, version), -1, runTimeRemainingSeconds, elapsedTime, ConvertTodToUtc(TimeSpan.FromTicks(_timeOfDayTicks).TotalSeconds), FlagGreenTimeSeconds, FlagYellowTimeSeconds, FlagRedTimeSeconds))
                Return messages.ToArray()
            End If
        End If
    End Function

    ''' <summary>
    ''' Versions 2 and below pass the status through; later versions always report SoftRed.
    ''' </summary>
    Private Function GetTrackStatusForHeartbeatMessage(trackStatus As eTrackStatus, version As Integer) As eTrackStatus
        If version <= 2 Then
            Return trackStatus
        Else
            Return eTrackStatus.SoftRed
        End If
    End Function

    ''' <summary>
    ''' Replays history objects in the order given, through the same Process methods as live data;
    ''' crossings use isReadHistory True so resent crossings are kept. Objects of other types are
    ''' skipped.
    ''' </summary>
    Public Function GetTimingHistoryMessages(ByVal readHistoryResult As ReadHistoryResult, ByVal version As Integer) As IEnumerable(Of BaseTimingMessage)
        Dim msgs As New List(Of BaseTimingMessage)
        For Each o In readHistoryResult.Messages
            If TypeOf o Is Lap Then
                msgs.AddRange(ProcessLap(CType(o, Lap), version))
            ElseIf TypeOf o Is LineCrossing Then
                msgs.AddRange(ProcessLineCrossing(CType(o, LineCrossing), True, version))
            ElseIf TypeOf o Is IndyCarSchema.Types.Message Then
                msgs.AddRange(ProcessRaceControlMessage(CType(o, IndyCarSchema.Types.Message)))
            ElseIf TypeOf o Is Weather Then
                msgs.AddRange(ProcessWeather(CType(o, Weather)))
            ElseIf TypeOf o Is Flag Then
                msgs.AddRange(ProcessFlag(CType(o, Flag)))
            End If
        Next o
        Return msgs.ToArray()
    End Function

    Private _runTrackStatus As eTrackStatus = eTrackStatus.SoftRed
    Private myLastTrackTemperatures As List(Of TrackLineTemperatureItem)
    Private carToFocus As String = "10"

    ''' <summary>
    ''' For monitoring, we only use the cached values here
    ''' </summary>
    ''' <returns></returns>
    Public Function ProcessTrackTemperature() As TrackTemperatureInformation
        ' Returns Nothing before the data sets are loaded; otherwise it reads every temperature
        ' ordered by LoopId and refreshes the cache.
        If _trackClientDataSet Is Nothing Then
            Return Nothing
        Else
            Dim orderedTrackTemperatures As List(Of TrackTemperature) = _trackClientDataSet.All(Of TrackTemperature).Select(Function(x) x.Item2).OrderBy(Function(x) x.LoopId).ToList()
            Dim trackTemperatureInformation As New TrackTemperatureInformation(orderedTrackTemperatures)
            ProcessTrackTemperature(trackTemperatureInformation)
            Return trackTemperatureInformation
        End If
    End Function

    ''' <summary>
    ''' Divides each reading by 10 and caches the list for ProcessWeather. An empty input keeps the
    ''' previous cache instead of clearing it.
    ''' </summary>
    Public Sub ProcessTrackTemperature(ByVal trackTemperatureInformation As TrackTemperatureInformation)
        Dim trackTemperatures As New List(Of TrackLineTemperatureItem)
        For Each item In trackTemperatureInformation.TrackTemperatures
            trackTemperatures.Add(New TrackLineTemperatureItem(item.LoopName, Convert.ToDouble(item.Temperature) / 10))
        Next item
        If trackTemperatures.Count = 0 Then Return
        myLastTrackTemperatures = trackTemperatures
    End Sub

    ''' <summary>
    ''' Builds lap messages for a car. Only a heartbeat is returned at once; the time-crossing and
    ''' lap-result messages are queued on the car and sent at its next lap-counter crossing, so they
    ''' follow the crossing that ends the lap.
    ''' </summary>
    Public Function ProcessLap(ByVal lap As Lap, ByVal version As Integer) As BaseTimingMessage()
        Dim ret As New List(Of BaseTimingMessage)
        If _activeRun Is Nothing OrElse Not _activeRun.Id = lap.RunId Then
            Return ret.ToArray()
        End If

        ' LapTime times 10 gives ticks. For example, 72,345,600 becomes 72.3456 seconds.
        Dim lapTimeSeconds As Double = TimeSpan.FromTicks(CLng((CDbl(lap.LapTime)) * 10)).TotalSeconds

        ' Crossing time of day is the lap's entry time plus its lap time. An entry at 36,000 s
        ' with a 72.3456 s lap crosses at 36,072.3456 s local time.
        Dim lapCrossingTimeOfDay = TimeSpan.FromTicks(lap.EntryTime).Add(TimeSpan.FromSeconds(lapTimeSeconds))
        Dim elapsedTime As Double = lapCrossingTimeOfDay.TotalSeconds
        Dim lineCrossingTimeUtc As Double = ConvertTodToUtc(elapsedTime)
        Dim elapsedLapTime As Double = GetElapsedTime(lap.ElapsedTime.TotalSeconds, elapsedTime)
        ' Laps for cars not in the table are dropped; cars join it from the entry list or on their
        ' first line crossing.
        If Not myListOfCars.ContainsKey(lap.CarNo) Then
            Return ret.ToArray()
        End If

        Dim thisCar As Car = myListOfCars(lap.CarNo)

        UpdateTimeOfDay(lapCrossingTimeOfDay.Ticks) 'update time of day with the lap end time (as we use this to set the heartbeat messages)

        Dim flagState As eTrackStatus? = ConvertFlagState(lap.FlagState)
        If flagState.HasValue Then
            _runTrackStatus = flagState.Value
        End If

        'heartbeat message with elapsed time
        ret.Add(New HeartbeatMessage(GetTrackStatusForHeartbeatMessage(_runTrackStatus, version), -1, -1, elapsedLapTime, lineCrossingTimeUtc))

        Dim r As New LaptimeResultsUpdateMessage(lap.CarNo, GetAdjustedLapNumber(lap), lapTimeSeconds, -1, -1, elapsedLapTime)

        'Create time stamp messages
        Dim stamp As New BasicTimeCrossingMessage(lap.CarNo, lapTimeSeconds, elapsedLapTime, lap.Pit, False, lineCrossingTimeUtc)

        ' On a one-sector track, the lap also queues a sector crossing on line "1" with the lap
        ' time, ahead of the time stamp.
        If myIsOneSectorTrack Then
            Dim oneSectorLine As New AdvSectorTimeLineCrossing(lap.CarNo, "1", lineCrossingTimeUtc, lapTimeSeconds, True, elapsedLapTime, False)
            thisCar.ExtraCrossingMessages.AddRange(New BaseTimingMessage() {oneSectorLine, stamp})
        Else
            thisCar.ExtraCrossingMessages.AddRange(New BaseTimingMessage() {stamp})
        End If

        ' In oval qualifying the lap-result message is not queued; only the time stamp is.
        If Not IsOvalQualfying() Then
            thisCar.ExtraCrossingMessages.Add(r)
        End If

        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' True only when the run is oval qualifying and the track is an oval; it is False while either
    ''' is still unknown.
    ''' </summary>
    Private Function IsOvalQualfying() As Boolean
        If _activeRun Is Nothing OrElse _risTrack Is Nothing Then
            Return False
        Else
            Return _activeRun.RunType = RunType.OvalQualifying AndAlso _risTrack.TrackType = TrackType.Oval
        End If
    End Function

    ''' <summary>
    ''' Local seconds of day to UTC: 50,400 (14:00) with offset -5 gives 68,400 (19:00). The result
    ''' is not wrapped, so it can fall below 0 or exceed one day.
    ''' </summary>
    Private Function ConvertTodToUtc(ByVal localTime As Double) As Double
        Return localTime - (_timeZoneOffset * 3600)
    End Function

    ''' <summary>
    ''' Turns a flag into one heartbeat timed from the session start. Unlike other paths it sends
    ''' the converted status without the version adjustment and without updating _runTrackStatus.
    ''' </summary>
    Public Function ProcessFlag(ByVal flag As Flag) As BaseTimingMessage()
        Dim ret As New List(Of BaseTimingMessage)
        If _activeRun Is Nothing OrElse Not flag.RunId = _activeRun.Id Then
            Return ret.ToArray()
        End If

        Dim localTime As Double = TimeSpan.FromTicks(flag.FlagStartTimeTicks).TotalSeconds
        ' With no known session start, elapsed time is the flag's full time of day.
        Dim elapsedTime As Double = TimeSpan.FromTicks(flag.FlagStartTimeTicks - _sessionStartTimeTicks).TotalSeconds

        Dim statusFromFlag = ConvertFlagState(flag.FlagState)
        ' Flag states that convert to Nothing (the FCY_VSC variants other than FCY_VSC itself, and
        ' red in oval qualifying) produce no message.
        If Not statusFromFlag.HasValue Then
            Return ret.ToArray()
        Else
            Dim hbm As New HeartbeatMessage(statusFromFlag.Value, -1, -1, elapsedTime, ConvertTodToUtc(localTime))
            ret.Add(hbm)
            Return ret.ToArray()
        End If
    End Function

    Public Function ProcessRaceControlMessage(ByVal message As IndyCarSchema.Types.Message) As BaseTimingMessage()
        Dim ret As New List(Of BaseTimingMessage)
        If _activeRun Is Nothing OrElse Not message.RunId = _activeRun.Id Then
            Return ret.ToArray()
        End If


        Dim localTime As Double = TimeSpan.FromTicks(message.MessageTime).TotalSeconds
        Dim timeOfDay As Double = ConvertTodToUtc(localTime)
        Dim messageString As String = message.MessageText

        Dim elapsedTime As Double = -1
        ' For a Long, Nothing equals 0, so this tests for an unknown session start and then sends
        ' -1 as elapsed time.
        If _sessionStartTimeTicks = Nothing Then
            elapsedTime = -1
        Else
            elapsedTime = (TimeSpan.FromTicks(message.MessageTime) - TimeSpan.FromTicks(_sessionStartTimeTicks)).TotalSeconds()
        End If

        ret.Add(New GeneralRaceControlMessage(messageString, elapsedTime, timeOfDay, False))
        Return ret.ToArray()

    End Function

    ''' <summary>
    ''' Sixteen compass labels in clockwise order, 22.5 degrees apart; their index gives the wind
    ''' angle.
    ''' </summary>
    Private Shared _windDirections As List(Of String) = {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", "WNW", "NW", "NNW"}.ToList()
    ''' <summary>
    ''' Builds one weather message from a sample plus the last cached track temperatures. It does
    ''' not check the run, so every sample from the track data set is forwarded.
    ''' </summary>
    Public Function ProcessWeather(ByVal weather As Weather) As BaseTimingMessage()
        Dim timingMessages As New List(Of BaseTimingMessage)

        ' (T - 32) * 5/9 is the Fahrenheit-to-Celsius formula; pressure and wind speed are scaled
        ' by the fixed factors below.
        Dim ambientTemperature As Double = (weather.AmbientTemperature - 32) * (5 / 9)

        Dim relativeHumidity As Double = weather.RelativeHumidity
        Dim airPressure As Double = weather.BarometricPressure * 3.38639

        Dim windSpeed As Double = weather.WindSpeed * 1.60934
        Dim sessionName As String = weather.Location
        Dim windDirection As Integer = ConvertWindDirection(weather.WindDirection)

        'Time is expected to be UNIX timestamp in millisecond integers, this is what we save to the database:
        Dim timeInMs As Double = ConvertDateTimeOffsetToUnixTimestamp(weather.MessageTime)

        ' We just gather the latest samples into one weather message.
        Dim trackTemperatures As List(Of TrackLineTemperatureItem) = Nothing
        Dim trackTemperatureAverage As Double? = Nothing

        If myLastTrackTemperatures IsNot Nothing Then
            ' A copy of the cache is sent with its average; with no cache both stay Nothing. An
            ' empty cache never occurs because ProcessTrackTemperature skips empty lists.
            trackTemperatures = myLastTrackTemperatures.ToList()
            trackTemperatureAverage = trackTemperatures.Average(Function(x) x.Value)
        End If

        ' The location text alone decides the pit-road flag, compared case-insensitively with two
        ' fixed names.
        Dim isPitRoadWeather As Boolean = String.Equals(sessionName, "pit cart", StringComparison.OrdinalIgnoreCase) OrElse
                                         String.Equals(sessionName, "weather api", StringComparison.OrdinalIgnoreCase)

        timingMessages.Add(New WeatherTSMessage(0, timeInMs, windSpeed, windDirection, ambientTemperature, airPressure, relativeHumidity, trackTemperatureAverage, trackTemperatures, sessionName, isPitRoadWeather))

        Return timingMessages.ToArray()
    End Function

    Private Function ConvertDateTimeOffsetToUnixTimestamp(time As DateTimeOffset) As Double
        Return time.UtcDateTime.GetUnixTimestampMillisecond()
    End Function

    ''' <summary>
    ''' Outside oval qualifying, the feed's elapsed time is used. In oval qualifying, elapsed time
    ''' is measured from the run's StartTime using the local time of day shifted by the offset.
    ''' Without a run and track it returns 0.
    ''' </summary>
    Private Function GetElapsedTime(lineCrossingTime As Double, lineCrossingTimeOfDay As Double) As Double
        If _activeRun Is Nothing OrElse _risTrack Is Nothing Then
            Return 0
        ElseIf IsOvalQualfying() Then
            Return lineCrossingTimeOfDay - _activeRun.StartTime - (_timeZoneOffset * 3600)
        Else
            Return lineCrossingTime
        End If
    End Function

    ''' <summary>
    ''' Core live path for one loop crossing: it emits heartbeat, loop, pit, telemetry, sector,
    ''' speed-trap and feed-manager messages, and releases the car's queued lap messages on
    ''' lap-counter loops. Crossings for other runs, crossings on unknown loops, and crossings
    ''' marked Resend outside history replay produce nothing.
    ''' </summary>
    Public Function ProcessLineCrossing(ByVal lineCrossing As LineCrossing, ByVal isReadHistory As Boolean, ByVal version As Integer) As BaseTimingMessage()
        Dim ret As New List(Of BaseTimingMessage)

        If _activeRun Is Nothing OrElse Not _activeRun.Id = lineCrossing.RunId OrElse (lineCrossing.Resend AndAlso Not isReadHistory) Then
            Return ret.ToArray()
        End If

        Dim localTime As Double = TimeSpan.FromTicks(lineCrossing.LineCrossingTimeTicks).TotalSeconds
        Dim lineCrossingTimeUTC As Double = ConvertTodToUtc(localTime)


        Dim elapsedTime As Double = GetElapsedTime(lineCrossing.ElapsedTime.TotalSeconds, localTime)

        Dim lineCrossingLoopInfo As [Loop] = GetLoop(lineCrossing.LoopId)
        If lineCrossingLoopInfo Is Nothing Then
            Return ret.ToArray()
        End If

        Dim loopName As String = lineCrossingLoopInfo.Name

        Dim car As Car = Nothing
        ' A car seen first on a crossing is added here, so ProcessLap accepts its later laps even
        ' without an entry-list record.
        If Not myListOfCars.TryGetValue(lineCrossing.CarNo, car) Then
            car = New Car(lineCrossing.CarNo)
            myListOfCars.Add(lineCrossing.CarNo, car)
        End If

        Dim trackStatus As eTrackStatus = eTrackStatus.SoftRed

        'if the Run-status or the flag-status has made the session redflagged, we keep sending soft red.
        'It should not reset to green for the time being
        If Not _runTrackStatus = eTrackStatus.Red Then
            Dim statusFromLc = ConvertFlagState(lineCrossing.TrackState)
            If statusFromLc.HasValue Then
                trackStatus = statusFromLc.Value
            End If
        End If


        Dim elapsedTimeForHearbeat As Double = elapsedTime
        ' Elapsed times over two days are sent as 0 in the heartbeat and loop messages, while the
        ' real value is still used below.
        If TimeSpan.FromSeconds(elapsedTime).TotalDays > 2 Then
            elapsedTimeForHearbeat = 0
        End If

        ret.Add(New HeartbeatMessage(GetTrackStatusForHeartbeatMessage(trackStatus, version), -1, -1, elapsedTimeForHearbeat, lineCrossingTimeUTC))
        ret.Add(New LoopCrossingMessage(lineCrossing.CarNo, loopName, lineCrossingTimeUTC, elapsedTimeForHearbeat, False, trackStatus))

        ' Seeds the lap-start time on the car's first crossing, so HandleSFCrossing never returns
        ' Double.MaxValue afterwards.
        If car.TimeOfDayOfLastSFCrossing Is Nothing Then
            car.TimeOfDayOfLastSFCrossing = lineCrossingTimeUTC
        End If

        ' Crossings with more than two days elapsed, with zero elapsed, or with a negative
        ' computed elapsed time only get an untimed sector crossing and the track-map step. They
        ' skip the time-of-day update, pit, telemetry, speed-trap and feed-manager messages.
        If lineCrossing.ElapsedTime.Days() > 2 OrElse lineCrossing.ElapsedTime.TotalSeconds = 0 OrElse elapsedTime < 0 Then
            ret.Add(New AdvSectorTimeLineCrossing(lineCrossing.CarNo, loopName, lineCrossingTimeUTC, -1, False, elapsedTimeForHearbeat, False, Not lineCrossing.IsInPit))
            TrySendBasicTimeCrossingMessageForAlternateTrackMap(lineCrossing, ret, lineCrossingTimeUTC, elapsedTimeForHearbeat, lineCrossingLoopInfo, car)
            Return ret.ToArray()
        End If

        UpdateTimeOfDay(lineCrossing.LineCrossingTimeTicks) 'update time of day with the lap end time (as we use this to set the heartbeat messages)

        'Pit messages
        If loopName = "PI" Then
            ret.Add(New PitInMessage(lineCrossing.CarNo, elapsedTime, lineCrossingTimeUTC))
        ElseIf loopName = "PO" Then
            ret.Add(New PitOutMessage(lineCrossing.CarNo, elapsedTime, -1, lineCrossingTimeUTC))
            If myHasPitCommitLines Then
                ret.Add(New PitCommitBlendMessage(lineCrossing.CarNo, ePitCommitAction.BlendOut, elapsedTime))
            End If
        Else 'For one of pit in/pit out
            ' Other loops are checked against the two commit-line names found by GetTrackMessages;
            ' a match sends PitCommit or ReleaseBrake.
            If myHasPitCommitLines Then
                If loopName = myPitInCommitLine Then
                    ret.Add(New PitCommitBlendMessage(lineCrossing.CarNo, ePitCommitAction.PitCommit, elapsedTime))
                ElseIf loopName = myPitOutBlendLine Then
                    ret.Add(New PitCommitBlendMessage(lineCrossing.CarNo, ePitCommitAction.ReleaseBrake, elapsedTime))
                End If
            End If
        End If

        ' Push-to-pass and tyre messages are sent only for crossings outside the pit, with the
        ' same tyre-letter mapping as ProcessResults.
        If Not lineCrossing.IsInPit Then
            ret.Add(New PushToPassMessage(lineCrossing.CarNo, elapsedTime, CInt(lineCrossing.Telemetry.OvertakeRemaining)))
            Dim tyreType As String = "U"
            Select Case lineCrossing.Telemetry.TireType
                Case TireType.Alternate
                    tyreType = "A"
                Case TireType.Primary
                    tyreType = "P"
                Case TireType.Unknown
                    tyreType = "U"
                Case TireType.Wet
                    tyreType = "W"
            End Select

            Dim Tyre As New StintTyre(tyreType, tyreType, True)
            Dim TyreSet As New StintTyreSet(Tyre, Tyre, Tyre, Tyre)
            ret.Add(New StintTyresMessage(lineCrossing.CarNo, TyreSet))
        End If

        ret.Add(New AdvSectorTimeLineCrossing(lineCrossing.CarNo, loopName, lineCrossingTimeUTC, -1, False, elapsedTime, False, Not lineCrossing.IsInPit))

        ' The calculator returns a result for each speed trap whose exit loop this crossing
        ' completes; the messages use the feed's elapsed seconds rather than the computed elapsed
        ' time.
        Dim speedTrapResults As List(Of SpeedTrapCalculatorResult) = mySpeedTrapCalculator.HandleTimelineCrossing(lineCrossing.CarNo, loopName, elapsedTime)
        For Each results As SpeedTrapCalculatorResult In speedTrapResults
            ret.Add(New SpeedTrapCrossingMessage(lineCrossing.CarNo, results.SpeedTrapName, results.Speed, -1, -1, lineCrossing.ElapsedTime.TotalSeconds, True))
        Next results

        ' The feed manager gets the session start as seconds of day and the UTC crossing time, and
        ' its messages are added unchanged.
        ret.AddRange(myFeedManager.ProcessExternalLoopCrossing(lineCrossing.CarNo, loopName, TimeSpan.FromTicks(_sessionStartTimeTicks).TotalSeconds, lineCrossingTimeUTC))

        ' Runs last so that messages queued for the lap are appended after this crossing's own
        ' messages.
        TrySendBasicTimeCrossingMessageForAlternateTrackMap(lineCrossing, ret, lineCrossingTimeUTC, elapsedTime, lineCrossingLoopInfo, car)
        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' SFP here means a loop that counts laps and lies in the pit.
    ''' </summary>
    Private Function IsSFP(ByVal looop As [Loop]) As Boolean

        Return looop.IsLapCounter AndAlso looop.IsInPit

    End Function
    ''' <summary>
    ''' For non-race sessions it decides when a lap starts: an SFP crossing after on-track running
    ''' gives a lap time, and a first SFP crossing before any on-track sector marks the car for
    ''' GetAdjustedLapNumber. For every session type, a lap-counter loop releases and clears the
    ''' car's queued messages.
    ''' </summary>
    Private Sub TrySendBasicTimeCrossingMessageForAlternateTrackMap(ByVal lineCrossing As LineCrossing,
                                                                    ByVal timingMessages As List(Of BaseTimingMessage),
                                                                    ByVal timeOfDayUtc As Double,
                                                                    ByVal elapsedSeconds As Double,
                                                                    ByVal looop As [Loop],
                                                                    ByVal carObject As Car)

        If Not Me.mySessionType = eSessionType.Race Then
            If IsSFP(looop) Then
                ' Example: a car leaves the pit, crosses track loops (which sets
                ' HasCrossedASectorOnTrack), then crosses SFP 95.2 s after the stored lap start,
                ' so a crossing with 95.2 s is added at once.
                If carObject.HasCrossedASectorOnTrack Then
                    timingMessages.Add(New BasicTimeCrossingMessage(lineCrossing.CarNo,
                                                                carObject.HandleSFCrossing(timeOfDayUtc),
                                                                elapsedSeconds,
                                                                lineCrossing.IsInPit,
                                                                False,
                                                                timeOfDayUtc))
                Else
                    carObject.FirstCrossingIsSFP = True
                End If
            Else
                ' Pit-in, pit-out and pit-commit loops, and any crossing inside the pit, do not
                ' count as on-track running.
                Dim IsPitLap As Boolean = looop.IsPitIn OrElse looop.IsPitOut
                Dim IsPitCommitLine As Boolean = myHasPitCommitLines AndAlso (looop.Name = myPitInCommitLine OrElse looop.Name = myPitOutBlendLine)
                If Not lineCrossing.IsInPit AndAlso Not IsPitLap AndAlso Not IsPitCommitLine Then carObject.HasCrossedASectorOnTrack = True
            End If
            ' If no lap message is queued for this lap, a lap-counter crossing other than SFP (which
            ' sent its own above) supplies a basic time crossing so the lap is not lost.
            If carObject.ExtraCrossingMessages.Any = False AndAlso looop.IsLapCounter AndAlso Not IsSFP(looop) AndAlso carObject.HasCrossedASectorOnTrack Then
                carObject.ExtraCrossingMessages.Add(New BasicTimeCrossingMessage(lineCrossing.CarNo,
                                                            carObject.HandleSFCrossing(timeOfDayUtc),
                                                            elapsedSeconds,
                                                            lineCrossing.IsInPit,
                                                            False,
                                                            timeOfDayUtc))
            End If
        End If

        ' Releases queued lap messages only at lap-counter loops. In races this is the only step
        ' here, so lap results follow the crossing that ends the lap.
        If looop.IsLapCounter Then
            timingMessages.AddRange(carObject.ExtraCrossingMessages)
            carObject.ExtraCrossingMessages.Clear()
        End If


    End Sub

    ''' <summary>
    ''' Gives every history object an elapsed time and returns them sorted by it, with SortValue
    ''' breaking ties. Crossings and laps use their own elapsed time, messages and flags are
    ''' measured from the local session start, and weather from the UTC start. raceControlMessages
    ''' and weatherItems may be Nothing; the other sequences are enumerated directly.
    ''' </summary>
    Private Function GetOrderedCrossingMessages(ByVal lineCrossings As IEnumerable(Of LineCrossing),
                                                ByVal laps As IEnumerable(Of Lap),
                                                ByVal raceControlMessages As IEnumerable(Of IndyCarSchema.Types.Message),
                                                ByVal weatherItems As IEnumerable(Of Weather),
                                                ByVal flags As IEnumerable(Of Flag)) As List(Of TimeStampedMessageContainer)
        Dim msgs As New List(Of TimeStampedMessageContainer)
        For Each lc As LineCrossing In lineCrossings
            msgs.Add(New TimeStampedMessageContainer(lc.ElapsedTime, lc))
        Next

        For Each lap As Lap In laps
            msgs.Add(New TimeStampedMessageContainer(lap.ElapsedTime, lap))
        Next

        If raceControlMessages IsNot Nothing Then
            For Each m As IndyCarSchema.Types.Message In raceControlMessages
                msgs.Add(New TimeStampedMessageContainer(TimeSpan.FromTicks(m.MessageTime - _sessionStartTimeTicks), m))
            Next
        End If

        Dim sessionStartTimeTicksUtc As Long = _sessionStartTimeTicks - CLng(_timeZoneOffset * 3600 * 10000000.0)
        If weatherItems IsNot Nothing Then
            For Each weather As Weather In weatherItems
                ' Weather time becomes ticks since 1970-01-01 UTC minus the UTC session start,
                ' matching the filter in InitializeSession.
                msgs.Add(New TimeStampedMessageContainer(TimeSpan.FromTicks(weather.MessageTime.UtcDateTime.Ticks - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks - sessionStartTimeTicksUtc), weather))
            Next
        End If

        For Each flag As Flag In flags
            msgs.Add(New TimeStampedMessageContainer(TimeSpan.FromTicks(flag.FlagStartTimeTicks - _sessionStartTimeTicks), flag))
        Next
        ' OrderBy is stable, so items with equal elapsed time and sort value keep the order in
        ' which they were added: crossings, laps, messages, weather, flags.
        Return msgs.OrderBy(Function(x) x.ElapsedTime).ThenBy(Function(x) x.SortValue).ToList()
    End Function

#End Region

#Region "Sending prepared messages"
    ''' <summary>
    ''' Sets the session type and the session start before building the session info, because
    ''' GetSessionInfoMessage reads both. A run without a positive start resets the start to 0.
    ''' </summary>
    Private Function GetEventSessionMessages(ByVal eventt As [Event], ByVal run As Run, ByVal messageTime As DateTime) As IEnumerable(Of BaseTimingMessage)
        mySessionType = ConvertRunType(run.RunType)
        Dim eventMessage = New EventMessage(eventt.Name, messageTime)

        _sessionStartTimeTicks = 0
        If run.ElapsedStartTime > 0 Then
            _sessionStartTimeTicks = run.ElapsedStartTime
        End If
        Dim sessionInfoMessage As SessionInfoMessage = GetSessionInfoMessage(run, messageTime)

        Return New List(Of BaseTimingMessage)() From {eventMessage, sessionInfoMessage}
    End Function

    ''' <summary>
    ''' Race runs measure length in laps, all other runs by distance. Code and Name are both the
    ''' trimmed run name, or empty when it is Nothing.
    ''' </summary>
    Private Function GetSessionInfoMessage(ByVal run As Run, ByVal messageTime As DateTime) As SessionInfoMessage
        Dim raceLengthMode As eRaceLengthMode = eRaceLengthMode.Distance
        'race length
        If run.RunType = RunType.Race Then
            raceLengthMode = eRaceLengthMode.Laps
        End If

        Dim Code As String = If(run.Name, "").Trim()
        Dim Name As String = If(run.Name, "").Trim()

        Dim sessionInfoMessage As New SessionInfoMessage(Code, Name, mySessionType, _messageParser, messageTime, CInt(run.FinishAtLap), Nothing, raceLengthMode)
        sessionInfoMessage.UTCOffset = _timeZoneOffset
        sessionInfoMessage.SessionTimeOfDayMode = eSessionTimeOfDayMode.UTCTimeOfDay
        ' The start is sent as UTC seconds of day, for example a local start of 36,000 s with
        ' offset -5 becomes 54,000 s.
        sessionInfoMessage.SessionStartTime = ConvertTodToUtc(TimeSpan.FromTicks(_sessionStartTimeTicks).TotalSeconds)
        Return sessionInfoMessage
    End Function

    ''' <summary>
    ''' Defaults to RoadQual until the first session sets it. Non-race values enable the lap-start
    ''' handling and the lap-number shift.
    ''' </summary>
    Private mySessionType As eSessionType = eSessionType.RoadQual

    ''' <summary>
    ''' Maps run types to session types; every type other than oval qualifying and race, road
    ''' qualifying included, becomes RoadQual.
    ''' </summary>
    Private Function ConvertRunType(ByVal runType As RunType) As eSessionType
        Select Case runType
            Case IndyCarSchema.EnumTypes.RunType.OvalQualifying
                Return eSessionType.OvalQual
            Case IndyCarSchema.EnumTypes.RunType.Race
                Return eSessionType.Race
            Case IndyCarSchema.EnumTypes.RunType.RoadCourseQualifying
                Return eSessionType.RoadQual
            Case Else
                'this happens for practice
                Return eSessionType.RoadQual
        End Select
    End Function


    ''' <summary>
    ''' Returns Nothing when the track status should stay unchanged; callers then keep their
    ''' previous or default status.
    ''' </summary>
    Private Function ConvertFlagState(ByVal flagState As FlagState) As eTrackStatus?
        Select Case flagState
            Case IndyCarSchema.EnumTypes.FlagState.Red
                If IsOvalQualfying() Then
                    Return Nothing 'we don't care about red flags during oval qualifying
                Else
                    Return eTrackStatus.Red
                End If
            Case IndyCarSchema.EnumTypes.FlagState.FCY_VSC_End
                Return Nothing 'do nothing
            Case IndyCarSchema.EnumTypes.FlagState.Green
                Return eTrackStatus.Green
            Case IndyCarSchema.EnumTypes.FlagState.FCY_VSC
                Return eTrackStatus.FullCourseYellow
            Case IndyCarSchema.EnumTypes.FlagState.Green_FCY_Start
                Return Nothing 'do nothing
            Case IndyCarSchema.EnumTypes.FlagState.Yellow
                Return eTrackStatus.Yellow
            Case IndyCarSchema.EnumTypes.FlagState.FCY_VSC_2Lap
                Return Nothing 'do nothing

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Unknown labels, including Nothing, give 0, the same as "N". Otherwise index times 22.5 is
    ''' rounded by CInt to even: "ESE" is index 5, and 112.5 becomes 112.
    ''' </summary>
    Private Function ConvertWindDirection(ByVal windDirection As String) As Integer
        Dim index As Integer = _windDirections.IndexOf(windDirection)
        If (index = -1) Then
            Return 0
        End If

        Return CInt(index * 22.5)
    End Function

    ''' <summary>
    ''' Builds the track layout message and, as side effects, sets the one-sector and pit-commit
    ''' state and registers speed traps with the calculator. Sectors come from lap sections in
    ''' Order; with none, the whole lap becomes sector "S1" on line "1".
    ''' </summary>
    Private Function GetTrackMessages(ByVal trackSolution As TrackSolution, ByVal sections As IEnumerable(Of Section), ByVal loops As IEnumerable(Of [Loop])) As BaseTimingMessage
        Dim Sectors As New List(Of SectorInfo)
        Dim SpeedTraps As New List(Of SpeedTrapInfo)
        Dim PassingSectors As New List(Of SectorInfo)
        Dim orderedSectionList = sections.OrderBy(Function(x) x.Order)
        Dim orderedLapSections = sections.Where(Function(x) x.LapSection = True).OrderBy(Function(x) x.Order)
        Dim orderedSpeedTrapSections = sections.Where(Function(x) x.UseSpeed = True).GroupBy(Function(x) x.Name).Select(Function(g) g.First()).OrderBy(Function(x) x.Order)
        ' Only loops outside the pit are listed as track loops.
        Dim loopList = loops.Where(Function(x) x.IsInPit = False).Select(Function(x) New LoopInfo(x.Name)).ToList()

        Dim trackCodeSuffix As String = ""

        If orderedLapSections.Any() Then
            For Each sec In orderedLapSections
                Dim entLoop As [Loop] = loops.FirstOrDefault(Function(lp) lp.Id = sec.EntryLoopId)
                Dim exLoop As [Loop] = loops.FirstOrDefault(Function(lp) lp.Id = sec.ExitLoopId)
                If entLoop Is Nothing Then
                    logger.InfoExt("{78319249-C829-4FAE-9019-C83FAE8C20BF}", $"RIS: Missing loop with Id {sec.EntryLoopId} for section {sec.Id}")
                End If

                If exLoop Is Nothing Then
                    logger.InfoExt("{C45E8911-F4B0-4C52-8FC1-66A306DFBD33}", $"RIS: Missing loop with Id {sec.ExitLoopId} for section {sec.Id}")
                End If

                ' A lap section is skipped, after logging, when either of its loops is missing;
                ' section lengths go through ConvertMilesToMeters.
                If entLoop IsNot Nothing AndAlso exLoop IsNot Nothing Then
                    Sectors.Add(New SectorInfo(sec.Name, entLoop.Name, exLoop.Name, CalculationHelpers.ConvertMilesToMeters(CDbl(sec.Length)), False, False))
                End If
            Next

            ' Pit-commit lines need sections starting with "WI" and "WO": the entry loop of the
            ' first "WI" section and the exit loop of the first "WO" section, taken by Order. If
            ' either loop name cannot be found, the feature is turned off again.
            If orderedSectionList.Any(Function(x) x.Name.StartsWith("WI")) AndAlso orderedSectionList.Any(Function(x) x.Name.StartsWith("WO")) Then
                myHasPitCommitLines = True
                myPitInCommitLine = loops.FirstOrDefault(Function(l) l.Id = orderedSectionList.First(Function(x) x.Name.StartsWith("WI")).EntryLoopId)?.Name
                myPitOutBlendLine = loops.FirstOrDefault(Function(l) l.Id = orderedSectionList.First(Function(x) x.Name.StartsWith("WO")).ExitLoopId)?.Name
                If String.IsNullOrEmpty(myPitInCommitLine) OrElse String.IsNullOrEmpty(myPitOutBlendLine) Then
                    myHasPitCommitLines = False
                End If
            End If
        Else
            myIsOneSectorTrack = True
            Dim OneSectorSec As New SectorInfo("S1", "1", "1", CalculationHelpers.ConvertMilesToMeters(CDbl(trackSolution.Length)), True, True)
            Sectors.Add(OneSectorSec)
        End If

        ' When the last sector does not end on loop "SF", "_alt" is appended to the track code
        ' sent with the message.
        If Sectors.Any() AndAlso Not Sectors.Last().EndTimeLine = "SF" Then
            trackCodeSuffix = "_alt"
        End If

        PassingSectors.AddRange(myFeedManager.GetSectors())
        SpeedTraps.AddRange(myFeedManager.GetSpeedTraps())

        'if usespeed, use the entry-and exit-loops and add them as speedtraps
        Dim speedTrapOffset = SpeedTraps.Count
        For Each sec In orderedSpeedTrapSections
            ' Sections whose entry or exit loop is missing are neither listed nor given to the
            ' calculator, so the indices stay consecutive.
            If loops.Any(Function(x) x.Id = sec.EntryLoopId) AndAlso loops.Any(Function(x) x.Id = sec.ExitLoopId) Then
                SpeedTraps.Add(New SpeedTrapInfo(sec.Name, speedTrapOffset))
                mySpeedTrapCalculator.AddSpeedTrap(loops.First(Function(l) l.Id = sec.EntryLoopId).Name, loops.First(Function(l) l.Id = sec.ExitLoopId).Name, sec.Name, CalculationHelpers.ConvertMilesToMeters(CDbl(sec.Length)))
                speedTrapOffset = speedTrapOffset + 1
            End If
        Next

        Dim sessionName = trackSolution.Name & trackCodeSuffix
        Dim messageBuilder As New AdvTrackInformationMessage(Sectors, New List(Of SectorInfo), New List(Of SectorInfo), SpeedTraps, PassingSectors, loopList, sessionName, CalculationHelpers.ConvertMilesToMeters(CDbl(trackSolution.Length)), 4, "SFP", False)
        Return messageBuilder
    End Function

    ''' <summary>
    ''' Rebuilds the entry list from the current data set for the active run, returning the source
    ''' lists with the messages; it returns Nothing with no active run.
    ''' </summary>
    Private Function GetEntryListMessages() As (EntryListInformation, List(Of BaseTimingMessage))?
        If _activeRun Is Nothing Then
            Return Nothing
        End If

        Dim driverList As IEnumerable(Of Driver) = _clientDataSet.All(Of IndyCarSchema.Types.Driver).Select(Function(x) x.Item2)
        Dim thisDriverList As List(Of Driver) = driverList.ToList()

        Dim entrantList As IEnumerable(Of Entrant) = _clientDataSet.All(Of IndyCarSchema.Types.Entrant).Select(Function(x) x.Item2)
        Dim thisEntrantList As List(Of Entrant) = entrantList.ToList()

        Dim teamList As IEnumerable(Of Team) = _clientDataSet.All(Of IndyCarSchema.Types.Team).Select(Function(x) x.Item2)
        Dim thisTeamList As List(Of Team) = teamList.ToList()

        Dim competitors = _clientDataSet.All(Of Competitor).Where(Function(x) x.Item2.RunId.HasValue AndAlso x.Item2.RunId.Value = _activeRun.Id).Select(Function(x) x.Item2)
        Dim competitorList As List(Of Competitor) = competitors.ToList()

        Dim entryListInformation As New EntryListInformation(competitorList, thisDriverList, thisEntrantList, thisTeamList)
        Return (entryListInformation, GetEntryListMessages(entryListInformation))
    End Function

    ''' <summary>
    ''' Sends competitor, class and driver messages for each competitor and adds any missing car to
    ''' the table. SingleOrDefault throws when two entrants or two drivers share an Id; a missing
    ''' entrant leaves team and engine empty.
    ''' </summary>
    Public Function GetEntryListMessages(ByVal entryListInformation As EntryListInformation) As List(Of BaseTimingMessage)
        Dim ret As New List(Of BaseTimingMessage)
        For Each competitor As Competitor In entryListInformation.Competitors
            Dim thisEntrant As Entrant = entryListInformation.Entrants.SingleOrDefault(Function(x) x.Id = competitor.EntrantId)
            Dim thisDriver As Driver = entryListInformation.Drivers.SingleOrDefault(Function(x) x.Id = competitor.DriverId)

            Dim teamName As String = ""
            Dim engineName As String = ""
            If thisEntrant IsNot Nothing Then
                Dim thisTeam = entryListInformation.Teams.FirstOrDefault(Function(x) x.Id = thisEntrant.TeamId)
                If thisTeam IsNot Nothing Then
                    teamName = thisTeam.Name
                End If

                engineName = thisEntrant.Engine
            End If

            ' Registering the car here lets ProcessLap accept its laps; existing cars keep their
            ' queued messages and lap state.
            If Not myListOfCars.ContainsKey(competitor.CarNo) Then myListOfCars.Add(competitor.CarNo, New Car(competitor.CarNo))
            ' One class message is sent per competitor, so a class shared by several cars is sent
            ' several times.
            ret.Add(New CompetitorMessage(competitor.CarNo, competitor.CarNo, 1, 10, competitor.Class, teamName, engineName))
            ret.Add(New ClassInformationMessage(competitor.Class, competitor.Class))
            If thisDriver IsNot Nothing Then
                ret.Add(New DriverMessage("", thisDriver.FirstName & " " & thisDriver.LastName, competitor.CarNo, True))
            Else
                ' Without a matching driver the name becomes "Driver" plus the car number, for
                ' example "Driver 27".
                ret.Add(New DriverMessage("", "Driver " & competitor.CarNo, competitor.CarNo, True))
            End If
        Next competitor
        Return ret
    End Function
#End Region

#Region "Start/Stop"
    ''' <summary>
    ''' Detaches the object handlers from both data sets before the base class stops, so no events
    ''' reach this class during or after shutdown.
    ''' </summary>
    Public Overrides Sub StopSdk()
        If _trackClientDataSet IsNot Nothing Then
            RemoveHandler _trackClientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
            RemoveHandler _trackClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If
        If _clientDataSet IsNot Nothing Then
            RemoveHandler _clientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
            RemoveHandler _clientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
        End If
        MyBase.StopSdk()
    End Sub
#End Region

#Region "Thread Targets"
    ''' <summary>
    ''' Finds the session and track-information data sets, synchronizes track types and then session
    ''' types, chooses the run, and subscribes to changes. If either data set is missing, nothing is
    ''' set up and no handlers are attached.
    ''' </summary>
    Protected Overrides Async Function CreateAndSynchronizeDataSets(ByVal dataSets As VALRAVIA.RIS.Sdk.Types.DataSet()) As Task
        Dim trackDataSet = dataSets.FirstOrDefault(Function(x) x.Code = _targetDataSetName)
        Dim trackInfoDataSet = dataSets.FirstOrDefault(Function(x) x.Code = "Track Information")
        If trackDataSet IsNot Nothing AndAlso trackInfoDataSet IsNot Nothing Then
            _clientDataSet = New VALRAVIA.RIS.Sdk.ClientDataSet(_timingSdk, trackDataSet.Identifier)
            _trackClientDataSet = New VALRAVIA.RIS.Sdk.ClientDataSet(_timingSdk, trackInfoDataSet.Identifier)
            Await Task.WhenAll(
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Track),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.TrackSolution),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Section),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Loop),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.TrackTemperature),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Weather),
                _trackClientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.HeartBeat)
                             )
            Await Task.WhenAll(
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Event),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Driver),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Competitor),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Entrant),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Team),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Run),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Results),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Lap),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.LineCrossing),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Message),
                _clientDataSet.SynchronizeAsync(Of IndyCarSchema.Types.Flag)
                             )
            ' Runs are ordered by start time, so the earliest active run, or the earliest run with
            ' the target name, is chosen.
            Dim orderedRuns = _clientDataSet.All(Of Run).OrderBy(Function(x) x.Item2.StartTimeAsDateTime())
            If String.IsNullOrEmpty(_targetSessionName) Then
                _activeRun = orderedRuns.Select(Function(x) x.Item2).FirstOrDefault(Function(x) x.Active)
            Else
                ' Names are compared after trimming and are case-sensitive; with a target name
                ' set, ProcessRun never switches runs.
                _activeRun = orderedRuns.Select(Function(x) x.Item2).FirstOrDefault(Function(x) If(x.Name, "").Trim() = _targetSessionName)
            End If

            ' Without a chosen run, the handlers still listen, so a later run update can start a
            ' session through ProcessRun when no target name is set.
            If _activeRun Is Nothing Then
                'no run defined yet. Listen to creation and modification events
                AddHandler _trackClientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
                AddHandler _trackClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
                AddHandler _clientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
                AddHandler _clientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
            Else
                ' The snapshot and history are sent before the handlers are attached, so live
                ' objects are handled only after them.
                InitializeSession(_allowReadHistory, _currentVersion)

                ' Listen to creation and modification events after initialization
                AddHandler _trackClientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
                AddHandler _trackClientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
                AddHandler _clientDataSet.OnCustomObjectCreated, AddressOf HandleCustomObjectCreated
                AddHandler _clientDataSet.OnCustomObjectModified, AddressOf HandleCustomObjectModified
            End If
        End If
    End Function

    ''' <summary>
    ''' True only when a run is chosen and currently flagged Active.
    ''' </summary>
    Public Function IsThereAnActiveRun() As Boolean
        Return _activeRun IsNot Nothing AndAlso _activeRun.Active = True
    End Function

#End Region

End Class
