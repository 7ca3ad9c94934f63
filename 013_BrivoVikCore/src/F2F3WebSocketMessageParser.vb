' Converts each JSON text received from a timing web socket, or replayed from a database stream,
' into an array of timing messages. On connection it sends two requests naming the championship. A
' reply carrying an "R" snapshot yields event, session, track, competitor, driver, lap-count and
' best-lap messages. A "C" update batch yields track-status heartbeats, pit in/out, sector
' crossings and lap crossings. Per-car dictionaries, the pit set and the session start time
' persist between calls, every time is expressed as seconds since that start, and sector crossings
' are also forwarded to myFeedManager, whose returned messages are appended.
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports System.Runtime.CompilerServices
Imports BrivoVik.Core.Definitions.Communication
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions
Imports Newtonsoft.Json.Linq

''' <summary>
''' The attribute carries an identifier, a display name and a version string for this parser.
''' </summary>
<TSMessageParser("{2262438D-9EEB-48C2-A82F-48BD7E0F1F29}", "F2/F3 Websocket", "1.0.0")>
Public Class F2F3WebSocketMessageParser
    Implements IWebSocketMessageParser
    Implements IDatabaseReplayTSMessageParser
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    ''' <summary>
    ''' Raised to send outbound text over the socket; HandleSocketConnectionMade uses it for the two
    ''' initial requests.
    ''' </summary>
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements IWebSocketMessageParser.SendDataToServer
    ''' <summary>
    ''' Defaults to "F2" unless the options constructor supplies a non-empty "Championship" value;
    ''' it is the first argument of both outbound requests.
    ''' </summary>
    Private _championshipName As String = "F2"
    ''' <summary>
    ''' Only the options constructor calls Initialize on it; it is reset on each session change,
    ''' receives every sector crossing, and supplies speed traps and sub-sectors for the track
    ''' message.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager()
    ''' <summary>
    ''' Reference point for all elapsed times; it holds construction time until a sessionfeed
    ''' "Started" status arrives. Example: start 10:00:00.0 and a crossing stamped 10:01:30.5 give
    ''' 90.5 seconds.
    ''' </summary>
    Private mySessionStartTime As Date = Date.Now
    ''' <summary>
    ''' Starts empty, and a snapshot name is at least " - ", so the first snapshot always counts as
    ''' a new session and triggers the reset.
    ''' </summary>
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' Cars already reported in the pit, so a PitIn flag that stays 1 across updates produces only
    ''' one PitInMessage.
    ''' </summary>
    Private myCarsInPits As New HashSet(Of String)
    ''' <summary>
    ''' Last lap seen per car, used to suppress repeated "last" values; an entry with
    ''' Double.MinValue marks a car whose sector 3 arrived before any "last" data.
    ''' </summary>
    Private myLastLapPerCar As New Dictionary(Of String, LastLapPerCar)
    ''' <summary>
    ''' Most recent positive sector 1 time per car, replayed when a car reappears with empty sector
    ''' 2 and 3 values.
    ''' </summary>
    Private myLastSector1sPerCar As New Dictionary(Of String, LastSector1PerCar)

    ''' <summary>
    ''' Last sector id handled per car; a snapshot seeds each driver with an empty string so the
    ''' next sector 2 knows whether sector 1 was seen.
    ''' </summary>
    Private myLastSectorPerCar As New Dictionary(Of String, String)

    Private Class LastSector1PerCar
        Public LastSector1Time As Double
    End Class

    Private Class LastLapPerCar
        Public LapTimeDouble As Double
        Public OverallFastest As String
        Public PersonalFastest As String
    End Class

    Sub HandleSocketConnectionMade() Implements IWebSocketMessageParser.HandleSocketConnectionMade
        ' Doubled braces in the interpolated string produce literal braces and doubled quotes
        ' produce quotes, so each request is a JSON object with "H", "M", "A" and an "I" of 0 or
        ' 1.
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs($"{{""H"":""streaming"",""M"":""JoinFeeds"",""A"":[""{_championshipName}"",[""data"",""weather"",""status"",""time"",""commentary""]],""I"":0}}"))
        RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs($"{{""H"":""streaming"",""M"":""GetData2"",""A"":[""{_championshipName}"",[""data"",""statsfeed"",""weatherfeed"",""sessionfeed"",""trackfeed"",""commentaryfeed"",""timefeed""]],""I"":1}}"))
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the "Championship" key is read; other keys are ignored here but still reach the feed
    ''' manager through the full options object.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        For Each vAdditionalInfo In aConnectionOptions.AdditionalConnectionInformation
            Dim vKey = vAdditionalInfo.Key
            Select Case vKey
                Case "Championship"
                    If Not String.IsNullOrEmpty(vAdditionalInfo.Value) Then
                        _championshipName = vAdditionalInfo.Value.Trim()
                    End If
            End Select
        Next
        myFeedManager.Initialize(aConnectionOptions, 1)
    End Sub

    ''' <summary>
    ''' Nothing is cleared on disconnect, so per-car state carries over a reconnect until a new
    ''' session name appears.
    ''' </summary>
    Public Sub HandleSocketConnectionEnded() Implements IWebSocketMessageParser.HandleSocketConnectionEnded

    End Sub

    ''' <summary>
    ''' Builds its result in one list and always returns it, even if parsing fails part way, because
    ''' the catch block only logs.
    ''' </summary>
    Public Function ProcessWebSocketData(aWebSocketData As String) As BaseTimingMessage() Implements IWebSocketMessageParser.ProcessWebSocketData
        Dim vMessageTime = Date.Now
        Dim vAllMessages As New List(Of BaseTimingMessage)
        ' The raw text is always the first element, so even an unparsable message yields a
        ' one-element array.
        vAllMessages.Add(New RawTextMessage(vMessageTime, aWebSocketData))
        Try
            Dim vJson = JObject.Parse(aWebSocketData)
            ' Missing "R" gives Nothing and skips the snapshot branch; a non-object value makes
            ' the cast throw and ends processing through the catch.
            Dim VRData = CType(vJson.Item("R"), JObject)
            If VRData IsNot Nothing Then
                ' A session status inside the snapshot is handled first so a "Started" time is in
                ' place for later update batches.
                Dim vSessionFeedArray = CType(VRData.Item("sessionfeed"), JArray)
                If vSessionFeedArray IsNot Nothing Then
                    HandleSessionFeed(vSessionFeedArray)
                End If
                ' The snapshot expects "data" to hold session details at index 1 and a driver
                ' object at index 2; if either is absent the resulting exception discards the rest
                ' of the snapshot.
                Dim vDataArray = CType(VRData.Item("data"), JArray)
                Dim vDataObject = CType(vDataArray(1), JObject)
                Dim vSeries = CType(vDataObject("Series"), String)
                Dim vSessionName = CType(vDataObject("Session"), String)
                ' Example: Series "F2" and Session "Race" give "F2 - Race", used both as name and
                ' description.
                Dim vSessionNameFull = $"{vSeries} - {vSessionName}"
                Dim vEventMessage = New EventMessage("F2/F3 Event", vMessageTime)
                ' The session is always typed as a race, whatever the feed calls it.
                Dim vTSMessage = New SessionInfoMessage(vSessionNameFull, vSessionNameFull, eSessionType.Race, Me, vMessageTime)
                vAllMessages.Add(vEventMessage)
                vAllMessages.Add(vTSMessage)
                ' A default track layout is sent with every snapshot, not only on session change.
                vAllMessages.Add(CreateDefault3SectorTrack())
                ' A changed name clears pit, last-lap and sector-1 state, resets the feed manager
                ' and sends a green track heartbeat.
                If myCurrentSessionName <> vSessionNameFull Then
                    myCurrentSessionName = vSessionNameFull
                    myCarsInPits.Clear()
                    myLastLapPerCar.Clear()
                    myLastSector1sPerCar.Clear()
                    myFeedManager.Reset()
                    vAllMessages.Add(New HeartbeatMessage(eTrackStatus.OKToPass, -1, -1, -1, -1))

                End If
                ' Each property of the driver object is one car; its name is not used, only the
                ' nested driver, laps and best values.
                For Each vDriverProperty In CType(vDataArray(2), JObject).Properties
                    Dim vClearOrInitializationDriver = CType(vDriverProperty.Value, JObject)
                    Dim vNewDriverInfo = CType(vClearOrInitializationDriver("driver"), JObject)
                    Dim vCarNumberStr = CType(vNewDriverInfo("RacingNumber"), String)
                    Dim vName = CType(vNewDriverInfo("FullName"), String)
                    ' Overridable hook that lets a subclass map number and name to another car
                    ' identifier; the base returns the number unchanged.
                    vCarNumberStr = GetCarNumber(vCarNumberStr, vName)
                    Dim vCompMessage = New CompetitorMessage(vCarNumberStr, vCarNumberStr, 1, 0, "Unknown", "%^&*&^%", "%^&*&^%")
                    ' Seeding an empty last sector lets the sector 2 check below synthesize a
                    ' missing sector 1 for this car.
                    If Not myLastSectorPerCar.ContainsKey(vCarNumberStr) Then
                        myLastSectorPerCar.Add(vCarNumberStr, "")
                    End If
                    Dim vDriverMessage = New DriverMessage("", vName, vCarNumberStr, True)
                    vAllMessages.Add(vCompMessage)
                    vAllMessages.Add(vDriverMessage)
                    Dim vLapString = CType(CType(vClearOrInitializationDriver("laps"), JObject)("Value"), String)
                    Dim vLapsInt = 1
                    ' A non-numeric lap value sends no lap-count update; vLapsInt starts at 1 but
                    ' TryParse always overwrites it.
                    If Integer.TryParse(vLapString, vLapsInt) Then
                        vAllMessages.Add(New SessionResultsUpdateMessage(True, vCarNumberStr, vLapsInt, Double.MaxValue, Double.MaxValue))
                    End If
                    Dim vBestLapInfo = CType(vClearOrInitializationDriver("best"), JObject)
                    Dim vBestLapStr = CType(vBestLapInfo("Value"), String)
                    Dim vBestLapOnLapString = CType(vBestLapInfo("Lap"), String)
                    Dim vBestLapTime = LapTimeStrings.ConvertTimeStringToDouble(vBestLapStr)
                    Dim vBestOnLap As Integer
                    ' An unparsable lap number becomes -1 rather than skipping the best lap.
                    If Not Integer.TryParse(vBestLapOnLapString, vBestOnLap) Then
                        vBestOnLap = -1
                    End If
                    ' A best lap is sent only when the time string converts to a positive value.
                    If vBestLapTime > 0 Then
                        vAllMessages.Add(New SessionResultsUpdateMessage(False, vCarNumberStr, vBestOnLap, vBestLapTime, Double.MaxValue))
                    End If
                Next
            End If
            ' A "C" key marks an update batch whose "M" array holds method entries, each handled
            ' by its "M" name.
            If vJson.Item("C") IsNot Nothing Then
                Dim vCrossingUpdateMessage = CType(vJson.Item("M"), JArray)
                For Each vCrossing In vCrossingUpdateMessage
                    Dim vMethod = CType(vCrossing("M"), String)
                    If vMethod = "trackfeed" Then
                        Dim vArray = CType(vCrossing("A"), JArray)
                        ' Each method's "A" array starts with a timestamp; elapsed times below
                        ' subtract mySessionStartTime from it.
                        Dim vCurrentTime = CType(vArray(0), Date)
                        Dim vStateInfo = CType(vArray(1), JObject)
                        Dim vMessageInfo = CType(vStateInfo("Message"), String)
                        Dim vTrackState = eTrackStatus.Unknown
                        ' Only "AllClear" and "Yellow" map to a status; any other message leaves
                        ' Unknown and no heartbeat is sent.
                        Select Case vMessageInfo
                            Case "AllClear"
                                vTrackState = eTrackStatus.OKToPass
                            Case "Yellow"
                                vTrackState = eTrackStatus.YellowWavedCodeYellow
                        End Select
                        If vTrackState <> eTrackStatus.Unknown Then
                            vAllMessages.Add(New HeartbeatMessage(vTrackState, -1, -1, -1, -1))
                        End If

                    ElseIf vMethod = "sessionfeed" Then
                        HandleSessionFeed(CType(vCrossing("A"), JArray))
                    ElseIf vMethod = "datafeed" Then

                        Dim vArray = CType(vCrossing("A"), JArray)
                        Dim vCurrentTime = CType(vArray(0), Date)
                        ' Index 2 of the arguments holds the per-car "lines"; each entry must be a
                        ' JObject for the loop cast.
                        Dim vDataInfo = CType(vArray(2), JObject)
                        Dim vDriversArray = vDataInfo("lines")
                        For Each vDriverInfo As JObject In vDriversArray
                            Dim vCarNumber = CType(CType(vDriverInfo("driver"), JObject)("RacingNumber"), String)
                            vCarNumber = GetCarNumber(vCarNumber)
                            Dim vStatusInfo = CType(vDriverInfo("status"), JObject)
                            If vStatusInfo IsNot Nothing Then
                                ' These casts rely on both flags being present whenever "status"
                                ' is.
                                Dim vInPit = CType(vStatusInfo("InPit"), Integer)
                                Dim vPitOut = CType(vStatusInfo("PitOut"), Integer)
                                ' Pit-in is sent once per stay because the car is remembered in
                                ' myCarsInPits until a PitOut of 1 arrives.
                                If vInPit = 1 AndAlso Not myCarsInPits.Contains(vCarNumber) Then
                                    Dim vPitInMessage = New PitInMessage(vCarNumber, (vCurrentTime - mySessionStartTime).TotalSeconds, (vCurrentTime - mySessionStartTime).TotalSeconds)
                                    vAllMessages.Add(vPitInMessage)
                                    myCarsInPits.Add(vCarNumber)
                                End If
                                ' Pit-out is sent every time the flag is 1, even if no pit-in was
                                ' recorded, and it releases the car from the pit set.
                                If vPitOut = 1 Then
                                    Dim vPitOutMessage = New PitOutMessage(vCarNumber, (vCurrentTime - mySessionStartTime).TotalSeconds, Double.MaxValue, (vCurrentTime - mySessionStartTime).TotalSeconds)
                                    vAllMessages.Add(vPitOutMessage)
                                    myCarsInPits.Remove(vCarNumber)
                                End If
                            End If
                            Dim vSectorsArray = CType(vDriverInfo("sectors"), JArray)
                            If vSectorsArray IsNot Nothing Then

                                ' Exactly two entries with ids "2" and "3", both ".", plus a
                                ' stored positive sector 1 time, are treated as the car being back
                                ' on track: the stored sector 1 is replayed instead of the normal
                                ' per-sector handling.
                                If vSectorsArray.Count = 2 AndAlso CType(vSectorsArray(0).Item("Id"), String) = "2" AndAlso
                                   CType(vSectorsArray(1).Item("Id"), String) = "3" AndAlso CType(vSectorsArray(0).Item("Value"), String) = "." AndAlso
                                           CType(vSectorsArray(1).Item("Value"), String) = "." AndAlso myLastSector1sPerCar.ContainsKey(vCarNumber) AndAlso myLastSector1sPerCar(vCarNumber).LastSector1Time > 0 Then
                                    Dim vBackOnTrackSector1 = New AdvSectorTimeLineCrossing(vCarNumber, "1", (vCurrentTime - mySessionStartTime).TotalSeconds, myLastSector1sPerCar(vCarNumber).LastSector1Time, False, -1, False)
                                    vAllMessages.Add(New HeartbeatMessage(eTrackStatus.LastSector, -1, -1,
                                         (vCurrentTime - mySessionStartTime).TotalSeconds,
                                         (vCurrentTime - mySessionStartTime).TotalSeconds))
                                    vAllMessages.Add(vBackOnTrackSector1)
                                    ' The feed manager is told of a sector "1" crossing at the
                                    ' current elapsed time, and whatever it returns is appended.
                                    Dim vRetirementLap As BaseTimingMessage() = myFeedManager.ProcessExternalLoopCrossing(vCarNumber,
                                                                         "1", 0, (vCurrentTime - mySessionStartTime).TotalSeconds)
                                    vAllMessages.AddRange(vRetirementLap)
                                Else
                                    For Each vSectorInfo As JObject In vSectorsArray
                                        Dim vSectorTrigger = CType(vSectorInfo("Id"), String)
                                        Dim vSectorTime = CType(vSectorInfo("Value"), String)
                                        ' A "." value means no time; it skips the crossing but
                                        ' still reaches the sector 3 check below.
                                        If vSectorTime <> "." Then
                                            Dim vSectorTimeDouble = LapTimeStrings.ConvertTimeStringToDouble(vSectorTime)
                                            If vSectorTimeDouble > 0 Then
                                                ' When sector 2 arrives and the car's last sector
                                                ' was not "1", a sector 1 crossing is placed at now
                                                ' minus the sector 2 time with duration -1. Example:
                                                ' crossing at 200.0 s with sector 2 of 35.2 s puts
                                                ' sector 1 at 164.8 s. The last-sector flag is
                                                ' always False here since the trigger is "2".
                                                If vSectorTrigger = "2" AndAlso
                                               myLastSectorPerCar.ContainsKey(vCarNumber) AndAlso
                                               myLastSectorPerCar(vCarNumber) <> "1" Then
                                                    'We need to add in Sector 1 here because the feed skips it

                                                    Dim vSector = New AdvSectorTimeLineCrossing(vCarNumber, "1",
                                                                                             (vCurrentTime - mySessionStartTime).TotalSeconds - vSectorTimeDouble, -1,
                                                                                             vSectorTrigger = "3", -1, False)
                                                    vAllMessages.Add(vSector)
                                                End If
                                                ' Recorded before emitting so the next sector 2 can
                                                ' tell whether sector 1 came first.
                                                myLastSectorPerCar(vCarNumber) = vSectorTrigger
                                                ' The last-sector flag is true only for sector "3",
                                                ' matching the third sector of the default track.
                                                Dim vSector3OnTrack = New AdvSectorTimeLineCrossing(vCarNumber, vSectorTrigger,
                                                                                                    (vCurrentTime - mySessionStartTime).TotalSeconds, vSectorTimeDouble,
                                                                                                    vSectorTrigger = "3", -1, False)
                                                ' Each emitted crossing is preceded by a LastSector
                                                ' heartbeat stamped with the same elapsed time.
                                                vAllMessages.Add(New HeartbeatMessage(eTrackStatus.LastSector, -1, -1,
                                             (vCurrentTime - mySessionStartTime).TotalSeconds,
                                             (vCurrentTime - mySessionStartTime).TotalSeconds))
                                                vAllMessages.Add(vSector3OnTrack)
                                                'Update the Feed Manager with the timing information
                                                vAllMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(vCarNumber, vSectorTrigger, 0, (vCurrentTime - mySessionStartTime).TotalSeconds))
                                                ' Only positive sector 1 times are stored, which
                                                ' keeps the back-on-track check above from replaying
                                                ' a zero.
                                                If vSectorTrigger = "1" Then
                                                    If Not myLastSector1sPerCar.ContainsKey(vCarNumber) Then
                                                        myLastSector1sPerCar.Add(vCarNumber, New LastSector1PerCar With {.LastSector1Time = vSectorTimeDouble})
                                                    End If
                                                    myLastSector1sPerCar(vCarNumber).LastSector1Time = vSectorTimeDouble
                                                End If
                                            End If
                                        End If
                                        ' A sector 3 line with no stored lap and no "last" object
                                        ' emits one crossing at the elapsed time and stores a
                                        ' Double.MinValue placeholder, so this happens once per
                                        ' car until real lap data replaces it.
                                        If vSectorTrigger = "3" Then
                                            If Not myLastLapPerCar.ContainsKey(vCarNumber) Then
                                                If vDriverInfo.Item("last") Is Nothing Then
                                                    Dim vOnSector3Message = New BasicTimeCrossingMessage(vCarNumber, (vCurrentTime - mySessionStartTime).TotalSeconds, (vCurrentTime - mySessionStartTime).TotalSeconds, False, False)
                                                    vAllMessages.Add(vOnSector3Message)
                                                    Dim vNewLapTiming = New LastLapPerCar
                                                    vNewLapTiming.LapTimeDouble = Double.MinValue
                                                    vNewLapTiming.OverallFastest = "0"
                                                    vNewLapTiming.PersonalFastest = "0"
                                                    myLastLapPerCar(vCarNumber) = vNewLapTiming
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ' Runs on every line, including ones already handled by the sector
                            ' branches above.
                            Dim vLastLapInfo = CType(vDriverInfo("last"), JObject)
                            If vLastLapInfo IsNot Nothing Then
                                Dim vLapTime = CType(vLastLapInfo("Value"), String)
                                Dim vDoubleLapTime = LapTimeStrings.ConvertTimeStringToDouble(vLapTime)
                                If vDoubleLapTime > 0 Then
                                    Dim vOverallFastest = CType(vLastLapInfo("OverallFastest"), String)
                                    Dim vPersonalFastest = CType(vLastLapInfo("PersonalFastest"), String)
                                    Dim vDuplicateLapMessage As Boolean = False
                                    ' A lap equal to the stored time is treated as a repeat.
                                    ' Example: two updates both reporting a lap that converts to
                                    ' 92.456 s emit a crossing only for the first.
                                    If myLastLapPerCar.ContainsKey(vCarNumber) AndAlso myLastLapPerCar(vCarNumber).LapTimeDouble = vDoubleLapTime Then
                                        vDuplicateLapMessage = True
                                    End If
                                    Dim vNewLapTiming = New LastLapPerCar
                                    vNewLapTiming.LapTimeDouble = vDoubleLapTime
                                    vNewLapTiming.OverallFastest = vOverallFastest
                                    vNewLapTiming.PersonalFastest = vPersonalFastest
                                    ' The stored entry is replaced even for repeats, so the
                                    ' fastest flags always reflect the newest update.
                                    myLastLapPerCar(vCarNumber) = vNewLapTiming
                                    If Not vDuplicateLapMessage Then
                                        ' Unlike the sector 3 placeholder, this crossing carries
                                        ' the lap time first and the elapsed time second.
                                        Dim vLinEMessage = New BasicTimeCrossingMessage(vCarNumber, vDoubleLapTime, (vCurrentTime - mySessionStartTime).TotalSeconds, False, False)
                                        vAllMessages.Add(New HeartbeatMessage(eTrackStatus.LastSector, -1, -1,
                                             (vCurrentTime - mySessionStartTime).TotalSeconds,
                                             (vCurrentTime - mySessionStartTime).TotalSeconds))
                                        vAllMessages.Add(vLinEMessage)

                                    End If

                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception is logged with a fixed identifier; messages already collected are
            ' still returned.
            logger.[Error](ex, "{C4E57E16-8450-473C-958B-6C8126DB7601}", "Error processing F2F3 message")
        End Try
        Return vAllMessages.ToArray
    End Function

    ''' <summary>
    ''' Reads a timestamp at index 0 and a status object at index 1; only "Started" moves the
    ''' session start time, and callers discard the function's result.
    ''' </summary>
    Private Function HandleSessionFeed(sessionFeedArray As JArray) As HeartbeatMessage
        Dim vCurrentTime = CType(sessionFeedArray(0), Date)
        Dim vStatusInfo = CType(sessionFeedArray(1), JObject)
        Dim vStatusStr = CType(vStatusInfo("Value"), String)
        Select Case vStatusStr
            Case "Started"
                mySessionStartTime = vCurrentTime
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Overridable hook used for snapshot drivers, where the driver name is also available; the
    ''' base ignores the name.
    ''' </summary>
    Protected Overridable Function GetCarNumber(carNumber As String, driverName As String) As String
        Return carNumber
    End Function

    ''' <summary>
    ''' Overridable hook used for update lines, which carry no driver name here.
    ''' </summary>
    Protected Overridable Function GetCarNumber(carNumber As String) As String
        Return carNumber
    End Function

    ''' <summary>
    ''' Builds a three-sector layout of 1000-length sectors, then adds the feed manager's speed
    ''' traps and sub-sectors on top of a fixed "Speed1" trap.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage
        'Create at least three sector 
        Dim vSector1Info As New SectorInfo("S1", "3", "1", 1000, False, True)
        Dim vSector2Info As New SectorInfo("S2", "1", "2", 1000, False, False)
        Dim vSector3Info As New SectorInfo("S3", "2", "3", 1000, True, False)
        Dim vSectors As New List(Of SectorInfo)
        vSectors.Add(vSector1Info)
        vSectors.Add(vSector2Info)
        vSectors.Add(vSector3Info)
        Dim vShortCutInfo As New List(Of SectorInfo)
        Dim vWideTurnInfo As New List(Of SectorInfo)
        Dim vDefaultDataLink As New SpeedTrapInfo("Speed1", 0)
        Dim vSpeedTraps As New List(Of SpeedTrapInfo)
        vSpeedTraps.Add(vDefaultDataLink)
        ' Feed manager traps follow the default trap, so the default is always first.
        For Each vSpeedTrap In myFeedManager.GetSpeedTraps
            vSpeedTraps.Add(vSpeedTrap)
        Next
        Dim vSubSectorInfo As New List(Of SectorInfo)

        For Each vSubSector In myFeedManager.GetSectors
            ' Sub-sectors are de-duplicated by name, keeping the first; two entries named "A"
            ' yield one.
            If Not vSubSectorInfo.Any(Function(x) x.SectorName = vSubSector.SectorName) Then
                vSubSectorInfo.Add(vSubSector)
            End If
        Next
        Return New AdvTrackInformationMessage(vSectors, vShortCutInfo, vWideTurnInfo, vSpeedTraps, vSubSectorInfo, "Default F2/F3 Track", 3000.0, 3, "3", False)

    End Function

    ''' <summary>
    ''' Replayed data goes through the same path and updates the same per-car state as live data.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return ProcessWebSocketData(streamData)
    End Function

    ''' <summary>
    ''' Replay gets no extra start-up messages; returning Nothing signals that.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the first BasicTimeCrossingMessage, or the list count if there is none.
    ''' Example: raw text, event, crossing gives 2; an empty list gives 0; any exception is
    ''' swallowed and the count reached so far is returned.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim vCounter = 0
        Try
            While vCounter < completeMessageList.Count AndAlso Not (TypeOf completeMessageList(vCounter) Is BasicTimeCrossingMessage)
                vCounter += 1
            End While
        Catch ex As Exception

        End Try
        Return vCounter
    End Function
End Class
