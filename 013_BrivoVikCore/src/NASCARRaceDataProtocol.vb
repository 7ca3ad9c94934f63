' Turns a line-based text timing feed into BaseTimingMessage objects through three entry points:
' live socket data, database replay strings and whole text files. Socket data first goes through a
' buffer that rebuilds complete lines. Each line is split on "$" into records, and each record is
' split on commas and sent to a handler chosen by its first field. The dispatched handlers return
' the raw record as a RawTextMessage along with typed session, competitor, heartbeat, lap time,
' pit and sector crossing messages. Entry records register cars in a per-session dictionary that
' line-crossing records need, and a session record with a new event code clears that per-session
' state.
Imports System.Text.RegularExpressions
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' The GUID here is the same value that PROTOCOL_ID parses by default, so an override of
''' PROTOCOL_ID in a derived class can differ from the registered identifier.
''' </summary>
<TSMessageParserAttribute("{A5ECFDD1-FDAB-45B6-B8A1-136F46A82207}", "NASCAR Race Data Protocol", "1.0.0")>
Public Class NASCARRaceDataProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser


#Region "Misc. Variable Declarations"

    ''' <summary>
    ''' Assigned once by the shared constructor and shared by every instance.
    ''' </summary>
    Public Shared MsgStringEncoding As Text.Encoding
    ''' <summary>
    ''' Gets the start/finish line name added each time a track record completes the track
    ''' definition.
    ''' </summary>
    Private myKnownTimelines As New HashSet(Of String)()
    Private mySpeedTrapCalculator As New SpeedTrapCalculator()
    ''' <summary>
    ''' The pit-in and pit-out names on the next lines can be replaced by ProcessPitLaneFromSections
    ''' when a section named "pit" is supplied.
    ''' </summary>
    Protected myStartFinishLineName As String = "SF"
    Protected myPitInLineName As String = "PIN"
    Protected myPitOutLineName As String = "POUT"
    Protected myUpdateCrossingMessageStatus As String = "N"
    ''' <summary>
    ''' Whole hours read from the "time zone delta" option. HandleAnnouncementMessage2 converts it
    ''' to seconds as 3600 times this value.
    ''' </summary>
    Protected myTimezoneOffset As Integer = 0
    Private myStartFinishTimelineNameForAutoDetection As String
    ''' <summary>
    ''' Local time of day in seconds, minus the session time from the latest heartbeat with a
    ''' non-zero session time, so it estimates when the session began.
    ''' </summary>
    Private mySessionStartTime As Double = 0.0
    ''' <summary>
    ''' Keeps a partial trailing line between socket reads until its newline arrives.
    ''' </summary>
    Private myBuffer As New StringReceiveBuffer(vbNewLine)
    Private myHasReceivedUMessage As Boolean = False
    Private myPreviousEventSessionName As String = ""
    ''' <summary>
    ''' Last accepted pit-out elapsed time per car. A pit-out that is not later than this value is
    ''' ignored.
    ''' </summary>
    Private myLastPitOutTime As New Dictionary(Of String, Double)
    Private myHasNonZeroSectorCrossing As New HashSet(Of String)
    ''' <summary>
    ''' Initialized from the connection options in the constructor, and only when options are
    ''' supplied.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager()
    ''' <summary>
    ''' Number of raw time units per second used by the announcement handlers. It scales parsed flag
    ''' times and divides raw times into seconds.
    ''' </summary>
    Protected Overridable Property TIME_PRECISION As Integer = 10000
    Protected myIsInMiles = True
    ''' <summary>
    ''' Replaced by the "minimum valid laptime" option when that value parses as a Double.
    ''' </summary>
    Protected myLapTimeThreshold = 30
    Protected Overridable Property PROTOCOL_ID As Guid = Guid.Parse("{A5ECFDD1-FDAB-45B6-B8A1-136F46A82207}")
    ''' <summary>
    ''' Compared case-insensitively with the timeline name in HandleLineMessage.
    ''' </summary>
    Protected mySFInPitsName As String = "SFPIT"

#End Region

#Region "Properties & Events"

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 5000
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

#End Region

#Region "Constructor"

    ''' <summary>
    ''' On .NET Core and .NET Standard only a few encodings are available by default, so the code
    ''' pages provider must be registered first or GetEncoding(1252) throws.
    ''' </summary>
    Shared Sub New()
        Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        MsgStringEncoding = Text.Encoding.GetEncoding(1252)
    End Sub

    ''' <summary>
    ''' Option keys are matched after lower-casing, and a value that fails to parse leaves the
    ''' default in place. For example, "Time Zone Delta" = "-5" sets the offset to -5, while "abc"
    ''' keeps 0.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)

        If aConnectionOptions IsNot Nothing Then
            For Each aConnectionOption In aConnectionOptions.AdditionalConnectionInformation

                If aConnectionOption.Key.ToLower() = "time zone delta" AndAlso Not String.IsNullOrEmpty(aConnectionOption.Value) Then

                    Dim aHours As Integer = 0
                    If Integer.TryParse(aConnectionOption.Value, aHours) Then
                        myTimezoneOffset = aHours
                    End If

                ElseIf aConnectionOption.Key.ToLower() = "in pits sf name" Then

                    ' Unlike the other options, an empty value is stored as is.
                    mySFInPitsName = aConnectionOption.Value

                ElseIf aConnectionOption.Key.ToLower = "minimum valid laptime" Then

                    Dim aLapTime As Double
                    If Double.TryParse(aConnectionOption.Value, aLapTime) Then myLapTimeThreshold = aLapTime

                End If

            Next

            myFeedManager.Initialize(aConnectionOptions, 1)

        End If

    End Sub

#End Region

#Region "Connect & Disconnect Routines"
    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded
        'No code needed here.
    End Sub

    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
        'No code needed here.
    End Sub

    ''' <summary>
    ''' Returns the index of the first message that is a BasicTimeCrossingMessage, a
    ''' SpeedTrapCrossingMessage, or an AdvSectorTimeLineCrossing with a positive SessionTime. For
    ''' [RawText, AdvSector with SessionTime 0, BasicTimeCrossing] it returns 2, and it returns
    ''' Count when no such message exists.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession

        Dim aCursorIndex As Integer = 0

        While aCursorIndex < aRawMessageList.Count AndAlso
            Not TypeOf aRawMessageList(aCursorIndex) Is BasicTimeCrossingMessage AndAlso
              (Not TypeOf aRawMessageList(aCursorIndex) Is AdvSectorTimeLineCrossing OrElse (TypeOf aRawMessageList(aCursorIndex) Is AdvSectorTimeLineCrossing AndAlso CType(aRawMessageList(aCursorIndex), AdvSectorTimeLineCrossing).SessionTime <= 0)) AndAlso
                  Not TypeOf aRawMessageList(aCursorIndex) Is SpeedTrapCrossingMessage

            aCursorIndex += 1
        End While

        Return aCursorIndex

    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

#End Region

#Region "ITextReplayTSMessageParser Implementation"

    ''' <summary>
    ''' Every file line is treated as complete, so no receive buffer is needed. Each line goes
    ''' through the same ReadMessage path as the other entry points, and results keep file order.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile

        Dim aLines() As String = IO.File.ReadAllLines(aFilePath)
        Dim aTimingMessageList As New List(Of BaseTimingMessage)

        For Each aLine In aLines
            Dim aParsedMessages = ReadMessage(aLine)
            If aParsedMessages IsNot Nothing Then
                aTimingMessageList.AddRange(aParsedMessages)
            End If
        Next

        Return aTimingMessageList.ToArray

    End Function

#End Region

#Region "IDatabaseReplayTSMessageParser Implementation"

    ''' <summary>
    ''' The string is parsed directly without the socket buffer, so a record split across two calls
    ''' is not joined.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Return ReadMessage(streamData)
    End Function

#End Region

#Region "ISocketTSMessageParser Implementation"

    ''' <summary>
    ''' The buffer returns only the lines completed by this chunk and keeps any remainder for the
    ''' next call. A chunk without a newline therefore yields an empty array.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream

        Dim aLines = myBuffer.ReceiveData(streamData)
        Dim aTimingMessageList As New List(Of BaseTimingMessage)

        For Each aLine In aLines
            Dim aParsedMessages = ReadMessage(aLine)
            If aParsedMessages IsNot Nothing Then
                aTimingMessageList.AddRange(aParsedMessages)
            End If
        Next

        Return aTimingMessageList.ToArray

    End Function

#End Region

#Region "Message Handling Methods"

    ''' <summary>
    ''' Splitting on "$" yields an empty first element for input such as "$B,...$COMP,...". Empty
    ''' elements are skipped, so that input produces the messages of two records.
    ''' </summary>
    Private Function ReadMessage(aMessage As String) As BaseTimingMessage()
        Dim messages = aMessage.Split("$")
        Dim result As New List(Of BaseTimingMessage)
        For Each message In messages
            If Not String.IsNullOrEmpty(message) Then
                result.AddRange(ReadMessagesForSingleString(message))
            End If
        Next

        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Any exception in a handler, such as an index out of range on a short record or a failed
    ''' number conversion, is caught and only the raw text is returned. Unknown record types fall
    ''' through to the same result.
    ''' </summary>
    Private Function ReadMessagesForSingleString(message As String) As BaseTimingMessage()
        Try
            Dim splitMessage = message.Split(","c)
            Dim messageType = splitMessage(0)
            Select Case messageType
                Case "F"
                    Return HandleHeartbeatMessage(message, splitMessage)
                Case "COMP"
                    Return HandleEntryMessage(message, splitMessage)
                Case "C"
                    Return HandleSeriesMessage(message, splitMessage)
                Case "B"
                    Return HandleSessionMessage(message, splitMessage)
                Case "G"
                    Return HandleElapsedTimeMessage(message, splitMessage)
                Case "H"
                    Return HandleFastestTimeMessage(message, splitMessage)
                Case "E"
                    Return HandleTrackMessage(message, splitMessage)
                Case "J"
                    Return HandleLineMessage(message, splitMessage)
            End Select

        Catch ex As Exception
            Return {New RawTextMessage(message)}
        End Try

        Return {New RawTextMessage(message)}

    End Function

    ''' <summary>
    ''' Cars keyed by car ID and filled from entry records. The pit list below suppresses lap time
    ''' updates, and the second list marks cars that still owe a start/finish crossing after pit-in.
    ''' </summary>
    Protected myListOfCars As New Dictionary(Of String, Car)
    Protected myListOfCarsInPit As New List(Of String)
    Protected myListOfCarsThatNeedPitSFCrossing As New List(Of String)

    ''' <summary>
    ''' Reads the car ID from field 1 and the elapsed time string from field 3. The timeline name is
    ''' taken from myStartFinishLineName, so which branch runs depends on how that name compares
    ''' with the pit-in, in-pits start/finish and pit-out names.
    ''' </summary>
    Private Function HandleLineMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Dim aCarID = GetCleanString(splitMessage(1))
        Dim aTimeLineName = myStartFinishLineName

        Dim aElapsedTimeRaw = GetCleanString(splitMessage(3))
        ' Don't count it if the line crossing type is 'A'
        ' 'N' and 'T' inicates that it should be counted
        Dim aLineCrossingType = "T"
        Dim aElapsedTime = LapTimeStrings.ConvertTimeStringToDouble(aElapsedTimeRaw)

        ' The Dictionary indexer throws for a car with no entry record, and
        ' ReadMessagesForSingleString turns that into a raw-only result. The Nothing check below
        ' only covers a stored Nothing value.
        Dim aCar = myListOfCars(aCarID)
        Dim aMessageList As New List(Of BaseTimingMessage)
        aMessageList.Add(New RawTextMessage(aMessage))

        If aCar Is Nothing Then

            ' We haven't identified your Entry info - SKIP
            Return aMessageList.ToArray()

        Else

            ' -1 lets the first pit-out with a positive time pass the later-than-previous check.
            Dim lastPitOutTime As Double = -1
            If myLastPitOutTime.ContainsKey(aCarID) Then
                lastPitOutTime = myLastPitOutTime(aCarID)
            End If

            ' Pit-in with a positive time marks the car as in the pit, which suppresses lap time
            ' updates, and records that a start/finish crossing is still owed.
            If aTimeLineName = myPitInLineName AndAlso aElapsedTime > 0 Then

                If Not myListOfCarsInPit.Contains(aCarID) Then myListOfCarsInPit.Add(aCarID)
                Dim aPitInMessage = New PitInMessage(aCarID, aElapsedTime, -1)
                aMessageList.Add(aPitInMessage)

                If Not myListOfCarsThatNeedPitSFCrossing.Contains(aCarID) Then
                    myListOfCarsThatNeedPitSFCrossing.Add(aCarID)
                End If

            ElseIf aTimeLineName.ToLower() = mySFInPitsName.ToLower() AndAlso myPitOutLineName <> mySFInPitsName Then


                ' A start/finish crossing in the pits emits a sector crossing and a basic crossing
                ' at the elapsed time, then clears the owed crossing.
                Dim aAdvSectorCrossing = New AdvSectorTimeLineCrossing(aCarID, myStartFinishLineName, -1, -1, True, aElapsedTime, False, aLineCrossingType = "T")
                aMessageList.Add(aAdvSectorCrossing)
                aMessageList.Add(New BasicTimeCrossingMessage(aCarID, Double.MaxValue, aElapsedTime, True, False))

                If myListOfCarsThatNeedPitSFCrossing.Contains(aCarID) Then
                    myListOfCarsThatNeedPitSFCrossing.Remove(aCarID)
                End If

            ElseIf aTimeLineName = myPitOutLineName AndAlso lastPitOutTime < aElapsedTime AndAlso aCar.HasCrossedASector Then

                ' Reached only when the time is later than the previous pit-out and the car has
                ' crossed a sector with a positive time. With a previous value of 120.5, another
                ' 120.5 is ignored.
                myLastPitOutTime(aCarID) = aElapsedTime
                Dim aPitOutMessage = New PitOutMessage(aCarID, aElapsedTime, -1, -1)

                'TEMP PATCH to fix crossing zero
                If myListOfCarsThatNeedPitSFCrossing.Contains(aCarID) Then

                    ' The owed start/finish crossing is added before the pit-out message, so
                    ' consumers receive the crossing first.
                    Dim aAdvSectorCrossing = New AdvSectorTimeLineCrossing(aCarID, myStartFinishLineName, -1, -1, True, aElapsedTime, False, aLineCrossingType = "T")
                    aMessageList.Add(aAdvSectorCrossing)
                    aMessageList.Add(New BasicTimeCrossingMessage(aCarID, Double.MaxValue, aElapsedTime, True, False))

                    myListOfCarsThatNeedPitSFCrossing.Remove(aCarID)

                End If
                '/TEMP PATCH to fix crossing zero

                aMessageList.Add(aPitOutMessage)

                ' Removing the car from the pit list lets later lap time records produce updates
                ' again.
                If myListOfCarsInPit.Contains(aCarID) Then myListOfCarsInPit.Remove(aCarID)
                aCar.LastPitOutTimeString = aElapsedTimeRaw

            Else

                ' Only a positive elapsed time sets HasCrossedASector, which the pit-out branch
                ' requires.
                If aElapsedTime > 0 Then aCar.HasCrossedASector = True
                ' Timeline "1" matches the single sector that CreateDefault1SectorTrack defines
                ' from "1" to "1".
                Dim aSectorCrossing = New AdvSectorTimeLineCrossing(aCarID, "1", -1, -1, True, aElapsedTime, False, True)
                aMessageList.Add(aSectorCrossing)

                ' The in-pit flag is taken from the pit list, so a crossing after pit-in and
                ' before pit-out is marked as in the pit.
                Dim aSectorStartCrossing = New BasicTimeCrossingMessage(aCarID, Double.MaxValue, aElapsedTime, myListOfCarsInPit.Contains(aCarID), False)
                aCar.LastElapsedTime = aElapsedTime
                aMessageList.Add(aSectorStartCrossing)

            End If

            Return aMessageList.ToArray

        End If

    End Function

    ''' <summary>
    ''' Takes Unix seconds. For example, 90,000 s is one day plus 3600 s, which returns 3600.
    ''' </summary>
    Private Function GetSecondsSinceStartOfDay(aSeconds As Double) As Double

        ' Building a Date from only year, month and day drops the time part, so the subtraction
        ' gives the time elapsed since midnight of that date.
        Dim aDateFromSeconds = aSeconds.GetDateTimeFromUnixTimestampMillisecond()
        Dim aStartOfDayDateTime = New Date(aDateFromSeconds.Year, aDateFromSeconds.Month, aDateFromSeconds.Day)

        Return (aDateFromSeconds - aStartOfDayDateTime).TotalSeconds

    End Function

    ''' <summary>
    ''' The base implementation produces no messages, and derived classes may override it.
    ''' </summary>
    Protected Overridable Function HandleDriverMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()
        Return Nothing
    End Function

    Private myTrackName As String
    Private myTrackLength As Double = Double.NaN
    ''' <summary>
    ''' Field 1 selects TRACKNAME or TRACKLENGTH in any letter case, and field 2 holds the value. A
    ''' track message is emitted only once both are known, and every later track record emits it
    ''' again.
    ''' </summary>
    Protected Overridable Function HandleTrackMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Select Case GetCleanString(splitMessage(1)).ToUpper
            Case "TRACKNAME"
                myTrackName = GetCleanString(splitMessage(2))
            Case "TRACKLENGTH"
                myTrackLength = StringFunctions.ParseStringAsDouble(GetCleanString(splitMessage(2)))
        End Select

        ' NaN is the starting value of the length and means no length has arrived yet.
        If Double.IsNaN(myTrackLength) OrElse String.IsNullOrEmpty(myTrackName) Then
            Return {New RawTextMessage(aMessage)}
        End If

        myKnownTimelines.Add(myStartFinishLineName)

        ' The length is treated as miles and converted to meters inside CreateDefault1SectorTrack.
        Return {New RawTextMessage(aMessage), CreateDefault1SectorTrack(myTrackName, myTrackLength)}

    End Function

    Protected Overridable Function GetSpeedTrapsFromSections(sections As List(Of RawSectionDefinition)) As IEnumerable(Of RawSectionDefinition)
        ' "^T\d{1,2}$" matches "T1" and "T12" but not "T123" or "t1". "TSF" must match exactly,
        ' while "vmax" is compared in any case.
        Return sections.Where(Function(x) Regex.IsMatch(x.SectionName, "^T\d{1,2}$") OrElse x.SectionName = "TSF" OrElse x.SectionName.ToLower = "vmax")
    End Function

    Protected Overridable Sub ProcessPitLaneFromSections(sections As List(Of RawSectionDefinition))

        ' The first section named "pit" in any case supplies its start timeline as pit-in and its
        ' end timeline as pit-out. Without one, the defaults stay.
        Dim aPitLaneSection = sections.FirstOrDefault(Function(x) x.SectionName.ToLower = "pit")
        If aPitLaneSection IsNot Nothing Then
            myPitInLineName = aPitLaneSection.SectionStartTimelineName
            myPitOutLineName = aPitLaneSection.SectionEndTimelineName
        End If

    End Sub

    Public Class RawSectionDefinition
        Public Sub New(sectionName As String, sectionStartTimelineName As String, sectionEndTimelineName As String, sectionLength As Double)
            Me.SectionName = sectionName
            Me.SectionStartTimelineName = sectionStartTimelineName
            Me.SectionEndTimelineName = sectionEndTimelineName
            Me.SectionLength = sectionLength
        End Sub
        Public Property SectionName As String
        Public Property SectionStartTimelineName As String
        Public Property SectionEndTimelineName As String
        Public Property SectionLength As Double
    End Class

    Protected Function CreateDefault1SectorTrack(trackName As String, trackLengthMiles As Double) As AdvTrackInformationMessage

        ' A single sector "S1" runs from timeline "1" back to "1", so its length equals the whole
        ' track length in meters.
        Dim aSectorInfo = New SectorInfo("S1", "1", "1", CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), True, True)
        Dim aSectorList As New List(Of SectorInfo)
        aSectorList.Add(aSectorInfo)

        Dim aEmptyList As New List(Of SectorInfo)
        Dim aSpeedTrapList As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(aSectorList, aEmptyList, aEmptyList, aSpeedTrapList, New List(Of SectorInfo), trackName, CalculationHelpers.ConvertMilesToMeters(trackLengthMiles), 1, "1", False)

    End Function

    ''' <summary>
    ''' Uses field 2 as car ID, field 3 as lap number and field 4 as lap duration. A non-numeric lap
    ''' number throws in Convert.ToInt32 and yields a raw-only result.
    ''' </summary>
    Private Function HandleElapsedTimeMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Dim aMessageList As New List(Of BaseTimingMessage)
        aMessageList.Add(New RawTextMessage(aMessage))

        Dim aCarID As String = GetCleanString(splitMessage(2))
        Dim aLapNumber As Integer = Convert.ToInt32(GetCleanString(splitMessage(3)))
        Dim aLatestLapDurationMessage As String = GetCleanString(splitMessage(4))
        Dim aLapDuration As Double = LapTimeStrings.ConvertTimeStringToDouble(aLatestLapDurationMessage)

        ' No update is emitted while the car is in the pit list.
        If Not myListOfCarsInPit.Contains(aCarID) Then
            aMessageList.AddRange(
                {
                    New LaptimeResultsUpdateMessage(aCarID, aLapNumber, -1, -1, -1, aLapDuration)
                })
        End If

        Return aMessageList.ToArray

    End Function

    ''' <summary>
    ''' Uses field 2 as car ID and field 4 as fastest lap. The other update arguments are passed as
    ''' -1, and cars in the pit list get no update.
    ''' </summary>
    Private Function HandleFastestTimeMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Dim aMessageList As New List(Of BaseTimingMessage)
        aMessageList.Add(New RawTextMessage(aMessage))

        Dim aCarID As String = GetCleanString(splitMessage(2))
        Dim aFastestLapString As String = GetCleanString(splitMessage(4))
        Dim aFastestLap As Double = LapTimeStrings.ConvertTimeStringToDouble(aFastestLapString)

        If Not myListOfCarsInPit.Contains(aCarID) Then
            aMessageList.AddRange(
                {
                    New LaptimeResultsUpdateMessage(aCarID, -1, -1, aFastestLap, -1, -1)
                })
        End If

        Return aMessageList.ToArray

    End Function

    ''' <summary>
    ''' The event code in field 2 serves as both session name and description, and the session type
    ''' is always OTHER. Repeating the same code does not reset state, but a new code does, so
    ''' entries must arrive again before line records produce crossings.
    ''' </summary>
    Private Function HandleSessionMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Dim aEventCode As String = GetCleanString(splitMessage(2))

        Dim aCurrentSessionName As String = aEventCode
        Dim aSessionType As eSessionType = eSessionType.OTHER

        If aEventCode <> myPreviousEventSessionName Then
            myPreviousEventSessionName = aEventCode
            ResetSessionVariables()
        End If

        Dim aRawTextMessage As New RawTextMessage(aMessage)
        Dim aSessionInformationMessage As New SessionInfoMessage(aCurrentSessionName, aCurrentSessionName, aSessionType, Me, aRawTextMessage.MessageTime)
        Return {aRawTextMessage, aSessionInformationMessage}

    End Function

    ''' <summary>
    ''' Clears only per-car and per-session pit state. Track name, length, class name and
    ''' announcement keys are kept.
    ''' </summary>
    Private Sub ResetSessionVariables()
        myHasReceivedUMessage = False
        myLastPitOutTime.Clear()
        myHasNonZeroSectorCrossing.Clear()
        myListOfCars.Clear()
        myListOfCarsInPit.Clear()
        myListOfCarsThatNeedPitSFCrossing.Clear()
    End Sub

    Private myClassName As String = ""
    ''' <summary>
    ''' Stores field 2 as the series name. Entry records read before any series record use the
    ''' current value, which starts as "".
    ''' </summary>
    Protected Function HandleSeriesMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        myClassName = GetCleanString(splitMessage(2))
        Return {New RawTextMessage(aMessage)}

    End Function

    ''' <summary>
    ''' Field 1 serves as both competitor ID and car key. Fields 4 and 5 are joined with a space as
    ''' the driver name, field 6 is the car number and field 7 the class. A repeated car ID keeps
    ''' its existing Car, so its state survives.
    ''' </summary>
    Protected Overridable Function HandleEntryMessage(aMessage As String, splitMessage As String()) As BaseTimingMessage()

        Dim aCarID As String = GetCleanString(splitMessage(1))
        Dim aDriverName As String = GetCleanString(splitMessage(4)) & " " & GetCleanString(splitMessage(5))
        Dim aClassName As String = GetCleanString(splitMessage(7))
        Dim aCarNumber As String = GetCleanString(splitMessage(6))

        Dim aCompetitorMessage = New CompetitorMessage(aCarID, aCarID, 1, 10, myClassName, aClassName, aCarNumber)
        Dim aClassInfoMessage = New ClassInformationMessage(myClassName, myClassName)
        Dim aDriverMessage = New DriverMessage("", aDriverName, aCarID, True)

        If Not myListOfCars.ContainsKey(aCarID) Then
            myListOfCars.Add(aCarID, New Car(aCarID))
        End If

        Return New List(Of BaseTimingMessage) From {New RawTextMessage(aMessage), aClassInfoMessage, aCompetitorMessage, aDriverMessage}.ToArray()

    End Function

    Protected Overridable Function GetEntryDriverMessage(driverName As String, carID As String) As List(Of BaseTimingMessage)
        Dim aDriverMessage = New DriverMessage("", driverName, carID, True)
        Return New List(Of BaseTimingMessage) From {aDriverMessage}
    End Function

    ''' <summary>
    ''' Field 5 is matched by prefix to a flag state, and anything else stays UNKNOWN. Field 4 is
    ''' the session time and field 1 the record year, where "9999" leaves the year at -1.
    ''' </summary>
    Private Function HandleHeartbeatMessage(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()

        Dim aTrackStatus As eTrackStatus = eTrackStatus.UNKNOWN
        Dim aRawTrackFlagStatus As String = GetCleanString(aMessageElems(5)).Trim

        If aRawTrackFlagStatus.StartsWith("Green") Then
            aTrackStatus = eTrackStatus.GREEN
        ElseIf aRawTrackFlagStatus.StartsWith("Yellow") Then
            aTrackStatus = eTrackStatus.YELLOW
        ElseIf aRawTrackFlagStatus.StartsWith("Red") Then
            aTrackStatus = eTrackStatus.RED
        ElseIf aRawTrackFlagStatus.StartsWith("Finish") Then
            aTrackStatus = eTrackStatus.FINISH
        End If

        Dim aTrackRecordYear As Integer = -1
        Dim aTrackOwnerRecord As Double = -1
        Dim aSessionTime As Double = LapTimeStrings.ConvertTimeStringToDouble(GetCleanString(aMessageElems(4)))

        ' A zero session time is reported as -1 and leaves the start estimate unchanged.
        ' Otherwise, a time of day of 50,000 s with a session time of 1,200 s sets the start to
        ' 48,800.
        If aSessionTime = 0 Then
            aSessionTime = -1
        Else
            mySessionStartTime = DateTime.Now.TimeOfDay.TotalSeconds - aSessionTime
        End If

        If GetCleanString(aMessageElems(1)) <> "9999" Then
            aTrackRecordYear = Convert.ToInt32(GetCleanString(aMessageElems(1)))
        End If

        Dim aUnknownDouble As Double = -1

        Return {
            New RawTextMessage(aMessageString),
            New HeartbeatMessage(aTrackStatus, aTrackRecordYear, aTrackOwnerRecord, aSessionTime, aUnknownDouble)
        }

    End Function

    ''' <summary>
    ''' Removes only double quotes. Surrounding spaces are kept, which is why the flag text is
    ''' trimmed separately.
    ''' </summary>
    Private Function GetCleanString(input As String) As String
        Return input.Replace("""", "")
    End Function

    ''' <summary>
    ''' Keys of time plus text across all sessions. A repeated announcement is returned only as raw
    ''' text.
    ''' </summary>
    Private announcementList As New List(Of String)
    ''' <summary>
    ''' Uses field 4 as the raw time in hexadecimal and field 6 as the text. Flag announcements take
    ''' their time from the text through ParseFlagTime. For example, a raw value of 500,000,000
    ''' divided by 10,000 is 50,000 s, and minus a start of 48,800 that gives 1,200.
    ''' </summary>
    Private Function HandleAnnouncementMessage(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()

        Dim aTimeHex As String = aMessageElems(4)
        Dim aMessage As String = aMessageElems(6)
        Dim aKey As String = aTimeHex + "-" + aMessage

        If announcementList.Contains(aKey) OrElse aMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(aKey)
            Dim aSystemTimeInSeconds As Integer = 0
            If aMessage.StartsWith("Green Flag at:") OrElse aMessage.StartsWith("Yellow Flag at:") OrElse aMessage.StartsWith("Red Flag at:") Then
                aSystemTimeInSeconds = ParseFlagTime(aMessage, aTimeHex)
            Else
                aSystemTimeInSeconds = Convert.ToInt32(aTimeHex, 16)
            End If

            Dim aRaceTimeInSeconds As Double = aSystemTimeInSeconds / TIME_PRECISION - mySessionStartTime

            Return {
                New RawTextMessage(aMessageString),
                New GeneralRaceControlMessage(aMessage, aRaceTimeInSeconds, False)
                }
        End If

    End Function

    ''' <summary>
    ''' Uses field 7 as Unix seconds in hexadecimal and field 8 as text. With a time of day of
    ''' 68,000 s, a start of 48,800 and an offset of -5, the start becomes 48,800 + 18,000 = 66,800,
    ''' giving 1,200. Negative results are clamped to 0.
    ''' </summary>
    Private Function HandleAnnouncementMessage2(aMessageString As String, aMessageElems() As String) As BaseTimingMessage()

        Dim aTimeHex As String = aMessageElems(7)
        Dim aMessage As String = aMessageElems(8)
        Dim aKey As String = aTimeHex + "-" + aMessage

        If announcementList.Contains(aKey) OrElse aMessage.StartsWith("Manufacturer Points:") Then
            Return {New RawTextMessage(aMessageString)}
        Else
            announcementList.Add(aKey)

            Dim aSystemDateTime As Date = Convert.ToInt32(aTimeHex, 16).GetDateTimeFromUnixTimestamp()
            Dim aRaceTimeInSeconds As Double = aSystemDateTime.TimeOfDay.TotalSeconds - (mySessionStartTime - (60 * 60 * myTimezoneOffset))
            If aRaceTimeInSeconds < 0 Then aRaceTimeInSeconds = 0

            Return {
                New RawTextMessage(aMessageString),
                New GeneralRaceControlMessage(aMessage, aRaceTimeInSeconds, False)
                }

        End If

    End Function

    ''' <summary>
    ''' The first "h:mm:ss.fff" time in the text takes priority over the hex value. It is converted
    ''' and scaled by TIME_PRECISION so both sources are in the same units, and without a match the
    ''' hex value is used.
    ''' </summary>
    Private Function ParseFlagTime(message As String, elapsedTimeHexString As String) As Integer

        Dim aResultMilliseconds = Convert.ToInt32(elapsedTimeHexString, 16)
        Dim aTimeMatches = Text.RegularExpressions.Regex.Matches(message, "\d{1,2}:\d{2}:\d{2}\.\d{3}")

        If aTimeMatches.Count > 0 Then
            aResultMilliseconds = CInt(LapTimeStrings.ConvertTimeStringToDouble(aTimeMatches(0).Value) * TIME_PRECISION)
        End If
        Return aResultMilliseconds

    End Function

#End Region

#Region "Buffer Classes"

    ''' <summary>
    ''' Per-session state for one car. In this class only CarID, LastElapsedTime,
    ''' LastPitOutTimeString and HasCrossedASector are written after construction.
    ''' </summary>
    Protected Class Car

        Public Property CarID As String
        Public Property EntryID As Integer

        Public Property LastElapsedTime As Double = 0.0
        Public Property LastLapTimeString As String = ""
        Public Property LastPitOutTimeString As String = ""
        Public Property CurrentBestLapTimeUpdate As Double
        Public Property ListOfDrivers As List(Of String)
        Public Property HasCrossedASector As Boolean = False

        Public Sub New(aCarID As String)

            Me.CarID = aCarID
            ListOfDrivers = New List(Of String)

        End Sub

    End Class

#End Region

End Class
