' Turns XML documents from a timing team stream into timing messages. ProcessIndividualString
' sends session, pass and smsg elements to handlers, which build event, track, roster, lap,
' sector, speed, pit, status and race-control messages. A session element has to come before
' passes make sense, because it rebuilds the loop, section and speed-sector lists and sets the
' session start; pass handling uses these to match loops and compute elapsed time. Enrolled cars
' stay in an instance list, so passes can map an entry id to a car number and resolve driver
' changes. The last pass timestamp is shared by all instances and shapes the requests that
' ListOfConnectionMessages builds.
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml.Linq

''' <summary>
''' Holds per-instance parse state that the handlers read and rebuild: loops, sections, speed
''' sectors, session start, cars and the feed manager. Derived classes supply only the database
''' stream parsing.
''' </summary>
Public MustInherit Class TimeServiceTeamStreamBase
    Implements IDatabaseReplayTSMessageParser

#Region "Constructors"

    ''' <summary>
    ''' Reads the recognised keys from the additional connection information, matching keys
    ''' case-insensitively and ignoring unknown keys. With no options, only the feed manager and
    ''' interface id are set, and the feed manager is never initialised.
    ''' </summary>
    Public Sub New(ByVal aConnectionOptions As CommunicationInterfaceOptions, ByVal InterfaceID As Guid)
        myFeedManager = New BaseDoubleFeedManager
        myInterfaceID = InterfaceID
        If aConnectionOptions IsNot Nothing Then
            myConnectionOptions = aConnectionOptions
            For Each aKVP As KeyValuePair(Of String, String) In myConnectionOptions.AdditionalConnectionInformation
                Select Case aKVP.Key.ToLower
                    Case "key"
                        myKey = aKVP.Value
                    ' A value of exactly "1" clears the shared last pass timestamp, so the next
                    ' ListOfConnectionMessages call requests data from the start instead of from
                    ' the last pass. Any other value changes nothing.
                    Case "resetscoreboard"
                        Select Case aKVP.Value
                            Case "1"
                                myLastPassTimestamp = ""
                        End Select
                    Case "allow refresh"
                        ' Refresh stays enabled for a missing value or for anything other than
                        ' "no" or "false" in any casing. For example "No" or "FALSE" turns it off,
                        ' while "0" leaves it on.
                        If aKVP.Value Is Nothing OrElse aKVP.Value.ToLower <> "no" AndAlso aKVP.Value.ToLower <> "false" Then
                        Else
                            _allowRefresh = False
                        End If
                    Case "utc offset"
                        ' An unparsable offset gives NaN and keeps the previous offset, which is 0
                        ' by default.
                        Dim val As Double = StringFunctions.ParseStringAsDouble(aKVP.Value)
                        If Not Double.IsNaN(val) Then
                            myUTCOffsetHours = val
                        End If
                End Select
            Next
            ' Runs only when options were supplied.
            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub

#End Region

#Region "Properties"

    Protected myConnectionOptions As CommunicationInterfaceOptions = Nothing
    ''' <summary>
    ''' Set from the "key" connection option and left empty when that option is absent.
    ''' </summary>
    Protected myKey As String = ""

    ''' <summary>
    ''' When False, the first connection request asks for session, screen messages and passes
    ''' separately instead of everything, and large batches are not wrapped in bulk-processing
    ''' markers.
    ''' </summary>
    Protected _allowRefresh As Boolean = True

#End Region

    ''' <summary>
    ''' Multiplied by 3600 and subtracted from Unix-based timestamps to give the time-of-day and
    ''' session-start values sent downstream. For example, 2 hours removes 7200.
    ''' </summary>
    Protected myUTCOffsetHours As Double = 0
    ''' <summary>
    ''' Rebuilt on each session element; passes are matched against these by loop name.
    ''' </summary>
    Private myListOfLoops As New List(Of TrackLoop)
    ''' <summary>
    ''' Kept in arrival order; a pass on the end loop of the last entry is treated as a start/finish
    ''' crossing.
    ''' </summary>
    Private myListOfSections As New List(Of TrackSection)
    ''' <summary>
    ''' Speed traps from the session, filtered by type. A pass whose loop id equals a trap's end
    ''' line can yield a speed message.
    ''' </summary>
    Private myListOfSpeedSectors As New List(Of SectorInfo)
    ''' <summary>
    ''' MinValue means not yet known. It is set from the first session start element that parses and
    ''' is moved by a session-start status pass.
    ''' </summary>
    Private mySessionStartTime As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Session elements do not clear this list, so cars and their drivers build up for the life of
    ''' the instance.
    ''' </summary>
    Private myListOfCars As New List(Of Car)
    ''' <summary>
    ''' Reset on each session element and fed every loop and sector crossing; it adds extra speed
    ''' traps and sectors to the track message.
    ''' </summary>
    Protected myFeedManager As BaseDoubleFeedManager
    Protected myInterfaceID As Guid

    Public MustOverride Function ProcessDatabaseStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream

    ''' <summary>
    ''' Shared by every instance: the raw ms text of the last pass whose ms parsed. Connection
    ''' requests use it to resume passes, and building those requests clears it.
    ''' </summary>
    Protected Shared myLastPassTimestamp As String = ""
    Private Shared logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

#Region "Public Methods"

    ''' <summary>
    ''' Builds the request strings to send on connecting. After a pass with ms text "90500", the
    ''' result is session, screenmessages and "&lt;pass&gt;90500&lt;/pass&gt;"; with no stored
    ''' timestamp and refresh allowed, it is just "&lt;all/&gt;". The timestamp is cleared
    ''' afterwards, so a second call with no pass in between falls back to the no-timestamp
    ''' requests.
    ''' </summary>
    Public Function ListOfConnectionMessages() As List(Of SendDataToServerEventArgs)
        Dim ReturnList As New List(Of SendDataToServerEventArgs)
        If myLastPassTimestamp = "" Then
            If _allowRefresh Then
                ReturnList.Add(New SendDataToServerEventArgs("<all/>"))
            Else
                ReturnList.Add(New SendDataToServerEventArgs("<session/>"))
                ReturnList.Add(New SendDataToServerEventArgs("<screenmessages/>"))
                ReturnList.Add(New SendDataToServerEventArgs("<pass/>"))
            End If
        Else
            ReturnList.Add(New SendDataToServerEventArgs("<session/>"))
            ReturnList.Add(New SendDataToServerEventArgs("<screenmessages/>"))
            ReturnList.Add(New SendDataToServerEventArgs("<pass>" & myLastPassTimestamp & "</pass>"))
        End If
        myLastPassTimestamp = ""
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns the index of the first BasicTimeCrossingMessage so a replay can skip what comes
    ''' before it. An empty list, or one without such a message, gives 0, meaning the start.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(ByVal completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        For i As Integer = 0 To completeMessageList.Count - 1
            If TypeOf completeMessageList(i) Is BasicTimeCrossingMessage Then
                Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing, so this parser supplies no initialization messages.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Public ReadOnly Property TimeoutLength As Integer
        Get
            Return 40000
        End Get
    End Property

    ''' <summary>
    ''' A case-sensitive prefix test, so "auth denied" in lower case does not match.
    ''' </summary>
    Public Function IsAuthDenied(ByVal streamData As String) As Boolean
        Return streamData.StartsWith("AUTH DENIED")
    End Function

    ''' <summary>
    ''' Parses one XML document and collects messages from each direct child of the root in document
    ''' order. A null result from a handler adds nothing, and element names other than the handled
    ''' ones are ignored. messageTime is used only for session elements. Any exception, including
    ''' malformed XML, is logged and turns the whole document into an empty array rather than
    ''' Nothing.
    ''' </summary>
    Public Function ProcessIndividualString(ByVal aString As String, ByVal messageTime As Date) As BaseTimingMessage()
        Try
            Dim TeamStreamDoc As XDocument = XDocument.Parse(aString)
            Dim ListOfReturnMessages As New List(Of BaseTimingMessage)

            For Each aXElem As XElement In TeamStreamDoc.Root.Elements
                Select Case aXElem.Name.LocalName.ToLower.ToString.ToLower
                    Case "session"
                        Dim TheseMessages() As BaseTimingMessage = HandleSessionMessage(aXElem, messageTime)
                        If TheseMessages Is Nothing Then
                        Else
                            ListOfReturnMessages.AddRange(TheseMessages)
                        End If
                    Case "pass"
                        Dim TheseMessages() As BaseTimingMessage = HandlePassMessage(aXElem)
                        If TheseMessages Is Nothing Then
                        Else
                            ListOfReturnMessages.AddRange(TheseMessages)
                        End If
                    Case "time"
                        Dim aTimeValue As String = aXElem.Value
                    Case "smsg"
                        Dim TheseMessages() As BaseTimingMessage = HandleRaceControlMessage(aXElem)
                        If TheseMessages Is Nothing Then
                        Else
                            ListOfReturnMessages.AddRange(TheseMessages)
                        End If
                End Select
            Next
            ' Brackets a large refresh batch so receivers can ignore lap crossings they have
            ' already seen. With 501 messages the result has 503: a begin marker first and a stop
            ' marker last. A batch of 500 or fewer, or refresh disabled, leaves the list
            ' untouched.
            If _allowRefresh AndAlso ListOfReturnMessages.Count > 500 Then
                ListOfReturnMessages.Insert(0, New BrivoVik.Core.Definitions.Communication.Messages.BulkProcessingNotificationMessage(BrivoVik.Core.Definitions.Communication.Messages.eBulkProcessingType.BeginIgnoreLapCrossingsFromStreamingIfAlreadySeen))
                ListOfReturnMessages.Add(New BrivoVik.Core.Definitions.Communication.Messages.BulkProcessingNotificationMessage(BrivoVik.Core.Definitions.Communication.Messages.eBulkProcessingType.StopIgnoreLapCrossingsFromStreamingIfAlreadySeen))
            End If
            Return ListOfReturnMessages.ToArray
        Catch ex As Exception
            logger.Error(ex, "{23B4A95C-7105-472B-B639-16CA2DA6ECBA}", "Error in ProcessIndividualString")
            Return New BaseTimingMessage() {}
        End Try
    End Function

#Region "Race Control"
    ''' <summary>
    ''' Shared across instances: the time and text of the last race-control message emitted, used to
    ''' drop an immediate repeat.
    ''' </summary>
    Private Shared lastRCMTime As Double = Double.MinValue
    Private Shared lastRCMMessage As String = String.Empty

    ''' <summary>
    ''' Needs start and text children and a start in day.month.year 24-hour format, otherwise it
    ''' returns Nothing. The message gets seconds since session start, plus a time of day taken from
    ''' the Unix timestamp minus the UTC offset and reduced modulo 86400.
    ''' </summary>
    Private Function HandleRaceControlMessage(ByVal anElem As XElement) As BaseTimingMessage()
        If Not MessageHasRequiredFields(anElem, "start", "text") Then
            Return Nothing
        End If
        Dim startTime As DateTime
        If Not DateTime.TryParseExact(anElem.Elements("start").Value, "dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, startTime) Then
            Return Nothing
        End If
        ' A message earlier than the session start would give a negative value, so it is clamped
        ' to 0.
        Dim startSeconds As Double = (startTime - mySessionStartTime).TotalSeconds
        If startSeconds < 0 Then
            startSeconds = 0
        End If
        Dim timeOfDayReceived As Double = startTime.GetUnixTimestampMillisecond - (myUTCOffsetHours * 3600)
        Dim msg As New GeneralRaceControlMessage(anElem.Elements("text").Value, startSeconds, timeOfDayReceived Mod 86400)

        ' Only the immediately previous message is compared, so A, A yields one message but A, B,
        ' A yields three.
        If msg.MessageReceivedTime = lastRCMTime AndAlso msg.MessageString = lastRCMMessage Then Return Nothing
        lastRCMTime = msg.MessageReceivedTime
        lastRCMMessage = msg.MessageString

        Return New BaseTimingMessage() {msg}
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the track layout from a session element and returns, in order, the event message,
    ''' the session info, the track message and then every roster message. Feed manager, loops,
    ''' sections and speed sectors are cleared first, so a repeated session element replaces them
    ''' rather than extending them; cars and the session start are kept. The session type is
    ''' qualifying unless a mode element gives 0 or 1.
    ''' </summary>
    Private Function HandleSessionMessage(ByVal aSessionElem As System.Xml.Linq.XElement, ByVal messageTime As DateTime) As BaseTimingMessage()
        Dim myMessageList As New List(Of BaseTimingMessage)
        Dim EventNameString As String = "", EventTypeString As String = "", EventTrackString As String = ""
        Dim TheseMessages() As BaseTimingMessage = Nothing
        Dim DriverRosterMessages = New List(Of BaseTimingMessage)
        myFeedManager.Reset()
        myListOfLoops.Clear()
        myListOfSections.Clear()
        myListOfSpeedSectors.Clear()
        Dim eType As eSessionType = eSessionType.Qualifying
        For Each myXElem As XElement In aSessionElem.Elements
            Select Case myXElem.Name.LocalName.ToLower
                Case "event"
                    EventNameString = myXElem.Value
                Case "name"
                    EventTrackString = myXElem.Value
                Case "enrollment"
                    TheseMessages = HandleEnrollmentElement(myXElem)
                    If TheseMessages Is Nothing Then
                    Else
                        DriverRosterMessages.AddRange(TheseMessages)
                    End If
                Case "group"
                    EventTypeString = myXElem.Value
                Case "start"
                    ' Only the first start that parses counts; later session elements do not move
                    ' it. A start that fails to parse leaves MinValue, so a later start element
                    ' can still set it.
                    If mySessionStartTime = DateTime.MinValue Then
                        DateTime.TryParseExact(myXElem.Value, "dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, mySessionStartTime)
                    End If
                Case "loop"
                    Dim loopId As String
                    Dim loopName As String
                    Dim loopFunc As String
                    Dim loopStartOffset As Double = 0

                    loopId = myXElem.Elements("id").Value
                    loopName = myXElem.Elements("name").Value
                    loopFunc = myXElem.Elements("func").Value
                    ' The position is divided by 1000, so "2500" gives an offset of 2.5. A missing
                    ' or unparsable position gives 0.
                    Double.TryParse(myXElem.Elements("pos").Value, loopStartOffset)
                    loopStartOffset = loopStartOffset / 1000
                    Dim thisLoop As New TrackLoop(loopId, loopName, loopFunc, loopStartOffset)
                    myListOfLoops.Add(thisLoop)

                Case "speedtrap"
                    '12.03.2018 - if "type" is not 1, 2, 3, 4, 5, or 7 then it's not a speed timing point and can be ignored.
                    Select Case myXElem.Element("type").Value
                        Case "1", "2", "3", "4", "5", "7"
                            'here I know I have a good loop.
                        Case Else
                            Continue For
                    End Select
                    Dim loopId As String = myXElem.Elements("id").Value
                    Dim loopName As String = myXElem.Elements("name").Value
                    Dim loopStartLoopId As String = myXElem.Elements("startloopid").Value
                    Dim loopEndLoopId As String = myXElem.Elements("endloopid").Value
                    ' Trap length is divided by 1000 like loop positions, and an unparsable length
                    ' counts as 0.
                    Dim speedTrapLength As Double = StringFunctions.ParseStringAsDouble(myXElem.Elements("length").Value)
                    If Double.IsNaN(speedTrapLength) Then
                        speedTrapLength = 0
                    End If
                    speedTrapLength /= 1000
                    ' Of the two loop ids stored here, pass handling compares only the end id.
                    Dim thisSectorInfo As New SectorInfo(loopName, loopStartLoopId, loopEndLoopId, speedTrapLength, False, False)
                    myListOfSpeedSectors.Add(thisSectorInfo)

                Case "section"
                    Dim SectionId As String = myXElem.Elements("id").Value
                    Dim SectionStartLoopId As String = myXElem.Elements("startloopid").Value
                    Dim SectionEndLoopId As String = myXElem.Elements("endloopid").Value

                    ' Sections are named by arrival order, so the third section element becomes
                    ' "S3" whatever its id.
                    Dim thisTrackSection As New TrackSection(SectionId, SectionStartLoopId, SectionEndLoopId, "S" & (myListOfSections.Count + 1))

                    myListOfSections.Add(thisTrackSection)
                Case "mode"
                    Select Case myXElem.Value
                        Case "0"
                            eType = eSessionType.Practice
                        Case "1"
                            eType = eSessionType.Race
                        Case Else
                    End Select
            End Select
        Next

        ' The event name joins event and group with a space, so "Cup" and "Heat 1" give "Cup Heat
        ' 1". The track name fills both name arguments of the session info.
        Dim aEventMesage As New EventMessage(EventNameString & " " & EventTypeString, messageTime)
        Dim aSessionInfoMessage As New SessionInfoMessage(EventTrackString, EventTrackString, eType, Me, messageTime)
        aSessionInfoMessage.SessionTimeOfDayMode = eSessionTimeOfDayMode.NumericUnixTimestamp
        aSessionInfoMessage.UTCOffset = myUTCOffsetHours
        ' The session start is sent only once it is known.
        If mySessionStartTime <> DateTime.MinValue Then
            aSessionInfoMessage.SessionStartTime = mySessionStartTime.GetUnixTimestampMillisecond - (myUTCOffsetHours * 3600)
        End If

        myMessageList.Add(aEventMesage)
        myMessageList.Add(aSessionInfoMessage)
        myMessageList.Add(GetTrackMessageFromListOfSections)

        If DriverRosterMessages Is Nothing Then
        Else
            myMessageList.AddRange(DriverRosterMessages)
        End If

        Return myMessageList.ToArray()
    End Function


    ''' <summary>
    ''' Builds the track description from the current session state and the feed manager. There is
    ''' one standard sector per section, each with a nominal 1000; session speed traps come first,
    ''' then the feed manager's; loops are indexed in session order; and the feed manager's sectors
    ''' are added with duplicate names dropped. The total length is sections times 1000, so three
    ''' sections give 3000.
    ''' </summary>
    Private Function GetTrackMessageFromListOfSections() As AdvTrackInformationMessage
        Dim NumberOfSections As Integer = myListOfSections.Count
        Dim myListOfStandardSectors As New List(Of SectorInfo)
        ' The first sector runs from index NumberOfSections to 1 and is flagged first, and the
        ' last is flagged last. With three sections: S1 (3 to 1, first), S2 (1 to 2), S3 (2 to 3,
        ' last). With one section only the first branch runs, so S1 is flagged first but not last.
        For i As Integer = 0 To NumberOfSections - 1
            If i = 0 Then
                myListOfStandardSectors.Add(New SectorInfo("S" & (i + 1), NumberOfSections, 1, 1000, True, False))
            ElseIf i = NumberOfSections - 1 Then
                myListOfStandardSectors.Add(New SectorInfo("S" & (i + 1), i, i + 1, 1000, False, True))
            Else
                myListOfStandardSectors.Add(New SectorInfo("S" & (i + 1), i, i + 1, 1000, False, False))
            End If
        Next

        Dim myListOfSpeedTraps As New List(Of SpeedTrapInfo)
        ' Session speed traps are indexed from 0 in session order, ahead of those from the feed
        ' manager.
        For i As Integer = 0 To myListOfSpeedSectors.Count - 1
            myListOfSpeedTraps.Add(New SpeedTrapInfo(myListOfSpeedSectors(i).SectorName, i))
        Next

        For Each aSpeedTrap In myFeedManager.GetSpeedTraps
            myListOfSpeedTraps.Add(aSpeedTrap)
        Next

        Dim myListOfLoopsInfo As New List(Of LoopInfo)
        Dim myLoopCounter As Integer = 0
        For Each aTrackLoop As TrackLoop In myListOfLoops
            Dim aLoopID As String = aTrackLoop.LoopName
            Dim IsPitIn As Boolean = aTrackLoop.IsPitIn
            Dim IsPitOut As Boolean = aTrackLoop.IsPitOut
            ' The loop name, not its id, is sent as the identifier, and every loop is typed
            ' Normal.
            myListOfLoopsInfo.Add(New LoopInfo(aTrackLoop.LoopName, aTrackLoop.LoopStartOffset, myLoopCounter, TrackDefinition.eLoopType.Normal))
            myLoopCounter += 1
        Next
        Dim myListOfAdditionalSectors As New List(Of SectorInfo)
        ' When feed manager sectors share a name, only the first is kept.
        For Each aSectorLine As SectorInfo In myFeedManager.GetSectors
            If myListOfAdditionalSectors.Any(Function(x) x.SectorName = aSectorLine.SectorName) Then '11.08.2018 - Ignore other sectors.
            Else
                myListOfAdditionalSectors.Add(aSectorLine)
            End If
        Next
        Return New AdvTrackInformationMessage(myListOfStandardSectors, New List(Of SectorInfo), New List(Of SectorInfo), myListOfSpeedTraps, myListOfAdditionalSectors, myListOfLoopsInfo, "TimeService Team Stream", NumberOfSections * 1000, 10, "", False)
    End Function

    ''' <summary>
    ''' Turns one enrollment element into a class message, a competitor message and driver messages,
    ''' in that order. It also records the car and its drivers in the instance car list for later
    ''' pass handling. Empty child values become "Unknown". When any teammember child exists, each
    ''' one becomes a driver and the enrollment-level first, name and short values are ignored;
    ''' otherwise those values describe a single driver.
    ''' </summary>
    Private Function HandleEnrollmentElement(ByVal anEnrollmentElement As System.Xml.Linq.XElement) As BaseTimingMessage()
        Dim returnList As New List(Of BaseTimingMessage)

        '1. Car number
        '2. Car ID
        Dim EnrollmentCarNumber As String = ""
        Dim EnrollmentCarClass As String = ""
        Dim EnrollmentCarGroup As String = ""
        Dim EnrollmentCarID As String = ""
        Dim ListOfDriverMessages As New List(Of DriverMessage)

        '2020-09-02 - Handling the scenario where both man and team have something.
        Dim hasTeamMember = anEnrollmentElement.Elements().Select(Function(x) x.Name.LocalName.ToLower).ToList().Contains("teammember")
        Dim manFirstName = ""
        Dim manName = ""
        Dim manShortName = ""
        Dim personName = ""

        Dim aCar As Car
        '5. CarClass
        '6. CarGroup
        For Each ChildNode As XElement In anEnrollmentElement.Elements
            Select Case ChildNode.Name.LocalName.ToLower
                Case "nr"
                    EnrollmentCarNumber = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                Case "id"
                    EnrollmentCarID = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                Case "class"
                    EnrollmentCarClass = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                ' The group takes the first non-empty team or entrant value and is replaced by any
                ' later, different non-empty one. Team "A" then entrant "B" gives "B", while an
                ' empty later value keeps "A".
                Case "team", "entrant"
                    Dim anOrgName As String = ChildNode.Value
                    If String.IsNullOrEmpty(EnrollmentCarGroup) OrElse EnrollmentCarGroup = "Unknown" Then
                        EnrollmentCarGroup = If(String.IsNullOrEmpty(anOrgName), "Unknown", anOrgName)
                    ElseIf String.IsNullOrEmpty(anOrgName) OrElse EnrollmentCarGroup = anOrgName Then
                    Else
                        EnrollmentCarGroup = anOrgName
                    End If
                Case "man"
                    ' Passed as the competitor's last argument, not turned into a driver.
                    personName = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                Case "first"
                    If hasTeamMember Then
                        Continue For
                    Else
                        manFirstName = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                    End If
                Case "name"
                    If hasTeamMember Then
                        Continue For
                    Else
                        manName = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                    End If
                Case "short"
                    If Not hasTeamMember Then
                        manShortName = If(String.IsNullOrEmpty(ChildNode.Value), "Unknown", ChildNode.Value)
                    End If
            End Select
        Next

        ' Looks the car up by id when one was read, otherwise by number. A car not found is
        ' created and added, so a later enrollment with the same id reuses that car and its
        ' drivers.
        aCar = Nothing
        If myListOfCars IsNot Nothing Then
            If Not String.IsNullOrEmpty(EnrollmentCarID) Then
                aCar = (From x In myListOfCars Where x?.CarID = EnrollmentCarID).FirstOrDefault
            ElseIf Not String.IsNullOrEmpty(EnrollmentCarNumber) Then
                aCar = (From x In myListOfCars Where x?.CarNumber = EnrollmentCarNumber).FirstOrDefault
            End If
        End If

        If aCar Is Nothing Then
            aCar = New Car
            If Not String.IsNullOrEmpty(EnrollmentCarID) Then
                aCar.CarID = EnrollmentCarID
            End If
            If Not String.IsNullOrEmpty(EnrollmentCarNumber) Then
                aCar.CarNumber = EnrollmentCarNumber
            End If
            If myListOfCars IsNot Nothing Then
                myListOfCars.Add(aCar)
            End If
        End If

        '7-10 Enrollment driver.
        For Each aDriverElem As XElement In anEnrollmentElement.Elements
            If aDriverElem.Name.LocalName.ToLower = "teammember" Then
                Dim TeamMemberFirstName As String = ""
                Dim TeamMemberLastName As String = ""
                Dim TeamMemberShortName As String = ""
                Dim TeamMemberNumber As String = ""
                For Each driverInfoElem As XElement In aDriverElem.Elements
                    Select Case driverInfoElem.Name.LocalName.ToLower
                        Case "first"
                            TeamMemberFirstName = If(String.IsNullOrEmpty(driverInfoElem.Value), "Unknown", driverInfoElem.Value)
                        Case "name"
                            TeamMemberLastName = If(String.IsNullOrEmpty(driverInfoElem.Value), "Unknown", driverInfoElem.Value)
                        Case "short"
                            TeamMemberShortName = If(String.IsNullOrEmpty(driverInfoElem.Value), "Unknown", driverInfoElem.Value)
                        Case "nr"
                            TeamMemberNumber = If(String.IsNullOrEmpty(driverInfoElem.Value), "Unknown", driverInfoElem.Value)
                    End Select
                Next

                ' A single unknown part is dropped: a first name of "" (stored as "Unknown") with
                ' last name "Smith" gives "Smith". Both unknown gives "Unknown Unknown".
                If TeamMemberFirstName = "Unknown" AndAlso TeamMemberLastName <> "Unknown" Then
                    TeamMemberFirstName = ""
                ElseIf TeamMemberLastName = "Unknown" AndAlso TeamMemberFirstName <> "Unknown" Then
                    TeamMemberLastName = ""
                End If

                Dim DriverName As String = (TeamMemberFirstName & " " & TeamMemberLastName).Trim

                ' Only the first team member's message gets True as the fourth argument.
                Dim aDriverMessage As New DriverMessage("", DriverName, EnrollmentCarNumber, ListOfDriverMessages.Count = 0, TeamMemberShortName)
                ListOfDriverMessages.Add(aDriverMessage)

                ' A driver already stored under the same number keeps its existing name.
                If aCar.ListOfDrivers IsNot Nothing Then
                    Dim aTSDriver = (From aD In aCar.ListOfDrivers Where aD?.Number = TeamMemberNumber).FirstOrDefault

                    If aTSDriver Is Nothing Then
                        aTSDriver = New Driver With {.Name = DriverName, .Number = TeamMemberNumber}
                        aCar.ListOfDrivers.Add(aTSDriver)
                    End If
                End If
            End If
        Next

        If hasTeamMember Then
        Else
            ' Without first or name elements, no driver is produced.
            If String.IsNullOrEmpty(manFirstName) AndAlso String.IsNullOrEmpty(manName) Then
            Else
                If manFirstName = "Unknown" AndAlso manName <> "Unknown" Then
                    manFirstName = ""
                ElseIf manName = "Unknown" AndAlso manFirstName <> "Unknown" Then
                    manName = ""
                End If

                Dim DriverName = (manFirstName & " " & manName).Trim()

                Dim aDriverMessage As New DriverMessage("", DriverName, EnrollmentCarNumber, True, manShortName)
                ListOfDriverMessages.Add(aDriverMessage)

                If aCar.ListOfDrivers IsNot Nothing Then
                    ' At most one driver without a number is added per car; an existing one is
                    ' left unchanged.
                    Dim aTSDriver = (From aD In aCar.ListOfDrivers Where String.IsNullOrEmpty(aD?.Number)).FirstOrDefault

                    If aTSDriver Is Nothing Then
                        aTSDriver = New Driver With {.Name = DriverName, .Number = ""}
                        aCar.ListOfDrivers.Add(aTSDriver)
                    End If
                End If
            End If
        End If

        returnList.Add(New ClassInformationMessage(EnrollmentCarClass, EnrollmentCarClass))
        ' The car number fills both identifying arguments, and class and group come from the
        ' enrollment.
        returnList.Add(New CompetitorMessage(EnrollmentCarNumber, EnrollmentCarNumber, 1, 0, EnrollmentCarClass, EnrollmentCarGroup, personName))
        returnList.AddRange(ListOfDriverMessages)

        Return returnList.ToArray
    End Function

    Private Class TrackSection
        Public Property SectionID As String
        Public Property StartLoopID As String
        Public Property EndLoopID As String
        Public Property SectionName As String
        Public Sub New(ByVal aSectionID As String, ByVal aStartLoopID As String, ByVal anEndLoopID As String, ByVal aSectionName As String)
            SectionID = aSectionID
            StartLoopID = aStartLoopID
            EndLoopID = anEndLoopID
            SectionName = aSectionName
        End Sub
    End Class
    Private Class TrackLoop
        Public Property LoopID As String
        Public Property LoopName As String
        Public Property LoopStartOffset As Double
        Public Property IsPitIn As Boolean
        Public Property IsPitOut As Boolean
        Public Property IsFinishLine As Boolean

        Public Sub New(ByVal aLoopID As String, ByVal aLoopName As String, ByVal aLoopMode As String, ByVal aLoopStartOffset As Double)
            LoopID = aLoopID
            LoopName = aLoopName
            LoopStartOffset = aLoopStartOffset
            If Not String.IsNullOrEmpty(aLoopMode) Then
                IsPitIn = aLoopMode.Contains("I")
                IsPitOut = aLoopMode.Contains("O")
                IsFinishLine = aLoopMode.Contains("F") OrElse aLoopMode.Contains("L")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Matched by id or number between enrollments and passes; its drivers are matched by number.
    ''' </summary>
    Private Class Car
        Public Property CarNumber As String
        Public Property CarID As String
        Public Property ListOfDrivers As List(Of Driver) = New List(Of Driver)
        Public Property MostRecentSessionTimes As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
    End Class

    Public Class Driver
        Public Property Number As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Converts one pass element into messages. nr and ms are required, and ms must parse before it
    ''' is stored as the shared last pass timestamp. Elapsed time is measured from the session
    ''' start, and a negative value returns Nothing. Car numbers starting with a marker character
    ''' carry session status instead of a crossing. Otherwise the loop must be known by name and a
    ''' heartbeat leads. Pit loops return early, while other loops can add loop, speed, sector, lap
    ''' and driver-change messages.
    ''' </summary>
    Private Function HandlePassMessage(ByVal aPassElem As System.Xml.Linq.XElement) As BaseTimingMessage()
        Dim receivedTime As DateTime
        Dim theseMessages As New List(Of BaseTimingMessage)

        If aPassElem Is Nothing Then
            Return Nothing
        End If
        If Not MessageHasRequiredFields(aPassElem, "nr", "ms") Then
            Return Nothing
        End If
        Dim NrElem As XElement = aPassElem.Element("nr")
        Dim MsElem As XElement = aPassElem.Element("ms")

        If NrElem Is Nothing OrElse MsElem Is Nothing Then
            Return Nothing
        End If
        Dim ThisCarNumber As String = NrElem.Value
        ' Null when the pass has no eid element.
        Dim ThisCarID As String = aPassElem.Element("eid")?.Value

        Dim StringMillisecondTimeValue As String
        Dim TimeValue As Double

        Dim aCar As Car = Nothing
        If myListOfCars IsNot Nothing Then
            ' If eid matches an enrolled car with a number, the enrolled car number replaces the
            ' number in the pass. When eid is absent, the car is looked up by number.
            If Not String.IsNullOrEmpty(ThisCarID) Then
                aCar = (From x In myListOfCars Where x?.CarID = ThisCarID).FirstOrDefault
                If aCar Is Nothing OrElse String.IsNullOrEmpty(aCar.CarNumber) Then
                Else
                    ThisCarNumber = aCar.CarNumber
                End If
            Else
                aCar = (From x In myListOfCars Where x?.CarNumber = ThisCarNumber).FirstOrDefault
            End If
        End If

        StringMillisecondTimeValue = MsElem.Value
        TimeValue = StringFunctions.ParseStringAsDouble(StringMillisecondTimeValue)
        If Double.IsNaN(TimeValue) Then
            Return Nothing
        End If
        ' Stored before the later checks, so a pass dropped for negative elapsed time or an
        ' unknown loop still moves the resume point.
        myLastPassTimestamp = StringMillisecondTimeValue
        ' Milliseconds become seconds before conversion, so "90500" becomes 90.5.
        TimeValue = TimeValue / 1000
        receivedTime = DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(TimeValue)
        ' While the session start is still MinValue, elapsed time is a very large positive number,
        ' not a negative one.
        Dim myLaptimeDouble As Double = (receivedTime - mySessionStartTime).TotalSeconds
        Dim ReceivedTimeOfDay As Double = receivedTime.GetUnixTimestampMillisecond - (myUTCOffsetHours * 3600)


        ' A status pass has a number of at least three characters whose first character is the
        ' marker and whose remainder parses as an integer, such as the marker followed by "-4".
        If ThisCarNumber.Length >= 3 AndAlso System.Convert.ToChar(9872) = ThisCarNumber(0) AndAlso Integer.TryParse(ThisCarNumber.Substring(1), 0) Then
            '10.11.2020 - I know I want to add a time message.  I'll include that at the end of this condition.  However, the question is, is this a session status message.  Here I'll consider a few things: -3 = finish, -6 = warming, -4 = session start, -5 = red flag mention
            Dim eSessionStatus As eTrackStatus = eTrackStatus.Unknown
            ' Codes not listed leave the status Unknown, but a heartbeat is still produced.
            Dim seconds As Integer = Integer.Parse(ThisCarNumber.Substring(1))
            Select Case seconds
                Case -3
                    eSessionStatus = eTrackStatus.Finished
                Case -4
                    eSessionStatus = eTrackStatus.Green
                    ' The session start moves to this pass, so later passes are timed from here
                    ' and this heartbeat reports 0.
                    mySessionStartTime = receivedTime
                    myLaptimeDouble = 0
                Case -5
                    eSessionStatus = eTrackStatus.Red
                Case -6
                    eSessionStatus = eTrackStatus.Yellow
                Case -7
                    eSessionStatus = eTrackStatus.Green
                Case -8
                    eSessionStatus = eTrackStatus.Green
                Case -9
                    eSessionStatus = eTrackStatus.Green
                Case -13
                    eSessionStatus = eTrackStatus.Red
                Case -14
                    eSessionStatus = eTrackStatus.Green
            End Select
            ' A status pass earlier than the session start is dropped.
            If myLaptimeDouble < 0 Then
                Return Nothing
            End If
            theseMessages.Add(New HeartbeatMessage(eSessionStatus, -1, -1, myLaptimeDouble, ReceivedTimeOfDay))
            Return theseMessages.ToArray
        End If

        If myLaptimeDouble < 0 Then
            Return Nothing
        End If

        ' The loop element is required, and its text must then match a session loop's name;
        ' otherwise Nothing is returned.
        If MessageHasRequiredFields(aPassElem, "loop") Then

        Else
            Return Nothing
        End If
        Dim loopElem As XElement = aPassElem.Element("loop")
        If loopElem Is Nothing Then
            Return Nothing
        End If
        Dim StringLoopID As String = loopElem.Value
        Dim aTrackLoop As TrackLoop = Nothing
        If myListOfLoops IsNot Nothing Then
            ' Matching here uses LoopName, while the speed sector and section checks below compare
            ' against the loop's LoopID.
            aTrackLoop = (From x In myListOfLoops Where x?.LoopName = StringLoopID).FirstOrDefault

        End If

        If aTrackLoop Is Nothing Then
            Return Nothing
        End If

        Dim aSectionTimeLine As TrackSection = Nothing
        Dim SectionIndex As Integer = 0
        Dim IsStartFinishLine As Boolean = False
        Dim HasSpeedTrap As Boolean = False
        Dim HasLoop As Boolean = False


        ' Every accepted crossing starts with a heartbeat carrying the elapsed time and time of
        ' day.
        theseMessages.Add(New HeartbeatMessage(eTrackStatus.Unknown, -1, -1, myLaptimeDouble, ReceivedTimeOfDay))

        ' Pit loops return right after pit handling, so they produce no speed, sector, lap-count
        ' or driver-change messages. Pit in also reports the lap time when it is positive.
        If aTrackLoop.IsPitIn Then
            theseMessages.Add(New PitInMessage(ThisCarNumber, myLaptimeDouble, ReceivedTimeOfDay))
            theseMessages.Add(New LoopCrossingMessage(ThisCarNumber, StringLoopID, ReceivedTimeOfDay, myLaptimeDouble, False))
            theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, "PitIn", 0, myLaptimeDouble))
            If aPassElem.Element("laptime") Is Nothing Then

            Else
                Dim myLaptimeString As String = aPassElem.Element("laptime").Value
                Dim myLaptimeValue As Double = LapTimeStrings.ConvertTimeStringToDouble(myLaptimeString)

                If myLaptimeValue > 0 Then
                    Dim newMessage As New BasicTimeCrossingMessage(ThisCarNumber, myLaptimeValue, myLaptimeDouble, True, False, ReceivedTimeOfDay)
                    theseMessages.Add(newMessage)
                End If
            End If
            Return theseMessages.ToArray
        ElseIf aTrackLoop.IsPitOut Then
            theseMessages.Add(New PitOutMessage(ThisCarNumber, myLaptimeDouble, -1, ReceivedTimeOfDay))
            theseMessages.Add(New LoopCrossingMessage(ThisCarNumber, StringLoopID, ReceivedTimeOfDay, myLaptimeDouble, False))
            theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, "PitOut", 0, myLaptimeDouble))
            Return theseMessages.ToArray
        Else
            If aPassElem.Element("loop") Is Nothing Then
            Else
                ' Always reached, since a loop element was required above.
                HasLoop = True
                Dim aLoopCrossing As New LoopCrossingMessage(ThisCarNumber, StringLoopID, ReceivedTimeOfDay, myLaptimeDouble, False)
                theseMessages.Add(aLoopCrossing)
                theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, StringLoopID, 0, myLaptimeDouble))
            End If

            If myListOfSpeedSectors Is Nothing Then
            Else
                ' Each speed sector ending at this loop gets a message if the speed lies strictly
                ' between 0 and 400. A missing or unparsable speed adds none.
                For i As Integer = 0 To myListOfSpeedSectors.Count - 1
                    If myListOfSpeedSectors(i) Is Nothing Then
                    Else
                        If myListOfSpeedSectors(i).EndTimeLine = aTrackLoop.LoopID Then
                            If aPassElem.Element("speed") Is Nothing Then
                            Else
                                Dim mySpeedValue As Double = StringFunctions.ParseStringAsDouble(aPassElem.Element("speed").Value)
                                If mySpeedValue > 0 AndAlso mySpeedValue < 400 Then
                                    Dim aSpeedTrapMessage As New SpeedTrapCrossingMessage(ThisCarNumber, myListOfSpeedSectors(i).SectorName, mySpeedValue, -1, -1, myLaptimeDouble, True)
                                    theseMessages.Add(aSpeedTrapMessage)
                                    HasSpeedTrap = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            If myListOfSections Is Nothing Then
            Else
                ' The last matching section in list order wins, and a match on the final section
                ' marks the start/finish line. The sector number sent is the index plus 1, so
                ' index 1 gives sector 2.
                For i As Integer = 0 To myListOfSections.Count - 1
                    If myListOfSections(i) Is Nothing Then
                    Else
                        If myListOfSections(i).EndLoopID = aTrackLoop.LoopID Then
                            If i = myListOfSections.Count - 1 Then
                                IsStartFinishLine = True
                            Else
                                IsStartFinishLine = False
                            End If
                            SectionIndex = i
                            aSectionTimeLine = myListOfSections(i)
                        End If
                    End If
                Next
            End If
            ' A finish loop that ends no section still reports the lap time and, when lap parses
            ' to a positive integer, the lap count. Execution then goes on to the driver-change
            ' check.
            If aSectionTimeLine Is Nothing AndAlso aTrackLoop.IsFinishLine Then
                If aPassElem.Element("laptime") Is Nothing Then

                Else
                    Dim myLaptimeString As String = aPassElem.Element("laptime").Value
                    Dim myLaptimeValue As Double = LapTimeStrings.ConvertTimeStringToDouble(myLaptimeString)

                    If myLaptimeValue > 0 Then
                        Dim newMessage As New BasicTimeCrossingMessage(ThisCarNumber, myLaptimeValue, myLaptimeDouble, True, False, ReceivedTimeOfDay)
                        theseMessages.Add(newMessage)
                        Dim myLapCount As Integer = 0
                        If aPassElem.Elements("lap") Is Nothing Then

                        Else
                            If Integer.TryParse(aPassElem.Elements("lap").Value, myLapCount) Then
                                If myLapCount > 0 Then
                                    theseMessages.Add(New LaptimeResultsUpdateMessage(ThisCarNumber, myLapCount, -1, -1, -1, myLaptimeDouble))
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf aSectionTimeLine Is Nothing Then
                ' A loop that ends no section and is not a finish line returns what it has,
                ' skipping the driver-change check.
                If HasSpeedTrap OrElse HasLoop Then
                    Return theseMessages.ToArray
                Else
                    Return Nothing
                End If
            End If
            ' Lap completion needs both laptime and inttime elements. The final sector time and
            ' the lap time are each sent only when positive. The basic crossing here has False as
            ' its fourth argument, while the finish-loop and pit-in paths use True.
            If IsStartFinishLine Then
                'First update the number of laps.
                If aPassElem.Element("laptime") Is Nothing OrElse aPassElem.Element("inttime") Is Nothing Then
                Else
                    Dim StringMillisecondIntLapTimeValue As String = aPassElem.Element("inttime").Value
                    Dim StringMillisecondLaptimeValue As String = aPassElem.Element("laptime").Value
                    Dim DoubleIntLapTimeValue As Double = LapTimeStrings.ConvertTimeStringToDouble(StringMillisecondIntLapTimeValue)
                    Dim LaptimeValue As Double = LapTimeStrings.ConvertTimeStringToDouble(StringMillisecondLaptimeValue)

                    If DoubleIntLapTimeValue > 0 Then
                        Dim aAdvSectorMessage As New AdvSectorTimeLineCrossing(ThisCarNumber, SectionIndex + 1, ReceivedTimeOfDay, DoubleIntLapTimeValue, True, myLaptimeDouble, False)
                        theseMessages.Add(aAdvSectorMessage)
                        theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, SectionIndex + 1, 0, myLaptimeDouble))
                    End If
                    If LaptimeValue > 0 Then
                        Dim aBasicTimeCrossingMessage As New BasicTimeCrossingMessage(ThisCarNumber, LaptimeValue, myLaptimeDouble, False, False, ReceivedTimeOfDay)
                        theseMessages.Add(aBasicTimeCrossingMessage)
                        'Number of laps here.
                        Dim myLapCount As Integer = 0
                        If aPassElem.Elements("lap") Is Nothing Then

                        Else
                            If Integer.TryParse(aPassElem.Elements("lap").Value, myLapCount) Then
                                If myLapCount > 0 Then
                                    theseMessages.Add(New LaptimeResultsUpdateMessage(ThisCarNumber, myLapCount, -1, -1, -1, myLaptimeDouble))
                                End If
                            End If
                        End If
                    End If
                End If

            Else
                'Just update the sector time.
                If aPassElem.Element("inttime") Is Nothing Then

                Else
                    Dim StringMillisecondSectorTimeValue As String = aPassElem.Element("inttime").Value
                    Dim DoubleTimeValue As Double = LapTimeStrings.ConvertTimeStringToDouble(StringMillisecondSectorTimeValue)
                    ' A non-empty inttime that does not convert to a positive value sends no
                    ' sector crossing.
                    If DoubleTimeValue > 0 AndAlso aSectionTimeLine IsNot Nothing Then
                        Dim aAdvSectorMessage As New AdvSectorTimeLineCrossing(ThisCarNumber, SectionIndex + 1, ReceivedTimeOfDay, DoubleTimeValue, False, myLaptimeDouble, False)
                        theseMessages.Add(aAdvSectorMessage)
                        theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, SectionIndex + 1, 0, myLaptimeDouble))
                    ElseIf String.IsNullOrEmpty(StringMillisecondSectorTimeValue) AndAlso Not aSectionTimeLine Is Nothing Then
                        'In this case, use 0 as the value and SectionIndex + 1
                        Dim aAdvSectorMessage As New AdvSectorTimeLineCrossing(ThisCarNumber, SectionIndex + 1, ReceivedTimeOfDay, 0, False, myLaptimeDouble, False)
                        theseMessages.Add(aAdvSectorMessage)
                        theseMessages.AddRange(myFeedManager.ProcessExternalLoopCrossing(ThisCarNumber, SectionIndex + 1, 0, myLaptimeDouble))
                    End If
                End If
            End If
            If aPassElem.Element("dnr") Is Nothing Then

            Else
                ' CStr takes the element's text.
                Dim DriverNumber As String = CStr(aPassElem.Element("dnr"))
                ' A driver-change message is emitted only when the car was found and one of its
                ' stored drivers has this number.
                If aCar IsNot Nothing Then
                    Dim aDriver = (From aD In aCar.ListOfDrivers Where aD.Number = DriverNumber).FirstOrDefault
                    If aDriver Is Nothing Then

                    Else
                        '19.11.2019 - This code is for the case when the drivers are switched.
                        Dim aMessage As New DriverMessage("", aDriver.Name, ThisCarNumber, True)
                        theseMessages.Add(aMessage)
                    End If
                End If

            End If
            Return theseMessages.ToArray
        End If

    End Function

    ''' <summary>
    ''' True when every named field exists as a direct child, even with empty text. With no field
    ''' names given, it returns True.
    ''' </summary>
    Private Function MessageHasRequiredFields(ByVal anElem As XElement, ByVal ParamArray aFields As String()) As Boolean
        For Each aField As String In aFields
            If anElem.Element(aField) Is Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

End Class
