' Converts JSON timing messages, one per string, into the application's timing message objects for
' live web socket data, database replay and text-file replay. Every entry point passes its text to
' ReadMessage, which dispatches on the "command" field, or on a "gps" "_type", to one handler per
' message kind. Most handlers also echo the input as a RawTextMessage. The handlers share
' per-session state. Entry messages build the car table and the id lookups that line, lap, driver
' and speed messages use to resolve a car. The track message sets the sector timelines, pit lines
' and speed traps that line crossings are read against. A session message with a new event and run
' name clears most of this state, so entries and the track layout are expected after it.
Imports System.Text
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json.Linq

<TSMessageParser("{2233E265-A8E7-4A7B-8F8B-47627E8B8E56}", "USAC Web Socket Timing Protocol", "1.0.0")>
Public Class USACWebSocketProtocol
    Implements IWebSocketMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements ITextReplayTSMessageParser

    ''' <summary>
    ''' Divisor that turns the integer time fields (elapsedTime, lastLaptime, elapsedTimeRacing,
    ''' timeRemaining) into seconds; for example an elapsedTime of 65432 becomes 65.432. It is
    ''' overridable so a derived parser can use another resolution.
    ''' </summary>
    Protected Overridable Property TIME_PRECISION As Integer = 1000
    ''' <summary>
    ''' Start timelines of the sectors from the last track message. Apart from the pit lines, only
    ''' crossings on these lines become sector crossings in HandleLineMessage. It is filled but
    ''' never cleared, not even by ResetSessionVariables.
    ''' </summary>
    Private myKnownTimelines As New HashSet(Of String)
    ''' <summary>
    ''' Receives every line crossing and the speed traps registered in HandleTrackMessage, and
    ''' returns computed speeds that become SpeedTrapCrossingMessage entries.
    ''' </summary>
    Private mySpeedTrapCalculator As New SpeedTrapCalculator
    ''' <summary>
    ''' Default timeline names. HandleTrackMessage replaces the start/finish name with the first
    ''' sector's start line, and ProcessPitLaneFromSections replaces the pit names when a "pit"
    ''' section exists.
    ''' </summary>
    Protected myStartFinishLineName As String = "SF"
    Protected myPitInLineName As String = "PIN"
    Protected myPitOutLineName As String = "POUT"
    ''' <summary>
    ''' Hours relative to UTC, from the "time zone delta" option or a $USAC:TZ message. Race control
    ''' timestamps subtract it times 3600, and session info carries it as UTCOffset.
    ''' </summary>
    Protected myTimezoneOffset As Integer = 0
    Private myStartFinishTimelineNameForAutoDetection As String
    Protected myIgnoreLapCorrectionMessages As Boolean = False
    ''' <summary>
    ''' Session start as seconds since midnight. It is set only when a session message carries
    ''' startTime, so a session without one keeps the previous value.
    ''' </summary>
    Private mySessionStartTime As Double = 0
    Private mySessionStartDateTime As DateTime
    ''' <summary>
    ''' Set when a track message has no S-numbered sectors. HandleLapMessage then adds a synthetic
    ''' crossing of line "1" to each lap result. No shown code sets it back to False.
    ''' </summary>
    Private myIsOneSectorTrack As Boolean = False
    Private myBuffer As New BeldeVel.Core.NETStandard.Communication.StringReceiveBuffer(System.Text.Encoding.ASCII.GetString(New Byte() {13, 10}))
    ''' <summary>
    ''' Registers the code-pages provider so that GetEncoding(1252) succeeds on .NET Core and .NET
    ''' Standard, where only a few encodings are built in. It runs once, before the first instance
    ''' or shared member is used.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        MsgStringEncoding = System.Text.Encoding.GetEncoding(1252)
    End Sub
    ''' <summary>
    ''' Reads optional settings from AdditionalConnectionInformation, matching keys
    ''' case-insensitively and ignoring unknown keys. For example, "minimum valid laptime" = "45"
    ''' raises the S/F crossing threshold from 30 to 45 seconds. myFeedManager already exists here
    ''' because field initializers run before the constructor body, but it is only initialised when
    ''' options are supplied.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        If aConnectionOptions IsNot Nothing Then
            For Each lKVP In aConnectionOptions.AdditionalConnectionInformation
                ' An empty or non-numeric delta is skipped, so the offset stays at 0.
                If lKVP.Key.ToLower = "time zone delta" AndAlso Not String.IsNullOrEmpty(lKVP.Value) Then
                    Dim lTimeZoneDelta As Integer = 0
                    If Integer.TryParse(lKVP.Value, lTimeZoneDelta) Then
                        myTimezoneOffset = lTimeZoneDelta
                    End If
                ElseIf lKVP.Key.ToLower = "in pits sf name" Then
                    mySFInPitsName = lKVP.Value
                ElseIf lKVP.Key.ToLower = "add class to name" Then
                    ' When true, the entry handlers build car IDs as number, dash and class, e.g.
                    ' "12-PRO". Driver messages then match a bare number against the part before
                    ' the dash.
                    myUseNumberAndClass = lKVP.Value.ToLower = "true"
                ElseIf lKVP.Key.ToLower = "ignore lap correction messages" Then
                    myIgnoreLapCorrectionMessages = lKVP.Value.ToLower = "true"
                ElseIf lKVP.Key.ToLower = "minimum valid laptime" Then
                    Dim FatLaptimeThreshold As Double
                    If Double.TryParse(lKVP.Value, FatLaptimeThreshold) Then
                        myLapTimeThreshold = FatLaptimeThreshold
                    End If
                ElseIf lKVP.Key.ToLower = "record gps" AndAlso lKVP.Value IsNot Nothing Then
                    myRecordGPS = lKVP.Value.ToLower = "true"
                End If
            Next

            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub

    Private myTimeRemainingFromX As Integer = -1
    Protected myFeedManager As New BaseDoubleFeedManager

    ''' <summary>
    ''' Returns the index of the first message that is a BasicTimeCrossingMessage, an
    ''' AdvSectorTimeLineCrossing with positive SessionTime, or a SpeedTrapCrossingMessage. Replay
    ''' can therefore skip setup traffic such as entries, track and heartbeats. Sector crossings at
    ''' time 0 or below are skipped too. If no message qualifies, the list count is returned, which
    ''' is 0 for an empty list.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim lStartIndex As Integer = 0
        While lStartIndex < aRawMessageList.Count AndAlso Not TypeOf aRawMessageList(lStartIndex) Is BasicTimeCrossingMessage AndAlso
                ((Not TypeOf aRawMessageList(lStartIndex) Is AdvSectorTimeLineCrossing) OrElse Not DirectCast(aRawMessageList(lStartIndex), AdvSectorTimeLineCrossing).SessionTime > 0) AndAlso Not TypeOf aRawMessageList(lStartIndex) Is SpeedTrapCrossingMessage
            lStartIndex += 1
        End While
        Return lStartIndex
    End Function

    ''' <summary>
    ''' Reads the whole file and treats each line as one JSON message. Lines that yield Nothing add
    ''' nothing, and lines that fail to parse come back as raw text. State builds up across lines
    ''' exactly as in live use, so entries must come before the crossings that refer to them.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim lLines = System.IO.File.ReadAllLines(aFilePath)
        Dim lMessageHolder As New List(Of BaseTimingMessage)
        For Each lMessage In lLines
            Dim lMessages = ReadMessage(lMessage)
            If lMessages IsNot Nothing Then
                lMessageHolder.AddRange(lMessages)
            End If
        Next
        Return lMessageHolder.ToArray
    End Function

    ''' <summary>
    ''' Unlike ParseFile and ProcessWebSocketData, this passes on a Nothing result from ReadMessage,
    ''' so callers must handle it. socketID is not used.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return ReadMessage(streamData)
    End Function

    ''' <summary>
    ''' Same path as the other entry points, with no filtering, so the result can be Nothing.
    ''' </summary>
    Public Function ReadExternalMessage(aMessage As String) As BaseTimingMessage()
        Return ReadMessage(aMessage)
    End Function

    Shared Public MsgStringEncoding As Encoding
    Private myHasReceivedUMessage As Boolean = False
    ''' <summary>
    ''' A message with "command" goes to the handler for that code, and an unknown code is kept as
    ''' raw text. A message without "command" is handled only when "_type" is "gps". Any exception,
    ''' whether from JObject.Parse on non-JSON text or from inside a handler, is caught. The input
    ''' then comes back as a single RawTextMessage, and whatever the handler had built is dropped.
    ''' </summary>
    Private Function ReadMessage(aMessage As String) As BaseTimingMessage()

        Try
            Dim lJsonMessage = Newtonsoft.Json.Linq.JObject.Parse(aMessage)
            If lJsonMessage("command") IsNot Nothing Then
                Dim lCommand As String = CStr(lJsonMessage("command"))
                Select Case lCommand
                    Case "$H"
                        Return HandleHeartbeatMessage(aMessage, lJsonMessage)
                    Case "$E"
                        Return HandleEntryMessage(aMessage, lJsonMessage)
                    Case "$R"
                        Return HandleSessionMessage(aMessage, lJsonMessage)
                    Case "$C"
                        Return HandleLapMessage(aMessage, lJsonMessage)
                    Case "$T"
                        Return HandleTrackMessage(aMessage, lJsonMessage)
                    Case "$L"
                        Return HandleLineMessage(aMessage, lJsonMessage)
                    Case "$A"
                        Return HandleRaceControlMessage(aMessage, lJsonMessage)
                    Case "$F"
                        Return HandleFlagInformationMessage(aMessage, lJsonMessage)
                    Case "$USAC:DRIVERID"
                        Return HandleDriverMessage(aMessage, lJsonMessage)
                    Case "$USAC:ENTRY"
                        Return HandleUSACEntryMessage(aMessage, lJsonMessage)
                    Case "$USAC:S"
                        Return HandleUSACSpeedMessage(aMessage, lJsonMessage)
                    Case "$USAC:TZ"
                        Return HandleUSACTimeZoneMessage(aMessage, lJsonMessage)
                    Case "$USAC:GPS"
                        Return HandleGPSMessage(aMessage, lJsonMessage)
                    Case Else
                        Return {New RawTextMessage(aMessage)}
                End Select
            ElseIf lJsonMessage("_type") IsNot Nothing Then
                Dim lType As String = CStr(lJsonMessage("_type"))
                If lType = "gps" Then
                    Return HandleGPSMessage(aMessage, lJsonMessage)
                End If
            End If
        Catch ex As Exception
            Return {New RawTextMessage(aMessage)}
        End Try
        ' Reached for JSON with neither a command nor a "gps" type.
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns a batch of positions into CarGpsPointMessage entries. Each position needs id, lat and
    ''' lon. Its id must already map to a car through a racelinkNumber from an entry message; other
    ''' positions are dropped silently. The raw text is echoed only when GPS recording is on, so
    ''' with recording off and no known cars the result is empty.
    ''' </summary>
    Private Function HandleGPSMessage(aMessage As String,
                                             jObj As JObject) As BaseTimingMessage()
        Dim lCarLocations As New List(Of BaseTimingMessage)
        If myRecordGPS Then
            lCarLocations.Add(New RawTextMessage(aMessage))
        End If
        If jObj("positions") IsNot Nothing AndAlso TypeOf jObj("positions") Is Newtonsoft.Json.Linq.JArray Then
            Dim lPositions = DirectCast(jObj("positions"), JArray)
            For Each lPos As JObject In lPositions.Children
                If BeldeVel.Core.NETStandard.Helpers.JsonHelpers.MessageHasRequiredFields(lPos, {"id", "lat", "lon"}) Then
                    Dim lMSepcTime As Integer
                    If lPos("time") IsNot Nothing Then
                        ' The "time" value, or the "t" fallback, is divided by 1,000,000 before
                        ' being read as a Unix timestamp, e.g. 5,000,000,000 becomes 5000. Parsing
                        ' as Long keeps the large raw value intact, but the quotient must fit in
                        ' an Integer. With neither field present the value stays 0.
                        lMSepcTime = CInt(Long.Parse(CStr(lPos("time"))) / 1000000)
                    ElseIf lPos("t") IsNot Nothing Then
                        lMSepcTime = CInt(Long.Parse(CStr(lPos("t"))) / 1000000)
                    End If
                    Dim lTime = BeldeVel.Core.NETStandard.Extensions.DateTimeExtensions.GetDateTimeFromUnixTimestamp(lMSepcTime)
                    If myCarsGPSLookUp.ContainsKey(CStr(lPos("id"))) Then
                        Dim lTitle As String = myCarsGPSLookUp(CStr(lPos("id")))
                        ' Altitude is passed as -1. The boolean after True is set when the mapped
                        ' car ID contains "SC".
                        lCarLocations.Add(New CarGpsPointMessage(lTime, lTitle, CDbl(lPos("lat")), CDbl(lPos("lon")),
                                                                 -1, True, lTitle.Contains("SC"), "gps"))
                    End If
                End If
            Next
        End If
        Return lCarLocations.ToArray
    End Function

    ''' <summary>
    ''' Emits a GeneralRaceControlMessage once for each distinct pair of timestamp and text.
    ''' Repeats, and texts starting with "Manufacturer Points:", give only raw text. The
    ''' announcementList used for this check is shared with the announcement parsers and is not
    ''' cleared between sessions.
    ''' </summary>
    Private Function HandleRaceControlMessage(aMessage As String,
                                         jObj As JObject) As BaseTimingMessage()
        Dim lSessionTime As Double = -1
        Dim lTime As String = ""
        Dim lMessage As String = ""

        If jObj("timestamp") IsNot Nothing Then
            lTime = CStr(jObj("timestamp"))
            ' Shifts the Unix timestamp by the zone offset; an offset of -5 adds 18000 seconds. A
            ' missing timestamp leaves -1.
            lSessionTime = Convert.ToInt32(lTime) - myTimezoneOffset * 3600
        End If
        If jObj("text") IsNot Nothing Then
            lMessage = CStr(jObj("text"))
        End If
        Dim lAnnouncement = lTime & "-" & lMessage
        If announcementList.Contains(lAnnouncement) OrElse lMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessage)}
        Else
            announcementList.Add(lAnnouncement)
            ' Seconds since mySessionStartDateTime, clamped to 0 so messages from before the
            ' session start land at its beginning. The last argument, the shifted timestamp Mod
            ' 86400, is its seconds into the day; a remainder of 45000 is 12:30:00.
            Dim lSessionTimeIndex = (CInt(lSessionTime).GetDateTimeFromUnixTimestamp() - mySessionStartDateTime).TotalSeconds
            If lSessionTimeIndex < 0 Then lSessionTimeIndex = 0
            Return {New RawTextMessage(aMessage), New GeneralRaceControlMessage(lMessage, lSessionTimeIndex, lSessionTime Mod 86400)}
        End If
    End Function

    ''' <summary>
    ''' Timeline name of the start/finish loop inside the pit lane. It can be set with "in pits sf
    ''' name" and is compared case-insensitively.
    ''' </summary>
    Protected mySFInPitsName As String = "SFPIT"

    ''' <summary>
    ''' Handles a single timeline crossing ($L). The car is resolved by "id" through
    ''' myCarsUniqueIdLookUp, falling back to "number". Each crossing of a known car yields a
    ''' LoopCrossingMessage, then at most one of four branches runs: pit-in, pit-lane start/finish,
    ''' pit-out, or a known sector line. Afterwards the feed manager and speed trap calculator see
    ''' the crossing, and the line is stored in lowercase so repeats can be spotted.
    ''' </summary>
    Private Function HandleLineMessage(aMessage As String,
                                        jObj As JObject) As BaseTimingMessage()
        Dim lCarID As String = ""
        Dim lLineName As String = ""
        Dim lSessionTime As Double = -1
        Dim lUniquieCarID As String = ""
        Dim lElapsedTime As String = ""
        Dim lCrossingStatus As String = "T"
        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("id") IsNot Nothing Then
            lUniquieCarID = CStr(jObj("id"))
        End If
        If myCarsUniqueIdLookUp.ContainsKey(lUniquieCarID) Then
            lCarID = myCarsUniqueIdLookUp(lUniquieCarID)
        End If
        If jObj("elapsedTime") IsNot Nothing Then
            lElapsedTime = CStr(jObj("elapsedTime"))
            ' elapsedTime is in milliseconds from the session start; 65432 gives 65.432 s. Without
            ' it lSessionTime stays -1.
            lSessionTime = Convert.ToInt32(lElapsedTime) / TIME_PRECISION
        End If
        If jObj("timeline") IsNot Nothing Then
            lLineName = CStr(jObj("timeline"))
        End If
        If jObj("crossingStatus") IsNot Nothing Then
            lCrossingStatus = CStr(jObj("crossingStatus"))
        End If

        ' crossingStatus defaults to "T" when absent, so lIsPitSector is true unless the feed
        ' sends another status. The value is passed to the sector crossings, and it also lets a
        ' crossing at a non-positive time count as a sector.
        Dim lIsPitSector As Boolean = lCrossingStatus = "T"

        Dim lCar = myListOfCars(lCarID)

        Dim lMessageList As New List(Of BaseTimingMessage)
        lMessageList.Add(New RawTextMessage(aMessage))
        If lCar Is Nothing Then
            Return lMessageList.ToArray
        Else
            lMessageList.Add(New LoopCrossingMessage(lCarID, lLineName, -1, lSessionTime, False))
            Dim lLastPitOutTime = -1.0
            If myLastPitOutTime.ContainsKey(lCarID) Then lLastPitOutTime = myLastPitOutTime(lCarID)
            ' Pit entry counts once the car is timed (positive time) or has already crossed a
            ' sector, so a car waiting on the pit-in loop at time 0 is not sent to the pits. The
            ' car is then flagged as needing a start/finish crossing, which is synthesized at the
            ' pit-lane S/F line or, failing that, at pit out.
            If lLineName = myPitInLineName AndAlso (lSessionTime > 0 OrElse lCar.HasCrossedASector) Then
                If Not myListOfCarsInPit.Contains(lCarID) Then myListOfCarsInPit.Add(lCarID)
                Dim lPitInMessage As New PitInMessage(lCarID, lSessionTime, -1)
                lMessageList.Add(lPitInMessage)
                If Not myListOfCarsThatNeedPitSFCrossing.Contains(lCarID) Then
                    myListOfCarsThatNeedPitSFCrossing.Add(lCarID)
                End If
            ElseIf lLineName.ToLower = mySFInPitsName.ToLower AndAlso Not myPitOutLineName = mySFInPitsName Then
                ' Ignores a repeated read of the same pit S/F loop, since LastCrossedLine is
                ' stored lowercase for this comparison. It also ignores cars that have not yet
                ' crossed a sector.
                If lCar.LastCrossedLine = mySFInPitsName.ToLower OrElse Not lCar.HasCrossedASector Then
                    Return lMessageList.ToArray
                End If
                ' Synthesizes a start/finish passage for the pit lane. It adds a sector crossing
                ' on the main S/F line, then a basic crossing with Double.MaxValue and the in-pit
                ' flag True, in that order.
                Dim lSFCrossingMessage As New AdvSectorTimeLineCrossing(lCarID, myStartFinishLineName, -1, -1, True, lSessionTime, False, lIsPitSector)
                lMessageList.Add(lSFCrossingMessage)
                Dim lNFCrossingMessage As New BasicTimeCrossingMessage(lCarID, Double.MaxValue, lSessionTime, True, False)
                lMessageList.Add(lNFCrossingMessage)
                If myListOfCarsThatNeedPitSFCrossing.Contains(lCarID) Then
                    myListOfCarsThatNeedPitSFCrossing.Remove(lCarID)
                End If

            ElseIf lLineName = myPitOutLineName AndAlso lLastPitOutTime < lSessionTime AndAlso lCar.HasCrossedASector Then
                myLastPitOutTime(lCarID) = lSessionTime
                Dim lPitOutTimeMessage As New PitOutMessage(lCarID, lSessionTime, -1, -1)
                If myListOfCarsThatNeedPitSFCrossing.Contains(lCarID) Then
                    Dim lSFCrossingMessage As New AdvSectorTimeLineCrossing(lCarID, myStartFinishLineName, -1, -1, True, lSessionTime, False, lIsPitSector)
                    lMessageList.Add(lSFCrossingMessage)
                    Dim lNFCrossingMessage As New BasicTimeCrossingMessage(lCarID, Double.MaxValue, lSessionTime, True, False)
                    lMessageList.Add(lNFCrossingMessage)
                    myListOfCarsThatNeedPitSFCrossing.Remove(lCarID)
                End If
                lMessageList.Add(lPitOutTimeMessage)
                If myListOfCarsInPit.Contains(lCarID) Then
                    myListOfCarsInPit.Remove(lCarID)
                End If
                ' HandleLapMessage rejects a lap whose elapsedTime string equals this value, so
                ' the lap report triggered at pit exit is not counted.
                lCar.LastPitOutTimeString = lElapsedTime
            ElseIf myKnownTimelines.Contains(lLineName) Then
                ' On the S/F line, a sector crossing needs an earlier sector crossing, so a car's
                ' first passage never closes a sector. Other known lines count whenever the time
                ' is positive or the status is "T", and they mark the car as running.
                Dim lIsSF As Boolean = lLineName = myStartFinishLineName
                Dim lSessionTimeUpdate As Double = lSessionTime
                If lSessionTime > 0 OrElse lIsPitSector Then
                    If Not lIsSF OrElse lCar.HasCrossedASector Then
                        Dim lSectorCrossing As New AdvSectorTimeLineCrossing(lCarID, lLineName, -1, -1, lIsSF, lSessionTimeUpdate, False, lIsPitSector)
                        lMessageList.Add(lSectorCrossing)
                        lCar.HasCrossedASector = True
                    End If
                End If
                If lIsSF Then
                    ' Lap threshold example with the default of 30 s: a car that crossed S/F at
                    ' 100.0 gets no basic crossing at 125.0 (difference 25) but does get one at
                    ' 131.0. LastElapsedTime starts at 0, so a first crossing needs a time above
                    ' the threshold. NSFCrossings feeds the qualifying lap correction in
                    ' HandleLapMessage.
                    If lSessionTime - lCar.LastElapsedTime > myLapTimeThreshold Then
                        Dim lNFCrossingMessage As New BasicTimeCrossingMessage(lCarID, Double.MaxValue, lSessionTime, myListOfCarsInPit.Contains(lCarID), False)
                        lCar.LastElapsedTime = lSessionTime
                        lCar.NSFCrossings += 1

                        lMessageList.Add(lNFCrossingMessage)
                    End If
                Else
                    ' Any sector line other than S/F means the car is back on track, so it leaves
                    ' the in-pit list.
                    If myListOfCarsInPit.Contains(lCarID) Then
                        myListOfCarsInPit.Remove(lCarID)
                    End If
                End If
            End If
            ' The feed manager receives the session start and the crossing time, which is shifted
            ' by that start and reduced to seconds into the day by GetSecondsSinceStartOfDay.
            lMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(lCarID, lLineName, mySessionStartTime, GetSecondsSinceStartOfDay(lSessionTime + mySessionStartTime)))
            Dim lSimulatedSpeedTraps As List(Of SpeedTrapCalculatorResult) = mySpeedTrapCalculator.HandleTimelineCrossing(lCarID, lLineName, lSessionTime)
            For Each lSp In lSimulatedSpeedTraps
                lMessageList.Add(New SpeedTrapCrossingMessage(lCarID, lSp.SpeedTrapName, lSp.Speed, -1, -1, lSessionTime, True))
            Next
            lCar.LastCrossedLine = lLineName.ToLower
        End If

        Return lMessageList.ToArray
    End Function
    ''' <summary>
    ''' Converts the value with the millisecond timestamp extension, then subtracts midnight of the
    ''' resulting date, leaving the time of day in seconds.
    ''' </summary>
    Private Function GetSecondsSinceStartOfDay(aSeconds As Double) As Double
        Dim lDateTime As DateTime = aSeconds.GetDateTimeFromUnixTimestampMillisecond()
        Dim lDateTimeAtMidnight = New DateTime(lDateTime.Year, lDateTime.Month, lDateTime.Day)
        Return (lDateTime - lDateTimeAtMidnight).TotalSeconds
    End Function
    ''' <summary>
    ''' Flag messages are only echoed; the track status comes from heartbeats.
    ''' </summary>
    Private Function HandleFlagInformationMessage(aMessage As String,
                                        jObj As JObject) As BaseTimingMessage()
        Return {New RawTextMessage(aMessage)}
    End Function

    ''' <summary>
    ''' Emits a DriverMessage when a known car reports a new driver. The car is resolved by "id"
    ''' first, then by "number", then in number-and-class mode by prefix. New names are added once
    ''' to the car's driver list.
    ''' </summary>
    Private Function HandleDriverMessage(aMessage As String,
                                        jObj As JObject) As BaseTimingMessage()
        Dim lCarID As String = ""
        Dim lUniqueID As String = ""
        Dim lDriverName As String = ""
        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("id") IsNot Nothing Then
            lUniqueID = CStr(jObj("id"))
        End If
        If myCarsUniqueIdLookUp.ContainsKey(lUniqueID) Then
            lCarID = myCarsUniqueIdLookUp(lUniqueID)
        ElseIf myUseNumberAndClass AndAlso Not myListOfCars.ContainsKey(lCarID) Then
            ' In number-and-class mode, a bare number such as "12" matches the first key whose
            ' part before the dash equals it, such as "12-PRO". When several classes share a
            ' number, the first key in the dictionary wins.
            Dim lNewCarID = myListOfCars.Keys.FirstOrDefault(Function(x) x.Split("-", StringSplitOptions.None).Length > 0 AndAlso x.Split("-", StringSplitOptions.None)(0) = lCarID)
            If lNewCarID IsNot Nothing Then lCarID = lNewCarID
        End If
        If jObj("driverName") IsNot Nothing Then
            lDriverName = CStr(jObj("driverName"))
        End If
        Dim lCar = myListOfCars(lCarID)
        ' An empty name or an unchanged driver gives only raw text, so repeated driver reports do
        ' not produce duplicate driver changes.
        If lCar Is Nothing OrElse String.IsNullOrEmpty(lDriverName) OrElse lCar.ActiveDriver = lDriverName Then
            Return {New RawTextMessage(aMessage)}
        Else
            If Not lCar.ListOfDrivers.Contains(lDriverName) Then
                lCar.ListOfDrivers.Add(lDriverName)
            End If
            Dim lDenMessage As New DriverMessage("", lDriverName, lCarID, True)
            lCar.ActiveDriver = lDriverName
            Return {New RawTextMessage(aMessage), lDenMessage}
        End If
    End Function

    ''' <summary>
    ''' When true, HandleTrackMessage converts sector and track lengths from miles to meters.
    ''' </summary>
    Protected myIsInMiles = True

    ''' <summary>
    ''' Minimum seconds between accepted S/F crossings of one car; it can be set with "minimum valid
    ''' laptime".
    ''' </summary>
    Protected myLapTimeThreshold = 30
    ''' <summary>
    ''' Builds the track layout from a $T message; without trackLength only raw text is returned.
    ''' Sections named S plus one or two digits become sectors in numeric order, and the first
    ''' sector's start line becomes the S/F line. Speed traps and pit lines come from the
    ''' overridable helpers. With no S sections, a one-sector default track is returned before any
    ''' timelines, pit lines or speed traps are registered.
    ''' </summary>
    Protected Overridable Function HandleTrackMessage(aMessage As String,
                                jObj As JObject) As BaseTimingMessage()

        Dim lTrackName As String = ""
        Dim lTrackLengthMiles As Double = -1
        If jObj("trackName") IsNot Nothing Then
            lTrackName = CStr(jObj("trackName"))
        End If
        If jObj("trackLength") IsNot Nothing Then
            lTrackLengthMiles = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(CStr(jObj("trackLength")))
        End If

        If lTrackLengthMiles = -1 Then
            Return {New RawTextMessage(aMessage)}
        End If

        Dim lSectionDefinitions As New List(Of RawSectionDefinition)

        If jObj("sections") IsNot Nothing AndAlso TypeOf jObj("sections") Is Newtonsoft.Json.Linq.JArray Then
            Dim lSections = DirectCast(jObj("sections"), JArray)
            For Each lSection As JObject In lSections.Children
                If BeldeVel.Core.NETStandard.Helpers.JsonHelpers.MessageHasRequiredFields(lSection, {"name", "startLabel", "endLabel"}) Then
                    Dim lLength As Integer = -1
                    If lSection("length") IsNot Nothing Then
                        lLength = Integer.Parse(CStr(lSection("length")))
                    End If
                    lSectionDefinitions.Add(New RawSectionDefinition(CStr(lSection("name")), CStr(lSection("startLabel")), CStr(lSection("endLabel")), lLength))
                End If
            Next
        End If
        ' The pattern accepts "S1" to "S99" but not "S100" or "s1".
        Dim lSectorDefinitions As List(Of RawSectionDefinition) = lSectionDefinitions.Where(Function(x) Text.RegularExpressions.Regex.IsMatch(x.SectionName, "^S\d{1,2}$")).ToList
        If lSectorDefinitions.Count > 0 Then
            ' Sorts numerically, since a string sort would put "S10" before "S2".
            lSectorDefinitions = lSectorDefinitions.OrderBy(Function(x) Integer.Parse(x.SectionName.Substring(1))).ToList
            myStartFinishLineName = lSectorDefinitions.First.SectionStartTimelineName
        Else
            myIsOneSectorTrack = True
            Return {New RawTextMessage(aMessage), CreateDefault1SectorTrack(lTrackName, lTrackLengthMiles)}
        End If

        Dim lSpeedTrapDefinitions As IEnumerable(Of RawSectionDefinition) = GetSpeedTrapsFromSections(lSectionDefinitions)
        ProcessPitLaneFromSections(lSectionDefinitions)

        Dim lSectorInfos As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        Dim lTotalTrackLengthMeters As Double = 0
        For lLoop = 0 To lSectorDefinitions.Count - 1
            myKnownTimelines.Add(lSectorDefinitions(lLoop).SectionStartTimelineName)
            Dim lLength As Double = lSectorDefinitions(lLoop).SectionLength
            ' A length of 0 means an even share of the track length: 1.5 miles over 3 sectors
            ' gives 0.5 miles each. Other lengths are divided by 63360 first, so 31680 becomes
            ' 0.5. Both cases are then converted from miles to meters.
            If lLength = 0 Then
                lLength = lTrackLengthMiles / lSectorDefinitions.Count
            ElseIf myIsInMiles Then
                lLength /= 63360
            End If
            If myIsInMiles Then lLength = CalculationHelpers.ConvertMilesToMeters(lLength)
            lTotalTrackLengthMeters += lLength
            ' The last two arguments say whether the sector is the last and the first in the
            ' sorted order.
            lSectorInfos.Add(New SectorInfo(lSectorDefinitions(lLoop).SectionName, lSectorDefinitions(lLoop).SectionStartTimelineName, lSectorDefinitions(lLoop).SectionEndTimelineName, lLength, lLoop = lSectorDefinitions.Count - 1, lLoop = 0))
        Next
        Dim lSpeedTraps As New List(Of SpeedTrapInfo)
        Dim lLoop2 = 0
        For Each lSpeedTrap In lSpeedTrapDefinitions
            lSpeedTraps.Add(New SpeedTrapInfo(lSpeedTrap.SectionName, lLoop2))
            ' Speed trap length is multiplied by 0.0254. Since 63360 × 0.0254 ≈ 1609.344, the
            ' meters in a mile, speed traps and sectors read section lengths in the same unit.
            mySpeedTrapCalculator.AddSpeedTrap(lSpeedTrap.SectionStartTimelineName, lSpeedTrap.SectionEndTimelineName, lSpeedTrap.SectionName, lSpeedTrap.SectionLength * 0.0254)
            lLoop2 += 1
        Next

        ' A placeholder "Sp1" trap is declared when the feed defines none; HandleUSACSpeedMessage
        ' reports speeds under that name.
        If Not lSpeedTraps.Any Then
            lSpeedTraps.Add(New SpeedTrapInfo("Sp1", 0))
        End If

        For Each lSpeedTrap In myFeedManager.GetSpeedTraps()
            lSpeedTraps.Add(lSpeedTrap)
        Next

        Dim lSelfDefinedSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)

        ' Sectors from the feed manager are deduplicated by name, keeping the first.
        For Each lSector In myFeedManager.GetSectors()
            If Not lSelfDefinedSectors.Any(Function(x) x.SectorName = lSector.SectorName) Then lSelfDefinedSectors.Add(lSector)
        Next

        If myIsInMiles Then lTrackLengthMiles = CalculationHelpers.ConvertMilesToMeters(lTrackLengthMiles)
        ' The reported track length is the sum of the sector lengths in meters, not trackLength
        ' itself.
        Dim lTrackInfoMessage = New AdvTrackInformationMessage(lSectorInfos, New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), lSpeedTraps, lSelfDefinedSectors, New List(Of LoopInfo), lTrackName, lTotalTrackLengthMeters, 4, "SFP", False)
        Return {New RawTextMessage(aMessage), lTrackInfoMessage}
    End Function

    ''' <summary>
    ''' Overridable choice of speed trap sections: "T" plus one or two digits, "TSF" exactly, or
    ''' "vmax" in any case.
    ''' </summary>
    Protected Overridable Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        Return sections.Where(Function(x) Text.RegularExpressions.Regex.IsMatch(x.SectionName, "^T\d{1,2}$") OrElse x.SectionName = "TSF" OrElse x.SectionName.ToLower = "vmax")
    End Function

    ''' <summary>
    ''' The first section named "pit", in any case, supplies the pit-in line (its start) and the
    ''' pit-out line (its end). Without one the defaults stay.
    ''' </summary>
    Protected Overridable Sub ProcessPitLaneFromSections(sections As List(Of RawSectionDefinition))
        Dim pitSection = sections.FirstOrDefault(Function(x) x.SectionName.ToLower = "pit")
        If pitSection IsNot Nothing Then
            myPitInLineName = pitSection.SectionStartTimelineName
            myPitOutLineName = pitSection.SectionEndTimelineName
        End If
    End Sub

    ''' <summary>
    ''' Fallback layout: one sector "S1" from timeline "1" to "1" spanning the whole track. It is
    ''' always converted from miles, whatever myIsInMiles says. HandleLapMessage emits crossings on
    ''' line "1" to match it.
    ''' </summary>
    Protected Function CreateDefault1SectorTrack(trackName As String, trackLengthMiles As Double) As AdvTrackInformationMessage
        Dim lSector = New BrivoVik.Core.Definitions.DataContainers.SectorInfo("S1", "1", "1", Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), True, True)

        Dim lSectors As New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo)
        lSectors.Add(lSector)
        Dim lTrackInfoMessage = New AdvTrackInformationMessage(lSectors, New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SpeedTrapInfo), New List(Of BrivoVik.Core.Definitions.DataContainers.SectorInfo), trackName, BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), 1, "1", False)
        Return lTrackInfoMessage
    End Function

    ''' <summary>
    ''' Turns a lap report ($C) into lap results; unknown cars and rejected laps give only raw text.
    ''' An accepted lap may add a LapsLedMessage and passes an "FL" crossing to the feed manager.
    ''' Unless lap correction messages are ignored or the car is in the pits, it adds a
    ''' LaptimeResultsUpdateMessage, preceded on one-sector tracks by a crossing of line "1".
    ''' </summary>
    Private Function HandleLapMessage(aMessage As String,
                                      jObj As JObject) As BaseTimingMessage()
        Dim lMessageList As New List(Of BaseTimingMessage)
        lMessageList.Add(New RawTextMessage(aMessage))
        Dim lCarID As String = ""
        Dim lUniqueID As String = ""
        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("id") IsNot Nothing Then
            lUniqueID = CStr(jObj("id"))
        End If
        If myCarsUniqueIdLookUp.ContainsKey(lUniqueID) Then
            lCarID = myCarsUniqueIdLookUp(lUniqueID)
        End If
        If Not myListOfCars.ContainsKey(lCarID) Then
            Return lMessageList.ToArray
        Else
            Dim lLastLapTime As Double = -1
            Dim lFastestLapTime As Double = -1
            Dim lFastestLapNumber As Integer = -1
            Dim lCompletedLaps As Integer = -1
            Dim lElapsedTime As String = ""
            Dim lSessionTime As Double = -1
            If jObj("lastLaptime") IsNot Nothing Then
                ' lastLaptime 92345 gives 92.345 s; a missing value stays -1.
                lLastLapTime = Convert.ToInt32(jObj("lastLaptime")) / TIME_PRECISION
            End If
            If jObj("fastestLaptime") IsNot Nothing Then
                lFastestLapTime = Convert.ToInt32(jObj("fastestLaptime")) / TIME_PRECISION
            End If
            If jObj("completedLaps") IsNot Nothing Then
                lCompletedLaps = Convert.ToInt32(jObj("completedLaps"))
            End If
            Dim lCar = myListOfCars(lCarID)
            Dim lIsPitLap As Boolean = False
            If jObj("lapStatus") IsNot Nothing Then
                lIsPitLap = jObj("lapStatus") = "P"
            End If
            Dim lIsNormalLap As Boolean = True
            If jObj("type") IsNot Nothing Then
                lIsNormalLap = jObj("type") = "N"
            End If
            If jObj("elapsedTime") IsNot Nothing Then
                lElapsedTime = CStr(jObj("elapsedTime"))
                lSessionTime = Convert.ToInt32(lElapsedTime) / TIME_PRECISION
            End If
            ' A lap is rejected for any of these: a type other than "N"; a fastest lap above the
            ' last lap; completedLaps missing or at most 0; a last lap under 1 s, including the
            ' missing value -1. It is also rejected if it is a pit lap of a car not in the pit
            ' list, or if elapsedTime equals the car's pit-out string. A fresh array is returned,
            ' so lapsLed is not reported either.
            If Not lIsNormalLap OrElse lFastestLapTime > lLastLapTime OrElse lCompletedLaps <= 0 OrElse lLastLapTime < 1 OrElse (lIsPitLap AndAlso Not myListOfCarsInPit.Contains(lCarID)) OrElse lCar.LastPitOutTimeString = lElapsedTime Then
                Return {New RawTextMessage(aMessage)}
            Else
                If jObj("lapsLed") IsNot Nothing Then
                    Dim lLapsLed As Integer = Convert.ToInt32(jObj("lapsLed"))
                    Dim lLapsLedMessage As New LapsLedMessage(lCarID, lLapsLed)
                    lMessageList.Add(lLapsLedMessage)
                End If
                ' Qualifying lap correction: if a car has more than one S/F crossing when
                ' completedLaps is 1, its factor becomes 1 for the rest of the session. For
                ' example, NSFCrossings 2 with completedLaps 1 gives 2, and a later 3 gives 4.
                ' _sessionType starts as Qualifying, so this also applies before any session
                ' message.
                If _sessionType = eSessionType.Qualifying AndAlso lSessionTime > 0 Then
                    If lCar.NSFCrossings > 1 AndAlso lCompletedLaps = 1 Then
                        lCar.LapCorrectionFactor = 1
                    End If
                    lCompletedLaps += lCar.LapCorrectionFactor
                End If
                lMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(lCarID, "FL", mySessionStartTime, GetSecondsSinceStartOfDay(lSessionTime + mySessionStartTime)))
                If Not myIgnoreLapCorrectionMessages AndAlso Not myListOfCarsInPit.Contains(lCarID) Then
                    If myIsOneSectorTrack Then
                        Dim lSFCrossing As New AdvSectorTimeLineCrossing(lCarID, "1", lSessionTime, lLastLapTime, True, lSessionTime, False)
                        lMessageList.AddRange(New BaseTimingMessage() {lSFCrossing, New LaptimeResultsUpdateMessage(lCarID, lCompletedLaps, lLastLapTime, lFastestLapTime, lFastestLapNumber, lSessionTime)})
                    Else
                        lMessageList.AddRange(New BaseTimingMessage() {New LaptimeResultsUpdateMessage(lCarID, lCompletedLaps, lLastLapTime, lFastestLapTime, lFastestLapNumber, lSessionTime)})
                    End If
                End If
                Return lMessageList.ToArray
            End If
        End If
    End Function

    ''' <summary>
    ''' Per-car state shared by the handlers, stored in myListOfCars under the resolved car ID.
    ''' </summary>
    Protected Class Car
        Public Property CarID As String
        Public Property EntryID As Integer
        ''' <summary>
        ''' Elapsed time in seconds of the last accepted S/F basic crossing, used for the lap
        ''' threshold.
        ''' </summary>
        Public Property LastElapsedTime As Double = 0
        Public Property LastLapTimeString As String = ""
        Public Property LastPitOutTimeString As String = ""
        Public Property CurrentBestLapTimeUpdate As Double
        Public Property ListOfDrivers As List(Of String)
        ''' <summary>
        ''' Set on the car's first sector crossing; it gates pit in, pit out and S/F sector
        ''' crossings.
        ''' </summary>
        Public Property HasCrossedASector As Boolean = False
        Public Property ActiveDriver As String
        ''' <summary>
        ''' Stored in lowercase for comparison with the pit-lane S/F name.
        ''' </summary>
        Public Property LastCrossedLine As String = ""
        Public Property NSFCrossings As Integer = 0
        Public Property LapCorrectionFactor As Integer = 0

        Public Sub New(aCarID As String)
            CarID = aCarID
            ListOfDrivers = New List(Of String)
        End Sub
    End Class
    ''' <summary>
    ''' Keyed by number, or by number and class in that mode. Only entry messages add cars, and a
    ''' session change clears them.
    ''' </summary>
    Protected myListOfCars As New Dictionary(Of String, Car)
    ''' <summary>
    ''' Cars between pit-in and pit-out, or a later non-S/F sector crossing. It sets the in-pit flag
    ''' of S/F basic crossings and affects lap rejection and lap results.
    ''' </summary>
    Protected myListOfCarsInPit As New List(Of String)
    ''' <summary>
    ''' Cars that passed pit-in and still need a synthesized S/F crossing at the pit S/F line or at
    ''' pit out.
    ''' </summary>
    Protected myListOfCarsThatNeedPitSFCrossing As New List(Of String)
    Private myPreviousEventSessionName As String = ""
    ''' <summary>
    ''' Elapsed time of each car's last accepted pit out, used to drop older or repeated pit-out
    ''' reads.
    ''' </summary>
    Private myLastPitOutTime As New Dictionary(Of String, Double)
    Private myHasNonZeroSectorCrossing As New HashSet(Of String)
    Protected myUseNumberAndClass As Boolean = False

    ''' <summary>
    ''' Maps "id" values from $E and "mlpEntryId" values from $USAC:ENTRY to car IDs, so later
    ''' messages can name a car by either.
    ''' </summary>
    Protected myCarsUniqueIdLookUp As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps racelinkNumber to car ID for GPS positions; ResetSessionVariables does not clear it.
    ''' </summary>
    Protected myCarsGPSLookUp As New Dictionary(Of String, String)
    Private myGreenTime As Double
    Private myYellowTime As Double
    Private myRedTime As Double
    Protected Property PROTOCOL_ID As Guid = Guid.Parse("{2233E265-A8E7-4A7B-8F8B-47627E8B8E56}")
    Private myRecordGPS As Boolean = True
    ''' <summary>
    ''' Starts as Qualifying and is replaced by each session message.
    ''' </summary>
    Private _sessionType As eSessionType = eSessionType.Qualifying

    ''' <summary>
    ''' Handles $R. The event name joined with the run name is the session key, and a new key resets
    ''' the session state. startTime, a Unix timestamp, sets both start fields; without it the start
    ''' DateTime becomes now and the seconds-of-day value is kept. Run type P, Q or S maps to
    ''' Qualifying, R to Race, and anything else to Practice.
    ''' </summary>
    Private Function HandleSessionMessage(aMessage As String,
                                         jObj As JObject) As BaseTimingMessage()
        Dim lEventName As String = ""
        Dim lSessionName As String = ""
        Dim lRunType As String = ""
        Dim lSesionType As eSessionType = eSessionType.Practice
        If jObj("eventName") IsNot Nothing Then
            lEventName = CStr(jObj("eventName"))
        End If
        If jObj("runName") IsNot Nothing Then
            lSessionName = CStr(jObj("runName"))
        End If
        If jObj("runType") IsNot Nothing Then
            lRunType = CStr(jObj("runType"))
        End If
        If String.Format("{0}{1}", lEventName, lSessionName) <> myPreviousEventSessionName Then
            myPreviousEventSessionName = String.Format("{0}{1}", lEventName, lSessionName)
            ResetSessionVariables()
        End If


        mySessionStartDateTime = DateTime.Now
        If jObj("startTime") IsNot Nothing Then
            Dim lSessionStartTime = Convert.ToInt32(jObj("startTime"))
            mySessionStartDateTime = lSessionStartTime.GetDateTimeFromUnixTimestamp
            mySessionStartTime = mySessionStartDateTime.TimeOfDay.TotalSeconds
        End If
        Select Case lRunType
            Case "P", "Q", "S"
                lSesionType = eSessionType.Qualifying
            Case "R"
                lSesionType = eSessionType.Race
        End Select
        _sessionType = lSesionType
        Dim lRawTextMessage = New RawTextMessage(aMessage)
        Dim lEventMessage = New EventMessage(lEventName, lRawTextMessage.MessageTime)
        Dim lSessionMessage = New SessionInfoMessage(lEventName & " - " & lSessionName, lSessionName, lSesionType, Me, lRawTextMessage.MessageTime)
        lSessionMessage.UTCOffset = myTimezoneOffset
        Return {lRawTextMessage, lEventMessage, lSessionMessage}
    End Function

    ''' <summary>
    ''' Clears the per-session car, lookup and pit state and resets the feed manager. The
    ''' announcement list, GPS lookup, known timelines, speed trap calculator and one-sector flag
    ''' are kept.
    ''' </summary>
    Private Sub ResetSessionVariables()
        myHasReceivedUMessage = False
        myLastPitOutTime.Clear()
        myHasNonZeroSectorCrossing.Clear()
        myListOfCars.Clear()
        myListOfCarsInPit.Clear()
        myListOfCarsThatNeedPitSFCrossing.Clear()
        myCarsUniqueIdLookUp.Clear()
        myFeedManager.Reset()
    End Sub
    ''' <summary>
    ''' Keys made of timestamp plus text for race control messages already emitted.
    ''' </summary>
    Private announcementList As New List(Of String)
    ''' <summary>
    ''' Registers a competitor from $E, reading the class from "Class" with a capital C and team and
    ''' vehicle from "Additional 5" and "Additional 4". "id" is mapped to the car ID. A new car
    ''' yields class information, competitor and, if a name is given, a driver message.
    ''' </summary>
    Protected Overridable Function HandleEntryMessage(aMessage As String,
                                         jObj As JObject) As BaseTimingMessage()
        Dim lCarID As String = ""
        Dim lDriverName As String = Nothing
        Dim lClass As String = ""
        Dim lTeamName As String = ""
        Dim lVehicle As String = ""
        Dim lUniqueID As String = ""

        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("Class") IsNot Nothing Then
            lClass = CStr(jObj("Class"))
        End If


        If jObj("driverName") IsNot Nothing Then
            lDriverName = CStr(jObj("driverName"))
        End If
        If jObj("Additional 5") IsNot Nothing Then
            lTeamName = CStr(jObj("Additional 5"))
        End If
        If jObj("Additional 4") IsNot Nothing Then
            lVehicle = CStr(jObj("Additional 4"))
        End If
        If jObj("id") IsNot Nothing Then
            lUniqueID = CStr(jObj("id"))
        End If
        If myUseNumberAndClass Then
            ' In number-and-class mode, number "12" and class "PRO" give "12-PRO"; with no class
            ' it becomes "12-".
            lCarID += "-" & lClass
        End If
        If Not String.IsNullOrEmpty(lUniqueID) Then
            myCarsUniqueIdLookUp(lUniqueID) = lCarID
        End If

        Dim lLinkID As String = CStr(jObj("racelinkNumber"))
        ' The first car mapped to a racelinkNumber keeps it here, whereas $USAC:ENTRY overwrites
        ' the mapping.
        If Not String.IsNullOrEmpty(lLinkID) AndAlso Not myCarsGPSLookUp.ContainsKey(lLinkID) Then
            myCarsGPSLookUp(lLinkID) = lCarID
        End If
        Dim lMessageList As New List(Of BaseTimingMessage)
        lMessageList.Add(New RawTextMessage(aMessage))
        ' For a known car, a driver name is applied only if the car has none yet, so a repeated
        ' entry does not override a driver set by $USAC:DRIVERID.
        If myListOfCars.ContainsKey(lCarID) Then
            If Not String.IsNullOrEmpty(lDriverName) Then
                If String.IsNullOrEmpty(myListOfCars(lCarID).ActiveDriver) Then
                    myListOfCars(lCarID).ActiveDriver = lDriverName
                    lMessageList.Add(New DriverMessage("", lDriverName, lCarID, True))
                End If
            End If
            Return lMessageList.ToArray
        Else
            ' The class information is added before the competitor, and the Car record is created
            ' afterwards.
            Dim lCompetitorMessage = New CompetitorMessage(lCarID, lCarID, 1, 10, lClass, lTeamName, lVehicle)
            Dim lClassInformationMessage = New ClassInformationMessage(lClass, lClass)
            lMessageList.Add(lClassInformationMessage)
            lMessageList.Add(lCompetitorMessage)

            If Not myListOfCars.ContainsKey(lCarID) Then
                myListOfCars.Add(lCarID, New Car(lCarID))
            End If

            If Not String.IsNullOrEmpty(lDriverName) AndAlso myListOfCars(lCarID).ActiveDriver <> lDriverName Then
                myListOfCars(lCarID).ActiveDriver = lDriverName
                lMessageList.Add(New DriverMessage("", lDriverName, lCarID, True))
            End If
            Return lMessageList.ToArray
        End If

    End Function
    ''' <summary>
    ''' Registers a competitor from $USAC:ENTRY. Without mlpEntryId only raw text is returned,
    ''' though the GPS mapping is still stored. A known car gets a DriverMessage when its active
    ''' driver changes. A new car instead gets one DriverMessage per "drivers" entry that has
    ''' firstName, lastName and category, and its active driver is left unset.
    ''' </summary>
    Protected Overridable Function HandleUSACEntryMessage(aMessage As String,
                                         jObj As JObject) As BaseTimingMessage()
        Dim lCarID As String = ""
        Dim lDriverName As String = Nothing
        Dim lClass As String = ""
        Dim lTeamName As String = ""
        Dim lVehicle As String = ""
        Dim lMlpId As String = ""
        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("class") IsNot Nothing Then
            lClass = CStr(jObj("class"))
        End If
        If jObj("activeDriverName") IsNot Nothing Then
            lDriverName = CStr(jObj("activeDriverName"))
        End If
        If jObj("teamName") IsNot Nothing Then
            lTeamName = CStr(jObj("teamName"))
        End If
        If jObj("vehicle") IsNot Nothing Then
            lVehicle = CStr(jObj("vehicle"))
        End If
        If jObj("mlpEntryId") IsNot Nothing Then
            lMlpId = CStr(jObj("mlpEntryId"))
        End If
        If myUseNumberAndClass Then
            lCarID += "-" & lClass
        End If

        ' Built up front but returned only in the known-car driver-change case.
        Dim lDriverMessage = New DriverMessage("", lDriverName, lCarID, True)

        Dim lLinkID As String = CStr(jObj("racelinkNumber"))
        If Not String.IsNullOrEmpty(lLinkID) Then
            myCarsGPSLookUp(lLinkID) = lCarID
        End If
        If String.IsNullOrEmpty(lMlpId) Then
            Return {New RawTextMessage(aMessage)}
        Else
            myCarsUniqueIdLookUp(lMlpId) = lCarID
            If myListOfCars.ContainsKey(lCarID) Then
                If Not String.IsNullOrEmpty(lDriverName) AndAlso lDriverName <> myListOfCars(lCarID).ActiveDriver Then
                    myListOfCars(lCarID).ActiveDriver = lDriverName
                    Return {New RawTextMessage(aMessage), lDriverMessage}
                Else
                    Return {New RawTextMessage(aMessage)}
                End If
            Else
                Dim lCompetitorMessage = New CompetitorMessage(lCarID, lCarID, 1, 10, lClass, lTeamName, lVehicle)
                Dim lClassInformationMessage = New ClassInformationMessage(lClass, lClass)
                Dim lCar = New Car(lCarID)
                myListOfCars.Add(lCarID, lCar)
                Dim lDriverList As New List(Of DriverMessage)
                If jObj("drivers") IsNot Nothing AndAlso TypeOf jObj("drivers") Is Newtonsoft.Json.Linq.JArray Then
                    Dim lArray = DirectCast(jObj("drivers"), JArray)
                    For Each lToken In lArray.Children
                        Dim lDriverToken = DirectCast(lToken, JObject)
                        If BeldeVel.Core.NETStandard.Helpers.JsonHelpers.MessageHasRequiredFields(lDriverToken, {"firstName", "lastName", "category"}) Then
                            Dim lFirstName = lDriverToken("firstName").ToString
                            Dim lLastName = lDriverToken("lastName").ToString
                            Dim lDVO As String = If(lDriverToken("category") IsNot Nothing, lDriverToken("category").ToString, String.Empty)
                            lDriverList.Add(New DriverMessage("", lFirstName & " " & lLastName, lCarID, lDVO, False))
                        End If
                    Next
                End If

                Dim lMessageList As New List(Of BaseTimingMessage) From {New RawTextMessage(aMessage), lClassInformationMessage, lCompetitorMessage}
                lMessageList.AddRange(lDriverList)
                Return lMessageList.ToArray
            End If
        End If
    End Function

    ''' <summary>
    ''' An offset such as "-05:00" becomes -5 from the part before the first colon. The method
    ''' returns Nothing, so ReadMessage returns Nothing and the message is not echoed.
    ''' </summary>
    Protected Overridable Function HandleUSACTimeZoneMessage(aMessage As String,
                                         jObj As JObject) As BaseTimingMessage()
        If jObj("offset") IsNot Nothing Then
            Dim lTimeZone = CStr(jObj("offset"))
            Dim lParts = lTimeZone.Split(":", StringSplitOptions.None)
            If lParts.Any Then
                myTimezoneOffset = Convert.ToInt32(lParts(0))
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports speedKph on the "Sp1" trap with session time -1. The car is resolved by mlpEntryId,
    ''' otherwise by number. A speed that is missing or does not parse gives only raw text.
    ''' </summary>
    Protected Overridable Function HandleUSACSpeedMessage(aMessage As String, jObj As JObject) As BaseTimingMessage()
        Dim lCarID As String = ""
        Dim lSessionTime As Double = -1
        Dim lUniquieCarID As String = ""
        If jObj("number") IsNot Nothing Then
            lCarID = CStr(jObj("number"))
        End If
        If jObj("mlpEntryId") IsNot Nothing Then
            lUniquieCarID = CStr(jObj("mlpEntryId"))
        End If
        Dim lMessageList As New List(Of BaseTimingMessage) From {New RawTextMessage(aMessage)}
        If myCarsUniqueIdLookUp.ContainsKey(lUniquieCarID) Then
            lCarID = myCarsUniqueIdLookUp(lUniquieCarID)
        End If
        Dim lSpeedKPH As Double
        If jObj("speedKph") IsNot Nothing AndAlso Double.TryParse(CStr(jObj("speedKph")), lSpeedKPH) Then
            lMessageList.Add(New SpeedTrapCrossingMessage(lCarID, "Sp1", lSpeedKPH, -1, -1, lSessionTime, True))
        End If
        Return lMessageList.ToArray
    End Function

    Private Function HandleHeartbeatMessage(aMessageString As String, jObj As JObject) As BaseTimingMessage()
        ' G or W maps to Green, Y to Yellow, R to Red, K to CoolDown; anything else, or no
        ' flagStatus, stays Invalid.
        Dim lTrackStatus As eTrackStatus = eTrackStatus.Invalid
        If jObj("flagStatus") IsNot Nothing Then
            Dim lFlagStatus = jObj("flagStatus")
            If lFlagStatus = "G" OrElse lFlagStatus = "W" Then
                lTrackStatus = eTrackStatus.Green
            ElseIf lFlagStatus = "Y" Then
                lTrackStatus = eTrackStatus.Yellow
            ElseIf lFlagStatus = "R" Then
                lTrackStatus = eTrackStatus.Red
            ElseIf lFlagStatus = "K" Then
                lTrackStatus = eTrackStatus.CoolDown
            End If
        End If
        Dim lSessionTimeMillis As Double = -1
        Dim lSessionTimeMillisReal As Double = -1
        Dim lLapsRemaining = -1
        Dim lTimeRemaining = -1
        If jObj("currentTime") IsNot Nothing Then
            Dim lSessionTime = Convert.ToInt32(jObj("currentTime"))
            ' currentTime is a Unix timestamp reduced to seconds into its day.
            lSessionTimeMillis = lSessionTime.GetDateTimeFromUnixTimestamp().TimeOfDay.TotalSeconds
        End If
        If jObj("elapsedTimeRacing") IsNot Nothing Then
            Dim lSessionTimeRealInt = Convert.ToInt32(jObj("elapsedTimeRacing"))
            lSessionTimeMillisReal = lSessionTimeRealInt / TIME_PRECISION
        End If
        If jObj("lapsRemaining") IsNot Nothing Then
            Integer.TryParse(CStr(jObj("lapsRemaining")), lLapsRemaining)
        End If
        If jObj("timeRemaining") IsNot Nothing Then
            Dim lTimeRemainingS = Convert.ToInt32(jObj("timeRemaining"))
            ' A timeRemaining of 0 leaves -1. Otherwise milliseconds become whole seconds with
            ' CInt's round-half-to-even, so 90500 gives 90 and 91500 gives 92.
            If lTimeRemainingS <> 0 Then
                lTimeRemaining = CInt(lTimeRemainingS / TIME_PRECISION)
            End If
        End If
        Return {New RawTextMessage(aMessageString), New HeartbeatMessage(lTrackStatus, lLapsRemaining, lTimeRemaining, lSessionTimeMillisReal, lSessionTimeMillis, myGreenTime, myYellowTime, myRedTime)}
    End Function

    ''' <summary>
    ''' Parses an announcement already split into fields, with field 4 a hexadecimal time and field
    ''' 6 the text, deduplicated through announcementList. Flag announcements take their time from
    ''' the text via ParseFlagTime. Other times are read directly from hex, e.g. "1F4" is 500, which
    ''' becomes 0.5 s before mySessionStartTime is subtracted.
    ''' </summary>
    Private Function HandleAnnouncementMessage(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()
        Dim TimeStr = aMessageElems(4)
        Dim lMessage = aMessageElems(6)
        Dim lAnnouncementKey = TimeStr & "-" & lMessage
        If announcementList.Contains(lAnnouncementKey) OrElse lMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(lAnnouncementKey)
            Dim lSessionTimeMillisI As Integer = 0
            If lMessage.StartsWith("Green Flag at:") OrElse lMessage.StartsWith("Yellow Flag at:") OrElse lMessage.StartsWith("Red Flag at:") Then
                lSessionTimeMillisI = ParseFlagTime(lMessage, TimeStr)
            Else
                lSessionTimeMillisI = Convert.ToInt32(TimeStr, 16)
            End If
            Dim lSessionTime = lSessionTimeMillisI / TIME_PRECISION - mySessionStartTime
            Return {New RawTextMessage(aMessageString), New GeneralRaceControlMessage(lMessage, lSessionTime, False)}
        End If
    End Function

    ''' <summary>
    ''' Variant with the hex time in field 7 and the text in field 8. The time is read as a Unix
    ''' timestamp and reduced to time of day. The session start, shifted back by the zone offset in
    ''' hours, is subtracted, and the result is clamped to 0.
    ''' </summary>
    Private Function HandleAnnouncementMessage2(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()
        Dim TimeStr = aMessageElems(7)
        Dim lMessage = aMessageElems(8)
        Dim lAnnouncementKey = TimeStr & "-" & lMessage
        If announcementList.Contains(lAnnouncementKey) OrElse lMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(lAnnouncementKey)
            Dim lSessionTimeMillisI = Convert.ToInt32(TimeStr, 16)
            Dim lTime As DateTime = lSessionTimeMillisI.GetDateTimeFromUnixTimestamp()
            Dim lSessionTime As Double = lTime.TimeOfDay.TotalSeconds - (mySessionStartTime - 3600 * myTimezoneOffset)
            If lSessionTime < 0 Then lSessionTime = 0
            Return {New RawTextMessage(aMessageString), New GeneralRaceControlMessage(lMessage, lSessionTime, False)}
        End If
    End Function

    ''' <summary>
    ''' Returns the time in TIME_PRECISION units. The first h:mm:ss.fff match in the text is
    ''' converted by ConvertTimeStringToDouble and scaled by 1000. Without a match, the hexadecimal
    ''' elapsed time is used as it stands.
    ''' </summary>
    Private Function ParseFlagTime(message As String, elapsedTimeHexString As String) As Integer
        Dim lFlagTime As Integer = Convert.ToInt32(elapsedTimeHexString, 16)
        Dim lMatches As Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(message, "\d{1,2}:\d{2}:\d{2}\.\d{3}")
        If lMatches.Count > 0 Then
            lFlagTime = CInt(BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(lMatches(0).Value) * TIME_PRECISION)
        End If
        Return lFlagTime
    End Function


    Public Sub HandleSocketConnectionMade() Implements IWebSocketMessageParser.HandleSocketConnectionMade

    End Sub

    Public Sub HandleSocketConnectionEnded() Implements IWebSocketMessageParser.HandleSocketConnectionEnded

    End Sub

    ''' <summary>
    ''' Unlike ProcessDatabaseStream, this never returns Nothing; a Nothing result becomes an empty
    ''' array.
    ''' </summary>
    Public Function ProcessWebSocketData(aWebSocketData As String) As BaseTimingMessage() Implements IWebSocketMessageParser.ProcessWebSocketData
        Dim lMessageHolder As New List(Of BaseTimingMessage)
        Dim lMessages = ReadMessage(aWebSocketData)
        If lMessages IsNot Nothing Then
            lMessageHolder.AddRange(lMessages)
        End If
        Return lMessageHolder.ToArray
    End Function

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements IWebSocketMessageParser.SendDataToServer

    ''' <summary>
    ''' No start-up messages are provided; the method returns Nothing.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' One entry of a track message's "sections" array. The length is -1 when the section has none.
    ''' </summary>
    Public Class RawSectionDefinition
        Public Property SectionName As String
        Public Property SectionStartTimelineName As String
        Public Property SectionEndTimelineName As String
        Public Property SectionLength As Double
        Public Sub New(sectionName As String, sectionStartTimelineName As String, sectionEndTimelineName As String, sectionLength As Double)
            Me.SectionName = sectionName
            Me.SectionStartTimelineName = sectionStartTimelineName
            Me.SectionEndTimelineName = sectionEndTimelineName
            Me.SectionLength = sectionLength
        End Sub
    End Class
End Class
