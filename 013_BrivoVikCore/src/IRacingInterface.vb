' Translates the iRacing SDK into timing messages. Once StartInterface runs, an SdkWrapper raises
' session-info and telemetry events, and these become messages queued on the receiver passed to
' the constructor. Telemetry detects the session number and, when it changes, clears the track,
' car list and race-start state. The next session-info update then rebuilds the sector geometry
' and car roster and announces them. Later telemetry ticks compare each car's lap-distance
' fraction, pit-road flag, push-to-pass values and completed laps with the state stored on the
' car, and send pit, sector, line-crossing and lap messages only on change. Both handlers share
' _cars, _currentSessionNumber, _currentTrackDefinition and _isRace, and cars are matched to
' telemetry slots by the CarIndex set from the driver list.
Imports System.Globalization
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports Newtonsoft.Json
Imports System.Text.Json
Imports BeldeVel.Core.NETStandard.Logging
Imports iRacingSdkWrapper
Imports NLog

Public Class IRacingInterface
    Implements ICommunicationInterface

    Private Shared myProtocolID As Guid = Guid.Parse("{B1D65498-5305-41CD-A0AF-812FAB8924FF}")
    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    Private Shared _serializeSettings As New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.All}

    ''' <summary>
    ''' Set to Starting by StartInterface and to Stopped by StopInterface; ConnectionStatus reports
    ''' it.
    ''' </summary>
    Private _communicationInterfaceStatus As eCommunicationInterfaceStatus = eCommunicationInterfaceStatus.Stopped
    Private _tandSMessageReceiver As ITandSMessageRecevier
    Private _sdkWrapper As SdkWrapper

    ''' <summary>
    ''' Nullable so that the first telemetry tick always counts as a session change; until that
    ''' tick, session-info updates skip building the track definition.
    ''' </summary>
    Private _currentSessionNumber As Integer? = Nothing

    ''' <summary>
    ''' True when the current session's SessionType equals "race" ignoring case; only then are
    ''' session times offset by _raceStartTime.
    ''' </summary>
    Private _isRace As Boolean = False
    Private _hasRaceStarted As Boolean = False
    ''' <summary>
    ''' Session time at which racing started. In race sessions it is subtracted from each telemetry
    ''' session time, so messages carry times relative to the start.
    ''' </summary>
    Private _raceStartTime As Double = 0
    ''' <summary>
    ''' Nothing means the sector geometry must still be read; telemetry skips all per-car processing
    ''' until it is set.
    ''' </summary>
    Private _currentTrackDefinition As IRacingTrackDefinition = Nothing

    ''' <summary>
    ''' Cars of the current session, matched by car number in session-info updates and by CarIndex
    ''' in telemetry; cleared on each session change.
    ''' </summary>
    Private _cars As New List(Of IRacingCar)()

    Private myMessageParser As IMessageParser

    ''' <summary>
    ''' Only the receiver and parser are kept; anOptions is not stored.
    ''' </summary>
    Public Sub New(aTandSMessageReceiver As ITandSMessageRecevier, aMessageParser As IMessageParser, anOptions As CommunicationInterfaceOptions)
        _tandSMessageReceiver = aTandSMessageReceiver
        myMessageParser = aMessageParser
    End Sub

    Private ReadOnly Property ICommunicationInterface_MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return myMessageParser
        End Get
    End Property

    ''' <summary>
    ''' Builds a new one-item list on every read, from the current status with empty texts.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Dim result As New List(Of CommunicationInterfaceConnectionStatusChangedItem)
            result.Add(New CommunicationInterfaceConnectionStatusChangedItem(_communicationInterfaceStatus, "", ""))
            Return result
        End Get
    End Property

    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    ''' <summary>
    ''' Releasing the wrapper lets a later StartInterface create a fresh one.
    ''' </summary>
    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        _communicationInterfaceStatus = eCommunicationInterfaceStatus.Stopped
        If _sdkWrapper IsNot Nothing Then
            _sdkWrapper.Stop()
            _sdkWrapper = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True without waiting for the SDK to connect, and the status stays Starting.
    ''' </summary>
    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        _communicationInterfaceStatus = eCommunicationInterfaceStatus.Starting
        _sdkWrapper = New SdkWrapper()
        AddHandler _sdkWrapper.TelemetryUpdated, AddressOf HandleTelemetryUpdated
        AddHandler _sdkWrapper.SessionInfoUpdated, AddressOf HandleSessionInfoUpdated
        _sdkWrapper.Start()
        Return True
    End Function

    Private Sub HandleSessionInfoUpdated(sender As Object, e As SdkWrapper.SessionInfoUpdatedEventArgs)
        ' The track is built once per session: the telemetry handler supplies the session number
        ' and clears _currentTrackDefinition when the session changes, so this branch needs at
        ' least one telemetry tick first.
        If _currentTrackDefinition Is Nothing AndAlso _currentSessionNumber IsNot Nothing Then
            'Session id does not change when loading the track-map again
            'we could get the map if the track name changes, but let's first fixate the map
            Dim sectorsQuery = e.SessionInfo("SplitTimeInfo")("Sectors")

            Dim currentIndex As Integer = 0
            Dim currentSector As IRacingSectorDefinition
            Dim allSectors As New List(Of IRacingSectorDefinition)
            Dim tmpStartPercentageValue As String
            Dim tmpStartPercentage As Double
            ' Walks sector entries by SectorNum from 0 upward and stops at the first missing or
            ' non-numeric SectorStartPct, so only contiguously numbered sectors are read.
            While True
                tmpStartPercentageValue = sectorsQuery("SectorNum", currentIndex)("SectorStartPct").GetValue(Nothing)
                ' Invariant culture keeps the decimal point parsing the same whatever the machine
                ' locale.
                If String.IsNullOrEmpty(tmpStartPercentageValue) OrElse Not Double.TryParse(tmpStartPercentageValue, NumberStyles.Any, CultureInfo.InvariantCulture, tmpStartPercentage) Then
                    Exit While
                Else
                    currentSector = New IRacingSectorDefinition(currentIndex, $"S{currentIndex + 1}", tmpStartPercentage, 0)
                    allSectors.Add(currentSector)
                End If
                currentIndex += 1
            End While

            'fill in the end percentages
            For s As Integer = 0 To allSectors.Count - 2
                allSectors(s).SectorEndPercentage = allSectors(s + 1).SectorStartPercentage
            Next
            allSectors.Last().SectorEndPercentage = 1

            Dim trackName As String = e.SessionInfo("WeekendInfo")("TrackName").Value
            _currentTrackDefinition = New IRacingTrackDefinition(trackName, allSectors, e.SessionInfo("WeekendInfo")("TrackLength").Value)

            ' Picks the session entry whose SessionNum matches the number taken from telemetry.
            Dim currentSessionQuery = e.SessionInfo("SessionInfo")("Sessions")("SessionNum", _currentSessionNumber)
            Dim sessionName As String = currentSessionQuery("SessionName").Value
            Dim sessionType As String = currentSessionQuery("SessionType").Value
            _isRace = sessionType.ToLower() = "race"

            ' Every non-race session type is reported as practice.
            Dim myMessage As New SessionInfoMessage(sessionName, sessionName, IIf(_isRace, eSessionType.Race, eSessionType.Practice), myMessageParser, Date.Now)
            SendMessage(myMessage)

            Dim allSectorsForAdvTiming As New List(Of SectorInfo)
            Dim allSectorsVerboseStr As String = ""

            ' Each SectorInfo names its successor by index, with the last wrapping to 0; with 3
            ' sectors the successors are 1, 2 and 0.
            For Each s In _currentTrackDefinition.SectorDefinitions
                allSectorsVerboseStr &= $"{s.SectorName}: {s.SectorStartPercentage} --> {s.SectorEndPercentage};"
                'makes no sense yet
                allSectorsForAdvTiming.Add(New SectorInfo(s.SectorName, s.SectorIndex, (s.SectorIndex + 1) Mod _currentTrackDefinition.SectorDefinitions.Count, 1000, False, False))
            Next


            logger.InfoExt("{486C503D-AD27-4365-8382-9CD1F4F0ECCB}", $"Sector info for {_currentTrackDefinition.TrackName}: {allSectorsVerboseStr}")

            ' The total length is a nominal 1000 per sector, matching the 1000 given to each
            ' SectorInfo above.
            Dim myAdvTrackInformationMessage As New AdvTrackInformationMessage(allSectorsForAdvTiming, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), _currentTrackDefinition.TrackName, allSectorsForAdvTiming.Count * 1000, 10, "0", False)
            SendMessage(myAdvTrackInformationMessage)
        End If
        ' Runs on every session-info update, even before a track is known, so driver names that
        ' change mid-session are forwarded.
        Dim driverInfoQuery As YamlQuery = e.SessionInfo("DriverInfo")
        Dim driverIndex As Integer = 0


        ' Driver entries are read by CarIdx from 0 upward until an entry has no CarNumber.
        While True
            Dim driverQuery = driverInfoQuery("Drivers")("CarIdx", driverIndex)
            'check if there is a driver entry at the current device index
            If driverQuery("CarNumber").GetValue(Nothing) Is Nothing Then
                Exit While
            Else
                'currently, we do not support these entries, spectator IsSpectator, pace car: CarIsPaceCar
                'CarID can not be used to distinguish active cars from spectator cars
                If driverQuery("IsSpectator").Value = "1" OrElse driverQuery("CarIsPaceCar").Value = "1" Then
                    driverIndex += 1
                    Continue While
                End If

                Dim carClassId As String = driverQuery("CarClassID").Value

                Dim carNumber As String = driverQuery("CarNumber").Value
                ' Matching by car number keeps a repeated driver list from creating duplicate
                ' cars.
                Dim currentCar As IRacingCar = _cars.FirstOrDefault(Function(x) x.CarId = carNumber)


                If currentCar Is Nothing Then
                    ' A new car announces its class, competitor and, if named, its driver once per
                    ' session, because _cars is cleared on session change.
                    currentCar = New IRacingCar(carNumber, driverQuery("CarNumber").Value, driverQuery("UserName").Value, driverQuery("TeamName").Value, driverQuery("CarScreenNameShort").Value)
                    SendMessage(New ClassInformationMessage(carClassId, carClassId))

                    Dim competitorMessage As New CompetitorMessage(currentCar.CarNumber, currentCar.CarNumber, 1, 0, carClassId, currentCar.TeamName, currentCar.CarType)
                    SendMessage(competitorMessage)
                    If Not String.IsNullOrEmpty(currentCar.DriverName) Then
                        SendMessage(New DriverMessage("", currentCar.DriverName, currentCar.CarNumber, True))
                    End If
                    _cars.Add(currentCar)
                Else
                    'these info can change during the session
                    currentCar.DriverName = driverQuery("UserName").Value
                    If Not String.IsNullOrEmpty(currentCar.DriverName) Then
                        ' The driver message is resent on every update, even when the name is
                        ' unchanged.
                        SendMessage(New DriverMessage("", currentCar.DriverName, currentCar.CarNumber, True))
                    End If
                End If
                ' Links the car to its slot in the telemetry per-car arrays that
                ' HandleTelemetryUpdated indexes with i.
                currentCar.CarIndex = driverIndex
                driverIndex += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Stays True until the first tick processed with a track definition after a session change.
    ''' </summary>
    Private _isFirstTelemCall As Boolean = True

    ''' <summary>
    ''' Racing and every state not listed map to NotDefined.
    ''' </summary>
    Private Function GetCurrentTrackStatus(e As SdkWrapper.TelemetryUpdatedEventArgs) As eTrackStatus
        Select Case e.TelemetryInfo.SessionState.Value
            Case SessionStates.Checkered, SessionStates.CoolDown
                Return eTrackStatus.Finished
            Case SessionStates.Invalid
                Return eTrackStatus.Ready
            Case SessionStates.GetInCar, SessionStates.Warmup, SessionStates.ParadeLaps
                Return eTrackStatus.Active
            Case Else
                Return eTrackStatus.NotDefined
        End Select
    End Function

    ''' <summary>
    ''' Throttles distance messages; see HandleTelemetryUpdated.
    ''' </summary>
    Private _counter As Integer = 0

    Private Sub HandleTelemetryUpdated(sender As Object, e As SdkWrapper.TelemetryUpdatedEventArgs)
        ' The counter runs 1, 2, … 60 and then 0, a cycle of 61 ticks. With the Mod 12 test below,
        ' distance goes out at 0, 12, 24, 36, 48 and 60, which is six times per cycle and twice in
        ' a row at 60 and 0.
        If _counter >= 60 Then
            _counter = 0
        Else
            _counter += 1
        End If
        Dim newSessionId = e.TelemetryInfo.SessionNum.Value
        ' A tick that detects a new session only resets state and processes no cars; the next
        ' session-info update rebuilds the track and roster.
        If Not _currentSessionNumber.HasValue OrElse _currentSessionNumber.Value <> newSessionId Then
            'cleanup when the session has changed
            _currentSessionNumber = newSessionId
            _currentTrackDefinition = Nothing
            _hasRaceStarted = False
            _raceStartTime = 0
            _isFirstTelemCall = True
            _cars.Clear()
        Else

            'do we need the track definitions
            If _currentTrackDefinition IsNot Nothing Then
                'only here do we get updates on the progress

                Dim sessionTime As Double = e.TelemetryInfo.SessionTime.Value

                ' If the first processed tick is already in Racing, as when joining a running
                ' race, the start time stays 0 and times remain raw session time.
                If _isFirstTelemCall Then
                    If _isRace AndAlso e.TelemetryInfo.SessionState.Value = SessionStates.Racing Then
                        _raceStartTime = 0
                        _hasRaceStarted = True
                    End If
                    _isFirstTelemCall = False

                End If

                If _isRace Then
                    sessionTime -= _raceStartTime
                End If

                ' Looked up by variable name with a null-conditional; if either array is missing,
                ' push-to-pass handling is skipped for every car.
                Dim carOnTrackStatus As Boolean() = _sdkWrapper.GetTelemetryValue(Of Boolean())("CarIdxP2P_Status")?.Value
                Dim carOnTrackCount As Integer() = _sdkWrapper.GetTelemetryValue(Of Integer())("CarIdxP2P_Count")?.Value

                For i As Integer = 0 To e.TelemetryInfo.CarIdxLap.Value.Length - 1
                    ' A negative lap value marks a car slot with nothing in it.
                    If e.TelemetryInfo.CarIdxLap.Value(i) < 0 Then
                        Continue For
                    Else
                        Dim currentDistance As Double = e.TelemetryInfo.CarIdxLapDistPct.Value(i)
                        Dim currentCar = _cars.FirstOrDefault(Function(x) x.CarIndex = i)
                        If currentCar IsNot Nothing Then

                            ' Distance is sent before the race-start check, so positions still
                            ' flow before the start.
                            If (_counter Mod 12 = 0) Then
                                SendMessage(New CarTrackDistanceMessage(currentCar.CarNumber, currentDistance))
                            End If

                            'ignore everything before the start of the session
                            If _isRace AndAlso Not _hasRaceStarted Then
                                If e.TelemetryInfo.SessionState.Value <> SessionStates.Racing Then
                                    Continue For
                                Else
                                    _raceStartTime = sessionTime
                                    _hasRaceStarted = True
                                    sessionTime = 0
                                End If
                            End If

                            ' Pit messages are edge triggered: IsInPits records the last state, so
                            ' each entry and exit is sent once.
                            If e.TelemetryInfo.CarIdxOnPitRoad.Value(i) Then
                                If Not currentCar.IsInPits Then
                                    Dim pitEntryMessage As New PitInMessage(currentCar.CarNumber, sessionTime, sessionTime)
                                    SendMessage(pitEntryMessage)
                                    currentCar.IsInPits = True
                                End If
                            Else
                                'not in pitroad
                                If currentCar.IsInPits Then
                                    Dim pitExitMessage As New PitOutMessage(currentCar.CarNumber, sessionTime, Double.MaxValue, sessionTime)
                                    SendMessage(pitExitMessage)
                                    currentCar.IsInPits = False
                                End If
                            End If

                            'Handle push-to-pass here
                            'we only send an update if something has changed
                            If carOnTrackStatus IsNot Nothing AndAlso carOnTrackCount IsNot Nothing Then
                                ' A push-to-pass message is sent only when the status or the count
                                ' differs from the values stored on the car.
                                If carOnTrackStatus(i) <> currentCar.P2PStatus OrElse carOnTrackCount(i) <> currentCar.P2PCount Then
                                    currentCar.P2PStatus = carOnTrackStatus(i)
                                    currentCar.P2PCount = carOnTrackCount(i)
                                    Dim myP2PMessage As New PushToPassMessage(currentCar.CarNumber, sessionTime, carOnTrackCount(i), Nothing, carOnTrackStatus(i))
                                    SendMessage(myP2PMessage)
                                End If
                            End If

                            ' Distances of 0 or below skip crossing detection and leave the
                            ' previous position unchanged.
                            If currentDistance > 0 Then
                                'handle crossing
                                'since this is mostly triggered only for missed updates, we add some fake state updates
                                'there are several different scenarios:
                                'that can happen, e.g. we get the update, after the start/finish line was crossed
                                'in this case, we do not want to modify the laptimes and only increase the lap count
                                'but not distance update
                                If ((currentCar.PreviousTrackPosition - currentDistance > 0.1 OrElse currentDistance > 1.0)) AndAlso currentCar.CurrentSectorIndex > 0 Then
                                    SendMessage(New HeartbeatMessage(GetCurrentTrackStatus(e), -1, -1, sessionTime, sessionTime))
                                    If Not currentCar.IsInPits AndAlso currentCar.HasBeenPlacedOnTrack Then
                                        ' The line crossing is sent only outside the pits and once
                                        ' an earlier crossing has placed the car. The first
                                        ' crossing observed therefore only positions it.
                                        SendMessage(New AdvSectorTimeLineCrossing(currentCar.CarNumber, "0", sessionTime, Double.MaxValue, True, sessionTime, True))
                                    End If

                                    currentCar.CurrentSectorIndex = 0
                                    currentCar.HasBeenPlacedOnTrack = True
                                    currentCar.HasBeenSeenInS1 = True

                                    'handle advanced sector crossing
                                ElseIf currentDistance < 1 AndAlso currentDistance > _currentTrackDefinition.SectorDefinitions(currentCar.CurrentSectorIndex).SectorEndPercentage Then
                                    SendMessage(New HeartbeatMessage(GetCurrentTrackStatus(e), -1, -1, sessionTime, sessionTime))
                                    If Not currentCar.IsInPits AndAlso currentCar.HasBeenPlacedOnTrack Then
                                        'make a sector crossing
                                        SendMessage(New AdvSectorTimeLineCrossing(currentCar.CarNumber, currentCar.CurrentSectorIndex + 1, sessionTime, Double.MaxValue, False, sessionTime, False))
                                    End If

                                    'find the sector this car is at now
                                    Dim currentSector = _currentTrackDefinition.SectorDefinitions.Single(Function(x) x.SectorStartPercentage <= currentDistance AndAlso x.SectorEndPercentage > currentDistance)
                                    currentCar.CurrentSectorIndex = _currentTrackDefinition.SectorDefinitions.IndexOf(currentSector)
                                    'if we missed the sector (seek action?), update the information
                                    currentCar.HasBeenPlacedOnTrack = True
                                    If Not currentCar.HasBeenSeenInS1 Then
                                        currentCar.HasBeenSeenInS1 = currentCar.CurrentSectorIndex = 0
                                    End If
                                End If

                                currentCar.PreviousTrackPosition = currentDistance
                                ' Stores the raw session time, not the race-relative value.
                                currentCar.PreviousSessionTime = e.TelemetryInfo.SessionTime.Value

                            End If

                            'handle new lap
                            Dim laptimeCompleted As Integer = e.TelemetryInfo.CarIdxLapCompleted.Value(i)
                            ' Lap messages go out only when the completed count rises by exactly
                            ' one. A jump such as 3 to 5 records 5 without sending anything.
                            If laptimeCompleted > 0 Then
                                If laptimeCompleted = currentCar.PreviousLapNumber + 1 Then
                                    'only send crossing of start/check lane if new laptime is updated
                                    'in FL, laptime is not updated until the currnt car crosses S1
                                    SendMessage(New BasicTimeCrossingMessage(currentCar.CarNumber, Double.MaxValue, sessionTime, currentCar.IsInPits, False))

                                    SendMessage(New LaptimeResultsUpdateMessage(currentCar.CarNumber, laptimeCompleted, -1, -1, -1, -1))
                                End If
                                currentCar.PreviousLapNumber = laptimeCompleted
                            End If

                        End If
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Every message is queued on the receiver given to the constructor; none is sent directly.
    ''' </summary>
    Private Sub SendMessage(message As BaseTimingMessage)
        _tandSMessageReceiver.AddSingleMessageToQueue(message)
    End Sub

End Class

''' <summary>
''' Holds a track's name, its sector ranges and its length in meters, parsed from a string with a
''' "km" unit.
''' </summary>
Public Class IRacingTrackDefinition
    Public Sub New(trackName As String, sectorDefinitions As List(Of IRacingSectorDefinition), trackLengthStr As String)
        Me.TrackName = trackName
        Me.SectorDefinitions = sectorDefinitions

        ' For example, "5.79 km" becomes "5.79 ", which NumberStyles.Any accepts with the trailing
        ' space, giving 5790. A string without "km" keeps the initial -1, and an unparseable
        ' number also ends at -1.
        If trackLengthStr.Contains("km") Then
            trackLengthStr = trackLengthStr.Replace("km", "")
            If Double.TryParse(trackLengthStr, NumberStyles.Any, CultureInfo.InvariantCulture, Me.TrackLength) Then
                Me.TrackLength *= 1000
            Else
                Me.TrackLength = -1
            End If

        End If
    End Sub

    Public Property TrackName As String

    Public Property SectorDefinitions As List(Of IRacingSectorDefinition)
    Public Property TrackLength As Double = -1
End Class

''' <summary>
''' A sector as a range of lap fractions. The end is passed as 0 on construction and filled in from
''' the next sector's start afterwards.
''' </summary>
Public Class IRacingSectorDefinition
    Public Sub New(sectorIndex As Integer, sectorName As String, sectorStartPercentage As Double, sectorEndPercentage As Double)
        Me.SectorIndex = sectorIndex
        Me.SectorName = sectorName
        Me.SectorStartPercentage = sectorStartPercentage
        Me.SectorEndPercentage = sectorEndPercentage
    End Sub

    Public Property SectorIndex As Integer
    Public Property SectorName As String
    Public Property SectorStartPercentage As Double
    Public Property SectorEndPercentage As Double
End Class
