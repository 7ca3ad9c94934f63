' Turns comma-separated key=value text lines from a timing feed into BaseTimingMessage objects for
' a single-sector track. A socket feed enters through ProcessSocketStream, which buffers chunks
' and cuts them into CRLF-terminated lines; socket-server and database-replay input enter
' ProcessStream directly with whole lines. From ProcessStream a line goes to ProcessString, then
' to HandleMessage, which routes it by its numeric DataID to one handler. The handlers share the
' car, driver and heat dictionaries and the running session time. Order matters: lap lines are
' dropped unless an enrollment line has already registered the car and a session line has already
' marked the heat active.
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Communication

''' <summary>
''' The GUID in this attribute is the same value that myProtocolGUID parses below.
''' </summary>
<TSMessageParser("{055E8C11-0FBA-4C9D-8EB3-F10B113203A1}", "Time Service (1 Sector)", "1.0.0")>
Public Class TimeServiceNL
    Implements ISocketTSMessageParser
    Implements ISocketServerTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    ''' <summary>
    ''' Raised only through SubmitBaseTimingMessages, so subclasses can push messages outside the
    ''' return value of a parse call.
    ''' </summary>
    Public Event SubmitBaseTimingMessage As EventHandler(Of SubmitBaseTimingMessageEventArgs) Implements ISocketServerTSMessageParser.SubmitBaseTimingMessage
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer
    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    ''' <summary>
    ''' Holds the same GUID as the TSMessageParser attribute on the class.
    ''' </summary>
    Protected myProtocolGUID As Guid = Guid.Parse("{055E8C11-0FBA-4C9D-8EB3-F10B113203A1}")
    ''' <summary>
    ''' Cars keyed by the raw EnrollmentID text. An entry is added by the first enrollment line for
    ''' that ID and is never replaced afterwards.
    ''' </summary>
    Private myCars As Dictionary(Of String, Car) = New Dictionary(Of String, Car)
    ''' <summary>
    ''' Drivers keyed by DriverID. Each keeps the EnrollmentID of its car, so an enrollment line can
    ''' resend the names of the drivers already known for that car.
    ''' </summary>
    Private myDrivers As Dictionary(Of String, Driver) = New Dictionary(Of String, Driver)
    ''' <summary>
    ''' Carries an unterminated tail of socket data from one ProcessSocketStream call to the next.
    ''' </summary>
    Private myMessageString As String = ""
    ''' <summary>
    ''' Latest session-relative crossing time seen in lap data. It only ever increases here, and
    ''' race-control and result messages use it as their timestamp.
    ''' </summary>
    Protected myCurrentSessionTime As Double = 0
    ''' <summary>
    ''' Heats keyed by HeatID. UpdateSession keeps at most one of them active at a time.
    ''' </summary>
    Private mySessionDictionary As Dictionary(Of String, SessionInfo) = New Dictionary(Of String, SessionInfo)

    Protected ReadOnly Property Drivers As Dictionary(Of String, Driver)
        Get
            Return myDrivers
        End Get
    End Property

    Protected ReadOnly Property Cars As Dictionary(Of String, Car)
        Get
            Return myCars
        End Get
    End Property

    ''' <summary>
    ''' Sends the default one-sector track first, so that crossings on sector "1" built in
    ''' HandleLapDataMessage refer to a sector that exists.
    ''' </summary>
    Public Overridable Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Dim ret As New List(Of BaseTimingMessage)

        ret.Add(CreateDefault1SectorTrack())

        Return ret.ToArray()
    End Function

    ''' <summary>
    ''' Every line yields a RawTextMessage first, followed by any parsed messages. socketID is
    ''' accepted only to match the interface signatures.
    ''' </summary>
    Public Function ProcessStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage()
        Dim aMessage As String = streamData
        Dim Ret As New List(Of BaseTimingMessage)
        Dim aRawTextMessage As RawTextMessage = New RawTextMessage(aMessage)
        Dim msgs As BaseTimingMessage()
        ' Lines of two characters or fewer are passed through only as raw text and are never
        ' parsed.
        If (aMessage.Count > 2) Then
            'do not parse "//" messages
            If aMessage(0) <> "/" OrElse aMessage(1) <> "/" Then
                Ret.Add(aRawTextMessage)
                ' The raw message's own timestamp is passed on, so a SessionInfoMessage carries
                ' the time the line was received.
                msgs = ProcessString(aMessage, aRawTextMessage.MessageTime)
                If (Not msgs Is Nothing) AndAlso msgs.Count > 0 Then
                    Ret.AddRange(msgs.ToList())
                End If
            Else
                Ret.Add(aRawTextMessage)
            End If
        Else
            Ret.Add(aRawTextMessage)
        End If
        Return Ret.ToArray()
    End Function

    Private Function ISocketServerTSMessageParser_ProcessSocketServerStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketServerTSMessageParser.ProcessSocketServerStream
        Return Me.ProcessStream(streamData, socketID)
    End Function

    Private Function IDatabaseReplayTSMessageParser_ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return Me.ProcessStream(streamData, socketID)
    End Function

    ''' <summary>
    ''' For example, "DataID=6, HeatID=7, Laps=12" becomes {DataID:6, HeatID:7, Laps:12}. A piece
    ''' without exactly one "=" splits into a different number of parts and is skipped, so a value
    ''' that itself contains "=" is lost. Values keep any surrounding quotes, which each handler
    ''' strips itself.
    ''' </summary>
    Protected Function ProcessString(ByVal aMessage As String, ByVal messageTime As DateTime) As BaseTimingMessage()
        Dim messageSplitArray As String() = aMessage.Split(",")
        Dim keyValuePairList As Dictionary(Of String, String) = New Dictionary(Of String, String)
        For i = 0 To messageSplitArray.Length - 1
            Dim tempStringArray As String() = messageSplitArray(i).Split("=")
            If (tempStringArray.Count = 2) Then
                keyValuePairList.Add(tempStringArray(0).Trim(), tempStringArray(1).Trim())
            End If
        Next

        ' Ensure we have a DataID that we can use to lookup the appropriate function to read the data
        If Not keyValuePairList.ContainsKey("DataID") Then
            Return Nothing
        End If

        Dim aDataIDStr As String = ""
        If (Not keyValuePairList.TryGetValue("DataID", aDataIDStr)) Then
            Return Nothing
        End If

        Dim aDataID As Integer = -1
        If (Not Integer.TryParse(aDataIDStr, aDataID)) Then
            Return Nothing
        End If

        Return HandleMessage(aDataID, keyValuePairList, messageTime)
    End Function

    ''' <summary>
    ''' Maps DataIDs to handlers: 2 is enrollment, 3 is driver, 4 is session time, 5 is session
    ''' information, 6 is lap data in single-sector mode, and 10 is race control. Any other ID
    ''' leaves Ret as Nothing. Subclasses can override this to add IDs or to call
    ''' HandleLapDataMessage with anIsSingleSector False.
    ''' </summary>
    Protected Overridable Function HandleMessage(ByVal aDataID As Integer, ByVal aDict As Dictionary(Of String, String), ByVal messageTime As DateTime) As BaseTimingMessage()
        Dim Ret As BaseTimingMessage() = Nothing
        Select Case (aDataID)
            Case 2
                Ret = HandleEnrollmentMessage(aDict)
            Case 3
                Ret = HandleDriverMessage(aDict)
            Case 4
                Ret = HandleSessionTimeMessage(aDict)
            Case 5
                Ret = HandleSessionInformationMessage(aDict, messageTime)
            Case 6
                Ret = HandleLapDataMessage(aDict, True)
            Case 10
                Ret = HandleRaceControlMessage(aDict)
        End Select

        Return Ret
    End Function

    ''' <summary>
    ''' Gates the line in this order: the heat must be known and active, then the car must be
    ''' enrolled. Only after both can it emit an optional driver message, lap crossing messages, a
    ''' lap-count result and a fastest-lap result. Each of the three output groups depends only on
    ''' its own keys, so a line can yield any mix of them.
    ''' </summary>
    Protected Function HandleLapDataMessage(ByVal aDict As Dictionary(Of String, String), ByVal anIsSingleSector As Boolean) As BaseTimingMessage()
        Dim aRetList As New List(Of BaseTimingMessage)

        Dim aCarIDStr As String = ""

        Dim aDriverIDStr As String = ""
        Dim aCurrentHeatID As String = ""
        'First make sure we have an active heat before we process the lap data
        If (Not aDict.TryGetValue("HeatID", aCurrentHeatID)) Then Return Nothing
        ' Lap lines for a heat that is unknown, finished, or replaced by another active heat are
        ' dropped entirely. This includes their lap counts and fastest laps.
        If (Not Me.IsHeatActive(aCurrentHeatID)) Then Return Nothing

        If (Not aDict.TryGetValue("EnrollmentID", aCarIDStr)) Then Return Nothing
        Dim aCar As Car = Nothing
        If (Not Cars.TryGetValue(aCarIDStr, aCar)) Then Return Nothing
        Dim aDriver As Driver = Nothing
        ' Driver id is optional
        If (aDict.TryGetValue("DriverID", aDriverIDStr) AndAlso Drivers.TryGetValue(aDriverIDStr, aDriver)) Then
            ' Reasserts the current driver on every lap line that names a known DriverID.
            aRetList.Add(New DriverMessage("", aDriver.DriverName, aCar.CarNumber, True))
        End If


        ' Defaults to 1 when Status is absent or not numeric. Integer.TryParse writes 0 to its
        ' output when parsing fails, so a non-numeric Status ends up as 0, which is also not
        ' treated as a pit passing.
        Dim aPassingStatus As Integer = 1
        Dim aPassingStatusStr As String = ""
        If (aDict.TryGetValue("Status", aPassingStatusStr)) Then ' Status 2 = Entry, Status 3 = Exit
            Integer.TryParse(aPassingStatusStr, aPassingStatus)
        End If

        Dim aLapTimeMillis As Long = 0
        Dim aLapTimeMillisStr As String = ""
        Dim aLapCrossingTimeMillis As Long = 0
        Dim aLapCrossingTimeMillisStr As String = ""

        ' StartTime is 0 for a heat that never received TimeStarted. In that case the
        ' "session-relative" times below are the raw converted crossing times.
        Dim aSessionStartMillis = Me.GetStartTimeOfHeat(aCurrentHeatID)
        If (aSessionStartMillis = Double.MaxValue) Then
            'In this case, the heat does not have a session created yet.
            Return Nothing

        End If

        ' Both LastLap and LastLapTOD must be present, numeric, and not Long.MaxValue, which the
        ' feed can send as a no-value marker. If either fails, no crossing is emitted, but the
        ' lap-count and fastest-lap parts below still run.
        If (aDict.TryGetValue("LastLap", aLapTimeMillisStr) AndAlso aDict.TryGetValue("LastLapTOD", aLapCrossingTimeMillisStr) AndAlso
                Long.TryParse(aLapTimeMillisStr, aLapTimeMillis) AndAlso Long.TryParse(aLapCrossingTimeMillisStr, aLapCrossingTimeMillis) AndAlso aLapCrossingTimeMillis <> Long.MaxValue AndAlso aLapTimeMillis <> Long.MaxValue) Then

            ' Example: LastLap=92345000 gives 92.345, and LastLapTOD=3600000000 gives 3600. With a
            ' heat StartTime of 3000, the crossing is placed at session time 600.
            Dim aLapTime As Double = aLapTimeMillis / 1000000.0
            Dim aLapCrossingTime As Double = aLapCrossingTimeMillis / 1000000.0
            If (aLapCrossingTime - aSessionStartMillis > myCurrentSessionTime) Then
                myCurrentSessionTime = aLapCrossingTime - aSessionStartMillis
            End If

            ' LastLapTimeTOD starts at -1, so the first crossing is always accepted. A repeated or
            ' older LastLapTOD for the same car emits no heartbeat or crossing, which keeps
            ' repeated lap lines from producing duplicate laps.
            If (aLapCrossingTime > aCar.LastLapTimeTOD) Then
                aCar.LastLapTimeTOD = aLapCrossingTime
                ' Status None and the -1 arguments leave track state alone; this heartbeat only
                ' advances the session clock to the crossing time.
                aRetList.Add(New HeartbeatMessage(eTrackStatus.None, -1, -1, aLapCrossingTime - aSessionStartMillis, -1))

                If (anIsSingleSector) Then
                    'Create the sector crossing for the single sector track.
                    Dim aSectorTime As AdvSectorTimeLineCrossing = New AdvSectorTimeLineCrossing(aCar.CarNumber, "1", aLapCrossingTime - aSessionStartMillis, aLapTime, True, aLapCrossingTime - aSessionStartMillis, False)
                    aRetList.Add(aSectorTime)
                End If

                ' Status 2 or 3 marks the passing as a pit entry or exit; any other value is an
                ' ordinary line crossing.
                Dim aBasicTimeCrossingMessage As New BasicTimeCrossingMessage(aCar.CarNumber, aLapTime, aLapCrossingTime - aSessionStartMillis, aPassingStatus = 3 OrElse aPassingStatus = 2, False)
                aRetList.Add(aBasicTimeCrossingMessage)
            End If
        End If

        'Relying on this to always be the total laps so we can use it to count the actual laps
        Dim aLapCountStr As String = ""
        Dim aCurrentLapNumber As Integer = -1
        If (aDict.TryGetValue("Laps", aLapCountStr) AndAlso Integer.TryParse(aLapCountStr, aCurrentLapNumber)) Then
            ' Laps is taken as the car's total lap count. Double.MaxValue is passed as the time,
            ' and the timestamp is myCurrentSessionTime, which may already include this line's
            ' crossing.
            Dim aTotalLapTimeMessage As New SessionResultsUpdateMessage(True, aCar.CarNumber, aCurrentLapNumber, Double.MaxValue, myCurrentSessionTime)
            aRetList.Add(aTotalLapTimeMessage)
        End If
        Dim aFastestLap As String = ""
        Dim aFastestLapNumber As Long = -1
        Dim aFastestLapNr As String = ""
        Dim aFastestLapNrNumber As Integer = -1
        ' FastLap and FastLapNr must both parse and be positive, and neither may equal its type's
        ' MaxValue. Example: FastLap=88120000 with FastLapNr=5 reports lap 5 as 88.12.
        If (aDict.TryGetValue("FastLap", aFastestLap) AndAlso aDict.TryGetValue("FastLapNr", aFastestLapNr) AndAlso
                Long.TryParse(aFastestLap, aFastestLapNumber) AndAlso Integer.TryParse(aFastestLapNr, aFastestLapNrNumber) AndAlso
                aFastestLapNumber > 0 AndAlso aFastestLapNumber <> Long.MaxValue AndAlso aFastestLapNrNumber > 0 AndAlso aFastestLapNrNumber <> Integer.MaxValue) Then

            aRetList.Add(New SessionResultsUpdateMessage(False, aCar.CarNumber, aFastestLapNrNumber, aFastestLapNumber / 1000000.0, myCurrentSessionTime))
        End If

        Return aRetList.ToArray()
    End Function

    ''' <summary>
    ''' A missing or empty HeatID is ignored. Any other HeatID is registered the first time it
    ''' appears, even if the line carries nothing else, so later lap lines can find it once it
    ''' becomes active.
    ''' </summary>
    Private Function HandleSessionInformationMessage(ByVal aDict As Dictionary(Of String, String), ByVal messageTime As DateTime) As BaseTimingMessage()
        Dim eSessionID As String = ""
        If (Not aDict.TryGetValue("HeatID", eSessionID)) Then Return Nothing
        If eSessionID = "" Then Return Nothing

        Dim session As SessionInfo = Nothing
        If (Not mySessionDictionary.TryGetValue(eSessionID, session)) Then
            session = New SessionInfo() With {.HeatID = eSessionID}
            mySessionDictionary.Add(eSessionID, session)
        End If

        ' UpdateSession always returns a list, so the Nothing check here never changes the result.
        Dim updates As List(Of BaseTimingMessage) = UpdateSession(aDict, session, messageTime)
        If (updates Is Nothing) Then Return Nothing

        Return updates.ToArray()
    End Function

    ''' <summary>
    ''' Applies only the fields present in the line and leaves the others as they were. It then
    ''' enforces a single active heat and emits a SessionInfoMessage on the transition to active,
    ''' plus a status heartbeat while active.
    ''' </summary>
    Private Function UpdateSession(ByVal aDict As Dictionary(Of String, String), session As SessionInfo, ByVal messageTime As DateTime) As List(Of BaseTimingMessage)
        Dim sessionMessages As New List(Of BaseTimingMessage)

        Dim HeatName As String = ""
        Dim HeatType As String = ""
        Dim aStatusStr As String = ""
        Dim oldIsActiveValue As Boolean = session.IsActive

        If (aDict.TryGetValue("HeatName", HeatName)) Then
            session.HeatName = HeatName.Trim().Trim(""""c).Trim()
        End If

        ' Only "R" after trimming and unquoting gives RACE; every other value gives PRACTICE. A
        ' heat that never receives HeatType keeps OTHER.
        If (aDict.TryGetValue("HeatType", HeatType)) Then
            HeatType = HeatType.Trim().Trim(""""c).Trim()
            If HeatType = "R" Then
                session.HeatType = eSessionType.RACE
            Else
                session.HeatType = eSessionType.PRACTICE
            End If
        End If

        If (aDict.TryGetValue("Status", aStatusStr)) Then
            ' Matching ignores case and quotes. "code60" is shown as Yellow. "finish" and
            ' "completed" deactivate the heat but leave its last flag status in place. An
            ' unrecognised status changes nothing.
            Select Case (aStatusStr.Trim().Trim(""""c).Trim().ToLower())
                Case "active"
                    session.IsActive = True
                    session.SessionStatus = eTrackStatus.Green

                Case "green"
                    session.IsActive = True
                    session.SessionStatus = eTrackStatus.Green

                Case "yellow"
                    session.IsActive = True
                    session.SessionStatus = eTrackStatus.Yellow

                Case "red"
                    session.IsActive = True
                    session.SessionStatus = eTrackStatus.Red

                Case "code60"
                    session.IsActive = True
                    session.SessionStatus = eTrackStatus.Yellow

                Case "finish", "completed"
                    session.IsActive = False
            End Select

        End If

        Dim sessionStartStr As String = ""
        Dim sessionStartMillis As Long
        ' Same scaling as the lap times: TimeStarted=3000000000 gives StartTime 3000, the origin
        ' that HandleLapDataMessage subtracts from crossing times.
        If (aDict.TryGetValue("TimeStarted", sessionStartStr) AndAlso Long.TryParse(sessionStartStr, sessionStartMillis)) Then
            session.StartTime = sessionStartMillis / 1000000.0
        End If

        Dim sessionLengthStr As String = ""
        Dim sessionLength As Long
        If (aDict.TryGetValue("TimeLength", sessionLengthStr) AndAlso Long.TryParse(sessionLengthStr, sessionLength)) Then
            session.TimeLength = sessionLength / 1000000.0
        End If

        ' Activating this heat deactivates every other one. Lap data for the previous heat is then
        ' rejected by IsHeatActive.
        If session.IsActive Then
            For Each otherSession As SessionInfo In mySessionDictionary.Values
                If (otherSession.HeatID <> session.HeatID) Then otherSession.IsActive = False
            Next
        End If

        ' Fires only when the heat goes from inactive to active. A heat that is already active and
        ' receives further status lines only produces heartbeats. A heat that finished and later
        ' becomes active again triggers a new SessionInfoMessage.
        If (session.IsActive AndAlso (oldIsActiveValue = False)) Then
            'This is a switch to a new heat so we are getting a new Session Info

            Me.HandleSessionNameChange()

            ' HeatName is passed for both name arguments. If no HeatName has arrived yet, it is
            ' Nothing.
            Dim sessionInfoMessage As New SessionInfoMessage(session.HeatName, session.HeatName, session.HeatType, Me, messageTime)
            sessionMessages.Add(sessionInfoMessage)
        End If

        ' Every session line for the active heat resends its flag status, including lines that
        ' only update names or times.
        If (session.IsActive) Then sessionMessages.Add(New HeartbeatMessage(session.SessionStatus, -1, -1, -1, -1))

        Return sessionMessages
    End Function

    ''' <summary>
    ''' Empty hook called by UpdateSession when a heat becomes active; subclasses override it.
    ''' </summary>
    Protected Overridable Sub HandleSessionNameChange()

    End Sub

    Protected Function GetStartTimeOfHeat(ByVal aHeatID As String) As Double
        Dim session As SessionInfo = Nothing
        ' Double.MaxValue marks an unknown heat; HandleLapDataMessage checks for exactly this
        ' value.
        If Not mySessionDictionary.TryGetValue(aHeatID, session) Then Return Double.MaxValue
        Return session.StartTime
    End Function

    Protected Function IsHeatActive(ByVal aHeatID As String) As Boolean
        Dim session As SessionInfo = Nothing
        If (mySessionDictionary.TryGetValue(aHeatID, session)) Then Return session.IsActive
        Return False
    End Function

    ''' <summary>
    ''' Returns the StartTime of the first active heat found. Because UpdateSession keeps at most
    ''' one heat active, this is that heat's start, or Double.MaxValue if none is active.
    ''' </summary>
    Private Function GetStartTimeOfActiveHeat() As Double
        For Each session In mySessionDictionary.Values
            If (session.IsActive) Then Return session.StartTime
        Next
        Return Double.MaxValue
    End Function

    Protected Function GetCurrentTrackStatus(ByVal aHeatID As String) As eTrackStatus
        Dim session As SessionInfo = Nothing
        If (mySessionDictionary.TryGetValue(aHeatID, session)) Then Return session.SessionStatus
        Return eTrackStatus.None
    End Function

    ''' <summary>
    ''' Returns Nothing whatever the line contains, so DataID 4 lines produce only their raw text
    ''' message.
    ''' </summary>
    Private Function HandleSessionTimeMessage(ByVal aDict As Dictionary(Of String, String)) As BaseTimingMessage()


        Return Nothing
    End Function


    Private Function HandleRaceControlMessage(ByVal aDict As Dictionary(Of String, String)) As BaseTimingMessage()
        Dim content As String = Nothing
        If Not aDict.TryGetValue("Content", content) Then Return Nothing

        ' Outer quotes are stripped from Content. The message is stamped with the latest session
        ' time taken from lap data, not with the line's own time.
        Return {New GeneralRaceControlMessage(content.Trim().Trim(""""c), myCurrentSessionTime)}
    End Function

    ''' <summary>
    ''' Registers the car under EnrollmentID on first sight. It then emits an optional class message
    ''' and a competitor message keyed by StartNumber, and resends the drivers already known for
    ''' that car. EnrollmentID and StartNumber are both required; without either the line yields
    ''' nothing.
    ''' </summary>
    Private Function HandleEnrollmentMessage(ByVal aDict As Dictionary(Of String, String)) As BaseTimingMessage()
        Dim aMsgRet As New List(Of BaseTimingMessage)

        Dim aCarID As String = ""
        Dim aStartNumber As String = ""
        ' This marker string stands for "field absent". It is compared against below to decide
        ' whether a vehicle description exists.
        Dim aTeamName As String = "%^&*&^%"
        Dim aVehicleBrand As String = "%^&*&^%"
        Dim aVehicleType As String = "%^&*&^%"
        Dim aClassIDStr As String = ""
        If (Not aDict.TryGetValue("EnrollmentID", aCarID)) Then Return Nothing

        ' Start Number is the unique identifier for the car number (Bib)
        If (Not aDict.TryGetValue("StartNumber", aStartNumber)) Then Return Nothing
        aStartNumber = aStartNumber.Trim().Trim(""""c).Trim()

        ' The car keeps the first StartNumber it was enrolled with. A later enrollment with a
        ' different StartNumber changes the competitor message but not the number used in lap and
        ' driver messages.
        If (Not myCars.ContainsKey(aCarID)) Then
            Dim aCar As New Car(aCarID, aStartNumber)
            myCars.Add(aCarID, aCar)
        End If

        If (aDict.TryGetValue("TeamName", aTeamName)) Then
            aTeamName = aTeamName.Trim().Trim(""""c).Trim()
        Else
            aTeamName = "%^&*&^%"
        End If

        If (aDict.TryGetValue("VehicleBrand", aVehicleBrand)) Then
            aVehicleBrand = aVehicleBrand.Trim().Trim(""""c).Trim()
        Else
            aVehicleBrand = "%^&*&^%"
        End If

        If (aDict.TryGetValue("VehicleType", aVehicleType)) Then
            aVehicleType = aVehicleType.Trim().Trim(""""c).Trim()
        Else
            aVehicleType = "%^&*&^%"
        End If

        ' Without RaceClass the competitor is filed under "Unknown" and no ClassInformationMessage
        ' is sent. With it, the class ID doubles as its display name.
        If (Not aDict.TryGetValue("RaceClass", aClassIDStr)) Then
            aClassIDStr = "Unknown"
        Else
            aClassIDStr = aClassIDStr.Trim().Trim(""""c).Trim()
            Dim aClassMessage As New ClassInformationMessage(aClassIDStr, aClassIDStr)
            aMsgRet.Add(aClassMessage)
        End If

        ' Builds "brand type" from whichever parts are present. Brand=X with Type=Y gives "X Y".
        ' Brand alone gives "X " trimmed to "X". If both are absent, the absent-field marker is
        ' passed on.
        Dim aCarString As String = ""
        Dim aCarExists As Boolean = False
        If aVehicleBrand <> "%^&*&^%" Then
            aCarString = aVehicleBrand & " "
            aCarExists = True
        End If
        If aVehicleType <> "%^&*&^%" Then
            aCarString = aCarString & aVehicleType
            aCarExists = True
        End If
        If Not aCarExists Then
            aCarString = "%^&*&^%"
        Else
            aCarString = aCarString.Trim()
        End If

        Dim aCompetitorMessage As New CompetitorMessage(aStartNumber, aStartNumber, -1, 1, aClassIDStr, aTeamName, aCarString)
        aMsgRet.Add(aCompetitorMessage)

        ' Resend the drivers already known for this car
        For Each aDriver As Driver In myDrivers.Values
            If aDriver.CarID = aCarID Then
                aMsgRet.Add(New DriverMessage("", aDriver.DriverName, aStartNumber, False))
            End If
        Next

        Return aMsgRet.ToArray()
    End Function


    ''' <summary>
    ''' Requires EnrollmentID and DriverID and at least one non-empty name part. Example: NameF="A"
    ''' and NameL="B" give "A B". First and middle names alone keep a trailing space.
    ''' </summary>
    Private Function HandleDriverMessage(ByVal aDict As Dictionary(Of String, String)) As BaseTimingMessage()
        Dim aCarID As String = ""
        Dim aFirstName As String = ""
        Dim aMiddleName As String = ""
        Dim aLastName As String = ""
        Dim aDriverID As String = ""
        If (Not aDict.TryGetValue("EnrollmentID", aCarID)) Then Return Nothing
        If (Not aDict.TryGetValue("DriverID", aDriverID)) Then Return Nothing

        If (aDict.TryGetValue("NameF", aFirstName)) Then
            aFirstName = aFirstName.Trim().Trim(""""c).Trim()
        End If

        If (aDict.TryGetValue("NameM", aMiddleName)) Then
            aMiddleName = aMiddleName.Trim().Trim(""""c).Trim()
        End If

        If (aDict.TryGetValue("NameL", aLastName)) Then
            aLastName = aLastName.Trim().Trim(""""c).Trim()
        End If

        Dim Name As String = ""
        If (aFirstName <> "") Then Name &= aFirstName & " "
        If (aMiddleName <> "") Then Name &= aMiddleName & " "
        If (aLastName <> "") Then Name &= aLastName


        If Name = "" Then Return Nothing

        ' The driver is stored even when its car is not enrolled yet, so a later enrollment line
        ' can resend it. The first name seen for a DriverID is the one stored, while the message
        ' below always uses the name from the current line.
        If (Not myDrivers.ContainsKey(aDriverID)) Then
            Dim aDriver As New Driver(aCarID, aDriverID, Name)
            myDrivers.Add(aDriverID, aDriver)
        End If

        Dim aCar As Car = Nothing
        If (myCars.TryGetValue(aCarID, aCar)) Then
            Dim aMessage As BaseTimingMessage = New DriverMessage("", Name, aCar.CarNumber, False)
            Return {aMessage}
        Else
            ' The driver is remembered, but nothing is emitted until its car is known.
            Return Nothing
        End If

    End Function

#Region "ISocketServerTSMessageParser"

    ''' <summary>
    ''' A single property serves as the Timeout of both socket interfaces.
    ''' </summary>
    Private ReadOnly Property ISocketServerTSMessageParser_Timeout As Integer Implements ISocketServerTSMessageParser.Timeout, ISocketTSMessageParser.Timeout
        Get
            Return 10000
        End Get
    End Property


    ''' <summary>
    ''' Builds one start/finish sector "S1" with ID "1", no macro sectors, mini sectors or speed
    ''' traps, and a track length of 1000. Subclasses can override it to describe a different
    ''' layout.
    ''' </summary>
    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim aSectorInfo As SectorInfo = New SectorInfo("S1", "1", "1", 1000, True, True)
        Dim aTrackStartFinish As New List(Of SectorInfo)
        aTrackStartFinish.Add(aSectorInfo)
        Dim aTrackMarcoSector As New List(Of SectorInfo)
        Dim aSpeedTraps As New List(Of SpeedTrapInfo)
        Dim aMiniSectors As New List(Of SectorInfo)
        Return New AdvTrackInformationMessage(aTrackStartFinish, aTrackMarcoSector, aMiniSectors, aSpeedTraps, New List(Of SectorInfo), "Default TimeService Track", 1000.0, 1, "1", False)
    End Function

    ''' <summary>
    ''' Returns 0 for every list and never inspects the messages.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(ByVal completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession

        Return 0
    End Function

    ''' <summary>
    ''' Raises SubmitBaseTimingMessage with the given list. It is not called from this class itself,
    ''' so it is available to subclasses.
    ''' </summary>
    Protected Sub SubmitBaseTimingMessages(ByVal aList As List(Of BaseTimingMessage))
        RaiseEvent SubmitBaseTimingMessage(Me, New SubmitBaseTimingMessageEventArgs(aList))
    End Sub

#End Region

#Region "ISocketTSMessageParser"
    Public Sub HandleSocketConnectionMade(ByVal args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

    End Sub

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub


    ''' <summary>
    ''' Appends the new chunk to the carried-over buffer and parses each complete CRLF-terminated
    ''' line. Example: a buffer of CRLF "A=1" CRLF "B" drops the leading empty line, parses "A=1",
    ''' and keeps "B" for the next call. A line split across two chunks is therefore parsed only
    ''' once it has been completed.
    ''' </summary>
    Public Function ProcessSocketStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim Ret As New List(Of BaseTimingMessage)

        myMessageString &= streamData
        Dim pos As Integer = myMessageString.IndexOf(vbCrLf)
        ' Strips empty lines at the front. Without this, pos would stay 0 and the main loop, which
        ' needs pos > 0, would stop while complete lines were still waiting behind the blank ones.
        Do While pos = 0 AndAlso myMessageString.Length >= 2
            myMessageString = myMessageString.Remove(0, 2)
            pos = myMessageString.IndexOf(vbCrLf)
        Loop
        Do While pos > 0
            Dim aString As String = myMessageString.Substring(0, pos)
            ' Removes the line together with its two-character CRLF terminator.
            myMessageString = myMessageString.Remove(0, pos + 2)

            Dim msgs As BaseTimingMessage() = ProcessStream(aString, socketID)
            If Not msgs Is Nothing Then
                Ret.AddRange(msgs)
            End If

            pos = myMessageString.IndexOf(vbCrLf)
            Do While pos = 0 AndAlso myMessageString.Length >= 2
                myMessageString = myMessageString.Remove(0, 2)
                pos = myMessageString.IndexOf(vbCrLf)
            Loop
        Loop

        Return Ret.ToArray()
    End Function

#End Region

#Region "Enhanced Info"
    ''' <summary>
    ''' Per-heat state that UpdateSession fills in and the lap handler reads. SessionStatus starts
    ''' as Green, so a heat activated without a flag status reports Green.
    ''' </summary>
    Private Class SessionInfo
        Public Property HeatID As String
        Public Property HeatName As String
        Public Property HeatType As eSessionType = eSessionType.OTHER
        Public Property SessionStatus As eTrackStatus = eTrackStatus.Green
        Public Property IsActive As Boolean = False
        Public Property StartTime As Double
        Public Property TimeLength As Double
    End Class

    ''' <summary>
    ''' Identity is defined by DriverID for hashing and by CarID plus DriverID for Equals. Equal
    ''' drivers therefore always hash alike.
    ''' </summary>
    Protected Class Driver
        Private myCarID As String
        Private myDriverID As String
        Private myDriverName As String
        Private myHashCode As Integer

        Public ReadOnly Property CarID As String
            Get
                Return myCarID
            End Get
        End Property

        Public ReadOnly Property DriverID As String
            Get
                Return myDriverID
            End Get
        End Property

        Public ReadOnly Property DriverName As String
            Get
                Return myDriverName
            End Get
        End Property

        Public Sub New(ByVal aCarID As String, ByVal aDriverID As String, ByVal aDriverName As String)
            myCarID = aCarID
            myDriverID = aDriverID
            myDriverName = aDriverName
            ' The hash is cached from DriverID; both fields used by Equals are read-only after
            ' construction.
            myHashCode = myDriverID.GetHashCode()
        End Sub

        Public Overrides Function GetHashCode() As Integer
            Return myHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not GetType(Driver).IsAssignableFrom(obj.GetType()) Then Return False
            Dim other As Driver = DirectCast(obj, Driver)
            If Not CarID = other.CarID Then Return False
            If Not DriverID = other.DriverID Then Return False
            Return True
        End Function
    End Class

    ''' <summary>
    ''' LastLapTimeTOD holds the newest crossing time accepted for this car. It starts at -1 so the
    ''' first real crossing passes the comparison in HandleLapDataMessage.
    ''' </summary>
    Protected Class Car
        Private myCarID As String
        Private myCarNumber As String
        Private myHashCode As Integer
        Public Property LastLapTimeTOD As Double = -1
        Public Property IsInPits As Boolean = False

        Public ReadOnly Property CarID As String
            Get
                Return myCarID
            End Get
        End Property

        Public ReadOnly Property CarNumber As String
            Get
                Return myCarNumber
            End Get
        End Property

        Public Property Drivers As List(Of Driver) = New List(Of Driver)

        Public Sub New(ByVal aCarID As String, ByVal aCarNumber As String)
            myCarID = aCarID
            myCarNumber = aCarNumber
            ' The hash comes from CarID alone. Equals additionally compares CarNumber, so equal
            ' cars still share a hash.
            myHashCode = myCarID.GetHashCode()
        End Sub

        Public Overrides Function GetHashCode() As Integer
            Return myHashCode
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not GetType(Car).IsAssignableFrom(obj.GetType()) Then Return False
            Dim aCar As Car = DirectCast(obj, Car)
            If Not aCar.CarID = CarID Then Return False
            If Not aCar.CarNumber = CarNumber Then Return False
            Return True
        End Function
    End Class
#End Region

End Class
