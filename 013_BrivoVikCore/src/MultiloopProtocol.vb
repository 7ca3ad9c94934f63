' Parses a line-based timing feed into a RawTextMessage plus typed timing messages for each
' record. Each record starts with a $-prefixed type code, and its fields are split on a single
' separator character. Socket chunks, database rows and replay files all go through ReadMessage,
' which dispatches on the type code to one handler per record kind. The handlers share per-session
' state: $R resets it, $E registers cars, $U and $T describe timelines and sectors, and $L, $S and
' $C build a car's crossings, with $C lap messages held on the car until a later $S releases them.
' Heartbeat, flag and $X records store timing values that later records read.
Imports System.Collections.Concurrent
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports System.Text.RegularExpressions
Imports BrivoVik.Core.Definitions

''' <summary>
''' The GUID, display name and version register this parser; the same GUID is also the default of
''' PROTOCOL_ID.
''' </summary>
<TSMessageParser("{55259FE3-6817-4592-AC04-06FCD32182E2}", "Multiloop Timing Protocol", "1.0.0")>
Public Class MultiloopProtocol
    Implements ISocketTSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser


    ''' <summary>
    ''' Start timelines of the timing sectors from $T records, plus SFP when the start/finish line
    ''' is SF. HandleLineMessage only builds sector crossings for lines in this set, and
    ''' ResetSessionVariables does not clear it.
    ''' </summary>
    Private myKnownTimelines As New HashSet(Of String)
    ''' <summary>
    ''' Receives every line crossing and returns speeds for the traps registered from $T sections
    ''' whose names start with T.
    ''' </summary>
    Private mySpeedTrapCalculator As New SpeedTrapCalculator
    ''' <summary>
    ''' Name of the start/finish timeline. It starts as SF and is replaced by the end timeline of
    ''' the last rotated sector each time a $T record is fully handled.
    ''' </summary>
    Private myStartFinishLineName As String = "SF"
    ''' <summary>
    ''' Index into the $T sector list at which the lap starts. It is set from the
    ''' startfinishtimeline option or by auto-detection, and is used to rotate the sector list.
    ''' </summary>
    Protected myStartFinishTimeLineIndex As Integer = 0
    Protected myAutoDetectStartFinish As Boolean = False
    Protected myTimezoneOffset As Integer = 0
    ''' <summary>
    ''' Timeline name taken from the first word followed by an asterisk in the $U record; it is used
    ''' only when auto-detection is on.
    ''' </summary>
    Private myStartFinishTimelineNameForAutoDetection As String
    ''' <summary>
    ''' Wall-clock session start in seconds since midnight, set by every $R record and used by
    ''' several handlers to make feed times relative.
    ''' </summary>
    Private mySessionStartTime As Double = 0
    ''' <summary>
    ''' Set when a $T record defines no S sections; it makes HandleLapMessage queue a synthetic
    ''' sector crossing with each lap.
    ''' </summary>
    Private myIsOneSectorTrack As Boolean = False
    ''' <summary>
    ''' Splits socket data at carriage return plus line feed into record strings; one instance is
    ''' reused for every socket chunk.
    ''' </summary>
    Private myBuffer As New BeldeVel.Core.NETStandard.Communication.StringReceiveBuffer(Text.Encoding.ASCII.GetString({&HD, &HA}))

    ''' <summary>
    ''' Code page 1252 encoding, used to read replay files and to turn byte 166 into the field
    ''' separator character.
    ''' </summary>
    Public Shared MsgStringEncoding As Text.Encoding
    ''' <summary>
    ''' True once a $T record contains both WI and WO sections; it enables the pit commit and blend
    ''' messages in HandleLineMessage.
    ''' </summary>
    Private myHasPitCommitLines As Boolean = False


    Private myPitInCommitLine As String
    Private myPitOutBlendLine As String

    ''' <summary>
    ''' Gate for $T records in the base protocol. $U sets it and a session change clears it, so a $T
    ''' that arrives before the session's $U is passed through as raw text only.
    ''' </summary>
    Private myHasReceivedUMessage As Boolean = False


    Shared Sub New()
        ' Registers the code pages provider, which GetEncoding(1252) needs on .NET Core runtimes.
        ' The shared constructor does this once, before any instance reads a file.
        Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        MsgStringEncoding = System.Text.Encoding.GetEncoding(1252)
    End Sub


    ''' <summary>
    ''' Event name joined with session name from the last $R record; a change in this value triggers
    ''' the session reset.
    ''' </summary>
    Private myPreviousEventSessionName As String = ""
    ''' <summary>
    ''' Latest accepted PO crossing time per car, so a repeated or older PO record does not emit a
    ''' second pit-out.
    ''' </summary>
    Private myLastPitOutTime As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Cars that have had a line crossing with a non-zero time this session. Outside races, a car's
    ''' crossings get a zero sector time until the car is in this set.
    ''' </summary>
    Private myHasNonZeroSectorCrossing As New HashSet(Of String)

    ''' <summary>
    ''' Flag times from the latest $F record, in seconds; they only reach output through later
    ''' heartbeat messages.
    ''' </summary>
    Private myGreenTime As Double
    Private myYellowTime As Double
    Private myRedTime As Double

    ''' <summary>
    ''' Time remaining from the latest non-zero $X record, used as-is. It stays -1 until one arrives
    ''' and is only read in practice sessions.
    ''' </summary>
    Private myTimeRemainingFromX As Integer = -1

    ''' <summary>
    ''' Merges an external feed: it is told of every line and lap crossing, and it adds its own
    ''' sectors and speed traps to the track message.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager
    ''' <summary>
    ''' Session type from the last $R record; Q, P and S all map to Practice.
    ''' </summary>
    Private mySessionType As eSessionType


    ''' <summary>
    ''' Timing sectors from the last $T record, rotated so the lap starts at the chosen start/finish
    ''' line. HandleSectorMessage looks sectors up here by name.
    ''' </summary>
    Private myReorderedListOfSectors As List(Of DataContainers.SectorInfo) = New List(Of DataContainers.SectorInfo)
    ''' <summary>
    ''' When set, lap crossings never queue a LaptimeResultsUpdateMessage.
    ''' </summary>
    Protected myIgnoreLapCorrectionMessages As Boolean = False

    ''' <summary>
    ''' True when the $T track type is O; together with myIsQualy it suppresses lap number update
    ''' messages.
    ''' </summary>
    Protected myIsOval As Boolean = False

    Protected myIsQualy As Boolean = False


    ''' <summary>
    ''' Reads the options by lower-cased key, and values that fail to parse leave the defaults in
    ''' place. The time zone delta is in hours, since HandleAnnouncementMessage2 multiplies it by
    ''' 3600. With no options the feed manager is never initialized.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        If aConnectionOptions IsNot Nothing Then


            For Each keyValuePair In aConnectionOptions.AdditionalConnectionInformation

                If keyValuePair.Key.ToLower = "startfinishtimeline" AndAlso Not String.IsNullOrEmpty(keyValuePair.Value) Then
                    Dim lapLineIndex As Integer = 0
                    If Integer.TryParse(keyValuePair.Value, lapLineIndex) Then
                        myStartFinishTimeLineIndex = lapLineIndex
                    End If
                ElseIf keyValuePair.Key.ToLower = "autodetectfinishline" AndAlso Not String.IsNullOrEmpty(keyValuePair.Value) Then
                    If Not Boolean.TryParse(keyValuePair.Value, myAutoDetectStartFinish) Then myAutoDetectStartFinish = False
                ElseIf keyValuePair.Key.ToLower = "time zone delta" AndAlso Not String.IsNullOrEmpty(keyValuePair.Value) Then
                    Dim timezoneoffset As Integer = 0
                    If Integer.TryParse(keyValuePair.Value, timezoneoffset) Then
                        myTimezoneOffset = timezoneoffset
                    End If
                ElseIf keyValuePair.Key.ToLower = "ignore lap correction messages" Then
                    ' Only the text true, in any letter case, turns this on; any other value turns
                    ' it off.
                    myIgnoreLapCorrectionMessages = keyValuePair.Value.ToLower = "true"
                End If

            Next

            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is reset on disconnect, so cars, sectors and the receive buffer carry over to the
    ''' next connection.
    ''' </summary>
    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub


    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

    End Sub

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 5000
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    ''' <summary>
    ''' Returns the index of the first message that carries crossing data: a basic lap crossing, a
    ''' sector crossing whose SessionTime is above zero, or a speed trap crossing. It returns the
    ''' list count when there is none, which is 0 for an empty list.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim Idx As Integer = 0
        Do While Idx < aRawMessageList.Count AndAlso
            Not TypeOf aRawMessageList(Idx) Is BasicTimeCrossingMessage AndAlso
            Not (TypeOf aRawMessageList(Idx) Is AdvSectorTimeLineCrossing AndAlso CType(aRawMessageList(Idx), AdvSectorTimeLineCrossing).SessionTime > 0) AndAlso
            Not TypeOf aRawMessageList(Idx) Is SpeedTrapCrossingMessage
            Idx += 1
        Loop
        Return Idx
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the file in code page 1252. A $M announcement can span several lines: it is held,
    ''' following lines that do not start with $ are appended to it, and it is parsed when the next
    ''' $ line arrives, ahead of that line. Every other line, continuation lines included, is also
    ''' parsed on its own, so those without a known type code come back as raw text.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim lines As String() = System.IO.File.ReadAllLines(aFilePath, MsgStringEncoding)
        Dim messageList As New List(Of BaseTimingMessage)
        Dim currentMessageString As String = Nothing
        For Each sLine In lines
            If sLine.StartsWith("$M") Then
                currentMessageString = sLine
            Else
                If sLine.StartsWith("$") Then
                    If currentMessageString IsNot Nothing Then
                        Dim pendingParseResult = ReadMessage(currentMessageString)
                        If pendingParseResult IsNot Nothing Then
                            messageList.AddRange(pendingParseResult)
                        End If
                        currentMessageString = Nothing
                    End If
                ElseIf currentMessageString IsNot Nothing Then
                    ' Lines are joined with no separator, because ReadAllLines has already removed
                    ' the line breaks.
                    currentMessageString &= sLine
                End If
                Dim msgParseResult = ReadMessage(sLine)
                If msgParseResult IsNot Nothing Then
                    messageList.AddRange(msgParseResult)
                End If

            End If
        Next

        Return messageList.ToArray
    End Function

    ''' <summary>
    ''' Each stream string is parsed as a single record, without going through the receive buffer.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return ReadMessage(streamData)
    End Function

    ''' <summary>
    ''' The shared buffer splits the chunk into record strings at CRLF. Each record is parsed in
    ''' arrival order and the results are concatenated.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim messageStrings As String() = myBuffer.ReceiveData(streamData)
        Dim messageList As New List(Of BaseTimingMessage)
        For Each sMessage In messageStrings
            Dim msgParseResult = ReadMessage(sMessage)
            If msgParseResult IsNot Nothing Then
                messageList.AddRange(msgParseResult)
            End If

        Next
        Return messageList.ToArray
    End Function

    ''' <summary>
    ''' Splits the record on the character that code page 1252 gives for byte 166 and dispatches on
    ''' the first field. The field indexes in the handlers count from this split, with the type code
    ''' at index 0. Handlers index fields by position, so a short record or bad hex throws; the
    ''' catch turns any such failure, and any unknown type code, into a lone RawTextMessage.
    ''' </summary>
    Private Function ReadMessage(aMessage As String) As BaseTimingMessage()
        Try
            Dim splitMessage As String() = aMessage.Split(MsgStringEncoding.GetChars({166})(0), StringSplitOptions.None)

            Select Case splitMessage(0)
                Case "$H"
                    Return HandleHeartbeatMessage(aMessage, splitMessage)
                Case "$E"
                    Return HandleEntryMessage(aMessage, splitMessage)
                Case "$R"
                    Return HandleSessionMessage(aMessage, splitMessage)
                Case "$C"
                    Return HandleLapMessage(aMessage, splitMessage)
                Case "$T"
                    Return HandleTrackMessage(aMessage, splitMessage)
                Case "$S"
                    Return HandleSectorMessage(aMessage, splitMessage)
                Case "$L"
                    Return HandleLineMessage(aMessage, splitMessage)
                Case "$A"
                    ' For the base PROTOCOL_ID no Return runs here, so the function yields Nothing
                    ' and callers add nothing for $A. Only subclasses with another id parse it.
                    If PROTOCOL_ID <> Guid.Parse("{55259FE3-6817-4592-AC04-06FCD32182E2}") Then
                        Return HandleAnnouncementMessage2(aMessage, splitMessage)
                    End If
                Case "$M"
                    Return HandleAnnouncementMessage(aMessage, splitMessage)
                ' $O and $Q share one handler and one field layout.
                Case "$O"
                    Return HandleOverallResultsMessage(aMessage, splitMessage)
                Case "$Q"
                    Return HandleOverallResultsMessage(aMessage, splitMessage)
                Case "$W"
                    Return HandleWeatherMessage(aMessage, splitMessage)
                Case "$P"
                    Return HandleTelemtryMessage(aMessage, splitMessage)
                Case "$U"
                    Return HandleTrackTimelinesMessage(aMessage, splitMessage)
                Case "$F"
                    Return HandleFlagInformationMessage(aMessage, splitMessage)
                Case "$X"
                    Return HandleSecondHeartbeatMessage(aMessage, splitMessage)
                Case Else
                    Return New BaseTimingMessage() {New RawTextMessage(aMessage)}
            End Select
        Catch ex As Exception
            Return New BaseTimingMessage() {New RawTextMessage(aMessage)}
        End Try
    End Function

    ''' <summary>
    ''' All fields are hex. Field 4 is the session time in ticks, e.g. 186A0 = 100000 / 10000 = 10
    ''' s. The timestamp is today's local midnight plus that time, in UTC milliseconds.
    ''' </summary>
    Private Function HandleWeatherMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim resultList As New List(Of BaseTimingMessage)
        resultList.Add(New RawTextMessage(aMessage))
        Dim SessionTime As Double = Convert.ToInt32(splitMessage(4), 16) / TIME_PRECISION
        Dim sessionTimeSinceStart As Double = SessionTime - mySessionStartTime

        Dim timeNow As DateTime = Date.Now.Date
        timeNow = timeNow.AddSeconds(SessionTime)
        Dim unixTimeStampMillis As Double = timeNow.ToUniversalTime.GetUnixTimestampMillisecond

        ' The temperature is converted from Fahrenheit and stored as an Integer, so 50 hex = 80
        ' gives 26.67, which becomes 27.
        Dim airtemp As Integer = ((Convert.ToInt32(splitMessage(5), 16) - 32) * (5 / 9))
        Dim humidity As Integer = Convert.ToInt32(splitMessage(6), 16)
        Dim pressure As Double = (Convert.ToInt32(splitMessage(7), 16) / 100) * 3.38638
        ' Wind speed is scaled from miles to kilometres per hour and rounded, because it is stored
        ' as an Integer.
        Dim windSpeedKph As Integer = (Convert.ToInt32(splitMessage(8), 16)) * 1.60934
        Dim windDir As Integer = Convert.ToInt32(splitMessage(9), 16)
        ' Wind direction is a 0 to 255 value spread over 360 degrees: 40 hex = 64 gives 90.
        Dim windDirDegrees = 360.0 * windDir / &H100

        ' Field 10 counts track sensors, and each sensor takes two fields starting at 11: a name,
        ' then a hex temperature in hundredths. Sensor Idx 1 therefore uses fields 13 and 14.
        Dim numOfTrackSensors As Integer = Convert.ToInt32(splitMessage(10), 16)
        Dim trackSensorTemps As New List(Of TrackLineTemperatureItem)
        For Idx = 0 To numOfTrackSensors - 1
            Dim tempSplitMessageIdx As Integer = 12 + (2 * Idx)
            Dim temp As Double = Convert.ToInt32(splitMessage(tempSplitMessageIdx), 16) / 100
            trackSensorTemps.Add(New TrackLineTemperatureItem(splitMessage(tempSplitMessageIdx - 1), temp))
        Next

        ' Track temperature is the mean of the sensor values, or 0 when there are no sensors.
        Dim tempMsg = New WeatherTSMessage(sessionTimeSinceStart, unixTimeStampMillis, windSpeedKph, windDirDegrees, airtemp, pressure, humidity, If(trackSensorTemps.Count = 0, 0, trackSensorTemps.Average(Function(x) x.Value)), trackSensorTemps)

        resultList.Add(tempMsg)

        Return resultList.ToArray
    End Function

    ''' <summary>
    ''' Unlike most records, fields 3 to 5 are parsed as decimal by CInt. Push to pass counts as
    ''' active only when field 5 is 1.
    ''' </summary>
    Private Function HandleTelemtryMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim resultList As New List(Of BaseTimingMessage)
        resultList.Add(New RawTextMessage(aMessage))

        Dim competitorID = splitMessage(1)
        Dim rpm As Integer = CInt(splitMessage(3))
        Dim gear As Integer = CInt(splitMessage(4))
        Dim pushToPass As Integer = CInt(splitMessage(5))

        Dim ptpMsg As New PushToPassMessage(competitorID, Nothing, gear, rpm, pushToPass = 1)
        resultList.Add(ptpMsg)

        Dim currentTire As String = splitMessage(2)
        ' Tyre updates are skipped when field 2 is empty and for cars currently in the pit list.
        If Not String.IsNullOrEmpty(currentTire) AndAlso Not myListOfCarsInPit.Contains(competitorID) Then
            ' Two-character codes ending in X are kept whole; any other code longer than one
            ' character is cut to its first character, so PX stays PX and PR becomes P. The same
            ' compound is reported for all four wheels.
            If currentTire.Length <> 2 OrElse (currentTire.Length = 2 AndAlso currentTire(1) <> "X") Then
                If currentTire.Length > 1 Then
                    currentTire = currentTire(0)
                End If
            End If
            Dim tempTire As New Definitions.DataContainers.StintTyre(currentTire, currentTire, True)
            Dim tireSet As New Definitions.DataContainers.StintTyreSet(tempTire, tempTire, tempTire, tempTire)
            resultList.Add(New StintTyresMessage(competitorID, tireSet))
        End If

        If splitMessage.Length <> 17 Then
            Dim debug As Integer = splitMessage.Length
        End If

        Return resultList.ToArray
    End Function



    ''' <summary>
    ''' Handles a $L timeline crossing: field 4 is the car, 6 the timeline, 8 the hex time in ticks
    ''' and 10 a pit flag compared with P and T. Each crossing that is not skipped yields a
    ''' LoopCrossingMessage, then pit, sector or commit handling by timeline, then feed manager and
    ''' speed trap results. Sector crossings are not emitted here; they are parked on the car for
    ''' HandleSectorMessage to complete.
    ''' </summary>
    Private Function HandleLineMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim competitorID = splitMessage(4)
        Dim timelineName = splitMessage(6)
        Dim lineCrossingTimeHex = splitMessage(8)
        Dim inOrOutOfPit = splitMessage(10)

        Dim sessionTime As Double = Convert.ToInt32(lineCrossingTimeHex, 16) / TIME_PRECISION
        Dim tempList As New List(Of BaseTimingMessage)
        tempList.Add(New RawTextMessage(aMessage))

        ' Cars not registered by $E still produce loop, pit and speed trap messages, but keep no
        ' per-car crossing state.
        Dim car = If(myListOfCars.ContainsKey(competitorID), myListOfCars(competitorID), Nothing)
        Dim lastPitOut As Double = -1
        If car IsNot Nothing Then

            If car.LastCrossingInPits AndAlso myListOfSectorsToAvoidAfterPits.Contains(timelineName) Then
                'We get some subsequent timing lines after a car comes out of the pit
                'esp T1 and SS1, which are causing our speeds to go nuts, so we're just going
                'to ignore any after SF to get it started and then after our PO to the next
                'section entrance
                Return tempList.ToArray
            End If

            ' This flag is not updated when the crossing is skipped above, so the car stays in
            ' that state through any SS1 and T1 crossings until it crosses another line.
            car.LastCrossingInPits = (inOrOutOfPit = "P")
        End If

        If myLastPitOutTime.ContainsKey(competitorID) Then
            lastPitOut = myLastPitOutTime(competitorID)
        End If

        tempList.Add(New LoopCrossingMessage(competitorID, timelineName, -1, sessionTime, False))

        If timelineName = "PI" Then


            If Not myListOfCarsInPit.Contains(competitorID) Then myListOfCarsInPit.Add(competitorID)

            Dim piMsg As New PitInMessage(competitorID, sessionTime, -1)
            tempList.Add(piMsg)

        ElseIf timelineName = "PO" AndAlso lastPitOut < sessionTime Then
            ' Only a PO later than the car's previous one counts, and the default of -1 lets the
            ' first one through. An older or repeated PO drops to the remaining branches instead.
            myLastPitOutTime(competitorID) = sessionTime

            Dim poMsg As New PitOutMessage(competitorID, sessionTime, -1, -1)
            tempList.Add(poMsg)
            If myListOfCarsInPit.Contains(competitorID) Then
                myListOfCarsInPit.Remove(competitorID)
            End If

            If myHasPitCommitLines Then
                tempList.Add(New PitCommitBlendMessage(competitorID, Math.Round(sessionTime), 1))
            End If

        ElseIf myKnownTimelines.Contains(timelineName) Then


            ' With the default SF line, both SF and SFP count as start/finish; otherwise only the
            ' configured name does. Crossing SF, but not SFP, takes the car out of the pit list.
            Dim isStartFinish As Boolean
            If myStartFinishLineName = "SF" Then
                isStartFinish = (timelineName = "SF" OrElse timelineName = "SFP")
            Else
                isStartFinish = timelineName = myStartFinishLineName
            End If

            If isStartFinish Then
                If timelineName <> "SFP" Then
                    If myListOfCarsInPit.Contains(competitorID) Then
                        myListOfCarsInPit.Remove(competitorID)
                    End If
                End If
            End If


            ' The sector time is zeroed when the crossing time is 0, and outside races also for a
            ' car's first non-zero crossing, because the set is only updated afterwards. In
            ' practice, times 50 then 120 give sector times 0 then 120; in a race they give 50
            ' then 120.
            Dim sectorTime As Double = sessionTime

            If sessionTime = 0 OrElse (Not myHasNonZeroSectorCrossing.Contains(competitorID) AndAlso mySessionType <> eSessionType.Race) Then
                sectorTime = 0
            End If

            If sessionTime > 0 AndAlso Not myHasNonZeroSectorCrossing.Contains(competitorID) Then
                myHasNonZeroSectorCrossing.Add(competitorID)
            End If

            ' In a race, a zero sector time comes with the local wall-clock seconds since midnight
            ' as an override, rounded to whole seconds.
            Dim overrideTime As Integer = -1
            If mySessionType = eSessionType.Race AndAlso sectorTime = 0 Then
                Dim timeNow As Date = Date.Now
                overrideTime = timeNow.TimeOfDay.TotalSeconds
            End If

            ' The crossing is stored per car and timeline, replacing any earlier one that a $S
            ' record has not yet completed.
            Dim advSecTLCross As New AdvSectorTimeLineCrossing(competitorID, timelineName, overrideTime, -1, isStartFinish, sectorTime, False, inOrOutOfPit = "T")

            If car IsNot Nothing Then
                car.LastLineCrossingsLookUp(timelineName) = advSecTLCross
            End If

            ' For SFP under the default line, a car that has already crossed a track sector gets a
            ' lap crossing with lap time Double.MaxValue at this sector time. When SFP is the
            ' car's first line, it only sets FirstCrossingIsSFP, which stops HandleLapMessage
            ' adding one to practice lap numbers.
            If car IsNot Nothing AndAlso timelineName = "SFP" AndAlso myStartFinishLineName = "SF" Then
                If car.HasCrossedASectorOnTrack Then
                    car.LastElapsedTime = sectorTime
                    tempList.Add(New BasicTimeCrossingMessage(competitorID, Double.MaxValue, sectorTime, True, False))
                Else
                    car.FirstCrossingIsSFP = True
                End If
            ElseIf car IsNot Nothing Then
                car.HasCrossedASectorOnTrack = True
            End If
        ElseIf myHasPitCommitLines Then
            ' Lines that are not sector timelines may be the pit commit or blend lines found in
            ' the $T record.
            If timelineName = myPitInCommitLine Then
                tempList.Add(New PitCommitBlendMessage(competitorID, ePitCommitAction.INITIATE, sessionTime))
            ElseIf timelineName = myPitOutBlendLine Then
                tempList.Add(New PitCommitBlendMessage(competitorID, ePitCommitAction.BLEND, sessionTime))
            End If
        End If


        ' The feed manager receives the session start and the crossing time plus the session
        ' start, passed through GetSecondsSinceStartOfDay.
        tempList.AddRange(myFeedManager.ProcessExternalLoopCrossing(competitorID, timelineName, mySessionStartTime, GetSecondsSinceStartOfDay(sessionTime + mySessionStartTime)))
        ' Every crossing, pit lines included, goes to the speed trap calculator, and each speed it
        ' returns becomes a SpeedTrapCrossingMessage at this crossing's time.
        Dim speedTrapCalcResult = mySpeedTrapCalculator.HandleTimelineCrossing(competitorID, timelineName, sessionTime)
        For Each str As SpeedTrapCalculatorResult In speedTrapCalcResult
            tempList.Add(New SpeedTrapCrossingMessage(competitorID, str.SpeedTrapName, str.Speed, -1, -1, sessionTime, True))
        Next

        Return tempList.ToArray
    End Function

    ''' <summary>
    ''' Completes the crossing that HandleLineMessage parked for the sector's end timeline: field 4
    ''' is the car, 6 the sector name and 8 the hex sector time. Cars not registered by $E get raw
    ''' text only. The sector time is added to the car's rolling lap time, and reaching the
    ''' start/finish sector releases the lap messages queued by HandleLapMessage, after the sector
    ''' crossing.
    ''' </summary>
    Private Function HandleSectorMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim competitorID = splitMessage(4)
        Dim sector = splitMessage(6)
        Dim sectorCrossingTimeHex = splitMessage(8)

        Dim tempList As New List(Of BaseTimingMessage)
        tempList.Add(New RawTextMessage(aMessage))

        Dim car = If(myListOfCars.ContainsKey(competitorID), myListOfCars(competitorID), Nothing)

        If car Is Nothing Then
            Return tempList.ToArray
        Else
            ' Hex-letter sector names such as SAB become S10B before the lookup. A name that makes
            ' DeHexSectorName throw ends in ReadMessage's catch, which returns raw text.
            If Not String.IsNullOrEmpty(sector) Then sector = DeHexSectorName(sector)

            Dim secInfo = myReorderedListOfSectors.FirstOrDefault(Function(x) x.SectorName = sector)
            ' An unknown sector still releases the car's queued messages before returning.
            If secInfo Is Nothing Then
                tempList.AddRange(car.ExtraCrossingMessages)
                car.ExtraCrossingMessages.Clear()

                'Can't find a matching sector, so just ignore this
                Return tempList.ToArray
            End If
            Dim sectorTime As Double = Convert.ToInt32(sectorCrossingTimeHex, 16) / TIME_PRECISION

            Dim isStartFinishSector = (myStartFinishLineName = secInfo.EndTimeLine)
            car.RollingLapTime += sectorTime

            ' The parked crossing is emitted once and then set to Nothing, so a repeated $S for
            ' the same sector adds no second crossing.
            If car.LastLineCrossingsLookUp.ContainsKey(secInfo.EndTimeLine) AndAlso car.LastLineCrossingsLookUp(secInfo.EndTimeLine) IsNot Nothing Then
                Dim secTLC = car.LastLineCrossingsLookUp(secInfo.EndTimeLine)
                secTLC.SectorTime = sectorTime
                tempList.Add(secTLC)

                ' In practice, a start/finish crossing with nothing queued gets its own lap
                ' crossing. It uses the rolling lap time, which already includes this sector, and
                ' the largest of the crossing time, the last heartbeat elapsed time and the sector
                ' time.
                If mySessionType = eSessionType.Practice AndAlso
                    Not car.ExtraCrossingMessages.Any AndAlso secTLC.IsStartFinish Then
                    Dim sessionTime As Double = Math.Max(secTLC.SessionTime, myLastElapsedTime)
                    sessionTime = Math.Max(sessionTime, sectorTime)
                    car.ExtraCrossingMessages.Add(New BasicTimeCrossingMessage(competitorID, car.RollingLapTime, sessionTime, False, False))
                End If

                car.LastLineCrossingsLookUp(secInfo.EndTimeLine) = Nothing
            End If

            ' The lap ends at the sector whose end timeline is the start/finish line.
            If isStartFinishSector Then
                car.RollingLapTime = 0
                tempList.AddRange(car.ExtraCrossingMessages)
                car.ExtraCrossingMessages.Clear()
            End If

        End If
        Return tempList.ToArray()
    End Function

    ''' <summary>
    ''' Builds a DateTime from the value with the millisecond Unix timestamp helper and returns the
    ''' seconds between that DateTime and midnight of its date.
    ''' </summary>
    Private Function GetSecondsSinceStartOfDay(aSeconds As Double) As Double
        Dim aDate As DateTime = DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(aSeconds)
        Dim dateTimeStartOfDay As New DateTime(aDate.Year, aDate.Month, aDate.Day)
        Return (aDate - dateTimeStartOfDay).TotalSeconds
    End Function

    ''' <summary>
    ''' Fields 6, 8 and 10 are hex tick counts for the green, yellow and red flag times; they are
    ''' stored here and are sent only with later heartbeats.
    ''' </summary>
    Private Function HandleFlagInformationMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        'raw text message		raw text message												message time	message	color value hex	color value hex	color value hex	color value hex
        Dim greenTime As Integer = Convert.ToInt32(splitMessage(6), 16)
        myGreenTime = greenTime / TIME_PRECISION
        Dim yellowTime As Integer = Convert.ToInt32(splitMessage(8), 16)
        myYellowTime = yellowTime / TIME_PRECISION
        Dim redTime As Integer = Convert.ToInt32(splitMessage(10), 16)
        myRedTime = redTime / TIME_PRECISION
        Return {New RawTextMessage(aMessage)}
    End Function


    ''' <summary>
    ''' On-track timeline names from $U records. They accumulate across records until the session
    ''' reset and are listed as loops in the track message.
    ''' </summary>
    Private myOnTrackTimeLines As New List(Of String)

    ''' <summary>
    ''' Handles a $U record: field 7 is the hex count of timelines, and each timeline takes three
    ''' fields starting at 8, the name with asterisks removed and then its type. Timelines of type T
    ''' are on-track loops. The handler also opens the gate that lets the base protocol process $T.
    ''' </summary>
    Private Function HandleTrackTimelinesMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        myHasReceivedUMessage = True

        If myAutoDetectStartFinish Then
            '2 13 AC *1*|OT  

            Dim pattern = "(\w+)\*"

            ' The first word directly followed by an asterisk is taken, so a field SF* gives SF.
            ' With no match, Groups(1).Value is empty, which HandleTrackMessage treats as nothing
            ' detected.
            Dim match = Regex.Match(aMessage, pattern)

            If match IsNot Nothing Then myStartFinishTimelineNameForAutoDetection = match.Groups(1).Value

        End If

        Dim numOfSects As Integer = Convert.ToInt32(splitMessage(7), 16)
        For Idx = 0 To numOfSects - 1
            Dim baseIdx As Integer = 8 + (Idx * 3)
            Dim timelineName As String = splitMessage(baseIdx).Replace("*", "")
            Dim timelineType As String = splitMessage(baseIdx + 1)

            If timelineType = "T" Then
                myOnTrackTimeLines.Add(timelineName)
            End If
        Next

        Return {New RawTextMessage(aMessage)}
    End Function

    ''' <summary>
    ''' Holds one section of a $T record before it is sorted by name prefix into sectors, speed
    ''' traps and pit commit lines.
    ''' </summary>
    Private Class RawSectionDefinition
        Public Property SectionName As String
        Public Property SectionStartTimelineName As String
        Public Property SectionEndTimelineName As String
        Public Property SectionLength As Double

        Public Sub New(aSectionName As String, aSectionStartTimelineName As String, aSectionEndTimelineName As String, aSectionLength As Double)
            SectionName = aSectionName
            SectionStartTimelineName = aSectionStartTimelineName
            SectionEndTimelineName = aSectionEndTimelineName
            SectionLength = aSectionLength
        End Sub
    End Class

    ''' <summary>
    ''' Turns a name made of S, a letter and a final letter into S, the letter's value and the final
    ''' letter, where A counts as 10: SAB becomes S10B, since A is code 65 and 65 - 55 = 10. Names
    ''' that do not match the pattern, such as S1 or S12A, are returned unchanged.
    ''' </summary>
    Public Shared Function DeHexSectorName(sectorName As String) As String
        Return Regex.Replace(sectorName, "^(S)([A-Z]{1,2})([A-Z])$", AddressOf DeHexSectorNameMatchEvaluator)
    End Function

    Private Shared Function DeHexSectorNameMatchEvaluator(ByVal match As Match) As String

        Dim hexSectionName As String = match.Groups(2).Value

        ' Two letters can match the middle group, as in SABC; such a name throws instead of being
        ' converted.
        If hexSectionName.Length > 1 Then
            Throw New Exception(String.Format("Invalid sector name: {0}", match.ToString))
        End If

        Dim secNum As Integer = (AscW(hexSectionName(0)) - &H37)

        Return match.Groups(1).Value & secNum.ToString & match.Groups(3).Value

    End Function

    ''' <summary>
    ''' Handles a $T track layout: field 4 is the track id, 5 the type, 6 the length in miles and 7
    ''' the hex section count. Each section then takes four fields starting at 8: name, length as a
    ''' decimal integer, start timeline and end timeline. Name prefixes sort the sections into S
    ''' timing sectors, T speed traps, and WI and WO pit commit and blend sections. The handler
    ''' rebuilds the sector order, start/finish line and speed traps, then returns the track
    ''' message.
    ''' </summary>
    Private Function HandleTrackMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        ' Before the session's $U, the base protocol passes $T through as raw text; subclasses
        ' with another PROTOCOL_ID skip this gate.
        If Not myHasReceivedUMessage AndAlso PROTOCOL_ID = Guid.Parse("{55259FE3-6817-4592-AC04-06FCD32182E2}") Then Return {New RawTextMessage(aMessage)}

        Dim trackID = splitMessage(4)
        Dim trackType = splitMessage(5)

        Dim trackLengthMiles = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(splitMessage(6))

        Dim numberOfSections As String = splitMessage(7)

        myIsOval = (trackType = "O")

        ' An unparseable length gives raw text only, but myIsOval has already been set by then.
        If Double.IsNaN(trackLengthMiles) Then
            Return {New RawTextMessage(aMessage)}
        End If


        Dim numOfSectors As Integer = Convert.ToInt32(numberOfSections, 16)

        Dim baseIdx As Integer = 8
        Dim rawTimingMessages As New List(Of RawSectionDefinition)


        ' Idx steps by 4 so it points at each section's first field: with 2 sections it takes 0
        ' and 4 and reads fields 8 to 15.
        For Idx = 0 To (numOfSectors * 4) - 1 Step 4
            Dim sectionName As String = splitMessage(baseIdx + Idx + 0)
            Dim sectionLength As Integer = Integer.Parse(splitMessage(baseIdx + Idx + 1))
            Dim sectionStartTimelineName As String = splitMessage(baseIdx + Idx + 2)
            Dim sectionEndTimelineName As String = splitMessage(baseIdx + Idx + 3)

            rawTimingMessages.Add(New RawSectionDefinition(sectionName, sectionStartTimelineName, sectionEndTimelineName, sectionLength))
        Next

        Dim lstTimingMsg As List(Of RawSectionDefinition) = rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("S")).ToList


        ' Without S sections, the track becomes one sector from timeline 1 back to itself, and no
        ' sectors, speed traps or pit lines are built.
        If lstTimingMsg.Count = 0 Then
            myIsOneSectorTrack = True

            Return {New RawTextMessage(aMessage), CreateDefault1SectorTrack(trackID, trackLengthMiles)}
        End If


        Dim listOfAllSectors As New List(Of DataContainers.SectorInfo)
        ' Sectors are taken in feed order up to and including the first one that ends at SF; later
        ' S sections are dropped. Each sector's start timeline becomes a known timeline, and its
        ' length is scaled by 0.0254.
        For Idx = 0 To lstTimingMsg.Count - 1
            myKnownTimelines.Add(lstTimingMsg(Idx).SectionStartTimelineName)

            Dim sectorName As String = DeHexSectorName(lstTimingMsg(Idx).SectionName)

            listOfAllSectors.Add(New DataContainers.SectorInfo(sectorName, lstTimingMsg(Idx).SectionStartTimelineName, lstTimingMsg(Idx).SectionEndTimelineName, lstTimingMsg(Idx).SectionLength * 0.0254, Idx = lstTimingMsg.Count - 1, Idx = 0))

            If lstTimingMsg(Idx).SectionEndTimelineName = "SF" Then
                Exit For
            End If

        Next

        ' This reads the start/finish name from before this record, since it is only replaced
        ' further down.
        If myStartFinishLineName = "SF" Then
            myKnownTimelines.Add("SFP")
        End If

        ' With auto-detection, the sector whose start timeline is the detected name sets the
        ' rotation index, overriding the configured one. When no sector matches, the previous
        ' index is kept.
        If myAutoDetectStartFinish AndAlso Not String.IsNullOrEmpty(myStartFinishTimelineNameForAutoDetection) Then
            Dim sfIdx As Integer = listOfAllSectors.FindIndex(Function(x) x.StartTimeLine = myStartFinishTimelineNameForAutoDetection)
            If sfIdx >= 0 Then
                myStartFinishTimeLineIndex = sfIdx
            End If
        End If

        ' Rotation puts the sector at the start index first: [S1, S2, S3] with index 1 becomes
        ' [S2, S3, S1]. An index at or past the count leaves the order as it is.
        Dim reorderedListOfSectors As New List(Of DataContainers.SectorInfo)
        Dim orderedSectorsIdx As Integer = myStartFinishTimeLineIndex
        If myStartFinishTimeLineIndex >= listOfAllSectors.Count Then
            reorderedListOfSectors.AddRange(listOfAllSectors)
        Else
            For Jdx = myStartFinishTimeLineIndex To listOfAllSectors.Count - 1
                reorderedListOfSectors.Add(listOfAllSectors(Jdx))
            Next
            For Jdx = 0 To myStartFinishTimeLineIndex - 1
                reorderedListOfSectors.Add(listOfAllSectors(Jdx))
            Next
        End If

        ' Speed traps are numbered in feed order and registered with the calculator by their start
        ' and end timelines.
        Dim speedTraps As IEnumerable(Of RawSectionDefinition) = rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("T"))

        Dim alSpeedTraps As New List(Of SpeedTrapInfo)
        Dim speedTrapIdx As Integer = 0
        For Each spdTrap In speedTraps
            alSpeedTraps.Add(New SpeedTrapInfo(spdTrap.SectionName, speedTrapIdx))
            mySpeedTrapCalculator.AddSpeedTrap(spdTrap.SectionStartTimelineName, spdTrap.SectionEndTimelineName, spdTrap.SectionName, spdTrap.SectionLength * 0.0254)
            speedTrapIdx += 1
        Next

        ' Pit commit handling needs both prefixes. The commit line is the start of the first WI
        ' section and the blend line is the end of the last WO section.
        If rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("WI")).Any AndAlso rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("WO")).Any Then
            myHasPitCommitLines = True
            myPitInCommitLine = rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("WI")).First.SectionStartTimelineName
            myPitOutBlendLine = rawTimingMessages.Where(Function(x) x.SectionName.StartsWith("WO")).Last.SectionEndTimelineName
        End If

        For Each spdTrap In myFeedManager.GetSpeedTraps
            alSpeedTraps.Add(spdTrap)
        Next

        Dim listOfExtraSectors As New List(Of DataContainers.SectorInfo)

        ' Feed manager sectors are added once per name; the first sector with a given name is
        ' kept.
        For Each sect In myFeedManager.GetSectors
            If Not listOfExtraSectors.Any(Function(x) x.SectorName = sect.SectorName) Then
                listOfExtraSectors.Add(sect)
            End If
        Next

        ' The start/finish line becomes the end timeline of the last rotated sector; in the
        ' example above, if S1 runs from SF to A, then A becomes the line.
        myStartFinishLineName = reorderedListOfSectors.Last.EndTimeLine
        myReorderedListOfSectors = reorderedListOfSectors

        Dim tempMsg As New AdvTrackInformationMessage(reorderedListOfSectors,
                                                      New List(Of DataContainers.SectorInfo), New List(Of DataContainers.SectorInfo),
                                                      alSpeedTraps, listOfExtraSectors, myOnTrackTimeLines.Select(Function(x) New LoopInfo(x)).ToList(), trackID, CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), 4, myStartFinishLineName, False)

        Return {New RawTextMessage(aMessage), tempMsg}
    End Function

    ''' <summary>
    ''' Fallback layout for tracks without S sections: one sector named S1 from timeline 1 back to 1
    ''' that spans the whole lap, with no speed traps and with 1 as the start/finish line.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack(trackName As String, trackLengthMiles As Double) As AdvTrackInformationMessage
        Dim sectorInfo As New DataContainers.SectorInfo("S1", "1", "1",
                                                        CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), True, True)
        Dim listOfSectors As New List(Of DataContainers.SectorInfo)
        listOfSectors.Add(sectorInfo)
        Dim listOfSectorsOnPitEntry As New List(Of DataContainers.SectorInfo)
        Dim listOfSectorsOnPitExit As New List(Of DataContainers.SectorInfo)
        Dim listOfSpeedTraps As New List(Of DataContainers.SpeedTrapInfo)
        Return New AdvTrackInformationMessage(listOfSectors, listOfSectorsOnPitEntry,
                                              listOfSectorsOnPitExit,
                                              listOfSpeedTraps, New List(Of DataContainers.SectorInfo), trackName,
                                              CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), 1, "1", False)

    End Function

    ''' <summary>
    ''' Handles a $C lap completion: field 5 is the car, 7 the hex lap number, 8 the hex total
    ''' elapsed ticks, 9 the hex lap time, 11 the hex last crossing and 24 the hex fuel seconds.
    ''' Only the raw text and any feed manager output are returned now. The lap crossing, fuel and
    ''' lap number messages are queued on the car for HandleSectorMessage to release.
    ''' </summary>
    Private Function HandleLapMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim lstResults As New List(Of BaseTimingMessage)
        lstResults.Add(New RawTextMessage(aMessage))

        Dim carID As String = splitMessage(5)

        If Not myListOfCars.ContainsKey(carID) Then Return lstResults.ToArray

        Dim newLapNumHex As String = splitMessage(7)
        Dim totalElapSecondsHex As String = splitMessage(8)
        Dim lapTimeHex As String = splitMessage(9)
        Dim lastCrossingTime As String = splitMessage(11)

        Dim lapTime As Double = Convert.ToInt32(lapTimeHex, 16) / TIME_PRECISION
        Dim currentSessionTime As Double = Convert.ToInt32(lastCrossingTime, 16) / TIME_PRECISION
        Dim newLapNum As Integer = Convert.ToInt32(newLapNumHex, 16)

        Dim carForLap = myListOfCars(carID)

        Dim totalElapsedSeconds As Double = Convert.ToInt32(totalElapSecondsHex, 16) / TIME_PRECISION

        ' A lap is accepted only when the last crossing time is not above the lap time, the
        ' elapsed time exceeds the car's previous one, the lap number is positive and the lap
        ' lasts at least one second. A resent $C with the same elapsed time fails the second test
        ' and gives raw text only.
        If currentSessionTime <= lapTime AndAlso carForLap.LastElapsedTime < totalElapsedSeconds AndAlso newLapNum > 0 AndAlso lapTime >= 1 Then
            carForLap.LastElapsedTime = totalElapsedSeconds
            carForLap.LastLapTimeString = lapTimeHex

            Dim bltcm As New BasicTimeCrossingMessage(carID, lapTime, totalElapsedSeconds, False, False)

            Dim secondsInFuel As Integer = Convert.ToInt32(splitMessage(24), 16)
            Dim fuelLevelMsg As New LapsLedMessage(carID, secondsInFuel)
            lstResults.AddRange(myFeedManager.ProcessExternalLoopCrossing(carID, "FL", mySessionStartTime, GetSecondsSinceStartOfDay(totalElapsedSeconds + mySessionStartTime)))

            ' In practice, lap numbers are raised by one unless the car's first line was SFP.
            If mySessionType = eSessionType.Practice AndAlso Not carForLap.FirstCrossingIsSFP Then
                newLapNum += 1
            End If

            Dim tempRPUM As New LaptimeResultsUpdateMessage(carID, newLapNum, -1, -1, -1, totalElapsedSeconds)

            If myIsOneSectorTrack Then
                'If we don't have sectors, we don't get this message
                'So we'll create the message and send with the lap crossing
                Dim fakeDefaultSecCrossingMsg As New AdvSectorTimeLineCrossing(carID,
                                                   "1", totalElapsedSeconds, lapTime, True, totalElapsedSeconds, False)
                ' The synthetic crossing on timeline 1 is queued ahead of the lap crossing, so it
                ' is released first.
                carForLap.ExtraCrossingMessages.AddRange({fakeDefaultSecCrossingMsg, bltcm, fuelLevelMsg})


            Else
                carForLap.ExtraCrossingMessages.AddRange({bltcm, fuelLevelMsg})
            End If

            If Not myIgnoreLapCorrectionMessages Then
                ' The lap number update is dropped when lap correction messages are ignored, and
                ' for qualifying on ovals.
                If Not myIsQualy OrElse Not myIsOval Then carForLap.ExtraCrossingMessages.Add(tempRPUM)
            End If

        Else
            Return {New RawTextMessage(aMessage)}
        End If
        Return lstResults.ToArray
    End Function

    ''' <summary>
    ''' Handles a $R session start: field 4 is the event, 6 the session, 7 the type and 8 the hex
    ''' Unix start time. A new event plus session name resets all per-session state, carrying over
    ''' only the last heartbeat's laps and time to go when they are positive. Every $R updates the
    ''' session start time and type, so repeated records for the same session only refresh those
    ''' values.
    ''' </summary>
    Private Function HandleSessionMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim eventName As String = splitMessage(4)
        Dim sessionName As String = splitMessage(6)
        Dim sessionType As String = splitMessage(7)

        ' Qualifying is the result for type codes other than Q, P, S and R; Q itself maps to
        ' Practice with myIsQualy set.
        mySessionType = eSessionType.Qualifying
        Dim unixTimeHex As String = splitMessage(8)

        Dim tempList As New List(Of BaseTimingMessage)
        Dim tempRaceLen As New RawTextMessage(aMessage)
        Dim raceLenMode As eRaceLengthMode = eRaceLengthMode.LapsToGo

        Dim lapsToGo As Integer? = Nothing
        Dim timeToGo As Double? = Nothing

        If String.Format("{0}{1}", eventName, sessionName) <> myPreviousEventSessionName Then
            myPreviousEventSessionName = String.Format("{0}{1}", eventName, sessionName)
            ' The heartbeat is read before the reset, because the reset clears it.
            If myLastHeartBeatMessage IsNot Nothing Then
                If myLastHeartBeatMessage.LapsToGo > 0 Then
                    lapsToGo = myLastHeartBeatMessage.LapsToGo
                End If
                If myLastHeartBeatMessage.TimeToGo > 0 Then
                    timeToGo = myLastHeartBeatMessage.TimeToGo
                End If
            End If
            ResetSessionVariables()
        End If

        ' Only the time of day of the start is kept, in seconds since midnight.
        Dim dateTime = DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(unixTimeHex, 16))
        mySessionStartTime = dateTime.TimeOfDay.TotalSeconds
        myIsQualy = False
        Select Case sessionType
            Case "Q"
                myIsQualy = True
                mySessionType = eSessionType.Practice
            Case "P", "S"
                mySessionType = eSessionType.Practice
            Case "R"
                mySessionType = eSessionType.Race
                raceLenMode = eRaceLengthMode.RaceComplete
        End Select

        Dim eventMsg As New EventMessage(eventName, tempRaceLen.MessageTime)
        Dim secInfoMsg As New SessionInfoMessage(eventName & " - " & sessionName, sessionName, mySessionType, Me, tempRaceLen.MessageTime,
                                                 lapsToGo,
                                                 timeToGo, raceLenMode)

        tempList.Add(tempRaceLen)
        tempList.Add(eventMsg)
        tempList.Add(secInfoMsg)

        Return tempList.ToArray

    End Function

    ''' <summary>
    ''' Clears the per-car and per-session timing state. The sector layout, known timelines, the pit
    ''' list, announcements and the $X time remaining are not cleared here.
    ''' </summary>
    Private Sub ResetSessionVariables()
        myHasReceivedUMessage = False
        myLastPitOutTime.Clear()
        myHasNonZeroSectorCrossing.Clear()
        myOnTrackTimeLines.Clear()
        myLastElapsedTime = 0
        myLastHeartBeatMessage = Nothing
        ' Once the cars are cleared, $C, $S and $O records for a car are ignored until a new $E
        ' registers it again.
        myListOfCars.Clear()
        myFeedManager.Reset()
    End Sub

    Private Function HandleEntryMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        'raw text message		raw text message														message time	message	competitor	competitors	?	?	length of competitor data msg	competitor	?	num competitors	competitor	?	?	?	team name	? 1		?2	CommaD LicNumC	Comma	class desig	comma (class desig, team name, class cat*)	?2

        Dim carID = splitMessage(4)
        ' Field 4 is the car id, passed twice to the competitor message; 9 is the class, 14 the
        ' team and 16 the license, and field 6 goes to the driver message.
        Dim classDesignation = splitMessage(9)
        Dim teamName = splitMessage(14)
        Dim licenseNumerical = splitMessage(16)
        Dim eventName = splitMessage(6)

        Dim compMsg As New CompetitorMessage(carID, carID, 1, 10, classDesignation, teamName, licenseNumerical)

        Dim classMsg As New ClassInformationMessage(classDesignation, classDesignation)

        Dim driverMsg As New DriverMessage("", eventName, carID, True)

        ' Registering the car is what lets its $C, $S and $O records be processed; a repeated $E
        ' keeps the existing Car and its state.
        If Not myListOfCars.ContainsKey(carID) Then myListOfCars.Add(carID, New Car(carID))

        Dim rawMsg As New RawTextMessage(aMessage)
        Return {rawMsg, classMsg, compMsg, driverMsg}

    End Function

    ''' <summary>
    ''' Latest heartbeat, read by HandleSessionMessage to carry laps and time to go into a new
    ''' session.
    ''' </summary>
    Protected myLastHeartBeatMessage As HeartbeatMessage = Nothing

    ''' <summary>
    ''' Lap deletion announcements start with this text; the car and lap numbers are the digits
    ''' after Car and Lap.
    ''' </summary>
    Private Const LAP_DELETION_MATCH_STRING As String = "^Local yellow lap deletion"
    Private Const LAP_DELETION_CAR_MATCH_STRING As String = "Car \d+"
    Private Const LAP_DELETION__NUMBER_MATCH_STRING As String = "Lap \d+"

    ''' <summary>
    ''' Handles a $H heartbeat: field 4 is the track status, 5 the hex Unix wall clock, 6 the hex
    ''' elapsed ticks, 7 the hex laps and 8 the hex time-to-go ticks. Status G and W both mean
    ''' green, and any unlisted code gives Unknown.
    ''' </summary>
    Private Function HandleHeartbeatMessage(aMessageString As String, aMessageElems As String()) As BaseTimingMessage()
        Dim Status As eTrackStatus = eTrackStatus.Unknown
        Dim TrackStatus As String = aMessageElems(4)
        Select Case TrackStatus
            Case "G", "W"
                Status = eTrackStatus.Green
            Case "Y"
                Status = eTrackStatus.Yellow
            Case "R"
                Status = eTrackStatus.Red
            Case "K"
                Status = eTrackStatus.Checkered
        End Select

        Dim unixWallClockHex As String = aMessageElems(5)

        ' Only the time of day is kept, as seconds since midnight.
        Dim dateTime = DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(unixWallClockHex, 16))
        Dim sessionTime As Double = dateTime.TimeOfDay.TotalSeconds
        Dim elapsedTime As Double = Convert.ToInt32(aMessageElems(6), 16) / TIME_PRECISION

        Dim laps As Integer = Convert.ToInt32(aMessageElems(7), 16)

        Dim timeToGo As Integer = Convert.ToInt32(aMessageElems(8), 16)
        Dim timeToGoSeconds As Integer = -1
        ' A zero time to go becomes -1, while 6000000 ticks become 600 s. In practice, a positive
        ' $X value replaces either result.
        If timeToGo <> 0 Then timeToGoSeconds = CInt(timeToGo / TIME_PRECISION)

        If mySessionType = eSessionType.Practice AndAlso myTimeRemainingFromX > 0 Then
            timeToGoSeconds = myTimeRemainingFromX
        End If

        ' Saved for HandleSectorMessage, which uses it as a lower bound for practice lap crossing
        ' times.
        myLastElapsedTime = elapsedTime

        myLastHeartBeatMessage = New HeartbeatMessage(Status, laps, timeToGoSeconds, elapsedTime, sessionTime, myGreenTime, myYellowTime, myRedTime)

        Return {New RawTextMessage(aMessageString), myLastHeartBeatMessage}
    End Function

    ''' <summary>
    ''' Only field 13 of $X is read. Zero values are ignored, so the last non-zero value stays in
    ''' force.
    ''' </summary>
    Private Function HandleSecondHeartbeatMessage(aMessageString As String, aMessageElems As String()) As BaseTimingMessage()
        Dim timeToGo As Integer = Convert.ToInt32(aMessageElems(13), 16)
        If timeToGo <> 0 Then
            myTimeRemainingFromX = timeToGo
        End If

        Return {New RawTextMessage(aMessageString)}
    End Function

    ''' <summary>
    ''' Time and text of every announcement seen, so resent announcements are passed through as raw
    ''' text only; this list is never cleared.
    ''' </summary>
    Dim announcementList As New List(Of String)

    ''' <summary>
    ''' Handles $M: field 4 is the hex time in ticks and 6 the text. Announcements that match one
    ''' already seen, and those starting with Manufacturer Points:, give raw text only.
    ''' </summary>
    Private Function HandleAnnouncementMessage(aMessageString As String, aMessageElems As String()) As BaseTimingMessage()
        Dim elapsedTimeHex As String = aMessageElems(4)
        Dim commentMessage As String = aMessageElems(6)
        Dim loggingMessage As String = elapsedTimeHex & "-" & commentMessage
        If announcementList.Contains(loggingMessage) OrElse commentMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(loggingMessage)
            Dim finalAnnTime As Integer = 0
            ' Flag announcements take their time from the first h:mm:ss.fff in the text when one
            ' is present.
            If commentMessage.StartsWith("Green Flag at:") OrElse
               commentMessage.StartsWith("Yellow Flag at:") OrElse
               commentMessage.StartsWith("Red Flag at:") Then

                finalAnnTime = ParseFlagTime(commentMessage, elapsedTimeHex)
            Else
                finalAnnTime = Convert.ToInt32(elapsedTimeHex, 16)
            End If

            ' The time is made relative to the session start: a start of 36000 s and a time of
            ' 360500000 ticks give 36050 - 36000 = 50 s.
            Dim elapsedTimeInSeconds As Double = finalAnnTime / TIME_PRECISION - mySessionStartTime

            Dim tempList As New List(Of BaseTimingMessage) From {
                New RawTextMessage(aMessageString),
                New GeneralRaceControlMessage(commentMessage, elapsedTimeInSeconds, False)
                }

            If Regex.IsMatch(commentMessage, LAP_DELETION_MATCH_STRING) Then
                'Local yellow lap deletion for Car 975 Lap 47.  Protesting Car 54
                Dim carNumberMatch = Regex.Match(commentMessage, LAP_DELETION_CAR_MATCH_STRING)
                Dim lapNumberMatch = Regex.Match(commentMessage, LAP_DELETION__NUMBER_MATCH_STRING)
                If carNumberMatch.Success AndAlso lapNumberMatch.Success Then
                    ' Substring(4) drops the Car and Lap prefixes and the space after them, so the
                    ' example gives car 975 and lap 47. Only the first Car match is used, so the
                    ' protesting car is not taken.
                    Dim carNumStr As String = carNumberMatch.Value.Substring(4)
                    Dim lapNumStr As Integer
                    If Integer.TryParse(lapNumberMatch.Value.Substring(4), lapNumStr) Then
                        tempList.Add(New DeletedLapMessage(carNumStr, lapNumStr, Nothing, elapsedTimeInSeconds))
                    End If
                End If

            End If

            Return tempList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Handles $A for subclasses: field 7 is a hex Unix timestamp and 8 the text, with the same
    ''' duplicate and points filter as $M. The time is made relative to the session start shifted by
    ''' the time zone delta in hours, and is floored at 0. Delta 2 and start 36000 give 28800, so a
    ''' time of day of 30000 s yields 1200.
    ''' </summary>
    Private Function HandleAnnouncementMessage2(aMessageString As String, aMessageElems As String()) As BaseTimingMessage()

        Dim elapsedTimeHex As String = aMessageElems(7)
        Dim commentMessage As String = aMessageElems(8)
        Dim loggingMessage As String = elapsedTimeHex & "-" & commentMessage
        If announcementList.Contains(loggingMessage) OrElse commentMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(loggingMessage)
            Dim dateTime = DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(elapsedTimeHex, 16))
            Dim elapsedTimeInSeconds As Double = dateTime.TimeOfDay.TotalSeconds - (mySessionStartTime - (3600 * myTimezoneOffset))
            If elapsedTimeInSeconds < 0 Then elapsedTimeInSeconds = 0

            Dim tempList As New List(Of BaseTimingMessage) From {
                New RawTextMessage(aMessageString),
                New GeneralRaceControlMessage(commentMessage, elapsedTimeInSeconds, False)
                }

            Return tempList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Returns ticks: the first h:mm:ss.fff match is converted to a Double by LapTimeStrings and
    ''' multiplied by TIME_PRECISION. Without a match, it returns the record's hex time.
    ''' </summary>
    Private Function ParseFlagTime(message As String, elapsedTimeHexString As String) As Integer

        Dim returnValue As Integer = Convert.ToInt32(elapsedTimeHexString, 16)

        Dim timeMatches = Regex.Matches(message, "\d{1,2}:\d{2}:\d{2}\.\d{3}")
        If timeMatches.Count > 0 Then
            returnValue = CInt(LapTimeStrings.ConvertTimeStringToDouble(timeMatches(0).Value) * TIME_PRECISION)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Handles $O and $Q standings rows for cars registered by $E, keyed by field 29. It emits a
    ''' lap time update when field 10 changes, push to pass when field 24 is not 0, gaps and fuel,
    ''' qualifying timing and status, points and penalties. In races it also emits a position update
    ''' while the car's last crossing time is 0.
    ''' </summary>
    Private Function HandleOverallResultsMessage(aMessageString As String, aMessageElems As String()) As BaseTimingMessage()
        Dim rvals As New List(Of BaseTimingMessage)
        rvals.Add(New RawTextMessage(aMessageString))

        Dim compID As String = aMessageElems(29)
        If Not myListOfCars.ContainsKey(compID) Then Return rvals.ToArray

        Dim driverID As String = aMessageElems(24)
        Dim lastCrossingTime As Double = Convert.ToInt32(aMessageElems(14), 16) / TIME_PRECISION
        Dim ptpAvailableHex As Integer = Convert.ToInt32(aMessageElems(47), 16)

        Dim forwardGapMsg As Integer? = Convert.ToInt32(aMessageElems(42), 16)
        Dim backwardsGapMsg As Integer? = Convert.ToInt32(aMessageElems(43), 16)
        Dim fuelLevelMsg = aMessageElems(44)

        Dim fuelLevel As Double? = Nothing
        ' FFFFFFFF marks a missing fuel value; any other value is in ticks.
        If fuelLevelMsg <> "FFFFFFFF" Then
            fuelLevel = Convert.ToInt32(aMessageElems(44), 16) / TIME_PRECISION
        End If

        ' A zero gap is reported as no gap.
        If forwardGapMsg Is Nothing OrElse forwardGapMsg = 0 Then
            forwardGapMsg = Nothing
        End If
        If backwardsGapMsg Is Nothing OrElse backwardsGapMsg = 0 Then
            backwardsGapMsg = Nothing
        End If


        Dim lastLapTimeKnown As String = aMessageElems(11)
        Dim lastLapTimeKnownMillis As String = aMessageElems(10)

        Dim lastLapTimeKnownLoopTime As Integer = Convert.ToInt32(lastLapTimeKnown, 16)

        ' A lap time update needs field 11 to be positive and field 10 to be something other than
        ' 0. Comparing with the stored value stops the same time being sent again on every row.
        If lastLapTimeKnownLoopTime > 0 AndAlso lastLapTimeKnownMillis <> "0" Then
            Dim car = myListOfCars(compID)
            Dim lastLapTimeDouble As Double = Convert.ToInt32(lastLapTimeKnownMillis, 16) / TIME_PRECISION
            If car.CurrentBestLapTimeUpdate <> lastLapTimeDouble Then
                car.CurrentBestLapTimeUpdate = lastLapTimeDouble
                rvals.Add(New LaptimeResultsUpdateMessage(compID, -1, -1, lastLapTimeDouble, lastLapTimeKnownLoopTime, -1))
            End If
        End If

        If driverID <> "0" Then
            rvals.Add(New PushToPassMessage(compID, lastCrossingTime, ptpAvailableHex))
        End If

        rvals.Add(New BasicTowInformationMessage(compID, forwardGapMsg, backwardsGapMsg, fuelLevel))
        Dim positionForLoop As Integer = Convert.ToInt32(aMessageElems(8), 16)
        Dim positionExitSector As Integer = Convert.ToInt32(aMessageElems(9), 16)

        ' Fields 15 to 20 are tick counts, and zeros become Nothing in the qualifying message.
        Dim entryLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 15)
        Dim entryBestLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 16)
        Dim entryLastFullLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 17)
        Dim entryBestFullLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 18)
        Dim entryFastLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 19)
        Dim entryFullFastLapTime As Double? = GetDoubleValueFromMessage(aMessageElems, 20)
        ' Field 21 is a hex status code that is mapped to text.
        Dim positionStatus As String = GetQualifyingStatusMessage(aMessageElems(21))

        Dim grid As Integer? = Nothing
        ' The grid position is read only from rows with more than 51 fields, and as a decimal
        ' number.
        If aMessageElems.Count > 51 Then grid = Integer.Parse(aMessageElems(51))

        Dim icQualyMsg As New IndyCarQualifyingMessage(compID, positionForLoop, positionExitSector, If(entryLapTime = 0, Nothing, entryLapTime), If(entryBestLapTime = 0, Nothing, entryBestLapTime), If(entryLastFullLapTime = 0, Nothing, entryLastFullLapTime), If(entryBestFullLapTime = 0, Nothing, entryBestFullLapTime), If(entryFastLapTime = 0, Nothing, entryFastLapTime), If(entryFullFastLapTime = 0, Nothing, entryFullFastLapTime), 0, 0, positionStatus, positionStatus, grid)
        rvals.Add(icQualyMsg)
        Dim PointsHex As Integer = Convert.ToInt32(aMessageElems(36), 16)
        Dim PenaltiesHex As Integer = Convert.ToInt32(aMessageElems(37), 16)
        rvals.Add(New ChampionshipPointsMessage(compID, PointsHex, PenaltiesHex))

        ' In a race, a car whose last crossing time is 0 has both positions set from field 8.
        If mySessionType = eSessionType.Race AndAlso lastCrossingTime = 0 Then
            rvals.Add(New PositionUpdateMessage(compID, positionForLoop, positionForLoop, False))
        End If

        Return rvals.ToArray
    End Function

    ''' <summary>
    ''' Codes are matched exactly as upper-case hex strings; any other code, including lower-case
    ''' forms, gives an empty status.
    ''' </summary>
    Private Function GetQualifyingStatusMessage(hexCode As String) As String
        Dim returnVal = ""
        Select Case hexCode
            Case "64"
                returnVal = "Currently qualifying"
            Case "65"
                returnVal = "Qualified Fast 6"
            Case "66"
                returnVal = "Qualified Top 12"
            Case "67"
                'this one could actually be "Qualified Group 1"
                returnVal = "Qualified Opening Day"
            Case "68"
                'this one could actually be "Qualified Group 2" 
                returnVal = "Qualified Last Chance Qualifier"
            Case "69"
                returnVal = "Qualified Special Session"
            Case "6A"
                returnVal = "Bumped"
            Case "6B"
                returnVal = "Withdrawn from top 6"
            Case "6C"
                returnVal = "Failed attempt Opening Day"
            Case "6D"
                returnVal = "Failed attempt Last Chance Qualifier"
            Case "6E"
                returnVal = "Withdrawn"
            Case "6F"
                returnVal = "Waived off attempt"
            Case "70"
                returnVal = "No Attempt"
            Case "71"
                returnVal = "Withdrawn from top 12"
            Case "72"
                returnVal = "Incomplete attempt"
            Case "73"
                returnVal = "Retired attempt"
            Case "C9"
                returnVal = "Single lap"
            Case "CA"
                returnVal = "Two lap"
            Case "CC"
                returnVal = "Four lap"
            Case "12C"
                returnVal = "Round 1 / Group 1"
            Case "12D"
                returnVal = "Round 1 / Group 2"
            Case "12E"
                returnVal = "Round 2"
            Case "12F"
                returnVal = "Round 3"
        End Select

        Return returnVal
    End Function

    ''' <summary>
    ''' Converts hex ticks to seconds. It never returns Nothing, so callers test for 0 instead.
    ''' </summary>
    Private Function GetDoubleValueFromMessage(messageElems() As String, index As Integer) As Double
        Return Convert.ToInt32(messageElems(index), 16) / TIME_PRECISION
    End Function

    ''' <summary>
    ''' Ticks per second for every hex time in the feed: 186A0 hex = 100000 gives 10 s. Subclasses
    ''' can change it.
    ''' </summary>
    Protected Overridable Property TIME_PRECISION As Integer = 10_000

    ''' <summary>
    ''' The $A branch in ReadMessage and the $T gate compare this against the registered GUID to
    ''' tell this class apart from subclasses.
    ''' </summary>
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{55259FE3-6817-4592-AC04-06FCD32182E2}")

    ''' <summary>
    ''' Elapsed time from the last $H, in seconds; it is reset to 0 on a session change.
    ''' </summary>
    Private myLastElapsedTime As Double = 0

    Private myListOfCars As New Dictionary(Of String, Car)

    ''' <summary>
    ''' Cars that have crossed PI and not yet crossed PO or SF; telemetry tyre updates are skipped
    ''' for them.
    ''' </summary>
    Private myListOfCarsInPit As New List(Of String)
    Private myListOfSectorsToAvoidAfterPits As New List(Of String)({"SS1", "T1"})

    ''' <summary>
    ''' Per-car state for one session, kept in myListOfCars. It holds crossing bookkeeping from $L,
    ''' sector crossings parked by end timeline for $S, and lap messages queued by $C until a $S
    ''' releases them.
    ''' </summary>
    Private Class Car
        Public Property CarID As String
        ''' <summary>
        ''' Starts at Double.MinValue, so the first lap's elapsed time passes the increase test in
        ''' HandleLapMessage unless an SFP crossing has already set it.
        ''' </summary>
        Public Property LastElapsedTime As Double = Double.MinValue
        Public Property LastLapTimeString As String = ""
        ''' <summary>
        ''' Last lap time sent from an $O row, compared against so it is not resent; it starts at 0.
        ''' </summary>
        Public Property CurrentBestLapTimeUpdate As Double
        Public Property LastCrossingInPits As Boolean = False
        Public Property LastLineCrossingsLookUp As New Dictionary(Of String, AdvSectorTimeLineCrossing)
        Public Property ExtraCrossingMessages As New List(Of BaseTimingMessage)
        ''' <summary>
        ''' Sum of the sector times since the last start/finish sector.
        ''' </summary>
        Public Property RollingLapTime As Double = 0

        ''' <summary>
        ''' Set by any known-timeline crossing other than SFP under the default SF line.
        ''' </summary>
        Public Property HasCrossedASectorOnTrack As Boolean = False

        Public Property FirstCrossingIsSFP As Boolean = False

        Public Sub New(aCarID As String)
            CarID = aCarID
        End Sub
    End Class

End Class
