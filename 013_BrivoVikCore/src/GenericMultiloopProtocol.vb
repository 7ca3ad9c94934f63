Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums

Public MustInherit Class GenericMultiloopProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser

    ''' <summary>
    ''' Lines that count as timing crossings in HandleLineMessage. Track messages add to this
    ''' list.
    ''' </summary>
    Protected myKnownTimelines As New List(Of String) 'List of known timelines

    Class RawSectionDefinition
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
    Dim mySpeedTrapCalculator As New SpeedTrapCalculator 'Does the math calculations on the speed traps

    ''' <summary>
    ''' Replaced by the start line of the lowest S sector when a track message defines sectors.
    ''' </summary>
    Protected myStartFinishLineName As String = "SF" 'The name of the start finish line. Should match the track file!
    Protected myPitInLineName As String = "PIN"
    Protected myPitOutLineName As String = "POUT"

    ''' <summary>
    ''' A $C message counts only when field 1 equals this value.
    ''' </summary>
    Protected myUpdateCrossingMessageStatus As String = "N"
    Protected myTimezoneOffset As Integer = 0 'Timezone offset in hours

    Private myStartFinishTimelineNameForAutoDetection As String 'When determining the track defn for auto 1 sector track race, this will represent the first sector start line name
    Protected myIgnoreLapCorrectionMessages As Boolean = False
    Protected myIgnorePracticeLapOffset As Boolean = False

    Private mySessionStartTime As Double = 0
    Private myIsOneSectorTrack As Boolean = False

    Private myBuffer As New BeldeVel.Core.NETStandard.Communication.StringReceiveBuffer(Encoding.ASCII.GetString(New Byte() {13, 10}))

    Public Shared MsgStringEncoding As Encoding
    ''' <summary>
    ''' Code page 1252 is not available on .NET until the code-pages provider is registered.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        MsgStringEncoding = Encoding.GetEncoding(1252)
    End Sub

    ''' <summary>
    ''' Replay files are read as UTF-8 unless a subclass overrides this. Socket text is split
    ''' using code page 1252.
    ''' </summary>
    Protected Overridable Function GetEncodingForReplay() As Encoding
        Return Encoding.GetEncoding(65001)
    End Function

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 5000
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

    End Sub

    Protected MustOverride Property PROTOCOL_ID As Guid

    ''' <summary>
    ''' Field initialisers run before this body, so option values override the defaults. With no
    ''' options the feed manager is left uninitialised.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)
        'aConnectionOptions can be nothing for file replays

        If aConnectionOptions Is Nothing Then
            Exit Sub
        End If

        'Timezone delta is included because some displays do not know how to handle timezone
        'information when receiving data. It is left to the user to set it in their options file
        For Each itm In aConnectionOptions.AdditionalConnectionInformation
            ' Keys are matched in any case, and "true" values in any case. Numbers that do not
            ' parse leave the default.
            If itm.Key.ToLower = "time zone delta" AndAlso (Not String.IsNullOrEmpty(itm.Value)) Then
                Dim newValue As Integer = 0
                If Integer.TryParse(itm.Value, newValue) Then myTimezoneOffset = newValue 'Use global timezone offset as it will be used in many different places
            ElseIf itm.Key.ToLower = "in pits sf name" Then
                mySFInPitsName = itm.Value
            ElseIf itm.Key.ToLower = "pitin name" Then
                myPitInLineName = itm.Value
            ElseIf itm.Key.ToLower = "pitout name" Then
                myPitOutLineName = itm.Value
            ElseIf itm.Key.ToLower = "add class to name" Then
                myUseNumberAndClass = itm.Value.ToLower = "true"
            ElseIf itm.Key.ToLower = "ignore lap correction messages" Then
                myIgnoreLapCorrectionMessages = itm.Value.ToLower = "true"
            ElseIf itm.Key.ToLower = "ignore practice lap offset" Then
                myIgnorePracticeLapOffset = (itm.Value.ToLower = "true")
            ElseIf itm.Key.ToLower = "minimum valid laptime" Then
                Dim newValue As Double
                If Double.TryParse(itm.Value, newValue) Then
                    myLapTimeThreshold = newValue
                End If
            End If


        Next

        myFeedManager.Initialize(aConnectionOptions, 1)
    End Sub

    Protected myFeedManager As New BaseDoubleFeedManager()

    ''' <summary>
    ''' Hex times are in ticks of 1/TIME_PRECISION second; for example, "00002710" is 10000,
    ''' which is 1.0 s.
    ''' </summary>
    Protected Overridable Property TIME_PRECISION As Integer = 10000

    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim counter As Integer = 0

        ' Returns the index of the first crossing or speed-trap message; advanced crossings at
        ' session time 0 do not count. If there is none, it returns the list count.
        While counter < aRawMessageList.Count AndAlso Not (TypeOf (aRawMessageList(counter)) Is BasicTimeCrossingMessage OrElse (TypeOf (aRawMessageList(counter)) Is AdvSectorTimeLineCrossing AndAlso CType(aRawMessageList(counter), AdvSectorTimeLineCrossing).SessionTime > 0) OrElse TypeOf (aRawMessageList(counter)) Is SpeedTrapCrossingMessage)
            counter += 1
        End While

        Return counter
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile

        Dim en = GetEncodingForReplay()
        Dim lines() = File.ReadAllLines(aFilePath, en)

        Dim rawMsgList As New List(Of BaseTimingMessage)
        For Each itm In lines
            Dim msgs = ReadMessage(itm)
            ' HandleDriverMessage returns Nothing unless it is overridden.
            If msgs IsNot Nothing Then rawMsgList.AddRange(msgs)
        Next

        Return rawMsgList.ToArray
    End Function


    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return ReadMessage(streamData)
    End Function

    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        ' Socket chunks go through the buffer so that ReadMessage sees one line at a time.
        ' Database records are parsed directly.
        Dim msgs = myBuffer.ReceiveData(streamData)
        Dim rawMsgList As New List(Of BaseTimingMessage)
        For Each itm In msgs
            Dim returnedMsgList = ReadMessage(itm)
            If returnedMsgList IsNot Nothing Then rawMsgList.AddRange(returnedMsgList)
        Next

        Return rawMsgList.ToArray
    End Function

    Private Function ReadMessage(aMessage As String) As BaseTimingMessage()
        Try
            ' Fields are split on the character that code page 1252 gives for byte 166.
            Dim splitMessage = aMessage.Split(MsgStringEncoding.GetChars({166})(0))

            ' Unknown prefixes, and any exception from a short field list or a non-hex value,
            ' yield only the raw text. State changed before the exception is kept.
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
                Case "$L"
                    Return HandleLineMessage(aMessage, splitMessage)
                Case "$A"
                    Return HandleAnnouncementMessage2(aMessage, splitMessage)
                Case "$M"
                    Return HandleAnnouncementMessage(aMessage, splitMessage)
                Case "$F"
                    Return HandleFlagInformationMessage(aMessage, splitMessage)
                Case "$USAC:DRIVERID"
                    Return HandleDriverMessage(aMessage, splitMessage)
            End Select

        Catch ex As Exception

        End Try
        Return {New RawTextMessage(aMessage)}

    End Function

    Private Function HandleLineMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        'Example message that keeps getting sent out for each of the cars
        '$L‡1‡86dd797d58‡45‡0000202D‡57‡00‡89‡02.111 ‡8D‡P‡8F‡N
        'So here is what we're looking for.
        'If the car has its first transponder hit, then place it into the track and assign a lap count of 0: SectorAbsolutePosition(trackLength, sectorBefore, sectorAfter, 2)
        '------------------------------------------------------------------------------------------------
        'If the transponders propagate through ALL the sectors... SectorAbsolutePosition(trackLength, sectorBefore, sectorAfter, 1), is the starting point of the car


        Dim carID = splitMessage(4)
        Dim transponder = splitMessage(6)
        Dim elapsessecondstring = splitMessage(8) 'Time in hex
        Dim eolOrSor = splitMessage(10)
        Dim match1 = splitMessage(5)


        If myCarsUniqueIdLookUp.ContainsKey(match1) Then
            carID = myCarsUniqueIdLookUp(match1)
        End If

        Dim elapsedSeconds = Convert.ToInt32(elapsessecondstring, 16) / CDbl(TIME_PRECISION)


        ' Indexing the dictionary with an unknown car ID throws, and the catch in ReadMessage
        ' then returns only the raw text.
        Dim currentCar = myListOfCars(carID)

        Dim returnList As New List(Of BaseTimingMessage)
        returnList.Add(New RawTextMessage(aMessage))

        If currentCar Is Nothing Then Return returnList.ToArray

        'Add the raw timeline crossing
        returnList.Add(New LoopCrossingMessage(carID, transponder, -1, elapsedSeconds, False))

        Dim lastPitOutTime As Double = -1
        If myLastPitOutTime.ContainsKey(carID) Then
            lastPitOutTime = myLastPitOutTime(carID)
        End If

        ' A pit-in crossing at time 0 is ignored. The car then needs a pit start/finish
        ' crossing, which is either its own pit line or one made at pit out.
        If transponder = myPitInLineName AndAlso elapsedSeconds > 0 Then
            If Not myListOfCarsInPit.Contains(carID) Then myListOfCarsInPit.Add(carID)
            Dim pitIn As New PitInMessage(carID, elapsedSeconds, -1)
            returnList.Add(pitIn)
            If Not myListOfCarsThatNeedPitSFCrossing.Contains(carID) Then
                myListOfCarsThatNeedPitSFCrossing.Add(carID)
            End If
        ElseIf transponder.ToLower = mySFInPitsName.ToLower AndAlso myPitOutLineName <> mySFInPitsName Then
            Dim sfCrossing As New AdvSectorTimeLineCrossing(carID, myStartFinishLineName, -1, -1, True, elapsedSeconds, False, eolOrSor = "T")
            returnList.Add(sfCrossing)
            returnList.Add(New BasicTimeCrossingMessage(carID, Double.MaxValue, elapsedSeconds, True, False))
            If myListOfCarsThatNeedPitSFCrossing.Contains(carID) Then
                myListOfCarsThatNeedPitSFCrossing.Remove(carID)
            End If
        ElseIf transponder = myPitOutLineName AndAlso lastPitOutTime < elapsedSeconds Then
            If currentCar.HasCrossedASector Then
                myLastPitOutTime(carID) = elapsedSeconds
                Dim pitOut As New PitOutMessage(carID, elapsedSeconds, -1, -1)
                ' The made-up start/finish crossing is added before the pit-out message.
                If myListOfCarsThatNeedPitSFCrossing.Contains(carID) Then
                    Dim sfCrossing As New AdvSectorTimeLineCrossing(carID, myStartFinishLineName, -1, -1, True, elapsedSeconds, False, eolOrSor = "T")
                    returnList.Add(sfCrossing)
                    returnList.Add(New BasicTimeCrossingMessage(carID, Double.MaxValue, elapsedSeconds, True, False))
                    myListOfCarsThatNeedPitSFCrossing.Remove(carID)
                End If
                returnList.Add(pitOut)
                If myListOfCarsInPit.Contains(carID) Then
                    myListOfCarsInPit.Remove(carID)
                End If
                currentCar.LastPitOutTimeString = elapsessecondstring
            Else
                currentCar.HasCrossedASector = True
            End If
        ElseIf myKnownTimelines.Contains(transponder) Then
            Dim isEOL = IsLineEOL(transponder)
            Dim crossingTime = elapsedSeconds
            ' One-sector tracks get no crossing for the physical line. The single "1" crossing
            ' is sent only with a counted lap.
            If Not myIsOneSectorTrack Then
                Dim sectorCrossing As New AdvSectorTimeLineCrossing(carID, transponder, -1, -1, isEOL, crossingTime, False, eolOrSor = "T")
                returnList.Add(sectorCrossing)
                If Not currentCar.FirstCrossingAtZero AndAlso crossingTime = 0 Then
                    currentCar.FirstCrossingAtZero = True
                End If
            End If

            ' On a multi-sector track a finish-line crossing never sets HasCrossedASector, so
            ' the first crossing of the start line yields no lap. Only a later intermediate
            ' line arms lap counting.
            If elapsedSeconds > 0 Then
                If Not isEOL OrElse myIsOneSectorTrack Then
                    currentCar.HasCrossedASector = True
                End If
            End If

            If isEOL Then
                ' A lap counts only when more than myLapTimeThreshold seconds (default 30, set
                ' by "minimum valid laptime") have passed since the last counted lap, and only
                ' after an intermediate line has been crossed. For example, last lap at 100.0
                ' and finish crossing at 125.0 gives 25, so no lap is emitted and
                ' LastElapsedTime stays at 100.0.
                If (elapsedSeconds - currentCar.LastElapsedTime) > myLapTimeThreshold AndAlso currentCar.HasCrossedASector Then
                    If myIsOneSectorTrack Then
                        Dim oneSectorCrossing As New AdvSectorTimeLineCrossing(carID, "1", -1, -1, isEOL, crossingTime, False, eolOrSor = "T")
                        returnList.Add(oneSectorCrossing)
                    End If
                    Dim lapCrossing As New BasicTimeCrossingMessage(carID, Double.MaxValue, elapsedSeconds, myListOfCarsInPit.Contains(carID), False)
                    currentCar.LastElapsedTime = elapsedSeconds
                    returnList.Add(lapCrossing)
                End If
            ElseIf myListOfCarsInPit.Contains(carID) Then
                myListOfCarsInPit.Remove(carID)
            End If
        End If

        ' The feed manager gets time of day, that is the session start in seconds plus the
        ' elapsed time.
        returnList.AddRange(myFeedManager.ProcessExternalLoopCrossing(carID, transponder, mySessionStartTime, GetSecondsSinceStartOfDay(elapsedSeconds + mySessionStartTime)))

        ' Every crossing, including pit lines, is fed to the speed-trap calculator.
        Dim speedTrapResults = mySpeedTrapCalculator.HandleTimelineCrossing(carID, transponder, elapsedSeconds)
        For Each speedTrapResult In speedTrapResults
            returnList.Add(New SpeedTrapCrossingMessage(carID, speedTrapResult.SpeedTrapName, speedTrapResult.Speed, -1, -1, elapsedSeconds, True))
        Next

        Return returnList.ToArray
    End Function

    Private Function HandleFlagInformationMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        ' Flag times are kept and sent only with the next heartbeat. This message itself
        ' yields only raw text.
        myGreenTime = Convert.ToInt32(splitMessage(6), 16) / CDbl(TIME_PRECISION)
        myYellowTime = Convert.ToInt32(splitMessage(8), 16) / CDbl(TIME_PRECISION)
        myRedTime = Convert.ToInt32(splitMessage(10), 16) / CDbl(TIME_PRECISION)
        Dim returnMsgs As New List(Of BaseTimingMessage)
        returnMsgs.Add(New RawTextMessage(aMessage))

        Return returnMsgs.ToArray

    End Function

    Protected Overridable Function HandleDriverMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Return Nothing
    End Function

    Protected Overridable Function IsLineEOL(lineName As String) As Boolean
        Return lineName = myStartFinishLineName
    End Function
    Protected Overridable Function HandleTrackMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        'Example:
        ' $T‡1‡SFP‡00000258‡00000004‡S1‡000001B0‡00000002‡T1‡000003D4‡00000003‡S2‡00000258‡00000004â
        Dim returnMsgs As New List(Of BaseTimingMessage)

        Dim trackName As String = splitMessage(4)
        Dim trackLength As String = splitMessage(6)
        Dim numSectorsHexString As String = splitMessage(7)

        Dim trackLengthDouble As Double = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(trackLength)


        If Double.IsNaN(trackLengthDouble) Then
            'Message cannot be parsed, let's not try and create a track and just send the message and orphan the rest off 
            Return {New RawTextMessage(aMessage)}
        End If


        ' Sections start at field 8 with four fields each: name, length, start line, end line.
        ' For example, 3 sections use fields 8 to 19. The count is hex, but each length is
        ' parsed as decimal.
        Dim numSectors As Integer = Convert.ToInt32(numSectorsHexString, 16)

        Dim baseOffset As Integer = 8


        Dim rawSectorDefn As New List(Of RawSectionDefinition)
        For i = 0 To numSectors * 4 - 1 Step 4 'Start at baseOffset and step up by 4
            Dim sectionName As String = splitMessage(baseOffset + i + 0)
            Dim sectionLength As Integer = Integer.Parse(splitMessage(baseOffset + i + 1))
            Dim sectionStartTimelineName As String = splitMessage(baseOffset + i + 2)
            Dim sectionEndTimelineName As String = splitMessage(baseOffset + i + 3)
            rawSectorDefn.Add(New RawSectionDefinition(sectionName, sectionStartTimelineName, sectionEndTimelineName, sectionLength))

        Next

        ' Only S plus one or two digits counts as a sector. Speed traps and pit sections come
        ' from the same list.
        Dim rawSectors = rawSectorDefn.Where(Function(x) Regex.IsMatch(x.SectionName, "^S\d{1,2}$")).ToList 'Assume that any line with SxX only defines a sector, filter on lines with S1 or S21 etc.,
        If rawSectors.Count > 0 Then

            ' The sort is numeric, so S10 follows S2. The start line of the lowest sector
            ' becomes the start/finish line.
            rawSectors = rawSectors.OrderBy(Function(x) Integer.Parse(x.SectionName.Substring(1))).ToList 'Remove the S characters
            myStartFinishLineName = rawSectors.First.SectionStartTimelineName
        Else
            ' This path sends no pit or speed-trap data. The flag is not cleared by a later
            ' track message with sectors.
            myIsOneSectorTrack = True
            myKnownTimelines.Add(myStartFinishLineName) 'In a one sector track, there is only 1 line... start and finish line is
            Return {New RawTextMessage(aMessage), CreateDefault1SectorTrack(trackName, trackLengthDouble)}
        End If

        Dim rawSpeedTraps = GetSpeedTrapsFromSections(rawSectorDefn)

        'Now acquire information about any pitlanes.
        ProcessPitLaneFromSections(rawSectorDefn)

        'Now finally find the rest of the speed check Tsection
        Dim myListOfSectors As New List(Of SectorInfo)
        Dim trackLengthMeters As Double = 0
        For i As Integer = 0 To rawSectors.Count - 1
            myKnownTimelines.Add(rawSectors(i).SectionStartTimelineName)

            Dim sectionLength As Double = rawSectors(i).SectionLength
            'If no sector length is given, assume that all sectors have equal length
            If sectionLength = 0 Then
                sectionLength = trackLengthDouble / rawSectors.Count
            ElseIf myIsInMiles Then
                sectionLength /= 63360
            End If

            If myIsInMiles Then
                sectionLength = BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(sectionLength)
            End If

            ' The track message carries the sum of the sector lengths, not the length from the
            ' header field.
            trackLengthMeters += sectionLength

            myListOfSectors.Add(New BrivoVik.Core.Definitions.DataContainers.SectorInfo(rawSectors(i).SectionName, rawSectors(i).SectionStartTimelineName, rawSectors(i).SectionEndTimelineName, sectionLength, (i = rawSectors.Count - 1), i = 0))
        Next

        'Convert speed traps to their needed form
        Dim myListOfSpeedChecks As New List(Of SpeedTrapInfo)

        Dim speedTrapOrderCounter As Integer = 0
        For Each speedtrap In rawSpeedTraps
            myListOfSpeedChecks.Add(New SpeedTrapInfo(speedtrap.SectionName, speedTrapOrderCounter))
            ' Speed-trap lengths are taken as inches and always converted to metres, whatever
            ' myIsInMiles says. For example, 1200 inches becomes 30.48 m.
            mySpeedTrapCalculator.AddSpeedTrap(speedtrap.SectionStartTimelineName, speedtrap.SectionEndTimelineName, speedtrap.SectionName, speedtrap.SectionLength * 0.0254)
            speedTrapOrderCounter += 1
        Next

        For Each itm In myFeedManager.GetSpeedTraps
            myListOfSpeedChecks.Add(itm)
        Next


        Dim mySectorsFromFeed As New List(Of SectorInfo)

        For Each itm In myFeedManager.GetSectors
            ' When the feed manager gives several sectors with the same name, the first one
            ' wins.
            If mySectorsFromFeed.Any(Function(x) x.SectorName = itm.SectorName) = False Then
                mySectorsFromFeed.Add(itm)
            End If

        Next


        'Send the track information back 
        If myIsInMiles Then
            trackLengthDouble = BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(trackLengthDouble)
        End If

        Dim trackInfo As New AdvTrackInformationMessage(myListOfSectors, New List(Of SectorInfo), New List(Of SectorInfo), myListOfSpeedChecks, mySectorsFromFeed, New List(Of LoopInfo), trackName, trackLengthMeters, 4, "SFP", False)

        Return {New RawTextMessage(aMessage), trackInfo}


    End Function

    Protected Overridable Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        ' "TSF" must match exactly, while "vmax" matches in any case.
        Return sections.Where(Function(x) Regex.IsMatch(x.SectionName, "^T\d{1,2}$") OrElse x.SectionName = "TSF" OrElse x.SectionName.ToLower = "vmax")
    End Function

    Protected Overridable Sub ProcessPitLaneFromSections(sections As List(Of RawSectionDefinition))
        'Some protocols will just define a pitlane into a separate section. If thats the case, then we want to find it and change our pitin/pitout points
        Dim pitSection = sections.FirstOrDefault(Function(x) x.SectionName.ToLower = "pit")
        If pitSection IsNot Nothing Then
            myPitInLineName = pitSection.SectionStartTimelineName
            myPitOutLineName = pitSection.SectionEndTimelineName
        End If
    End Sub

    Protected Function CreateDefault1SectorTrack(trackName As String, trackLengthMiles As Double) As AdvTrackInformationMessage
        Dim sectors As New List(Of SectorInfo)
        ' Line name "1" matches the one-sector crossing sent by HandleLineMessage.
        Dim sector1 As New SectorInfo("S1", "1", "1", BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), True, True)
        sectors.Add(sector1)

        'Send the track information back 
        Return New AdvTrackInformationMessage(sectors, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), trackName, BrivoVik.Core.Definitions.Helpers.CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), 1, "1", False)
    End Function

    Private Function HandleLapMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim myListOfMessages As New List(Of BaseTimingMessage)
        myListOfMessages.Add(New RawTextMessage(aMessage))
        Dim carid As String = splitMessage(5)

        Dim compid As String = splitMessage(6)
        If myCarsUniqueIdLookUp.ContainsKey(compid) = True Then
            carid = myCarsUniqueIdLookUp(compid)
        End If
        If Not myListOfCars.ContainsKey(carid) Then Return myListOfMessages.ToArray

        Dim chronoLoop As String = splitMessage(7)

        Dim chronoSector As String = splitMessage(8)
        Dim lapTime As String = splitMessage(9)
        Dim elapsedTime As String = splitMessage(11)
        Dim lapTimeSeconds = Convert.ToInt32(lapTime, 16) / CDbl(TIME_PRECISION)
        Dim elapsedTimeSeconds = Convert.ToInt32(elapsedTime, 16) / CDbl(TIME_PRECISION)

        Dim lapnumber = Convert.ToInt32(chronoLoop, 16)
        Dim currentCar = myListOfCars(carid)
        Dim isInPit = (splitMessage(10) = "P")

        Dim isUpdate = splitMessage(1) = myUpdateCrossingMessageStatus
        ' The lap time reported further down comes from field 8. Field 9 is only used in the
        ' filter below.
        Dim myLapTimeInSeconds As Double = Convert.ToInt32(chronoSector, 16) / CDbl(TIME_PRECISION)


        ' Any failing test returns a fresh raw-only array. The feed manager is not called and
        ' LastLapTimeString keeps its old value. Only status myUpdateCrossingMessageStatus, a
        ' lap number above 0 and a lap-time field of at least 1 second pass.
        If isUpdate = False OrElse elapsedTimeSeconds > lapTimeSeconds OrElse lapnumber <= 0 OrElse lapTimeSeconds < 1 OrElse (isInPit AndAlso myListOfCarsInPit.Contains(carid) = False OrElse currentCar.LastPitOutTimeString = chronoSector) Then
            Return {New RawTextMessage(aMessage)}
        End If

        'Save last lap time string in our local car object as well
        currentCar.LastLapTimeString = lapTime

        ' In practice, a car whose first sector crossing was at time 0 has its lap number
        ' raised by one, unless "ignore practice lap offset" is set.
        If mySessionType = eSessionType.Practice AndAlso currentCar.FirstCrossingAtZero AndAlso myIgnorePracticeLapOffset = False Then lapnumber += 1

        Dim numLapsLeader = Convert.ToInt32(splitMessage(24), 16)
        Dim lapsLedMessage As New LapsLedMessage(carid, numLapsLeader)


        ' The feed manager gets an "FL" crossing at the field 8 time.
        Dim cars = myFeedManager.ProcessExternalLoopCrossing(carid, "FL", mySessionStartTime, GetSecondsSinceStartOfDay(myLapTimeInSeconds + mySessionStartTime))
        myListOfMessages.AddRange(cars)

        ' When "ignore lap correction messages" is set, no lap result or laps-led message is
        ' sent for any lap, not just for corrections.
        If myIgnoreLapCorrectionMessages = False AndAlso Not myListOfCarsInPit.Contains(carid) Then 'Only update the best laptime if the car is not in pit.. and if the message is not flagged as a correction message
            myListOfMessages.AddRange(New BaseTimingMessage() {New LaptimeResultsUpdateMessage(carid, lapnumber, -1, -1, -1, myLapTimeInSeconds), lapsLedMessage})
        End If

        'If the car is in the pit do not update best laptimes or speed traps as they may have replay information from the previous lap
        'ALSO do not update laptimes if we are ignoring correction messages

        Dim extraMsgList = GetExtraMessagesForLineCrossing(splitMessage, carid)
        If extraMsgList Is Nothing = False Then myListOfMessages.AddRange(extraMsgList)

        Return myListOfMessages.ToArray


    End Function

    Protected Overridable Function GetExtraMessagesForLineCrossing(splitMessage() As String, carId As String) As List(Of BaseTimingMessage)
        Return Nothing
    End Function


    Protected mySessionType As eSessionType = eSessionType.Other
    Private myHasReceivedUMessage As Boolean = False
    Private Function HandleSessionMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        'Format is $R87dd797d58‡735734997T‡C‡57949285
        'Start with the event name
        'Followed by a hypen, then the session name
        'No idea what the C means.
        'Then the last is the start time

        Dim eventName As String = splitMessage(4)
        Dim sessionName As String = splitMessage(6)
        Dim sessionFlag As String = splitMessage(7) 'Have seen R (race) and P(Practice)... but likely T (Testing) is out there
        Dim sessionStartTime As String = splitMessage(8)

        'On sessions being reimported as results, we look at the events session start time with the begining of the race results, if the same as the last one then its the same session and just results being
        'imported, if they are different then the same event starts again on a different time, that means a different race/session. This really became an issue when you had the same race run multiple consecutive times at the same track

        Dim sessionStart As String = String.Format("{0}{1}", eventName, sessionName)


        ' Event plus session name identifies a session. A new name resets the counter to 0.
        ' The same name with a different start time counts up and adds a "-n" suffix. The same
        ' name with the same start time changes nothing, so re-sent results keep the current
        ' cars.
        If (Not sessionStart = myPreviousEventSessionName) Then
            myPreviousEventSessionName = sessionStart
            myPreviousSessionStartTime = sessionStartTime
            mySessionCounter = 0
            ' A reset drops cars, unique-id lookups and pit state, so entries must arrive
            ' again after the session message. Known timelines, speed traps, flag times,
            ' announcement ids and the one-sector flag are not cleared here.
            ResetSessionVariables()
        ElseIf Not myPreviousSessionStartTime = sessionStartTime Then
            myPreviousSessionStartTime = sessionStartTime
            mySessionCounter += 1
            ResetSessionVariables()

        End If

        Dim messageTime = BeldeVel.Core.NETStandard.Extensions.DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(sessionStartTime, 16))
        ' Seconds since midnight of the session start; for example, 14:30:00 gives 52200. The
        ' announcement times and the feed-manager times are offset from this value.
        mySessionStartTime = messageTime.TimeOfDay.TotalSeconds 'Used so I can adjust timestamp of any incoming laptimes so that their offset maps to the sessions clock


        ' Flags other than P, Q, S and R leave the previous session type in place.
        If sessionFlag = "P" OrElse sessionFlag = "Q" OrElse sessionFlag = "S" Then 'This last one I am not sure. Saw it on close to the end of a transmission with no actual race information. I believe that the P stands for practice.... so Q is Qualifying, but qualifying may be sent in practice mode
            mySessionType = eSessionType.Practice
        ElseIf sessionFlag = "R" Then
            mySessionType = eSessionType.Race
        End If

        Dim sessionNameAsString As String = eventName & " - " & sessionName 'In cases where there are sub sessions, I have to append the session listing....

        If mySessionCounter > 0 Then
            sessionNameAsString = sessionNameAsString & "-" & mySessionCounter.ToString 'In the case where there are multiple sessions with the same name, to avoid confusion and overwriting sessions, append this count
            sessionName = sessionName & "-" & mySessionCounter.ToString
        End If

        Dim rawtextMsg As New RawTextMessage(aMessage)
        Dim evt As New EventMessage(eventName, rawtextMsg.MessageTime)


        Dim sessionInfoMessage As New SessionInfoMessage(sessionNameAsString, sessionName, mySessionType, Me, rawtextMsg.MessageTime)

        Return {rawtextMsg, evt, sessionInfoMessage}
    End Function

    Private myPreviousEventSessionName As String = ""
    Private myPreviousSessionStartTime As String = ""
    Private mySessionCounter As Integer = 1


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

    Protected Overridable Function HandleEntryMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim carId As String = splitMessage(4)
        Dim driverName As String = splitMessage(6)
        Dim className As String = splitMessage(9)
        Dim teamName As String = GetTeamFromEntryMessage(splitMessage)
        Dim vehicleInfo As String = splitMessage(13)
        Dim uniqueId As String = splitMessage(2)

        If myUseNumberAndClass Then
            ' With "add class to name", car 12 in class GT becomes "12-GT". Lap and line
            ' messages then find it through the unique-id lookup.
            carId = carId & "-" & className
        End If

        ' A repeated unique id points to the newest car ID, and an existing Car object is kept
        ' as it is.
        myCarsUniqueIdLookUp(uniqueId) = carId

        Dim competitorMsg As New CompetitorMessage(carId, carId, 1, 10, className, teamName, vehicleInfo)
        Dim classMsg As New ClassInformationMessage(className, className)

        If Not myListOfCars.ContainsKey(carId) Then
            myListOfCars.Add(carId, New Car(carId))
        End If

        Dim driverMsgs = GetEntryDriverMessage(driverName, carId)
        Dim returnList As New List(Of BaseTimingMessage) From {New RawTextMessage(aMessage), classMsg, competitorMsg}
        returnList.AddRange(driverMsgs)

        Return returnList.ToArray
    End Function

    Protected myIsInMiles = True
    Protected myUseNumberAndClass As Boolean = False

    Protected myCarsUniqueIdLookUp As New Dictionary(Of String, String)


    Protected myLapTimeThreshold = 30
    Protected Overridable Function GetTeamFromEntryMessage(splitMessage As String()) As String
        'since some protocols have an extended length defined 
        Dim returnString As String
        If splitMessage.Length < 15 Then
            returnString = ""
        Else
            returnString = splitMessage(14)
        End If

        Return returnString
    End Function

    Protected Overridable Function GetEntryDriverMessage(driverName As String, carID As String) As List(Of BaseTimingMessage)
        Return New List(Of BaseTimingMessage) From {New DriverMessage("", driverName, carID, True)}
    End Function

    Private Function HandleHeartbeatMessage(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()
        Dim status As eTrackStatus = eTrackStatus.Unknown

        Dim messageTime = BeldeVel.Core.NETStandard.Extensions.DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(aMessageElems(5), 16))


        Dim messageTimeSeconds = messageTime.TimeOfDay.TotalSeconds

        Dim remainingTime = Convert.ToInt32(aMessageElems(6), 16) / CDbl(TIME_PRECISION)
        Dim remainingLaps = Convert.ToInt32(aMessageElems(7), 16)
        Dim remainingTimeInt = Convert.ToInt32(aMessageElems(8), 16)
        'Variable is actually named best in the hs files of teh original software, but can tell the user what type of session we are in

        Dim sessionType As String = aMessageElems(4)
        Select Case sessionType
            ' Letters not listed leave the status Unknown.
            Case "G", "W"
                status = eTrackStatus.Green
            Case "Y"
                status = eTrackStatus.Yellow
            Case "R"
                status = eTrackStatus.Red
            Case "K"
                status = eTrackStatus.Checkered 'Not sure if this is right, but the K stands for checkered

        End Select

        Dim timeRemainingInt As Integer = -1
        ' Any non-zero value counts as set. Storing into an Integer rounds to whole seconds;
        ' for example, 150000 becomes 15.
        If remainingTimeInt Then timeRemainingInt = remainingTimeInt / CDbl(TIME_PRECISION)

        'Bit of a logic hack for Veloci-Server.. it doesnt seem to have a timer set in the $H message anywhere
        If PROTOCOL_ID = Guid.Parse("{55259FE3-6817-4592-AC04-06FCD32182E2}") Then
            timeRemainingInt = myTimeRemainingFromX
        End If

        Return {New RawTextMessage(aMessageString), New HeartbeatMessage(status, remainingLaps, timeRemainingInt, remainingTime, messageTimeSeconds, myGreenTime, myYellowTime, myRedTime)}


    End Function


    Dim myGreenTime As Double
    Dim myYellowTime As Double
    Dim myRedTime As Double
    Dim myTimeRemainingFromX As Integer = -1

    Private myHasNonZeroSectorCrossing As New HashSet(Of String)

    Private Function HandleAnnouncementMessage(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()
        'Format is $M 0000361d 00004fa1 0000361d‡Manufacturer Points: 1. Chevrolet: 840, 2. Ford: 790, 3. Toyota:â
        Dim timestamp As String = aMessageElems(4)
        Dim commentMessage As String = aMessageElems(6)
        Dim announcementId = timestamp & "-" & commentMessage
        ' The duplicate key is field 4 plus the text in field 6. Manufacturer points texts
        ' produce no race-control message.
        If announcementList.Contains(announcementId) OrElse commentMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(announcementId)
            Dim sessionElapsed As Integer = 0 'Time in thousands of a second that marks when the beginning of this message is

            If commentMessage.StartsWith("Green Flag at:") OrElse commentMessage.StartsWith("Yellow Flag at:") OrElse commentMessage.StartsWith("Red Flag at:") Then
                sessionElapsed = ParseFlagTime(commentMessage, timestamp)
            Else
                sessionElapsed = Convert.ToInt32(timestamp, 16)
            End If

            ' sessionElapsed is in units of TIME_PRECISION, while mySessionStartTime is in
            ' seconds.
            Dim sessionElapsedSeconds As Double = sessionElapsed / CDbl(TIME_PRECISION) - mySessionStartTime

            Return {New RawTextMessage(aMessageString), New GeneralRaceControlMessage(commentMessage, sessionElapsedSeconds, False)}
        End If
    End Function

    Private Function HandleAnnouncementMessage2(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()
        'Format is $A 28f413aa‡90‡0‡1d‡e8be1c0d‡0000361d 00004fa1 0000361d‡Manufacturer Points: 1. Chevrolet: 840, 2. Ford: 790, 3. Toyota:â
        'So sometime someone took out the timestamp, simpy because they could use the time in the second to last index, however, this is 1 hour advanced because the 
        'server does not have the correct timezone set up. Consider adjusting one further.. but then trying to match timezones.. give me an option menu for the GUI.


        Dim timestamp As String = aMessageElems(7)
        Dim messageText As String = aMessageElems(8)
        Dim announcementId = timestamp & "-" & messageText

        ' Announcements are skipped when the same timestamp and text were already seen.
        ' announcementList is never cleared in this class, so a repeat in a later session is
        ' skipped too.
        If announcementList.Contains(announcementId) OrElse messageText.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(announcementId)
            Dim messageTime = BeldeVel.Core.NETStandard.Extensions.DateTimeExtensions.GetDateTimeFromUnixTimestamp(Convert.ToInt32(timestamp, 16))

            ' Each hour of time-zone offset adds 3600 seconds to the result, which is then
            ' clamped at 0. For example, session start 36000, offset 1 and a message at 37800
            ' gives 37800 - (36000 - 3600) = 5400.
            Dim messageTimeSeconds As Double = messageTime.TimeOfDay.TotalSeconds - (mySessionStartTime - 3600 * myTimezoneOffset)
            If messageTimeSeconds < 0 Then messageTimeSeconds = 0
            Return {New RawTextMessage(aMessageString), New GeneralRaceControlMessage(messageText, messageTimeSeconds, False)}
        End If


    End Function




    Private announcementList As New List(Of String)
    Private Function ParseFlagTime(message As String, elapsedTimeHexString As String) As Integer
        'Format is Green Flag at:  0:34:18.368, then Laps Complete:    0000, Time Expired:  0.000, About1 (similar to new 36 minute message)
        'Yellow Flag at:  5:31:24.976, then Laps Complete:     000, Time Expired:  5.685, About1 (similar to new 36 minute message)
        'So what I am hoping is that if that about has that same value, then I can use it for a timestamp if I cant find that string match
        'Return the elapsed time hex value if I cant find it
        Dim returnedValue As Integer = Convert.ToInt32(elapsedTimeHexString, 16)

        Dim exp = Regex.Matches(message, "\d{1,2}:\d{2}:\d{2}\.\d{3}")


        ' The first H:MM:SS.mmm in the text wins and is scaled to TIME_PRECISION units,
        ' matching the hex fallback. At 10000 units per second an Integer holds up to about
        ' 214748 seconds.
        If exp.Count > 0 Then returnedValue = BeldeVel.Core.NETStandard.Helpers.LapTimeStrings.ConvertTimeStringToDouble(exp(0).Value) * TIME_PRECISION

        Return returnedValue

    End Function

    Protected myListOfCars As New Dictionary(Of String, Car)
    Protected myListOfCarsInPit As New List(Of String)

    Private myLastPitOutTime As New Dictionary(Of String, Double)

    Protected mySFInPitsName As String = "SFPIT"

    'Can get into an infinite recursion loop if we have a crossing ever where the last time it was over the sf line and teh current time its over the sf line
    Protected myListOfCarsThatNeedPitSFCrossing As New List(Of String)


    Private Function GetSecondsSinceStartOfDay(aSeconds As Double) As Double
        'So I assume I have to use EOD or EOS to get the correct session time. But if I want to get teh time of day so I can just send it in the race, I can subtract out the day
        'difference. These sim protocols want to send the time as the second of the day, not second of the session, so this method sets it correctly
        Dim tmept = BeldeVel.Core.NETStandard.Extensions.DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(aSeconds)
        Dim tmpResetDate As Date = New Date(tmept.Year, tmept.Month, tmept.Day)

        Return (tmept - tmpResetDate).TotalSeconds


    End Function

    ''' <summary>
    ''' Per-car state. It is dropped with each session reset and rebuilt from entry messages.
    ''' </summary>
    Protected Class Car
        Public Property CarID As String
        Public Property EntryID As Integer
        Public Property LastElapsedTime As Double = 0
        Public Property LastLapTimeString As String = ""
        Public Property LastPitOutTimeString As String = ""
        Public Property CurrentBestLapTimeUpdate As Double
        Public Property ListOfDrivers As List(Of String)
        Public Property HasCrossedASector As Boolean = False
        Public Property FirstCrossingAtZero As Boolean = False
        Public Property HasDriverBeenSet As Boolean = False

        Public Sub New(aCarID As String)
            CarID = aCarID
            ListOfDrivers = New List(Of String)
        End Sub
    End Class

End Class
