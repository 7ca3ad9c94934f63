' Turns a framed XML timing feed, whether it comes from a live socket, a text replay file or a
' database replay, into timing messages. ProcessString keeps leftover text in a buffer and cuts
' out frames that start with "!@#" and a five-digit length. It joins payloads that were split over
' several frames, removes duplicate attributes, loads the XML and sends it to a handler chosen by
' the root element name (new, passing, status, leaderboard, message or counters). The handlers
' share one set of session state: cars and drivers, the session start time, the time-of-day
' offset, the last two track statuses, held lap corrections and a BaseDoubleFeedManager that
' derives extra crossings. A "New" message has to arrive first. Cars are only known after its
' competitor list, and passings are dropped until a session start time exists, which comes from
' the scheduled start or from the first green status.
Imports System.ComponentModel
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Extensions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Xml.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports BeldeVel.Core.Logging
Imports BrivoVik.Core.Definitions.Communication.Implementation
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Loop_Boxes_and_Transponders

''' <summary>
''' Registers the parser under a fixed identifier, display name and version. Socket, text-file and
''' database input all go through the same ProcessString path, so they share one receive buffer and
''' one set of session state.
''' </summary>
<TSMessageParserAttribute("{03F3AA98-40A4-4902-B849-F6B0D728EA42}", "Natsoft XML", "1.0.0")>
Public Class NatSoftXmlMessageParser
    Implements ISocketTSMessageParser
    Implements ITextReplayTSMessageParser
    Implements IDatabaseReplayTSMessageParser

    ''' <summary>
    ''' Shared by all instances and used only to log frames whose XML could not be cleaned, loaded
    ''' or handled.
    ''' </summary>
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))

    ''' <summary>
    ''' Set from the Event element's MultiPart attribute: "Y" and "R" map to their own members and
    ''' any other value gives N. PopulatePositionsToSendDictionary uses it: Y drops a fixed number
    ''' of leading positions, while R drops myMultiPartDrop positions.
    ''' </summary>
    Private Enum eMultiPartMode
        [N]
        [Y]
        [R]
    End Enum


    ''' <summary>
    ''' One configured micro sector. Its start and end lines are already converted to feed pass-type
    ''' codes, so HandlePassingTagMessage can compare a passing's raw Type attribute directly with
    ''' SectorEndLine.
    ''' </summary>
    Private Class MicroSectorDefinition

        Public Sub New(sectorName As String, sectorStartLine As String, sectorEndLine As String)
            Me.SectorName = sectorName
            Me.SectorStartLine = sectorStartLine
            Me.SectorEndLine = sectorEndLine
        End Sub

        Public Property SectorName As String
        Public Property SectorStartLine As String
        Public Property SectorEndLine As String

    End Class

    ''' <summary>
    ''' Holds a driver's name and championship points. Integer.MaxValue in any points field means
    ''' the value has not been received yet.
    ''' </summary>
    Private Class Driver
        Property Name As String

        Public Property ChampionshipPointsBefore As Integer = Integer.MaxValue
        Public Property ChampionshipPointsThisRace As Integer = Integer.MaxValue
        Public Property ChampionshipPointsTotal As Integer = Integer.MaxValue

        Public Sub New(name As String)
            Me.Name = name
        End Sub

    End Class

    ''' <summary>
    ''' A competitor, stored in myCarDictionary under the feed's competitor ID. Number is the
    ''' display number that goes into every outgoing message.
    ''' </summary>
    Private Class Car

        Public Sub New(number As String, id As String, teamName As String)
            Me.Number = number
            Me.Id = id
            Me.TeamName = teamName
        End Sub

        Public Property Number As String
        Public Property Id As String
        ''' <summary>
        ''' Keyed by the feed's driver ID. Leaderboard Driv values and the passing Driver attribute
        ''' are looked up here to announce which driver is in the car.
        ''' </summary>
        Public Property DriverIdNameDictionary As New Dictionary(Of String, Driver)

        ''' <summary>
        ''' Keyed by the raw pass-type code, holding the local time-of-day of the car's last
        ''' crossing of that line. Interval sectors are only produced once a stored value is above
        ''' zero, so a car's first crossing of a start line produces no interval.
        ''' </summary>
        Public Property TimeLineCrossingTimes As New Dictionary(Of String, Double)

        Public Property TyreType As String

        Public Property TeamName As String
        ''' <summary>
        ''' Set by the car's first Type 1 or Type 2 crossing. In qualifying with the control line at
        ''' pit out, that first crossing produces no BasicTimeCrossingMessage, so leaving the pits
        ''' does not count as a lap. It is cleared when a new multi-part qualifying part starts.
        ''' </summary>
        Public Property HasCrossedSFLineOnce As Boolean = False

        'Defined below are properties used when a championship points message is received
        ' The original property values are MaxValue because if we are picking up this info at the end of the session then
        ' these values will be stale and not correct

        Public Property TeamChampionshipPointsBefore As Integer = Integer.MaxValue
        Public Property TeamChampionshipPointsThisRace As Integer = Integer.MaxValue
        Public Property TeamChampionshipPointsTotal As Integer = Integer.MaxValue


        ''' <summary>
        ''' Session time of the car's latest curb hop or shortcut in qualifying, with MaxValue
        ''' meaning none. The next Type 1 crossing after it marks that lap with TrackLimits and
        ''' IgnoreForBest, then sets this back to MaxValue.
        ''' </summary>
        Public Property LastTrackLimitTime = Double.MaxValue


        ''' <summary>
        ''' Returns the driver with the highest known total and ignores totals still at MaxValue.
        ''' For example, with totals 40, MaxValue and 55 it returns the driver with 55. If no total
        ''' is known it returns Nothing.
        ''' </summary>
        Public Function GetDriverWithMaximumPoints() As Driver
            Dim maxPoints As Integer = Integer.MinValue
            Dim bestMatchDriver As Driver = Nothing

            For Each curDriver In DriverIdNameDictionary.Values
                ' MaxValue has to be excluded explicitly, because the "not received" marker would
                ' otherwise always be the largest total.
                If curDriver.ChampionshipPointsTotal <> Integer.MaxValue AndAlso curDriver.ChampionshipPointsTotal > maxPoints Then
                    maxPoints = curDriver.ChampionshipPointsTotal
                    bestMatchDriver = curDriver
                End If
            Next

            Return bestMatchDriver
        End Function

    End Class

    ''' <summary>
    ''' Filled in the order given by the "Micro Sectors" option. When micro sectors are the main
    ''' sectors, the last entry closes the lap both in passings and in the track layout.
    ''' </summary>
    Private myListOfMicroSectorDefinitions As New List(Of MicroSectorDefinition)
    Private myUseMicroSectorsAsMainSectors As Boolean = False

    ''' <summary>
    ''' Keyed by car number, with at most one pending lap correction per car. The leaderboard
    ''' handler builds it, and the car's next Type 1 crossing releases it and sets the slot back to
    ''' Nothing.
    ''' </summary>
    Private myHeldUpdateMessages As New Dictionary(Of String, LaptimeResultsUpdateMessage)
    ''' <summary>
    ''' Together with the two flags below, decides whether pit-in and pit-out come from the
    ''' control-line crossings (Types 2) or from the dedicated pit lines (Types 3 and 4).
    ''' </summary>
    Private myControlLineAtPitOut As Boolean = False

    Private myUseControlLineAsPitOut As Boolean = False
    Private myUseControlLineAsPitIn As Boolean = False

    ''' <summary>
    ''' The current session length can move forward when a timed multi-part event starts a new part.
    ''' The original length is the Event Seconds value it is measured from.
    ''' </summary>
    Private mySessionLengthSeconds As Double? = Nothing
    Private mySessionOriginalLengthSeconds As Double? = Nothing
    ''' <summary>
    ''' Replaced by every counters message that has a numeric RedStopTime, and carried in each
    ''' heartbeat.
    ''' </summary>
    Private mySecondsToAddToSession As Double = 0

    Private myIgnoreLapTimeCorrectionMessages As Boolean = False
    ''' <summary>
    ''' Built from the Meeting element's GMTHours and GMTMinutes. It is subtracted from feed times
    ''' to give the local time-of-day values sent in crossings.
    ''' </summary>
    Private myTimeOfDayOffsetSeconds As Integer = 0 'This is the offset from the UK time zone.

    Private myIsMultiPartEvent As eMultiPartMode = eMultiPartMode.N
    ''' <summary>
    ''' Used only in R mode, as the number of leading positions to drop. It is overwritten by the
    ''' Event MultiPartDrop attribute, and a value that does not parse sets it to 0.
    ''' </summary>
    Private myMultiPartDrop As Integer = 10
    ''' <summary>
    ''' Starts at 1 for each new event, or at the New element's PartNumber. Status messages move it
    ''' forward.
    ''' </summary>
    Private myCurrentSessionPart As Integer = 1
    ''' <summary>
    ''' The current status and the one before it, each with the session time it started.
    ''' GetTrackStatusForCrossing uses both to label crossings that arrive late.
    ''' </summary>
    Private myCurrentTrackStatus As eTrackStatus = eTrackStatus.Green
    Private myCurrentTrackStatusTime As Double = 0
    Private myPreviousTrackStatus As eTrackStatus = eTrackStatus.None
    Private myPreviousTrackStatusTime As Double = 0

    ''' <summary>
    ''' ByTime when Event Seconds is positive, otherwise ByLaps when Laps is positive. If the Event
    ''' has neither, the previous event's value is kept.
    ''' </summary>
    Private myRaceLengthMode As eRaceLengthMode? = Nothing

    ''' <summary>
    ''' The scheduled end time of day. It is set only for lap-based sessions with no time length
    ''' that carry a ScheduledEnd, and cleared on every Event with a name.
    ''' </summary>
    Private myTimeCertainTimeOfDay As TimeSpan? = Nothing

    ''' <summary>
    ''' The smallest Count seen so far. Counters only pass on values that do not rise, so the time
    ''' remaining never jumps back up. It is reset at each new event and at each new part of a timed
    ''' event.
    ''' </summary>
    Private myLastTimeRemaining As Double = Double.MaxValue

    ''' <summary>
    ''' True when the Event's DisablePitMain is "Y". It lets every qualifying control-line crossing
    ''' count, including a car's first one.
    ''' </summary>
    Private myPitSfDisabled As Boolean = False

    ''' <summary>
    ''' Advanced-section loops come from P-coded PosLine entries, and CreateDefault3SectorTrack adds
    ''' I1, I2, I3, PitIn and PitOut. Each loop's index is the list count when it was added. A part
    ''' change replaces the list with an empty one.
    ''' </summary>
    Private myTrackLoops As New List(Of LoopInfo)

    ''' <summary>
    ''' Derives extra crossings and speed traps from the external loop crossings this parser passes
    ''' on. It is reset on a new event and at each multi-part qualifying part.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager

    ''' <summary>
    ''' Category ID to category code, filled from CategoryList. Used when a competitor has a
    ''' Category but no Class.
    ''' </summary>
    Private myCategoryIdNameDictionary As New Dictionary(Of String, String)
    ''' <summary>
    ''' Class ID to class description. The first description seen for an ID is kept.
    ''' </summary>
    Private myClassIdNameDictionary As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by competitor ID. Passings, leaderboard rows and championship lookups all find cars
    ''' through this dictionary.
    ''' </summary>
    Private myCarDictionary As New Dictionary(Of String, Car)

    'This dictionary holds the current positions - it is keyed by the position and holds the car number
    Private myCarPositionDictionary As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' The part of myCarPositionDictionary beyond the drop threshold. It is rebuilt only on a part
    ''' change, and every status message sends all of it again.
    ''' </summary>
    Private myCarPositionToSendDictionary As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' The class, competitor and driver messages from the last New message. They are replayed
    ''' whenever a new multi-part qualifying part starts.
    ''' </summary>
    Private myEntryList As New List(Of BaseTimingMessage)

    ''' <summary>
    ''' Raw XML of the last New message. It is stamped with the new part number and sent on as a raw
    ''' frame when a multi-part qualifying part starts.
    ''' </summary>
    Private myNewMessageRaw As String = ""
    Private myCurrentSessionName As String = ""
    ''' <summary>
    ''' The last event Description1 that was seen. A New message with the same name refreshes the
    ''' entry list but does not reset the session.
    ''' </summary>
    Private myOriginalSessionName As String = ""
    ''' <summary>
    ''' -1 means unknown. Session times are feed times minus this value, and passings are ignored
    ''' while it is negative.
    ''' </summary>
    Private mySessionStartTime As Double = -1
    Private mySessionType As eSessionType = eSessionType.Practice

    ''' <summary>
    ''' A fixed value reported to the socket layer.
    ''' </summary>
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 10000
        End Get
    End Property

    'This message is sent by the message parser when we have data to send to the server
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer


    ''' <summary>
    ''' Reads the options this parser recognises and passes every other option on to the feed
    ''' manager. With no options nothing is configured and the feed manager is left uninitialised.
    ''' </summary>
    Sub New(aConnectionOptions As CommunicationInterfaceOptions)

        If aConnectionOptions IsNot Nothing Then
            'The Natsoft program report specific sectors that are need to derive all of the sectors we display.
            'The BaseDoubleFeedManager provides infrastructure to maintain times at any defined bit of the track and also at sectors - all
            'of which are driven just from the master sector crossings. Because Natsoft have made their connection an * feed we can use this
            'infrastructure to define additional sectors from the only sectors we get direct data from.
            'This code populates the FeedManager with the micro sector definitions - use to derive sectors as we don't get any direct naming of sectors
            Dim usedKeys As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            ' usedKeys collects the options handled here, so that they are kept out of the
            ' dictionary given to the feed manager.
            For Each curOption In aConnectionOptions.AdditionalConnectionInformation
                Select Case curOption.Key
                    Case "Micro Sectors"
                        ' Entries are separated by ";" and fields by ",". For example,
                        ' "Turn1,I1,P2;P2,I2" gives Turn1 from "5" to "72", then MS2 from "72" to
                        ' "6". Entries with any other field count are skipped, but idx still
                        ' advances, so automatic names follow each entry's position.
                        Dim listOfSectorsAndLoopCrossing = curOption.Value.Split(";")
                        For idx As Integer = 0 To listOfSectorsAndLoopCrossing.Count - 1
                            Dim curSectorInfo = listOfSectorsAndLoopCrossing(idx).Split(",")
                            If curSectorInfo.Count = 3 Then
                                myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition(curSectorInfo(0).Trim(), ConvertUserSectorDefinitionToNatSoftDefinition(curSectorInfo(1).Trim()), ConvertUserSectorDefinitionToNatSoftDefinition(curSectorInfo(2).Trim())))
                            ElseIf curSectorInfo.Count = 2 Then
                                myListOfMicroSectorDefinitions.Add(New MicroSectorDefinition("MS" & (idx + 1).ToString, ConvertUserSectorDefinitionToNatSoftDefinition(curSectorInfo(0).Trim()), ConvertUserSectorDefinitionToNatSoftDefinition(curSectorInfo(1).Trim())))
                            End If
                        Next
                        usedKeys.Add(curOption.Key)
                    Case "Use Micro Sectors As Main Sectors"
                        ' If the value does not parse, TryParse sets the flag to False.
                        Boolean.TryParse(curOption.Value, myUseMicroSectorsAsMainSectors)
                        usedKeys.Add(curOption.Key)
                    Case "Control Line At Pit Out"
                        ' This flag and the three below are True only for the value "true" in any
                        ' case. Any other text makes them False.
                        myControlLineAtPitOut = curOption.Value.ToLower() = "true"
                        usedKeys.Add(curOption.Key)
                    Case "Ignore lap time correction messages"
                        myIgnoreLapTimeCorrectionMessages = curOption.Value.ToLower() = "true"
                        usedKeys.Add(curOption.Key)
                    Case "Use Control Line As Pit Out"
                        myUseControlLineAsPitOut = curOption.Value.ToLower() = "true"
                        usedKeys.Add(curOption.Key)
                    Case "Use Control Line As Pit In"
                        myUseControlLineAsPitIn = curOption.Value.ToLower() = "true"
                        usedKeys.Add(curOption.Key)
                End Select
            Next


            'Build up the list of elements that can be passed to the feed manager
            Dim connectInfo As New Dictionary(Of String, String)
            ' Passes only the options that were not used above, wrapped as new connection options.
            For Each curOption In aConnectionOptions.AdditionalConnectionInformation
                If Not usedKeys.Contains(curOption.Key) Then
                    connectInfo.Add(curOption.Key, curOption.Value)
                End If
            Next

            ' Ties the feed manager's timing to the global timing time basis in seconds.
            myFeedManager.Initialize(New CommunicationInterfaceOptions(connectInfo.AsReadOnly), GlobalDoubleValueProvider.GlobalTimingTimeBasis.TimingTimeSeconds)
        End If
    End Sub

    ''' <summary>
    ''' Maps a user label to a feed pass-type code. A P-label has every "P" replaced by "7" (P3
    ''' becomes "73"), I1 becomes "5", I2 becomes "6", I3 becomes "1", and anything else is returned
    ''' unchanged.
    ''' </summary>
    Private Function ConvertUserSectorDefinitionToNatSoftDefinition(aSectorName As String) As String

        If aSectorName.StartsWith("P") Then
            Return aSectorName.Replace("P", "7")
        End If

        Select Case aSectorName
            Case "I1"
                Return "5"
            Case "I2"
                Return "6"
            Case "I3"
                Return "1"
            Case Else
                Return aSectorName
        End Select

    End Function

    ''' <summary>
    ''' Reverses the mapping above: "5" gives I1, "6" gives I2 and "1" gives I3. Codes starting with
    ''' "7" have every "7" replaced by "P" ("72" becomes P2). Other codes such as "2", "3" or "4"
    ''' are returned unchanged.
    ''' </summary>
    Private Function ConvertNatSoftDefinitionToUserSectorDefinition(aNatSoftName As String) As String

        Select Case aNatSoftName
            Case "5"
                Return "I1"
            Case "6"
                Return "I2"
            Case "1"
                Return "I3"
            Case Else
                If aNatSoftName.StartsWith("7") Then
                    Return aNatSoftName.Replace("7", "P")
                Else
                    Return aNatSoftName
                End If
        End Select
    End Function


    ''' <summary>
    ''' Driver names go through this both when the competitor list is read and when championship
    ''' rows are matched. That way "A_B" in either place compares equal to "A B".
    ''' </summary>
    Private Shared Function NormalizeDriverName(name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        End If

        Return name.Replace("_"c, " "c)
    End Function


    ''' <summary>
    ''' Connection events need no action, because all state comes from the message stream.
    ''' </summary>
    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade

    End Sub
    Public Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub

    ''' <summary>
    ''' Rebuilds frames from a text log. A line that starts with "!@" begins a new frame, and the
    ''' text gathered so far is sent through ProcessString first. Lines that end with "&gt;" get
    ''' their line break back, while other lines are joined directly to the next one, which puts
    ''' payloads split across lines back together.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim fileData = IO.File.ReadAllLines(aFilePath)

        Dim allMessages As New List(Of BaseTimingMessage)
        Dim currentMessage As String = ""
        Dim newMessages As BaseTimingMessage()
        For Each Line In fileData
            If Line.StartsWith("!@") Then
                ' On the first "!@" line nothing has been gathered yet, so this call only adds a
                ' raw text message for a bare line break.
                newMessages = ProcessString(currentMessage & vbCrLf)

                If Line.EndsWith(">") Then
                    currentMessage = Line & vbCrLf
                Else
                    currentMessage = Line
                End If

                If newMessages IsNot Nothing AndAlso newMessages.Count > 0 Then
                    allMessages.AddRange(newMessages)
                End If
            Else
                If Line.EndsWith(">") Then
                    currentMessage &= Line & vbCrLf
                Else
                    currentMessage &= Line
                End If
            End If
        Next

        ' The last frame has no "!@" line after it, so it is flushed here.
        newMessages = ProcessString(currentMessage & vbCrLf)

        If newMessages IsNot Nothing AndAlso newMessages.Count > 0 Then
            allMessages.AddRange(newMessages)
        End If

        Return allMessages.ToArray()
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ITextReplayTSMessageParser.GetInitializationMessages

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the first message produced by a passing (a basic time crossing, sector
    ''' crossing or speed trap), or Count if there is none. For example, with [Event, SessionInfo,
    ''' Competitor, AdvSectorTimeLineCrossing] it returns 3. Any exception is swallowed, and the
    ''' index reached so far is returned.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim retVal = 0
        Try
            While retVal < completeMessageList.Count AndAlso Not (TypeOf completeMessageList(retVal) Is BasicTimeCrossingMessage Or TypeOf completeMessageList(retVal) Is AdvSectorTimeLineCrossing Or TypeOf completeMessageList(retVal) Is SpeedTrapCrossingMessage)
                retVal += 1
            End While

        Catch ex As Exception
            'Who cares
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Socket and database input share ProcessString, so mixing them on one instance would mix
    ''' their buffers and state.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Return ProcessString(streamData)
    End Function

    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream

        Return ProcessString(streamData)
    End Function


    ''' <summary>
    ''' Called only when a new event starts, so that status history from the previous event does not
    ''' label crossings in the new one.
    ''' </summary>
    Private Sub ResetTrackStatus()
        myCurrentTrackStatus = eTrackStatus.Green
        myCurrentTrackStatusTime = 0
        myPreviousTrackStatus = eTrackStatus.None
        myPreviousTrackStatusTime = 0
    End Sub

    ''' <summary>
    ''' Moves the current status into the previous slot before storing the new one. Only one step of
    ''' history is kept.
    ''' </summary>
    Private Sub UpdateTrackStatus(newStatus As eTrackStatus, statusTime As Double)
        myPreviousTrackStatusTime = myCurrentTrackStatusTime
        myPreviousTrackStatus = myCurrentTrackStatus
        myCurrentTrackStatusTime = statusTime
        myCurrentTrackStatus = newStatus
    End Sub

    ''' <summary>
    ''' A crossing time that lies strictly between the previous and current change times gets the
    ''' previous status; otherwise it gets the current one. For example, with yellow at 100 and red
    ''' at 250, a crossing at 240 is yellow and one at 260 is red. A crossing at 90 is red, because
    ''' no older history is kept.
    ''' </summary>
    Private Function GetTrackStatusForCrossing(crossingTime As Double) As eTrackStatus

        If crossingTime < myCurrentTrackStatusTime AndAlso
                myPreviousTrackStatusTime < crossingTime Then
            Return myPreviousTrackStatus
        End If

        Return myCurrentTrackStatus
    End Function

    ''' <summary>
    ''' Holds text that has not been used yet, carried from one ProcessString call to the next.
    ''' </summary>
    Private myReceiveBuffer As String = ""

    ''' <summary>
    ''' Read from the Track element's PitEntry, PitExit and PitMain PassType attributes. Each is
    ''' empty when that element is missing, and all are cleared on every New message.
    ''' </summary>
    Private myPitInPassType As String = ""
    Private myPitOutPassType As String = ""
    Private myStartFinishPassType As String = "1"
    Private myPitStartFinishPassType As String = ""

    Private mySectorPassTypes As New List(Of String)


    ''' <summary>
    ''' Turn ID to description, replaced as a whole each time a Track element arrives. Turn IDs that
    ''' are not listed are shown as the bare number.
    ''' </summary>
    Private myCurbHopLookUp As New Dictionary(Of String, String)
    Private myShortCutLookUp As New Dictionary(Of String, String)


    ''' <summary>
    ''' Collects the payload pieces of a message split over several frames, until its closing frame
    ''' arrives.
    ''' </summary>
    Private myMultilineMessageReceiveBuffer As String = ""
    Private myCurrentMessageLength As Integer = -1
    Private myCurrentReceivedString As String = ""


    ''' <summary>
    ''' A frame is "!@#", five decimal digits N, then N characters: two header characters followed
    ''' by the payload. For example, "!@#00006==&lt;a/&gt;" has N = 6, takes 14 characters from the
    ''' buffer and yields the payload "&lt;a/&gt;". A while loop keeps taking frames until the
    ''' buffer no longer holds a complete one.
    ''' </summary>
    Private Function ProcessString(aStr As String) As BaseTimingMessage()

        Dim retList As New List(Of BaseTimingMessage)

        ' The raw chunk goes first, so every call returns at least one message, even when no frame
        ' is complete yet.
        Dim newMessage As New RawTextMessage(aStr)
        retList.Add(newMessage)

        myReceiveBuffer &= aStr

        ' Ten characters are needed before any parsing: the eight-character prefix plus the two
        ' header characters.
        While True
            'While there is enough data in the receive buffer to get a message strip out the next message and process it.
            'Get rid of all data before the start of the message
            If myReceiveBuffer.Length < 10 Then
                Return retList.ToArray
            End If

            ' Text before the marker is discarded. If there is no marker at all, the buffer is
            ' left as it is, so a marker split across two calls can still be found.
            If Not myReceiveBuffer.StartsWith("!@#") Then
                Dim startPosition = myReceiveBuffer.IndexOf("!@#")
                If startPosition = -1 Then
                    Return retList.ToArray
                End If

                myReceiveBuffer = myReceiveBuffer.Substring(startPosition)

                If myReceiveBuffer.Length < 10 Then
                    Return retList.ToArray
                End If
            End If

            Dim totalMessageLength As Integer


            ' A length field that is not numeric throws away the whole buffer, including anything
            ' after it. Parsing starts again with data that arrives later.
            If Not Integer.TryParse(myReceiveBuffer.Substring(3, 5), totalMessageLength) Then
                myReceiveBuffer = ""
                Return retList.ToArray
            End If


            ' An incomplete frame stays in the buffer until enough text has arrived.
            If myReceiveBuffer.Length < totalMessageLength + 8 Then
                Return retList.ToArray
            End If


            Dim curStr = myReceiveBuffer.Substring(0, totalMessageLength + 8)
            ' The frame is removed before it is handled, so a handler failure cannot make the loop
            ' process the same frame again.
            myReceiveBuffer = myReceiveBuffer.Substring(totalMessageLength + 8)

            curStr = curStr.Substring(8) 'Remove the starting bit

            Dim headerData = curStr.Substring(0, 2)


            Dim completeMessage As String = ""

            ' Header "==" is a complete single-frame message. "=" followed by another character
            ' starts a new multi-frame buffer, throwing away any unfinished one. Another character
            ' followed by "=" appends and completes the message. Anything else is a middle piece
            ' that is appended.
            If headerData = "==" Then
                completeMessage = curStr.Substring(2)
            ElseIf headerData(0) = "=" Then
                'First line of a multiline message
                'Every message can be more than 1500 characters and will be split over a number of lines
                'State which which line this is (first = ==, Inner = =A, final = A=).
                'SO we cannot assume all message are on a single line
                myMultilineMessageReceiveBuffer = curStr.Substring(2)
            ElseIf headerData(1) = "=" Then
                'End of multiline message
                myMultilineMessageReceiveBuffer &= curStr.Substring(2)
                completeMessage = myMultilineMessageReceiveBuffer
                myMultilineMessageReceiveBuffer = ""
            Else
                'We are in the middle of a multiline message
                myMultilineMessageReceiveBuffer &= curStr.Substring(2)
            End If

            ' Middle pieces and empty payloads produce nothing. Relay messages (text starting
            ' "<relay", in any case) are skipped without parsing.
            If completeMessage <> "" Then

                If Not completeMessage.Trim.ToLower.StartsWith("<relay") Then

                    Try
                        ' Duplicate attribute names would make XDocument.Load throw, so they are
                        ' merged before loading.
                        completeMessage = RemoveDuplicateAttributesKeepLast(completeMessage)

                        Using curMemoryStream As New IO.MemoryStream(Encoding.UTF8.GetBytes(completeMessage))
                            Dim curXmlDoc = XDocument.Load(curMemoryStream)

                            ' The root name is lower-cased, so handler selection ignores case. An
                            ' unknown root produces no handler output but is still checked for
                            ' championship data.
                            Dim xmlElementTypeName = curXmlDoc.Root.Name.ToString.ToLower

                            Dim newMessages As List(Of BaseTimingMessage) = Nothing

                            Select Case xmlElementTypeName
                                Case "new"
                                    myNewMessageRaw = completeMessage
                                    ' The raw text is kept for replays when a part changes. The
                                    ' raw message's time is used for the event and session
                                    ' messages.
                                    newMessages = HandleNewTagMessage(curXmlDoc.Root, newMessage.MessageTime)
                                Case "passing"
                                    newMessages = HandlePassingTagMessage(curXmlDoc.Root)
                                Case "status"
                                    newMessages = HandleStatusMessage(curXmlDoc.Root, newMessage.MessageTime)
                                Case "leaderboard"
                                    newMessages = HandleLeaderBoardMessage(curXmlDoc.Root)
                                Case "message"
                                    newMessages = HandleRaceControlMessage(curXmlDoc.Root)
                                Case "counters"
                                    newMessages = HandleCountersMessage(curXmlDoc.Root)
                            End Select


                            If newMessages IsNot Nothing Then
                                retList.AddRange(newMessages)
                            End If

                            ' Championship children are looked for under every root type, not only
                            ' one handler's root.
                            retList.AddRange(GetChampionshipPointsMessage(curXmlDoc))

                        End Using
                    Catch ex As Exception
                        ' The frame is skipped and the loop goes on with the next one. Messages
                        ' from earlier frames stay in retList, but state changes a failing handler
                        ' already made are not undone.
                        logger.Error(ex, "{95007F7D-4AC7-46C8-B005-A9F43FA151F4}", "Error parsing XML in Natsoft")
                    End Try
                End If
            End If
        End While
    End Function

    ''' <summary>
    ''' Rewrites every start tag and self-closing tag so each attribute name appears only once,
    ''' ignoring case, with the value that comes last winning. For example, &lt;Car ID="1" Name="A"
    ''' id="2"&gt; keeps id="2" and Name="A". Closing tags and "&lt;?" declarations do not match the
    ''' tag pattern, and only double-quoted name="value" attributes are kept.
    ''' </summary>
    Private Function RemoveDuplicateAttributesKeepLast(xml As String) As String
        'Regex that finds tags and their attributes
        Dim tagPattern = "<(?<tag>\w+)(?<attrs>[^<>]*)\/?>"
        Dim attrPattern = "(?<name>\w+)=""[^""]*"""

        Return Regex.Replace(
            xml,
            tagPattern,
            Function(match)
                Dim tagName = match.Groups("tag").Value
                Dim attrs = match.Groups("attrs").Value

                ' Collect attributes into a dictionary (will overwrite duplicates)
                Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each a As Match In Regex.Matches(attrs, attrPattern)
                    ' The whole "name=value" text is stored, so the name's spelling also comes
                    ' from the last occurrence.
                    dict(a.Groups("name").Value) = a.Value
                Next

                ' Rebuild attributes in a single line
                Dim cleanedAttrs As String = String.Join(" ", dict.Values).Trim()

                ' The greedy [^<>]* also takes in the slash of a self-closing tag, so the slash
                ' has to be detected inside attrs and written back.
                If attrs.Trim.EndsWith("/") Then
                    Return String.Format("<{0} {1}/>", tagName, cleanedAttrs)
                Else
                    Return String.Format("<{0} {1}>", tagName, cleanedAttrs)
                End If

            End Function)
    End Function

    ''' <summary>
    ''' Updates driver points from PointsSeries rows and team points from PointsTeam rows. It builds
    ''' one message per affected car, combining the team's points with those of the car's
    ''' top-scoring driver. Messages are built only inside the PointsTeam block, so a document with
    ''' only PointsSeries updates drivers but returns an empty list.
    ''' </summary>
    Private Function GetChampionshipPointsMessage(doc As XDocument) As List(Of BaseTimingMessage)
        Dim retList As New List(Of BaseTimingMessage)

        Dim driversWithMessages As New List(Of String)

        'Process the Championship leaderboard message
        If doc.Root.Element("PointsSeries") IsNot Nothing Then
            Dim pointsSeriesElements = doc.Root.Element("PointsSeries").Elements("Position")
            For Each curElement In pointsSeriesElements

                ' A missing attribute leaves the value at MaxValue. An attribute that is present
                ' but does not parse becomes 0, because TryParse sets its result to 0 on failure.
                Dim pointsBefore As Integer = Integer.MaxValue
                Dim pointsThisRound As Integer = Integer.MaxValue
                Dim pointsAfter As Integer = Integer.MaxValue

                If curElement.Attribute("OtherRounds") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("OtherRounds").Value, pointsBefore)
                End If

                If curElement.Attribute("ThisRound") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("ThisRound").Value, pointsThisRound)
                End If

                If curElement.Attribute("Total") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("Total").Value, pointsAfter)
                End If

                Dim driverName = NormalizeDriverName(curElement.Attribute("Name"))

                ' A driver is matched by normalised name in the first car that has a driver with
                ' that name.
                Dim carEntry = myCarDictionary.Values.FirstOrDefault(Function(x) x.DriverIdNameDictionary.Values.Any(Function(y) y.Name = driverName))
                If carEntry IsNot Nothing Then
                    Dim driverEntry = carEntry.DriverIdNameDictionary.Values.First(Function(y) y.Name = driverName)

                    ' The stored total is replaced only when it is zero or below, or when this
                    ' round's value is not 0. For example, a stored total of 120 and a row with
                    ' ThisRound 0 and Total 95 keep 120. A stored MaxValue stays MaxValue while
                    ' ThisRound is 0.
                    If driverEntry.ChampionshipPointsTotal <= 0 OrElse pointsThisRound <> 0 Then
                        driverEntry.ChampionshipPointsTotal = pointsAfter
                    End If

                    If driverEntry.ChampionshipPointsThisRace <= 0 OrElse pointsThisRound <> 0 Then
                        'Only change on championship points if this race does not equal 0 as the Natsoft messages sets 0 after the race
                        driverEntry.ChampionshipPointsThisRace = pointsThisRound
                    End If
                    ' The points from before the round are always taken from the row.
                    driverEntry.ChampionshipPointsBefore = pointsBefore

                    'Note that the car has got championship points messages
                    driversWithMessages.Add(carEntry.Id)
                End If
            Next
        End If

        'Process the manufactures leaderboard
        If doc.Root.Element("PointsTeam") IsNot Nothing Then
            Dim pointsTeamElements = doc.Root.Element("PointsTeam").Elements("Position")
            For Each curElement In pointsTeamElements

                Dim pointsBefore As Integer = Integer.MaxValue
                Dim pointsThisRound As Integer = Integer.MaxValue
                Dim pointsAfter As Integer = Integer.MaxValue

                If curElement.Attribute("OtherRounds") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("OtherRounds").Value, pointsBefore)
                End If

                If curElement.Attribute("ThisRound") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("ThisRound").Value, pointsThisRound)
                End If

                If curElement.Attribute("Total") IsNot Nothing Then
                    Integer.TryParse(curElement.Attribute("Total").Value, pointsAfter)
                End If

                Dim manufacturerName = curElement.Attribute("Name")

                ' Every car whose team name equals the row's Name gets the team points, so several
                ' cars can share one team row.
                Dim carEntries = myCarDictionary.Values.Where(Function(x) x.TeamName = manufacturerName)
                If carEntries IsNot Nothing Then
                    For Each curCar In carEntries

                        curCar.TeamChampionshipPointsBefore = pointsBefore
                        ' Uses the same rule as for drivers: this race's points are only
                        ' overwritten while the stored value is zero or below, or when the round's
                        ' value is not 0.
                        If curCar.TeamChampionshipPointsThisRace <= 0 OrElse pointsThisRound <> 0 Then
                            curCar.TeamChampionshipPointsThisRace = pointsThisRound
                        End If
                        curCar.TeamChampionshipPointsTotal = pointsAfter

                        ' Team rows can list cars that already have driver rows, so IDs are added
                        ' only once here.
                        If Not driversWithMessages.Contains(curCar.Id) Then
                            driversWithMessages.Add(curCar.Id)
                        End If
                    Next
                End If

            Next


            For Each carId In driversWithMessages
                Dim curCar = myCarDictionary(carId)

                Dim driverPointsBefore As Integer = Integer.MaxValue
                Dim driverPointsThisRound As Integer = Integer.MaxValue
                Dim driverPointsAfter As Integer = Integer.MaxValue

                ' When no driver of the car has a known total, the driver values stay at MaxValue.
                Dim carDriver = curCar.GetDriverWithMaximumPoints

                If carDriver IsNot Nothing Then
                    driverPointsBefore = carDriver.ChampionshipPointsBefore
                    driverPointsThisRound = carDriver.ChampionshipPointsThisRace
                    driverPointsAfter = carDriver.ChampionshipPointsTotal
                End If

                ' The values go in pairs, team then driver: totals, then points before the race,
                ' then points this race.
                retList.Add(New GalveZa.Core.Definitions.Communication.Messages.ChampionshipPointsMessage(curCar.Number, curCar.TeamChampionshipPointsTotal, driverPointsAfter, curCar.TeamChampionshipPointsBefore, driverPointsBefore, curCar.TeamChampionshipPointsThisRace, driverPointsThisRound))
            Next
        End If

        Return retList
    End Function


    ''' <summary>
    ''' Both lookups are rebuilt from each Track element, so turn descriptions follow the latest
    ''' one.
    ''' </summary>
    Private Sub UpdateTrackLimitsLookUps(aTrackElement As XElement)
        myCurbHopLookUp = PopulateTrackLimitsLookup(aTrackElement, "CurbHop")
        myShortCutLookUp = PopulateTrackLimitsLookup(aTrackElement, "ShortCut")
    End Sub

    ''' <summary>
    ''' Entries without ID or Description are skipped. A repeated ID keeps the last description.
    ''' </summary>
    Private Function PopulateTrackLimitsLookup(aTrackElement As XElement, limitName As String) As Dictionary(Of String, String)

        Dim retDict As New Dictionary(Of String, String)

        Dim limitEntries = aTrackElement.Elements(limitName)
        If limitEntries IsNot Nothing Then
            For Each curEntry In limitEntries
                Dim id As XAttribute = curEntry.Attribute("ID")
                Dim description As XAttribute = curEntry.Attribute("Description")

                If id IsNot Nothing AndAlso description IsNot Nothing Then
                    retDict(id.Value) = description.Value
                End If
            Next

        End If

        Return retDict
    End Function

    ''' <summary>
    ''' Returns the PassType of the named child element, or "" when the element or the attribute is
    ''' missing.
    ''' </summary>
    Private Function GetPitLinePassType(aTrackElement As XElement, aName As String) As String
        If aTrackElement.Element(aName) IsNot Nothing Then
            Dim pitOutDef = aTrackElement.Element(aName).Attribute("PassType")
            If pitOutDef IsNot Nothing Then
                Return pitOutDef.Value
            End If
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Every New message clears cars, categories, classes, positions and pit pass types, and
    ''' rebuilds them. The session itself (feed manager, track status, held corrections, start time)
    ''' is reset only when the Event name differs from the last one. The returned list holds event,
    ''' session and track messages, a second track message when a Track element exists, then class,
    ''' competitor and driver messages. Everything from idxPos onward is also kept as myEntryList.
    ''' </summary>
    Private Function HandleNewTagMessage(aParentXmlElement As XElement, timeOfRawMessage As DateTime) As List(Of BaseTimingMessage)

        myCategoryIdNameDictionary.Clear()
        myClassIdNameDictionary.Clear()
        myCarDictionary.Clear()

        myCarPositionDictionary.Clear()
        myCarPositionToSendDictionary.Clear()

        'The Natsoft may define these two pass types for the venue - This should be done at connect time - But this is the first message
        myPitInPassType = ""
        myPitOutPassType = ""
        myPitStartFinishPassType = ""


        'The Natsoft script defines all of the sectors that have to be crossed - the crossing names are defined in live passing messages
        'we create a list here so that we can test against this to find sectors crossing.
        mySectorPassTypes.Clear()

        Dim retArray As New List(Of BaseTimingMessage)

        'INFO: Meeting info - Track Timezone offset
        Dim meetingInfoElement = aParentXmlElement.Element("Meeting")
        If meetingInfoElement IsNot Nothing Then
            Try
                Dim hoursOffset As Integer = 0
                Dim minutesOffset As Integer = 0

                Dim hoursOffsetAttr = meetingInfoElement.Attribute("GMTHours")
                If hoursOffsetAttr IsNot Nothing Then
                    hoursOffset = Integer.Parse(hoursOffsetAttr.Value)
                End If

                Dim minutesOffsetAttr = meetingInfoElement.Attribute("GMTMinutes")
                If minutesOffsetAttr IsNot Nothing Then
                    minutesOffset = Integer.Parse(minutesOffsetAttr.Value)
                End If

                ' For example, GMTHours 10 and GMTMinutes 30 give 37800 seconds. A value that does
                ' not parse leaves the previous offset unchanged, because the assignment comes
                ' after both parses.
                myTimeOfDayOffsetSeconds = hoursOffset * 3600 + minutesOffset * 60
            Catch ex As Exception

            End Try
        End If

        'INFO: Event info - Gets the event name, speed traps, ect
        Dim eventElement = aParentXmlElement.Element("Event")

        If eventElement IsNot Nothing Then

            Dim eventNameAttribute = eventElement.Attribute("Description1")
            If eventNameAttribute IsNot Nothing Then
                Dim eventName As String = eventNameAttribute.Value

                Dim sessionLaps As Integer? = Nothing

                Dim invariantCulture = CultureInfo.InvariantCulture
                Dim sessionLength As Double
                Dim sessionLengthAttribute = eventElement.Attribute("Seconds")
                ' Seconds must parse with the invariant culture and be above zero. Otherwise both
                ' lengths are cleared.
                If sessionLengthAttribute IsNot Nothing AndAlso Double.TryParse(sessionLengthAttribute.Value, NumberStyles.Any, invariantCulture, sessionLength) AndAlso sessionLength > 0 Then
                    mySessionLengthSeconds = sessionLength
                    mySessionOriginalLengthSeconds = sessionLength
                Else
                    mySessionLengthSeconds = Nothing
                    mySessionOriginalLengthSeconds = Nothing
                End If

                Dim nbrLaps As Integer
                Dim laps = eventElement.Attribute("Laps")
                If laps IsNot Nothing AndAlso Integer.TryParse(laps.Value, nbrLaps) AndAlso nbrLaps > 0 Then
                    sessionLaps = nbrLaps
                Else
                    sessionLaps = Nothing
                End If


                'This works out the session length and race type
                Dim multiPartAttribute As XAttribute = eventElement.Attribute("MultiPart")
                If multiPartAttribute IsNot Nothing Then
                    Select Case multiPartAttribute.Value
                        Case "Y"
                            myIsMultiPartEvent = eMultiPartMode.Y
                        Case "R"
                            myIsMultiPartEvent = eMultiPartMode.R
                        Case Else
                            myIsMultiPartEvent = eMultiPartMode.N
                    End Select
                Else
                    myIsMultiPartEvent = eMultiPartMode.N
                End If

                Dim disablePitMainAttribute As XAttribute = eventElement.Attribute("DisablePitMain")
                If disablePitMainAttribute IsNot Nothing Then
                    ' The value is only changed when the attribute is present, so an Event without
                    ' it keeps the earlier setting.
                    myPitSfDisabled = disablePitMainAttribute.Value = "Y"
                End If

                Dim multiPartDropAttribute As XAttribute = eventElement.Attribute("MultiPartDrop")
                If multiPartDropAttribute IsNot Nothing Then
                    Integer.TryParse(multiPartDropAttribute.Value, myMultiPartDrop)
                End If


                ' A time length takes priority over a lap count.
                If mySessionLengthSeconds.HasValue Then
                    myRaceLengthMode = eRaceLengthMode.ByTime
                ElseIf sessionLaps.HasValue Then
                    myRaceLengthMode = eRaceLengthMode.ByLaps
                End If


                'This handles time certain races
                Dim typeAttr = eventElement.Attribute("Type")

                myTimeCertainTimeOfDay = Nothing

                Dim endTimeAttr = eventElement.Attribute("ScheduledEnd")
                Dim scheduledEndTime As TimeSpan
                ' Only a lap-based session with no time length and a ScheduledEnd that parses
                ' becomes time-certain. For example, "1730" gives 17:30.
                If Not mySessionLengthSeconds.HasValue AndAlso
                       sessionLaps.HasValue AndAlso
                       endTimeAttr IsNot Nothing AndAlso TryParseNatSoftHHmm(endTimeAttr.Value, scheduledEndTime) Then

                    myTimeCertainTimeOfDay = scheduledEndTime
                End If


                ' From here the session is reset, but only when this Event has a non-empty name
                ' that differs from the last one.
                If Not String.IsNullOrEmpty(eventName) AndAlso eventName <> myOriginalSessionName Then

                    Dim redMaxAttr = eventElement.Attribute("RedMaxSeconds")
                    Dim redMaxSeconds As Double?

                    If redMaxAttr IsNot Nothing Then
                        ' CDbl throws on text that is not numeric. Handling of this New message
                        ' then stops, and ProcessString logs the error.
                        redMaxSeconds = CDbl(redMaxAttr.Value)
                    Else
                        redMaxSeconds = Nothing
                    End If

                    'Start the timing feeds

                    myFeedManager.Reset()

                    myOriginalSessionName = eventName
                    myCurrentSessionName = eventName

                    myCurrentSessionPart = 1

                    ' PartNumber is read from the root New element. If it does not parse, TryParse
                    ' sets the part to 0.
                    Dim partAttr = aParentXmlElement.Attribute("PartNumber")
                    If partAttr IsNot Nothing Then
                        Integer.TryParse(partAttr.Value, myCurrentSessionPart)
                    End If

                    mySessionStartTime = -1

                    ' Resets the heartbeat guard so the first heartbeat of the new session is not
                    ' rejected as going backwards.
                    myLastSessionTime = 0

                    Dim dateAttr = eventElement.Attribute("ScheduledDate")
                    Dim timeAttr = eventElement.Attribute("ScheduledStart")

                    Dim scheduledStartTime As TimeSpan

                    Dim unixStartDateInDays As Integer
                    If dateAttr IsNot Nothing AndAlso timeAttr IsNot Nothing AndAlso
                           Integer.TryParse(dateAttr.Value, unixStartDateInDays) AndAlso
                           TryParseNatSoftHHmm(timeAttr.Value, scheduledStartTime) Then

                        Dim startDate = TimeSpan.FromDays(unixStartDateInDays)
                        '366 add then is as the start date from VALRAVIA is 1/1/0001
                        Dim baseDate = (New DateTime(1, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddDays(unixStartDateInDays - 366))
                        ' The day count is taken from 1 January of year 1 minus 366 days, and the
                        ' scheduled start seconds are added to that date's timestamp. If either
                        ' attribute is missing or does not parse, the start stays -1 until the
                        ' first green status sets it.
                        mySessionStartTime = baseDate.GetUnixTimestampMillisecond + scheduledStartTime.TotalSeconds
                    End If

                    mySecondsToAddToSession = 0
                    myLastTimeRemaining = Double.MaxValue

                    ResetTrackStatus()

                    myHeldUpdateMessages.Clear()

                    mySessionType = eSessionType.Practice

                    ' Any non-empty Type other than "race" (in any case) gives Qualifying. A
                    ' missing or empty Type gives Practice.
                    If typeAttr IsNot Nothing AndAlso Not String.IsNullOrEmpty(typeAttr.Value) Then
                        If typeAttr.Value.ToLower = "race" Then
                            mySessionType = eSessionType.Race
                        Else
                            mySessionType = eSessionType.Qualifying
                        End If
                    End If

                    ' Multi-part non-race sessions get " - Part n" added to the name, so each part
                    ' shows as its own session.
                    If IsMultiPartQuali() Then
                        myCurrentSessionName = GetSessionNamePart(myCurrentSessionPart)
                    End If

                    retArray.Add(New EventMessage(myCurrentSessionName, timeOfRawMessage))
                    ' UTCOffset is in hours; for example, 37800 seconds gives 10.5.
                    ' SessionStartTime is sent only when a start is known, shifted by the same
                    ' offset.
                    retArray.Add(New SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, mySessionType, Me, timeOfRawMessage, sessionLaps, mySessionLengthSeconds, myRaceLengthMode) With {.UTCOffset = myTimeOfDayOffsetSeconds / 3600.0, .RedMaxSeconds = redMaxSeconds, .SessionTimeOfDayMode = eSessionTimeOfDayMode.SessionDurationOnly, .SessionStartTime = If(mySessionStartTime > 0, mySessionStartTime - myTimeOfDayOffsetSeconds, New Double?()), .TimeCertainTimeOfDay = myTimeCertainTimeOfDay})
                    ' A track message is sent now so the new session has a layout even when this
                    ' New message has no Track element.
                    retArray.Add(CreateDefault3SectorTrack)

                End If
            End If


        End If

        Dim trackElement = aParentXmlElement.Element("Track")

        If trackElement IsNot Nothing Then
            'Get the display information for the micro sectors and loop
            UpdateTrackLimitsLookUps(trackElement)

            ' Each pit pass type is "" when its element is missing.
            myPitInPassType = GetPitLinePassType(trackElement, "PitEntry")
            myPitOutPassType = GetPitLinePassType(trackElement, "PitExit")
            myPitStartFinishPassType = GetPitLinePassType(trackElement, "PitMain")

            'Get the list of sector and VBox loop crossing that should result in messages being sent to timing screens

            Dim trackSetupElements = trackElement.Elements("PosLine")
            For Each curTrackSetupElement In trackSetupElements
                Dim lineType = curTrackSetupElement.Attribute("PassType")

                If lineType IsNot Nothing Then
                    Dim code As String = lineType.Value
                    If code.Length = 2 Then
                        ' Only two-character codes starting with "7" become loops, once per name.
                        ' For example, "73" becomes the advanced-section loop P3, with the current
                        ' loop count as its index.
                        If code.StartsWith("7") AndAlso Not myTrackLoops.Any(Function(x) x.Name = ConvertNatSoftDefinitionToUserSectorDefinition(code)) Then
                            'The natsoft script crosses all of the sector line, we are only interested in the 4 that have start with P - The program will have already identified the P1,P2,P3 and P4 loops are defined
                            myTrackLoops.Add(New LoopInfo(ConvertNatSoftDefinitionToUserSectorDefinition(code), -1, myTrackLoops.Count, TrackDefinition.eLoopType.AdvancedSection))
                        End If
                    End If
                End If
            Next

            ' Sent again so the layout includes the loops just added from the PosLine entries.
            retArray.Add(CreateDefault3SectorTrack)

            'This line is needed the first time at a race
        End If

        ' Marks where the entry-list part of retArray begins.
        Dim idxPos = retArray.Count


        Dim categoryListElement = aParentXmlElement.Element("CategoryList")

        If categoryListElement IsNot Nothing Then
            For Each curCategoryElement In categoryListElement.Elements()
                If curCategoryElement.Attribute("ID") IsNot Nothing AndAlso curCategoryElement.Attribute("Code") IsNot Nothing Then
                    Dim categoryId As String = curCategoryElement.Attribute("ID")
                    Dim categoryCode As String = curCategoryElement.Attribute("Code")

                    ' Each category ID's code is stored, and announced as a class, only the first
                    ' time it appears in this message.
                    If Not myCategoryIdNameDictionary.ContainsKey(categoryId) Then
                        myCategoryIdNameDictionary.Add(categoryId, categoryCode)
                        retArray.Add(New ClassInformationMessage(categoryCode, categoryCode))
                    End If

                    ' Class descriptions are used later to name a competitor's Class ID. The first
                    ' description for an ID wins.
                    Dim classesInCategory = curCategoryElement.Elements().Where(Function(x) x.Name = "Class")
                    If classesInCategory IsNot Nothing AndAlso classesInCategory.Count > 0 Then
                        For Each curClass In classesInCategory
                            If ElementHasRequiredAttributes(curClass, New String() {"ID", "Description"}) Then
                                Dim classID As String = curClass.Attribute("ID")
                                Dim classDescription As String = curClass.Attribute("Description")

                                'WEC uses the ID to represent the class that it actually is, apart from for one class, this class has a location 
                                'longitude and Latitude - So for this class we use the Description - However what if they change this - It will still be invalid so it might be
                                'best to revert to the ID.

                                If Not myClassIdNameDictionary.ContainsKey(classID) Then
                                    myClassIdNameDictionary.Add(classID, classDescription)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Dim competitorListElement = aParentXmlElement.Element("CompetitorList")

        If competitorListElement IsNot Nothing Then
            For Each curCompetitorElement In competitorListElement.Elements()

                'Get the competitor id and number
                If curCompetitorElement.Attribute("ID") IsNot Nothing AndAlso curCompetitorElement.Attribute("Number") IsNot Nothing Then

                    ' The ID becomes the dictionary key, and Number is what all messages display.
                    Dim competitorId = curCompetitorElement.Attribute("ID").Value
                    Dim carNumber = curCompetitorElement.Attribute("Number").Value

                    Dim carClassId = "Unknown"
                    Dim carClassDescription = "Unknown"

                    ' teamName and carName keep these initial literals when Sponsor or Vehicle is
                    ' missing or empty.
                    Dim teamName As String = "%^&*&^%"
                    Dim carName As String = "%^&*&^%"

                    'Get the Competitor Sponsor - This will be the team
                    If curCompetitorElement.Attribute("Sponsor") IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(curCompetitorElement.Attribute("Sponsor").Value) Then
                        Dim teamDef As String = curCompetitorElement.Attribute("Sponsor").Value

                        teamName = teamDef
                    End If

                    ' The first competitor with a given ID creates the car. Later duplicates still
                    ' send messages but do not replace it.
                    If Not myCarDictionary.ContainsKey(competitorId) Then
                        myCarDictionary.Add(competitorId, New Car(carNumber, competitorId, teamName))
                    End If

                    ' The class comes from the Class attribute, named through the class dictionary
                    ' or left as the raw ID, and a class message is sent for each competitor.
                    ' Without a Class, the Category is mapped to its code. Otherwise the class
                    ' stays "Unknown".
                    If curCompetitorElement.Attribute("Class") IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(curCompetitorElement.Attribute("Class").Value) Then
                        Dim classDef As String = curCompetitorElement.Attribute("Class").Value

                        carClassId = classDef

                        If myClassIdNameDictionary.ContainsKey(carClassId) Then
                            carClassDescription = myClassIdNameDictionary(carClassId)
                        Else
                            carClassDescription = carClassId
                        End If

                        retArray.Add(New ClassInformationMessage(carClassId, carClassDescription))
                    ElseIf curCompetitorElement.Attribute("Category") IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(curCompetitorElement.Attribute("Category").Value) Then

                        Dim categoryId As String = curCompetitorElement.Attribute("Category").Value

                        If myCategoryIdNameDictionary.ContainsKey(categoryId) Then
                            carClassId = myCategoryIdNameDictionary(categoryId)
                        End If
                    End If

                    If curCompetitorElement.Attribute("Vehicle") IsNot Nothing AndAlso
                            Not String.IsNullOrEmpty(curCompetitorElement.Attribute("Vehicle").Value) Then

                        Dim vehicleDef As String = curCompetitorElement.Attribute("Vehicle").Value

                        carName = vehicleDef
                    End If


                    ' The car number is used both as the competitor key and as the display number.
                    retArray.Add(New CompetitorMessage(carNumber, carNumber, 1, 0, carClassId, teamName, carName))

                    Dim curDriverElements = curCompetitorElement.Elements().Where(Function(x) x.Name = "Driver")
                    If curDriverElements IsNot Nothing AndAlso curDriverElements.Count > 0 Then
                        For Each curDriver In curDriverElements
                            If ElementHasRequiredAttributes(curDriver, New String() {"ID", "Name"}) Then
                                Dim driverId As String = curDriver.Attribute("ID")

                                Dim driverName As String = NormalizeDriverName(curDriver.Attribute("Name"))
                                ' The final flag is False only for driver ID "1".
                                retArray.Add(New DriverMessage("", driverName, carNumber, True, driverId <> "1"))

                                'Create an entry in the driver name lookup list- This is used to catch the change of driver when a car comes in the pits
                                If Not myCarDictionary(competitorId).DriverIdNameDictionary.ContainsKey(driverId) Then
                                    myCarDictionary(competitorId).DriverIdNameDictionary.Add(driverId, New Driver(driverName))
                                End If
                            End If
                        Next
                    Else
                        ' A competitor with no Driver children gets a single driver named
                        ' "Unknown".
                        retArray.Add(New DriverMessage("", "Unknown", carNumber, True, False))
                    End If
                End If
            Next
        End If

        ' A copy of the class, competitor and driver messages, so they can be replayed for later
        ' parts.
        myEntryList = retArray.GetRange(idxPos, retArray.Count - idxPos)


        Return retArray
    End Function


    ''' <summary>
    ''' Time is in feed seconds. The session time is Time minus the session start, and the local
    ''' time-of-day is Time minus the offset. For example, Time 50000, start 46400 and offset 36000
    ''' give a session time of 3600 and a time-of-day of 14000. Nothing is produced until a start
    ''' time is known.
    ''' </summary>
    Private Function HandlePassingTagMessage(aParentXmlElement As XElement) As List(Of BaseTimingMessage)

        If mySessionStartTime < 0 Then Return Nothing

        If Not ElementHasRequiredAttributes(aParentXmlElement, New String() {"Time", "ID", "Type"}) Then
            Return Nothing
        End If

        Dim secondsFrom1970 As Double = StringFunctions.ParseStringAsDouble(aParentXmlElement.Attribute("Time"))

        If Double.IsNaN(secondsFrom1970) Then
            Return Nothing
        End If

        Dim sessionTime As Double = secondsFrom1970 - mySessionStartTime
        Dim timeOfDayLocal As Double = secondsFrom1970 - myTimeOfDayOffsetSeconds

        Dim retArray As New List(Of BaseTimingMessage)

        ' The heartbeat is added first, so even a passing that goes no further can move the clock
        ' forward.
        AddHeartbeatMessageToListIfValid(eTrackStatus.Message, -1, sessionTime, secondsFrom1970, retArray)

        ' ID holds the competitor ID, which is the myCarDictionary key, even though the variable
        ' is named carNumber.
        Dim carNumber As String = aParentXmlElement.Attribute("ID").Value
        ' Micro sectors whose end line equals this passing's raw Type code.
        Dim microSectorDefinitions = myListOfMicroSectorDefinitions.Where(Function(x) x.SectorEndLine = aParentXmlElement.Attribute("Type").Value)
        Dim sectorId As String = aParentXmlElement.Attribute("Type").Value


        Dim Drivever As XAttribute = aParentXmlElement.Attribute("Driver")

        ' The ID "safety", in any case, only produces safety car messages, one for each micro
        ' sector ending on this Type. With no such micro sector, only the heartbeat is returned.
        ' Outside micro-sector mode, Types 1, 2 and 4 send "3", Type 5 sends "1", Type 6 sends
        ' "2", and Type 3 sends "" with both flags True.
        If carNumber.ToLower = "safety" Then

            'Create a SC sector crossing
            For Each curMicroSector In microSectorDefinitions
                If myUseMicroSectorsAsMainSectors Then
                    retArray.Add(New SafetyCarMessage("SC", curMicroSector.SectorEndLine, sessionTime, timeOfDayLocal, False, False))
                Else

                    Dim status = aParentXmlElement.Attribute("Type")
                    If status = "1" Then
                        retArray.Add(New SafetyCarMessage("SC", "3", sessionTime, timeOfDayLocal, False, False))
                    ElseIf status = "2" Then
                        retArray.Add(New SafetyCarMessage("SC", "3", sessionTime, timeOfDayLocal, False, True))
                    ElseIf status = "3" Then
                        'Here it is really important to send a timing message as the message with text 3 is sent to reset - typically right at the start
                        'when the real message is sent.
                        retArray.Add(New SafetyCarMessage("SC", "", sessionTime, timeOfDayLocal, True, True))
                    ElseIf status = "4" Then
                        retArray.Add(New SafetyCarMessage("SC", "3", sessionTime, timeOfDayLocal, False, False))
                    ElseIf status = "5" Then
                        retArray.Add(New SafetyCarMessage("SC", "1", sessionTime, timeOfDayLocal, False, False))
                    ElseIf status = "6" Then
                        retArray.Add(New SafetyCarMessage("SC", "2", sessionTime, timeOfDayLocal, False, False))
                    End If
                End If

            Next

            Return retArray
        End If

        ' A passing for an unknown competitor returns Nothing, which drops the heartbeat built
        ' above as well.
        If Not myCarDictionary.ContainsKey(carNumber) Then
            Return Nothing
        End If

        Dim curCar = myCarDictionary(carNumber)

        ' The feed manager and the loop crossing both receive the user label, so Type "5" arrives
        ' as I1 and "73" as P3.
        retArray.AddRange(myFeedManager.ProcessExternalLoopCrossing(curCar.Number, ConvertNatSoftDefinitionToUserSectorDefinition(sectorId), mySessionStartTime, timeOfDayLocal))
        retArray.Add(New LoopCrossingMessage(curCar.Number, ConvertNatSoftDefinitionToUserSectorDefinition(sectorId), timeOfDayLocal, sessionTime, sectorId = 1 OrElse sectorId = 2))

        'Create the Clerks timer style sector crossing
        For Each curMicroSector In microSectorDefinitions
            ' In main micro-sector mode, each matching micro sector sends its end code, and the
            ' last definition is flagged. Otherwise the micro sector's name is sent with the time
            ' since the car last crossed its start line. No interval is sent before a first
            ' crossing of that start line.
            If myUseMicroSectorsAsMainSectors Then
                retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, curMicroSector.SectorEndLine, timeOfDayLocal, -1, curMicroSector Is myListOfMicroSectorDefinitions.Last(), sessionTime, False))
            Else
                Dim curTrackLine = curMicroSector.SectorStartLine

                If curCar.TimeLineCrossingTimes.ContainsKey(curTrackLine) AndAlso curCar.TimeLineCrossingTimes(curTrackLine) > 0 Then
                    Dim crossingInterval = timeOfDayLocal - curCar.TimeLineCrossingTimes(curTrackLine)
                    retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, curMicroSector.SectorName, timeOfDayLocal, crossingInterval, False, sessionTime, False))
                End If
            End If

        Next

        ' Types 1 and 2 both end a lap at sector "3", with 2 being the pit-lane control line. Type
        ' 3 is pit in and 4 is pit out. Types 5 and 6 are intermediates, 61 to 64 are curb hops
        ' and 65 to 69 are shortcuts.
        Select Case CType(aParentXmlElement.Attribute("Type"), String)
            Case "1"

                ' In main micro-sector mode, S3 is timed from the car's last Type 6 crossing.
                ' Otherwise the lap-ending sector "3" is sent directly.
                If myUseMicroSectorsAsMainSectors Then
                    Dim sector1Id As String = "6"

                    If curCar.TimeLineCrossingTimes.ContainsKey(sector1Id) AndAlso curCar.TimeLineCrossingTimes(sector1Id) > 0 Then
                        Dim crossingInterval = timeOfDayLocal - curCar.TimeLineCrossingTimes(sector1Id)
                        retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "S3", timeOfDayLocal, crossingInterval, False, sessionTime, False))
                    End If
                Else
                    retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "3", timeOfDayLocal, -1, True, sessionTime, False))
                End If

                ' A crossing counts as a lap in races, and in qualifying once the car has already
                ' crossed, or whenever the pit-out line is not a control line or pit main is
                ' disabled. The lap is ignored for best times under red, or when a track-limit
                ' event happened after it started.
                If mySessionType = eSessionType.Race OrElse
                        (mySessionType = eSessionType.Qualifying AndAlso (curCar.HasCrossedSFLineOnce OrElse Not myControlLineAtPitOut OrElse myPitSfDisabled)) Then
                    'The NOT myControlLineAtPitOut is to take account of the Spa set up at the point of data collecting that did not make qpit out line a control line
                    retArray.Add(New BasicTimeCrossingMessage(curCar.Number, Double.MaxValue, sessionTime, False, False, timeOfDayLocal) With {.IgnoreForBest = myCurrentTrackStatus = eTrackStatus.Red OrElse curCar.LastTrackLimitTime < sessionTime, .TrackLimits = curCar.LastTrackLimitTime < sessionTime, .TrackStatus = GetTrackStatusForCrossing(sessionTime)})
                    ' Cleared after use, so a track-limits mark affects only one lap.
                    curCar.LastTrackLimitTime = Double.MaxValue
                End If
                curCar.HasCrossedSFLineOnce = True

                'Send stint tyres message if the tyre type has changed

                Dim tyresChanged = GetStintTyresMessage(curCar)
                ' GetStintTyresMessage returns a message whenever the car has any tyre type, so
                ' one goes out on every Type 1 crossing of a car with a known tyre.
                If tyresChanged IsNot Nothing Then
                    retArray.Add(tyresChanged)
                End If

                ' The held correction is released only after the lap crossing, so it applies to
                ' the lap just completed.
                If myHeldUpdateMessages.ContainsKey(curCar.Number) AndAlso myHeldUpdateMessages(curCar.Number) IsNot Nothing Then
                    'here we catch the laptime correction message
                    retArray.Add(myHeldUpdateMessages(curCar.Number))
                    myHeldUpdateMessages(curCar.Number) = Nothing
                End If

            ' Pit in is sent here only when the control line is not at pit out and the control
            ' line is used as pit in. Type 3 uses the exact opposite condition, so a car that
            ' crosses both lines gets one pit-in message.
            Case "2" 'going into the pits

                'This bit assumes that this is the point where the car crosses the pit in crossing timeline
                If Not myControlLineAtPitOut AndAlso myUseControlLineAsPitIn Then
                    retArray.Add(New PitInMessage(curCar.Number, sessionTime, timeOfDayLocal))
                    retArray.AddRange(myFeedManager.ProcessExternalLoopCrossing(curCar.Number, "PitIn", mySessionStartTime, timeOfDayLocal))
                End If

                If myUseMicroSectorsAsMainSectors Then
                    Dim sector1Id As String = "6"

                    If curCar.TimeLineCrossingTimes.ContainsKey(sector1Id) AndAlso curCar.TimeLineCrossingTimes(sector1Id) > 0 Then
                        Dim crossingInterval = timeOfDayLocal - curCar.TimeLineCrossingTimes(sector1Id)
                        retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "S3", timeOfDayLocal, crossingInterval, False, sessionTime, False))
                    End If
                Else
                    retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "3", timeOfDayLocal, -1, True, sessionTime, False))
                End If

                If mySessionType = eSessionType.Race OrElse
                        (mySessionType = eSessionType.Qualifying AndAlso (curCar.HasCrossedSFLineOnce OrElse Not myControlLineAtPitOut OrElse myPitSfDisabled)) Then
                    ' Unlike Type 1, this lap is ignored for best times only under red. The
                    ' track-limit mark is neither used nor cleared here.
                    retArray.Add(New BasicTimeCrossingMessage(curCar.Number, Double.MaxValue, sessionTime, True, False, timeOfDayLocal) With {.IgnoreForBest = myCurrentTrackStatus = eTrackStatus.Red, .TrackStatus = GetTrackStatusForCrossing(sessionTime)})

                    ' Pit out is sent here only when both control-line-at-pit-out flags are set.
                    ' Type 4 uses the opposite condition, so exactly one of the two lines sends
                    ' pit out.
                    If myControlLineAtPitOut AndAlso myUseControlLineAsPitOut Then
                        retArray.Add(New PitOutMessage(curCar.Number, sessionTime, -1, timeOfDayLocal))
                        retArray.AddRange(myFeedManager.ProcessExternalLoopCrossing(curCar.Number, "PitOut", mySessionStartTime, timeOfDayLocal))
                    End If
                End If
                curCar.HasCrossedSFLineOnce = True

            ' Sends pit in whenever the Type 2 path does not.
            Case "3"

                'This bit assumes that this is the point where the car crosses the pit in crossing timeline
                If myControlLineAtPitOut OrElse Not myUseControlLineAsPitIn Then
                    retArray.Add(New PitInMessage(curCar.Number, sessionTime, timeOfDayLocal))
                    retArray.AddRange(myFeedManager.ProcessExternalLoopCrossing(curCar.Number, "PitIn", mySessionStartTime, timeOfDayLocal))
                End If

            Case "4"
                ' Sends pit out whenever the Type 2 path does not, then announces the driver named
                ' by the passing's Driver ID if the car knows that ID.
                If Not myControlLineAtPitOut OrElse Not myUseControlLineAsPitOut Then

                    retArray.Add(New PitOutMessage(curCar.Number, sessionTime, -1, timeOfDayLocal))
                    retArray.AddRange(myFeedManager.ProcessExternalLoopCrossing(curCar.Number, "PitOut", mySessionStartTime, timeOfDayLocal))

                    If myCarDictionary.ContainsKey(curCar.Id) AndAlso Drivever IsNot Nothing Then

                        Dim selectedCar = myCarDictionary(curCar.Id)

                        If selectedCar.DriverIdNameDictionary.ContainsKey(Drivever.Value) Then
                            retArray.Add(New DriverMessage("", selectedCar.DriverIdNameDictionary(Drivever.Value).Name, selectedCar.Number, True, Drivever.Value <> "1"))
                        End If
                    End If
                End If

            Case "5"

                ' In main micro-sector mode, S1 is timed from the car's last Type 1 crossing.
                ' Otherwise sector "1" is sent directly.
                If myUseMicroSectorsAsMainSectors Then
                    Dim sector1Id As String = "1"

                    If curCar.TimeLineCrossingTimes.ContainsKey(sector1Id) AndAlso curCar.TimeLineCrossingTimes(sector1Id) > 0 Then
                        Dim crossingInterval = timeOfDayLocal - curCar.TimeLineCrossingTimes(sector1Id)
                        retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "S1", timeOfDayLocal, crossingInterval, False, sessionTime, False))
                    End If
                Else
                    retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "1", timeOfDayLocal, -1, False, sessionTime, False))
                End If

            Case "6"

                ' In main micro-sector mode, S2 is timed from the car's last Type 5 crossing.
                ' Otherwise sector "2" is sent directly.
                If myUseMicroSectorsAsMainSectors Then
                    Dim sector2Id As String = "5"

                    If curCar.TimeLineCrossingTimes.ContainsKey(sector2Id) AndAlso curCar.TimeLineCrossingTimes(sector2Id) > 0 Then
                        Dim crossingInterval = timeOfDayLocal - curCar.TimeLineCrossingTimes(sector2Id)
                        retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "S2", timeOfDayLocal, crossingInterval, False, sessionTime, False))
                    End If
                Else
                    retArray.Add(New AdvSectorTimeLineCrossing(curCar.Number, "2", timeOfDayLocal, -1, False, sessionTime, False))
                End If


            Case "61", "62", "63", "64" ' Curb hop

                ' The turn is the second character of the Type. For example, "63" gives turn "3",
                ' which the curb hop lookup then replaces with its description if it has one.
                Dim turnId As String = CType(aParentXmlElement.Attribute("Type"), String)(1)
                If myCurbHopLookUp.ContainsKey(turnId) Then
                    turnId = myCurbHopLookUp(turnId)
                End If

                retArray.Add(New GeneralRaceControlMessage($"Curb hop car {curCar.Number} turn {turnId}", sessionTime, timeOfDayLocal))
                retArray.Add(New TrackLimitsWarningMessage(curCar.Number, sessionTime, timeOfDayLocal, turnId, "Curb hop", ""))
                ' Only qualifying marks the car, so the next Type 1 lap is flagged for track
                ' limits.
                If mySessionType = eSessionType.Qualifying Then
                    curCar.LastTrackLimitTime = sessionTime
                End If

            Case "65", "66", "67", "68", "69" ' Shortcut


                ' The second character minus 4 gives the turn. For example, "65" gives turn 1 and
                ' "69" gives turn 5, which is then looked up like a curb hop.
                Dim turnIdInt As Integer = Integer.Parse(CType(aParentXmlElement.Attribute("Type"), String)(1))
                Dim turnId = (turnIdInt - 4).ToString

                If myShortCutLookUp.ContainsKey(turnId) Then
                    turnId = myShortCutLookUp(turnId)
                End If

                retArray.Add(New GeneralRaceControlMessage($"Shortcut car {curCar.Number} turn {turnId}", sessionTime, timeOfDayLocal))
                retArray.Add(New TrackLimitsWarningMessage(curCar.Number, sessionTime, timeOfDayLocal, turnId, "Shortcut", ""))

                If mySessionType = eSessionType.Qualifying Then
                    curCar.LastTrackLimitTime = sessionTime
                End If


        End Select

        ' The crossing time is stored last, so the intervals above were measured from the previous
        ' crossing and not from this one.
        If Not curCar.TimeLineCrossingTimes.ContainsKey(sectorId) Then
            curCar.TimeLineCrossingTimes.Add(sectorId, -1)
        End If
        curCar.TimeLineCrossingTimes(sectorId) = timeOfDayLocal


        Return retArray

    End Function

    ''' <summary>
    ''' Comp is the competitor ID and Driv the driver ID. Positions are only recorded here; they
    ''' reach the output through status messages after a part change. Each child element can send
    ''' driver, speed trap and tyre messages and can update the held lap correction.
    ''' </summary>
    Private Function HandleLeaderBoardMessage(aParentXmlElement As XElement) As List(Of BaseTimingMessage)
        Dim retArray As New List(Of BaseTimingMessage)

        For Each curCarLeaderBoard As XElement In aParentXmlElement.Elements()

            If ElementHasRequiredAttributes(curCarLeaderBoard, New String() {"Comp", "Driv"}) Then
                Dim carNumber As String = curCarLeaderBoard.Attribute("Comp").Value
                Dim driverId As String = curCarLeaderBoard.Attribute("Driv").Value

                If myCarDictionary.ContainsKey(carNumber) Then

                    Dim curCar = myCarDictionary(carNumber)
                    Dim curDriver As Driver = Nothing
                    If curCar.DriverIdNameDictionary.ContainsKey(driverId) Then
                        curDriver = curCar.DriverIdNameDictionary(driverId)
                        ' Sends the car's current driver on every leaderboard row that names a
                        ' known driver ID.
                        retArray.Add(New DriverMessage("", curDriver.Name, curCar.Number, True, driverId <> 1))
                    End If

                    If ElementHasRequiredAttributes(curCarLeaderBoard, New String() {"Pos"}) Then
                        Dim positionVal As String = curCarLeaderBoard.Attribute("Pos").Value

                        Dim textPosition As Integer = -1

                        If Integer.TryParse(positionVal, textPosition) Then
                            'The work below is to track changes in position and send position changed when the positions have changed
                            'as the natsoft feed does not generate loop crossings when the relative position of two cars change
                            myCarPositionDictionary(textPosition) = curCar.Number
                        End If

                    End If
                    ' Each child element holds one set of statistics. Values it does not carry
                    ' stay at -1.
                    For Each carStat As XElement In curCarLeaderBoard.Elements

                        'These messages should be accumulated and sent when they change.
                        'When the timing system receives them it should sort out where they go.

                        Dim LapsCompleted As Integer = -1
                        Dim bestLapTime As Double = -1
                        Dim bestLap As Integer = -1

                        If ElementHasRequiredAttributes(carStat, New String() {"LastLap"}) Then
                            If Not Integer.TryParse(carStat.Attribute("LastLap").Value, LapsCompleted) Then
                                LapsCompleted = -1
                            End If
                        End If

                        If ElementHasRequiredAttributes(carStat, New String() {"FastTime"}) Then
                            bestLapTime = StringFunctions.ParseStringAsDouble(carStat.Attribute("FastTime").Value)
                            If Double.IsNaN(bestLapTime) Then
                                bestLapTime = -1
                            End If
                        End If

                        If ElementHasRequiredAttributes(carStat, New String() {"FastLap"}) Then
                            If Not Integer.TryParse(carStat.Attribute("FastLap").Value, bestLap) Then
                                bestLap = -1
                            End If
                        End If

                        ' Creates the car's slot, so the Type 1 crossing can check it without a
                        ' missing key.
                        If Not myHeldUpdateMessages.ContainsKey(curCar.Number) Then
                            myHeldUpdateMessages.Add(curCar.Number, Nothing)
                        End If


                        ' In qualifying without the control line at pit out, every value goes up
                        ' by one. For example, LastLap 5 with FastLap 3 becomes 6 with 4, and a
                        ' missing LastLap (-1) becomes 0.
                        If mySessionType = eSessionType.Qualifying AndAlso Not myControlLineAtPitOut Then
                            ' This code is to take account of a feed quirk with Spa on 2 June 2017 when the online feed and Transponder D feed were different as the Transponder A feed just did not 
                            'alter the lap number for crossing of the pit in line
                            LapsCompleted += 1
                            If bestLap <> -1 Then bestLap += 1
                        End If

                        ' A correction is held only once more than one lap is done, and only when
                        ' corrections are not being ignored. Multi-part events send lap -1, so
                        ' only the best time and lap are corrected. A later row replaces a
                        ' correction that has not been released yet.
                        If LapsCompleted > 1 And Not myIgnoreLapTimeCorrectionMessages Then

                            If myIsMultiPartEvent <> eMultiPartMode.N Then
                                LapsCompleted = -1
                            End If

                            myHeldUpdateMessages(curCar.Number) = New LaptimeResultsUpdateMessage(curCar.Number, LapsCompleted, -1, bestLapTime, bestLap, -1)
                        End If

                        If curDriver IsNot Nothing Then

                            Dim liveMeetingPointAttr = carStat.Attribute("LivePointsMeeting")
                            Dim livePointsInMeet As Integer

                            ' Live points replace this race's points. The total is recalculated
                            ' only when the points before the race are known; for example, 100
                            ' before and 12 live gives 112.
                            If liveMeetingPointAttr IsNot Nothing AndAlso Integer.TryParse(liveMeetingPointAttr.Value, livePointsInMeet) Then
                                curDriver.ChampionshipPointsThisRace = livePointsInMeet
                                If curDriver.ChampionshipPointsBefore <> Integer.MaxValue Then
                                    curDriver.ChampionshipPointsTotal = curDriver.ChampionshipPointsBefore + curDriver.ChampionshipPointsThisRace
                                End If
                            End If

                        End If

                        If ElementHasRequiredAttributes(carStat, New String() {"SpeedTrap"}) Then
                            Dim newSpeedTrapVal = StringFunctions.ParseStringAsDouble(carStat.Attribute("SpeedTrap").Value)
                            If Not Double.IsNaN(newSpeedTrapVal) AndAlso newSpeedTrapVal > 0 Then
                                ' The speed is reported on the "Spd" trap, which
                                ' CreateDefault3SectorTrack always declares.
                                retArray.Add(New SpeedTrapCrossingMessage(curCar.Number, "Spd", newSpeedTrapVal, -1, -1, Double.MaxValue, True))
                            End If
                        End If

                        If ElementHasRequiredAttributes(carStat, New String() {"TyreType"}) Then
                            Dim newTyreName = carStat.Attribute("TyreType").Value
                            If Not String.IsNullOrEmpty(newTyreName) Then
                                curCar.TyreType = newTyreName
                                Dim tyresChanged = GetStintTyresMessage(curCar)
                                If tyresChanged IsNot Nothing Then
                                    retArray.Add(tyresChanged)
                                End If
                            End If
                        End If
                    Next

                End If

            End If
        Next

        Return retArray
    End Function

    ''' <summary>
    ''' Uses the car's one tyre type for all four positions. It returns Nothing only while the tyre
    ''' type is empty.
    ''' </summary>
    Private Function GetStintTyresMessage(carItem As Car) As StintTyresMessage
        If String.IsNullOrEmpty(carItem.TyreType) Then Return Nothing

        Dim stintTyreDefinition As New StintTyre(carItem.TyreType, carItem.TyreType, True)

        Dim stintTyre As New StintTyreSet(stintTyreDefinition, stintTyreDefinition, stintTyreDefinition, stintTyreDefinition)

        Return New StintTyresMessage(carItem.Number, stintTyre)
    End Function


    ''' <summary>
    ''' A numeric RedStopTime replaces the seconds added to the session. A TOD produces a heartbeat,
    ''' and Count is passed on as the time remaining only when it is not above the last one. For
    ''' example, counts 600, 590 and 595 give 600, 590, then -1.
    ''' </summary>
    Private Function HandleCountersMessage(aParentXmlElement As XElement) As List(Of BaseTimingMessage)
        Dim retArray As New List(Of BaseTimingMessage)

        'Get the gain time and add to the session length
        If ElementHasRequiredAttributes(aParentXmlElement, New String() {"RedStopTime"}) Then
            Dim gainTimeSeconds As Double = StringFunctions.ParseStringAsDouble(aParentXmlElement.Attribute("RedStopTime").Value)
            If Not Double.IsNaN(gainTimeSeconds) Then
                mySecondsToAddToSession = gainTimeSeconds
            End If
        End If

        If ElementHasRequiredAttributes(aParentXmlElement, New String() {"TOD"}) Then
            Dim secondsFrom1970 As Double = StringFunctions.ParseStringAsDouble(aParentXmlElement.Attribute("TOD").Value)
            If Double.IsNaN(secondsFrom1970) Then Return retArray

            Dim sessionTime As Double = secondsFrom1970 - mySessionStartTime
            Dim rotation As Double = -1
            If ElementHasRequiredAttributes(aParentXmlElement, New String() {"Count"}) Then
                Dim timeLeft As Double = StringFunctions.ParseStringAsDouble(aParentXmlElement.Attribute("Count").Value)

                If Not Double.IsNaN(timeLeft) AndAlso timeLeft <= myLastTimeRemaining Then
                    rotation = timeLeft
                    myLastTimeRemaining = timeLeft
                End If
            End If

            AddHeartbeatMessageToListIfValid(eTrackStatus.Message, rotation, sessionTime, secondsFrom1970, retArray)
        End If

        Return retArray
    End Function

    ''' <summary>
    ''' Sends the Control text as a race-control message. An empty Control gives an empty list, and
    ''' a TOD that is not numeric gives Nothing.
    ''' </summary>
    Private Function HandleRaceControlMessage(aParentXmlElement As XElement) As List(Of BaseTimingMessage)
        Dim retArray As New List(Of BaseTimingMessage)

        If ElementHasRequiredAttributes(aParentXmlElement, New String() {"Control", "TOD"}) Then
            Dim controlName = aParentXmlElement.Attribute("Control").Value
            If controlName <> "" Then
                Dim secondsFrom1970 As Double = StringFunctions.ParseStringAsDouble(aParentXmlElement.Attribute("TOD"))
                If Double.IsNaN(secondsFrom1970) Then Return Nothing

                Dim sessionTime As Double = secondsFrom1970 - mySessionStartTime
                retArray.Add(New GeneralRaceControlMessage(controlName, sessionTime))
            End If
        End If

        Return retArray

    End Function

    ''' <summary>
    ''' Returns False as soon as any named attribute is missing or empty.
    ''' </summary>
    Private Function ElementHasRequiredAttributes(anElement As XElement, aFields As String()) As Object 'Boolean

        For Each curField In aFields
            If anElement.Attribute(curField) Is Nothing Then Return False
            If String.IsNullOrEmpty(anElement.Attribute(curField).Value) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' The first "green" while the start is unknown sets the start to that status time and asks for
    ''' a new session message. Green, yellow, red and checkered update the status history, while
    ''' other values are sent only as heartbeat status. A change of PartNumber in a multi-part event
    ''' starts the new part. Every status then sends a heartbeat and all positions to send.
    ''' </summary>
    Private Function HandleStatusMessage(root As XElement, timeOfRawMessage As DateTime) As List(Of BaseTimingMessage)

        Dim timeSpan As XAttribute = root.Attribute("Time")
        Dim statusAttribute As XAttribute = root.Attribute("Status")
        Dim partNumberAttribute As XAttribute = root.Attribute("PartNumber")
        Dim retList As New List(Of BaseTimingMessage)

        If timeSpan Is Nothing OrElse statusAttribute Is Nothing Then Return Nothing

        Dim newTime As String = timeSpan.Value
        Dim newStatus As String = statusAttribute.Value

        If String.IsNullOrEmpty(newTime) OrElse String.IsNullOrEmpty(newStatus) Then
            Return Nothing
        End If

        Dim secondsFrom1970 As Double = StringFunctions.ParseStringAsDouble(newTime)
        If Double.IsNaN(secondsFrom1970) Then
            Return Nothing
        End If

        newStatus = newStatus.ToLower()

        Dim CreateNewSession As Boolean = False
        If newStatus = "green" AndAlso mySessionStartTime = -1 Then
            mySessionStartTime = secondsFrom1970
            CreateNewSession = True
        End If

        Dim trackStatus As eTrackStatus = eTrackStatus.Message

        Select Case newStatus
            Case "green"
                trackStatus = eTrackStatus.Green
            Case "yellow"
                trackStatus = eTrackStatus.Yellow
            Case "red"
                trackStatus = eTrackStatus.Red
            Case "checkered"
                trackStatus = eTrackStatus.Chequered

        End Select

        ' On the first green this is 0, because the start has just been set to the same time.
        Dim sessionTime As Double = secondsFrom1970 - mySessionStartTime


        If trackStatus <> eTrackStatus.Message Then
            UpdateTrackStatus(trackStatus, sessionTime)
        End If

        Dim partNumber As Integer = 1
        ' A new part needs a multi-part event, a PartNumber that parses, and a number different
        ' from the current part.
        If partNumberAttribute IsNot Nothing AndAlso
           myIsMultiPartEvent <> eMultiPartMode.N AndAlso
           Integer.TryParse(partNumberAttribute.Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, partNumber) AndAlso
           myCurrentSessionPart <> partNumber Then

            myCurrentSessionPart = partNumber

            ' The P loops are lost here, so the next track message only has the loops
            ' CreateDefault3SectorTrack adds, until another Track element arrives.
            myTrackLoops = New List(Of LoopInfo)
            PopulatePositionsToSendDictionary(myCurrentSessionPart)

            If myRaceLengthMode = eRaceLengthMode.ByTimePlusOneLap OrElse myRaceLengthMode = eRaceLengthMode.ByTime Then
                ' A timed part runs for the original length from now. For example, a session time
                ' of 1800 and an original length of 1200 give 3000.
                mySessionLengthSeconds = sessionTime + mySessionOriginalLengthSeconds
                CreateNewSession = True
                myLastTimeRemaining = Double.MaxValue
            End If


            ' Non-race parts become separate sessions. Car crossing state, the feed manager and
            ' held corrections are cleared, then the event, session, track and entry messages are
            ' sent again. Race parts only get a reset message that does not create a new session.
            If IsMultiPartQuali() Then
                For Each autoCar In myCarDictionary.Values
                    autoCar.HasCrossedSFLineOnce = False
                    autoCar.TimeLineCrossingTimes.Clear()
                    autoCar.LastTrackLimitTime = Double.MaxValue
                Next
                myFeedManager.Reset()
                myHeldUpdateMessages.Clear()

                myCurrentSessionName = GetSessionNamePart(myCurrentSessionPart)

                'Create a new session for this part session
                CreateNewSession = False
                retList.Add(New EventMessage(myCurrentSessionName, timeOfRawMessage))
                retList.Add(GetSessionInfoMessage(timeOfRawMessage))
                retList.Add(CreateDefault3SectorTrack)

                retList.AddRange(myEntryList)
                If Not String.IsNullOrEmpty(myNewMessageRaw) Then
                    ' The restamped New XML is sent on as a raw frame built the same way the feed
                    ' frames its messages. It is not parsed again here.
                    retList.Add(BuildRawMessage(StampPartInNewMessage(myNewMessageRaw, myCurrentSessionPart)))
                End If
            Else
                retList.Add(New SessionResetUpdateMessage(timeOfRawMessage) With {.CreateNewSession = False})
            End If


        End If

        If CreateNewSession Then
            retList.Add(GetSessionInfoMessage(timeOfRawMessage))
        End If

        ' While the start is still unknown, everything built above is dropped.
        If mySessionStartTime < 0 Then
            Return Nothing
        End If

        AddHeartbeatMessageToListIfValid(trackStatus, -1, sessionTime, secondsFrom1970, retList)


        ' All positions to send go out again on every status message, not only when they change.
        For Each curCarPositionOrPair In myCarPositionToSendDictionary

            retList.Add(New PositionUpdateMessage(curCarPositionOrPair.Value, curCarPositionOrPair.Key, curCarPositionOrPair.Key, True))

        Next

        Return retList
    End Function

    ''' <summary>
    ''' The session time of the last heartbeat that was accepted.
    ''' </summary>
    Private myLastSessionTime As Double = 0

    Private Sub AddHeartbeatMessageToListIfValid(trackStatus As eTrackStatus, timeRemaining As Double, sessionTime As Double, timeOfDayLocal As Double, retList As List(Of BaseTimingMessage))

        ' A heartbeat passes if time has not gone back, or if it jumped by five seconds or more in
        ' either direction. For example, with 100 last accepted, 99 is rejected while 94 and 101
        ' pass.
        If sessionTime >= myLastSessionTime OrElse Math.Abs(sessionTime - myLastSessionTime) >= 5 Then
            myLastSessionTime = sessionTime
            ' Callers pass the raw feed time, so one subtraction of the offset gives the
            ' time-of-day that is sent.
            Dim timeOfDayUtc As Double = timeOfDayLocal - myTimeOfDayOffsetSeconds
            retList.Add(New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(trackStatus, -1, timeRemaining, sessionTime, timeOfDayUtc, Double.MaxValue, Double.MaxValue, mySecondsToAddToSession))
        End If
    End Sub

    ''' <summary>
    ''' Builds the same session info as the New handler, using the current name, type and length.
    ''' Callers here pass only the message time, so laps and red maximum are Nothing.
    ''' </summary>
    Private Function GetSessionInfoMessage(timeOfRawMessage As DateTime, Optional numberOfLaps As Integer? = Nothing, Optional redMaxSeconds As Double? = Nothing) As GalveZa.Core.Definitions.Communication.Messages.SessionInfoMessage

        Dim sessionStart As Double? = Nothing
        If mySessionStartTime > 0 Then
            sessionStart = mySessionStartTime - myTimeOfDayOffsetSeconds
        End If
        Return New GalveZa.Core.Definitions.Communication.Messages.SessionInfoMessage(myCurrentSessionName, myCurrentSessionName, mySessionType, Me, timeOfRawMessage, numberOfLaps, mySessionLengthSeconds, myRaceLengthMode) With {
            .UTCOffset = myTimeOfDayOffsetSeconds / 3600.0,
            .RedMaxSeconds = redMaxSeconds,
            .SessionTimeOfDayMode = eSessionTimeOfDayMode.SessionDurationOnly,
            .SessionStartTime = sessionStart,
            .TimeCertainTimeOfDay = myTimeCertainTimeOfDay}
    End Function


    ''' <summary>
    ''' True for practice and qualifying parts of a multi-part event. Race parts keep one session.
    ''' </summary>
    Private Function IsMultiPartQuali() As Boolean

        Return myIsMultiPartEvent <> eMultiPartMode.N AndAlso (mySessionType <> eSessionType.Race)

    End Function

    ''' <summary>
    ''' Removes the first PartNumber attribute, with its leading whitespace, then inserts the new
    ''' one right after the first "&lt;New", ignoring case. For example, &lt;New PartNumber="1"
    ''' A="x"&gt; with part 2 becomes &lt;New PartNumber="2" A="x"&gt;.
    ''' </summary>
    Private Shared Function StampPartInNewMessage(raw As String, part As Integer) As String
        If String.IsNullOrEmpty(raw) Then Return raw
        Dim stripped = New System.Text.RegularExpressions.Regex("\s+PartNumber=""[^""]*""", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(raw, "", 1)
        Return New System.Text.RegularExpressions.Regex("<New\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(stripped, "<New PartNumber=""" & part.ToString() & """", 1)
    End Function

    ''' <summary>
    ''' Uses the feed's own frame format. For example, "&lt;a/&gt;" becomes inner "==&lt;a/&gt;" (6
    ''' characters) and then "!@#00006==&lt;a/&gt;".
    ''' </summary>
    Private Shared Function BuildRawMessage(payload As String) As RawTextMessage
        Dim inner As String = "==" & payload
        Return New RawTextMessage("!@#" & inner.Length.ToString().PadLeft(5, "0"c) & inner)
    End Function

    ''' <summary>
    ''' Falls back to the current name when no event name has been recorded.
    ''' </summary>
    Private Function GetSessionNamePart(part As Integer) As String
        If String.IsNullOrEmpty(myOriginalSessionName) Then Return myCurrentSessionName
        Return myOriginalSessionName & " - Part " & part.ToString()
    End Function

    ''' <summary>
    ''' Keeps only the positions beyond the drop threshold. Y drops 20 in part 2 and 10 otherwise, R
    ''' drops myMultiPartDrop, and N drops 10. For example, in R mode with a drop of 15, positions
    ''' 16 to 20 of 20 are kept.
    ''' </summary>
    Private Sub PopulatePositionsToSendDictionary(part As Integer)
        Dim lastPosToIgnore As Integer = 10

        myCarPositionToSendDictionary.Clear()

        If myIsMultiPartEvent = eMultiPartMode.Y Then
            'On a part y session remove the first 10 sets of results and on part three remove the first 20 sets of results

            If part = 2 Then
                lastPosToIgnore = 20
            ElseIf part = 3 Then
                lastPosToIgnore = 10
            End If
        ElseIf myIsMultiPartEvent = eMultiPartMode.R Then
            lastPosToIgnore = myMultiPartDrop
        End If

        For Each curCarPositionOrPair In myCarPositionDictionary
            If curCarPositionOrPair.Key > lastPosToIgnore Then
                myCarPositionToSendDictionary(curCarPositionOrPair.Key) = curCarPositionOrPair.Value
            End If
        Next
    End Sub


    ''' <summary>
    ''' Builds the layout in one of two ways. By default, S1 runs from "3" to "1", S2 from "1" to
    ''' "2" and S3 from "2" to "3", with micro sectors hidden. In main micro-sector mode the micro
    ''' sectors are shown and hidden S1 to S3 sectors are kept. Speed traps are "Spd" plus the feed
    ''' manager's. Feed manager sectors are hidden unless a sector with that name is already hidden.
    ''' </summary>
    Protected Overridable Function CreateDefault3SectorTrack() As AdvTrackInformationMessage

        Dim S1Id As String = "Spd"

        Dim sectors As New List(Of SectorInfo)
        Dim sectorsToHide As New List(Of SectorInfo)
        If myUseMicroSectorsAsMainSectors Then

            For idx As Integer = 0 To myListOfMicroSectorDefinitions.Count - 1
                Dim curMicroSectorDef = myListOfMicroSectorDefinitions(idx)

                ' The first micro sector is flagged by idx = 0 and the last by the final index,
                ' which is how the lap start and end are marked.
                sectors.Add(New SectorInfo(curMicroSectorDef.SectorName, curMicroSectorDef.SectorStartLine, curMicroSectorDef.SectorEndLine, 1000.0, idx = myListOfMicroSectorDefinitions.Count - 1, idx = 0))
            Next

            'The majority of syustems will need S1, S2 and S3 sectors to make sure that we can sum to time all the laps.
            Dim sector1 As New SectorInfo("S1", "S1", "S1", 1000, True, True)
            Dim sector2 As New SectorInfo("S2", "S2", "S2", 1000, True, True)
            Dim sector3 As New SectorInfo("S3", "S3", "S3", 1000, True, True)

            sectorsToHide.Add(sector1)
            sectorsToHide.Add(sector2)
            sectorsToHide.Add(sector3)

        Else
            ' The lap boundary is "3", which is what Type 1 and Type 2 passings send as the
            ' lap-ending sector.
            Dim sector1 As New SectorInfo("S1", "3", "1", 1000, False, True)
            Dim sector2 As New SectorInfo("S2", "1", "2", 1000, False, False)
            Dim sector3 As New SectorInfo("S3", "2", "3", 1000, True, False)


            sectors.Add(sector1)
            sectors.Add(sector2)
            sectors.Add(sector3)

            For Each curMicroSector In myListOfMicroSectorDefinitions
                ' Hidden micro sectors use their name for both lines, matching the names sent by
                ' the interval crossings in HandlePassingTagMessage.
                sectorsToHide.Add(New SectorInfo(curMicroSector.SectorName, curMicroSector.SectorName, curMicroSector.SectorName, 2, True, True))
            Next
        End If


        Dim virtualSectorList As New List(Of SectorInfo)
        Dim displayOnlySectorList As New List(Of SectorInfo)

        Dim speedTraps As New List(Of SpeedTrapInfo)

        'This list of the speed traps returned by the natsoft rucord the speed trap reports.
        'These should be reported in a displays
        'Ideally as this is a new more complex aggregation of all the speed traps we get then
        'we should use the name field here to build up the new field and send the actuall speed
        'trap messages.

        speedTraps.Add(New SpeedTrapInfo(S1Id, 0))
        For Each curItem In myFeedManager.GetSpeedTraps
            speedTraps.Add(curItem)
        Next

        For Each curSectorInfo In myFeedManager.GetSectors
            If Not sectorsToHide.Any(Function(x) x.SectorName = curSectorInfo.SectorName) Then
                sectorsToHide.Add(curSectorInfo)
            End If
        Next


        ' The standard loops are added once each by name, with the current count as the index, so
        ' calling this repeatedly does not duplicate them.
        If Not myTrackLoops.Any(Function(x) x.Name = "I1") Then
            myTrackLoops.Add(New LoopInfo("I1", -1, myTrackLoops.Count, TrackDefinition.eLoopType.Intermediate))
        End If

        If Not myTrackLoops.Any(Function(x) x.Name = "I2") Then
            myTrackLoops.Add(New LoopInfo("I2", -1, myTrackLoops.Count, TrackDefinition.eLoopType.Intermediate))
        End If

        If Not myTrackLoops.Any(Function(x) x.Name = "I3") Then
            myTrackLoops.Add(New LoopInfo("I3", -1, myTrackLoops.Count, TrackDefinition.eLoopType.MiniSector))
        End If

        If Not myTrackLoops.Any(Function(x) x.Name = "PitIn") Then
            myTrackLoops.Add(New LoopInfo("PitIn", -1, myTrackLoops.Count, TrackDefinition.eLoopType.PitEntry))
        End If

        If Not myTrackLoops.Any(Function(x) x.Name = "PitOut") Then
            myTrackLoops.Add(New LoopInfo("PitOut", -1, myTrackLoops.Count, TrackDefinition.eLoopType.PitExit))
        End If


        ' The track length is 1000 per sector and the lap ends at the last sector's end line. For
        ' example, three default sectors give 3000 and "3".
        Return New AdvTrackInformationMessage(sectors,
                                           virtualSectorList,
                                           displayOnlySectorList,
                                           speedTraps,
                                           sectorsToHide, myTrackLoops, "Natsoft XML Feed Track", 1000 * sectors.Count, sectors.Count, sectors.Last.EndTimeLine, False)

    End Function

    ''' <summary>
    ''' Parses Natsoft time values in UK local time. Only supports HHmm format.
    ''' </summary>
    Private Shared Function TryParseNatSoftHHmm(value As String, ByRef result As TimeSpan) As Boolean
        ' Accepts only three or four digits, padded on the left to four. For example, "930"
        ' becomes "0930", which is 9:30. "2460", "12345" and any text with a non-digit fail and
        ' leave the result at zero.
        result = TimeSpan.Zero

        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If

        Dim input As String = value.Trim()

        For Each ch As Char In input
            If Not Char.IsDigit(ch) Then
                Return False
            End If
        Next

        If input.Length <> 3 AndAlso input.Length <> 4 Then
            Return False
        End If

        input = input.PadLeft(4, "0"c)

        Dim parsed As DateTime
        If Not DateTime.TryParseExact(input, "HHmm", CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
            Return False
        End If

        ' Natsoft scripts use UK local time (GMTHours/GMTMinutes offset is applied elsewhere).
        result = New TimeSpan(parsed.Hour, parsed.Minute, 0)
        Return True
    End Function

End Class
